Imports System.IO

Namespace Global.BoardUtilities

    ''' <summary>
    ''' Entries of a database's zip archives (cube attachments in .bmb files, Federator.dat):
    ''' write, replace, read and delete one entry, through the archive helper of the capsules.
    ''' </summary>
    Public NotInheritable Class DBZipper

        Private Sub New()
        End Sub

        ''' <summary>Stores the stream's content (from its current position) as entryName, replacing it.</summary>
        Public Shared Sub WriteInZip(ByVal content As Stream, ByVal zipPath As String, ByVal entryName As String)
            BoardCapsuleManager.Zipper.WriteInZip(content, zipPath, entryName, True)
        End Sub

        ''' <summary>Stores the file sourceFile as entryName in the archive, replacing it.</summary>
        Public Shared Sub WriteInZip(ByVal entryName As String, ByVal zipPath As String, ByVal sourceFile As String)
            Using src As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                WriteInZip(src, zipPath, entryName)
            End Using
        End Sub

        ''' <summary>A copy of the entry in memory, positioned at its start; the caller disposes it.</summary>
        Public Shared Function ReadFromZip(ByVal zipPath As String, ByVal entryName As String) As Stream
            Return BoardCapsuleManager.Zipper.ReadFromZip(zipPath, entryName)
        End Function

        ''' <summary>Removes the entry; a missing archive or entry is left as it is.</summary>
        Public Shared Sub DeleteInZip(ByVal zipPath As String, ByVal entryName As String)
            BoardCapsuleManager.Zipper.DeleteInZip(zipPath, entryName)
        End Sub

    End Class

End Namespace
