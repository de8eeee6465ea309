Imports System.IO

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

        ''' <summary>The object kept in the file, or Nothing when there is no such file.</summary>
        Friend Function ReadObject(Of T As Class)(ByVal fileName As String) As T
            If Not File.Exists(fileName) Then Return Nothing
            Return ModelFiles.Load(Of T)(fileName)
        End Function

    End Module

End Namespace
