' Lets a caller step through a query's rows inside an open transaction, edit them and add new
' ones, then save the changes on Close. The rows are filled lazily by Load through a DataAdapter
' matched to the provider, and every public method loads first. Close calls WriteBack, which
' learns the base table and columns from the query's key-info schema. It then sends parameterized
' INSERT and UPDATE statements in the same transaction and disposes the adapter and table, so the
' next call loads afresh.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports BoardSharedStructures

Namespace Global.BoardDBConnection

    ''' <summary>
    ''' The rows of a query, read within the caller's transaction, walked with a cursor and
    ''' changed in place: edited rows and rows added with InsertRow are written back to the
    ''' query's table, in the same transaction, when the pager is closed.
    ''' </summary>
    Public Class TransactionalDataSetPager
        Private ReadOnly _Connection As DbConnection
        Private ReadOnly _Transaction As DbTransaction
        Private ReadOnly _Query As String
        Private ReadOnly _RDBMStype As Byte
        ''' <summary>
        ''' Created by Load along with _Table. Both stay Nothing until the first cursor call and
        ''' again after Close.
        ''' </summary>
        Private _Adapter As DbDataAdapter
        Private _Table As DataTable
        ''' <summary>
        ''' Index of the current row: -1 means before the first row, Rows.Count means past the last.
        ''' </summary>
        Private _Position As Integer = -1

        Public Sub New(ByVal Connection As DbConnection, ByVal Transaction As DbTransaction, ByVal Query As String, ByVal RDBMStype As Byte, ByVal UserName As String, ByVal Password As String)
            If Connection Is Nothing Then Throw New ArgumentNullException("Connection")
            _Connection = Connection
            ' The transaction may be Nothing. It is set on every command, so reads and writes run
            ' in it when given.
            _Transaction = Transaction
            _Query = Query
            _RDBMStype = RDBMStype
        End Sub

        ''' <summary>Puts the cursor before the first row.</summary>
        Public Sub ResetCursor()
            ' Loading first means a reset on a closed pager reads the query again.
            Load()
            _Position = -1
        End Sub

        ''' <summary>The next row, or Nothing after the last.</summary>
        Public Function MoveNext() As DataRow
            Load()
            ' Deleted rows stay in Rows until AcceptChanges, so they are stepped over. With three
            ' rows and the cursor on the last, the next call moves to 3, stays there and returns
            ' Nothing, as do further calls.
            Do
                _Position += 1
                If _Position >= _Table.Rows.Count Then
                    _Position = _Table.Rows.Count
                    Return Nothing
                End If
            Loop While _Table.Rows(_Position).RowState = DataRowState.Deleted
            Return _Table.Rows(_Position)
        End Function

        ''' <summary>A new row with the query's columns, not yet part of the result.</summary>
        Public Function GetEmptyRow() As DataRow
            Load()
            ' NewRow gives a detached row with the table's columns and defaults; it joins Rows
            ' only through InsertRow.
            Return _Table.NewRow()
        End Function

        ''' <summary>Adds a row made by GetEmptyRow; it is inserted in the table on Close.</summary>
        Public Sub InsertRow(ByVal Row As DataRow)
            Load()
            ' The row enters in the Added state, which makes WriteBack issue an INSERT for it.
            _Table.Rows.Add(Row)
        End Sub

        ''' <summary>Writes the changed and added rows back, then lets the rows go.</summary>
        Public Sub Close()
            Try
                ' GetChanges is Nothing when no row was added, edited or deleted, so an unchanged
                ' pager sends nothing.
                If _Table IsNot Nothing AndAlso _Table.GetChanges() IsNot Nothing Then WriteBack()
            Finally
                ' This runs in Finally so the adapter and rows are let go even when writing back
                ' throws. Committing or rolling back the transaction stays with the caller.
                If _Adapter IsNot Nothing Then _Adapter.Dispose()
                _Adapter = Nothing
                If _Table IsNot Nothing Then _Table.Dispose()
                _Table = Nothing
                _Position = -1
            End Try
        End Sub

        Private Sub Load()
            ' Loaded once; Close clears _Table so the next use reads again.
            If _Table IsNot Nothing Then Return
            Dim SelectCommand As DbCommand = _Connection.CreateCommand()
            SelectCommand.CommandText = _Query
            SelectCommand.CommandType = CommandType.Text
            ' The select runs in the caller's transaction, like the writes in WriteBack.
            SelectCommand.Transaction = _Transaction
            _Adapter = CreateAdapter()
            _Adapter.SelectCommand = SelectCommand
            Dim Table As New DataTable
            Try
                ' Key columns let edited rows be written back by key.
                _Adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                _Adapter.Fill(Table)
            Catch ex As Exception
                ' Some drivers give no key information: the rows are read without it.
                Table = New DataTable
                _Adapter.MissingSchemaAction = MissingSchemaAction.Add
                _Adapter.Fill(Table)
            End Try
            _Table = Table
            _Position = -1
        End Sub

        ''' <summary>
        ''' Inserts the added rows and updates the edited ones in the query's base table, values
        ''' as parameters. An edited row is found by its key columns, or, when the source names
        ''' none, by all its original values.
        ''' </summary>
        Private Sub WriteBack()
            Dim TableName As String = Nothing
            ' Maps each result column name, case-insensitively, to its column in the base table.
            ' For example, a result column Amt from "Amount AS Amt" maps to Amount when the source
            ' reports base names.
            Dim BaseColumns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim KeyColumns As New List(Of String)
            Using SchemaCommand As DbCommand = NewCommand(_Query)
                ' KeyInfo asks the source for base table, base column and key flags; SchemaOnly
                ' returns them without reading rows.
                Using Reader As DbDataReader = SchemaCommand.ExecuteReader(CommandBehavior.KeyInfo Or CommandBehavior.SchemaOnly)
                    Dim Schema As DataTable = Reader.GetSchemaTable()
                    For Each Info As DataRow In Schema.Rows
                        Dim ColumnName As String = Info("ColumnName").ToString()
                        ' Schema rows for columns that are not in the filled table are skipped.
                        If Not _Table.Columns.Contains(ColumnName) Then Continue For
                        Dim BaseTable As String = SchemaText(Schema, Info, "BaseTableName")
                        Dim BaseColumn As String = SchemaText(Schema, Info, "BaseColumnName")
                        If BaseColumn = String.Empty Then BaseColumn = ColumnName
                        ' The first column that reports a base table decides the target table.
                        If TableName Is Nothing AndAlso BaseTable <> String.Empty Then TableName = BaseTable
                        BaseColumns(ColumnName) = BaseColumn
                        If Schema.Columns.Contains("IsKey") AndAlso Not IsDBNull(Info("IsKey")) AndAlso CBool(Info("IsKey")) Then KeyColumns.Add(ColumnName)
                    Next
                End Using
            End Using
            ' When the source reports no base table, the name after the first FROM is used.
            If String.IsNullOrEmpty(TableName) Then TableName = TableOfQuery(_Query)
            If String.IsNullOrEmpty(TableName) Then Throw New InvalidOperationException("The changed rows cannot be written back: the query names no table.")
            ' Keys found by the AddWithKey fill are added too, so a key known to either source is
            ' used.
            For Each Key As DataColumn In _Table.PrimaryKey
                If Not KeyColumns.Contains(Key.ColumnName) Then KeyColumns.Add(Key.ColumnName)
            Next

            ' Only Added and Modified rows produce statements; AcceptChanges after the loop marks
            ' every row unchanged.
            For Each Row As DataRow In _Table.Rows
                Select Case Row.RowState
                    Case DataRowState.Added
                        Using Cmd As DbCommand = NewCommand(Nothing)
                            Dim Names As New List(Of String)
                            Dim Marks As New List(Of String)
                            For Each Column As KeyValuePair(Of String, String) In BaseColumns
                                Names.Add(Identifier(Column.Value))
                                Marks.Add(AddParameter(Cmd, Row(Column.Key)))
                            Next
                            ' Names and Marks are built in the same loop, so the nth column
                            ' matches the nth placeholder and parameter.
                            Cmd.CommandText = "INSERT INTO " & TableName & " (" & String.Join(", ", Names) & ") VALUES (" & String.Join(", ", Marks) & ")"
                            Cmd.ExecuteNonQuery()
                        End Using
                    Case DataRowState.Modified
                        Using Cmd As DbCommand = NewCommand(Nothing)
                            Dim Sets As New List(Of String)
                            For Each Column As KeyValuePair(Of String, String) In BaseColumns
                                ' Key columns are not set; they only locate the row.
                                If KeyColumns.Contains(Column.Key) Then Continue For
                                Sets.Add(Identifier(Column.Value) & " = " & AddParameter(Cmd, Row(Column.Key)))
                            Next
                            ' A row whose every column is a key has nothing to set and is skipped.
                            If Sets.Count = 0 Then Continue For
                            Dim Conditions As New List(Of String)
                            For Each Column As KeyValuePair(Of String, String) In BaseColumns
                                ' With keys, only key columns form the WHERE; with none, every
                                ' column does. With key ID and columns ID, Name, Qty this gives
                                ' UPDATE T SET Name = ?, Qty = ? WHERE ID = ?. The new values bind
                                ' to @p0 and @p1, the original ID to @p2.
                                If KeyColumns.Count > 0 AndAlso Not KeyColumns.Contains(Column.Key) Then Continue For
                                Dim Original As Object = Row(Column.Key, DataRowVersion.Original)
                                ' Original values are used so a changed key still finds its row. A
                                ' null original needs IS NULL because = NULL matches nothing.
                                If IsDBNull(Original) OrElse Original Is Nothing Then
                                    Conditions.Add(Identifier(Column.Value) & " IS NULL")
                                Else
                                    Conditions.Add(Identifier(Column.Value) & " = " & AddParameter(Cmd, Original))
                                End If
                            Next
                            Cmd.CommandText = "UPDATE " & TableName & " SET " & String.Join(", ", Sets) & " WHERE " & String.Join(" AND ", Conditions)
                            Cmd.ExecuteNonQuery()
                        End Using
                End Select
            Next
            _Table.AcceptChanges()
        End Sub

        Private Function NewCommand(ByVal CommandText As String) As DbCommand
            Dim Cmd As DbCommand = _Connection.CreateCommand()
            Cmd.CommandType = CommandType.Text
            Cmd.Transaction = _Transaction
            If CommandText IsNot Nothing Then Cmd.CommandText = CommandText
            Return Cmd
        End Function

        ''' <summary>Adds Value as the next parameter and returns its placeholder.</summary>
        Private Function AddParameter(ByVal Cmd As DbCommand, ByVal Value As Object) As String
            Dim Parameter As DbParameter = Cmd.CreateParameter()
            ' Names run @p0, @p1 and on, in the order the parameters are added.
            Parameter.ParameterName = "@p" & Cmd.Parameters.Count.ToString()
            Parameter.Value = If(Value, DBNull.Value)
            Cmd.Parameters.Add(Parameter)
            ' SqlClient binds by name, while ODBC and OLE DB bind "?" by position. That is why
            ' every caller adds parameters in the order their placeholders appear in the text, SET
            ' values before WHERE values.
            Return If(TypeOf _Connection Is SqlConnection, Parameter.ParameterName, "?")
        End Function

        ''' <summary>A column name as SQL text: quoted only when it is not a plain name.</summary>
        Private Function Identifier(ByVal Name As String) As String
            ' A name of letters, digits and underscores that does not start with a digit is left
            ' bare. Others, such as Order Date, are quoted with the quote character doubled
            ' inside: "Order Date", or `Order Date` for the MySql type.
            If Regex.IsMatch(Name, "^[A-Za-z_][A-Za-z0-9_]*$") Then Return Name
            If _RDBMStype = RDBMSType.MySql Then Return "`" & Name.Replace("`", "``") & "`"
            Return """" & Name.Replace("""", """""") & """"
        End Function

        Private Shared Function SchemaText(ByVal Schema As DataTable, ByVal Info As DataRow, ByVal Column As String) As String
            ' Empty when the provider has no such schema column or gives null for it.
            If Not Schema.Columns.Contains(Column) OrElse IsDBNull(Info(Column)) Then Return String.Empty
            Return Trim(Info(Column).ToString())
        End Function

        ''' <summary>The first table after FROM in a query, as written there.</summary>
        Private Shared Function TableOfQuery(ByVal Query As String) As String
            ' Accepts a bracketed, double-quoted or backtick-quoted name, or a run of characters
            ' up to whitespace, comma or parenthesis. FROM [Sales Data] s gives [Sales Data], and
            ' FROM dbo.Orders o gives dbo.Orders.
            Dim Found As Match = Regex.Match(Query, "\bFROM\s+(\[[^\]]+\]|""[^""]+""|`[^`]+`|[^\s,()]+)", RegexOptions.IgnoreCase)
            Return If(Found.Success, Found.Groups(1).Value, Nothing)
        End Function

        Private Function CreateAdapter() As DbDataAdapter
            ' Known providers are matched directly; any other uses the provider factory registered
            ' for the connection's type.
            If TypeOf _Connection Is OdbcConnection Then Return New OdbcDataAdapter()
            If TypeOf _Connection Is OleDbConnection Then Return New OleDbDataAdapter()
            If TypeOf _Connection Is SqlConnection Then Return New SqlDataAdapter()
            Return DbProviderFactories.GetFactory(_Connection).CreateDataAdapter()
        End Function

    End Class

End Namespace
