Imports System.Runtime.Serialization

Namespace Global.BoardCapsuleManager

    ''' <summary>How a capsule shows as a tile; kept inside the capsule file, the same for every user.</summary>
    <Serializable()>
    <DataContract()>
    Public Class CapsuleTileProperties
        <DataMember()>
        Public Property Title As String
        <DataMember()>
        Public Property Description As String
        <DataMember()>
        Public Property Color As String
        <DataMember()>
        Public Property Image As Byte()
    End Class

End Namespace
