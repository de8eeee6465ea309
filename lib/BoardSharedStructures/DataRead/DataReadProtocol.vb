Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' A data-read protocol as the clients see it: number, title, ETL formulas and the statistics
    ''' of its last run. Idx is the number within the protocol's own kind.
    ''' </summary>
    <Serializable()>
    Public Class DataReadProtocol
        Public Idx As Integer
        Public Title As String
        Public HasETLFormulas As Boolean
        Public ETLFormulas As New List(Of ETLFormula)

        ' Statistics of the last run.
        Public Execute As Boolean
        Public OnErrorStop As Boolean
        Public Log As Boolean
        Public LastDate As String
        Public Elapsed As String
        Public ValidRec As Integer
        Public DiscRec As Integer
    End Class

    ''' <summary>
    ''' A protocol that reads a text file, a CSV file, a URL, a SAP extraction or a connector
    ''' query, field by field.
    ''' </summary>
    <Serializable()>
    Public Class AsciiDataReadProtocol
        Inherits DataReadProtocol

        Public Path As String
        Public Pattern As String
        Public URL As String
        Public HTTPMode As Boolean
        Public Encoding As String
        Public Files As New List(Of DataReaderFile)
        Public SelectedFile As DataReaderFile
        Public CSVMode As Boolean
        Public CSVDelimiter As String
        Public CSVFirstRowAsHeader As Boolean
        Public AcrossEntityIdx As Integer
        Public AcrossElementIdx() As Integer
        Public TheobaldConnector As Boolean
        Public TheobaldConnectionName As String
        Public TheobaldQuery As String
        Public BoardConnector As Boolean
        Public BoardConnectorQueryName As String
        Public Fields As New List(Of AsciiDataReadField)
    End Class

    ''' <summary>A protocol that reads the result of an SQL statement on a named connection.</summary>
    <Serializable()>
    Public Class ODBCDataReadProtocol
        Inherits DataReadProtocol

        Public ProtocolConnection As New ProtocolConnection
        Public TablesFilter As String
        Public SqlSelect As String
        Public SqlWhere As String
        Public SqlManual As Short
        Public SqlJoin As New List(Of SqlJoin)
        Public SqlJoinMode As Byte
        Public SqlCastMode As Byte
        Public SqlDateMode As Byte
        Public SqlDateFormat As String
        Public Fields As New List(Of ODBCDataReadField)
    End Class

    ''' <summary>An SQL protocol whose cube stays in the relational source (ROLAP).</summary>
    <Serializable()>
    Public Class ROLAPDataReadProtocol
        Inherits ODBCDataReadProtocol

        Public SqlBuffer As Integer
        Public SqlFeedMode As Byte
    End Class

    ''' <summary>An SQL protocol used to drill through to the source rows.</summary>
    <Serializable()>
    Public Class DrillThroughDataReadProtocol
        Inherits ODBCDataReadProtocol
    End Class

End Namespace
