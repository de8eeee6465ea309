Imports BoardUtilities

Namespace Global.BoardSharedStructures

    ''' <summary>A group of files that users may upload into the Dataset folder.</summary>
    <Serializable()>
    Public Class FileUploadGroupDefinition
        Public Id As Guid = Guid.NewGuid()
        Public Name As String
        ''' <summary>File name patterns of the group, e.g. "*.csv".</summary>
        Public FilePatterns As New List(Of String)
    End Class

    ''' <summary>Keeps the upload group definitions in Dataset\FileUploadDefinitions.dat under the Board folder.</summary>
    Public Class FileUploadManager
        Private Shared ReadOnly _lock As New Object

        Private Shared Function FileName() As String
            Return DataFiles.BoardFile("Dataset", "FileUploadDefinitions.dat")
        End Function

        Public Shared Function LoadDefinitions() As GenericSerializableHashtable(Of Guid, FileUploadGroupDefinition)
            SyncLock _lock
                Dim table = DataFiles.ReadObject(Of GenericSerializableHashtable(Of Guid, FileUploadGroupDefinition))(FileName())
                If table Is Nothing Then table = New GenericSerializableHashtable(Of Guid, FileUploadGroupDefinition)
                Return table
            End SyncLock
        End Function

        Public Shared Sub SaveDefinitions(ByVal Definitions As GenericSerializableHashtable(Of Guid, FileUploadGroupDefinition))
            If Definitions Is Nothing Then Definitions = New GenericSerializableHashtable(Of Guid, FileUploadGroupDefinition)
            SyncLock _lock
                ModelFiles.Save(Definitions, FileName())
            End SyncLock
        End Sub
    End Class

End Namespace
