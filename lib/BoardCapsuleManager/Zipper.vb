Imports System.IO
Imports System.IO.Compression

Namespace Global.BoardCapsuleManager

    ''' <summary>
    ''' Reads and writes single entries of zip archives (capsule files, procedure files). Entry
    ''' names use "/" inside the archive; a "\" in a name given here is read as "/".
    ''' </summary>
    Public NotInheritable Class Zipper

        ' One writer at a time across all archives; readers copy the entry out and close at once.
        Private Shared ReadOnly WriteLock As New Object

        Private Sub New()
        End Sub

        Friend Shared Function EntryName(ByVal Name As String) As String
            Return Name.Replace("\"c, "/"c).TrimStart("/"c)
        End Function

        Private Shared Function FindEntry(ByVal Archive As ZipArchive, ByVal Name As String, ByVal IgnoreCase As Boolean) As ZipArchiveEntry
            Dim wanted As String = EntryName(Name)
            Dim cmp As StringComparison = If(IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            ' The last of entries sharing a name wins, as it does when a name is written twice.
            Return Archive.Entries.LastOrDefault(Function(e) String.Equals(e.FullName.Replace("\"c, "/"c), wanted, cmp))
        End Function

        ''' <summary>
        ''' The content of one entry, as a stream positioned at its start. Throws
        ''' FileNotFoundException when the archive is missing, EntryNotFoundException when the entry is.
        ''' </summary>
        Public Shared Function ReadFromZip(ByVal ZipFile As String, ByVal Name As String) As Stream
            Using fs As FileStream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using zip As New ZipArchive(fs, ZipArchiveMode.Read)
                    Dim entry As ZipArchiveEntry = FindEntry(zip, Name, False)
                    If entry Is Nothing Then Throw New EntryNotFoundException(ZipFile, Name)
                    Dim ms As New MemoryStream
                    Using es As Stream = entry.Open()
                        es.CopyTo(ms)
                    End Using
                    ms.Position = 0
                    Return ms
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Writes Content (from its current position) as entry Name, creating the archive if it is
        ''' missing. An entry of that name is replaced when Overwrite is True; otherwise it makes
        ''' this throw an IOException.
        ''' </summary>
        Public Shared Sub WriteInZip(ByVal Content As Stream, ByVal ZipFile As String, ByVal Name As String, ByVal Overwrite As Boolean)
            Update(ZipFile,
                   Sub(zip)
                       Dim existing As ZipArchiveEntry = FindEntry(zip, Name, False)
                       Do While existing IsNot Nothing
                           If Not Overwrite Then Throw New IOException("Entry '" & Name & "' already exists in '" & ZipFile & "'.")
                           existing.Delete()
                           existing = FindEntry(zip, Name, False)
                       Loop
                       Dim entry As ZipArchiveEntry = zip.CreateEntry(EntryName(Name), CompressionLevel.Optimal)
                       entry.LastWriteTime = DateTimeOffset.Now
                       Using es As Stream = entry.Open()
                           Content.CopyTo(es)
                       End Using
                   End Sub)
        End Sub

        ''' <summary>Runs Change on the archive opened for update, creating the archive if it is missing.</summary>
        Friend Shared Sub Update(ByVal ZipFile As String, ByVal Change As Action(Of ZipArchive))
            Global.BoardUtilities.FileUtil.EnsureFolder(ZipFile)
            SyncLock WriteLock
                Using fs As FileStream = File.Open(ZipFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                    Using zip As New ZipArchive(fs, ZipArchiveMode.Update)
                        Change(zip)
                    End Using
                End Using
            End SyncLock
        End Sub

        ''' <summary>Removes entry Name; returns False when the archive or the entry is missing.</summary>
        Friend Shared Function DeleteInZip(ByVal ZipFile As String, ByVal Name As String) As Boolean
            If Not File.Exists(ZipFile) Then Return False
            Dim found As Boolean = False
            SyncLock WriteLock
                Using fs As FileStream = File.Open(ZipFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    Using zip As New ZipArchive(fs, ZipArchiveMode.Update)
                        Dim existing As ZipArchiveEntry = FindEntry(zip, Name, False)
                        Do While existing IsNot Nothing
                            existing.Delete()
                            found = True
                            existing = FindEntry(zip, Name, False)
                        Loop
                    End Using
                End Using
            End SyncLock
            Return found
        End Function

        ''' <summary>The last write time of entry Name, or Nothing when the archive or the entry is missing.</summary>
        Friend Shared Function EntryLastWriteTime(ByVal ZipFile As String, ByVal Name As String) As DateTime?
            If Not File.Exists(ZipFile) Then Return Nothing
            Using fs As FileStream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using zip As New ZipArchive(fs, ZipArchiveMode.Read)
                    Dim entry As ZipArchiveEntry = FindEntry(zip, Name, False)
                    If entry Is Nothing Then Return Nothing
                    Return entry.LastWriteTime.LocalDateTime
                End Using
            End Using
        End Function

        ''' <summary>The names of the file entries of the archive (folder entries left out).</summary>
        Public Shared Function ViewZipFiles(ByVal ZipFile As String) As List(Of String)
            Using fs As FileStream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using zip As New ZipArchive(fs, ZipArchiveMode.Read)
                    Return (From e In zip.Entries Where Not e.FullName.EndsWith("/") Select e.FullName).ToList
                End Using
            End Using
        End Function

        Public Shared Function FileExistsInZip(ByVal ZipFile As String, ByVal Name As String, ByVal IgnoreCase As Boolean) As Boolean
            If Not File.Exists(ZipFile) Then Return False
            Using fs As FileStream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using zip As New ZipArchive(fs, ZipArchiveMode.Read)
                    Return FindEntry(zip, Name, IgnoreCase) IsNot Nothing
                End Using
            End Using
        End Function

    End Class

End Namespace
