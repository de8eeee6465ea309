' Builds an in-memory word index over several databases and their capsule screens, then answers
' text searches against it. For each database name, oDtbCrwType loads two serialized lists into
' name and index maps. CrwType.Scan reads each entity's member description file, then walks the
' capsule files and their screens. It splits every text into words and files CrwPropsType records
' under each word in DICs, by database and source. FullTextSet then packs each database and
' source's words into one tab-delimited string, with offset-to-Guid pointers, so Scan must finish
' before Find can search that string by exact word, word start, substring and multi-word pieces,
' capping hits at K_RET_MAX_NR per database and source. GetLayout and GetSelect turn a stored hit
' back into a layout or a selection.
Imports BoardSharedStructures
Imports BoardUtilities
Imports BoardSharedStructures.Security
Imports System.IO
Imports TYPES_DB
Imports COMMON_TYPES_NET

''' <summary>
''' The crawler types live in a module, so code elsewhere reaches them as CRW_01.CrwType without an
''' import of their own.
''' </summary>
Public Module CRW_01

    ''' <summary>
    ''' Per-database lookup tables, built once by the constructor from two serialized files under
    ''' the database's .hbmp folder; CrwType keeps one per database name and reads them while
    ''' indexing screens and in Find.
    ''' </summary>
    Public NotInheritable Class oDtbCrwType

        Public DbNam As String
        Public BeXmlDDv As DDvXmlList
        Public BeXmlDDe As DDeXmlList
        ''' <summary>
        ''' The first visible record with a given non-empty name wins; later records with the same
        ''' name are ignored. The default comparer is used, so the lookup is case-sensitive.
        ''' </summary>
        Public CubeEstFromName As Dictionary(Of String, String)                 'nam, est
        ''' <summary>
        ''' Filled only from records with a positive idx, so a name found in CubeEstFromName can be
        ''' absent here; CpsAnalizzaScreen reads it with TryGetValue for that reason.
        ''' </summary>
        Public CubeIdxFromName As Dictionary(Of String, Integer)                'nam, idx
        ''' <summary>
        ''' One entry per distinct positive idx, taken from the first visible record carrying it.
        ''' </summary>
        Public CubeEstFromIdx As Dictionary(Of Integer, String)
        ''' <summary>
        ''' Holds one tuple per distinct positive idx, in file order. Find scans it linearly,
        ''' matching the query against Item1 and filtering by Item2.
        ''' </summary>
        Public CubeListOfTupleEstNamIdx As List(Of Tuple(Of String, String, Integer))   'est, nam, idx
        ''' <summary>
        ''' Holds only records whose idx is above 10, first record per idx. Scan reads description
        ''' files only for these keys, and screen layouts skip indexes outside them.
        ''' </summary>
        Public EntsEstFromIdx As Dictionary(Of Integer, String)

        ''' <summary>
        ''' Both files are read synchronously. A missing or unreadable file throws out of the
        ''' constructor, and CrwType.New catches it and leaves the database out altogether.
        ''' </summary>
        Public Sub New(ByVal _DbNam As String)
            Me.DbNam = _DbNam
            'DDv
            Dim pthVct = pathBASE + "\Database\" + Me.DbNam + ".hbmp\"
            ' The cast throws InvalidCastException if the file holds any other serialized type,
            ' which aborts this database's load the same way a missing file does.
            Me.BeXmlDDv = CType(BoardUtilities.SerializationHelper.DeserializeFromBinaryFile(pthVct + "bm1DDv.dat"), DDvXmlList)
            Me.CubeEstFromName = New Dictionary(Of String, String)
            Me.CubeIdxFromName = New Dictionary(Of String, Integer)
            Me.CubeEstFromIdx = New Dictionary(Of Integer, String)
            Me.CubeListOfTupleEstNamIdx = New List(Of Tuple(Of String, String, Integer))
            For Each R In Me.BeXmlDDv.Records
                ' Hidden records are left out of every cube map, so neither screen indexing nor
                ' Find can reach them.
                If R.hidden Then Continue For
                ' For example, two visible records named "Sales" with est "A" and then "B" leave
                ' CubeEstFromName("Sales") = "A".
                If Not String.IsNullOrEmpty(R.nam) AndAlso Not Me.CubeEstFromName.ContainsKey(R.nam) Then
                    Me.CubeEstFromName.Add(R.nam, R.est)
                End If
                ' A record with idx 0 or below still adds its name to CubeEstFromName above, but
                ' gets no idx entry and no tuple, so Find's cube passes never list it.
                If R.idx > 0 AndAlso Not Me.CubeEstFromIdx.ContainsKey(R.idx) Then
                    Me.CubeEstFromIdx.Add(R.idx, R.est)
                    Me.CubeListOfTupleEstNamIdx.Add(New Tuple(Of String, String, Integer)(R.est, R.nam, R.idx))
                    ' The name-to-idx pair comes from the first record with a positive idx for
                    ' that name. This need not be the record that set CubeEstFromName, when an
                    ' earlier record of that name had no positive idx.
                    If Not String.IsNullOrEmpty(R.nam) AndAlso Not Me.CubeIdxFromName.ContainsKey(R.nam) Then
                        Me.CubeIdxFromName.Add(R.nam, R.idx)
                    End If
                End If
            Next
            'DDe
            Me.BeXmlDDe = CType(BoardUtilities.SerializationHelper.DeserializeFromBinaryFile(pthVct + "bm1DDe.dat"), DDeXmlList)
            Me.EntsEstFromIdx = New Dictionary(Of Integer, String)
            For Each R In Me.BeXmlDDe.Records
                ' The same cutoff at 10 is applied again when CpsAnalizzaScreen reads entity
                ' indexes from layout rows and columns.
                If R.idx > 10 AndAlso Not Me.EntsEstFromIdx.ContainsKey(R.idx) Then
                    Me.EntsEstFromIdx.Add(R.idx, R.est)
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' A single indexed hit. The fields filled depend on the source: member hits use EntityIdx and
    ''' MemberIdx, screen hits use CpsScreenIdx and the ScrInfo fields, cube hits use CubeIdx.
    ''' </summary>
    Public NotInheritable Class CrwPropsType

        ''' <summary>
        ''' Each new instance gets its own Guid. ScanDo files the same instance under every word of
        ''' a text, so all those words lead back to one ID, the key Find returns and oUsr.CrwProps
        ''' is searched by.
        ''' </summary>
        Public ID As Guid = Guid.NewGuid
        Public DbNam As String
        ''' <summary>
        ''' Set by ScanDo when the record is filed, or directly by Find for the cube and entity hits
        ''' it creates.
        ''' </summary>
        Public Nature As CrawlerSourceEnum
        Public CubeIdx As Integer
        Public EntityIdx As Integer
        Public MemberIdx As Integer
        Public CpsScreenIdx As Integer  'Index provides access to corresponding Dictionary values
        Public ScrInfoSource As CrwPropsScreenInfoSourceEnum        'Capsule=CpsScreen, Corelayout's Title, Cube MEMBER, Annotation
        Public ScrInfoNature As CrwPropsScreenInfoNatureEnum            'Screen Descriptoin, Entity Name, Cube Name
        ''' <summary>
        ''' Copied into every screen result by FindDo, together with ThisIsTheHomeScreen, so the
        ''' caller can tell an annotated screen or a capsule's home screen.
        ''' </summary>
        Public ScreenHasAnnotation As Boolean = False
        Public ThisIsTheHomeScreen As Boolean = False

        Public Sub New()
            'nothing to do
        End Sub

    End Class

    ''' <summary>
    ''' Owns the word index for all loaded databases. The constructor loads the lookup tables, Scan
    ''' fills DICs and the full-text strings, and Find, GetLayout and GetSelect read them.
    ''' </summary>
    Public NotInheritable Class CrwType

        ''' <summary>
        ''' Keyed by database name, then source, then word; the inner word map ignores case. Each
        ''' list holds every record filed under that word, in filing order.
        ''' </summary>
        Public DICs As New Dictionary(Of String, Dictionary(Of CrawlerSourceEnum, Dictionary(Of String, List(Of CrwPropsType))))
        ''' <summary>
        ''' Only databases whose files loaded are present; Find and FindDo index DICs, DbFullText
        ''' and this map by the same names.
        ''' </summary>
        Public DTBsCRW As New Dictionary(Of String, oDtbCrwType)
        ''' <summary>
        ''' Keys are assigned as the current Count, so they run 0, 1, 2 ... in the order screens and
        ''' capsules are registered. CpsStart clears the map, which restarts the numbering.
        ''' </summary>
        Private CrwCpsScr As Dictionary(Of Integer, Tuple(Of String, String, Guid))        'Capsule FullPath, Screen Name, Home Screen Guid
        ''' <summary>
        ''' Keyed by database name, then source. Each value is a tab-delimited string of that
        ''' source's words, built by FullTextSet and searched by Find with IndexOf.
        ''' </summary>
        Private DbFullText As Dictionary(Of String, Dictionary(Of CrawlerSourceEnum, String))
        ''' <summary>
        ''' For each database and source, maps the offset of the tab that opens a word in the
        ''' DbFullText string to the Guids of the records filed under that word.
        ''' </summary>
        Private DbFullTextPtrToGuid As Dictionary(Of String, Dictionary(Of CrawlerSourceEnum, Dictionary(Of Integer, List(Of Guid))))
        ''' <summary>
        ''' Lists the sources searched through the full-text strings; the constructor fills it and
        ''' Find and FullTextSet iterate it.
        ''' </summary>
        Private k_list As New List(Of CrawlerSourceEnum)
        ''' <summary>
        ''' The per-database, per-source cap on results. Find and FindDo stop adding once a counter
        ''' reaches it.
        ''' </summary>
        Public Const K_RET_MAX_NR As Integer = 2000

        ''' <summary>
        ''' Builds lookup tables and empty word maps for each named database, then works out which
        ''' sources go into k_list.
        ''' </summary>
        Public Sub New(ByVal _DTBsListCRW As List(Of String))

            For Each dbNam As String In _DTBsListCRW
                ' Any failure, in file loading or a duplicate name in the list, skips that
                ' database silently; it then appears neither in DTBsCRW nor in DICs.
                Try
                    Me.DTBsCRW.Add(dbNam, New oDtbCrwType(dbNam))
                    Me.DICs.Add(dbNam, New Dictionary(Of CrawlerSourceEnum, Dictionary(Of String, List(Of CrwPropsType))))
                    ' Each CrawlerSourceEnum value is read as a Byte and converted back when used
                    ' as a key.
                    For Each src As Byte In [Enum].GetValues(GetType(CrawlerSourceEnum))
                        ' Every source gets an empty, case-insensitive word map, so
                        ' DICs(db)(source) lookups always succeed for a loaded database and
                        ' "Sales" and "sales" share one list.
                        Me.DICs(dbNam).Add(CType(src, CrawlerSourceEnum), New Dictionary(Of String, List(Of CrwPropsType))(StringComparer.InvariantCultureIgnoreCase))
                    Next
                Catch ex As Exception
                End Try
            Next

            Me.CrwCpsScr = New Dictionary(Of Integer, Tuple(Of String, String, Guid))
            ' k_list ends up holding every enum value except ThisCapsule, SrcDDe, SrcDDv and Cube;
            ' Find searches those four, where at all, in its own passes.
            For Each src As CrawlerSourceEnum In [Enum].GetValues(GetType(CrawlerSourceEnum))
                Select Case src
                    Case CrawlerSourceEnum.ThisCapsule
                    Case CrawlerSourceEnum.SrcDDe
                    Case Else
                        If src <> CrawlerSourceEnum.SrcDDv AndAlso src <> CrawlerSourceEnum.Cube Then
                            Me.k_list.Add(src)
                        End If
                End Select
            Next

        End Sub

        ''' <summary>
        ''' Runs three phases, with progress reported from 5 to 35 for member descriptions, 35 to 90
        ''' for capsules and 90 for building the full text. An exception in the first phase skips
        ''' the rest, but the flag is still cleared.
        ''' </summary>
        Public Sub Scan()

            Try
                Dim cnt_DbCurrent As Integer = 0
                Dim __STM As oStmType
                For Each dtb In DTBsCRW.Values
                    cnt_DbCurrent += 1
                    ' The division is floating point, and the result is rounded into an Integer.
                    ' With three databases, the values are 5+10=15, 5+20=25 and 5+30=35.
                    Dim n_Perc As Integer = 5 + ((cnt_DbCurrent / DTBsCRW.Count) * 30)
                    __STM = Nothing
                    Z_Common.ProgressGeneric(__STM, CType(n_Perc, Byte), "Currently Scanning DB: " & dtb.DbNam)
                    ' All member descriptions of this database are filed in its SrcDDv word map.
                    Dim list_of_props_bydb As Dictionary(Of String, List(Of CrwPropsType)) = Me.DICs(dtb.DbNam)(CrawlerSourceEnum.SrcDDv)

                    'rileva dati
                    Dim pathVct As String = pathBASE + "\Database\" + dtb.DbNam + ".hbmp\"
                    ' Only entities present in EntsEstFromIdx, and so with idx above 10, have
                    ' their description files read.
                    For Each enIdx In dtb.EntsEstFromIdx.Keys
                        Dim pathVct_entity_index As String = pathVct + "Vectors\E_" + Format(enIdx, "000000") + ".cod"
                        ' For enIdx 42, the file read is Vectors\E_000042.des under the database's
                        ' .hbmp folder.
                        Dim pathVct_entity_desc As String = pathVct + "Vectors\E_" + Format(enIdx, "000000") + ".des"
                        ' Entities without a description file contribute nothing and are skipped
                        ' without error.
                        If Not Z_Users.FileExists(pathVct_entity_desc) Then Continue For
                        ' FileShare.ReadWrite lets the scan open a file that another process holds
                        ' open for writing.
                        Using brDes As New BinaryReader(File.Open(pathVct_entity_desc, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                            Dim memIdx As Integer = -1
                            brDes.BaseStream.Position = 0
                            ' The leading string, written empty before member 1, is member 0
                            ' and is skipped below, so indexed members start at 1.
                            ' Reads length-prefixed strings until the end of the stream. A
                            ' truncated file throws out of Scan, and the Finally still clears
                            ' CRWscanning.
                            Do Until brDes.BaseStream.Position >= brDes.BaseStream.Length
                                Dim descr As String = brDes.ReadString()
                                memIdx += 1
                                If memIdx = 0 Then Continue Do
                                ' Each member gets its own record, so its Guid identifies exactly
                                ' one member. Find later uses EntityIdx and MemberIdx to check
                                ' selection status and fetch its code and description.
                                Dim property_cell As New CrwPropsType
                                property_cell.DbNam = dtb.DbNam
                                property_cell.EntityIdx = enIdx
                                property_cell.MemberIdx = memIdx
                                Me.ScanDo(descr, property_cell, list_of_props_bydb, CrawlerSourceEnum.SrcDDv)
                            Loop
                        End Using
                    Next
                Next

                'capsule e screen
                __STM = Nothing
                Z_Common.ProgressGeneric(__STM, 35, "Scan: Phase 2: Capsules / Screens")
                ' Screens are filed by database name, so this phase relies on DTBsCRW and DICs
                ' filled by the constructor, not on the member phase above.
                Me.CpsStart()

                __STM = Nothing
                Z_Common.ProgressGeneric(__STM, 90, "Scan: Phase 3: Finalizing Scan")
                ' Must run last, as it snapshots whatever DICs holds at this point into the
                ' strings Find searches.
                Me.FullTextSet()

            Finally
                ' The flag is cleared whether Scan completes or throws; the exception still
                ' reaches the caller.
                CRWscanning = False
            End Try

        End Sub

        ''' <summary>
        ''' Restarts screen numbering, then indexes every .cpsx entry found anywhere below the
        ''' Capsules folder.
        ''' </summary>
        Private Sub CpsStart()

            Me.CrwCpsScr.Clear()
            Dim CapsulesList As String() = Directory.GetFileSystemEntries(pathBASE + "\Capsules\", "*.cpsx", SearchOption.AllDirectories)
            Dim cnt_Capsule As Integer = 0
            For Each CapsuleFullPath As String In CapsulesList
                cnt_Capsule += 1
                ' With four capsules, progress is 35+13.75, which rounds to 49, then 63, then 76,
                ' and finally 90.
                Dim n_Perc As Integer = 35 + ((cnt_Capsule / CapsulesList.Count) * 55)
                Dim __bgwSR As oStmType = Nothing
                Z_Common.ProgressGeneric(__bgwSR, CType(n_Perc, Byte), "Currently Scanning Capsule: " & Path.GetFileNameWithoutExtension(CapsuleFullPath))
                ' Any exception while indexing one capsule is swallowed, so one damaged capsule
                ' does not stop the rest.
                Try
                    ' Capsules under the PinBoard folder, or with any path segment that starts
                    ' with an underscore, are skipped; the test ignores case. Progress is
                    ' reported before this check, so skipped capsules still advance it.
                    ' Both sides are compared in the full native form, as a listing may mix
                    ' separators or double them.
                    Dim NativeFullPath As String = Path.GetFullPath(CapsuleFullPath.Replace("\"c, Path.DirectorySeparatorChar)).ToLower
                    If NativeFullPath.StartsWith(Path.GetFullPath((pathBASE + "\Capsules\PinBoard").Replace("\"c, Path.DirectorySeparatorChar)).ToLower) OrElse
                       NativeFullPath.Contains(Path.DirectorySeparatorChar & "_") Then Continue For
                    ' Capsules that pass the folder test are opened and their screens indexed.
                    Me.CpsIndicizza(CapsuleFullPath)
                Catch ex As Exception

                End Try
            Next

        End Sub

        ''' <summary>
        ''' Shared by all instances. Once set, the schema files are extracted again only if
        ''' ScreenSchema.xsd has gone from the temp folder.
        ''' </summary>
        Private Shared SchemaFileSaved As Boolean = False

        ''' <summary>
        ''' Returns the temp-folder path of ScreenSchema.xsd, extracting the embedded schemas on the
        ''' first call and whenever that file is missing.
        ''' </summary>
        Public Shared Function GetSchemaFileName() As String
            Dim FullFileName As String = Path.GetTempPath & "ScreenSchema.xsd"
            If Not SchemaFileSaved OrElse Not File.Exists(FullFileName) Then GetSchemaFiles()
            SchemaFileSaved = True

            Return FullFileName
        End Function

        Private Shared Sub GetSchemaFiles()
            ' Every manifest resource ending in .xsd is written out, not only the screen schema,
            ' each under the last two dot-separated parts of its name.
            For Each resourceName In (From r In GetType(CRW_01.CrwType).Assembly.GetManifestResourceNames Where r.EndsWith(".xsd"))
                GetFileFromResAndSave(resourceName)
            Next
        End Sub

        Private Shared Sub GetFileFromResAndSave(ByVal resourceName As String)
            ' WriteAllText replaces any file of that name already in the temp folder.
            IO.File.WriteAllText(Path.GetTempPath & GetFileNameFromResourceKey(resourceName), GetFromResources(resourceName))
        End Sub

        Private Shared Function GetFromResources(ByVal resourceName As String) As String
            Using stream As Stream = GetType(CRW_01.CrwType).Assembly.GetManifestResourceStream(resourceName)
                Using reader As New StreamReader(stream)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' For example, the key "Root.Schemas.ScreenSchema.xsd" splits into four parts, and the
        ''' last two give "ScreenSchema.xsd".
        ''' </summary>
        Private Shared Function GetFileNameFromResourceKey(ByVal resourceKey As String) As String
            Dim resourceKeySplitted As String() = resourceKey.Split(".")
            Dim count As Integer = resourceKeySplitted.Length
            Return resourceKeySplitted(count - 2) & "." & resourceKeySplitted(count - 1)
        End Function

        ''' <summary>
        ''' Opens one capsule archive, reads its capsule description, indexes each screen through
        ''' CpsAnalizzaScreen, then files the capsule's own file name under the home screen's
        ''' database.
        ''' </summary>
        Private Sub CpsIndicizza(ByVal capsulePath As String)

            ' One DataSet, typed by the screen schema, is reused for all screens of this capsule;
            ' Clear before each read drops the previous screen's rows but keeps the schema.
            Dim dsScreen As New DataSet
            dsScreen.ReadXmlSchema(GetSchemaFileName)

            Dim sp As New BoardSharedStructures.Security.BoardSecurityProfile
            sp.IsAdmin = True

            Dim cp As Capsule
            Using xmlDoc As Stream = BoardCapsuleManager.Zipper.ReadFromZip(capsulePath, "Capsule.bcps")
                cp = BoardUtilities.SerializationHelper.DeserializeCapsuleFromStream(xmlDoc)
            End Using
            ' A capsule without screens adds nothing at all, not even its file name.
            If cp.ScreenList.Count = 0 Then Exit Sub

            Dim cnt_screen As Integer = 0
            ' These are filled by reference only when CpsAnalizzaScreen reads the screen whose
            ' Guid equals cp.HomeScreen and finds a non-empty DefaultDatabase.
            Dim ScrFirstName As String, ScrFirstDtbNam As String, ScrFirstInfo As String
            ScrFirstName = String.Empty : ScrFirstDtbNam = String.Empty : ScrFirstInfo = String.Empty
            For Each oScreen In cp.ScreenList.Keys
                Dim idScreen As Guid = CType(oScreen, Guid)
                Try
                    ' Only a missing screen entry is caught here. Any other failure leaves this
                    ' method and ends the capsule in CpsStart's handler.
                    Using xmlDoc As Stream = BoardCapsuleManager.Zipper.ReadFromZip(capsulePath, (idScreen.ToString & ".bscr"))
                        dsScreen.Clear()
                        dsScreen.ReadXml(xmlDoc)
                        CpsAnalizzaScreen(dsScreen, capsulePath, cp.HomeScreen, ScrFirstName, ScrFirstDtbNam, ScrFirstInfo)
                    End Using
                    ' Counts screens whose entry was read, including those CpsAnalizzaScreen then
                    ' declined to index.
                    cnt_screen += 1
                Catch ex As BoardCapsuleManager.EntryNotFoundException
                End Try
            Next

            'registra la capsula stessa
            If cnt_screen <> 0 Then

                ' The capsule's name is indexed only when its home screen was found and names a
                ' loaded database.
                If Not IsNothing(ScrFirstDtbNam) AndAlso Me.DTBsCRW.ContainsKey(ScrFirstDtbNam) Then

                    Dim list_of_props_bydb As Dictionary(Of String, List(Of CrwPropsType)) = Me.DICs(ScrFirstDtbNam)(CrawlerSourceEnum.SrcScr)

                    ' A new screen slot is taken for the capsule itself; its tuple carries the
                    ' home screen's name and Guid, so a hit on the capsule name opens the home
                    ' screen.
                    Dim CrwScrIdx As Integer = Me.CrwCpsScr.Count
                    Me.CrwCpsScr.Add(CrwScrIdx, New Tuple(Of String, String, Guid)(capsulePath, ScrFirstName, cp.HomeScreen))
                    Dim annotationPresent As Boolean = Not String.IsNullOrEmpty(ScrFirstInfo)
                    ' Always true for this record, because it stands for the capsule opened at its
                    ' home screen.
                    Dim thisIsHomeScreen As Boolean = True
                    Dim property_cell As New CrwPropsType With {
                        .DbNam = ScrFirstDtbNam,
                        .ScreenHasAnnotation = annotationPresent,
                        .ThisIsTheHomeScreen = thisIsHomeScreen,
                        .CpsScreenIdx = CrwScrIdx,
                        .ScrInfoSource = CrwPropsScreenInfoSourceEnum.ThisCapsuleFileName,
                        .ScrInfoNature = CrwPropsScreenInfoNatureEnum.ScreenDescriptionOrTitle
                    }
                    ' The name is used without the extension, so "Sales Review.cpsx" is filed
                    ' under "Sales Review", "Sales" and "Review".
                    Me.ScanDo(Path.GetFileNameWithoutExtension(capsulePath), property_cell, list_of_props_bydb, CrawlerSourceEnum.SrcScr)

                End If

            End If

        End Sub

        ''' <summary>
        ''' Reads the Screen table, reports the home screen's name, database and annotation through
        ''' the ByRef arguments, takes a screen slot, then files each distinct text of the screen
        ''' once.
        ''' </summary>
        Private Sub CpsAnalizzaScreen(ByVal dsScreen As DataSet, ByVal capsulePath As String, ByVal HomeScrGuid As Guid,
                                      ByRef HomeScrName As String, ByRef HomeDbNam As String, ByRef HomeScrInfo As String)

            'ricava dati screen
            Dim DbName As String = String.Empty, ScreenName As String = String.Empty
            Dim ScreenGuid As New Guid
            ' A missing table or column, or a Guid that fails to parse, leaves the method without
            ' indexing this screen.
            Try
                ' A screen with no Screen row, or with an empty DefaultDatabase, is not indexed
                ' and cannot become the home screen.
                If dsScreen.Tables("Screen").Rows.Count = 0 Then Exit Sub
                DbName = dsScreen.Tables("Screen").Rows(0).Item("DefaultDatabase").ToString()
                If String.IsNullOrEmpty(DbName) Then Exit Sub
                ScreenName = dsScreen.Tables("Screen").Rows(0).Item("ScreenName").ToString()
                ScreenGuid = Guid.Parse(dsScreen.Tables("Screen").Rows(0).Item("Guid").ToString())

                ' The home screen's name and database are reported even when that database is not
                ' loaded; CpsIndicizza then skips the capsule name.
                If ScreenGuid = HomeScrGuid Then
                    HomeScrName = ScreenName
                    HomeDbNam = DbName
                End If

            Catch ex As Exception
                Exit Sub
            End Try

            'scan elements
            If DbName <> String.Empty AndAlso ScreenName <> String.Empty AndAlso Not IsNothing(ScreenGuid) AndAlso Me.DTBsCRW.ContainsKey(DbName) Then
                ' The following steps run only for a named screen whose database is loaded, and
                ' use that database's lookup tables.
                Dim DTBCrw As oDtbCrwType = Me.DTBsCRW(DbName)
                Dim list_of_props_bydb As Dictionary(Of String, List(Of CrwPropsType)) = Me.DICs(DbName)(CrawlerSourceEnum.SrcScr)
                ' Every record filed for this screen carries this slot index, through which FindDo
                ' later reads the capsule path, screen name and Guid.
                Dim CrwScrIdx As Integer = Me.CrwCpsScr.Count
                Me.CrwCpsScr.Add(CrwScrIdx, New Tuple(Of String, String, Guid)(capsulePath, ScreenName, ScreenGuid))

                'analyze screen
                Try

                    'Try to obtain annotation
                    Dim annotationPresent As Boolean = False
                    Dim isHomeScreen As Boolean = False
                    Dim annotation As String = String.Empty
                    ' The annotation is read only when the configuration table has a row.
                    If dsScreen.Tables("PageDesignerConfigurationProperties").Rows.Count <> 0 Then
                        annotation = dsScreen.Tables("PageDesignerConfigurationProperties").Rows(0)("Annotation").ToString()
                        If Not String.IsNullOrEmpty(annotation) Then
                            annotationPresent = True
                            Try
                                ' Text that fails to parse counts as no annotation.
                                annotation = AnnotationText(annotation)
                            Catch ex As Exception
                                annotationPresent = False
                                annotation = String.Empty
                            End Try
                        End If
                        ' HomeScrInfo is set only here, so a home screen without a configuration
                        ' row leaves it unchanged.
                        If ScreenGuid = HomeScrGuid Then
                            HomeScrInfo = annotation
                            isHomeScreen = True
                        End If
                    End If

                    ' Built per screen and case-insensitive. A text filed under one category is
                    ' not filed again under a later one; for example, a cube whose est equals the
                    ' screen name is skipped.
                    Dim CapsuleElems As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)

                    'registra ScreenName
                    Dim property_cell As New CrwPropsType With {
                        .DbNam = DTBCrw.DbNam,
                        .ScreenHasAnnotation = annotationPresent,
                        .ThisIsTheHomeScreen = isHomeScreen,
                        .CpsScreenIdx = CrwScrIdx,
                        .ScrInfoSource = CrwPropsScreenInfoSourceEnum.CapsuleScreen,
                        .ScrInfoNature = CrwPropsScreenInfoNatureEnum.ScreenDescriptionOrTitle
                    }
                    ' The screen name is always filed first, so any later element with the same
                    ' text is skipped by CapsuleElems.
                    Me.ScanDo(ScreenName, property_cell, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                    CapsuleElems.Add(ScreenName)

                    'registra screen annotazionetitle
                    If annotationPresent Then
                        Dim property_cell_annotation As New CrwPropsType With {
                            .DbNam = DTBCrw.DbNam,
                            .ScreenHasAnnotation = annotationPresent,
                            .ThisIsTheHomeScreen = isHomeScreen,
                            .CpsScreenIdx = CrwScrIdx,
                            .ScrInfoSource = CrwPropsScreenInfoSourceEnum.CapsuleScreenAnnotation,
                            .ScrInfoNature = CrwPropsScreenInfoNatureEnum.ScreenDescriptionOrTitle
                        }
                        Me.ScanDo(annotation, property_cell_annotation, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                    End If

                    'registra InfoCube
                    For Each dr As DataRow In dsScreen.Tables("InfoCubeBlock").Rows
                        ' Blocks bound to another database are skipped; the names are compared in
                        ' lower case.
                        If dr.Item("DatabaseName").ToString().ToLower() <> DbName.ToLower() Then Continue For
                        Dim cubeTitle As String = dr.Item("Heading").ToString()
                        Dim cubeName As String = dr.Item("CubeName").ToString()
                        ' Only cubes whose name is among the visible cube names of this database
                        ' are filed.
                        If Not DTBCrw.CubeEstFromName.ContainsKey(cubeName) Then Continue For
                        Dim CubeEst As String = Me.DTBsCRW(DbName).CubeEstFromName(cubeName)
                        Dim CubeIdx As Integer = 0
                        Me.DTBsCRW(DbName).CubeIdxFromName.TryGetValue(cubeName, CubeIdx)
                        ' Deduplication is on the est text, so two blocks that resolve to the same
                        ' est file it once.
                        If Not CapsuleElems.Contains(CubeEst) Then
                            CapsuleElems.Add(CubeEst)

                            'store est
                            Dim property_cell_cube As New CrwPropsType With {
                                .DbNam = DTBCrw.DbNam,
                                .ScreenHasAnnotation = annotationPresent,
                                .ThisIsTheHomeScreen = isHomeScreen,
                                .CpsScreenIdx = CrwScrIdx,
                                .ScrInfoSource = CrwPropsScreenInfoSourceEnum.CubeMember,
                                .ScrInfoNature = CrwPropsScreenInfoNatureEnum.ScreenDescriptionOrTitle
                            }
                            Me.ScanDo(CubeEst, property_cell_cube, list_of_props_bydb, CrawlerSourceEnum.SrcScr)

                            'store description
                            If Not String.IsNullOrEmpty(cubeTitle) AndAlso Not CapsuleElems.Contains(cubeTitle) Then
                                CapsuleElems.Add(cubeTitle)
                                property_cell_cube.ScrInfoNature = CrwPropsScreenInfoNatureEnum.CubeDescription
                                ' The heading is filed only when non-empty and not already seen on
                                ' this screen.
                                Me.ScanDo(cubeTitle, property_cell_cube, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                            End If
                        End If
                    Next

                    'registra Entity
                    For Each dr As DataRow In dsScreen.Tables("EntityBlock").Rows
                        If dr.Item("DatabaseName").ToString().ToLower() <> DbName.ToLower() Then Continue For
                        Dim entityTitle As String = dr.Item("Heading").ToString()
                        ' A non-numeric EntityIdx throws to the outer handler, which ends indexing
                        ' for all remaining blocks and layouts of this screen.
                        Dim entityIdx As Integer = CInt(dr.Item("EntityIdx"))
                        If Not DTBsCRW(DbName).EntsEstFromIdx.ContainsKey(entityIdx) Then Continue For
                        Dim entityName As String = Me.DTBsCRW(DbName).EntsEstFromIdx(entityIdx)
                        ' An entity already filed skips its heading as well, because Continue For
                        ' leaves the whole row.
                        If CapsuleElems.Contains(entityName) Then Continue For

                        CapsuleElems.Add(entityName)
                        'store entity name
                        Dim property_cell_entity As New CrwPropsType With {
                            .DbNam = DTBCrw.DbNam,
                            .ScreenHasAnnotation = annotationPresent,
                            .ThisIsTheHomeScreen = isHomeScreen,
                            .CpsScreenIdx = CrwScrIdx,
                            .ScrInfoSource = CrwPropsScreenInfoSourceEnum.Entity,
                            .ScrInfoNature = CrwPropsScreenInfoNatureEnum.ScreenDescriptionOrTitle
                        }
                        Me.ScanDo(entityName, property_cell_entity, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                        'store description
                        If Not String.IsNullOrEmpty(entityTitle) AndAlso Not CapsuleElems.Contains(entityTitle) Then
                            CapsuleElems.Add(entityTitle)
                            ' Entity headings are filed with the CubeDescription nature, the same
                            ' as cube headings.
                            property_cell_entity.ScrInfoNature = CrwPropsScreenInfoNatureEnum.CubeDescription
                            Me.ScanDo(entityTitle, property_cell_entity, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                        End If
                    Next

                    'registra Algorithm
                    For Each dr As DataRow In dsScreen.Tables("AlgorithmBlock").Rows
                        If dr.Item("DatabaseName").ToString().ToLower() <> DbName.ToLower() Then Continue For
                        ' Only the heading is available here, and it is filed when non-empty and
                        ' not yet seen.
                        Dim algorithmTitle As String = dr.Item("Heading").ToString()
                        'algorithm name is unknown to me at the moment (because of *ALG* prefix)
                        'so, AlgorithmName is actually registered as AlgorithmTitle. Mah...
                        If Not String.IsNullOrEmpty(algorithmTitle) AndAlso Not CapsuleElems.Contains(algorithmTitle) Then
                            CapsuleElems.Add(algorithmTitle)
                            'store descripti
                            Dim property_cell_algn As New CrwPropsType With {
                                .DbNam = DTBCrw.DbNam,
                                .ScreenHasAnnotation = annotationPresent,
                                .ThisIsTheHomeScreen = isHomeScreen,
                                .CpsScreenIdx = CrwScrIdx,
                                .ScrInfoSource = CrwPropsScreenInfoSourceEnum.Algorithm,
                                .ScrInfoNature = CrwPropsScreenInfoNatureEnum.CubeDescription
                            }
                            Me.ScanDo(algorithmTitle, property_cell_algn, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                        End If
                    Next

                    'register corelayout.title
                    If dsScreen.Tables("CoreLayout").Columns.Contains("Title") Then
                        For Each dr As DataRow In dsScreen.Tables("CoreLayout").Rows
                            Dim corelayoutTitle As String = dr.Item("Title").ToString()
                            If Not String.IsNullOrEmpty(corelayoutTitle) AndAlso Not CapsuleElems.Contains(corelayoutTitle) Then
                                CapsuleElems.Add(corelayoutTitle)
                                'memorizza
                                Dim property_cell_algn As New CrwPropsType With {
                                .DbNam = DTBCrw.DbNam,
                                .ScreenHasAnnotation = annotationPresent,
                                .ThisIsTheHomeScreen = isHomeScreen,
                                .CpsScreenIdx = CrwScrIdx,
                                .ScrInfoSource = CrwPropsScreenInfoSourceEnum.CoreLayoutTitle,
                                .ScrInfoNature = CrwPropsScreenInfoNatureEnum.ScreenDescriptionOrTitle
                                }
                                Me.ScanDo(corelayoutTitle, property_cell_algn, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                            End If
                        Next
                    End If

                    'register corelayout.rows
                    For Each dr As DataRow In dsScreen.Tables("CoreLayout.ByRowSerialize").Rows
                        ' Each layout row links through the dataset relations to its Array rows
                        ' and then to Int32 rows, whose Int32_Text column holds an entity index.
                        For Each drArray As DataRow In dr.GetChildRows("CoreLayout.ByRowSerialize_Array")
                            For Each drInt In drArray.GetChildRows("Array_Int32")
                                Dim entityIdx As Integer = CInt(drInt("Int32_Text"))
                                ' Indexes of 10 or below, and those absent from EntsEstFromIdx,
                                ' are ignored.
                                If entityIdx <= 10 OrElse Not DTBsCRW(DbName).EntsEstFromIdx.ContainsKey(entityIdx) Then Continue For
                                Dim entityName As String = Me.DTBsCRW(DbName).EntsEstFromIdx(entityIdx)
                                ' An entity already filed from an EntityBlock is not filed again
                                ' as a short name.
                                If Not CapsuleElems.Contains(entityName) Then
                                    CapsuleElems.Add(entityName)
                                    'store entity name 
                                    Dim property_cell_entity_short As New CrwPropsType With {
                                        .DbNam = DTBCrw.DbNam,
                                        .ScreenHasAnnotation = annotationPresent,
                                        .ThisIsTheHomeScreen = isHomeScreen,
                                        .CpsScreenIdx = CrwScrIdx,
                                        .ScrInfoSource = CrwPropsScreenInfoSourceEnum.EntityShortName,
                                        .ScrInfoNature = CrwPropsScreenInfoNatureEnum.ScreenDescriptionOrTitle
                                    }
                                    Me.ScanDo(entityName, property_cell_entity_short, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                                End If
                            Next
                        Next
                    Next

                    'register corelayout.cols
                    For Each dr As DataRow In dsScreen.Tables("CoreLayout.ByColSerialize").Rows
                        ' Same walk as for rows, but the entities are filed with
                        ' EntityShortNameByCol.
                        For Each drArray As DataRow In dr.GetChildRows("CoreLayout.ByColSerialize_Array")
                            For Each drInt In drArray.GetChildRows("Array_Int32")
                                Dim entityIdx As Integer = CInt(drInt("Int32_Text"))
                                If entityIdx <= 10 OrElse Not DTBsCRW(DbName).EntsEstFromIdx.ContainsKey(entityIdx) Then Continue For
                                Dim entityName As String = Me.DTBsCRW(DbName).EntsEstFromIdx(entityIdx)
                                If Not CapsuleElems.Contains(entityName) Then
                                    CapsuleElems.Add(entityName)
                                    'store entity name 
                                    Dim property_cell_entity_short As New CrwPropsType With {
                                        .DbNam = DTBCrw.DbNam,
                                        .ScreenHasAnnotation = annotationPresent,
                                        .ThisIsTheHomeScreen = isHomeScreen,
                                        .CpsScreenIdx = CrwScrIdx,
                                        .ScrInfoSource = CrwPropsScreenInfoSourceEnum.EntityShortNameByCol,
                                        .ScrInfoNature = CrwPropsScreenInfoNatureEnum.ScreenDescriptionOrTitle
                                    }
                                    Me.ScanDo(entityName, property_cell_entity_short, list_of_props_bydb, CrawlerSourceEnum.SrcScr)
                                End If
                            Next
                        Next
                    Next

                Catch ex As Exception
                End Try

            End If

        End Sub

        ''' <summary>
        ''' The plain text of a XAML annotation, parsed with DTDs prohibited and no resolver. It has
        ''' a method of its own, so that a screen without an annotation is indexed where the XAML
        ''' readers can't be loaded.
        ''' </summary>
        Private Shared Function AnnotationText(ByVal annotation As String) As String
            Dim annotationReader As New System.Xml.XmlTextReader(New StringReader(annotation)) With {.DtdProcessing = System.Xml.DtdProcessing.Prohibit, .XmlResolver = Nothing}
            ' The markup's root must be a Block; any other root type fails the cast, and the
            ' caller then treats the screen as having no annotation.
            Dim doc As New System.Windows.Documents.FlowDocument(CType(System.Windows.Markup.XamlReader.Load(annotationReader), System.Windows.Documents.Block))
            ' The plain text of the whole document is returned, with the formatting dropped.
            Return New System.Windows.Documents.TextRange(doc.ContentStart, doc.ContentEnd).Text
        End Function

        ''' <summary>
        ''' Files one record under a text and under each of its space-separated pieces in the given
        ''' word map. Words are never added as new keys when shorter than 2 characters.
        ''' </summary>
        Private Sub ScanDo(ByVal Txt As String, ByVal prop As CrwPropsType, ByVal dic As Dictionary(Of String, List(Of CrwPropsType)), ByVal Nature As CrawlerSourceEnum)

            Dim FullList As String() = New String() {Txt}
            ' Union removes exact duplicates only. "Net Sales" gives "Net Sales", "Net" and
            ' "Sales", while "Sales sales" gives three entries whose last two fall on the same
            ' case-insensitive key, so the record is added to that list twice.
            If Txt.Contains(" ") Then FullList = (From w In FullList.Union(Txt.Split(" "))).ToArray       'qui vengono messi "word by element" in questa parte si lavora in or

            ' The record's Nature is set to the map it is filed in, before any word is added.
            prop.Nature = Nature
            For Each word In FullList

                If Not dic.ContainsKey(word) Then
                    ' Empty pieces from doubled spaces, and one-character texts, are dropped here.
                    If word.Length < 2 Then Continue For
                    'inizializza list_prop
                    Dim list_prop As New List(Of CrwPropsType)
                    dic.Add(word, list_prop)
                    'store
                    list_prop.Add(prop)
                Else
                    Dim list_prop As List(Of CrwPropsType) = dic(word)
                    'store
                    list_prop.Add(prop)
                End If

            Next

        End Sub

        ''' <summary>
        ''' Rebuilds both full-text maps from scratch. For each database and each source in k_list,
        ''' the words are concatenated, each preceded by a tab, with one trailing tab, and every
        ''' word's leading tab offset is mapped to its records' Guids.
        ''' </summary>
        Public Sub FullTextSet()

            'DBName,Screen.FullText
            Me.DbFullText = New Dictionary(Of String, Dictionary(Of CrawlerSourceEnum, String))
            Me.DbFullTextPtrToGuid = New Dictionary(Of String, Dictionary(Of CrawlerSourceEnum, Dictionary(Of Integer, List(Of Guid))))
            Dim source_x_db_sb As New Text.StringBuilder

            ' Each loaded database gets an entry, even when all its strings end up empty.
            For Each k In Me.DTBsCRW.Keys
                Dim source_x_db_ft As New Dictionary(Of CrawlerSourceEnum, String)        'schermo x source universe
                Dim source_x_db_ptr As New Dictionary(Of CrawlerSourceEnum, Dictionary(Of Integer, List(Of Guid)))        'schermo x source universe, point from index, to destination Guid
                Me.DbFullText.Add(k, source_x_db_ft)
                Me.DbFullTextPtrToGuid.Add(k, source_x_db_ptr)
                For Each ks In Me.k_list
                    source_x_db_sb.Clear()          'pulisce ed imposta stringbuilder
                    source_x_db_ptr.Add(ks, New Dictionary(Of Integer, List(Of Guid)))  'dictionary PointerToIndex, Pointer resets with each source_x_db / new stringbuilder
                    Dim crw_full_dic As Dictionary(Of String, List(Of CrwPropsType)) = Me.DICs(k)(ks)

                    Dim indice_write As Integer       'int32
                    Dim guid_read As Guid
                    ' For example, words "Net Sales" and "Net" give "\tNet Sales\tNet\t", with
                    ' pointers at offsets 0 and 10.
                    For Each word In crw_full_dic.Keys         'elenco elementi crawlati, può essere multiplo (same dims)
                        Dim blNewWord As Boolean = True
                        For Each crw_prop In crw_full_dic(word)                        'elenco elementi che hanno quell'elemento crawled
                            ' Records of another database are skipped; a word whose records all
                            ' belong elsewhere is never written.
                            If crw_prop.DbNam.ToLower <> k.ToLower Then Continue For
                            If blNewWord Then
                                blNewWord = False
                                ' The offset of the tab about to be appended becomes the word's
                                ' pointer key.
                                indice_write = source_x_db_sb.Length       'alloca tre tab
                                source_x_db_sb.Append(vbTab & word)        'malloca word
                                source_x_db_ptr(ks).Add(indice_write, New List(Of Guid)) 'alloca puntatore list(of guid) (nuovo gruppo di guid associati al punto git)
                            End If
                            guid_read = crw_prop.ID
                            source_x_db_ptr(ks)(indice_write).Add(guid_read)
                        Next
                    Next
                    ' The trailing tab ensures that every word is followed by a tab, which Find
                    ' relies on when cutting a match at the next tab.
                    If source_x_db_sb.Length > 0 Then source_x_db_sb.Append(vbTab)              'allora la sua posizione cambia
                    source_x_db_ft.Add(ks, source_x_db_sb.ToString)                     'aggiunge unbuffer memorizzato
                    source_x_db_sb.Clear()
                Next

            Next

        End Sub

        ''' <summary>
        ''' Searches for Txt and returns, for every source, a list of result pairs keyed by record
        ''' Guid. Screen sources search the databases chosen by DbCurrentOnly and DbExtendedList;
        ''' the other sources search only the session's current database.
        ''' </summary>
        Public Function Find(ByVal oStm As oStmType, ByVal DbCurrentOnly As Boolean, ByVal DbExtendedList As Boolean, ByVal DTBsOpened As List(Of String), ByVal Txt As String) As Dictionary(Of CrawlerSourceEnum, List(Of TypedPair(Of Guid, CrawlerResult)))

            Dim ret As New Dictionary(Of CrawlerSourceEnum, List(Of TypedPair(Of Guid, CrawlerResult)))
            Dim ScrHash As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
            Dim idx As Integer
            Dim len_matched As Integer
            Dim source_x_db_idx_counter_max_nr As New Dictionary(Of CrawlerSourceEnum, Dictionary(Of String, Integer))
            Dim source_x_db_list As New Dictionary(Of CrawlerSourceEnum, List(Of String))
            Dim source_x_db_list_alredy_found As New Dictionary(Of CrawlerSourceEnum, Dictionary(Of String, HashSet(Of String)))

            ' Every source gets a hit counter and a seen-words set per database searched, so later
            ' passes can skip words already reported.
            For Each k As CrawlerSourceEnum In [Enum].GetValues(GetType(CrawlerSourceEnum))
                source_x_db_idx_counter_max_nr.Add(k, New Dictionary(Of String, Integer))
                source_x_db_list_alredy_found.Add(k, New Dictionary(Of String, HashSet(Of String)))
                Select Case k
                    ' With DbCurrentOnly the opened databases are searched, otherwise
                    ' DbExtendedList widens the search to every database of the shared CRW
                    ' instance.
                    Case CrawlerSourceEnum.ThisCapsule, CrawlerSourceEnum.SrcScr
                        If DbCurrentOnly Then
                            source_x_db_list.Add(k, DTBsOpened)
                        Else
                            If DbExtendedList Then
                                source_x_db_list.Add(k, New List(Of String)(CRW.DTBsCRW.Keys))
                            Else
                                source_x_db_list.Add(k, DTBsOpened)
                            End If
                        End If
                    Case Else
                        source_x_db_list.Add(k, New List(Of String))
                        ' With no current database, these sources search nothing.
                        If Not IsNothing(oStm.oDtb) Then source_x_db_list(k).Add(oStm.oDtb.DbNam)
                End Select
            Next

            For Each sourceX As CrawlerSourceEnum In [Enum].GetValues(GetType(CrawlerSourceEnum))
                For Each ks In source_x_db_list(sourceX)
                    source_x_db_idx_counter_max_nr(sourceX).Add(ks, 0)
                    source_x_db_list_alredy_found(sourceX).Add(ks, New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase))
                Next
            Next
            For Each k As CrawlerSourceEnum In [Enum].GetValues(GetType(CrawlerSourceEnum))
                ' Each source gets a list, so callers can index the result by any source without
                ' checking.
                If Not ret.ContainsKey(k) Then ret.Add(k, New List(Of TypedPair(Of Guid, CrawlerResult)))
            Next

            'cerca per key esatta
            For Each k In Me.k_list

                ' The first pass looks the query up as a whole word; the word maps ignore case.
                Dim MatchedLen As String = Txt
                For Each ks In source_x_db_list(k)

                    If Me.DICs(ks)(k).ContainsKey(MatchedLen) Then
                        ' A word already seen ends the database loop for this source. Otherwise it
                        ' is recorded, so the later passes do not report it again.
                        If source_x_db_list_alredy_found(k)(ks).Contains(MatchedLen) Then Exit For Else source_x_db_list_alredy_found(k)(ks).Add(MatchedLen)  'aggiunge medatui già trovati
                        If source_x_db_idx_counter_max_nr(k)(ks) >= K_RET_MAX_NR Then Exit For   'nr massmimo raggiunto
                        ' The result of FindDo is not checked here; the cap is tested again before
                        ' each database.
                        For Each _prop In DICs(ks)(k)(Txt)

                            Dim fino_a_qua_e_ok = Me.FindDo(oStm.oUsr, k, source_x_db_idx_counter_max_nr, _prop, ret, ScrHash, 0)

                        Next
                    End If

                Next

            Next

            'cerca per key contenuta
            For Each k In Me.k_list

                ' The second pass finds words that start with Txt, by searching for a tab followed
                ' by the query in the full-text string.
                For Each ks In source_x_db_list(k)
                    If source_x_db_idx_counter_max_nr(k)(ks) >= K_RET_MAX_NR Then Exit For
                    Dim DbDIC_k As Dictionary(Of CrawlerSourceEnum, String) = Me.DbFullText(ks)
                    Dim DbDic_k_indx As Dictionary(Of CrawlerSourceEnum, Dictionary(Of Integer, List(Of Guid))) = Me.DbFullTextPtrToGuid(ks)
                    If String.IsNullOrEmpty(DbDIC_k(k)) Then Continue For
                    ' With "\tNet Sales\tNet\t" and Txt "net", the first match is at 0 and yields
                    ' "Net Sales"; the next, at 10, yields "Net", which the first pass has already
                    ' marked as seen.
                    idx = DbDIC_k(k).IndexOf(vbTab & Txt, StringComparison.OrdinalIgnoreCase)
                    Do While idx > -1

                        len_matched = 1
                        ' Only offsets that open a word are used; anywhere else, the search moves
                        ' on by one character.
                        If DbDic_k_indx(k).ContainsKey(idx) Then

                            Dim fullmatch As String = DbDIC_k(k).Substring(idx + 1)
                            ' The word runs up to the next tab, which the trailing tab guarantees.
                            fullmatch = fullmatch.Substring(0, fullmatch.IndexOf(vbTab, StringComparison.OrdinalIgnoreCase))
                            len_matched = fullmatch.Length
                            'cerca listprop trova oCrwProp guid
                            If Not source_x_db_list_alredy_found(k)(ks).Contains(fullmatch) Then
                                source_x_db_list_alredy_found(k)(ks).Add(fullmatch)
                                For Each _prop In Me.DICs(ks)(k)(fullmatch)
                                    Dim fino_a_qua_e_ok = FindDo(oStm.oUsr, k, source_x_db_idx_counter_max_nr, _prop, ret, ScrHash, 0)
                                    ' Only False, meaning the cap was reached, ends the loop; a
                                    ' null result counts as false in If, so the loop goes on.
                                    If Not fino_a_qua_e_ok Then Exit For
                                Next

                                If source_x_db_idx_counter_max_nr(k)(ks) >= K_RET_MAX_NR Then Exit Do   'nr massmimo raggiunto
                            End If


                        End If
                        ' The search resumes after the matched word, or one character further when
                        ' the offset did not open a word.
                        idx = DbDIC_k(k).IndexOf(vbTab & Txt, idx + len_matched, StringComparison.OrdinalIgnoreCase)
                    Loop

                Next

            Next

            ' The third pass finds Txt anywhere inside a word, then steps back to the word's
            ' opening tab.
            For Each k In Me.k_list

                For Each ks In source_x_db_list(k)
                    If source_x_db_idx_counter_max_nr(k)(ks) >= K_RET_MAX_NR Then Exit For
                    Dim DbDIC_k As Dictionary(Of CrawlerSourceEnum, String) = Me.DbFullText(ks)
                    Dim DbDic_k_indx As Dictionary(Of CrawlerSourceEnum, Dictionary(Of Integer, List(Of Guid))) = Me.DbFullTextPtrToGuid(ks)
                    If String.IsNullOrEmpty(DbDIC_k(k)) Then Continue For
                    idx = DbDIC_k(k).IndexOf(Txt, StringComparison.OrdinalIgnoreCase)
                    Do While idx > -1

                        len_matched = 1
                        ' With "\tNet Sales\tNet\t" and Txt "sales", idx is 5 and left_idx is 0,
                        ' giving "Net Sales"; the next search starts at Max(5, 0+9)+1 = 10.
                        Dim left_idx As Integer = DbDIC_k(k).Substring(0, idx).LastIndexOf(vbTab, StringComparison.OrdinalIgnoreCase)
                        If DbDic_k_indx(k).ContainsKey(left_idx) Then

                            Dim fullmatch As String = DbDIC_k(k).Substring(left_idx + 1)
                            fullmatch = fullmatch.Substring(0, fullmatch.IndexOf(vbTab, StringComparison.OrdinalIgnoreCase))
                            len_matched = fullmatch.Length
                            'cerca listprop trova oCrwProp guid
                            If Not source_x_db_list_alredy_found(k)(ks).Contains(fullmatch) Then
                                source_x_db_list_alredy_found(k)(ks).Add(fullmatch)

                                For Each _prop In Me.DICs(ks)(k)(fullmatch)

                                    Dim fino_a_qua_e_ok = Me.FindDo(oStm.oUsr, k, source_x_db_idx_counter_max_nr, _prop, ret, ScrHash, 0)
                                    If Not fino_a_qua_e_ok Then Exit For

                                Next

                                If source_x_db_idx_counter_max_nr(k)(ks) >= K_RET_MAX_NR Then Exit Do   'nr massmimo raggiunto
                            End If

                        End If
                        idx = DbDIC_k(k).IndexOf(Txt, Math.Max(idx, left_idx + len_matched) + 1, StringComparison.OrdinalIgnoreCase)
                    Loop

                Next

            Next

            'cerca in cubes
            Dim UsrProps As Dictionary(Of Guid, CrwPropsType) = oStm.oUsr.CrwProps
            ' Cube, entity and member searches run only on the session's current database.
            For Each ks In source_x_db_list(CrawlerSourceEnum.Cube)

                Dim _sourcex As CrawlerSourceEnum = CrawlerSourceEnum.Cube
                If Not ret.ContainsKey(_sourcex) Then ret.Add(_sourcex, New List(Of TypedPair(Of Guid, CrawlerResult)))

                'ms attribs
                Dim FullList As String() = New String() {Txt}
                ' The same split as ScanDo: the whole query plus each space-separated piece.
                If Txt.Contains(" ") Then FullList = (From w In FullList.Union(Txt.Split(" "))).ToArray

                'ricerca 1: beginin with : right in sql server
                For Each tuplaestxt In Me.DTBsCRW(ks).CubeListOfTupleEstNamIdx
                    ' When the session has PassOn above zero and some PassInfos text, cubes whose
                    ' name appears inside that text are left out.
                    If oStm.SessionDTB.oSct.PassOn > 0 And Not String.IsNullOrEmpty(oStm.SessionDTB.oSct.PassInfos) Then
                        If oStm.SessionDTB.oSct.PassInfos.Contains(tuplaestxt.Item2) Then Continue For
                    End If
                    ' The first cube pass keeps only names that start with the query.
                    If tuplaestxt.Item1.IndexOf(Txt, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
                    ' Each hit is a new record with a fresh ID, stored in the user's CrwProps so
                    ' GetLayout and GetSelect can find it again.
                    Dim prop As New CrwPropsType With {.CubeIdx = tuplaestxt.Item3, .DbNam = ks, .Nature = _sourcex}
                    If source_x_db_idx_counter_max_nr(_sourcex)(ks) >= K_RET_MAX_NR Then Exit For
                    source_x_db_idx_counter_max_nr(_sourcex)(ks) += 1
                    If Not UsrProps.ContainsKey(prop.ID) Then UsrProps.Add(prop.ID, prop)
                    ret(_sourcex).Add(New TypedPair(Of Guid, CrawlerResult)(prop.ID, New CrawlerCubeResult With {.CubeIdx = prop.CubeIdx, .DBName = prop.DbNam}))
                Next

                'ricerca 2: looking for
                For Each tuplaestxt In Me.DTBsCRW(ks).CubeListOfTupleEstNamIdx
                    If oStm.SessionDTB.oSct.PassOn > 0 And Not String.IsNullOrEmpty(oStm.SessionDTB.oSct.PassInfos) Then
                        If oStm.SessionDTB.oSct.PassInfos.Contains(tuplaestxt.Item2) Then Continue For
                    End If
                    ' The second pass keeps matches after position 0, so the two passes never
                    ' return the same cube twice.
                    If tuplaestxt.Item1.IndexOf(Txt, StringComparison.OrdinalIgnoreCase) <= 0 Then Continue For
                    Dim prop As New CrwPropsType With {.CubeIdx = tuplaestxt.Item3, .DbNam = ks, .Nature = _sourcex}
                    If source_x_db_idx_counter_max_nr(_sourcex)(ks) >= K_RET_MAX_NR Then Exit For
                    source_x_db_idx_counter_max_nr(_sourcex)(ks) += 1
                    If Not UsrProps.ContainsKey(prop.ID) Then UsrProps.Add(prop.ID, prop)
                    ret(_sourcex).Add(New TypedPair(Of Guid, CrawlerResult)(prop.ID, New CrawlerCubeResult With {.CubeIdx = prop.CubeIdx, .DBName = prop.DbNam}))
                Next

                _sourcex = CrawlerSourceEnum.SrcDDe
                If Not ret.ContainsKey(_sourcex) Then ret.Add(_sourcex, New List(Of TypedPair(Of Guid, CrawlerResult)))
                'ricerca 1: beginin with : right in sql server
                For Each tuplaestxt In Me.DTBsCRW(ks).EntsEstFromIdx.Keys
                    ' Entities are searched the same way, prefix matches first and then later
                    ' matches, but without the PassInfos filter.
                    If Me.DTBsCRW(ks).EntsEstFromIdx(tuplaestxt).IndexOf(Txt, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
                    Dim prop As New CrwPropsType With {.EntityIdx = tuplaestxt, .DbNam = ks, .Nature = _sourcex}
                    If source_x_db_idx_counter_max_nr(_sourcex)(ks) >= K_RET_MAX_NR Then Exit For
                    source_x_db_idx_counter_max_nr(_sourcex)(ks) += 1
                    If Not UsrProps.ContainsKey(prop.ID) Then UsrProps.Add(prop.ID, prop)
                    ret(_sourcex).Add(New TypedPair(Of Guid, CrawlerResult)(prop.ID, New CrawlerEntityResult With {.EntityIdx = prop.EntityIdx, .DBName = prop.DbNam}))
                Next

                'ricerca 2: looking for
                For Each tuplaestxt In Me.DTBsCRW(ks).EntsEstFromIdx.Keys
                    If Me.DTBsCRW(ks).EntsEstFromIdx(tuplaestxt).IndexOf(Txt, StringComparison.OrdinalIgnoreCase) <= 0 Then Continue For
                    Dim prop As New CrwPropsType With {.EntityIdx = tuplaestxt, .DbNam = ks, .Nature = _sourcex}
                    If source_x_db_idx_counter_max_nr(_sourcex)(ks) >= K_RET_MAX_NR Then Exit For
                    source_x_db_idx_counter_max_nr(_sourcex)(ks) += 1
                    If Not UsrProps.ContainsKey(prop.ID) Then UsrProps.Add(prop.ID, prop)
                    ret(_sourcex).Add(New TypedPair(Of Guid, CrawlerResult)(prop.ID, New CrawlerEntityResult With {.EntityIdx = prop.EntityIdx, .DBName = prop.DbNam}))
                Next

                _sourcex = CrawlerSourceEnum.SrcDDv
                ' Members are looked up by exact word, each piece of the query on its own.
                For Each ks_wrd In FullList

                    If ks_wrd.Length >= 2 AndAlso Me.DICs(ks)(_sourcex).ContainsKey(ks_wrd) Then
                        ' A word already seen ends the loop over the remaining pieces.
                        If source_x_db_list_alredy_found(_sourcex)(ks).Contains(ks_wrd) Then Exit For Else source_x_db_list_alredy_found(_sourcex)(ks).Add(ks_wrd)  'aggiunge medatui già trovati
                        If source_x_db_idx_counter_max_nr(_sourcex)(ks) >= K_RET_MAX_NR Then Exit For   'nr massmimo raggiunto
                        For Each _prop In DICs(ks)(_sourcex)(ks_wrd)

                            ' The record's entity index is turned into the value passed both to
                            ' the selection check and to FindDo, which reads the member's code and
                            ' description with it.
                            Dim oCPT As Short = DTBs(ks).EntTbl(_prop.EntityIdx)

                            ' Only members that the session's selection accepts are returned and
                            ' stored in the user's records.
                            If SelectModule.SelStatusQuery(oStm, oCPT, _prop.MemberIdx) Then    'ok, SelectModule si è già piazzato bene:
                                If Not UsrProps.ContainsKey(_prop.ID) Then UsrProps.Add(_prop.ID, _prop)
                                FindDo(oStm.oUsr, _sourcex, source_x_db_idx_counter_max_nr, _prop, ret, ScrHash, oCPT)
                            End If

                        Next
                    End If

                Next
                'Experimental: for dims, multiple words must be split
            Next

            'ricerca: experimental: multiword
            If Trim(Txt).Contains(" ") Then

                ' The multi-word fallback searches each space-separated piece of 2 or more
                ' characters as a substring, like the third pass.
                Dim mwrd As String() = Txt.Split(" ")

                For Each k In Me.k_list

                    For Each ks In DTBsOpened
                        ' Only source and database pairs that have no hits yet get this fallback;
                        ' it goes through DTBsOpened rather than the list chosen above.
                        If source_x_db_idx_counter_max_nr(k)(ks) <> 0 Then Continue For
                        Dim DbDIC_k As Dictionary(Of CrawlerSourceEnum, String) = Me.DbFullText(ks)
                        Dim DbDic_k_indx As Dictionary(Of CrawlerSourceEnum, Dictionary(Of Integer, List(Of Guid))) = Me.DbFullTextPtrToGuid(ks)
                        If String.IsNullOrEmpty(DbDIC_k(k)) Then Continue For

                        For Each mw In mwrd

                            If mw.Length < 2 Then Continue For
                            idx = DbDIC_k(k).IndexOf(mw, StringComparison.OrdinalIgnoreCase)
                            Do While idx > -1

                                len_matched = 1
                                Dim left_idx As Integer = DbDIC_k(k).Substring(0, idx).LastIndexOf(vbTab, StringComparison.OrdinalIgnoreCase)
                                If DbDic_k_indx(k).ContainsKey(left_idx) Then

                                    Dim fullmatch As String = DbDIC_k(k).Substring(left_idx + 1)
                                    fullmatch = fullmatch.Substring(0, fullmatch.IndexOf(vbTab, StringComparison.OrdinalIgnoreCase))
                                    len_matched = fullmatch.Length
                                    'cerca listprop trova oCrwProp guid
                                    If Not source_x_db_list_alredy_found(k)(ks).Contains(fullmatch) Then
                                        source_x_db_list_alredy_found(k)(ks).Add(fullmatch)

                                        For Each _prop In Me.DICs(ks)(k)(fullmatch)

                                            Dim fino_a_qua_e_ok = Me.FindDo(oStm.oUsr, k, source_x_db_idx_counter_max_nr, _prop, ret, ScrHash, 0)
                                            If Not fino_a_qua_e_ok Then Exit For

                                        Next

                                        If source_x_db_idx_counter_max_nr(k)(ks) >= K_RET_MAX_NR Then Exit Do   'nr massmimo raggiunto
                                    End If

                                End If
                                ' The search resumes past the matched word, as in the third pass.
                                idx = DbDIC_k(k).IndexOf(mw, Math.Max(idx, left_idx + len_matched) + 1, StringComparison.OrdinalIgnoreCase)
                            Loop
                        Next

                    Next

                Next

            End If

            Return ret

        End Function

        ''' <summary>
        ''' Adds one result for a record. It returns False when the cap is already reached, and
        ''' Nothing when the database is unknown for a non-screen source, when folder rules deny the
        ''' screen, or on any exception. Otherwise it returns True, even if a duplicate screen was
        ''' skipped.
        ''' </summary>
        Private Function FindDo(ByVal oUsr As oUsrType, ByVal k As CrawlerSourceEnum, ByRef k_db_counter As Dictionary(Of CrawlerSourceEnum, Dictionary(Of String, Integer)), ByVal p As CrwPropsType, ByRef ret As Dictionary(Of CrawlerSourceEnum, List(Of TypedPair(Of Guid, CrawlerResult))), ByRef ScrHashSet As HashSet(Of String), ByVal iDDe As Short) As Boolean?

            If Not String.IsNullOrEmpty(p.DbNam) AndAlso k_db_counter(k)(p.DbNam) >= K_RET_MAX_NR Then Return False

            ' Screen records skip this check; they only need the screen slot to exist.
            If k <> CrawlerSourceEnum.SrcScr AndAlso (String.IsNullOrEmpty(p.DbNam) OrElse Not DTBs.ContainsKey(p.DbNam)) Then Return Nothing    'siamo spiacenti, ma il _sDB non è stato per ora indicizzato

            Try
                Select Case k
                    Case CrawlerSourceEnum.ThisCapsule, CrawlerSourceEnum.SrcScr
                        Dim caps As Short = 0
                        Dim scrName As String = Me.CrwCpsScr(p.CpsScreenIdx).Item2
                        ' ScreenPath is what remains of the capsule's directory after its first
                        ' pathBASE.Length + 9 characters; an empty result marks a capsule treated
                        ' as top level below.
                        Dim ScreenPath As String = IO.Path.GetDirectoryName(CrwCpsScr(p.CpsScreenIdx).Item1).Substring(pathBASE.Length + 9)
                        Dim CapsuleName As String = Path.GetFileNameWithoutExtension(CrwCpsScr(p.CpsScreenIdx).Item1)
                        ' For example, capsule "Sales" with screen "Overview" gives "Sales
                        ' <Overview>".
                        Dim FileName As String = CapsuleName + " <" + scrName + ">"
                        Dim Key As String
                        ' Top-level capsules are returned only when the security profile allows
                        ' the main folder.
                        If ScreenPath = String.Empty Then       'non indicizziamo più screen di primo livello
                            If Not oUsr.SecProfile.AllowCapsulesMainFolder Then Return Nothing
                            Key = "[]" + FileName
                        Else
                            ' Folder rules apply only when the profile lists at least one folder.
                            If oUsr.SecProfile.CapsulesFolders.Count > 0 Then
                                Dim foundFolder As Boolean = False
                                Select Case oUsr.SecProfile.AllowCapsulesFolders
                                    Case CapsulesAccessMode.Allow
                                        For Each folderName As String In oUsr.SecProfile.CapsulesFolders
                                            ' A folder matches when its name followed by "|"
                                            ' occurs in ScreenPath + "|" within the first three
                                            ' positions. For ScreenPath "\Finance", "Finance"
                                            ' matches at 1; for "\Finance\Q1", it does not match,
                                            ' but "Finance\Q1" does.
                                            Dim idx As Int16 = (ScreenPath + "|").IndexOf(folderName + "|", StringComparison.OrdinalIgnoreCase)
                                            If idx >= 0 AndAlso idx <= 2 Then
                                                foundFolder = True
                                                Exit For
                                            End If
                                        Next
                                        If Not foundFolder Then Return Nothing
                                    ' In Deny mode, any matching folder hides the screen.
                                    Case CapsulesAccessMode.Deny
                                        For Each folderName As String In oUsr.SecProfile.CapsulesFolders
                                            Dim idx As Int16 = (ScreenPath + "|").IndexOf(folderName + "|", StringComparison.OrdinalIgnoreCase)
                                            If idx >= 0 AndAlso idx <= 2 Then Return Nothing
                                        Next
                                End Select
                            End If
                            ' The first character of ScreenPath is dropped in both the key and
                            ' CpsxPath, so "\Finance" gives the key "[Finance] Sales <Overview>".
                            caps = 1
                            Key = "[" + ScreenPath.Substring(1) + "] " + FileName
                        End If
                        ' The key dedupes screens within one Find call, so one screen reached
                        ' through several words or records is reported and counted once.
                        If Not ScrHashSet.Contains(Key) Then
                            ret(k).Add(New TypedPair(Of Guid, CrawlerResult)(p.ID, New CrawlerScreenResult With {.DBName = p.DbNam, .CpsxPath = ScreenPath.Substring(caps), .CpsxName = CapsuleName, .ScreenTitle = scrName, .ScreenID = CrwCpsScr(p.CpsScreenIdx).Item3, .ScreenHasAnnotation = p.ScreenHasAnnotation, .ThisIsTheHomeScreen = p.ThisIsTheHomeScreen, .ScreenInfoSource = p.ScrInfoSource, .ScreenInfoNature = p.ScrInfoNature}))
                            ' The counter is raised only for records that name a database.
                            If p.DbNam <> String.Empty Then k_db_counter(k)(p.DbNam) += 1
                            ScrHashSet.Add(Key)
                        End If
                    Case CrawlerSourceEnum.SrcDDe
                        ret(k).Add(New TypedPair(Of Guid, CrawlerResult)(p.ID, New CrawlerEntityResult With {.DBName = p.DbNam, .EntityIdx = p.EntityIdx}))
                        k_db_counter(k)(p.DbNam) += 1
                    Case CrawlerSourceEnum.SrcDDv
                        ' The member's code and description are read through the value passed as
                        ' iDDe.
                        ret(k).Add(New TypedPair(Of Guid, CrawlerResult)(p.ID, New CrawlerMemberResult With {.DBName = p.DbNam, .EntityIdx = p.EntityIdx, .MemberIdx = p.MemberIdx, .MemberCode = DTBs(p.DbNam).ENT(iDDe).XCDR.lstCOD_Get(p.MemberIdx), .MemberDesc = DTBs(p.DbNam).ENT(iDDe).XCDR.lstDES_Get(p.MemberIdx)}))
                        k_db_counter(k)(p.DbNam) += 1
                End Select
                Return True
            Catch ex As Exception
                ' An exception, such as a screen slot that is missing, yields Nothing rather than
                ' ending the search.
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Collects visible cubes linked to entity e, either by listing it among their dimensions
        ''' or through a DDr pair whose idxl entry maps to one of the cube's dimensions and whose
        ''' idxm entry maps to e.
        ''' </summary>
        Private Function GetAvailableCubes(ByVal oDtb As COMMON_TYPES_D.oDtbType, ByVal e As Short) As List(Of DDvType)

            Dim ret As New List(Of DDvType)

            For Each k In oDtb.HDDv.Keys
                ' found_e is reset per key, not per cube, so at most one cube is taken from each
                ' key: the first visible one that matches.
                Dim found_e As Boolean = False
                For Each DDv In oDtb.HDDv(k)
                    If DDv.hidden Then Continue For

                    For Each k_Ee As Integer In DDv.Dims.DDe
                        If k_Ee = e Then
                            ret.Add(DDv)
                            found_e = True
                            Exit For
                        Else
                            If Not found_e Then

                                ' DDr entries are numbered from 1 up to DDrNr inclusive.
                                For k_DDr = 1 To oDtb.DDrNr
                                    If oDtb.EntTbl(oDtb.DDr(k_DDr).idxl) = k_Ee AndAlso oDtb.EntTbl(oDtb.DDr(k_DDr).idxm) = e Then
                                        ret.Add(DDv)
                                        found_e = True
                                        Exit For
                                    End If
                                Next

                                If found_e Then Exit For

                            End If
                        End If
                    Next

                    If found_e Then Exit For

                Next
            Next

            Return ret

        End Function

        ''' <summary>
        ''' Builds a layout with the entity on rows and one locked, row-totalled, summed block for
        ''' each cube GetAvailableCubes returns.
        ''' </summary>
        Public Function GetLayout(ByVal oUsr As COMMON_TYPES_NET.oUsrType, ByVal ID As Guid, ByVal DbName As String, ByVal EntityIdx As Integer) As CoreLayout

            Dim crws As CrwPropsType
            ' An empty ID or a positive EntityIdx uses the arguments directly; otherwise the
            ' record is taken from the user's CrwProps, which throws if the ID was never stored.
            If ID = Nothing OrElse EntityIdx > 0 Then
                crws = New CrwPropsType With {.EntityIdx = EntityIdx, .DbNam = DbName}
            Else
                crws = oUsr.CrwProps(ID)
            End If

            Dim oDtb As COMMON_TYPES_D.oDtbType = BEng.BEng_DB.DTBs(crws.DbNam)
            ' The entity index is mapped through EntTbl before the cube search, which compares
            ' against mapped dimension values.
            Dim oCPT As Short = oDtb.EntTbl(crws.EntityIdx)

            Dim layout As New CoreLayout
            layout.Title = "@Selection"

            ' Starts at -1, so the first block gets Position 0.
            Dim idx As Int16 = -1
            Dim FirstCubeGuid As Guid = Nothing
            For Each cube In Me.GetAvailableCubes(oDtb, oCPT)

                idx += 1
                Dim block As New InfocubeBlock
                block.DatabaseName = oDtb.DbNam
                block.CubeName = cube.nam
                block.Factor = 1.0
                block.RowTotal = True
                block.TotalMode = TotalModeEnum.Sum
                block.Position = idx
                block.AllowChanges = False
                layout.Blocks.Add(block.ID, block)
                If idx = 0 Then FirstCubeGuid = block.ID

            Next

            ' Only the entity is placed on rows; RowShowAll off and DownTotal on complete the
            ' layout.
            layout.ByRowIdx.Add(crws.EntityIdx)
            layout.RowShowAll = False
            layout.DownTotal = True
            layout.TotalsAlign = BoardUtilities.HorizontalAlign.Left
            layout.DatabaseName = oDtb.DbNam

            Return layout

        End Function

        ''' <summary>
        ''' Builds a selection of one member of one entity, from the arguments or from a stored
        ''' record.
        ''' </summary>
        Public Function GetSelect(ByVal oUsr As COMMON_TYPES_NET.oUsrType, ByVal ID As Guid, ByVal DbName As String, ByVal EntityIdx As Integer, ByVal MemberIdx As Integer) As UserSelection

            Dim crws As CrwPropsType
            ' The arguments are used only when ID is empty or both indexes are positive; otherwise
            ' the stored record supplies database, entity and member.
            If ID = Nothing OrElse (EntityIdx > 0 AndAlso MemberIdx > 0) Then
                crws = New CrwPropsType With {.EntityIdx = EntityIdx, .MemberIdx = MemberIdx, .DbNam = DbName}
            Else
                crws = oUsr.CrwProps(ID)
            End If

            Dim oDtb As COMMON_TYPES_D.oDtbType = BEng.BEng_DB.DTBs(crws.DbNam)

            ' The selection holds exactly one element, the record's member index.
            Dim usrDim As New UserSelection With {.EntityIdx = crws.EntityIdx}
            Dim item As New UserSelectionElement With {.ElementIdx = crws.MemberIdx}
            usrDim.ElementsList.Add(item)
            Return usrDim

        End Function

    End Class

End Module
