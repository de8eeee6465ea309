Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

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
        Private _Adapter As DbDataAdapter
        Private _Table As DataTable
        Private _Position As Integer = -1

        Public Sub New(ByVal Connection As DbConnection, ByVal Transaction As DbTransaction, ByVal Query As String, ByVal RDBMStype As Byte, ByVal UserName As String, ByVal Password As String)
            If Connection Is Nothing Then Throw New ArgumentNullException("Connection")
            _Connection = Connection
            _Transaction = Transaction
            _Query = Query
            _RDBMStype = RDBMStype
        End Sub

        ''' <summary>Puts the cursor before the first row.</summary>
        Public Sub ResetCursor()
            Load()
            _Position = -1
        End Sub

        ''' <summary>The next row, or Nothing after the last.</summary>
        Public Function MoveNext() As DataRow
            Load()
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
            Return _Table.NewRow()
        End Function

        ''' <summary>Adds a row made by GetEmptyRow; it is inserted in the table on Close.</summary>
        Public Sub InsertRow(ByVal Row As DataRow)
            Load()
            _Table.Rows.Add(Row)
        End Sub

        ''' <summary>Writes the changed and added rows back, then lets the rows go.</summary>
        Public Sub Close()
            Try
                If _Table IsNot Nothing AndAlso _Table.GetChanges() IsNot Nothing Then WriteBack()
            Finally
                If _Adapter IsNot Nothing Then _Adapter.Dispose()
                _Adapter = Nothing
                If _Table IsNot Nothing Then _Table.Dispose()
                _Table = Nothing
                _Position = -1
            End Try
        End Sub

        Private Sub Load()
            If _Table IsNot Nothing Then Return
            Dim SelectCommand As DbCommand = _Connection.CreateCommand()
            SelectCommand.CommandText = _Query
            SelectCommand.CommandType = CommandType.Text
            SelectCommand.Transaction = _Transaction
            _Adapter = CreateAdapter()
            _Adapter.SelectCommand = SelectCommand
            Dim Table As New DataTable
            Try
                ' Key columns let edited rows be written back by key.
                _Adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                _Adapter.Fill(Table)
            Catch ex As DbException
                ' Some drivers give no key information: the rows are read without it.
                Table = New DataTable
                _Adapter.MissingSchemaAction = MissingSchemaAction.Add
                _Adapter.Fill(Table)
            End Try
            _Table = Table
            _Position = -1
        End Sub

        Private Sub WriteBack()
            Dim Builder As DbCommandBuilder = CreateCommandBuilder()
            Builder.DataAdapter = _Adapter
            Dim Added As Boolean = _Table.GetChanges(DataRowState.Added) IsNot Nothing
            Dim Modified As Boolean = _Table.GetChanges(DataRowState.Modified) IsNot Nothing
            Dim Deleted As Boolean = _Table.GetChanges(DataRowState.Deleted) IsNot Nothing
            If Added Then _Adapter.InsertCommand = InTransaction(Builder.GetInsertCommand(True))
            If Modified Then _Adapter.UpdateCommand = InTransaction(Builder.GetUpdateCommand(True))
            If Deleted Then _Adapter.DeleteCommand = InTransaction(Builder.GetDeleteCommand(True))
            _Adapter.Update(_Table)
        End Sub

        Private Function InTransaction(ByVal Cmd As DbCommand) As DbCommand
            Cmd.Connection = _Connection
            Cmd.Transaction = _Transaction
            Return Cmd
        End Function

        Private Function CreateAdapter() As DbDataAdapter
            If TypeOf _Connection Is OdbcConnection Then Return New OdbcDataAdapter()
            If TypeOf _Connection Is OleDbConnection Then Return New OleDbDataAdapter()
            If TypeOf _Connection Is SqlConnection Then Return New SqlDataAdapter()
            Return DbProviderFactories.GetFactory(_Connection).CreateDataAdapter()
        End Function

        Private Function CreateCommandBuilder() As DbCommandBuilder
            If TypeOf _Connection Is OdbcConnection Then Return New OdbcCommandBuilder()
            If TypeOf _Connection Is OleDbConnection Then Return New OleDbCommandBuilder()
            If TypeOf _Connection Is SqlConnection Then Return New SqlCommandBuilder()
            Return DbProviderFactories.GetFactory(_Connection).CreateCommandBuilder()
        End Function

    End Class

End Namespace
