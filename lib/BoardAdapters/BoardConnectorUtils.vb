' Stand-in for the connector server's client, which can't be had here: every call fails with a NotSupportedException.
Imports BoardSharedStructures

Namespace Global.BoardAdapters.Utils

    ''' <summary>
    ''' The calls a data reader makes to a connector server: its queries, connections, adapters and
    ''' query results. This server has no client for a connector server, so every call fails with
    ''' a NotSupportedException that says so.
    ''' </summary>
    Public Class BoardConnectorUtils

        ''' <summary>
        ''' Builds the text each method below puts in its NotSupportedException by inserting What
        ''' into one fixed sentence. For example, "query list" gives "...so the connector query list
        ''' cannot be served."
        ''' </summary>
        Friend Shared Function Unavailable(ByVal What As String) As String
            Return "No connector server can be reached from this server, so the connector " & What & " cannot be served."
        End Function

        ''' <summary>
        ''' Throws before anything is read, so callers get no list, not even an empty one. A loop
        ''' over the result must catch NotSupportedException first.
        ''' </summary>
        Public Function GetQueries() As List(Of BoardConnectorQuery)
            Throw New NotSupportedException(Unavailable("query list"))
        End Function

        ''' <summary>
        ''' Queries is never read or stored, so Nothing and a real list raise the same exception,
        ''' and nothing is written.
        ''' </summary>
        Public Sub SetQueries(ByVal Queries As List(Of BoardConnectorQuery))
            Throw New NotSupportedException(Unavailable("query list"))
        End Sub

        ''' <summary>
        ''' Uses the same "connection list" wording as SetConnections, so the message alone does not
        ''' tell a read from a write.
        ''' </summary>
        Public Function GetConnections() As List(Of BoardConnectorConnection)
            Throw New NotSupportedException(Unavailable("connection list"))
        End Function

        Public Sub SetConnections(ByVal Connections As List(Of BoardConnectorConnection))
            Throw New NotSupportedException(Unavailable("connection list"))
        End Sub

        ''' <summary>
        ''' No argument is checked, so a null adapter, query or connection still ends in
        ''' NotSupportedException and never in ArgumentNullException.
        ''' </summary>
        Public Function ExecuteQuery(ByVal Adapter As BoardConnectorAdapter, ByVal Query As BoardConnectorQuery, ByVal Connection As BoardConnectorConnection) As DataTable
            Throw New NotSupportedException(Unavailable("query result"))
        End Function

        Public Function QueryFields(ByVal Adapter As BoardConnectorAdapter, ByVal Query As BoardConnectorQuery, ByVal Connection As BoardConnectorConnection) As List(Of BoardConnectorField)
            Throw New NotSupportedException(Unavailable("query fields"))
        End Function

        ''' <summary>
        ''' Never returns False. A caller that tests the Boolean for a failed sign-in gets an
        ''' exception instead, and Logout behaves the same way.
        ''' </summary>
        Public Function Login(ByVal Adapter As BoardConnectorAdapter, ByVal Connection As BoardConnectorConnection) As Boolean
            Throw New NotSupportedException(Unavailable("sign-in"))
        End Function

        Public Function Logout(ByVal Adapter As BoardConnectorAdapter, ByVal Connection As BoardConnectorConnection) As Boolean
            Throw New NotSupportedException(Unavailable("sign-out"))
        End Function

        Public Function GetAllTables(ByVal Adapter As BoardConnectorAdapter, ByVal Connection As BoardConnectorConnection) As IList(Of BoardConnectorTable)
            Throw New NotSupportedException(Unavailable("table list"))
        End Function

        Public Function GetAllFields(ByVal Adapter As BoardConnectorAdapter, ByVal Table As BoardConnectorTable, ByVal Connection As BoardConnectorConnection) As IList(Of BoardConnectorField)
            Throw New NotSupportedException(Unavailable("field list"))
        End Function

        ''' <summary>
        ''' The query text is not inspected, and no count string is ever returned.
        ''' </summary>
        Public Function ExecuteCount(ByVal Adapter As BoardConnectorAdapter, ByVal Query As String, ByVal Connection As BoardConnectorConnection) As String
            Throw New NotSupportedException(Unavailable("row count"))
        End Function

        Public Function GetRepositoryMetadataList() As BoardConnectorRepositoryMetadata
            Throw New NotSupportedException(Unavailable("query repository"))
        End Function

        ''' <summary>
        ''' This is the only message that carries an argument, the query name.
        ''' </summary>
        Public Function GetQueryMetadata(ByVal QueryName As String) As BoardConnectorQueryMetaData
            Throw New NotSupportedException(Unavailable("metadata of query " & QueryName))
        End Function

    End Class

End Namespace
