Imports System.IO

Namespace Global.BoardCapsuleManager

    ''' <summary>
    ''' The capsule translation files of a localization folder (&lt;base&gt;\Dataset\Localization):
    ''' Words.xml collects the texts that capsules show, and one &lt;language&gt;.dic per language
    ''' holds their translations, both as XML.
    ''' </summary>
    Public NotInheritable Class CapsuleGlobalizationUtils

        Private Const WordsFile As String = "Words.xml"
        Private Const DictionaryExtension As String = ".dic"

        ''' <summary>
        ''' One lock for every folder, so calls on different localization paths also wait for each
        ''' other.
        ''' </summary>
        Private Shared ReadOnly FilesLock As New Object

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates the folder on each call, so listing a new path gives an empty list instead of an
        ''' error.
        ''' </summary>
        Private Shared Function Folder(ByVal LocalizationPath As String) As String
            Dim full As String = BoardCapsuleManager.NativePath(LocalizationPath)
            Directory.CreateDirectory(full)
            Return full
        End Function

        Private Shared Function DictionaryFile(ByVal Language As String, ByVal LocalizationPath As String) As String
            ' Checked before Folder runs, so a missing language fails without creating any
            ' directory.
            If String.IsNullOrEmpty(Language) Then Throw New ArgumentException("No language given.", "Language")
            Return Path.Combine(Folder(LocalizationPath), BoardCapsuleManager.SafeFileName(Language) & DictionaryExtension)
        End Function

        ''' <summary>
        ''' Converts to UTC and drops the ticks below one second, e.g. 12,345,678 ticks becomes
        ''' 10,000,000. Two times in the same second therefore compare equal.
        ''' </summary>
        Private Shared Function Seconds(ByVal Value As DateTime) As DateTime
            Dim utc As DateTime = Value.ToUniversalTime
            Return New DateTime(utc.Ticks - utc.Ticks Mod TimeSpan.TicksPerSecond, DateTimeKind.Utc)
        End Function

        ''' <summary>Adds the texts to Words.xml, each once.</summary>
        Public Shared Sub SaveGlobalizationStrings(ByVal WordsList As List(Of String), ByVal LocalizationPath As String)
            ' Returns before Folder, so an empty list creates neither the folder nor Words.xml.
            If WordsList Is Nothing OrElse WordsList.Count = 0 Then Exit Sub
            Dim file As String = Path.Combine(Folder(LocalizationPath), WordsFile)
            SyncLock FilesLock
                Dim doc As XDocument = If(IO.File.Exists(file), XDocument.Load(file), New XDocument(New XElement("Words")))
                ' The set is seeded from the words already in the file. A text is skipped when it
                ' is already stored or repeats earlier in the same list.
                Dim known As New HashSet(Of String)(doc.Root.Elements("Word").Select(Function(w) w.Value))
                For Each word As String In WordsList
                    If Not String.IsNullOrEmpty(word) AndAlso known.Add(word) Then doc.Root.Add(New XElement("Word", word))
                Next
                doc.Save(file)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Stores translations (First: the text, Second: its translation) in the language's
        ''' dictionary. Refused when the dictionary changed after lastUpdateDateTime, the time of the
        ''' copy the client edited.
        ''' </summary>
        Public Shared Sub SaveGlobalizationStrings(ByVal Request As Global.BoardSharedStructures.ClientRequest, ByVal language As String, ByVal lastUpdateDateTime As DateTime,
                                                   ByVal wordsList As List(Of Global.BoardUtilities.TypedPair(Of String, String)), ByVal LocalizationPath As String)
            Dim file As String = DictionaryFile(language, LocalizationPath)
            SyncLock FilesLock
                Dim doc As XDocument
                If IO.File.Exists(file) Then
                    ' Only a strictly newer file refuses the save; a file from the same second
                    ' passes. When no file exists, the save is never refused.
                    If Seconds(IO.File.GetLastWriteTime(file)) > Seconds(lastUpdateDateTime) Then
                        Throw New InvalidOperationException("The " & language & " dictionary was changed by someone else: load it again.")
                    End If
                    doc = XDocument.Load(file)
                Else
                    doc = New XDocument(New XElement("Dictionary", New XAttribute("Language", language)))
                End If
                If wordsList IsNot Nothing Then
                    For Each pair As Global.BoardUtilities.TypedPair(Of String, String) In wordsList
                        If pair Is Nothing Then Continue For
                        Dim key As String = pair.First
                        If String.IsNullOrEmpty(key) Then Continue For
                        Dim value As String = pair.Second
                        ' Searches linearly for the key. If a key appears twice in the list, the
                        ' later pair overwrites the earlier one. A null translation is stored as
                        ' an empty string.
                        Dim entry As XElement = doc.Root.Elements("Entry").FirstOrDefault(Function(e) CStr(e.Attribute("Key")) = key)
                        If entry Is Nothing Then
                            doc.Root.Add(New XElement("Entry", New XAttribute("Key", key), If(value, String.Empty)))
                        Else
                            entry.Value = If(value, String.Empty)
                        End If
                    Next
                End If
                doc.Save(file)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The language's dictionary file when it changed after LastUpdateDateTime; otherwise an
        ''' empty stream. LastUpdateDateTime of the result is the dictionary's own time
        ''' (DateTime.MinValue when there is none).
        ''' </summary>
        Public Shared Function GetGlobalizationDictionary(ByVal Language As String, ByVal LastUpdateDateTime As DateTime, ByVal LocalizationPath As String) As Global.BoardSharedStructures.Globalization.GlobalizationDictionaryFileInfo
            Dim file As String = DictionaryFile(Language, LocalizationPath)
            Dim result As New Global.BoardSharedStructures.Globalization.GlobalizationDictionaryFileInfo
            result.Language = Language
            SyncLock FilesLock
                If Not IO.File.Exists(file) Then
                    result.LastUpdateDateTime = DateTime.MinValue
                    result.Stream = New MemoryStream
                Else
                    ' Reported without rounding. When the client returns this value on save,
                    ' Seconds makes it equal to the file's time, so the save passes unless the
                    ' file has changed since.
                    Dim modified As DateTime = IO.File.GetLastWriteTime(file)
                    result.LastUpdateDateTime = modified
                    ' When the client's time is equal or newer, the stream is empty, which tells
                    ' the client its copy is current.
                    If Seconds(modified) > Seconds(LastUpdateDateTime) Then
                        result.Stream = New MemoryStream(IO.File.ReadAllBytes(file))
                    Else
                        result.Stream = New MemoryStream
                    End If
                End If
            End SyncLock
            Return result
        End Function

        Public Shared Sub Delete(ByVal Language As String, ByVal LocalizationPath As String)
            Dim file As String = DictionaryFile(Language, LocalizationPath)
            SyncLock FilesLock
                ' A missing dictionary is not an error. The check and the delete share the lock,
                ' so no save can write the file between them.
                If IO.File.Exists(file) Then IO.File.Delete(file)
            End SyncLock
        End Sub

        ''' <summary>The languages that have a dictionary.</summary>
        Public Shared Function GetAvailableFiles(ByVal LocalizationPath As String) As List(Of String)
            ' Language names are file names without the .dic extension, sorted with the default
            ' string comparer.
            Return (From f In Directory.GetFiles(Folder(LocalizationPath), "*" & DictionaryExtension)
                    Select Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToList
        End Function

    End Class

End Namespace
