' Clears selected fields in one map's paged storage, sums selected field values over the flat
' storage, builds a Double array from optional data items, and dispatches saving either to the
' flat save routines or to one task per map. ClearDoTENiMap walks the pages of one map and zeroes
' and unsets each selected field in chapters whose mod-list entry is in status. It can also mark
' those fields in a delta record, and it removes pages for which EvoCompactExistingVals returns
' True. Total registers itself as a reader through SLK_DDV_COUNTERS and SLK_READING, first waiting
' on SLK_WRITING unless an entry save is running, and unregisters in its Finally block. DBL_Save
' picks the flat routine by engine bit, or starts TEN_Save for every map index, either one at a
' time or all together.
Option Explicit On 

Imports BoardTEN
Imports BoardTENDB
Imports System.Threading.Tasks
Imports BoardSharedStructures
Imports BEng.WCF_ServiceObjectTypes
Imports BEng.OPT_IDE_FrameWork

Partial Public Module JOB_02

    '-----------------------------------------------------------------------------------------------------------------
    Partial Public NotInheritable Class JLayClass

        ''' <summary>
        ''' Works on map iMap0 only; the three branches run the same steps and differ only in their
        ''' page and chapter types and in the type of the zero literal. HereBitsAndValuesUse decides
        ''' whether each cleared field is also marked in the record returned by
        ''' ClusterModule.GetMyBitsAndValues.
        ''' </summary>
        Private Sub ClearDoTENiMap(iMap0 As Short, ByVal HereBitsAndValuesUse As Boolean)
            '-----------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim iDim0 As Integer
            Dim dmk(oDDvTgt.Dims.nrd) As Integer
            ' Keys of pages to drop are collected here and removed only after every branch's loop
            ' ends, because removing entries from tenDICS(iMap0) while enumerating its Keys would
            ' throw InvalidOperationException.
            Dim oDelList As New List(Of UInt32())
            '-------------------------------------------------------------------------------------------------------
            Select Case oDDvTgt.typ
                ' Branch for jtv_TB_DATA_S targets, using the S page and chapter types and the
                ' tenHBMP_S collection.
                Case BEng.jtb_Data.jtv_TB_DATA_S
                    ' Page objects queued here are removed from tenHBMP_S after enumeration,
                    ' mirroring oDelList for the dictionary keys.
                    Dim oPagDelList As New List(Of Z_Test.BAR5TENpageTypeS)
                    For Each iHBMP In oDDvTgt.BAR5TEN.tenDICS(iMap0).Keys
                        ' Only pages whose key passes InstatH against the target Dims are touched;
                        ' all other pages keep their values and bits.
                        If InstatH(oDDvTgt.Dims, iHBMP) Then
                            ' The dictionary value, not the key, is what PageGet_S uses to fetch
                            ' the page.
                            Dim hBMP As UInt32 = oDDvTgt.BAR5TEN.tenDICS(iMap0)(iHBMP)
                            'write  iDim0process
                            '///////////////////////////////////////////////////////////////////////////////////////////////

                            Dim PAG As Z_Test.BAR5TENpageTypeS = oDDvTgt.BAR5TEN.PageGet_S(iMap0, hBMP)
                            For Each iCHP0 In PAG.cptr.Keys
                                ' A chapter whose mod-list entry is not InStatus is skipped
                                ' entirely, so none of its fields are cleared even if SelJ marks
                                ' them.
                                If JarrModListTgtTEN(iMap0)(iCHP0).InStatus = True Then
                                    ' vals is packed and holds only fields whose bit is set, in
                                    ' field order, so iDim0 counts set bits seen so far minus one;
                                    ' with bits F,T,F,T, field 1 uses vals(0) and field 3 uses
                                    ' vals(1).
                                    iDim0 = -1
                                    Dim CHP As Z_Test.BAR5TENchapterTypeS = PAG.cptr(iCHP0)
                                    For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                        ' A field whose bit is off has no slot in vals and does
                                        ' not advance iDim0.
                                        If CHP.bits(iFld0) Then
                                            iDim0 = iDim0 + 1
                                            ' SelJ = 1 marks the field as selected for clearing;
                                            ' other values leave the field as it is.
                                            If JarrModListTgtTEN(iMap0)(iCHP0).SelJ(iFld0) = 1 Then
                                                ' The slot is zeroed before the bit is cleared;
                                                ' iDim0 has already been advanced for this field, so
                                                ' clearing the bit does not shift the slots used by
                                                ' later fields in this same pass.
                                                CHP.vals(iDim0) = 0
                                                If HereBitsAndValuesUse Then
                                                    Dim _DeltaCubeBitsAndValues As DeltaCubeBitsAndValuesType = Nothing
                                                    ' The record is fetched for this map, page key and
                                                    ' chapter; the field is then flagged in its Bits and
                                                    ' its wrecX entry is set to Nothing. The lookup
                                                    ' repeats for each cleared field of the same
                                                    ' chapter.
                                                    _DeltaCubeBitsAndValues = ClusterModule.GetMyBitsAndValues(oStm, oDDvTgt, iMap0, iHBMP, iCHP0, Nothing)
                                                    _DeltaCubeBitsAndValues.Bits(iFld0) = True
                                                    _DeltaCubeBitsAndValues.wrecX(iFld0) = Nothing
                                                End If
                                                ' After this the field no longer counts as present
                                                ' in the chapter for later passes that read bits.
                                                CHP.bits(iFld0) = False
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                            ' EvoCompactExistingVals is called on every visited page, not just
                            ' pages that changed. When it returns True the page is queued for
                            ' removal both by key from tenDICS and by object from tenHBMP_S.
                            If PAG.EvoCompactExistingVals Then
                                oDelList.Add(iHBMP)
                                oPagDelList.Add(PAG)
                            End If

                            '///////////////////////////////////////////////////////////////////////////////////////////////
                        End If
                    Next
                    ' Queued pages are removed only now, after the enumeration of
                    ' tenDICS(iMap0).Keys has finished.
                    For Each oPag As Z_Test.BAR5TENpageTypeS In oPagDelList
                        oDDvTgt.BAR5TEN.tenHBMP_S(iMap0).Remove(oPag)
                    Next
                ' D and N targets share the D page and chapter types here, so N values are cleared
                ' through the Double path with the 0.0# literal.
                Case BEng.jtb_Data.jtv_TB_DATA_D, jtb_Data.JTV_TB_DATA_N
                    Dim oPagDelList As New List(Of Z_Test.BAR5TENpageTypeD)
                    ' Same walk as the S branch, using PageGet_D and tenHBMP_D.
                    For Each iHBMP In oDDvTgt.BAR5TEN.tenDICS(iMap0).Keys
                        If InstatH(oDDvTgt.Dims, iHBMP) Then
                            Dim hBMP As UInt32 = oDDvTgt.BAR5TEN.tenDICS(iMap0)(iHBMP)
                            'write  iDim0process
                            '///////////////////////////////////////////////////////////////////////////////////////////////

                            Dim PAG As Z_Test.BAR5TENpageTypeD = oDDvTgt.BAR5TEN.PageGet_D(iMap0, hBMP)
                            For Each iCHP0 In PAG.cptr.Keys
                                If JarrModListTgtTEN(iMap0)(iCHP0).InStatus = True Then
                                    iDim0 = -1
                                    Dim CHP As Z_Test.BAR5TENchapterTypeD = PAG.cptr(iCHP0)
                                    For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                        If CHP.bits(iFld0) Then
                                            iDim0 = iDim0 + 1
                                            If JarrModListTgtTEN(iMap0)(iCHP0).SelJ(iFld0) = 1 Then
                                                CHP.vals(iDim0) = 0.0#
                                                If HereBitsAndValuesUse Then
                                                    Dim _DeltaCubeBitsAndValues As DeltaCubeBitsAndValuesType = Nothing
                                                    _DeltaCubeBitsAndValues = ClusterModule.GetMyBitsAndValues(oStm, oDDvTgt, iMap0, iHBMP, iCHP0, Nothing)
                                                    _DeltaCubeBitsAndValues.Bits(iFld0) = True
                                                    _DeltaCubeBitsAndValues.wrecX(iFld0) = Nothing
                                                End If
                                                CHP.bits(iFld0) = False
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                            If PAG.EvoCompactExistingVals Then
                                oDelList.Add(iHBMP)
                                oPagDelList.Add(PAG)
                            End If

                            '///////////////////////////////////////////////////////////////////////////////////////////////
                        End If
                    Next
                    For Each oPag As Z_Test.BAR5TENpageTypeD In oPagDelList
                        oDDvTgt.BAR5TEN.tenHBMP_D(iMap0).Remove(oPag)
                    Next
                Case BEng.jtb_Data.jtv_TB_DATA_I
                    Dim oPagDelList As New List(Of Z_Test.BAR5TENpageTypeI)
                    For Each iHBMP In oDDvTgt.BAR5TEN.tenDICS(iMap0).Keys
                        If InstatH(oDDvTgt.Dims, iHBMP) Then
                            Dim hBMP As UInt32 = oDDvTgt.BAR5TEN.tenDICS(iMap0)(iHBMP)
                            'write  iDim0process
                            '///////////////////////////////////////////////////////////////////////////////////////////////

                            Dim PAG As Z_Test.BAR5TENpageTypeI = oDDvTgt.BAR5TEN.PageGet_I(iMap0, hBMP)
                            For Each iCHP0 In PAG.cptr.Keys
                                If JarrModListTgtTEN(iMap0)(iCHP0).InStatus = True Then
                                    iDim0 = -1
                                    Dim CHP As Z_Test.BAR5TENchapterTypeI = PAG.cptr(iCHP0)
                                    For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                        If CHP.bits(iFld0) Then
                                            iDim0 = iDim0 + 1
                                            If JarrModListTgtTEN(iMap0)(iCHP0).SelJ(iFld0) = 1 Then
                                                CHP.vals(iDim0) = 0
                                                If HereBitsAndValuesUse Then
                                                    Dim _DeltaCubeBitsAndValues As DeltaCubeBitsAndValuesType = Nothing
                                                    _DeltaCubeBitsAndValues = ClusterModule.GetMyBitsAndValues(oStm, oDDvTgt, iMap0, iHBMP, iCHP0, Nothing)
                                                    _DeltaCubeBitsAndValues.Bits(iFld0) = True
                                                    _DeltaCubeBitsAndValues.wrecX(iFld0) = Nothing
                                                End If
                                                CHP.bits(iFld0) = False
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                            If PAG.EvoCompactExistingVals Then
                                oDelList.Add(iHBMP)
                                oPagDelList.Add(PAG)
                            End If

                            '///////////////////////////////////////////////////////////////////////////////////////////////
                        End If
                    Next
                    For Each oPag As Z_Test.BAR5TENpageTypeI In oPagDelList
                        oDDvTgt.BAR5TEN.tenHBMP_I(iMap0).Remove(oPag)
                    Next
            End Select

            ' Runs after whichever branch matched. If the type matched no branch, oDelList is
            ' empty and nothing is removed.
            For Each iHBMP As UInt32() In oDelList
                oDDvTgt.BAR5TEN.tenDICS(iMap0).Remove(iHBMP)
            Next
        End Sub
        '-----------------------------------------------------------------------------------------------------------------
        Public Function Total(ByVal oStm As COMMON_TYPES_NET.oStmType, PY As Boolean) As Double

            ' Total sums each selected field value over every flat key whose (optionally shifted)
            ' position passes InstatH and whose mod-list entry is InStatus. PY moves the test
            ' position back by nrPyear time blocks, using either a fixed offset or a per-key lag
            ' from TimeLag.
            Dim Res As Double
            ' Starts at 0 and becomes 1 only when PY is set and the time dimension's
            ' CustomTimeEntity is Compliant; a nonzero value selects the per-key lag path below.
            Dim nrMmTime As Short
            Dim DimVal As Decimal
            Dim TimeTgt As Integer
            Dim iFld0 As Short

            ' When True, DimVal is computed per key from TimeLag inside each loop instead of once
            ' before the loop.
            Dim Disallowed As Boolean = False
            Try
                ' During an entry save the wait on SLK_WRITING is skipped; otherwise reading
                ' blocks until SLK_WRITING is signalled.
                If Not oStm.oLay.EntrySaving Then
                    oDDvTgt.SLK_WRITING.WaitOne()
                End If

                ' Reader registration: SLK_READING is reset and the counter raised under the
                ' counters lock, and the Finally block lowers it and sets SLK_READING again at
                ' zero, so SLK_READING stays unsignalled while any Total call is reading.
                SyncLock oDDvTgt.SLK_DDV_COUNTERS
                    oDDvTgt.SLK_READING.Reset()
                    oDDvTgt.SLK_READING_COUNTER = oDDvTgt.SLK_READING_COUNTER + 1
                End SyncLock

                ' Worked case for the fixed offset: PY True, nrPyear = 1 and dmk(nrd) = 12 give
                ' TimeTgt = -1 and DimVal = -12, so each key is tested at K.Second + 12.
                TimeTgt = 0
                Dim nrPyear As Integer = oDDvTgt.nrPyear
                If PY Then
                    TimeTgt = TimeTgt - nrPyear
                    If oStm.oDtb.DDe(oDDvTgt.time).CustomTimeEntity.Compliant Then
                        nrMmTime += 1
                    End If
                End If

                ' Three cases: no shift (DimVal 0), per-key lag (Disallowed), or one fixed offset
                ' of TimeTgt times the size of the last dimension block.
                If TimeTgt = 0 Then
                    DimVal = 0
                    Disallowed = False
                ElseIf nrMmTime > 0 Then
                    DimVal = 0
                    Disallowed = True
                Else
                    DimVal = TimeTgt * oDDvTgt.Dims.dmk(oDDvTgt.Dims.nrd)
                    Disallowed = False
                End If

                ' The 128-bit path returns from inside Try; the Finally block still runs and
                ' releases the reader count.
                If oDDvTgt.EngineBit = EngineBit.Quadruple128 Then
                    For i0 As Integer = 0 To oDDvTgt.BAR5128.Count - 1
                        Dim K As BoardUtilities.TypedPairFast(Of Integer, Decimal) = oDDvTgt.BAR5128.tpKeys(i0)

                        ' Both loops evaluate a lag per key; keys with no TimeLag entry or with
                        ' a lag of 0 are skipped.
                        If Disallowed Then
                            ' One-based time index of the key: with K.Second = 30 and
                            ' dmkBig(nrdBig) = 12, Truncate(2.5) + 1 = 3. This path divides by
                            ' dmkBig(nrdBig), while the 64-bit path uses oDDvTgt.Dims.dmk.
                            Dim TimeDim As Decimal = Math.Truncate(K.Second / dmkBig(nrdBig)) + 1
                            ' Keys whose time index has no TimeLag entry are left out of the
                            ' total.
                            If TimeLag.ContainsKey(TimeDim) Then
                                TimeTgt = TimeLag(TimeDim)
                            Else
                                Continue For
                            End If
                            If TimeTgt = 0 Then Continue For
                            ' Also skipped when the lagged time index is not selected; with
                            ' TimeDim = 3 and lag -1 the check reads DDeSelA(time)(2).
                            If DDeSelA(oDDvTgt.time)(TimeDim + TimeTgt) = 0 Then Continue For
                            ' With lag -1 and a block size of 12, DimVal = 12, so a key at 30 is
                            ' tested at position 18, one time block earlier.
                            DimVal = -TimeTgt * dmkBig(nrdBig)
                        End If

                        ' InstatH sees the shifted position, but the values summed still come from
                        ' the entry stored under the original key K.
                        If InstatH(K.Second - DimVal) AndAlso JarrModListTgt(K.First).InStatus Then
                            ' The pair maps to an index into whichever typed list matches
                            ' oDDvTgt.typ.
                            Dim iVAR5 As Long = oDDvTgt.BAR5128(K)
                            ' Packed index into put.vals, advanced per set bit exactly as in
                            ' ClearDoTENiMap.
                            Dim iDim0 As Integer = -1
                            Select Case oDDvTgt.typ
                                Case jtb_Data.jtv_TB_DATA_S
                                    Dim put As BAR5typeS = oDDvTgt.BAR5lstS(iVAR5)
                                    Dim Bits As BitArray = put.BitArr
                                    For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                        If Bits(iFld0) Then
                                            iDim0 = iDim0 + 1
                                            If JarrModListTgt(K.First).SelJ(iFld0) = 1 Then
                                                Res += put.vals(iDim0)
                                            End If
                                        End If
                                    Next
                                Case jtb_Data.jtv_TB_DATA_D
                                    Dim put As BAR5typeD = oDDvTgt.BAR5lstD(iVAR5)
                                    Dim Bits As BitArray = put.BitArr
                                    For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                        If Bits(iFld0) Then
                                            iDim0 = iDim0 + 1
                                            If JarrModListTgt(K.First).SelJ(iFld0) = 1 Then
                                                Res += put.vals(iDim0)
                                            End If
                                        End If
                                    Next
                                Case jtb_Data.jtv_TB_DATA_I
                                    Dim put As BAR5typeI = oDDvTgt.BAR5lstI(iVAR5)
                                    Dim bits As New BitArray(put.bits)
                                    For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                        If bits(iFld0) Then
                                            iDim0 = iDim0 + 1
                                            If JarrModListTgt(K.First).SelJ(iFld0) = 1 Then
                                                Res += put.vals(iDim0)
                                            End If
                                        End If
                                    Next
                                Case jtb_Data.JTV_TB_DATA_N
                                    Dim put As BAR5typeC = oDDvTgt.BAR5lstC(iVAR5)
                                    Dim Bits As BitArray = put.BitArr
                                    For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                        If Bits(iFld0) Then
                                            iDim0 = iDim0 + 1
                                            If JarrModListTgt(K.First).SelJ(iFld0) = 1 Then
                                                ' N entries are stored scaled and divided by 10000
                                                ' when summed; a stored 12345 adds 1.2345. Here N
                                                ' reads its own list, BAR5lstC, rather than sharing
                                                ' the D list.
                                                Res += put.vals(iDim0) / 10000
                                            End If
                                        End If
                                    Next
                            End Select
                        End If
                    Next
                    ' Only keys in BAR5128 are summed in this mode; the BAR5064 loop below is not
                    ' reached.
                    Return Res
                End If

                ' 64-bit path: same filtering and summing as above, with Double key positions and
                ' the block size taken from oDDvTgt.Dims.dmk(nrd).
                For i0 As Integer = 0 To oDDvTgt.BAR5064.Count - 1
                    Dim K As BoardUtilities.TypedPairFast(Of Integer, Double) = oDDvTgt.BAR5064.tpKeys(i0)

                    If Disallowed Then
                        ' Same one-based time index as the 128-bit path, dividing by the last Dims
                        ' block size.
                        Dim TimeDim As Decimal = Math.Truncate(K.Second / oDDvTgt.Dims.dmk(oDDvTgt.Dims.nrd)) + 1
                        If TimeLag.ContainsKey(TimeDim) Then
                            TimeTgt = TimeLag(TimeDim)
                        Else
                            Continue For
                        End If
                        If TimeTgt = 0 Then Continue For
                        If DDeSelA(oDDvTgt.time)(TimeDim + TimeTgt) = 0 Then Continue For
                        ' Same sign rule as the 128-bit path: a lag of -1 shifts the test position
                        ' one block earlier.
                        DimVal = -TimeTgt * oDDvTgt.Dims.dmk(oDDvTgt.Dims.nrd)
                    End If

                    ' A key counts only when both conditions hold; AndAlso skips the mod-list
                    ' lookup when InstatH fails.
                    If InstatH(K.Second - DimVal) AndAlso JarrModListTgt(K.First).InStatus Then
                        Dim iVAR5 As Long = oDDvTgt.BAR5064(K)
                        Dim iDim0 As Integer = -1
                        ' A typ value that matches no Case adds nothing for this key.
                        Select Case oDDvTgt.typ
                            Case jtb_Data.jtv_TB_DATA_S
                                Dim put As BAR5typeS = oDDvTgt.BAR5lstS(iVAR5)
                                Dim Bits As BitArray = put.BitArr
                                For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                    If Bits(iFld0) Then
                                        iDim0 = iDim0 + 1
                                        If JarrModListTgt(K.First).SelJ(iFld0) = 1 Then
                                            Res += put.vals(iDim0)
                                        End If
                                    End If
                                Next
                            Case jtb_Data.jtv_TB_DATA_D
                                Dim put As BAR5typeD = oDDvTgt.BAR5lstD(iVAR5)
                                Dim Bits As BitArray = put.BitArr
                                For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                    If Bits(iFld0) Then
                                        iDim0 = iDim0 + 1
                                        If JarrModListTgt(K.First).SelJ(iFld0) = 1 Then
                                            Res += put.vals(iDim0)
                                        End If
                                    End If
                                Next
                            Case jtb_Data.jtv_TB_DATA_I
                                Dim put As BAR5typeI = oDDvTgt.BAR5lstI(iVAR5)
                                Dim bits As New BitArray(put.bits)
                                For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                    If bits(iFld0) Then
                                        iDim0 = iDim0 + 1
                                        If JarrModListTgt(K.First).SelJ(iFld0) = 1 Then
                                            Res += put.vals(iDim0)
                                        End If
                                    End If
                                Next
                            Case jtb_Data.JTV_TB_DATA_N
                                Dim put As BAR5typeC = oDDvTgt.BAR5lstC(iVAR5)
                                Dim Bits As BitArray = put.BitArr
                                For iFld0 = 0 To oDDvTgt.h_FLD_UB
                                    If Bits(iFld0) Then
                                        iDim0 = iDim0 + 1
                                        If JarrModListTgt(K.First).SelJ(iFld0) = 1 Then
                                            Res += put.vals(iDim0) / 10000
                                        End If
                                    End If
                                Next
                        End Select
                    End If
                Next

            Finally
                ' Runs on both return paths and on any exception, so every registration is undone.
                SyncLock oDDvTgt.SLK_DDV_COUNTERS
                    ' Math.Max keeps the counter at zero or above, for example when WaitOne throws
                    ' before the increment has happened.
                    oDDvTgt.SLK_READING_COUNTER = Math.Max(0, oDDvTgt.SLK_READING_COUNTER - 1)
                    If oDDvTgt.SLK_READING_COUNTER = 0 Then
                        oDDvTgt.SLK_READING.Set()
                    End If
                End SyncLock
            End Try

            ' Returns 0 when no key passes the filters.
            Return Res
        End Function
        '----------------------------------------------------------------------------------------------------
        Private Function GetNaFillValsD(_ValsD() As JOB_02.BAR5dataType) As Double()
            ' One slot per field from 0 to h_FLD_UB; an item that is Nothing leaves its slot at
            ' the Double default of 0. _ValsD must hold at least h_FLD_UB + 1 entries.
            Dim Res(oDDvTgt.h_FLD_UB) As Double
            For iFld0 As Short = 0 To oDDvTgt.h_FLD_UB
                If Not IsNothing(_ValsD(iFld0)) Then
                    ' Only the TypeD member of each present item is copied.
                    Res(iFld0) = _ValsD(iFld0).TypeD
                End If
            Next
            Return Res
        End Function
        '-----------------------------------------------------------------------------------------------------------------
        Public Sub DBL_Save(Aligning As Boolean, EqConstant As Boolean, JoinOrPatternMode As Boolean)
            '----------------------------------------------------------------------------------------
            If oDDvTgt.tenMode = BoardSharedStructures.tenModeEnum.OfFlat Then
                ' Flat mode: the save goes to DBL_Save128 or DBL_Save064 according to the engine
                ' bit, and nothing per map is started.
                If oDDvTgt.EngineBit = EngineBit.Quadruple128 Then
                    DBL_Save128()
                Else
                    DBL_Save064()
                End If
            Else
                '-----------------------------------------------------------------------------
                If oDDvTgt.tenVarianceList.Contains(VarianceModeEnum.SystemVariance) Then
                    ' VarZerator runs once, on this thread, and finishes before any per-map
                    ' TEN_Save is started.
                    oDDvTgt.BAR5TEN.VarZerator(VarianceModeEnum.SystemVariance)
                End If
                ' MAPSnr0 is the highest map index, so the array has MAPSnr0 + 1 slots, one for
                ' each map.
                Dim TaskList(oDDvTgt.oDtb.MAPSnr0) As Task
                For iMap0 As Short = 0 To oDDvTgt.oDtb.MAPSnr0
                    ' Each map gets its own TEN_Save task with the same three flags.
                    TaskList(iMap0) = TEN_Save(iMap0, Aligning, EqConstant, JoinOrPatternMode)

                    ' With ThreadsOneByOne each map's task is waited on before the next is
                    ' started, so maps are saved in index order; a faulted task throws here and
                    ' stops the remaining maps.
                    If ThreadsOneByOne Then
                        TaskList(iMap0).Wait()
                    End If
                Next

                If Not ThreadsOneByOne Then
                    ' Otherwise every task is started first and all are awaited together;
                    ' Task.WaitAll throws an AggregateException if any task faulted, after all of
                    ' them have finished.
                    Task.WaitAll(TaskList)
                End If
                '-----------------------------------------------------------------------------
            End If

        End Sub
        '----------------------------------------------------------------------------------------------------
    End Class

End Module
