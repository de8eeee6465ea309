Imports System.Runtime.Serialization

Namespace Global.BoardCapsuleManager

    ''' <summary>What one user keeps about one capsule; stored per user on the server.</summary>
    <Serializable()>
    <DataContract()>
    Public Class CapsuleUserPropertiesShared
        <DataMember()>
        Public Property IsFavorite As Boolean
        <DataMember()>
        Public Property LastOpenedTime As DateTime
    End Class

End Namespace
