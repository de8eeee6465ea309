' Builds, reloads and classifies the in-memory data dictionary on oDtb from its XML-backed record
' lists (BeXmlHDR, BeXmlDDe, BeXmlDDv, BeXmlDDr, BeXmlDDj). BeDD_Create writes a default header
' and then defines every DDe and DDr entry before saving. BeDD_Load clears the 1-based arrays DDe,
' DDv, DDr and DDj and refills them from the reloaded records, repairing header counters and
' dropping invalid or duplicated DDr records on the way. It then assigns EngineBit values through
' the SetDDvEngine* routines, which write each change back to the XML lists. EntTbl maps an entity
' idx to its DDe position, so it is rebuilt after DDe is sorted and before SetDDvEngineCNJ reads
' it.
Option Compare Text

Imports COMMON_TYPES_NET
Imports COMMON_TYPES_D

Partial Public Module BEng_DB

    ''' <summary>
    ''' Deletes the record through ENT(went), then clears every relationship pointing at the deleted
    ''' entity. went is a DDe position that indexes ENT and DDe alike, and wIdx is passed through
    ''' unchanged to each clear call.
    ''' </summary>
    Public Sub BEngIdxDelete(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef went As Short, ByRef wIdx As Integer)
        oStm.oDtb.ENT(went).BDelete(oStm) 'delete record is now in CLASSES
        Dim j As Short
        Dim k As Short
        ' A relation qualifies when its idxm equals the deleted entity's idx; its idxl names the
        ' entity that holds the relationship slot.
        For j = 1 To oStm.oDtb.DDrNr 'scan DDr
            '*is it FORE-IdxM
            If oStm.oDtb.DDr(j).idxm = oStm.oDtb.DDe(went).idx Then
                '*READ ALL INDEX RELATIONSHIPS in the DD
                For k = 1 To oStm.oDtb.DDeNr 'scan Ents to find IdxM
                    ' Entities are matched by idx, not by position, and k then indexes ENT in step
                    ' with DDe. Entities holding no items are skipped.
                    If oStm.oDtb.DDe(k).idx = oStm.oDtb.DDr(j).idxl Then
                        'the indexed is really a stored entity
                        If oStm.oDtb.ENT(k).GetItemNr <= 0 Then Exit For
                        'and clear relationship..
                        oStm.oDtb.ENT(k).BMaintainClearRelIdx(oStm.oDtb.DDr(j).offs, wIdx)
                        ' Only the first entity whose idx matches is handled for each relation.
                        Exit For
                    End If
                Next k
            End If
        Next j
    End Sub

    ''' <summary>
    ''' Order matters here: a new session, then the header defaults and their serialization, then
    ''' every DDe definition, then EntTblSet, then every DDr definition, and the final save last.
    ''' </summary>
    Public Sub BeDD_Create(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal DtbTime As DtbTimePropertiesClass)

        'reset session (essential after deleting a board)
        oStm.SessionDTB = New TYPES_DB.clsSessionDTB
        ' The new session copies the database name, turns capsuling off and takes the RDBMS type
        ' the user last used.
        oStm.SessionDTB.DbNam = oStm.oDtb.DbNam
        oStm.SessionDTB.Capsuling = False
        oStm.SessionDTB.oCon.RDBMStype = oStm.oUsr.LastRDBMStype

        Dim wHdr As bm1Header = oStm.oDtb.BeXmlHDR

        wHdr.DtbFirstVer = bm1Version
        wHdr.DtbLastVer = bm1Version
        wHdr.DtbLastUpdate = DTB_LAST_UPDATE
        ' Today's date as a whole number of OLE Automation days; Today has no time part, so CInt
        ' drops no fraction.
        wHdr.DtbFirstDateLng = CInt(System.DateTime.Today.ToOADate)
        wHdr.BoardLogo = GetBoardLogo()
        wHdr.State = 1
        wHdr.StateDesc = String.Empty
        ' These counters are the ceilings BeDD_Load checks each record's idx against; the DDe
        ' counter starts at 10 and the DDv counter at 0.
        wHdr.IdxDDe = 10
        wHdr.IdxDDv = 0
        wHdr.DtbLocale = COMMON_GEN.WinLocale
        wHdr.RelsStatus = 1
        wHdr.TimeProperties.FiscalYearMask = String.Empty
        wHdr.TimeProperties.QuarterMask = String.Empty
        wHdr.TimeProperties.WeekMask = String.Empty
        wHdr.SCTdate = String.Empty
        wHdr.EntCutOff = 1000
        wHdr.EntitiesBooster = False
        wHdr.h_FLD_NR = 2400 'KO1.3 vb6 value 1200 
        wHdr.h_FLD_NR_DAY = 24
        ' The header is persisted before any entity or relation is defined.
        oStm.oDtb.BeDDheaderSerialize()

        Dim j As Short
        ' Each entity position from 1 to DDeNr is defined in turn, always with the "define" action
        ' and 0 as the last argument.
        For j = 1 To oStm.oDtb.DDeNr
            BeMaintain_DDe(oStm, "define", j, 0)
        Next j

        EntTblSet(oStm)

        ' Each relation is defined from its own idxl, idxm and offs.
        For j = 1 To oStm.oDtb.DDrNr
            BeMaintain_DDr(oStm, "define", oStm.oDtb.DDr(j).idxl, oStm.oDtb.DDr(j).idxm, oStm.oDtb.DDr(j).offs, 0, False)
        Next j

        oStm.oDtb.BeXmlDDSave(True)

    End Sub

    ''' <summary>
    ''' Rebuilds all dictionary arrays from the XML lists and exits at once when DbNam is empty.
    ''' ReloadDDV forces every DDv slot to be refilled, and tenDDeIdxItemNr is passed on to the
    ''' cube-version reset of ten-mode slots.
    ''' </summary>
    Public Sub BeDD_Load(oStm As COMMON_TYPES_NET.oStmType, ByVal ReloadDDV As Boolean, Optional tenDDeIdxItemNr As Dictionary(Of Integer, Integer) = Nothing)

        If oStm.oDtb.DbNam = String.Empty Then Exit Sub

        Dim j As Short

        Dim i As Short
        Dim R As Short
        Dim v As Short
        ' The tracking values start at opposite extremes, so the first record sets both; the
        ' maximum later sizes EntTbl.
        Dim OldMinIdx As Short = H_PTR_BUF
        Dim OldMaxIdx As Short = -H_PTR_BUF

        ' Arrays and counts are emptied before the reload, so nothing from an earlier load
        ' survives.
        oStm.oDtb.DDe = Nothing

        oStm.oDtb.DDe = Nothing
        oStm.oDtb.DDj = Nothing
        oStm.oDtb.DDr = Nothing

        oStm.oDtb.DDeNr = 0
        oStm.oDtb.DDjNr = 0
        oStm.oDtb.DDrNr = 0
        v = 0
        R = 0
        j = 0
        i = 0

        'Reset 
        oStm.oDtb.EntTbl = Nothing
        ' Everything below reads from the XML lists this call fills.
        oStm.oDtb.BeXmlDDLoad(True)
        ' Reset here and set to True as soon as any record has idxReplicated greater than 0.
        oStm.oDtb.HasReplication = False

        oStm.oDtb.DDeNr = oStm.oDtb.BeXmlDDe.Records.Count
        ' ReDim to DDeNr gives indexes 0..DDeNr; slot 0 stays unused and record R-1 fills slot R.
        ReDim oStm.oDtb.DDe(oStm.oDtb.DDeNr)
        For R = 1 To oStm.oDtb.DDeNr
            Dim RD As RecordDDe = oStm.oDtb.BeXmlDDe.Records(R - 1)

            ' The header counter must be at least every record's idx. For example, with the
            ' counter at 15 and a record idx of 18, a warning is logged, the counter becomes 18
            ' and the header is saved at once.
            If oStm.oDtb.BeXmlHDR.IdxDDe < oStm.oDtb.BeXmlDDe.Records(R - 1).idx Then
                BEng_Utils.DtbLogSet(oStm, "DD", "WARNING! DATA DICTIONARY CORRUPTED (ENTITIES COUNTER MISMATCH)", True, "", "", 0, 0, 0, 0, "", "")
                oStm.oDtb.BeXmlHDR.IdxDDe = oStm.oDtb.BeXmlDDe.Records(R - 1).idx
                oStm.oDtb.BeDDheaderSerialize()
            End If
            oStm.oDtb.DDe(R).idx = RD.idx
            ' iDDe keeps the load position, which is taken before BeDD_LoadSort reorders the
            ' array.
            oStm.oDtb.DDe(R).iDDe = R
            oStm.oDtb.DDe(R).idxOriginal = RD.idxOriginal
            oStm.oDtb.DDe(R).idxReplicated = RD.idxReplicated
            If (oStm.oDtb.HasReplication = False) AndAlso (RD.idxReplicated > 0) Then oStm.oDtb.HasReplication = True
            oStm.oDtb.DDe(R).nam = RD.nam
            oStm.oDtb.DDe(R).est = RD.est
            oStm.oDtb.DDe(R).BUniqueName = RD.BUniqueName
            ' The ante tag is empty unless the unique name contains ".["; otherwise it is the text
            ' before the last ".[" plus the header's tag. For example, "A.B.[x]" gives "A.B"
            ' followed by the header tag, because LastIndexOf returns 3, which is the character
            ' count Left needs.
            If String.IsNullOrEmpty(oStm.oDtb.DDe(R).BUniqueName) Then
                oStm.oDtb.DDe(R).BUniqueAnteTag = String.Empty
            Else
                If InStr(oStm.oDtb.DDe(R).BUniqueName, ".[", CompareMethod.Text) > 0 Then
                    oStm.oDtb.DDe(R).BUniqueAnteTag = Left(oStm.oDtb.DDe(R).BUniqueName, oStm.oDtb.DDe(R).BUniqueName.LastIndexOf(".[")) & oStm.oDtb.BeXmlHDR.BUniqueAnteTag
                Else
                    oStm.oDtb.DDe(R).BUniqueAnteTag = String.Empty
                End If
            End If


            oStm.oDtb.DDe(R).wco = RD.wco
            oStm.oDtb.DDe(R).wde = RD.wde

            ' patch for a classes bug WDE (0 or 20)
            If R = 7 Then oStm.oDtb.DDe(R).wde = 10

            oStm.oDtb.DDe(R).Dirty = RD.Dirty
            oStm.oDtb.DDe(R).xMax = RD.xMax
            oStm.oDtb.DDe(R).dmx = RD.dmx
            oStm.oDtb.DDe(R).srt = RD.srt
            oStm.oDtb.DDe(R).dsp = RD.dsp

            ' AllowUserView is filled from the record's mode field.
            oStm.oDtb.DDe(R).AllowUserView = RD.mode

            oStm.oDtb.DDe(R).IsRollUp = RD.IsRollUp

            ' Positions 4, 5, 9 and 10 keep their stored srt value.
            Select Case R
                Case 1 To 3, 6 To 8 'shd cod tim frq and Entities fixed order
                    oStm.oDtb.DDe(R).srt = 0
            End Select

            ' The position, not the idx, selects the period count.
            If R <= 10 Then  'So the first ten are the time pseudo Entities....
                oStm.oDtb.DDe(R).nrPyear = BeDD_LoadPeriods(R)
            End If

            If oStm.oDtb.DDe(R).idx < OldMinIdx Then OldMinIdx = oStm.oDtb.DDe(R).idx
            If oStm.oDtb.DDe(R).idx > OldMaxIdx Then OldMaxIdx = oStm.oDtb.DDe(R).idx

            'Added 21-9-2014 CLASSES hposM, vposM, defaultRowFormatter, group
            oStm.oDtb.DDe(R).hposM = CSng(RD.hposM)
            oStm.oDtb.DDe(R).vposM = CSng(RD.vposM)
            oStm.oDtb.DDe(R).defaultRowFormatter = RD.defaultRowFormatter
            oStm.oDtb.DDe(R).group = RD.group

            ' Drops only the local reference to the record.
            RD = Nothing
        Next R

        ' Sorting comes before the EntTbl fill, so EntTbl points at the sorted positions.
        Call BeDD_LoadSort(oStm, "DDe")
        ' Sized to the larger of the highest idx and the header counter. For example, a highest
        ' idx of 25 and a counter of 30 give EntTbl(0..30); slots with no entity stay 0.
        ReDim oStm.oDtb.EntTbl(Math.Max(OldMaxIdx, oStm.oDtb.BeXmlHDR.IdxDDe))


        For R = 1 To oStm.oDtb.DDeNr
            oStm.oDtb.EntTbl(oStm.oDtb.DDe(R).idx) = R
        Next R

        ' Counts DDv slots: one per record, plus VerNr minus 1 extra slots for each ten-mode
        ' record. For example, five records with one ten-mode record whose VerNr is 3 give 5 + 2 =
        ' 7.
        Dim ivxOld As Integer = oStm.oDtb.BeXmlDDv.Records.Count
        Dim ivxNew As Integer = 0
        For v = 1 To oStm.oDtb.BeXmlDDv.Records.Count
            If oStm.oDtb.BeXmlDDv.Records(v - 1).tenMode > 0 Then
                ivxOld += (Z_Test.DDtenGetEngineParams_VerNr(oStm.oDtb.BeXmlDDv.Records(v - 1).typ, oStm.oDtb.BeXmlDDv.Records(v - 1).tenMode, oStm.oDtb.BeXmlDDv.Records(v - 1).nrd) - 1)
            End If
        Next v

        ' A full reload is also forced when the slot count changed or DDv does not exist yet.
        ReloadDDV = ReloadDDV Or oStm.oDtb.DDvNr <> ivxOld Or IsNothing(oStm.oDtb.DDv)


        If IsNothing(oStm.oDtb.DDv) Then
            oStm.oDtb.DDv = New List(Of TYPES_DB.DDvType)(ivxOld)
        End If
        ' The highest index that already held data; it is -1 for a newly created empty list, so
        ' then no slot is kept.
        ivxNew = CInt(oStm.oDtb.DDv.Count) - 1

        ' Pads the list to ivxOld + 1 entries, so slots 1..ivxOld are addressable while slot 0
        ' stays unused; ivxOld = 7 gives 8 entries.
        While oStm.oDtb.DDv.Count <= ivxOld
            oStm.oDtb.DDv.Add(New TYPES_DB.DDvType)
        End While

        v = 0
        For R = 1 To oStm.oDtb.BeXmlDDv.Records.Count
            v += 1
            Dim nLoad As Boolean = False
            ' Unless ReloadDDV is set, slots already present in DDv are kept as they are. v is only advanced past their
            ' extra versions, so later records still land in their own slots.
            If v <= ivxNew AndAlso Not ReloadDDV Then nLoad = True
            Dim moreIvxQtvs As Short = 0
            ' Same extra-version count as in the slot total above, so v keeps in step with ivxOld.
            If oStm.oDtb.BeXmlDDv.Records(R - 1).tenMode > 0 Then '=1 per ora riservato alle chiamate da BeDTB e solo prima della prima ten process (di recenti)
                moreIvxQtvs = Z_Test.DDtenGetEngineParams_VerNr(oStm.oDtb.BeXmlDDv.Records(R - 1).typ, oStm.oDtb.BeXmlDDv.Records(R - 1).tenMode, oStm.oDtb.BeXmlDDv.Records(R - 1).nrd) - 1
            End If
            If nLoad Then
                v += moreIvxQtvs
            Else
                ' Fills slot v from the record.
                DDramV1(oStm, v, oStm.oDtb.BeXmlDDv.Records(R - 1))

                ' Each extra version gets the next slot with ver set to i + 1 and EngineBit
                ' cleared. For example, moreIvxQtvs = 2 fills v+1 and v+2 with versions 2 and 3.
                If oStm.oDtb.DDv(v).tenMode > 0 Then
                    'reset QTVs n CubeVer1 for cases the conditional table has changed
                    Z_Test.DDtenResetCubeVer1OrderChanged(oStm.oDtb, oStm.oDtb.DDv(v), tenDDeIdxItemNr, False)
                    For i = 1 To moreIvxQtvs
                        v += 1
                        Dim rv1 As RecordDDv = BoardUtilities.Cloner.Clone(oStm.oDtb.BeXmlDDv.Records(R - 1))
                        rv1.ver = i + 1
                        rv1.EngineBit = 0
                        DDramV1(oStm, v, rv1)
                    Next i
                End If
            End If
            ' Same counter repair as for entities, but it is skipped when IsTransporter is set.
            If oStm.oDtb.BeXmlHDR.IdxDDv < oStm.oDtb.BeXmlDDv.Records(R - 1).idx AndAlso COMMON_GEN.IsTransporter = False Then
                BEng_Utils.DtbLogSet(oStm, "DD", "WARNING! DATA DICTIONARY CORRUPTED (INFOCUBES COUNTER MISMATCH)", True, "", "", 0, 0, 0, 0, "", "")
                oStm.oDtb.BeXmlHDR.IdxDDv = oStm.oDtb.BeXmlDDv.Records(R - 1).idx
                oStm.oDtb.BeDDheaderSerialize()
            End If
        Next R
        ' The slot count, including the extra ten-mode versions, becomes DDvNr.
        oStm.oDtb.DDvNr = CShort(ivxOld)

        'remove corrupted DDr
        Dim removeRecordDDr As New List(Of RecordDDr)
        For Each rd In oStm.oDtb.BeXmlDDr.Records
            ' A relation with a zero offs, lessidx or moreidx is collected here and dropped below.
            If rd.offs = 0 Or rd.lessidx = 0 Or rd.moreidx = 0 Then
                removeRecordDDr.Add(rd)
            End If
        Next
        ' Removal runs after the scan, not inside the For Each over the same list, and the list is
        ' saved right away.
        If removeRecordDDr.Count > 0 Then
            For Each rd In removeRecordDDr
                oStm.oDtb.BeXmlDDr.Records.Remove(rd)
            Next
            oStm.oDtb.BeXmlDDrSerialize()
            ' The list is emptied so the duplicate pass can reuse it.
            removeRecordDDr.Clear()
        End If


        'search for duplicated DDr to remove further ahead

        For R = 0 To oStm.oDtb.BeXmlDDr.Records.Count - 1
            ' Pairs are compared on lessidx and moreidx only, and offs is ignored. The earlier
            ' record of a matching pair is marked, so with copies at 0 and 3 the one at 3
            ' survives.
            For v = R + 1 To oStm.oDtb.BeXmlDDr.Records.Count - 1
                If oStm.oDtb.BeXmlDDr.Records(R).lessidx = oStm.oDtb.BeXmlDDr.Records(v).lessidx And oStm.oDtb.BeXmlDDr.Records(R).moreidx = oStm.oDtb.BeXmlDDr.Records(v).moreidx Then
                    removeRecordDDr.Add(oStm.oDtb.BeXmlDDr.Records(R))
                End If
            Next
        Next

        If removeRecordDDr.Count > 0 Then
            For Each rd In removeRecordDDr
                oStm.oDtb.BeXmlDDr.Records.Remove(rd)
            Next
            oStm.oDtb.BeXmlDDrSerialize()
        End If
        oStm.oDtb.DDrNr = oStm.oDtb.BeXmlDDr.Records.Count
        ' The relations are copied 1-based from the cleaned list, again leaving slot 0 unused.
        ReDim oStm.oDtb.DDr(oStm.oDtb.DDrNr)

        For R = 1 To oStm.oDtb.DDrNr
            Dim RD As RecordDDr = oStm.oDtb.BeXmlDDr.Records(R - 1)

            oStm.oDtb.DDr(R).idxl = RD.lessidx
            oStm.oDtb.DDr(R).idxm = RD.moreidx
            oStm.oDtb.DDr(R).offs = RD.offs

            RD = Nothing
        Next R

        ' Runs on the XML DDj records before the DDj array is built, so each record already
        ' carries an EngineBit when the loop below reads it.
        SetDDvEngineCNJbyRecs(oStm.oDtb)

        oStm.oDtb.DDjNr = oStm.oDtb.BeXmlDDj.Records.Count
        ReDim oStm.oDtb.DDj(oStm.oDtb.DDjNr)
        Dim forceReserialise As Boolean = False
        Dim Dirty As Boolean = False


        For j = 1 To oStm.oDtb.DDjNr
            Dim engineBit As BoardSharedStructures.EngineBit = oStm.oDtb.BeXmlDDj.Records(j - 1).EngineBit
            oStm.oDtb.DDj(j) = New TYPES_DB.DDjType(oStm.oDtb, j, oStm.oDtb.h_FLD_NR, engineBit, oStm.oDtb.BeXmlDDj.Records(j - 1).nam)
            Dim RC As RecordDDj = oStm.oDtb.BeXmlDDj.Records(j - 1)
            oStm.oDtb.DDj(j).idx = RC.idx
            ' Older dictionaries get each name rebuilt by GetCnjNamDo; forceReserialise is handed
            ' over and checked after the loop.
            If oStm.oDtb.BeXmlHDR.DtbLastUpdate < 3 Then
                RC.nam = GetCnjNamDo(oStm.oDtb, 0, RC.nam, forceReserialise)
            End If
            oStm.oDtb.DDj(j).nam = RC.nam
            oStm.oDtb.DDj(j).ten = RC.ten
            oStm.oDtb.DDj(j).IdxMax = RC.jarrNr
            oStm.oDtb.DDj(j).EngineBit = engineBit

            ' File checks are skipped when IsTransporter is set.
            If COMMON_GEN.IsTransporter = False Then
                ' Ten entries use one file per map directory 0..MAPSnr0; idx 12 in directory 3
                ' gives Map00003\SP0012.bms. A stored count above 0 with no file behind it is
                ' reset to 0, and Dirty is set.
                If oStm.oDtb.DDj(j).ten Then
                    ReDim oStm.oDtb.DDj(j).FileNames(oStm.oDtb.MAPSnr0)
                    For iDir As Integer = 0 To oStm.oDtb.MAPSnr0
                        If IsNothing(RC.jarrsNr) = False Then
                            oStm.oDtb.DDj(j).IdxsMax(iDir) = RC.jarrsNr(iDir)
                        End If
                        oStm.oDtb.DDj(j).FileNames(iDir) = IO.Path.Combine(oStm.oDtb.pathDbNam, "Map" & iDir.ToString("00000"), "SP" & oStm.oDtb.DDj(j).idx.ToString("0000") & ".bms")
                        If IsNothing(RC.jarrsNr) = False AndAlso RC.jarrsNr(iDir) > 0 AndAlso FileExists(oStm.oDtb.DDj(j).FileNames(iDir)) = False Then
                            RC.jarrsNr(iDir) = 0
                            oStm.oDtb.DDj(j).IdxsMax(iDir) = RC.jarrsNr(iDir)
                            Dirty = True
                        End If
                    Next iDir
                Else
                    ' Other entries use a single file named from the 4-digit idx, and its count is
                    ' zeroed the same way if the file is missing.
                    oStm.oDtb.DDj(j).FileName = oStm.oDtb.pathDbNam & "SP" & Format(oStm.oDtb.DDj(j).idx, "0000") & ".bms"
                    If RC.jarrNr > 0 AndAlso FileExists(oStm.oDtb.DDj(j).FileName) = False Then
                        RC.jarrNr = 0
                        oStm.oDtb.DDj(j).IdxMax = RC.jarrNr
                        Dirty = True
                    End If
                End If
            End If

            ' IdxDDj is raised to the largest idx without a log entry; the header is saved only if
            ' the version update below runs.
            If oStm.oDtb.BeXmlHDR.IdxDDj < RC.idx Then oStm.oDtb.BeXmlHDR.IdxDDj = RC.idx
            RC = Nothing
        Next j

        ' The DDj list is saved once, after all records, if any name was rebuilt or any count was
        ' zeroed.
        If forceReserialise = True OrElse Dirty = True Then
            oStm.oDtb.BeXmlDDjSerialize()
        End If

        ' Federation is on when the header has an ante tag; entities that have a unique name then
        ' become unselectable.
        oStm.oDtb.FederatorOn = Not String.IsNullOrEmpty(oStm.oDtb.BeXmlHDR.BUniqueAnteTag)
        If oStm.oDtb.FederatorOn Then
            For j = 1 To oStm.oDtb.DDeNr
                If String.IsNullOrEmpty(oStm.oDtb.DDe(j).BUniqueName) = False Then
                    oStm.oDtb.DDe(j).SelectDisabled = True
                End If
            Next j
        End If

        ' The duplicate-name check runs only for old dictionaries.
        If oStm.oDtb.BeXmlHDR.DtbLastUpdate < 4 AndAlso oStm.oDtb.BeXmlHDR.DtbFirstVer < 700 Then 'remove duplicated naminkgs
            CheckForDuplicatedNames(oStm.oDtb)
        End If
        Call BeDD_LoadSort(oStm, "DDv")

        ' Each DDj gets its size from GetCNJsize, which SetDeltaCNJ then applies.
        For j = 1 To oStm.oDtb.DDjNr
            Dim delta As Decimal = GetCNJsize(oStm, j)
            SetDeltaCNJ(oStm, j, delta)
        Next j
        DDramR1(oStm.oDtb)

        DDramV2(oStm)
        ' Without Force, only entries whose EngineBit is still unset are classified.
        SetDDvEngineVRB(oStm.oDtb, False)
        SetDDvEngineCNJ(oStm.oDtb, False)

        Dim UpdateEngineVRB As Boolean = False
        ' For this exact update level and version range, every oVar DDv with an existing BAR5 file
        ' is cleared, and the version bump below is forced even when DtbLastUpdate already equals
        ' DTB_LAST_UPDATE.
        If oStm.oDtb.BeXmlHDR.DtbLastUpdate = 6 AndAlso oStm.oDtb.BeXmlHDR.DtbLastVer <= 736 Then
            UpdateEngineVRB = True
            For i = 1 To oStm.oDtb.DDvNr
                If oStm.oDtb.DDv(i).typ = ItemType.oVar AndAlso FileExists(oStm.oDtb.DDv(i).BAR5filename) Then
                    VRBclearEntirely(oStm, oStm.oDtb.DDv(i).nam, False, False)
                End If
            Next i
        End If


        ' Raises the header to the current update level and version, saves it and records a
        ' DbUpdate event.
        If oStm.oDtb.BeXmlHDR.DtbLastUpdate < DTB_LAST_UPDATE _
                 Or UpdateEngineVRB Then

            oStm.oDtb.BeXmlHDR.DtbLastUpdate = DTB_LAST_UPDATE
            oStm.oDtb.BeXmlHDR.DtbLastVer = bm1Version
            oStm.oDtb.BeDDheaderSerialize()
            oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, 1, "DbUpdate", "BeDD_Load", "DbVersion", DTB_LAST_UPDATE.ToString)
        End If
        Call GetWinLanguage(oStm)

    End Sub

    ''' <summary>
    ''' Classifies each DDv that is not ten-mode and has EngineBit 0, or every such DDv when Force
    ''' is set. Each result is copied to the XML record with the same trimmed name and ver, and the
    ''' list is saved once if any entry was processed.
    ''' </summary>
    Public Sub SetDDvEngineVRB(oDtb As COMMON_TYPES_D.oDtbType, Force As Boolean)

        Dim IdxEntPer As Integer
        Dim dmx As Decimal
        Dim Dirty As Boolean = False

        For j = 1 To oDtb.DDvNr
            If oDtb.DDv(j).tenMode <= 0 AndAlso (oDtb.DDv(j).EngineBit = 0 Or Force) Then
                Dirty = True
                Try
                    ' Only NoProceduralValue entries are sized; all others get Other.
                    If oDtb.DDv(j).prot = ItemProt.NoProceduralValue Then
                        dmx = 1
                        ' A last dimension flagged isj means X4 at once. Otherwise the last
                        ' dimension's count comes from BeDD_LoadPeriodsDmx for values up to 10, or
                        ' else from DDe at that value used directly as the position.
                        If oDtb.DDv(j).Dims.isj(oDtb.DDv(j).Dims.nrd) Then
                            oDtb.DDv(j).EngineBit = BoardSharedStructures.EngineBit.X4
                        Else
                            IdxEntPer = oDtb.DDv(j).Dims.DDe(oDtb.DDv(j).Dims.nrd)
                            If IdxEntPer <= 10 Then
                                dmx = BeDD_LoadPeriodsDmx(oDtb.DDv(j).Dims.DDe(oDtb.DDv(j).Dims.nrd))
                            Else
                                dmx = oDtb.DDe(IdxEntPer).dmx
                            End If
                        End If
                        ' Dimensions 2 to nrd-1 that are not isj multiply the count, and dimension
                        ' 1 is left out. For example, 12 periods times 100 times 50 gives 60000,
                        ' which is X1.
                        For i = 2 To oDtb.DDv(j).Dims.nrd - 1
                            If Not oDtb.DDv(j).Dims.isj(i) Then
                                dmx *= oDtb.DDe(oDtb.DDv(j).Dims.DDe(i)).dmx
                            End If
                        Next i
                        If oDtb.DDv(j).Dims.isj(oDtb.DDv(j).Dims.nrd) Then
                            oDtb.DDv(j).EngineBit = BoardSharedStructures.EngineBit.X4
                        ElseIf dmx > 79000000000000000000000000000D Then
                            oDtb.DDv(j).EngineBit = BoardSharedStructures.EngineBit.X3
                        ElseIf dmx > 1000000000000000D Then
                            oDtb.DDv(j).EngineBit = BoardSharedStructures.EngineBit.X2
                        Else
                            oDtb.DDv(j).EngineBit = BoardSharedStructures.EngineBit.X1
                        End If
                    Else
                        oDtb.DDv(j).EngineBit = BoardSharedStructures.EngineBit.Other
                    End If
                Catch ex As Exception
                    oDtb.DDv(j).EngineBit = BoardSharedStructures.EngineBit.KO
                End Try
                For Each rv In oDtb.BeXmlDDv.Records
                    If Trim(oDtb.DDv(j).nam) = Trim(rv.nam) And oDtb.DDv(j).ver = rv.ver Then
                        rv.EngineBit = oDtb.DDv(j).EngineBit
                        Exit For
                    End If
                Next
            End If
        Next j
        If Dirty Then
            oDtb.BeXmlDDvSerialize()
        End If

    End Sub

    ''' <summary>
    ''' Assigns EngineBit to XML DDj records still marked NotApplicable. The dimension count is the
    ''' name length divided by 4, since each 4 characters name an entity, and the list is saved once
    ''' if any record was touched.
    ''' </summary>
    Public Sub SetDDvEngineCNJbyRecs(oDtb As COMMON_TYPES_D.oDtbType)

        Dim Dirty As Boolean = False
        For Each rj In oDtb.BeXmlDDj.Records
            If rj.EngineBit = BoardSharedStructures.EngineBit.NotApplicable Then
                Dirty = True
                ' Integer division drops leftover characters, so a 10-character name counts as 2
                ' dimensions.
                Dim nrd As Short = rj.nam.Length \ 4
                ' A ten record with 12 name characters gets T3; a dimension count outside 1 to 4
                ' leaves the bit unchanged.
                If rj.ten Then
                    Select Case nrd
                        Case 1
                            rj.EngineBit = BoardSharedStructures.EngineBit.T1
                        Case 2
                            rj.EngineBit = BoardSharedStructures.EngineBit.T2
                        Case 3
                            rj.EngineBit = BoardSharedStructures.EngineBit.T3
                        Case 4
                            rj.EngineBit = BoardSharedStructures.EngineBit.T4
                    End Select
                Else
                    Try
                        Dim dmx As Decimal = 1
                        For nta As Short = 1 To nrd
                            Dim IdxEnt = rj.nam.Substring((nta - 1) * 4, 4)
                            ' Each 4-character piece is looked up by name from position 11 onward;
                            ' a piece that is not found contributes 1 to the product.
                            For i As Short = 11 To oDtb.DDeNr
                                If oDtb.DDe(i).nam = IdxEnt Then
                                    dmx *= oDtb.DDe(i).dmx
                                    Exit For
                                End If
                            Next
                        Next
                        ' A product past Decimal's range throws an OverflowException, which the
                        ' Catch below turns into KO.
                        If dmx > 79000000000000000000000000000D Then
                            rj.EngineBit = BoardSharedStructures.EngineBit.X3
                        ElseIf dmx > 1000000000000000D Then
                            rj.EngineBit = BoardSharedStructures.EngineBit.X2
                        Else
                            rj.EngineBit = BoardSharedStructures.EngineBit.X1
                        End If
                    Catch ex As Exception
                        rj.EngineBit = BoardSharedStructures.EngineBit.KO
                    End Try
                End If
            End If
        Next
        If Dirty Then
            oDtb.BeXmlDDjSerialize()
        End If

    End Sub

    ''' <summary>
    ''' Same classification as for the XML records, but it works on the DDj array through Dims and
    ''' EntTbl; Force recomputes every entry. Results are copied to the XML record with the same
    ''' idx, and the list is saved once.
    ''' </summary>
    Public Sub SetDDvEngineCNJ(oDtb As COMMON_TYPES_D.oDtbType, Force As Boolean)

        Dim Dirty As Boolean = False

        For j = 1 To oDtb.DDjNr
            If (oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.NotApplicable) Or Force = True Then
                Dirty = True
                Try
                    If oDtb.DDj(j).ten Then
                        Select Case oDtb.DDj(j).Dims.nrd
                            Case 1
                                oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.T1
                            Case 2
                                oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.T2
                            Case 3
                                oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.T3
                            Case 4
                                oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.T4
                        End Select
                    Else
                        Dim dmx As Decimal = 1
                        Dim k As Integer
                        For i As Integer = 1 To oDtb.DDj(j).Dims.nrd
                            ' EntTbl turns each stored entity idx into its DDe position; an idx
                            ' outside EntTbl throws, and the Catch records KO.
                            k = oDtb.EntTbl(oDtb.DDj(j).Dims.dms(i))
                            dmx *= oDtb.DDe(k).dmx
                        Next
                        If dmx > 79000000000000000000000000000D Then
                            oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.X3
                        ElseIf dmx > 1000000000000000D Then
                            oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.X2
                        Else
                            oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.X1
                        End If
                    End If
                Catch ex As Exception
                    oDtb.DDj(j).EngineBit = BoardSharedStructures.EngineBit.KO
                End Try
                For Each rj In oDtb.BeXmlDDj.Records
                    If oDtb.DDj(j).idx = rj.idx Then
                        rj.EngineBit = oDtb.DDj(j).EngineBit
                        Exit For
                    End If
                Next
            End If
        Next j
        If Dirty Then
            oDtb.BeXmlDDjSerialize()
        End If


    End Sub

End Module
