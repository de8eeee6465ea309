Imports System.IO
Imports System.Text

Namespace Global.BoardAdapters.Utils

    ''' <summary>
    ''' Reads the lines of a data source: a text or CSV file, or the body of a URL response. The
    ''' file is opened shared, so it can be read while another process still writes it.
    ''' </summary>
    Public Class BoardConnectorStreamReader
        Inherits StreamReader

        ''' <summary>Opens FilePath in the named encoding (UTF-8 when blank); a byte order mark wins.</summary>
        Public Sub New(ByVal FilePath As String, ByVal EncodingName As String)
            MyBase.New(New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), GetEncoding(EncodingName), True)
        End Sub

        ''' <summary>Reads Source in the given encoding; a byte order mark wins.</summary>
        Public Sub New(ByVal Source As Stream, ByVal SourceEncoding As Encoding)
            MyBase.New(Source, If(SourceEncoding, New UTF8Encoding(False)), True)
        End Sub

        ''' <summary>The encoding of a name such as "utf-8" or "windows-1252"; UTF-8 when blank.</summary>
        Private Shared Function GetEncoding(ByVal EncodingName As String) As Encoding
            If String.IsNullOrWhiteSpace(EncodingName) Then Return New UTF8Encoding(False)
            Return Encoding.GetEncoding(Trim(EncodingName))
        End Function
    End Class

End Namespace
