Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression

Namespace Global.BoardUtilities

    ''' <summary>
    ''' Entries of a database's zip archives (cube attachments in .bmb files, Federator.dat):
    ''' write, replace, read and delete one entry. Calls on the same archive are serialized.
    ''' </summary>
    Public NotInheritable Class DBZipper

        Private Shared ReadOnly Locks As New ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        Private Shared Function LockOf(ByVal zipPath As String) As Object
            Return Locks.GetOrAdd(Path.GetFullPath(zipPath), Function(k) New Object)
        End Function

        ''' <summary>Stores the stream's content (from its current position) as entryName, replacing it.</summary>
        Public Shared Sub WriteInZip(ByVal content As Stream, ByVal zipPath As String, ByVal entryName As String)
            SyncLock LockOf(zipPath)
                FileUtil.EnsureFolder(zipPath)
                Using fs As New FileStream(zipPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                    Using zip As New ZipArchive(fs, ZipArchiveMode.Update)
                        Dim old As ZipArchiveEntry = zip.GetEntry(entryName)
                        If old IsNot Nothing Then old.Delete()
                        Using es As Stream = zip.CreateEntry(entryName, CompressionLevel.Optimal).Open()
                            content.CopyTo(es)
                        End Using
                    End Using
                End Using
            End SyncLock
        End Sub

        ''' <summary>Stores the file sourceFile as entryName in the archive, replacing it.</summary>
        Public Shared Sub WriteInZip(ByVal entryName As String, ByVal zipPath As String, ByVal sourceFile As String)
            Using src As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                WriteInZip(src, zipPath, entryName)
            End Using
        End Sub

        ''' <summary>A copy of the entry in memory, positioned at its start; the caller disposes it.</summary>
        Public Shared Function ReadFromZip(ByVal zipPath As String, ByVal entryName As String) As Stream
            SyncLock LockOf(zipPath)
                Using fs As New FileStream(zipPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using zip As New ZipArchive(fs, ZipArchiveMode.Read)
                        Dim entry As ZipArchiveEntry = zip.GetEntry(entryName)
                        If entry Is Nothing Then Throw New FileNotFoundException("No entry " & entryName & " in " & zipPath, entryName)
                        Dim ms As New MemoryStream()
                        Using es As Stream = entry.Open()
                            es.CopyTo(ms)
                        End Using
                        ms.Position = 0
                        Return ms
                    End Using
                End Using
            End SyncLock
        End Function

        ''' <summary>Removes the entry; a missing archive or entry is left as it is.</summary>
        Public Shared Sub DeleteInZip(ByVal zipPath As String, ByVal entryName As String)
            SyncLock LockOf(zipPath)
                If Not File.Exists(zipPath) Then Exit Sub
                Using fs As New FileStream(zipPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    Using zip As New ZipArchive(fs, ZipArchiveMode.Update)
                        Dim entry As ZipArchiveEntry = zip.GetEntry(entryName)
                        If entry IsNot Nothing Then entry.Delete()
                    End Using
                End Using
            End SyncLock
        End Sub

    End Class

End Namespace
