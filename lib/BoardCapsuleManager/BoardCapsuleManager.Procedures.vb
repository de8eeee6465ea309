' Stores procedure XML text as zip entries, either inside a capsule file or in a database's
' procedures archive, always through Zipper. Entry names come from SafeEntryName; only capsule
' entries get the "Procedures/" prefix and the ".bpr" ending. Save and delete check the profile's
' editing right before touching any file. Text is written as UTF-8 through ToStream and read back
' through ReadText. RenameCapsuleDatabases rewrites database references in a capsule's screens and
' procedures in a single Zipper.Update pass.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports BoardSharedStructures.Security

Namespace Global.BoardCapsuleManager

    ' Procedures: a capsule keeps each one as a Procedures/<path>.bpr entry of its file; a database
    ' keeps them as the entries of <base>\Database\<name>.hbmp\bm1Procedures.dat, a zip archive.
    ' A procedure is an XML document whose root carries its Name (and Description).
    Partial Public NotInheritable Class BoardCapsuleManager

        Friend Const ProcedureExtension As String = ".bpr"
        Friend Const DatabaseProceduresFile As String = "bm1Procedures.dat"

        ''' <summary>A procedure path made fit for an entry name.</summary>
        Private Shared Function SafeEntryName(ByVal ProcedurePath As String) As String
            ' Nothing or empty is refused, so no entry can end up with an empty name.
            If String.IsNullOrEmpty(ProcedurePath) Then Throw New ArgumentException("No procedure named.", "ProcedurePath")
            Dim sb As New StringBuilder(ProcedurePath.Length)
            For Each c As Char In ProcedurePath
                ' For example, "Sales/Plan:v2" becomes "Sales_Plan_v2". Sub-paths are flattened,
                ' and two paths that differ only in these characters map to the same entry.
                sb.Append(If("\/:*?""<>|".IndexOf(c) >= 0 OrElse Char.IsControl(c), "_"c, c))
            Next
            Return sb.ToString
        End Function

        Friend Shared Function ProcedureEntry(ByVal ProcedurePath As String) As String
            ' For example, "Sales/Plan" gives "Procedures/Sales_Plan.bpr". The lower-case ".bpr"
            ' ending is what RenameCapsuleDatabases selects on.
            Return "Procedures/" & SafeEntryName(ProcedurePath) & ProcedureExtension
        End Function

        ''' <summary>Refuses a profile that denies procedure editing (admins excepted).</summary>
        Private Shared Sub CheckProcedureEditing(ByVal SecProfile As BoardSecurityProfile)
            ' No profile means an internal caller, which is let through.
            If SecProfile Is Nothing Then Exit Sub
            If SecProfile.IsAdmin Then Exit Sub
            If SecProfile.DenyProcedureEditing Then Throw New UnauthorizedAccessException("The profile does not allow editing procedures.")
        End Sub

        Private Shared Function ToStream(ByVal Text As String) As Stream
            ' A Nothing procedure is stored as an empty entry.
            Return New MemoryStream(Encoding.UTF8.GetBytes(If(Text, String.Empty)))
        End Function

        Private Shared Function ReadText(ByVal Source As Stream) As String
            ' The True argument lets a byte order mark override UTF-8. The Using block also
            ' disposes the stream that Zipper returned.
            Using reader As New StreamReader(Source, Encoding.UTF8, True)
                Return reader.ReadToEnd
            End Using
        End Function

#Region "Capsule procedures"

        Public Shared Sub SaveCapsuleProcedure(ByVal CapsulePath As String, ByVal ProcedurePath As String, ByVal Procedure As String, ByVal SecProfile As BoardSecurityProfile)
            CheckProcedureEditing(SecProfile)
            ' The editing right is checked first. ExistingCapsuleFile then checks folder rights
            ' and requires that the capsule file exists.
            Zipper.WriteInZip(ToStream(Procedure), ExistingCapsuleFile(CapsulePath, SecProfile), ProcedureEntry(ProcedurePath), True)
        End Sub

        Public Shared Function LoadCapsuleProcedure(ByVal CapsulePath As String, ByVal ProcedurePath As String, ByVal SecProfile As BoardSecurityProfile) As String
            ' Loading needs only the folder rights that ExistingCapsuleFile checks, not the
            ' editing right.
            Return ReadText(Zipper.ReadFromZip(ExistingCapsuleFile(CapsulePath, SecProfile), ProcedureEntry(ProcedurePath)))
        End Function

        Public Shared Sub DeleteCapsuleProcedure(ByVal CapsulePath As String, ByVal ProcedurePath As String, ByVal SecProfile As BoardSecurityProfile)
            CheckProcedureEditing(SecProfile)
            Zipper.DeleteInZip(ExistingCapsuleFile(CapsulePath, SecProfile), ProcedureEntry(ProcedurePath))
        End Sub

#End Region

#Region "Database procedures"

        ''' <summary>The procedures file of a database; the database folder must exist.</summary>
        Friend Shared Function DatabaseProceduresPath(ByVal DatabaseName As String, ByVal Extension As String) As String
            ' Separators, wildcard characters and ".." are refused, so the name cannot point
            ' outside the Database folder.
            If String.IsNullOrEmpty(DatabaseName) OrElse DatabaseName.IndexOfAny("\/:*?""<>|".ToCharArray) >= 0 OrElse DatabaseName.Contains("..") Then
                Throw New ArgumentException("Not a database name: " & DatabaseName, "DatabaseName")
            End If
            ' For example, "Sales" becomes "Sales.hbmp", while "Sales.HBMP" is kept as it is.
            Dim folderName As String = If(DatabaseName.EndsWith(Extension, StringComparison.OrdinalIgnoreCase), DatabaseName, DatabaseName & Extension)
            Dim folder As String = NativePath(BasePath & "\Database\" & folderName)
            ' The database folder must exist, but the archive inside it may not exist yet.
            If Not Directory.Exists(folder) Then Throw New DirectoryNotFoundException("Database not found: " & DatabaseName)
            Return Path.Combine(folder, DatabaseProceduresFile)
        End Function

        Public Shared Sub SaveDatabaseProcedure(ByVal ProcedurePath As String, ByVal DatabaseName As String, ByVal Procedure As String, ByVal SecProfile As BoardSecurityProfile)
            CheckProcedureEditing(SecProfile)
            ' Database entries are stored under the bare safe name, with no prefix and no ending.
            Zipper.WriteInZip(ToStream(Procedure), DatabaseProceduresPath(DatabaseName, ".hbmp"), SafeEntryName(ProcedurePath), True)
        End Sub

        Public Shared Function LoadDatabaseProcedure(ByVal ProcedurePath As String, ByVal DatabaseName As String, ByVal SecProfile As BoardSecurityProfile) As String
            Dim file As String = DatabaseProceduresPath(DatabaseName, ".hbmp")
            ' A database without an archive reports the procedure as not found, the same error
            ' kind used for a missing media entry.
            If Not IO.File.Exists(file) Then Throw New EntryNotFoundException(file, ProcedurePath)
            Return ReadText(Zipper.ReadFromZip(file, SafeEntryName(ProcedurePath)))
        End Function

        Public Shared Sub DeleteDatabaseProcedure(ByVal ProcedurePath As String, ByVal DatabaseName As String, ByVal SecProfile As BoardSecurityProfile)
            CheckProcedureEditing(SecProfile)
            Zipper.DeleteInZip(DatabaseProceduresPath(DatabaseName, ".hbmp"), SafeEntryName(ProcedurePath))
        End Sub

        ''' <summary>
        ''' The names of the database's procedures: the Name on each procedure's root, or the name
        ''' it is stored under when it has none. A database with no procedures gives an empty list.
        ''' </summary>
        Public Shared Function GetDatabaseProcedures(ByVal DatabaseName As String, ByVal SecProfile As BoardSecurityProfile, Optional ByVal Extension As String = ".hbmp") As List(Of String)
            Dim result As New List(Of String)
            Dim file As String = DatabaseProceduresPath(DatabaseName, Extension)
            ' A database whose archive was never written has no procedures.
            If Not IO.File.Exists(file) Then Return result
            For Each entryName As String In Zipper.ViewZipFiles(file)
                Dim name As String = entryName
                Try
                    Using st As Stream = Zipper.ReadFromZip(file, entryName)
                        ' Each entry is opened and parsed only to read the Name attribute on its
                        ' root.
                        Dim attr As XAttribute = XDocument.Load(st).Root.Attribute("Name")
                        If attr IsNot Nothing AndAlso attr.Value <> String.Empty Then name = attr.Value
                    End Using
                Catch ex As Xml.XmlException
                End Try
                ' Contains compares with case, so equal names are listed once but "Plan" and
                ' "plan" both appear.
                If Not result.Contains(name) Then result.Add(name)
            Next
            Return result
        End Function

#End Region

#Region "Database rename"

        ''' <summary>
        ''' Renames databases inside a capsule: in every screen and procedure, each DefaultDatabase or
        ''' DatabaseName (attribute or element) equal to an OldName, in any case, becomes its NewName.
        ''' </summary>
        Public Shared Sub RenameCapsuleDatabases(ByVal capsulePath As String, ByVal NewDbNames As List(Of RenameDatabaseName), ByVal SecProfile As BoardSecurityProfile)
            ' With nothing to rename, the capsule is left untouched and is not even checked to
            ' exist.
            If NewDbNames Is Nothing OrElse NewDbNames.Count = 0 Then Exit Sub
            Dim renames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each r As RenameDatabaseName In NewDbNames
                ' Blank pairs are skipped. A later pair with the same OldName, in any case,
                ' overwrites the earlier one.
                If r IsNot Nothing AndAlso Not String.IsNullOrEmpty(r.OldName) AndAlso Not String.IsNullOrEmpty(r.NewName) Then renames(r.OldName) = r.NewName
            Next
            Dim full As String = ExistingCapsuleFile(capsulePath, SecProfile)
            Zipper.Update(full,
                Sub(zip As ZipArchive)
                    ' ToList takes a snapshot, because entries are deleted and created inside the
                    ' loop.
                    For Each entry As ZipArchiveEntry In zip.Entries.ToList
                        ' The name is lowered because ScreenExtension and ProcedureExtension are
                        ' lower-case constants.
                        Dim lower As String = entry.FullName.ToLowerInvariant
                        If Not (lower.EndsWith(ScreenExtension) OrElse lower.EndsWith(ProcedureExtension)) Then Continue For
                        Dim doc As XDocument
                        Using st As Stream = entry.Open()
                            ' Whitespace is preserved here and formatting is disabled on save, so
                            ' only the renamed values change in the text.
                            doc = XDocument.Load(st, LoadOptions.PreserveWhitespace)
                        End Using
                        ' Documents with no match are not rewritten, so their last write time
                        ' stays the same and the screen and lock checks do not see them as newer.
                        If Not RenameDatabasesIn(doc, renames) Then Continue For
                        Dim name As String = entry.FullName
                        ' The entry is deleted and created again under the same name, so its
                        ' content is replaced in full and a shorter document leaves no old bytes
                        ' behind.
                        entry.Delete()
                        Dim replaced As ZipArchiveEntry = zip.CreateEntry(name, CompressionLevel.Optimal)
                        ' The new time marks the screen or procedure as saved, so clients holding
                        ' older copies are refused when they lock it.
                        replaced.LastWriteTime = DateTimeOffset.Now
                        Using st As Stream = replaced.Open()
                            doc.Save(st, SaveOptions.DisableFormatting)
                        End Using
                    Next
                End Sub)
        End Sub

        Private Shared Function IsDatabaseField(ByVal Name As XName) As Boolean
            ' Only the local name is compared, ignoring both namespace and case.
            Return String.Equals(Name.LocalName, "DatabaseName", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(Name.LocalName, "DefaultDatabase", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function RenameDatabasesIn(ByVal Doc As XDocument, ByVal Renames As Dictionary(Of String, String)) As Boolean
            Dim changed As Boolean = False
            Dim newName As String = Nothing
            For Each el As XElement In Doc.Descendants
                For Each attr As XAttribute In el.Attributes
                    ' The dictionary's comparer makes the lookup ignore case. For example,
                    ' DefaultDatabase="sales" with the pair Sales→Sales2 becomes "Sales2".
                    If IsDatabaseField(attr.Name) AndAlso Renames.TryGetValue(attr.Value, newName) Then
                        attr.Value = newName
                        changed = True
                    End If
                Next
                ' Only leaf elements are changed, because setting Value on an element with child
                ' elements would replace those children.
                If IsDatabaseField(el.Name) AndAlso Not el.HasElements AndAlso Renames.TryGetValue(el.Value, newName) Then
                    el.Value = newName
                    changed = True
                End If
            Next
            Return changed
        End Function

#End Region

    End Class

End Namespace
