' Builds the session selection state that other code reads: dynamic period selections are expanded
' into SelSet entries, element lists are paged and searched, and each entity's selection is
' encoded as a compact FilterParams for the server. Every routine reads or writes the shared oStm
' session. Element i of an entity counts as selected when SelA(SelIni - xMin + 1 + i) equals the
' SelFlag of that entity's tree, and a NoMatch check after BIdxSeek tells whether the index
' exists. AnswerSelLancioSelDyn works out a last period and hands it to AnswerSelLancioSelDynDo,
' which appends to SelSet after the count read at entry. The jarr routines and
' TENmigrateCubeInstatH apply the same membership test to per-index lookup tables and to a decoded
' linear cube position.
Imports System.Text.RegularExpressions
Imports BoardAdapters
Imports BoardSharedStructures
Imports BoardUtilities

Partial Module SelectModule
    ''' <summary>
    ''' Works out the last period index for a dynamic selection by adding OffsetValue and
    ''' CInt(IsPreviousPeriod), which is -1 when True, so a previous-period selection steps back
    ''' one. With a base cube it starts from that cube's last loaded period; without one it starts
    ''' from GetCurPeriodIdx.
    ''' </summary>
    Private Sub AnswerSelLancioSelDyn(ByVal oStm As oStmType, ByVal SelDyn As DynamicUserSelection, ByVal HereSelNr As Integer)

        Dim iDDe As DDeType
        Dim conta As Integer
        Dim lTimeSeries As CubesLoadedPeriodsType

        Try
            ' conta is the SelSet count before this selection, and new entries are written after
            ' it.
            conta = oStm.SessionDTB.oSel.SelSetNr
            With SelDyn
                iDDe = oStm.oDtb.DDe(SelDyn.EntityIdx)
                Dim LastPeriodIdx As Integer
                ' HereSelNr is ByVal, so this increment changes only the number stamped on the new
                ' entries, not the caller's counter.
                HereSelNr = HereSelNr + 1
                If .BasedOnCubeIdx > 0 Then
                    lTimeSeries = oStm.oDtb.HDDVLoadedPeriods(.BasedOnCubeIdx)
                    ' Example: last loaded period 15, OffsetValue -2 and IsPreviousPeriod True
                    ' give 15 - 2 - 1 = 12.
                    If SelDyn.EntityIdx = lTimeSeries.TimeEntityIdx Then
                        LastPeriodIdx = lTimeSeries.LastLoadedPeriod + SelDyn.OffsetValue + CInt(SelDyn.IsPreviousPeriod)
                    Else
                        ' When the selected entity is not the cube's time entity, the loop looks
                        ' for the relation whose lower entity is the time entity and whose upper
                        ' entity is the selected one. It then seeks the last loaded period and
                        ' reads the related upper element at that relation's offset. If no
                        ' relation matches, LastPeriodIdx keeps its default of 0.
                        For i As Short = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(i).idxl = lTimeSeries.TimeEntityIdx And oStm.oDtb.DDr(i).idxm = SelDyn.EntityIdx Then
                                oStm.oDtb.ENT(lTimeSeries.TimeEntityIdx).BIdxSeek(oStm, lTimeSeries.LastLoadedPeriod)

                                LastPeriodIdx = oStm.oDtb.ENT(lTimeSeries.TimeEntityIdx).B_RelMoreGet(oStm, oStm.oDtb.DDr(i).offs) + SelDyn.OffsetValue + CInt(SelDyn.IsPreviousPeriod)
                                Exit For
                            End If
                        Next
                    End If
                    AnswerSelLancioSelDynDo(oStm, SelDyn, iDDe, LastPeriodIdx, conta, HereSelNr)
                Else
                    LastPeriodIdx = GetCurPeriodIdx(oStm, SelDyn.EntityIdx) + SelDyn.OffsetValue + CInt(SelDyn.IsPreviousPeriod)
                    AnswerSelLancioSelDynDo(oStm, SelDyn, iDDe, LastPeriodIdx, conta, HereSelNr)
                End If
            End With
        Catch ex As Exception
            ' Rethrows unchanged, which keeps the original stack trace.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes the resolved periods into SelSet after slot conta, growing the array with ReDim
    ''' Preserve so earlier entries survive. A moving selection adds one entry for LastPeriodIdx;
    ''' any other selection adds each period from StartIdx through LastPeriodIdx.
    ''' </summary>
    Private Sub AnswerSelLancioSelDynDo(ByVal oStm As oStmType, ByVal SelDyn As DynamicUserSelection, ByVal iDDe As DDeType, LastPeriodIdx As Integer, conta As Integer, HereSelNr As Short)
        Dim wPer As Short
        Dim StartIdx As Integer
        If SelDyn.Moving Then
            oStm.SessionDTB.oSel.SelSetNr = conta + 1
            ReDim Preserve oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr)
            Dim sk As Short = conta + 1
            oStm.SessionDTB.oSel.SelSet(sk).SelNr = HereSelNr
            oStm.SessionDTB.oSel.SelSet(sk).ENT = SelDyn.EntityIdx
            oStm.SessionDTB.oSel.SelSet(sk).mode = 1
            oStm.SessionDTB.oSel.SelSet(sk).order = sk
            oStm.SessionDTB.oSel.SelSet(sk).idx = LastPeriodIdx
        Else

            ' For entity kinds 7 and 8 the start is LastPeriodIdx plus the value from
            ' GetPeriodFirst. For other kinds it is the first period of the same year: with
            ' nrPyear 12 and LastPeriodIdx 15, (14 \ 12) * 12 + 1 = 13, so periods 13, 14 and 15
            ' are added.
            If iDDe.iDDe = 7 OrElse iDDe.iDDe = 8 Then
                StartIdx = LastPeriodIdx + GetPeriodFirst(oStm, iDDe.iDDe, LastPeriodIdx)
            Else
                StartIdx = ((LastPeriodIdx - 1) \ iDDe.nrPyear) * iDDe.nrPyear + 1
            End If

            ' The count grows by the number of periods in the range (three in the example above),
            ' so the array holds exactly slots conta + 1 through the new count.
            oStm.SessionDTB.oSel.SelSetNr = conta + LastPeriodIdx - StartIdx + 1
            ReDim Preserve oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr)
            ' aggiorna la struttura
            ' correzione per gestione elementi nell'anno in corso
            wPer = conta
            For j As Integer = StartIdx To LastPeriodIdx
                wPer = wPer + 1
                oStm.SessionDTB.oSel.SelSet(wPer).SelNr = HereSelNr
                oStm.SessionDTB.oSel.SelSet(wPer).ENT = SelDyn.EntityIdx
                oStm.SessionDTB.oSel.SelSet(wPer).mode = 1
                ' order is kept equal to the slot index, so entries keep the order in which they
                ' were inserted.
                oStm.SessionDTB.oSel.SelSet(wPer).order = wPer
                oStm.SessionDTB.oSel.SelSet(wPer).idx = j
            Next

        End If
    End Sub

    ''' <summary>
    ''' Returns one page of the elements of entity wDDe, optionally filtered by a search, and sets
    ''' ArrayPosition so the caller knows where to continue. Row arrives zero-based and is made
    ''' one-based below; ArrayPosition is -1 once the list is exhausted.
    ''' </summary>
    Public Function AsyNoUseGetSel(ByVal oStm As oStmType, ByVal Row As Integer, ByVal RowsNeeded As Integer, ByVal wDDe As Short, ByVal wWrite As Boolean, ByVal SearchMode As SearchOption,
                                   ByVal SearchPattern As String, ByVal IsRegex As Boolean) As ElementListServerResponse

        Dim i As Integer
        Dim conta As Integer
        Dim contb As Integer
        Dim contc As Int16
        Dim U_case As Boolean
        Dim MyElements As New List(Of Element)
        Dim MyReturnValue As New ElementListServerResponse

        ' Every entity is reindexed first. SelList is then filled by ShowListLMT when some items
        ' of wDDe are filtered out, and by ShowListALL when all of them are in.
        For i = 1 To oStm.oDtb.DDeNr
            ENTindex(oStm, i)
        Next i
        oStm.SessionDTB.oSel.SelEnt = wDDe
        If oStm.oDtb.DDe(wDDe).ItemNr > oStm.SessionDTB.oEnt(wDDe).Instat Then
            ShowListLMT(oStm)
        Else
            ShowListALL(oStm)
        End If

        ' Entities with wde 0 always search by code prefix, whatever mode was requested.
        If oStm.oDtb.DDe(wDDe).wde = 0 Then SearchMode = SearchOption.NoEmptyBoth
        Row = Row + 1
        ' RowsNeeded 0 means all remaining rows, and a request past the end is clipped. Example:
        ' Instat 50 and Row 40 (now 41) with RowsNeeded 20 gives 61 > 51, so RowsNeeded is cut to
        ' 50 - 41 + 1 = 10.
        If RowsNeeded = 0 Then
            RowsNeeded = oStm.SessionDTB.oEnt(wDDe).Instat - Row + 1
        ElseIf Row + RowsNeeded > oStm.SessionDTB.oEnt(wDDe).Instat + 1 Then
            RowsNeeded = oStm.SessionDTB.oEnt(wDDe).Instat - Row + 1
        End If


        ' DtbStr is module state; it stays empty unless a search finds nothing, in which case it
        ' becomes NONE.
        DtbStr = String.Empty

        oStm.SessionDTB.oEnt(wDDe).Index = ENTindexEnum.idx
        If Not String.IsNullOrEmpty(SearchPattern) Then

            Dim MyRegex As Regex = Nothing
            ' The regex uses the caller's pattern as given, matches case-insensitively, and throws
            ' RegexMatchTimeoutException if one match runs longer than two seconds.
            If IsRegex Then MyRegex = New Regex(SearchPattern, RegexOptions.IgnoreCase, TimeSpan.FromSeconds(2))
            conta = 0
            contb = 0
            contc = 0
            ' Plain searches compare upper-cased text, so the pattern is trimmed and upper-cased
            ' once here; contc holds its length for the prefix test.
            SearchPattern = UCase$(Trim$(SearchPattern))
            contc = Len(SearchPattern)
            For i = Row To oStm.SessionDTB.oEnt(wDDe).Instat
                oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelList(i))

                ' NoEmptyBoth tests only the code prefix, NoEmptySearch tests whether the
                ' description contains the pattern, and NoEmptyCode accepts either one. The regex
                ' branches match anywhere in the text, not just as a prefix.
                Select Case SearchMode
                    Case SearchOption.NoEmptyBoth
                        If IsRegex Then
                            U_case = MyRegex.Match(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)).Success
                        Else
                            U_case = Left$(UCase$(RTrim$(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm))), contc) = SearchPattern
                        End If
                    Case SearchOption.NoEmptySearch
                        If IsRegex Then
                            U_case = MyRegex.Match(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False)).Success
                        Else
                            U_case = InStr(UCase$(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False)), SearchPattern) > 0
                        End If
                    Case SearchOption.NoEmptyCode
                        If IsRegex Then
                            U_case = MyRegex.Match(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)).Success Or MyRegex.Match(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False)).Success
                        Else
                            U_case = (Left$(UCase$(RTrim$(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm))), contc) = SearchPattern) Or (InStr(UCase$(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False)), SearchPattern) > 0)
                        End If

                End Select
                If U_case Then
                    conta = conta + 1
                    contb = contb + 1

                    ' Matches are compacted in place at the front of SelList. Because contb never
                    ' exceeds i, no entry that is still unread gets overwritten.
                    oStm.SessionDTB.oSel.SelList(contb) = oStm.SessionDTB.oSel.SelList(i)
                    If contb = RowsNeeded Then
                        Exit For
                    End If
                End If
            Next i
            ' After an early exit, i is the last matched index; after a full scan it is Instat +
            ' 1. Since Row is incremented on entry, passing ArrayPosition back as Row resumes just
            ' after that index. An exit exactly at Instat also reports -1.
            If i >= oStm.SessionDTB.oEnt(wDDe).Instat Then
                MyReturnValue.ArrayPosition = -1
            Else
                MyReturnValue.ArrayPosition = i
            End If

            If contb < RowsNeeded Then RowsNeeded = contb

            ' The page is built from the compacted front of SelList. Indexes whose BIdxSeek sets
            ' NoMatch are skipped, so the page can be shorter than RowsNeeded.
            For i = 1 To RowsNeeded
                oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelList(i))
                If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                    Dim NewElement = New Element
                    MyElements.Add(NewElement)
                    NewElement.Idx = oStm.SessionDTB.oEnt(wDDe).Sidx
                    NewElement.Code = oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)
                    NewElement.Description = oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False)
                End If ' NO MATCH
            Next i
            oStm.dummy = RowsNeeded
            If contb = 0 Then
                DtbStr = "NONE"
            End If

        Else
            ' Entity 7 stores its description as an OLE Automation date number, which is shown
            ' here as a short date; a description that is not numeric makes CDbl throw.
            If wDDe = 7 Then
                For i = Row To Row + RowsNeeded - 1
                    oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelList(i))
                    If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                        Dim NewElement = New Element
                        MyElements.Add(NewElement)
                        NewElement.Idx = oStm.SessionDTB.oEnt(wDDe).Sidx
                        NewElement.Code = oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)
                        NewElement.Description = Format(Date.FromOADate(CDbl(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False))), "Short Date") ' To allow date conversion
                    End If ' NO MATCH
                Next i
            Else

                For i = Row To Row + RowsNeeded - 1
                    oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelList(i))
                    If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                        Dim NewElement = New Element
                        MyElements.Add(NewElement)
                        NewElement.Idx = oStm.SessionDTB.oEnt(wDDe).Sidx
                        NewElement.Code = oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)
                        NewElement.Description = oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False)
                    End If ' NO MATCH
                Next i
            End If
            ' Here i ends at Row + RowsNeeded, so ArrayPosition is the last one-based row served,
            ' which is also the next zero-based Row. Example: Row 0 with 20 rows out of 50 gives
            ' 20; reaching past Instat gives -1.
            If i > oStm.SessionDTB.oEnt(wDDe).Instat Then
                MyReturnValue.ArrayPosition = -1
            Else
                MyReturnValue.ArrayPosition = i - 1
            End If

        End If
        ENTindex(oStm, wDDe)

        MyReturnValue.Elements = MyElements

        Return MyReturnValue

    End Function
    ''' <summary>
    ''' Builds a ServerFilters holding one FilterParams per entity under the database name in
    ''' Selections. It also returns each entity's selected count in HereInstat, indexed 1 to DDeNr,
    ''' with slot 0 unused. A blank database name returns Nothing and leaves HereInstat untouched.
    ''' </summary>
    Private Function Asy_StatusForSelect(ByVal oStm As oStmType, ByRef HereInstat() As Integer) As ServerFilters

        Dim wDDe As Int16 'substituting Integer
        Dim Cnt As Integer

        If Trim(oStm.oDtb.DbNam) = String.Empty Then
            Return Nothing
        Else
            Dim HereServerFilters As New ServerFilters
            Dim newFilterList As New List(Of FilterParams)
            ' The list is registered before it is filled; the dictionary holds this same list, so
            ' the later Adds appear in it.
            HereServerFilters.Selections.Add(oStm.oDtb.DbNam, newFilterList)
            For wDDe = 1 To oStm.oDtb.DDeNr
                Dim newFilter As FilterParams = Asy_StatusSetEntity(oStm, wDDe, False)
                newFilterList.Add(newFilter)
            Next

            ReDim HereInstat(oStm.oDtb.DDeNr)
            For Cnt = 1 To oStm.oDtb.DDeNr
                HereInstat(Cnt) = oStm.SessionDTB.oEnt(Cnt).Instat
            Next

            Return HereServerFilters
        End If
    End Function

    ''' <summary>
    ''' Appends filters for the entities in SelsFromPages to this database's Pages list, creating
    ''' the list on first use. Existing entries are kept, so each call adds more. HereInstat is
    ''' rebuilt per screen entity from 1 to EntsNr, and the method returns the same object it was
    ''' given.
    ''' </summary>
    Private Function Asy_StatusForDynaBar(ByVal oStm As oStmType, ByRef MyServerFilters As ServerFilters,
                                          SelsFromPages As List(Of UserSelection), ByRef HereInstat() As Integer) As ServerFilters
        Dim wDDe As Int16 'substituting Integer
        Dim Cnt As Integer
        If Trim(oStm.oDtb.DbNam) = String.Empty Then
            Return Nothing
        Else

            Dim newFilterList As List(Of FilterParams)
            If Not MyServerFilters.Pages.ContainsKey(oStm.oDtb.DbNam) Then
                newFilterList = New List(Of FilterParams)
                MyServerFilters.Pages.Add(oStm.oDtb.DbNam, newFilterList)
            Else
                newFilterList = MyServerFilters.Pages(oStm.oDtb.DbNam)
            End If

            For wDDe = 1 To SelsFromPages.Count
                ' SelsFromPages is zero-based while the loop counts from 1; EntTbl maps each
                ' selection's entity to its DDe slot.
                Dim HereDDe As Short = oStm.oDtb.EntTbl(SelsFromPages(wDDe - 1).EntityIdx)
                Dim newFilter As FilterParams = Asy_StatusSetEntity(oStm, HereDDe, False)
                newFilterList.Add(newFilter)
            Next

            ReDim HereInstat(oStm.SessionDTB.oScr.EntsNr)
            For Cnt = 1 To oStm.SessionDTB.oScr.EntsNr
                HereInstat(Cnt) = oStm.SessionDTB.oEnt(oStm.SessionDTB.oScr.Ents(Cnt).DDe).Instat
            Next

            Return MyServerFilters

        End If
    End Function

    ''' <summary>
    ''' Chooses an encoding for entity wDDe's selection from Instat (the selected count) and ItemNr
    ''' (the total). Example with ItemNr 100: Instat 20 gives IdxListUse since 80 &lt; 100, and
    ''' Instat 90 gives IdxListRemoveItems since 10 * 4 = 40 &lt; 100. Instat 50 fails both tests
    ''' and gives BitListUse.
    ''' </summary>
    Private Function Asy_StatusSetEntity(ByVal oStm As oStmType, ByVal wDDe As Short, ByVal DynabarOriented As Boolean) As FilterParams
        Dim ctr As Integer
        Dim i As Integer
        Dim filterPars As New FilterParams
        filterPars.EntityIdx = oStm.oDtb.DDe(wDDe).idx
        Dim limit0 As Integer = oStm.oDtb.DDe(wDDe).xMin
        Dim limit1 As Integer = oStm.oDtb.DDe(wDDe).xMax
        If oStm.SessionDTB.oEnt(wDDe).Instat = 0 Then
            filterPars.FilterMode = FiltersTypeEnum.TotalyFiltered
        ElseIf oStm.SessionDTB.oEnt(wDDe).Instat = oStm.oDtb.DDe(wDDe).ItemNr Then
            filterPars.FilterMode = FiltersTypeEnum.NotFiltered
        ElseIf DynabarOriented And oStm.SessionDTB.oEnt(wDDe).Instat = oStm.SessionDTB.DDeInstat(wDDe) Then
            filterPars.FilterMode = FiltersTypeEnum.HideAll
        ElseIf oStm.SessionDTB.oEnt(wDDe).Instat * 4 < oStm.oDtb.DDe(wDDe).ItemNr Then
            filterPars.FilterMode = FiltersTypeEnum.IdxListUse
            ReDim filterPars.ElementIdxList(oStm.SessionDTB.oEnt(wDDe).Instat - 1)
            ctr = 0
            ' Element xMin sits at SelA(SelIni + 1). ExistsThisItem drops indexes that have no
            ' item, and the loop stops once Instat indexes have been collected.
            For i = limit0 To limit1
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wDDe).SelIni - limit0 + 1 + i) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wDDe).Tree) Then
                    If ExistsThisItem(oStm, oStm.oDtb.DDe(wDDe).idx, i) Then
                        filterPars.ElementIdxList(ctr) = i
                        ctr = ctr + 1
                        If (ctr = oStm.SessionDTB.oEnt(wDDe).Instat) Then Exit For
                    End If
                End If
            Next
        ElseIf (oStm.oDtb.DDe(wDDe).ItemNr - oStm.SessionDTB.oEnt(wDDe).Instat) * 4 < oStm.oDtb.DDe(wDDe).ItemNr Then
            filterPars.FilterMode = FiltersTypeEnum.IdxListRemoveItems
            ReDim filterPars.ElementIdxList(oStm.oDtb.DDe(wDDe).ItemNr - oStm.SessionDTB.oEnt(wDDe).Instat - 1)
            ctr = 0
            ' Collects the unselected indexes that exist; the array was sized to ItemNr - Instat.
            For i = limit0 To limit1
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wDDe).SelIni - limit0 + 1 + i) <> oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wDDe).Tree) Then
                    If ExistsThisItem(oStm, oStm.oDtb.DDe(wDDe).idx, i) Then
                        filterPars.ElementIdxList(ctr) = i
                        ctr = ctr + 1
                    End If
                End If
            Next
        Else
            filterPars.FilterMode = FiltersTypeEnum.BitListUse
            ' ReDim takes an upper bound, so this allocates Ceiling(xMax / 8) + 1 bytes. For xMax
            ' 20 that is 4 bytes for the 21 bits of the BitArray, which is enough for CopyTo.
            ReDim filterPars.BytePosition(Math.Ceiling(oStm.oDtb.DDe(wDDe).xMax / 8))

            ' Bit i stands for element i. Bits below xMin stay False, and the bitmap does not
            ' consult ExistsThisItem.
            Dim hereBitsArray As New BitArray(oStm.oDtb.DDe(wDDe).xMax + 1)
            For i = limit0 To limit1
                hereBitsArray(i) = (oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wDDe).SelIni - limit0 + 1 + i) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wDDe).Tree))
            Next


            ' BitArray.CopyTo packs the bits into bytes, with bit 0 as the lowest bit of the first
            ' byte.
            hereBitsArray.CopyTo(filterPars.BytePosition, 0)
        End If
        Return filterPars
    End Function
    ''' <summary>
    ''' Fills LP.jarr064 for the first dimension of oDDv: slot i holds i when element i is in range,
    ''' selected and found by BIdxSeek, and -1 otherwise. nrcnj rounds xMax up to a whole multiple
    ''' of 16384 for MXC, or of h_FLD_NR otherwise. Example: xMax 20000 with IsMXC gives
    ''' Truncate(19999 / 16384 + 1) * 16384 = 32768, while xMax 16384 stays 16384.
    ''' </summary>
    Public Sub TENmigrateCubeJarrSetNor064(ByVal oStm As oStmType, ByRef oDDv As DDvType, ByRef LP As LayPropsType, Optional IsMXC As Boolean = False)
        Dim wdme As Int16
        wdme = oStm.oDtb.EntTbl(oDDv.Dims.dmh(1))
        If IsMXC Then
            LP.nrcnj = Math.Truncate((oStm.oDtb.DDe(wdme).xMax - 1) / 16384 + 1) * 16384
        Else
            LP.nrcnj = Math.Truncate((oStm.oDtb.DDe(wdme).xMax - 1) / oStm.oDtb.h_FLD_NR + 1) * oStm.oDtb.h_FLD_NR
        End If
        LP.jarr064redim(LP.nrcnj)
        Dim ok As Boolean
        For i = 1 To LP.nrcnj
            ok = True
            If i < oStm.oDtb.DDe(wdme).xMin Or i > oStm.oDtb.DDe(wdme).xMax Then
                ok = False
            ElseIf oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wdme).SelIni - oStm.oDtb.DDe(wdme).xMin + 1 + i) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wdme).Tree) Then
                oStm.oDtb.ENT(wdme).BIdxSeek(oStm, (i))
                If oStm.SessionDTB.oEnt(wdme).NoMatch Then
                    ok = False
                End If
            Else
                ok = False
            End If
            If ok Then
                ' Slot i lives in block i \ K_JARR at offset i Mod K_JARR; the loop starts at 1,
                ' so slot 0 is never written here.
                LP.jarr064(i \ K_JARR)(i Mod K_JARR) = i
            Else
                LP.jarr064(i \ K_JARR)(i Mod K_JARR) = -1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same membership rule and nrcnj rounding as the jarr064 routines but writes
    ''' LP.jarr128, and takes oDDv ByVal.
    ''' </summary>
    Public Sub aAsciiJarrSetNor128(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByRef LP As LayPropsType, Optional IsMXC As Boolean = False)
        Dim wdme As Int16
        wdme = oStm.oDtb.EntTbl(oDDv.Dims.dmh(1))
        If IsMXC Then
            LP.nrcnj = Math.Truncate((oStm.oDtb.DDe(wdme).xMax - 1) / 16384 + 1) * 16384
        Else
            LP.nrcnj = Math.Truncate((oStm.oDtb.DDe(wdme).xMax - 1) / oStm.oDtb.h_FLD_NR + 1) * oStm.oDtb.h_FLD_NR
        End If
        LP.jarr128redim(LP.nrcnj)
        Dim ok As Boolean
        For i = 1 To LP.nrcnj
            ok = True
            If i < oStm.oDtb.DDe(wdme).xMin Or i > oStm.oDtb.DDe(wdme).xMax Then
                ok = False
            ElseIf oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wdme).SelIni - oStm.oDtb.DDe(wdme).xMin + 1 + i) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wdme).Tree) Then
                oStm.oDtb.ENT(wdme).BIdxSeek(oStm, (i))
                If oStm.SessionDTB.oEnt(wdme).NoMatch Then
                    ok = False
                End If
            Else
                ok = False
            End If
            If ok Then
                LP.jarr128(i \ K_JARR)(i Mod K_JARR) = i
            Else
                LP.jarr128(i \ K_JARR)(i Mod K_JARR) = -1
            End If
        Next

    End Sub
    ''' <summary>
    ''' Has the same body as TENmigrateCubeJarrSetNor064: it rebuilds LP.jarr064 with i for usable
    ''' elements and -1 everywhere else.
    ''' </summary>
    Public Sub aAsciiJarrSetNor064(ByVal oStm As oStmType, ByRef oDDv As DDvType, ByRef LP As LayPropsType, Optional IsMXC As Boolean = False)
        Dim wdme As Int16
        wdme = oStm.oDtb.EntTbl(oDDv.Dims.dmh(1))
        If IsMXC Then
            LP.nrcnj = Math.Truncate((oStm.oDtb.DDe(wdme).xMax - 1) / 16384 + 1) * 16384
        Else
            LP.nrcnj = Math.Truncate((oStm.oDtb.DDe(wdme).xMax - 1) / oStm.oDtb.h_FLD_NR + 1) * oStm.oDtb.h_FLD_NR
        End If
        LP.jarr064redim(LP.nrcnj)
        Dim ok As Boolean
        For i = 1 To LP.nrcnj
            ok = True
            If i < oStm.oDtb.DDe(wdme).xMin Or i > oStm.oDtb.DDe(wdme).xMax Then
                ok = False
            ElseIf oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wdme).SelIni - oStm.oDtb.DDe(wdme).xMin + 1 + i) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wdme).Tree) Then
                oStm.oDtb.ENT(wdme).BIdxSeek(oStm, (i))
                If oStm.SessionDTB.oEnt(wdme).NoMatch Then
                    ok = False
                End If
            Else
                ok = False
            End If
            If ok Then
                LP.jarr064(i \ K_JARR)(i Mod K_JARR) = i
            Else
                LP.jarr064(i \ K_JARR)(i Mod K_JARR) = -1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Decodes the linear position hpag into one-based element indexes for dimensions nrd down to
    ''' 2, skipping those flagged isj. dmk(i) serves as each dimension's stride and wEnts(i) as its
    ''' DDe slot. It stores each index in wSidx and each code in wEcod, and returns False at the
    ''' first index that is out of range, unselected or not found, leaving the remaining slots
    ''' unfilled. Dimension 1 is never decoded.
    ''' </summary>
    Public Function TENmigrateCubeInstatH(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByRef hpag As Decimal,
                                          ByRef wEnts() As Short, ByRef wSidx() As UInt32, ByRef wEcod() As String) As Boolean
        Dim i As Short
        Dim wTmp As Decimal
        Dim wDivisor As Decimal
        Dim wDDe As Int16
        Dim ok As Boolean

        ok = False
        wDivisor = 0
        wTmp = hpag

        For i = oDDv.Dims.nrd To 2 Step -1
            If Not oDDv.Dims.isj(i) Then
                Dim wPos As Decimal
                wDDe = wEnts(i)
                ' Example with dmk(3) 100, dmk(2) 10 and hpag 345: dimension 3 gets Int(3.45) + 1
                ' = 4, then dimension 2 takes 345 mod 100 = 45 and gets Int(45 / 10) + 1 = 5.
                If wDivisor = 0 Then
                    wPos = Int(wTmp / oDDv.Dims.dmk(i)) + 1
                    wDivisor = oDDv.Dims.dmk(i)
                Else
                    ' The remainder is always taken from the original hpag modulo the previous
                    ' stride, so wTmp itself is never reduced.
                    wPos = Int(wTmp / wDivisor)
                    wPos = wTmp - (wPos * wDivisor)
                    wDivisor = oDDv.Dims.dmk(i)
                    wPos = Int(wPos / wDivisor) + 1
                End If
                wPos = Math.Truncate(wPos)
                If wPos < oStm.oDtb.DDe(wDDe).xMin Or wPos > oStm.oDtb.DDe(wDDe).xMax Then
                    Exit Function
                End If
                If oStm.SessionDTB.oSel.SelA(CType(oStm.oDtb.DDe(wDDe).SelIni - oStm.oDtb.DDe(wDDe).xMin + 1 + wPos, Integer)) <> oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wDDe).Tree) Then
                    Exit Function
                End If
                oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, CType(wPos, Integer))
                If oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                    Exit Function
                End If
                wSidx(i) = CType(wPos, Integer)
                wEcod(i) = oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)
            End If
        Next
        ok = True
        Return ok
    End Function
End Module
