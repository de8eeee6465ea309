Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Global.BoardSharedStructures

    ''' <summary>Reads and writes the model files kept in a database folder (binary serialization).</summary>
    Friend Module ModelFiles

        Friend Sub Save(Model As Object, FilePath As String)
            Dim folder As String = Path.GetDirectoryName(FilePath)
            If Not String.IsNullOrEmpty(folder) AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            ' Written to a temporary file first, so a failed write leaves the old file whole.
            Dim tmp As String = FilePath & ".tmp"
            Using fs As New FileStream(tmp, FileMode.Create, FileAccess.Write)
                Dim bf As New BinaryFormatter
                bf.Serialize(fs, Model)
            End Using
            If File.Exists(FilePath) Then File.Delete(FilePath)
            File.Move(tmp, FilePath)
        End Sub

        Friend Function Load(Of T As Class)(FilePath As String) As T
            Using fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return TryCast(New BinaryFormatter().Deserialize(fs), T)
            End Using
        End Function

        ''' <summary>Every model of type T in the folder's files with this extension; files that do not read are skipped.</summary>
        Friend Function LoadAll(Of T As Class)(Folder As String, Extension As String) As List(Of T)
            Dim res As New List(Of T)
            If String.IsNullOrEmpty(Folder) OrElse Not Directory.Exists(Folder) Then Return res
            Dim files As String() = Directory.GetFiles(Folder, "*" & Extension)
            Array.Sort(files, StringComparer.OrdinalIgnoreCase)
            For Each f As String In files
                Try
                    Dim m As T = Load(Of T)(f)
                    If m IsNot Nothing Then res.Add(m)
                Catch ex As Exception
                End Try
            Next
            Return res
        End Function

    End Module

End Namespace
