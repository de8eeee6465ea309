' Converts objects to and from files, byte arrays and streams. File writers go through FileUtil,
' which creates the folder first. The object is written to a .tmp beside the target, and
' ReplaceWith then puts it in place. Byte arrays use the binary formatter, optionally through a
' DeflateStream, and the reader must be given the same compression choice the writer used.
' DeserializeCapsuleFromStream looks at the first non-blank byte to choose between data-contract
' XML and the binary formatter.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace Global.BoardUtilities

    ''' <summary>
    ''' Objects to and from files, byte arrays and streams: binary files and byte arrays through the
    ''' binary formatter (byte arrays optionally deflated), settings files through the XML
    ''' serializer.
    ''' </summary>
    Public NotInheritable Class SerializationHelper

        Private Sub New()
        End Sub

#Region "Binary files"

        ''' <summary>Writes obj to path (folder created when missing), replacing the file.</summary>
        Public Shared Sub SerializeToBinaryFile(ByVal obj As Object, ByVal path As String)
            FileUtil.EnsureFolder(path)
            ' Writing to .tmp first means a failed serialization leaves the existing file
            ' untouched.
            Dim tmp As String = path & ".tmp"
            Using fs As New FileStream(tmp, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim bf As New BinaryFormatter()
                bf.Serialize(fs, obj)
            End Using
            FileUtil.ReplaceWith(tmp, path)
        End Sub

        Public Shared Function DeserializeFromBinaryFile(ByVal path As String) As Object
            ' FileShare.Read lets other readers open the file at the same time but refuses writers
            ' while it is open.
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return New BinaryFormatter().Deserialize(fs)
            End Using
        End Function

#End Region

#Region "Byte arrays"

        Public Shared Function SerializeToBytes(ByVal obj As Object, Optional ByVal compress As Boolean = False) As Byte()
            Using ms As New MemoryStream()
                If compress Then
                    ' leaveOpen True keeps ms usable after the deflate stream closes. Closing it
                    ' is what flushes the last compressed block, so ToArray must come after this
                    ' Using.
                    Using ds As New DeflateStream(ms, CompressionMode.Compress, True)
                        Dim bf As New BinaryFormatter()
                        bf.Serialize(ds, obj)
                    End Using
                Else
                    Dim bf As New BinaryFormatter()
                    bf.Serialize(ms, obj)
                End If
                Return ms.ToArray()
            End Using
        End Function

        Public Shared Function DeserializeFromBytes(ByVal bytes As Byte(), Optional ByVal compressed As Boolean = False) As Object
            ' Null or empty input yields Nothing rather than a formatter error.
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
            Using ms As New MemoryStream(bytes)
                Dim bf As New BinaryFormatter()
                ' Bytes written with compress True must be read with compressed True, and the
                ' reverse, or the formatter fails on the stream.
                If compressed Then
                    Using ds As New DeflateStream(ms, CompressionMode.Decompress)
                        Return bf.Deserialize(ds)
                    End Using
                End If
                Return bf.Deserialize(ms)
            End Using
        End Function

#End Region

#Region "XML files"

        Public Shared Sub SerializeToXmlFile(Of T)(ByVal obj As T, ByVal path As String)
            FileUtil.EnsureFolder(path)
            Dim tmp As String = path & ".tmp"
            Dim xs As New XmlSerializer(GetType(T))
            ' UTF8Encoding(False) writes no byte-order mark.
            Using sw As New StreamWriter(tmp, False, New UTF8Encoding(False))
                xs.Serialize(sw, obj)
            End Using
            FileUtil.ReplaceWith(tmp, path)
        End Sub

        Public Shared Function DeserializeFromXmlFile(Of T)(ByVal path As String) As T
            Dim xs As New XmlSerializer(GetType(T))
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return CType(xs.Deserialize(fs), T)
            End Using
        End Function

#End Region

#Region "Streams and strings"

        ''' <summary>Reads the stream from its current position to the end as UTF-8 text.</summary>
        Public Shared Function FromStreamToString(ByVal stream As Stream) As String
            ' A byte-order mark for another encoding overrides UTF-8. leaveOpen True leaves the
            ' caller's stream open after reading.
            Using sr As New StreamReader(stream, Encoding.UTF8, True, 4096, True)
                Return sr.ReadToEnd()
            End Using
        End Function

        ''' <summary>The UTF-8 bytes of text in a new stream positioned at its start.</summary>
        Public Shared Function FromStringToStream(ByVal text As String) As Stream
            ' Nothing becomes an empty stream; no byte-order mark is added.
            Return New MemoryStream(New UTF8Encoding(False).GetBytes(If(text, String.Empty)))
        End Function

        ''' <summary>
        ''' Reads a capsule definition (the Capsule.bcps entry of a .cpsx archive). The entry is
        ''' either the capsule object written by the binary formatter or its data-contract XML.
        ''' </summary>
        Public Shared Function DeserializeCapsuleFromStream(ByVal stream As Stream) As Object
            Dim bytes As Byte()
            Using ms As New MemoryStream()
                ' Copies from the stream's current position, so bytes already read are not seen.
                ' The whole entry is held in memory so its first bytes can be inspected and then
                ' read again from the start.
                stream.CopyTo(ms)
                bytes = ms.ToArray()
            End Using
            If bytes.Length = 0 Then Throw New SerializationException("Empty capsule definition")
            If LooksLikeXml(bytes) Then
                Using ms As New MemoryStream(bytes)
                    ' Max quotas lift the reader's size limits for large capsules; False in
                    ' ReadObject skips the root element name check.
                    Using xr As XmlDictionaryReader = XmlDictionaryReader.CreateTextReader(ms, XmlDictionaryReaderQuotas.Max)
                        Dim dcs As New DataContractSerializer(GetType(Global.BoardSharedStructures.Capsule))
                        Return dcs.ReadObject(xr, False)
                    End Using
                End Using
            End If
            ' Anything not starting with '<' is handed to the binary formatter.
            Using ms As New MemoryStream(bytes)
                Return New BinaryFormatter().Deserialize(ms)
            End Using
        End Function

        Private Shared Function LooksLikeXml(ByVal bytes As Byte()) As Boolean
            Dim i As Integer = 0
            ' Skips a UTF-8 byte-order mark, then spaces, tabs, line feeds and carriage returns.
            ' Example: EF BB BF 0D 0A 3C gives i = 3, then 5, and byte 5 is '<', so True;
            ' all-blank input gives False.
            If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then i = 3
            While i < bytes.Length AndAlso (bytes(i) = 32 OrElse bytes(i) = 9 OrElse bytes(i) = 10 OrElse bytes(i) = 13)
                i += 1
            End While
            Return i < bytes.Length AndAlso bytes(i) = AscW("<"c)
        End Function

#End Region

    End Class

    Friend Module FileUtil

        Friend Sub EnsureFolder(ByVal path As String)
            ' A bare file name has no folder part, so nothing is created and the file is written
            ' relative to the current directory.
            Dim dir As String = IO.Path.GetDirectoryName(path)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        End Sub

        ''' <summary>Moves a finished temporary file over the target, so a reader never sees half a file.</summary>
        Friend Sub ReplaceWith(ByVal tmp As String, ByVal path As String)
            ' File.Move fails when the target exists, hence the delete first; between the two
            ' calls the target path is absent.
            If File.Exists(path) Then File.Delete(path)
            File.Move(tmp, path)
        End Sub

    End Module

End Namespace
