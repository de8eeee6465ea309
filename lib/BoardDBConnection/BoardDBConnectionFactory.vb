Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports BoardSharedStructures

Namespace Global.BoardDBConnection

    ''' <summary>
    ''' Opens the relational source a named connection describes. OLE DB strings (with
    ''' "Provider=") go to System.Data.OleDb; every other string, ODBC ones and "DSN=name", goes to
    ''' System.Data.Odbc. User and password, when given, are added to the string.
    ''' </summary>
    Public Class BoardDBConnectionFactory
        Private ReadOnly _ConnectionString As String
        Private ReadOnly _TimeOut As Integer
        Private _Connection As DbConnection

        ''' <param name="TimeOut">Seconds for connecting and for each command; 0 waits without limit.</param>
        Public Sub New(ByVal ConnectionString As String, ByVal UserName As String, ByVal Password As String, ByVal TimeOut As Integer)
            _ConnectionString = BuildConnectionString(Trim(ConnectionString), UserName, Password)
            _TimeOut = Math.Max(TimeOut, 0)
        End Sub

        ''' <summary>The connection (made on first use, not opened).</summary>
        Public ReadOnly Property Connection As DbConnection
            Get
                If _Connection Is Nothing Then
                    If IsOleDb(_ConnectionString) Then
                        _Connection = New OleDbConnection(_ConnectionString)
                    Else
                        Dim Odbc As New OdbcConnection(_ConnectionString)
                        Odbc.ConnectionTimeout = _TimeOut
                        AddHandler Odbc.StateChange, AddressOf OdbcMetaData.OnStateChange
                        _Connection = Odbc
                    End If
                End If
                Return _Connection
            End Get
        End Property

        ''' <summary>A new command on the connection, with the factory's time-out.</summary>
        Public ReadOnly Property Command As DbCommand
            Get
                Dim Cmd As DbCommand = Connection.CreateCommand()
                Cmd.CommandTimeout = _TimeOut
                Return Cmd
            End Get
        End Property

        ''' <summary>
        ''' The number of rows Query returns: counted by the source over the query as a derived
        ''' table, or, where the source refuses that (a CSV driver, an ORDER BY inside), by reading
        ''' the rows.
        ''' </summary>
        Public Function GetQueryCount(ByVal Connection As DbConnection, ByVal Query As String, ByVal RDBMS As RDBMSType) As Integer
            Dim Inner As String = Trim(Query).TrimEnd(";"c)
            If RDBMS <> RDBMSType.CSV Then
                Try
                    Using Cmd As DbCommand = Connection.CreateCommand()
                        Cmd.CommandTimeout = _TimeOut
                        Cmd.CommandText = "SELECT COUNT(*) FROM (" & Inner & ") BCNT"
                        Return Convert.ToInt32(Cmd.ExecuteScalar())
                    End Using
                Catch ex As DbException
                    ' Counted by reading below.
                End Try
            End If
            Dim Count As Integer = 0
            Using Cmd As DbCommand = Connection.CreateCommand()
                Cmd.CommandTimeout = _TimeOut
                Cmd.CommandText = Inner
                Using Reader As DbDataReader = Cmd.ExecuteReader()
                    While Reader.Read()
                        Count += 1
                    End While
                End Using
            End Using
            Return Count
        End Function

        Friend Shared Function IsOleDb(ByVal ConnectionString As String) As Boolean
            Return ConnectionString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Shared Function BuildConnectionString(ByVal ConnectionString As String, ByVal UserName As String, ByVal Password As String) As String
            If String.IsNullOrEmpty(UserName) Then Return ConnectionString
            Dim OleDb As Boolean = IsOleDb(ConnectionString)
            Dim Builder As New DbConnectionStringBuilder(Not OleDb)
            Builder.ConnectionString = ConnectionString
            Dim UserKey As String = If(OleDb, "User ID", "UID")
            Dim PasswordKey As String = If(OleDb, "Password", "PWD")
            If Not (Builder.ContainsKey(UserKey) OrElse Builder.ContainsKey("User") OrElse Builder.ContainsKey("User ID")) Then Builder(UserKey) = UserName
            If Not String.IsNullOrEmpty(Password) AndAlso Not (Builder.ContainsKey(PasswordKey) OrElse Builder.ContainsKey("Password")) Then Builder(PasswordKey) = Password
            Return Builder.ConnectionString
        End Function
    End Class

End Namespace
