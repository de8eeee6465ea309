' Reads source data for imports and defines cubes from a client description. BDB_DrlChkMDXflat
' runs an MDX query on the session's analysis connection and flattens the cell set into a table of
' strings. BDB_VrbDfn encodes a cube's versions as text lines in the module-level DtbStr: "m"
' lines for versions to merge and "d" lines for stored versions that are no longer listed.
' BDB_VrbDfnDo then parses those lines and applies each through BeMaintain_DDv, so DtbStr must be
' filled before it runs. BDB_FileParse_ASC and BDB_FileParse_CSV find a file by web address, path
' or wildcard pattern and return preview rows together with any field setup from
' BDB_FileParse_CFG.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO

Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardAdapters.Utils

Partial Public Module BEng_DB

#Region "General DB Functions"

#End Region

#Region "Import CSV & Excel"

    ''' <summary>
    ''' Connects with RdbCONNECT_NCON, runs the query and builds one string column per protocol
    ''' field. With KeepTop200 set, at most 200 rows are read. Any exception that is not already a
    ''' BoardServerException is rethrown as one with code BDB_DrlChkMDXflat_002.
    ''' </summary>
    Public Function BDB_DrlChkMDXflat(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal Protocol As DReadProtocol, Optional ByVal KeepTop200 As Boolean = False) As DataTable
        Try
            Dim conName As String = Protocol.conName
            Dim sqlSelect As String = Protocol.sqlSelect
            oStm.dummy = 0
            Dim cnRes As String = String.Empty
            Dim ErrorResult As String = String.Empty
            ' A False result throws BDB_DrlChkMDXflat_001, with "Connection Failed" as the message
            ' when the call left none.
            If SKE_Main.RdbCONNECT_NCON(oStm, Protocol.conName, cnRes, ErrorResult, False) = False Then
                If ErrorResult = String.Empty Then ErrorResult = "Connection Failed"
                Throw New BoardServerException(ErrorResult, BoardErrorCodes.BDB_DrlChkMDXflat_001)
            End If
            'Clear cr&lf
            sqlSelect = Replace(sqlSelect, vbCrLf, " ", , , CompareMethod.Text)
            ' CR LF pairs were replaced first, so each pair becomes one space, and only then are
            ' lone CR and LF characters replaced.
            sqlSelect = Replace(sqlSelect, vbCr, " ", , , CompareMethod.Text)
            sqlSelect = Replace(sqlSelect, vbLf, " ", , , CompareMethod.Text)
            Dim cmd As New Microsoft.AnalysisServices.AdomdClient.AdomdCommand
            cmd = oStm.SessionDTB.oCon.NCAT.CreateCommand
            cmd.CommandText = sqlSelect
            cmd.Connection = oStm.SessionDTB.oCon.NCAT
            Dim MDXfrx As New SKE_MDX_FRX
            ' The cell set is held by the SKE_MDX_FRX walker, which yields the rows read below.
            MDXfrx.HereCELL = cmd.ExecuteCellSet
            Dim dt As New DataTable(Protocol.TITLE)
            Dim i As Integer
            Dim FldType As String
            Dim Title As String
            ' A field with an empty type counts as "Cube". Code and Desc fields take their title
            ' from the entity, Cube fields from the cube. For example, field 2 of type Code gives
            ' a column named "Col2:  [Code]", a line break, then the entity title.
            For i = 0 To Protocol.Field.Count - 1
                FldType = Trim(Protocol.Field(i).tipo)
                If FldType = String.Empty Then FldType = "Cube"
                Select Case FldType
                    Case "Code", "Desc"
                        Title = Z_Common.GetEntityTitleFromName(oStm, Trim(Protocol.Field(i).name))
                    Case "Cube"
                        Title = Z_Common.GetCubeTitleFromName(oStm.oDtb, Trim(Protocol.Field(i).name))
                End Select
                dt.Columns.Add("Col" & (i + 1).ToString & ":  [" & FldType & "]" & vbCrLf & Title, GetType(String))
            Next
            ' Fields becomes the field types joined with no separator, for example "CodeCube". It
            ' must be set before Initialize is called.
            MDXfrx.Fields = String.Empty
            For i = 0 To Protocol.Field.Count - 1
                FldType = Trim(Protocol.Field(i).tipo)
                If FldType = String.Empty Then FldType = "Cube"
                MDXfrx.Fields &= FldType
            Next
            MDXfrx.Initialize()
            Dim FlatRow As Integer
            If MDXfrx.Fields <> String.Empty Then
                Dim ro As DataRow
                ' Runs once per position on the row axis. For example, 350 positions with
                ' KeepTop200 set give 200 passes.
                For jmdx As Long = 0 To If(KeepTop200, Math.Min(200, MDXfrx.HereCELL.Axes(1).Positions.Count), MDXfrx.HereCELL.Axes(1).Positions.Count) - 1 'AGGIUNTO Math.min PER GESTIRE NUMERO MAX LINEE IN ANTEPRIMA BEntImport
                    FlatRow = MDXfrx.FlatRow
                    ' FlatRow -2 ends the read. A row is added for every other value, but it is
                    ' filled only when FlatRow is above 0, so other values leave a blank row.
                    If FlatRow = -2 Then
                        Exit For
                    End If

                    ro = dt.NewRow()
                    dt.Rows.Add(ro)
                    If FlatRow > 0 Then
                        For i = 0 To MDXfrx.FieldNr - 1
                            ro(i) = Convert.ToString(MDXfrx.FieldValue(i))
                        Next
                    End If
                Next
            End If
            Return dt
        Catch ex As Exception
            ' Errors raised on purpose above keep their own code. Any other error is wrapped with
            ' code BDB_DrlChkMDXflat_002.
            If TypeOf ex Is BoardServerException Then
                Throw ex
            Else
                Throw New BoardServerException(ex.Message, BoardErrorCodes.BDB_DrlChkMDXflat_002)
            End If
        End Try
    End Function

#End Region

#Region "Variables Definitions"

    '---------------------------------------
    ' AP36 START
    '---------------------------------------
    Public Function BDB_VrbDfn(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal ThisCube As BoardSharedStructures.Cube, ByVal DbGroups As List(Of DB_Group), Optional ByVal IsRubberCube As Boolean = False, Optional ByVal IsRubberCubeWriteEnabled As Boolean = False, Optional ByVal BMeasureName As String = "", Optional ByVal CubeName As String = "", Optional ByVal BuildingNewRubberCube As Boolean = False, Optional ByVal tenMode As Short = 0, Optional ByVal tenVariances As String = "", Optional ByVal tenRuledEidx As Integer = 0) As Integer
        '---------------------------------------
        ' AP36 END
        '---------------------------------------
        Dim tmpNam As String = ThisCube.Name
        Dim nrd As Integer
        Dim xDms As Integer
        Dim Eidx As Integer
        Dim TmpCol As Integer = ThisCube.Idx
        Dim OriginalCubeIdx As Integer = TmpCol
        Dim i As Integer
        Dim NewCube As Boolean
        Dim IsItGrouped As Boolean

        ' A negative index marks a new cube. A "CD" log entry is written, and the cube takes the
        ' first number from 1 to 999 not used by a DDv name read as a number after its first
        ' character. With V001 and V002 present, the name is "V003".
        If TmpCol < 0 Then
            BEng_Utils.DtbLogSet(oStm, "CD", "Cube Defined", False, ThisCube.Extended, "", 0, 0, 0, 0, "", "")
            For i = 1 To 999
                NewCube = True
                For ncub As Integer = 1 To oStm.oDtb.DDvNr
                    If Val(Mid(oStm.oDtb.DDv(ncub).nam, 2)) = i Then
                        NewCube = False
                        Exit For
                    End If
                Next
                If NewCube Then
                    tmpNam = "V" & Format(i, "000")
                    ThisCube.Name = tmpNam
                    Exit For
                End If
            Next
        End If

        '---------------------------------------
        Dim ver As CubeVersion
        ' DtbStr is rebuilt here and handed to BDB_VrbDfnDo through module state, not as a
        ' parameter.
        DtbStr = String.Empty
        For Each ver In ThisCube.Version

            nrd = ver.Dimensions.Count

            ' Each version line has this layout: "m", 4-char name, 4-digit version, 2-digit data
            ' type, 4-digit dimension count, 5-digit MXC entity, 6 chars per dimension, 6-char
            ' protocol, 1-char InRAM, then the extended text. BDB_VrbDfnDo reads it at fixed
            ' offsets, so both layouts must change together.
            DtbStr &= "m" & tmpNam
            DtbStr &= Format(ver.VersionNumber, "0000")
            DtbStr &= Format(CByte(ThisCube.DataType), "00")
            Dim nrdOut As Integer = 0
            For i = 0 To nrd - 1
                ' Dimensions with entity index 0 are left out both of the count and of the
                ' dimension list, so the two stay consistent.
                If ver.Dimensions.Item(i).EntityIdx <> 0 Then nrdOut += 1
            Next
            DtbStr &= Format(nrdOut, "0000")
            DtbStr &= Format(ThisCube.MXCEntityIdx, "00000")
            For i = 0 To nrd - 1
                xDms = ver.Dimensions.Item(i).EntityIdx
                If ver.Dimensions.Item(i).EntityIdx = 0 Then
                Else
                    ' A sparse dimension is stored with a negative sign. For example, a sparse
                    ' entity 7 gives "-00007" and a dense entity 5 gives "+00005".
                    If ver.Dimensions.Item(i).IsSparse Then xDms = -xDms
                    DtbStr &= Format(xDms, "+00000;-00000")
                End If
            Next
            Eidx = ver.ProtocolIdx
            ' A positive protocol index is shifted below -10000, so 3 becomes -10003. Zero and
            ' negative values are kept as they are.
            If Eidx > 0 Then Eidx = -Eidx - 10000
            DtbStr &= Format(Eidx, "+00000;-00000")
            ' In VB, True converts to -1, so negating it gives "1" for InRAM and "0" otherwise.
            DtbStr &= (-CShort(ver.InRAM)).ToString
            DtbStr &= Trim(ThisCube.Extended) & vbCrLf
        Next
        '---------------------------------------
        Dim RecV As RecordDDv
        Dim NewCoVer As Boolean
        ' Each stored version of this cube whose number is not among the client's versions gets a
        ' "d" line, so BDB_VrbDfnDo deletes it.
        For Each RecV In oStm.oDtb.BeXmlDDv.Records
            If Trim(RecV.nam) = Trim(ThisCube.Name) Then
                NewCoVer = False
                For Each ver In ThisCube.Version
                    If Trim(ver.VersionNumber) = RecV.ver Then
                        NewCoVer = True
                    End If
                Next
                If Not NewCoVer Then
                    DtbStr &= "d" & Trim(RecV.nam)
                    DtbStr &= Format(RecV.ver, "0000")
                    DtbStr &= vbCrLf
                End If
            End If
        Next
        '---------------------------------------
        TmpCol = BDB_VrbDfnDo(oStm, ThisCube.Hidden, IsRubberCube, IsRubberCubeWriteEnabled, BMeasureName, CubeName, BuildingNewRubberCube, ThisCube.BLOBExtension, tenMode, tenVariances, tenRuledEidx, ThisCube.Group)
        IsItGrouped = False
        ' TmpCol now holds BDB_VrbDfnDo's result. For a new cube, the negative placeholder index
        ' in the client's groups is replaced by that result before the groups are stored.
        If (Not IsNothing(DbGroups)) AndAlso OriginalCubeIdx < 0 Then
            IsItGrouped = True
            For Each xGroup As DB_Group In DbGroups
                If xGroup.Items.Contains(OriginalCubeIdx) Then
                    Dim x As Integer = xGroup.Items.IndexOf(OriginalCubeIdx)
                    xGroup.Items(x) = TmpCol
                    Exit For
                End If
            Next
        End If

        ' Rubber cubes leave the stored groups unchanged but are still flagged, so the client-side
        ' group list is refreshed from the stored one.
        If IsRubberCube Then
            IsItGrouped = True
        Else
            If (Not IsNothing(DbGroups)) Then
                'add new cube index to DDv
                oStm.oDtb.BeXmlDDv.Groups = NetDatabase.WrapGroupsFromClient(DbGroups, Nothing)
            End If
        End If
        oStm.oDtb.BeXmlDDvSerialize()

        If IsItGrouped Then
            'meaning I am renaming one existent cube, or adding a new rubbercube group
            oStm.oDtb.DD.CubeGroups = NetDatabase.WrapGroupsToClient(oStm.oDtb.BeXmlDDv.Groups)
        End If
        ' The cube name, which may have been generated above, is returned to the caller through
        ' dummyStr.
        oStm.dummyStr = ThisCube.Name
        BDB_VrbDfn = TmpCol
    End Function

    '--------------------------------------
    ' AP36 START
    '--------------------------------------
    Private Function BDB_VrbDfnDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal Hidden As Boolean, Optional ByVal IsRubberCube As Boolean = False, Optional ByVal IsRubberCubeWriteEnabled As Boolean = False, Optional ByVal BMeasureName As String = "", Optional ByVal CubeName As String = "", Optional ByVal BuildingNewRubberCube As Boolean = False, Optional ByVal BLOBExtension As String = "", Optional ByVal tenMode As Short = 0, Optional ByVal tenVariances As String = "", Optional ByVal tenRuledEidx As Integer = 0, Optional ByVal Group As String = "") As Integer
        '--------------------------------------
        ' AP36 END
        '--------------------------------------
        Dim ctrl As Boolean
        Dim tmpNam As String
        Dim dms() As String
        Dim d As Short
        Dim Rec As New RecordDDv
        Dim TmpCol As Integer
        Dim ind As Short
        Dim iret As Integer
        Dim Is_Existing As Boolean
        Dim xDms As Integer
        Dim MDDe As Dictionary(Of Integer, Integer)

        Try

            ' With no line break there are no records, so nothing is applied and 0 is returned.
            If InStr(DtbStr, vbCrLf) = 0 Then Exit Try

            Is_Existing = False
            Call COMMON_GEN.ParseCommands(dms, DtbStr, False, False)

            ctrl = True
            ' While parsing, DtbStr holds "KK". It becomes "OK" on the normal path and "KO" when
            ' an error is caught.
            DtbStr = "KK"
            For ind = 1 To UBound(dms)
                If Trim(dms(ind)) <> "" Then
                    ' The first character picks the action: "m" merges a version and "d" deletes
                    ' one. Blank lines and other prefixes are ignored.
                    Select Case Left(dms(ind), 1)
                        Case "m"
                            tmpNam = Z_Common.FixedLenString(Mid(dms(ind), 2, 4), 4)
                            Dim el As New RecordDDv
                            With el
                                .nam = tmpNam
                                .ver = Val(Mid(dms(ind), 6, 4))
                                ' Data types 8 and 11 to 19 are stored as type 8, with the code
                                ' itself kept in typBLOB. For example, 13 gives typ 8 and typBLOB
                                ' 13.
                                If Val(Mid(dms(ind), 10, 2)) = 8 OrElse (Val(Mid(dms(ind), 10, 2)) >= 11 AndAlso Val(Mid(dms(ind), 10, 2)) <= 19) Then
                                    .typBLOB = Val(Mid(dms(ind), 10, 2))
                                    .typ = 8
                                Else
                                    .typBLOB = 0
                                    .typ = Val(Mid(dms(ind), 10, 2))
                                End If
                                .nrd = Val(Mid(dms(ind), 12, 4))
                                ' The MXC entity is read only for type 10. Every other type gets
                                ' 0.
                                If .typ = 10 Then
                                    .MXC = Val(Mid(dms(ind), 16, 5))
                                Else
                                    .MXC = 0
                                End If
                                .hidden = Hidden
                                .StrLen = 80
                                ' Dimensions are sorted by absolute entity index, with their signs
                                ' kept, so "-00007+00005" becomes 5, -7. Two dimensions on the
                                ' same entity make Add throw, which lands in the catch below.
                                Dim SL As New SortedList(Of Integer, Integer)
                                For d = 0 To .nrd - 1
                                    xDms = Val(Mid(dms(ind), 21 + d * 6, 6))
                                    SL.Add(Math.Abs(xDms), xDms)
                                Next
                                ReDim .dms(.nrd - 1)
                                For d = 0 To .nrd - 1
                                    .dms(d) = SL.Values(d)
                                Next
                                ' The protocol and InRAM fields follow the dimensions, so their
                                ' offsets depend on nrd. Everything after them is the extended
                                ' text.
                                .prot = Val(Mid(dms(ind), 21 + .nrd * 6, 6))
                                .InRAM = CBool(-Val(Mid(dms(ind), 21 + .nrd * 6 + 6, 1)))
                                .IsRubberCube = IsRubberCube
                                .IsRubberCubeWriteEnabled = IsRubberCubeWriteEnabled
                                .BCubeName = CubeName
                                .BMeasureName = BMeasureName
                                .BLOBExtension = BLOBExtension
                                .Group = Group
                                .est = Trim(Mid(dms(ind), 21 + .nrd * 6 + 7))
                                .tenMode = tenMode
                                .tenVariances = tenVariances
                                .tenRuledEidx = 0
                                ' For tensor modes, a map from entity index to item count is built
                                ' from the current entities and later passed to DD_Reset.
                                If tenMode > 0 Then
                                    MDDe = New Dictionary(Of Integer, Integer)
                                    For j As Short = 1 To oStm.oDtb.DDeNr
                                        MDDe.Add(oStm.oDtb.DDe(j).idx, oStm.oDtb.DDe(j).ItemNr)
                                    Next
                                    .tenRuledEidx = tenRuledEidx
                                End If
                            End With
                            ' The flag passed here decides whether the kill_files and DD_Reset
                            ' steps run after the loop.
                            iret = BeMaintain_DDv(oStm, "merge", el, Is_Existing, BuildingNewRubberCube)
                        Case "d"
                            tmpNam = Z_Common.FixedLenString(Mid(dms(ind), 2, 4), 4)
                            Rec.nam = tmpNam
                            Rec.ver = Val(Mid(dms(ind), 6, 4))
                            Call BeMaintain_DDv(oStm, "delete", Rec, False, False)

                            ' After a delete, the in-memory cube table is refreshed from the
                            ' stored records.
                            Call BEng_DD.DDramV4(oStm.oDtb, True)      '2014/02/07 su bug 9797

                    End Select

                End If
            Next

            ' For a new rubber cube, the list of in-memory cubes is grown to Records.Count + 1
            ' entries, because it is 1-based. Only records past the old DDvNr are loaded. For
            ' example, DDvNr 10 with 12 records loads entries 11 and 12 from records 10 and 11.
            If BuildingNewRubberCube Then

                Rec.nam = tmpNam
                Rec.idx = TmpCol
                Call BeMaintain_DDv(oStm, "SecondaFase", Rec, False, False)
                If IsNothing(oStm.oDtb.DDv) Then
                    oStm.oDtb.DDv = New List(Of TYPES_DB.DDvType)(oStm.oDtb.DDvNr + 1)
                End If
                Do While oStm.oDtb.DDv.Count <= oStm.oDtb.BeXmlDDv.Records.Count
                    oStm.oDtb.DDv.Add(New TYPES_DB.DDvType)
                Loop
                For d = oStm.oDtb.DDvNr + 1 To CShort(oStm.oDtb.BeXmlDDv.Records.Count)
                    Call BEng_DD.DDramV1(oStm, d, oStm.oDtb.BeXmlDDv.Records.Item(d - 1))
                Next

                oStm.oDtb.DDvNr = CShort(oStm.oDtb.BeXmlDDv.Records.Count)
                Call BeDD_LoadSort(oStm, "DDv")

            Else

                If Is_Existing Then

                    If Trim(tmpNam) <> "" Then
                        Rec.nam = tmpNam
                        Call BeMaintain_DDv(oStm, "kill_files", Rec, False, False)
                        'aggiornamento database: relegare al passo successivo altrimenti dd viene riutilizzato per fare i nuovi file
                        Rec.nam = tmpNam
                        Rec.idx = TmpCol
                        Call BeMaintain_DDv(oStm, "SecondaFase", Rec, False, False)
                    End If

                    ' While cubes are being migrated, both the data dictionary reset and the
                    ' version bump are skipped.
                    If Not oStm.MigratingCubesToBigBEng Then
                        Call BEng_DD.DD_Reset(oStm, False, Not IsRubberCube, False, False, False, MDDe)
                    End If
                End If

                If Not oStm.MigratingCubesToBigBEng Then
                    If ctrl Then
                        DtbStr = "OK"
                        Call oStm.oDtb.DtbVerSet(0, True)
                    End If
                End If
            End If

        Catch
            ' The error is cleared and then rethrown, so callers still see it while DtbStr records
            ' "KO".
            Err.Clear()
            DtbStr = "KO"
            Throw
        End Try
        Return iret

    End Function

#End Region

#Region "Import From Files"

#Region "File ASC"

    ''' <summary>
    ''' Returns Nothing when no non-empty file matches or when the match is a .CFG file. Row -1
    ''' reads only the field setup, and Row 0 is treated as 1. RowText ends as the Row-th line, or
    ''' as the last line read if the file is shorter.
    ''' </summary>
    Public Function BDB_FileParse_ASC(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wPath As String, ByVal wFile As String, ByVal Row As Integer) As ParseFileResponse
        Dim line As String
        Dim SR As StreamReader

        Dim FileSelected As String
        Dim k As Integer
        Dim FileAdress As String
        Dim Res As New ParseFileResponse()

        ' Error trapping is off, so any error, including a web or file failure, goes straight to
        ' the caller.
        On Error GoTo 0
        BDB_FileParse_ASC = Nothing
        ' Web sources are read line by line through BoardWebRequest, with no time limit. No field
        ' setup is read for them.
        If COMMON_GEN.IsHTTPaddress(wFile) Then
            FileAdress = wFile
            'Task 2504
            Dim req As BoardWebRequest = BoardWebRequest.Create(FileAdress, oStm.oDtb.DbNam, TYPES_DREAD.CreateCallback(oStm))
            req.Timeout = Integer.MaxValue
            Using WebSR As BoardConnectorStreamReader = req.GetResponseStreamReader()
                line = String.Empty
                For j As Integer = 1 To Row
                    line = WebSR.ReadLine()
                    If IsNothing(line) Then Exit For
                    Res.RowText = line
                Next
            End Using
        Else
            'Task 2502 - se wpath è vuoto uso il dataset come path
            If wPath = String.Empty Then
                ' An empty path falls back to the Dataset folder, so the next branch is reached
                ' only for a path made of spaces.
                wPath = pathBASE & "\Dataset"
            End If
            If Trim(wPath) = String.Empty Then
                FileAdress = wFile
            Else
                FileAdress = wPath & "\" & wFile
            End If
            FileAdress = Trim(FileAdress)
            ' With no wildcard, the address is split at its last backslash. With one, the folder
            ' ends at the last backslash before the first wildcard. For example,
            ' "C:\data\sales*.txt" gives folder "C:\data\" and pattern "sales*.txt". In both cases
            ' the first matching non-empty file is chosen.
            k = InStr(FileAdress, "?", CompareMethod.Text)

            If k = 0 Then k = InStr(FileAdress, "*", CompareMethod.Text)
            If k = 0 Then
                k = InStrRev(FileAdress, "\", , CompareMethod.Text)
                Dim Folder As String = Left(FileAdress, k)
                Dim FileName As String = Mid(FileAdress, k + 1)
                FileSelected = String.Empty
                If Directory.Exists(Folder) Then
                    For Each FScan As String In Directory.GetFiles(Folder, FileName)
                        If FileLen(FScan) > 0 Then
                            FileSelected = FScan
                            Exit For
                        End If
                    Next
                End If
            Else
                Dim Folder As String = Left(FileAdress, k - 1)
                k = InStrRev(Folder, "\", , CompareMethod.Text)
                Folder = Left(FileAdress, k)
                Dim FileName As String = Mid(FileAdress, k + 1)
                FileSelected = String.Empty
                If Directory.Exists(Folder) Then
                    For Each FScan As String In Directory.GetFiles(Folder, FileName)
                        If FileLen(FScan) > 0 Then
                            FileSelected = FScan
                            Exit For
                        End If
                    Next
                End If
            End If
            If FileSelected = String.Empty Then
                Exit Function
            End If

            If UCase(Right(FileSelected, 4)) = ".CFG" Then
                Exit Function
            End If

            Res.PreconfiguredFields = BDB_FileParse_CFG(oStm, FileSelected)

            ' The stream is read up to the requested row, keeping each line so that RowText holds
            ' the last one read.
            If Row <> -1 Then
                SR = New StreamReader(FileSelected)
                line = String.Empty
                If Row = 0 Then Row = 1
                For j As Integer = 1 To Row
                    If SR.EndOfStream Then Exit For
                    line = SR.ReadLine()
                    Res.RowText = line
                Next
                SR.Close()
            End If
        End If

        BDB_FileParse_ASC = Res
    End Function

#End Region

#Region "File CSV"

    ''' <summary>
    ''' Collects up to RowsNeeded lines starting at data row Row, then splits them into a DataTable.
    ''' Any exception, or a missing file, gives Nothing.
    ''' </summary>
    Public Function BDB_FileParse_CSV(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wPath As String, ByVal wFile As String, ByVal Row As Integer, ByVal RowsNeeded As Integer, ByVal CSVchar As Char, ByVal HasHeaders As Boolean) As CSVParseFileResponse
        Dim line As String
        Dim Row_Splitted, HeadersSplitted As String()
        Dim wFileHeaders As String
        Dim Dt As DataTable
        Dim r As DataRow
        Dim k As Integer

        Dim SR As StreamReader
        Dim Rows_List As New List(Of String)
        Dim FileSelected As String
        Dim FileAdress As String
        Dim Res As New CSVParseFileResponse()

        ' Default value is 1 as first row for excel import is 1,
        ' zero only used for .cfg config file header for backward compatibility 
        If Row = 0 Then
            Row = 1
        End If
        Try
            If COMMON_GEN.IsHTTPaddress(wFile) Then
                FileAdress = wFile
                Dim req As BoardWebRequest = BoardWebRequest.Create(FileAdress, oStm.oDtb.DbNam, TYPES_DREAD.CreateCallback(oStm))
                req.Timeout = Integer.MaxValue
                Using WebSR As BoardConnectorStreamReader = req.GetResponseStreamReader()
                    line = String.Empty
                    ' The header line is read before rows are skipped, so Row counts data rows
                    ' after it. For example, Row 3 with headers skips the header and two lines,
                    ' then collects lines from the fourth line of the file.
                    If HasHeaders Then
                        wFileHeaders = WebSR.ReadLine()
                    End If
                    For j As Integer = 1 To Row - 1
                        line = WebSR.ReadLine()
                        If IsNothing(line) Then Exit For
                    Next
                    For j As Integer = 1 To RowsNeeded
                        line = WebSR.ReadLine()
                        If IsNothing(line) Then Exit For
                        Rows_List.Add(line)
                    Next
                End Using
            Else
                'Task 2502 - se wpath è vuoto uso il dataset come path
                If wPath = String.Empty Then
                    wPath = pathBASE & "\Dataset"
                End If
                If Trim(wPath) = String.Empty Then
                    FileAdress = wFile
                Else
                    FileAdress = wPath & "\" & wFile
                End If
                FileAdress = Trim(FileAdress)
                k = InStr(FileAdress, "?", CompareMethod.Text)

                If k = 0 Then k = InStr(FileAdress, "*", CompareMethod.Text)
                If k = 0 Then
                    k = InStrRev(FileAdress, "\", , CompareMethod.Text)
                    Dim Folder As String = Left(FileAdress, k)
                    Dim FileName As String = Mid(FileAdress, k + 1)
                    FileSelected = String.Empty
                    If Directory.Exists(Folder) Then
                        For Each FScan As String In Directory.GetFiles(Folder, FileName)
                            If FileLen(FScan) > 0 Then
                                FileSelected = FScan
                                Exit For
                            End If
                        Next
                    End If
                Else
                    Dim Folder As String = Left(FileAdress, k - 1)
                    k = InStrRev(Folder, "\", , CompareMethod.Text)
                    Folder = Left(FileAdress, k)
                    Dim FileName As String = Mid(FileAdress, k + 1)
                    FileSelected = String.Empty
                    If Directory.Exists(Folder) Then
                        For Each FScan As String In Directory.GetFiles(Folder, FileName)
                            If FileLen(FScan) > 0 Then
                                FileSelected = FScan
                                Exit For
                            End If
                        Next
                    End If
                End If
                If FileSelected = String.Empty Then
                    Exit Function
                End If

                Res.PreconfiguredFields = BDB_FileParse_CFG(oStm, FileSelected)
                ' A non-empty field setup from the config file forces a tab delimiter and a header
                ' line, whatever the caller passed. This applies only to local files.
                If Not IsNothing(Res.PreconfiguredFields) Then
                    If Res.PreconfiguredFields.Count > 0 Then
                        Res.HasHeaders = True
                        Res.Delimiter = vbTab
                        HasHeaders = True
                        CSVchar = vbTab
                    End If
                End If
                ' Instantiate reader
                SR = New StreamReader(FileSelected)
                line = String.Empty
                If HasHeaders Then
                    wFileHeaders = SR.ReadLine()
                End If
                For j As Integer = 1 To Row - 1
                    If SR.EndOfStream Then Exit For
                    line = SR.ReadLine()
                Next

                For j As Integer = 1 To RowsNeeded
                    If SR.EndOfStream Then Exit For
                    line = SR.ReadLine()
                    Rows_List.Add(line)
                Next
                SR.Close()
            End If

            Dt = New DataTable

            For Each line In Rows_List
                Row_Splitted = GetRigaSplitted(line, CSVchar, False)

                ' Lines that split to Nothing add no row.
                If Row_Splitted IsNot Nothing Then

                    ' Columns grow to match the widest row seen so far. A later, wider row adds
                    ' the missing columns, named from the header when it has that many fields and
                    ' "Field#n" otherwise.
                    If Dt.Columns.Count <= UBound(Row_Splitted) Then
                        'create columns, and more for a row with more fields
                        For j As Integer = Dt.Columns.Count To UBound(Row_Splitted)
                            If HasHeaders AndAlso j <= UBound(GetRigaSplitted(wFileHeaders, CSVchar, False)) Then
                                HeadersSplitted = GetRigaSplitted(wFileHeaders, CSVchar, False)

                                'fix columns name to prevent duplicate columnName of datatable
                                For i As Short = j - 1 To 0 Step -1
                                    ' Header names are compared case-insensitively with earlier
                                    ' headers, because DataTable column names must be unique. For
                                    ' example, "Amount;amount" names the second column "amount
                                    ' Field#2".
                                    If HeadersSplitted(j).ToLower() = HeadersSplitted(i).ToLower() Then
                                        HeadersSplitted(j) = HeadersSplitted(j) & " Field#" & (j + 1).ToString
                                        Exit For
                                    End If
                                Next
                                Dt.Columns.Add(HeadersSplitted(j))
                            Else
                                Dt.Columns.Add("Field#" & (j + 1).ToString)
                            End If
                        Next
                    End If

                    r = Dt.NewRow()
                    Dt.Rows.Add(r)
                    ' Values are placed by position. A row shorter than the table leaves its last
                    ' columns empty.
                    For j As Integer = 0 To UBound(Row_Splitted)
                        r(j) = Row_Splitted(j)
                    Next

                End If

            Next

            Res.DataTable = Dt
        Catch ex As Exception
            Res = Nothing
        End Try
        Return Res
    End Function

#End Region

#End Region

End Module
