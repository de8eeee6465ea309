Namespace Global.BoardSharedStructures

    ''' <summary>The extraction queries offered at a SAP extraction server's address.</summary>
    <Serializable()>
    Public Class SAPRepositoryMetadata
        Public Queries As New List(Of String)
    End Class

    ''' <summary>The name and the result fields of one SAP extraction query.</summary>
    <Serializable()>
    Public Class SAPQueryMetaData
        Public QueryName As String
        Public Fields As New List(Of String)
    End Class

End Namespace
