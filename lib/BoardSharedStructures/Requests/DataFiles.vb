Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Global.BoardSharedStructures

    ''' <summary>Reads and writes the library's own data files under the Board folder.</summary>
    Friend Module DataFiles

        ''' <summary>Full path of a file under the Board folder, its folder created.</summary>
        Friend Function BoardFile(ByVal ParamArray parts As String()) As String
            Dim p As String = ServerSettings.Default.BoardFolder()
            For Each part In parts
                p = Path.Combine(p, part)
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            Return p
        End Function

        Friend Function ReadObject(Of T)(ByVal fileName As String) As T
            If Not File.Exists(fileName) Then Return Nothing
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return DirectCast(New BinaryFormatter().Deserialize(fs), T)
            End Using
        End Function

        ''' <summary>Writes to a temporary file first, then replaces the old one.</summary>
        Friend Sub WriteObject(ByVal fileName As String, ByVal value As Object)
            Dim tmp As String = fileName & ".tmp"
            Using fs As New FileStream(tmp, FileMode.Create, FileAccess.Write)
                Dim formatter As New BinaryFormatter
                formatter.Serialize(fs, value)
            End Using
            If File.Exists(fileName) Then File.Delete(fileName)
            File.Move(tmp, fileName)
        End Sub

    End Module

End Namespace
