Namespace Global.ValetSharedStructures.TYPES_VLT

    ''' <summary>
    ''' The SQL query a data source was read from, stored in a ".qry" file with the filters used.
    ''' </summary>
    <Serializable()> Public Class ValetCurrentQuerySQLClass
        Public ConName As String
        Public SqlSelect As String
        Public TableName As String
        Public Filters As ValetFiltersClass

        Public Sub New()
        End Sub

        Public Sub New(ByVal ConName As String, ByVal SqlSelect As String, ByVal TableName As String)
            Me.ConName = ConName
            Me.SqlSelect = SqlSelect
            Me.TableName = TableName
        End Sub
    End Class

End Namespace
