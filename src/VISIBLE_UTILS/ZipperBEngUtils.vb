' Wraps the Zipper class to pack a list of files into one archive and to unpack an archive into a
' folder.
Imports System.IO
Imports BoardCapsuleManager

Namespace VISIBLE_UTILS


    Public NotInheritable Class ZipperBEngUtils

        ''' <summary>
        ''' Deletes any existing archive first, then adds each file under its bare file name, so
        ''' folder paths are not kept.
        ''' </summary>
        Public Shared Sub ZipperCapsuleZipListOfFiles(ByVal FullPathFilesList As List(Of String), ByVal ZipFileFullName As String, ByVal password As String, ByVal folderName As String)
            Z_Users.FileKill(ZipFileFullName)
            For Each FullPathFile As String In FullPathFilesList
                Using f As Stream = System.IO.File.OpenRead(FullPathFile)
                    Zipper.WriteInZip(f, ZipFileFullName, Path.GetFileName(FullPathFile), True)
                End Using
            Next
        End Sub

        Public Shared Sub ZipperCapsuleUnzip(ByVal ZipFileFullName As String, ByVal DestinationPath As String)
            Dim entries = Zipper.ViewZipFiles(ZipFileFullName)
            ' An empty or null destination resolves to the current directory.
            Dim baseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(DestinationPath), ".", DestinationPath))
            ' The trailing separator makes the prefix test below reject a sibling folder such as
            ' out2 when the target is out. Entries that resolve outside the target, such as
            ' ..\a.txt, are skipped.
            If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseFull &= Path.DirectorySeparatorChar
            For Each enty In entries
                Dim targetPath As String = Path.GetFullPath(Path.Combine(DestinationPath, enty))
                If Not targetPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then Continue For
                ' File.Create overwrites an existing file with the same name.
                Using f As FileStream = File.Create(targetPath)
                    Using zipped As Stream = Zipper.ReadFromZip(ZipFileFullName, enty)
                        zipped.CopyTo(f)
                        f.Flush()
                    End Using
                End Using
            Next
        End Sub

    End Class

End Namespace
