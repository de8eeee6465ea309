Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' A column of a preconfigured text layout (.cfg file): what it holds, the entity or cube it
    ''' maps to, and its position in the record.
    ''' </summary>
    <Serializable()>
    Public Class PreconfiguredField
        Public FieldType As DBManagerDataReaderFieldTypeEnum
        Public Idx As Integer
        Public Start As Integer
        Public Width As Integer
    End Class

    ''' <summary>A sample row of a text file and the layout found beside it.</summary>
    <Serializable()>
    Public Class ParseFileResponse
        Public RowText As String
        Public PreconfiguredFields As List(Of PreconfiguredField)
    End Class

    ''' <summary>Sample rows of a CSV file split into columns, and how they were split.</summary>
    <Serializable()>
    Public Class CSVParseFileResponse
        Public DataTable As System.Data.DataTable
        Public Delimiter As String
        Public HasHeaders As Boolean
        Public PreconfiguredFields As List(Of PreconfiguredField)
    End Class

    ''' <summary>The tables of a connection, with the connection they were read from.</summary>
    <Serializable()>
    Public Class DataReadSqlTablesResponse
        Public Connection As ProtocolConnection
        Public Tables As List(Of String)
    End Class

End Namespace
