Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports BoardSharedStructures.Security

Namespace Global.BoardCapsuleManager

    ''' <summary>
    ''' The capsule store: the folder tree under &lt;base&gt;\Capsules and its .cpsx files. A capsule
    ''' file is a zip holding Capsule.bcps (the definition), one &lt;guid&gt;.bscr per screen,
    ''' procedures (*.bpr), media (Media/&lt;guid&gt;) and the tile properties. Paths given by callers
    ''' are relative to the Capsules folder ("Sales\Budget.cpsx"); a path under it given in full is
    ''' accepted too. Every call that names a capsule or folder checks the caller's profile against
    ''' its capsule folders.
    ''' </summary>
    Partial Public NotInheritable Class BoardCapsuleManager

        Friend Const CapsuleDefinitionEntry As String = "Capsule.bcps"
        Friend Const ScreenExtension As String = ".bscr"
        Friend Const TimeFormat As String = "yyyy-MM-dd HH:mm:ss"

        Private Shared _BasePath As String

        Private Sub New()
        End Sub

#Region "Paths and rights"

        ''' <summary>
        ''' The board folder (the engine's pathBASE). When not set, it is ServerSettings.Default.BoardPath
        ''' with "\Board" added, as the engine derives it.
        ''' </summary>
        Public Shared Property BasePath As String
            Get
                If String.IsNullOrEmpty(_BasePath) Then Return ExtendBoardPath(Global.BoardSharedStructures.ServerSettings.Default.BoardPath)
                Return _BasePath
            End Get
            Set(value As String)
                _BasePath = value
            End Set
        End Property

        Private Shared Function ExtendBoardPath(ByVal ThisPath As String) As String
            If String.IsNullOrEmpty(ThisPath) Then Return "c:\Board"
            Dim lower As String = ThisPath.ToLowerInvariant
            If lower.EndsWith("\board") OrElse lower.EndsWith("/board") Then Return ThisPath
            If lower.EndsWith("\board\") OrElse lower.EndsWith("/board/") Then Return ThisPath.Substring(0, ThisPath.Length - 1)
            If ThisPath.EndsWith("\") OrElse ThisPath.EndsWith("/") Then Return ThisPath & "Board"
            Return ThisPath & "\Board"
        End Function

        ''' <summary>A path with its separators turned into this system's own.</summary>
        Friend Shared Function NativePath(ByVal ThisPath As String) As String
            Return ThisPath.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        End Function

        ''' <summary>The Capsules folder, in full.</summary>
        Public Shared ReadOnly Property CAPSULE_DIR As String
            Get
                Return NativePath(BasePath & "\Capsules")
            End Get
        End Property

        ''' <summary>
        ''' A caller's path made relative to the Capsules folder, with "\" separators and no leading
        ''' one. A path that leaves the Capsules folder is refused.
        ''' </summary>
        Friend Shared Function RelativePath(ByVal CallerPath As String) As String
            If CallerPath Is Nothing Then Throw New ArgumentNullException("path")
            Dim rel As String = CallerPath.Trim.Replace("/"c, "\"c)
            Dim root As String = CAPSULE_DIR.Replace("/"c, "\"c)
            If rel.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then rel = rel.Substring(root.Length)
            rel = rel.Trim("\"c)
            For Each part As String In rel.Split("\"c)
                If part = ".." OrElse part = "." Then Throw New UnauthorizedAccessException("The path '" & CallerPath & "' leaves the Capsules folder.")
            Next
            Return rel
        End Function

        ''' <summary>The full path of a capsule file or folder given by a caller.</summary>
        Friend Shared Function FullPath(ByVal CallerPath As String) As String
            Dim rel As String = RelativePath(CallerPath)
            If rel = String.Empty Then Return CAPSULE_DIR
            Return Path.Combine(CAPSULE_DIR, NativePath(rel))
        End Function

        ''' <summary>The folder part of a relative path ("" for the Capsules folder itself).</summary>
        Private Shared Function FolderOf(ByVal Rel As String) As String
            Dim i As Integer = Rel.LastIndexOf("\"c)
            Return If(i < 0, String.Empty, Rel.Substring(0, i))
        End Function

        ''' <summary>
        ''' Refuses a caller whose profile does not reach Folder (relative to Capsules): the main
        ''' folder needs AllowCapsulesMainFolder; below it, a non-empty CapsulesFolders list either
        ''' allows only the folders it names (Allow) or refuses them (Deny). Admins reach every folder;
        ''' no profile means an internal caller.
        ''' </summary>
        Friend Shared Sub CheckFolder(ByVal Folder As String, ByVal SecProfile As BoardSecurityProfile)
            If SecProfile Is Nothing Then Exit Sub
            If SecProfile.IsAdmin Then Exit Sub
            If Folder = String.Empty Then
                If Not SecProfile.AllowCapsulesMainFolder Then Throw Denied(Folder)
                Exit Sub
            End If
            Dim folders As List(Of String) = SecProfile.CapsulesFolders
            If folders Is Nothing OrElse folders.Count = 0 Then Exit Sub
            Dim found As Boolean = False
            For Each name As String In folders
                If name IsNot Nothing AndAlso String.Equals(name.Replace("/"c, "\"c).Trim("\"c), Folder, StringComparison.OrdinalIgnoreCase) Then
                    found = True
                    Exit For
                End If
            Next
            If SecProfile.AllowCapsulesFolders = Global.BoardSharedStructures.CapsulesAccessMode.Allow Then
                If Not found Then Throw Denied(Folder)
            ElseIf SecProfile.AllowCapsulesFolders = Global.BoardSharedStructures.CapsulesAccessMode.Deny Then
                If found Then Throw Denied(Folder)
            End If
        End Sub

        Private Shared Function Denied(ByVal Folder As String) As Exception
            Return New UnauthorizedAccessException("The profile does not allow the capsule folder '\" & Folder & "'.")
        End Function

        ''' <summary>Checks the caller's rights on the capsule and returns its full path.</summary>
        Friend Shared Function CapsuleFullPath(ByVal CallerPath As String, ByVal SecProfile As BoardSecurityProfile) As String
            Dim rel As String = RelativePath(CallerPath)
            If rel = String.Empty Then Throw New ArgumentException("No capsule named.", "path")
            CheckFolder(FolderOf(rel), SecProfile)
            Return Path.Combine(CAPSULE_DIR, NativePath(rel))
        End Function

        ''' <summary>Like CapsuleFile, and the capsule must exist.</summary>
        Friend Shared Function ExistingCapsuleFile(ByVal CallerPath As String, ByVal SecProfile As BoardSecurityProfile) As String
            Dim full As String = CapsuleFullPath(CallerPath, SecProfile)
            If Not File.Exists(full) Then Throw New FileNotFoundException("Capsule not found.", CallerPath)
            Return full
        End Function

        ''' <summary>Checks the caller's rights on the folder that holds the named folder; returns the named folder in full.</summary>
        Private Shared Function FolderPath(ByVal CallerPath As String, ByVal SecProfile As BoardSecurityProfile) As String
            Dim rel As String = RelativePath(CallerPath)
            If rel = String.Empty Then Throw New ArgumentException("No folder named.", "path")
            CheckFolder(FolderOf(rel), SecProfile)
            CheckFolder(rel, SecProfile)
            Return Path.Combine(CAPSULE_DIR, NativePath(rel))
        End Function

        Friend Shared Function FormatTime(ByVal Value As DateTime) As String
            Return Value.ToString(TimeFormat, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function ToMemory(ByVal Source As Stream) As MemoryStream
            Dim ms As New MemoryStream
            If Source IsNot Nothing Then Source.CopyTo(ms)
            ms.Position = 0
            Return ms
        End Function

#End Region

#Region "Tree"

        ''' <summary>
        ''' The capsule folders and .cpsx files under Capsules. Unless IgnoreProfile, a folder the
        ''' profile does not reach is shown without its capsules and cannot be selected, and is left
        ''' out when no folder below it is reached either.
        ''' </summary>
        Public Shared Function GetCapsulesTree(ByVal SecProfile As BoardSecurityProfile, ByVal IgnoreProfile As Boolean) As Global.BoardUtilities.FullSelectableDirectory
            Dim root As Global.BoardUtilities.FullSelectableDirectory = Tree()
            Prune(root, String.Empty, If(IgnoreProfile, Nothing, SecProfile))
            Return root
        End Function

        Private Shared Function Reaches(ByVal Folder As String, ByVal SecProfile As BoardSecurityProfile) As Boolean
            Try
                CheckFolder(Folder, SecProfile)
                Return True
            Catch ex As UnauthorizedAccessException
                Return False
            End Try
        End Function

        ''' <summary>Cuts a tree node down to capsules and the profile's folders; False when nothing of it is left to show.</summary>
        Private Shared Function Prune(ByVal Node As Global.BoardUtilities.FullSelectableDirectory, ByVal Folder As String, ByVal SecProfile As BoardSecurityProfile) As Boolean
            Node.Files.RemoveAll(Function(f) Not f.EndsWith(".cpsx", StringComparison.OrdinalIgnoreCase))
            Dim reached As Boolean = Reaches(Folder, SecProfile)
            If Not reached Then
                Node.IsSelectable = False
                Node.Files.Clear()
            End If
            Node.Directories.RemoveAll(Function(child) Not Prune(child, If(Folder = String.Empty, child.Name, Folder & "\" & child.Name), SecProfile))
            Return reached OrElse Node.Directories.Count > 0
        End Function

        Private Shared Function Tree() As Global.BoardUtilities.FullSelectableDirectory
            Directory.CreateDirectory(CAPSULE_DIR)
            Return Global.BoardUtilities.FullTreeBuilder.BuildTree(New DirectoryInfo(CAPSULE_DIR))
        End Function

        Public Shared Function MakeDirectory(ByVal path As String, ByVal SecProfile As BoardSecurityProfile) As Global.BoardUtilities.FullSelectableDirectory
            Directory.CreateDirectory(FolderPath(path, SecProfile))
            Return Tree()
        End Function

        ''' <summary>Deletes the folder with everything in it.</summary>
        Public Shared Function DeleteDirectory(ByVal path As String, ByVal SecProfile As BoardSecurityProfile) As Global.BoardUtilities.FullSelectableDirectory
            Dim full As String = FolderPath(path, SecProfile)
            If Not Directory.Exists(full) Then Throw New DirectoryNotFoundException("Capsule folder not found: " & path)
            Directory.Delete(full, True)
            Return Tree()
        End Function

        Public Shared Function RenameDirectory(ByVal oldPath As String, ByVal newPath As String, ByVal SecProfile As BoardSecurityProfile) As Global.BoardUtilities.FullSelectableDirectory
            Dim source As String = FolderPath(oldPath, SecProfile)
            Dim target As String = FolderPath(newPath, SecProfile)
            If Not Directory.Exists(source) Then Throw New DirectoryNotFoundException("Capsule folder not found: " & oldPath)
            If Directory.Exists(target) OrElse File.Exists(target) Then Throw New IOException("A capsule folder or file already has the name: " & newPath)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            Directory.Move(source, target)
            Return Tree()
        End Function

        Public Shared Sub RenameCapsule(ByVal oldPath As String, ByVal newPath As String, ByVal SecProfile As BoardSecurityProfile)
            Dim source As String = ExistingCapsuleFile(oldPath, SecProfile)
            Dim target As String = CapsuleFullPath(newPath, SecProfile)
            If File.Exists(target) Then Throw New IOException("A capsule already has the name: " & newPath)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Move(source, target)
        End Sub

        ''' <summary>Copies a capsule file; an existing destination is not overwritten.</summary>
        Public Shared Sub CopyCapsuleFile(ByVal sourcePath As String, ByVal destinationPath As String, ByVal SecProfile As BoardSecurityProfile)
            Dim source As String = ExistingCapsuleFile(sourcePath, SecProfile)
            Dim target As String = CapsuleFullPath(destinationPath, SecProfile)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(source, target, False)
        End Sub

        Public Shared Function DeleteCapsule(ByVal path As String, ByVal SecProfile As BoardSecurityProfile) As Global.BoardUtilities.FullSelectableDirectory
            File.Delete(ExistingCapsuleFile(path, SecProfile))
            Return Tree()
        End Function

        ''' <summary>The capsule file's last write time, "yyyy-MM-dd HH:mm:ss".</summary>
        Public Shared Function GetCapsuleModifiedDate(ByVal Path As String, ByVal SecProfile As BoardSecurityProfile) As String
            Return FormatTime(File.GetLastWriteTime(ExistingCapsuleFile(Path, SecProfile)))
        End Function

#End Region

#Region "Capsule files"

        ''' <summary>The capsule's definition (its Capsule.bcps entry).</summary>
        Public Shared Function GetCapsule(ByVal fileRequest As CapsuleFileRequest, ByVal SecProfile As BoardSecurityProfile) As CapsuleFileInfo
            Dim full As String = ExistingCapsuleFile(fileRequest.CapsulePath, SecProfile)
            Return New CapsuleFileInfo With {
                .CapsulePath = fileRequest.CapsulePath,
                .LastModified = File.GetLastWriteTime(full),
                .Stream = Zipper.ReadFromZip(full, CapsuleDefinitionEntry)}
        End Function

        ''' <summary>Writes the capsule's definition; a new capsule file is made when there is none.</summary>
        Public Shared Sub SaveCapsule(ByVal capsuleFile As CapsuleFileInfo, ByVal SecProfile As BoardSecurityProfile)
            Dim full As String = CapsuleFullPath(capsuleFile.CapsulePath, SecProfile)
            Zipper.WriteInZip(ToMemory(capsuleFile.Stream), full, CapsuleDefinitionEntry, True)
        End Sub

        ''' <summary>One entry of the capsule file, named by SubPath.</summary>
        Public Shared Function GetCapsuleContent(ByVal fileRequest As CapsuleContentRequest, ByVal SecProfile As BoardSecurityProfile) As CapsuleContentFileInfo
            Dim full As String = ExistingCapsuleFile(fileRequest.CapsulePath, SecProfile)
            Dim modified As DateTime? = Zipper.EntryLastWriteTime(full, fileRequest.SubPath)
            Return New CapsuleContentFileInfo With {
                .CapsulePath = fileRequest.CapsulePath,
                .SubPath = fileRequest.SubPath,
                .LastModified = If(modified, DateTime.MinValue),
                .Stream = Zipper.ReadFromZip(full, fileRequest.SubPath)}
        End Function

        Public Shared Sub SaveCapsuleContent(ByVal capsuleFile As CapsuleContentFileInfo, ByVal SecProfile As BoardSecurityProfile)
            If String.IsNullOrEmpty(capsuleFile.SubPath) Then Throw New ArgumentException("No entry named.", "SubPath")
            Dim full As String = CapsuleFullPath(capsuleFile.CapsulePath, SecProfile)
            Zipper.WriteInZip(ToMemory(capsuleFile.Stream), full, capsuleFile.SubPath, True)
        End Sub

        ''' <summary>The whole capsule file.</summary>
        Public Shared Function DownloadCapsuleFile(ByVal fileRequest As CapsuleFileRequest, ByVal SecProfile As BoardSecurityProfile) As CapsuleFileInfo
            Dim full As String = ExistingCapsuleFile(fileRequest.CapsulePath, SecProfile)
            Return New CapsuleFileInfo With {
                .CapsulePath = fileRequest.CapsulePath,
                .LastModified = File.GetLastWriteTime(full),
                .Stream = New MemoryStream(File.ReadAllBytes(full))}
        End Function

        ''' <summary>
        ''' Stores a whole capsule file, replacing any file of that name. The upload must be a zip
        ''' archive; it is written beside the target first, so a failed upload leaves the old file.
        ''' </summary>
        Public Shared Sub UploadCapsuleFile(ByVal capsuleFile As CapsuleFileInfo, ByVal SecProfile As BoardSecurityProfile)
            Dim full As String = CapsuleFullPath(capsuleFile.CapsulePath, SecProfile)
            Directory.CreateDirectory(Path.GetDirectoryName(full))
            Dim temp As String = full & "." & Guid.NewGuid.ToString("N") & ".tmp"
            Try
                Using fs As FileStream = File.Create(temp)
                    capsuleFile.Stream.CopyTo(fs)
                End Using
                Using zip As ZipArchive = ZipFile.OpenRead(temp)
                    Dim count As Integer = zip.Entries.Count
                End Using
                If File.Exists(full) Then File.Delete(full)
                File.Move(temp, full)
            Finally
                If File.Exists(temp) Then File.Delete(temp)
            End Try
        End Sub

        ''' <summary>Reads a stream to its end and drops it: the network benchmark.</summary>
        Public Shared Sub ConsumeStream(ByVal capsuleFile As Global.BoardSharedStructures.DummyStreamInfo)
            Dim source As Stream = capsuleFile.Stream
            If source Is Nothing Then Exit Sub
            Dim buffer(65535) As Byte
            Do While source.Read(buffer, 0, buffer.Length) > 0
            Loop
            source.Dispose()
        End Sub

#End Region

#Region "Screens"

        Friend Shared Function ScreenEntry(ByVal ScreenGuid As Guid) As String
            Return ScreenGuid.ToString & ScreenExtension
        End Function

        ''' <summary>A screen of the capsule (its &lt;guid&gt;.bscr entry).</summary>
        Public Shared Function GetScreen(ByVal fileRequest As Global.BoardSharedStructures.ScreenFileRequest, ByVal SecProfile As BoardSecurityProfile) As Global.BoardSharedStructures.ScreenFileInfo
            Dim capsulePath As String = fileRequest.CapsulePath
            Dim screenGuid As Guid = fileRequest.ScreenGuid
            Dim full As String = ExistingCapsuleFile(capsulePath, SecProfile)
            Dim result As New Global.BoardSharedStructures.ScreenFileInfo
            result.CapsulePath = capsulePath
            result.ScreenGuid = screenGuid
            result.Stream = Zipper.ReadFromZip(full, ScreenEntry(screenGuid))
            Return result
        End Function

        Public Shared Sub SaveScreen(ByVal screenFile As Global.BoardSharedStructures.ScreenFileInfo, ByVal SecProfile As BoardSecurityProfile)
            Dim full As String = ExistingCapsuleFile(screenFile.CapsulePath, SecProfile)
            Zipper.WriteInZip(ToMemory(screenFile.Stream), full, ScreenEntry(screenFile.ScreenGuid), True)
        End Sub

        ''' <summary>Removes the screen's entry; the capsule definition is the client's to update.</summary>
        Public Shared Sub DeleteScreen(ByVal cpsPath As String, ByVal screenGuid As Guid, ByVal SecProfile As BoardSecurityProfile)
            Zipper.DeleteInZip(ExistingCapsuleFile(cpsPath, SecProfile), ScreenEntry(screenGuid))
        End Sub

        ''' <summary>The screen's last write time, "yyyy-MM-dd HH:mm:ss"; empty when the capsule has no such screen.</summary>
        Public Shared Function GetScreenModifiedDate(ByVal Path As String, ByVal ScreenGuid As Guid, ByVal SecProfile As BoardSecurityProfile) As String
            Dim modified As DateTime? = Zipper.EntryLastWriteTime(ExistingCapsuleFile(Path, SecProfile), ScreenEntry(ScreenGuid))
            If Not modified.HasValue Then Return String.Empty
            Return FormatTime(modified.Value)
        End Function

        ''' <summary>Refuses the client's copy of the screen (an error) when the screen was saved after clientOpenedTime.</summary>
        Public Shared Sub ScreenHasNewVersion(ByVal path As String, ByVal ScreenID As Guid, ByVal clientOpenedTime As DateTime)
            If ScreenSavedAfter(path, ScreenID, clientOpenedTime) Then Throw New InvalidOperationException("The screen was saved after it was opened: open it again.")
        End Sub

        ''' <summary>True when the screen was saved after clientOpenedTime (the client's copy is old).</summary>
        Friend Shared Function ScreenSavedAfter(ByVal path As String, ByVal ScreenID As Guid, ByVal clientOpenedTime As DateTime) As Boolean
            Dim modified As DateTime? = Zipper.EntryLastWriteTime(ExistingCapsuleFile(path, Nothing), ScreenEntry(ScreenID))
            Return modified.HasValue AndAlso modified.Value.ToUniversalTime > clientOpenedTime.ToUniversalTime
        End Function

#End Region

#Region "Media"

        ' A media file is kept as the entry Media/<guid>/<file name>.
        Private Shared Function MediaFolder(ByVal MediaGuid As Guid) As String
            Return "Media/" & MediaGuid.ToString & "/"
        End Function

        ''' <summary>The entry holding the media, or Nothing when the capsule has none.</summary>
        Private Shared Function MediaEntry(ByVal CapsuleFile As String, ByVal MediaGuid As Guid) As String
            Dim prefix As String = MediaFolder(MediaGuid)
            Return Zipper.ViewZipFiles(CapsuleFile).LastOrDefault(Function(e) e.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shared Function GetMedia(ByVal mediaRequest As Global.BoardSharedStructures.MediaFileRequest, ByVal SecProfile As BoardSecurityProfile) As Global.BoardSharedStructures.MediaFileInfo
            Dim capsulePath As String = mediaRequest.CapsulePath
            Dim mediaGuid As Guid = mediaRequest.MediaGuid
            Dim full As String = ExistingCapsuleFile(capsulePath, SecProfile)
            Dim entry As String = MediaEntry(full, mediaGuid)
            If entry Is Nothing Then Throw New EntryNotFoundException(full, MediaFolder(mediaGuid))
            Dim result As New Global.BoardSharedStructures.MediaFileInfo
            result.CapsulePath = capsulePath
            result.MediaGuid = mediaGuid
            result.FileName = entry.Substring(MediaFolder(mediaGuid).Length)
            result.Stream = Zipper.ReadFromZip(full, entry)
            Return result
        End Function

        ''' <summary>Stores the media in the capsule, replacing any media of the same Guid.</summary>
        Public Shared Sub AddMedia(ByVal mediaInfo As Global.BoardSharedStructures.MediaFileInfo, ByVal SecProfile As BoardSecurityProfile)
            Dim mediaGuid As Guid = mediaInfo.MediaGuid
            Dim fileName As String = mediaInfo.FileName
            Dim full As String = ExistingCapsuleFile(mediaInfo.CapsulePath, SecProfile)
            Dim content As Stream = ToMemory(mediaInfo.Stream)
            If fileName IsNot Nothing Then fileName = fileName.Substring(fileName.LastIndexOfAny({"\"c, "/"c}) + 1)
            Dim entryName As String = MediaFolder(mediaGuid) & If(String.IsNullOrEmpty(fileName), "media", SafeFileName(fileName))
            RemoveMedia(full, mediaGuid)
            Zipper.WriteInZip(content, full, entryName, True)
        End Sub

        Private Shared Sub RemoveMedia(ByVal CapsuleFile As String, ByVal MediaGuid As Guid)
            Dim entry As String = MediaEntry(CapsuleFile, MediaGuid)
            Do While entry IsNot Nothing
                Zipper.DeleteInZip(CapsuleFile, entry)
                entry = MediaEntry(CapsuleFile, MediaGuid)
            Loop
        End Sub

        Public Shared Sub DeleteMedia(ByVal path As String, ByVal mediaGuid As Guid, ByVal SecProfile As BoardSecurityProfile)
            RemoveMedia(ExistingCapsuleFile(path, SecProfile), mediaGuid)
        End Sub

        ''' <summary>True when the media was saved after LastModifiedDate, or is gone.</summary>
        Public Shared Function IsMediaChanged(ByVal path As String, ByVal ImageID As Guid, ByVal LastModifiedDate As DateTime, ByVal SecProfile As BoardSecurityProfile) As Boolean
            Dim full As String = ExistingCapsuleFile(path, SecProfile)
            Dim entry As String = MediaEntry(full, ImageID)
            If entry Is Nothing Then Return True
            Dim modified As DateTime? = Zipper.EntryLastWriteTime(full, entry)
            Return Not modified.HasValue OrElse modified.Value.ToUniversalTime > LastModifiedDate.ToUniversalTime
        End Function

#End Region

    End Class

End Namespace
