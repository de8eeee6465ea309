' Fetches the metadata a SAP extraction server publishes and turns the JSON into
' SAPRepositoryMetadata or SAPQueryMetaData with Json.NET. Both public methods build an address,
' let ReadText download the whole response body as text, and then fill in empty lists and a query
' name so callers never get Nothing back.
Imports System.IO
Imports System.Net
Imports BoardSharedStructures
Imports Newtonsoft.Json

Namespace Global.BoardAdapters

    ''' <summary>
    ''' Reads the metadata a SAP extraction server publishes at its address, as JSON documents:
    ''' the address itself gives the repository ({"Queries": [names]}), and the address followed by
    ''' "/" and a query name gives that query ({"QueryName": name, "Fields": [names]}).
    ''' </summary>
    Public Class SAPUtils

        Public Function GetRepositoryMetadataList(ByVal ConnectionURL As String) As SAPRepositoryMetadata
            Dim Result As SAPRepositoryMetadata = JsonConvert.DeserializeObject(Of SAPRepositoryMetadata)(ReadText(ConnectionURL))
            ' An empty body or the JSON literal null makes DeserializeObject return Nothing, so an
            ' empty repository is built instead.
            If Result Is Nothing Then Result = New SAPRepositoryMetadata
            If Result.Queries Is Nothing Then Result.Queries = New List(Of String)
            Return Result
        End Function

        Public Function GetQueryMetadata(ByVal ConnectionURL As String, ByVal QueryName As String) As SAPQueryMetaData
            If String.IsNullOrWhiteSpace(QueryName) Then Throw New ArgumentException("No query named.", "QueryName")
            ' The trailing "/" is dropped before one is added, so ".../sap" and ".../sap/" both
            ' give ".../sap/Sales%20Plan" for " Sales Plan "; escaping keeps a "/" in the name
            ' inside one segment.
            Dim Address As String = ConnectionURL.TrimEnd("/"c) & "/" & Uri.EscapeDataString(Trim(QueryName))
            Dim Result As SAPQueryMetaData = JsonConvert.DeserializeObject(Of SAPQueryMetaData)(ReadText(Address))
            If Result Is Nothing Then Result = New SAPQueryMetaData
            ' When the server omits QueryName, the trimmed requested name is used.
            If String.IsNullOrEmpty(Result.QueryName) Then Result.QueryName = Trim(QueryName)
            If Result.Fields Is Nothing Then Result.Fields = New List(Of String)
            Return Result
        End Function

        Private Shared Function ReadText(ByVal Address As String) As String
            ' The parameter is named ConnectionURL because both callers pass their address
            ' straight through.
            If String.IsNullOrWhiteSpace(Address) Then Throw New ArgumentException("No server address given.", "ConnectionURL")
            Dim Request As WebRequest = WebRequest.Create(New Uri(Trim(Address)))
            Using Response As WebResponse = Request.GetResponse()
                ' StreamReader's default decoding is UTF-8, with a byte order mark taking
                ' precedence.
                Using Reader As New StreamReader(Response.GetResponseStream())
                    Return Reader.ReadToEnd()
                End Using
            End Using
        End Function

    End Class

End Namespace
