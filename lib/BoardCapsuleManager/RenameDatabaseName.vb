Imports System.Runtime.Serialization

Namespace Global.BoardCapsuleManager

    ''' <summary>One database to rename inside a capsule: every reference to OldName becomes NewName.</summary>
    <Serializable()>
    <DataContract()>
    Public Class RenameDatabaseName
        <DataMember()>
        Public Property OldName As String
        <DataMember()>
        Public Property NewName As String
    End Class

End Namespace
