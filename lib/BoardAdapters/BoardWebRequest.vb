Imports System.IO
Imports System.Net
Imports System.Text
Imports BoardSharedStructures

Namespace Global.BoardAdapters.Utils

    ''' <summary>
    ''' Reads a data source given by address. "http://BoardConnector/n" names connector protocol
    ''' n of the database, whose query runs on a connector server; any other address (http, https,
    ''' ftp, file) is fetched as it is.
    ''' </summary>
    Public Class BoardWebRequest
        Private Const ConnectorHost As String = "BoardConnector"

        Private ReadOnly _Address As String
        Private ReadOnly _DbName As String
        Private ReadOnly _Callback As BoardConnectorStreamReaderCallback

        ''' <summary>Milliseconds to wait for the response and for each read.</summary>
        Public Property Timeout As Integer = 100000

        Private Sub New(ByVal Address As String, ByVal DbName As String, ByVal Callback As BoardConnectorStreamReaderCallback)
            _Address = Trim(Address)
            _DbName = DbName
            _Callback = Callback
        End Sub

        Public Shared Function Create(ByVal Address As String, ByVal DbName As String, ByVal Callback As BoardConnectorStreamReaderCallback) As BoardWebRequest
            If String.IsNullOrWhiteSpace(Address) Then Throw New ArgumentException("No address given.", "Address")
            Return New BoardWebRequest(Address, DbName, Callback)
        End Function

        ''' <summary>Sends the request and returns a reader over the response body.</summary>
        Public Function GetResponseStreamReader() As BoardConnectorStreamReader
            Dim Target As New Uri(_Address)
            If String.Equals(Target.Host, ConnectorHost, StringComparison.OrdinalIgnoreCase) Then
                Return ReadConnectorProtocol(Target)
            End If

            Dim Request As WebRequest = WebRequest.Create(Target)
            Request.Timeout = Timeout
            Dim HttpRequest As HttpWebRequest = TryCast(Request, HttpWebRequest)
            If HttpRequest IsNot Nothing Then
                HttpRequest.ReadWriteTimeout = Timeout
                HttpRequest.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            End If

            Dim Response As WebResponse = Request.GetResponse()
            Dim BodyEncoding As Encoding = Nothing
            Dim HttpResponse As HttpWebResponse = TryCast(Response, HttpWebResponse)
            If HttpResponse IsNot Nothing AndAlso Not String.IsNullOrEmpty(HttpResponse.CharacterSet) Then
                Try
                    BodyEncoding = Encoding.GetEncoding(HttpResponse.CharacterSet)
                Catch ex As ArgumentException
                    BodyEncoding = Nothing
                End Try
            End If
            Return New BoardConnectorStreamReader(Response.GetResponseStream(), BodyEncoding)
        End Function

        ''' <summary>
        ''' The query of a connector protocol runs on the connector server, which this server has
        ''' no client for: the protocol is looked up so that the error names it.
        ''' </summary>
        Private Function ReadConnectorProtocol(ByVal Target As Uri) As BoardConnectorStreamReader
            Dim ProtocolNr As Integer
            Dim LastSegment As String = Target.Segments(Target.Segments.Length - 1).Trim("/"c)
            If Not Integer.TryParse(LastSegment, ProtocolNr) Then
                Throw New ArgumentException("The connector address " & _Address & " names no protocol number.")
            End If
            Dim QueryName As String = Nothing
            If _Callback IsNot Nothing AndAlso _Callback.CallbackFunc IsNot Nothing Then
                Dim Protocol As AsciiDataReadProtocol = _Callback.CallbackFunc(_Callback.oStm, ProtocolNr)
                If Protocol Is Nothing Then
                    Throw New ArgumentException("Database " & _DbName & " has no connector protocol " & ProtocolNr & ".")
                End If
                QueryName = Protocol.BoardConnectorQueryName
            End If
            Throw New NotSupportedException(BoardConnectorUtils.Unavailable("query " & If(QueryName, "of protocol " & ProtocolNr) & " (database " & _DbName & ")"))
        End Function
    End Class

End Namespace
