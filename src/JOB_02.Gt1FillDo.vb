' Builds the GT1 lookups that pair source values with a target layout. BAR5064_GT1 serves JCE
' sources and is keyed by an Integer/Double pair; BAR5128_GT1 serves LGP sources and is keyed by
' an Integer/Decimal pair. Each entry holds one BAR5dataType array per layout block, with one slot
' per target field. GT1_FillDo2 shifts each source key by the per-time-index lag from TimeLag, and
' GT1_FillDo3 shifts it by a fixed HsLag; both create the entry on first use and hand other
' engines to TEN_ routines per map. GT1_FillDo4 walks only keys already present, so one of those
' must run first; it links each source dimension to a target dimension, decodes each key and
' target field into target indexes, and lets GT1_FillDo4do turn them into source indexes and fetch
' the value. All methods share class-level state: oDDvTgt, dmkTgt, nrdTgt, nrjTgt, TimeLag, oDtb
' and the cache fields of the layout blocks.
Imports BoardSharedStructures
Imports BoardUtilities
Imports CalcEXLogics
Imports BeamCommon

Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass

        ''' <summary>
        ''' Copies one block's source values into the GT1 lookup, moving each key forward by the lag
        ''' TimeLag assigns to its time index. A key is skipped when it has no lag or a zero lag,
        ''' when its target time is unselected, or when the target fails InstatH or its
        ''' JarrModListTgt entry is inactive. iBlkPointer is the zero-based slot of the block in
        ''' each entry's list.
        ''' </summary>
        Private Sub GT1_FillDo2(ByVal oDDv As DDvType, ByVal iBlkPointer As Short)
            ' JCE sources use the Double-keyed BAR5064 data; LGP sources use the Decimal-keyed
            ' BAR5128 data.
            Select Case oDDv.EngineBit
                Case EngineBit.JCE
                    For k As Integer = 0 To oDDv.BAR5064.Count - 1
                        Dim Wrk1 = oDDv.BAR5064.tpKeys(k)
                        Try
                            ' The time index is the 1-based quotient of the key position by the
                            ' multiplier of the last target dimension; with dmkTgt(nrdTgt) = 100,
                            ' a position of 450 gives index 5.
                            Dim iTimeSrc As Integer = Math.Truncate((Wrk1.Second / dmkTgt(nrdTgt))) + 1I
                            Dim iTimeTgt As Integer
                            ' Time indexes missing from TimeLag, or with lag 0, have nothing to
                            ' shift and are skipped.
                            If Not TimeLag.ContainsKey(iTimeSrc) Then Continue For
                            iTimeTgt = TimeLag(iTimeSrc)
                            If iTimeTgt = 0 Then Continue For
                            ' The shifted time index must be selected for this source's time
                            ' dimension; with index 5 and lag 2, the flag at 7 is tested.
                            If CBool(DDeSelA(oDDv.time)(iTimeSrc + iTimeTgt)) = False Then Continue For
                            ' The lag in index steps is scaled by the same multiplier to move the
                            ' key: lag 2 with multiplier 100 turns position 450 into 650.
                            Dim TimeLagTOT = iTimeTgt * dmkTgt(nrdTgt)
                            If InstatH(Wrk1.Second + TimeLagTOT) AndAlso JarrModListTgt(Wrk1.First).InStatus Then
                                Dim wKey = New TypedPairFast(Of Integer, Double)(Wrk1.First, Wrk1.Second + TimeLagTOT)
                                ' An entry is created the first time any block reaches a key, so
                                ' later blocks write into the same list.
                                If Not BAR5064_GT1.ContainsKey(wKey) Then
                                    Dim oBArr0 = New List(Of BAR5dataType())
                                    ' Block i goes to list index i - 1, which is why iBlkPointer
                                    ' addresses the slot of block iBlkPointer + 1. Blocks without
                                    ' a DDv keep Nothing; the others get one element per target
                                    ' field, 0 to h_FLD_UB.
                                    For i As Short = 1 To oLay.BlockNr
                                        If oLay.Block(i).DDv = 0 Then
                                            oBArr0.Add(Nothing)
                                        Else
                                            Dim BAR5dataT() As BEng.BAR5dataType = New BAR5dataType(oDDvTgt.h_FLD_UB) {}
                                            oBArr0.Add(BAR5dataT)
                                        End If
                                    Next
                                    BAR5064_GT1.Add(wKey, oBArr0)
                                End If
                                ' Only this block's slot is replaced; slots that other blocks
                                ' filled for the same key are kept.
                                BAR5064_GT1(wKey)(iBlkPointer) = GT1_FillValsD(oDDv, oDDv.BAR5064(Wrk1))
                            End If
                        Catch ex As Exception
                        End Try

                    Next
                ' Same steps as the JCE branch, applied to the Decimal-keyed BAR5128 data.
                Case EngineBit.LGP
                    For k As Integer = 0 To oDDv.BAR5128.Count - 1
                        Dim Wrk1 = oDDv.BAR5128.tpKeys(k)
                        Try
                            Dim iTimeSrc As Integer = Math.Truncate(Wrk1.Second / dmkTgt(nrdTgt)) + 1D
                            Dim iTimeTgt As Integer
                            If Not TimeLag.ContainsKey(iTimeSrc) Then Continue For
                            iTimeTgt = TimeLag(iTimeSrc)
                            If iTimeTgt = 0 Then Continue For
                            If CBool(DDeSelA(oDDv.time)(iTimeSrc + iTimeTgt)) = False Then Continue For
                            ' The lag is negated here and then subtracted, so the key still moves
                            ' forward: lag 2 with multiplier 100 takes 450 to 650, as in the JCE
                            ' branch.
                            Dim TimeLagTOT = -iTimeTgt * dmkTgt(nrdTgt)
                            If InstatH(Wrk1.Second - TimeLagTOT) AndAlso JarrModListTgt(Wrk1.First).InStatus Then
                                ' The new key keeps the first part and takes the shifted position.
                                Dim wKey = New TypedPairFast(Of Integer, Decimal)(Wrk1.First, Wrk1.Second - TimeLagTOT)
                                If Not BAR5128_GT1.ContainsKey(wKey) Then
                                    Dim oBArr0 = New List(Of BAR5dataType())
                                    For i As Short = 1 To oLay.BlockNr
                                        If oLay.Block(i).DDv = 0 Then
                                            oBArr0.Add(Nothing)
                                        Else
                                            Dim BAR5dataT() As BEng.BAR5dataType = New BAR5dataType(oDDvTgt.h_FLD_UB) {}
                                            oBArr0.Add(BAR5dataT)
                                        End If
                                    Next
                                    BAR5128_GT1.Add(wKey, oBArr0)
                                End If
                                BAR5128_GT1(wKey)(iBlkPointer) = GT1_FillValsD(oDDv, oDDv.BAR5128(Wrk1))
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                ' Any other engine is filled per map by TEN_FillDo2, with one task for each map
                ' from 0 to MAPSnr0.
                Case Else
                    Dim ThreadsTEN(oDDv.oDtb.MAPSnr0) As Task
                    For i As Short = 0 To oDDv.oDtb.MAPSnr0
                        ThreadsTEN(i) = TEN_FillDo2(i, oDDv, iBlkPointer)
                        ' With ThreadsOneByOne, each task is awaited before the next one starts,
                        ' so maps run one after another. Otherwise all tasks start and are awaited
                        ' together below; either way the method returns only after every map is
                        ' done.
                        If ThreadsOneByOne Then ThreadsTEN(i).Wait()
                    Next
                    If Not ThreadsOneByOne Then Task.WaitAll(ThreadsTEN)
            End Select
        End Sub
        ''' <summary>
        ''' Works like GT1_FillDo2, but moves every key back by the fixed amount HsLag. The amount
        ''' is applied directly to the key position, without the TimeLag table or the time-selection
        ''' check.
        ''' </summary>
        Private Sub GT1_FillDo3(ByVal oDDv As DDvType, ByVal iBlkPointer As Short, ByVal HsLag As Decimal)
            Select Case oDDv.EngineBit
                Case EngineBit.JCE
                    For k As Integer = 0 To oDDv.BAR5064.Count - 1
                        Dim Wrk1 = oDDv.BAR5064.tpKeys(k)
                        ' A key is kept only when its shifted position passes InstatH and its
                        ' first part is active in JarrModListTgt; for example, HsLag 100 moves 450
                        ' to 350.
                        If InstatH(Wrk1.Second - HsLag) AndAlso JarrModListTgt(Wrk1.First).InStatus Then
                            Dim wKey = New TypedPairFast(Of Integer, Double)(Wrk1.First, Wrk1.Second - HsLag)
                            If Not BAR5064_GT1.ContainsKey(wKey) Then
                                Dim oBArr0 = New List(Of BAR5dataType())
                                For i As Short = 1 To oLay.BlockNr
                                    If oLay.Block(i).DDv = 0 Then
                                        oBArr0.Add(Nothing)
                                    Else
                                        Dim BAR5dataT() As BEng.BAR5dataType = New BAR5dataType(oDDvTgt.h_FLD_UB) {}
                                        oBArr0.Add(BAR5dataT)
                                    End If
                                Next
                                BAR5064_GT1.Add(wKey, oBArr0)
                            End If
                            ' Entry creation and per-block slots work as in GT1_FillDo2, so
                            ' entries made by either method share one list layout.
                            BAR5064_GT1(wKey)(iBlkPointer) = GT1_FillValsD(oDDv, oDDv.BAR5064(Wrk1))
                        End If
                    Next
                Case EngineBit.LGP
                    For k As Integer = 0 To oDDv.BAR5128.Count - 1
                        Dim Wrk1 = oDDv.BAR5128.tpKeys(k)
                        If InstatH(Wrk1.Second - HsLag) AndAlso JarrModListTgt(Wrk1.First).InStatus Then
                            Dim wKey = New TypedPairFast(Of Integer, Decimal)(Wrk1.First, Wrk1.Second - HsLag)
                            If Not BAR5128_GT1.ContainsKey(wKey) Then
                                Dim oBArr0 = New List(Of BAR5dataType())
                                For i As Short = 1 To oLay.BlockNr
                                    If oLay.Block(i).DDv = 0 Then
                                        oBArr0.Add(Nothing)
                                    Else
                                        Dim BAR5dataT() As BEng.BAR5dataType = New BAR5dataType(oDDvTgt.h_FLD_UB) {}
                                        oBArr0.Add(BAR5dataT)
                                    End If
                                Next
                                BAR5128_GT1.Add(wKey, oBArr0)
                            End If
                            BAR5128_GT1(wKey)(iBlkPointer) = GT1_FillValsD(oDDv, oDDv.BAR5128(Wrk1))
                        End If
                    Next
                ' Other engines go per map to TEN_FillDo3 tasks, run one by one or together as in
                ' GT1_FillDo2.
                Case Else
                    Dim ThreadsTEN(oDDv.oDtb.MAPSnr0) As Task
                    ' Assigning the Decimal lag to an Integer rounds it to the nearest whole
                    ' number, with halves going to even, so the TEN routines get a whole-number
                    ' lag.
                    Dim iHsLag As Integer = HsLag
                    For i As Short = 0 To oDDv.oDtb.MAPSnr0
                        ThreadsTEN(i) = TEN_FillDo3(i, oDDv, iBlkPointer, iHsLag)
                        If ThreadsOneByOne Then ThreadsTEN(i).Wait()
                    Next
                    If Not ThreadsOneByOne Then Task.WaitAll(ThreadsTEN)
            End Select
        End Sub
        ''' <summary>
        ''' Fills the slot of block iBlkPointer + 1 for every key already in the GT1 lookup and
        ''' every target field. It first decides where each source dimension takes its index from: a
        ''' fixed refer-to index, the same target dimension, or a target dimension reached through a
        ''' forward or reverse relation in oDtb.DDr.
        ''' </summary>
        Private Sub GT1_FillDo4(ByVal oLay As LayoutType, ByVal oDDv As DDvType, ByVal iBlkPointer As Short,
                                ByVal oDDvTrueDims As DDvTypeDims, ByVal HsLag As Decimal, ByVal TimeLagUse As Boolean)

            ' These are parallel per-source-dimension arrays indexed 1 to nrd. Bol marks a link to
            ' a target dimension; Ptr holds the target dimension number (0 for none); Rel holds
            ' the relation number (positive for forward, negative for reverse, 0 for direct); DDe
            ' is the dimension the index is looked up in; Off is the relation's offset.
            Dim RelsToTgtBol(oDDv.Dims.nrd) As Boolean
            Dim RelsToTgtPtr(oDDv.Dims.nrd) As Short
            Dim RelsToTgtRel(oDDv.Dims.nrd) As Short
            Dim RelsToTgtDDe(oDDv.Dims.nrd) As Short
            Dim RelsToTgtOff(oDDv.Dims.nrd) As Short
            ' Marks the target dimensions that some source dimension depends on; only these are
            ' stored when a key is decoded below.
            Dim vTgtIsRelated(oDDvTgt.Dims.nrd) As Boolean
            Dim ReferToBlk(oDDv.Dims.nrd) As Integer

            For iFld As Short = 1 To oDDv.Dims.nrd
                ' When the block refers to fixed members, a source dimension listed in Job_ReferTo
                ' takes that entry's Second as a constant index. The match uses the DDe from
                ' oDDvTrueDims rather than oDDv.Dims.
                If oLay.Block(iBlkPointer + 1).IsRefTo Then
                    If oLay.Block(iBlkPointer + 1).Job_ReferTo.ContainsKey(oDDvTrueDims.DDe(iFld)) Then
                        ReferToBlk(iFld) = oLay.Block(iBlkPointer + 1).Job_ReferTo(oDDvTrueDims.DDe(iFld)).Second
                    End If
                End If
                Dim Fnd1 As Boolean = False
                ' The tests run in a fixed order and the first match wins: negative marker, equal
                ' DDe, forward relation, reverse relation. A field that matches none keeps Ptr 0
                ' and later takes index 1.
                If Not Fnd1 Then
                    For iFldTgt As Short = 1 To oDDvTgt.Dims.nrd
                        ' A negative DDe marks a dimension that is not taken from the target. The
                        ' sign is cleared in oDDv.Dims itself, so the change persists into later
                        ' calls.
                        If oDDv.Dims.DDe(iFld) < 0 Then
                            oDDv.Dims.DDe(iFld) = Math.Abs(oDDv.Dims.DDe(iFld))
                            RelsToTgtBol(iFld) = False
                            RelsToTgtPtr(iFld) = 0
                            RelsToTgtRel(iFld) = 0
                            RelsToTgtDDe(iFld) = oDDv.Dims.DDe(iFld)
                            RelsToTgtOff(iFld) = 0
                            vTgtIsRelated(iFldTgt) = True
                            Fnd1 = True
                            Exit For
                        End If
                    Next
                End If
                If Not Fnd1 Then
                    For iFldTgt As Short = 1 To oDDvTgt.Dims.nrd
                        ' The same dimension exists on both sides, so the target index will be
                        ' copied unchanged, with relation and offset both 0.
                        If oDDv.Dims.DDe(iFld) = oDDvTgt.Dims.DDe(iFldTgt) Then
                            RelsToTgtBol(iFld) = True
                            RelsToTgtPtr(iFld) = iFldTgt
                            RelsToTgtRel(iFld) = 0
                            RelsToTgtDDe(iFld) = oDDv.Dims.DDe(iFld)
                            RelsToTgtOff(iFld) = 0
                            vTgtIsRelated(iFldTgt) = True
                            Fnd1 = True
                            Exit For
                        End If
                    Next
                End If
                If Not Fnd1 Then
                    For iFldTgt As Short = 1 To oDDvTgt.Dims.nrd
                        For idxRel As Short = 1 To oDtb.DDrNr
                            ' Forward relation: idxl is the source dimension header and idxm the
                            ' target's. The index is later resolved through the target dimension's
                            ' entity, using the relation's offset.
                            If oDtb.DDr(idxRel).idxl = oDDv.Dims.dmh(iFld) AndAlso oDtb.DDr(idxRel).idxm = oDDvTgt.Dims.dmh(iFldTgt) Then
                                RelsToTgtBol(iFld) = True
                                RelsToTgtPtr(iFld) = iFldTgt
                                RelsToTgtRel(iFld) = idxRel
                                RelsToTgtDDe(iFld) = oDDvTgt.Dims.DDe(iFldTgt)
                                RelsToTgtOff(iFld) = oDtb.DDr(idxRel).offs
                                vTgtIsRelated(iFldTgt) = True
                                Fnd1 = True
                                Exit For
                            End If
                        Next
                        ' Leaves the outer loop once the inner loop has matched, keeping the first
                        ' target dimension found.
                        If Fnd1 Then Exit For
                    Next
                End If
                If Not Fnd1 Then
                    For iFldTgt As Short = 1 To oDDvTgt.Dims.nrd
                        For idxRel As Short = 1 To oDtb.DDrNr
                            ' Reverse relation, stored with a negative relation number so it stays
                            ' distinct from a forward one.
                            If oDtb.DDr(idxRel).idxl = oDDvTgt.Dims.dmh(iFldTgt) AndAlso oDtb.DDr(idxRel).idxm = oDDv.Dims.dmh(iFld) Then
                                RelsToTgtBol(iFld) = True
                                RelsToTgtPtr(iFld) = iFldTgt
                                RelsToTgtRel(iFld) = -idxRel
                                RelsToTgtDDe(iFld) = oDDvTgt.Dims.DDe(iFldTgt)
                                RelsToTgtOff(iFld) = oDtb.DDr(idxRel).offs
                                vTgtIsRelated(iFldTgt) = True
                                Fnd1 = True
                                Exit For
                            End If
                        Next
                        If Fnd1 Then Exit For
                    Next
                End If
            Next

            ' vSidxTgt is one array reused for every key and field, which is why GT1_FillDo4do
            ' copies it rather than keeping a reference.
            Dim vSidxTgt() As Integer = New Integer(oDDvTgt.Dims.nrd) {}
            ' Fresh zeroed arrays replace the index vectors this block remembered from an earlier
            ' run.
            oLay.Block(iBlkPointer + 1).vSidxPre = New Integer(oDDv.Dims.nrd) {}
            oLay.Block(iBlkPointer + 1).vSidxTgtPre = New Integer(oDDvTgt.Dims.nrd) {}
            ' Targets in ten mode also get one cache value and one pair of index arrays per map, 0
            ' to MAPSnr0.
            If oDDvTgt.tenMode > 0 Then
                oLay.Block(iBlkPointer + 1).ThisValuePreTEN = New Double(oDtb.MAPSnr0) {}
                oLay.Block(iBlkPointer + 1).vSidxPreTEN = New Integer(oDtb.MAPSnr0)() {}
                oLay.Block(iBlkPointer + 1).vSidxTgtPreTEN = New Integer(oDtb.MAPSnr0)() {}
                For i As Short = 0 To oDtb.MAPSnr0
                    oLay.Block(iBlkPointer + 1).vSidxPreTEN(i) = New Integer(oDDv.Dims.nrd) {}
                    oLay.Block(iBlkPointer + 1).vSidxTgtPreTEN(i) = New Integer(oDDvTgt.Dims.nrd) {}
                Next
            End If

            ' The target's hash store is read from JAR5128 when its connected DDj entry runs on
            ' LGP, and from JAR5064 otherwise.
            Dim bTgtIsJArr As Boolean = oDDvTgt.CNJ > 0 AndAlso oDtb.DDj(oDDvTgt.CNJ).EngineBit = EngineBit.LGP
            Select Case oDDv.EngineBit
                Case EngineBit.JCE
                    If bTgtIsJArr Then
                        For Each Wrk1 In BAR5064_GT1.Keys
                            ' Each target field of the entry gets its own value, written to the
                            ' same position in this block's array.
                            For jFld As Short = 0 To oDDvTgt.h_FLD_UB
                                Dim Wrk2 = 0I
                                Dim ValWrk1 As Decimal
                                ' With a single key dimension, its index is computed directly:
                                ' first part 3, 4 fields per entry and field 2 give 3 * 4 + 2 + 1
                                ' = 15.
                                If nrjTgt = 1 Then
                                    Wrk2 = Wrk1.First * (oDDvTgt.h_FLD_NR) + jFld + 1
                                    vSidxTgt(1) = Wrk2
                                Else
                                    ' With several key dimensions, the zero-based field number
                                    ' looks up a hash in the target's store. A result of -1 means
                                    ' there is no hash, and the field's slot is left as it was.
                                    Wrk2 = Wrk1.First * (oDDvTgt.h_FLD_NR) + jFld
                                    Dim hshValeL1 = oDtb.DDj(oDDvTgt.CNJ).JAR5128.HshOf(Wrk2)
                                    If hshValeL1 = -1D Then Continue For
                                    Dim dmkWrk1 As Decimal = 0D
                                    ' The hash is split into 1-based indexes from the highest key
                                    ' dimension down. With dmkTgt(2) = 10, dmkTgt(1) = 1 and hash
                                    ' 37, dimension 2 gets trunc(37 / 10) + 1 = 4 and dimension 1
                                    ' gets trunc((37 - 30) / 1) + 1 = 8.
                                    For iFld As Short = nrjTgt To 1 Step -1
                                        If dmkWrk1 = 0D Then
                                            ValWrk1 = Math.Truncate(hshValeL1 / dmkTgt(iFld)) + 1D
                                            dmkWrk1 = dmkTgt(iFld)
                                        Else
                                            ValWrk1 = Math.Truncate(hshValeL1 / dmkWrk1)
                                            ValWrk1 = (hshValeL1 - (ValWrk1 * dmkWrk1))
                                            dmkWrk1 = dmkTgt(iFld)
                                            ValWrk1 = Math.Truncate(ValWrk1 / dmkWrk1) + 1D
                                        End If
                                        Wrk2 = ValWrk1
                                        ' Only indexes of dimensions some source dimension depends
                                        ' on are stored; the others keep their last value.
                                        If vTgtIsRelated(iFld) Then
                                            vSidxTgt(iFld) = Wrk2
                                        End If
                                    Next
                                End If
                                ' The remaining dimensions come from the key position in the same
                                ' way. With dmkTgt(3) = 100, dmkTgt(2) = 10 and position 450,
                                ' dimension 3 gets trunc(450 / 100) + 1 = 5 and dimension 2 gets
                                ' trunc(50 / 10) + 1 = 6.
                                For iFld As Short = nrdTgt To nrjTgt + 1S Step -1S
                                    If vTgtIsRelated(iFld) Then
                                        If iFld = nrdTgt Then
                                            ValWrk1 = Math.Truncate(Wrk1.Second / dmkTgt(iFld)) + 1
                                        Else
                                            ValWrk1 = Math.Truncate((Wrk1.Second - (Math.Truncate(Wrk1.Second / dmkTgt(iFld + 1)) * dmkTgt(iFld + 1))) / dmkTgt(iFld)) + 1
                                        End If
                                        vSidxTgt(iFld) = ValWrk1
                                    End If
                                Next
                                ' The shared array is passed as is; GT1_FillDo4do returns its
                                ' cached value when the index vector did not change since the
                                ' previous field or key.
                                BAR5064_GT1(Wrk1)(iBlkPointer)(jFld) = GT1_FillDo4do(oStm, iBlkPointer + 1S, oDDv, oDDvTgt.Dims.DDe, vSidxTgt,
                                                         RelsToTgtBol, RelsToTgtPtr, RelsToTgtRel, RelsToTgtDDe, RelsToTgtOff,
                                                                                     ReferToBlk, HsLag, TimeLagUse)
                            Next
                        Next
                    Else
                        ' Same decoding as above, using Double arithmetic and the JAR5064 store.
                        For Each Wrk1 In BAR5064_GT1.Keys
                            For jFld As Short = 0 To oDDvTgt.h_FLD_UB
                                Dim Wrk2 = 0I
                                Dim ValWrk1 As Double
                                If nrjTgt = 1 Then
                                    Wrk2 = Wrk1.First * (oDDvTgt.h_FLD_NR) + jFld + 1
                                    vSidxTgt(1) = Wrk2
                                Else
                                    Wrk2 = Wrk1.First * (oDDvTgt.h_FLD_NR) + jFld
                                    Dim hshValeL1 = oDtb.DDj(oDDvTgt.CNJ).JAR5064.HshOf(Wrk2)
                                    If hshValeL1 = -1 Then Continue For
                                    Dim dmkWrk1 As Double = 0.0
                                    For iFld As Short = nrjTgt To 1 Step -1
                                        If dmkWrk1 = 0.0 Then
                                            ValWrk1 = Math.Truncate(hshValeL1 / dmkTgt(iFld)) + 1
                                            dmkWrk1 = dmkTgt(iFld)
                                        Else
                                            ValWrk1 = Math.Truncate(hshValeL1 / dmkWrk1)
                                            ValWrk1 = (hshValeL1 - (ValWrk1 * dmkWrk1))
                                            dmkWrk1 = dmkTgt(iFld)
                                            ValWrk1 = Math.Truncate(ValWrk1 / dmkWrk1) + 1
                                        End If
                                        Wrk2 = ValWrk1
                                        If vTgtIsRelated(iFld) Then
                                            vSidxTgt(iFld) = Wrk2
                                        End If
                                    Next
                                End If
                                For iFld As Short = nrdTgt To nrjTgt + 1S Step -1S
                                    If vTgtIsRelated(iFld) Then
                                        If iFld = nrdTgt Then
                                            ValWrk1 = Math.Truncate(Wrk1.Second / dmkTgt(iFld)) + 1
                                        Else
                                            ValWrk1 = Math.Truncate((Wrk1.Second - (Math.Truncate(Wrk1.Second / dmkTgt(iFld + 1)) * dmkTgt(iFld + 1))) / dmkTgt(iFld)) + 1
                                        End If
                                        vSidxTgt(iFld) = ValWrk1
                                    End If
                                Next
                                BAR5064_GT1(Wrk1)(iBlkPointer)(jFld) = GT1_FillDo4do(oStm, iBlkPointer + 1S, oDDv, oDDvTgt.Dims.DDe, vSidxTgt,
                                                         RelsToTgtBol, RelsToTgtPtr, RelsToTgtRel, RelsToTgtDDe, RelsToTgtOff,
                                                                                     ReferToBlk, HsLag, TimeLagUse)
                            Next
                        Next
                    End If

                ' LGP sources walk BAR5128_GT1 with the same two variants of the decoding.
                Case EngineBit.LGP
                    If bTgtIsJArr Then
                        For Each Wrk1 In BAR5128_GT1.Keys
                            For jFld As Short = 0 To oDDvTgt.h_FLD_UB
                                Dim Wrk2 = 0I
                                Dim ValWrk1 As Decimal
                                If nrjTgt = 1 Then
                                    Wrk2 = Wrk1.First * (oDDvTgt.h_FLD_NR) + jFld + 1
                                    vSidxTgt(1) = Wrk2
                                Else
                                    Wrk2 = Wrk1.First * (oDDvTgt.h_FLD_NR) + jFld
                                    Dim hshValeL1 = oDtb.DDj(oDDvTgt.CNJ).JAR5128.HshOf(Wrk2)
                                    If hshValeL1 = -1D Then Continue For
                                    Dim dmkWrk1 As Decimal = 0D
                                    For iFld As Short = nrjTgt To 1 Step -1
                                        If dmkWrk1 = 0D Then
                                            ValWrk1 = Math.Truncate(hshValeL1 / dmkTgt(iFld)) + 1D
                                            dmkWrk1 = dmkTgt(iFld)
                                        Else
                                            ValWrk1 = Math.Truncate(hshValeL1 / dmkWrk1)
                                            ValWrk1 = (hshValeL1 - (ValWrk1 * dmkWrk1))
                                            dmkWrk1 = dmkTgt(iFld)
                                            ValWrk1 = Math.Truncate(ValWrk1 / dmkWrk1) + 1D
                                        End If
                                        Wrk2 = ValWrk1
                                        If vTgtIsRelated(iFld) Then
                                            vSidxTgt(iFld) = Wrk2
                                        End If
                                    Next
                                End If
                                For iFld As Short = nrdTgt To nrjTgt + 1S Step -1S
                                    If vTgtIsRelated(iFld) Then
                                        If iFld = nrdTgt Then
                                            ValWrk1 = Math.Truncate(Wrk1.Second / dmkTgt(iFld)) + 1D
                                        Else
                                            ValWrk1 = Math.Truncate((Wrk1.Second - (Math.Truncate(Wrk1.Second / dmkTgt(iFld + 1)) * dmkTgt(iFld + 1))) / dmkTgt(iFld)) + 1D
                                        End If
                                        vSidxTgt(iFld) = ValWrk1
                                    End If
                                Next
                                BAR5128_GT1(Wrk1)(iBlkPointer)(jFld) = GT1_FillDo4do(oStm, iBlkPointer + 1S, oDDv, oDDvTgt.Dims.DDe, vSidxTgt,
                                                         RelsToTgtBol, RelsToTgtPtr, RelsToTgtRel, RelsToTgtDDe, RelsToTgtOff,
                                                                                     ReferToBlk, HsLag, TimeLagUse)
                            Next
                        Next
                    Else
                        For Each Wrk1 In BAR5128_GT1.Keys
                            For jFld As Short = 0 To oDDvTgt.h_FLD_UB
                                Dim Wrk2 = 0I
                                Dim ValWrk1 As Double
                                If nrjTgt = 1 Then
                                    Wrk2 = Wrk1.First * (oDDvTgt.h_FLD_NR) + jFld + 1
                                    vSidxTgt(1) = Wrk2
                                Else
                                    Wrk2 = Wrk1.First * (oDDvTgt.h_FLD_NR) + jFld
                                    Dim hshValeL1 = oDtb.DDj(oDDvTgt.CNJ).JAR5064.HshOf(Wrk2)
                                    If hshValeL1 = -1 Then Continue For
                                    Dim dmkWrk1 As Double = 0.0
                                    For iFld As Short = nrjTgt To 1 Step -1
                                        If dmkWrk1 = 0.0 Then
                                            ValWrk1 = Math.Truncate(hshValeL1 / dmkTgt(iFld)) + 1
                                            dmkWrk1 = dmkTgt(iFld)
                                        Else
                                            ValWrk1 = Math.Truncate(hshValeL1 / dmkWrk1)
                                            ValWrk1 = (hshValeL1 - (ValWrk1 * dmkWrk1))
                                            dmkWrk1 = dmkTgt(iFld)
                                            ValWrk1 = Math.Truncate(ValWrk1 / dmkWrk1) + 1
                                        End If
                                        Wrk2 = ValWrk1
                                        If vTgtIsRelated(iFld) Then
                                            vSidxTgt(iFld) = Wrk2
                                        End If
                                    Next
                                End If
                                For iFld As Short = nrdTgt To nrjTgt + 1S Step -1S
                                    If vTgtIsRelated(iFld) Then
                                        If iFld = nrdTgt Then
                                            ValWrk1 = Math.Truncate(Wrk1.Second / dmkTgt(iFld)) + 1D
                                        Else
                                            ValWrk1 = Math.Truncate((Wrk1.Second - (Math.Truncate(Wrk1.Second / dmkTgt(iFld + 1)) * dmkTgt(iFld + 1))) / dmkTgt(iFld)) + 1D
                                        End If
                                        vSidxTgt(iFld) = ValWrk1
                                    End If
                                Next
                                BAR5128_GT1(Wrk1)(iBlkPointer)(jFld) = GT1_FillDo4do(oStm, iBlkPointer + 1S, oDDv, oDDvTgt.Dims.DDe, vSidxTgt,
                                                         RelsToTgtBol, RelsToTgtPtr, RelsToTgtRel, RelsToTgtDDe, RelsToTgtOff,
                                                                                     ReferToBlk, HsLag, TimeLagUse)
                            Next
                        Next
                    End If
                ' Other engines are filled map by map through TEN_FillDo4iMap, one call after
                ' another, using the same link arrays.
                Case Else
                    For i As Short = 0 To oDDv.oDtb.MAPSnr0
                        TEN_FillDo4iMap(i, oStm, iBlkPointer, oDDv, oDDvTgt.Dims.DDe, vSidxTgt, vTgtIsRelated,
                                         RelsToTgtBol, RelsToTgtPtr, RelsToTgtRel, RelsToTgtDDe, RelsToTgtOff,
                                                                 ReferToBlk, HsLag, TimeLagUse)
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' Returns the value for one target index vector of block iBlk. Two caches on the block
        ''' avoid repeated work: the last target vector with its value, and the last source vector
        ''' with its value, since several target vectors can lead to the same source vector. An
        ''' empty BAR5dataType is returned when a relation finds nothing or the time index has no
        ''' usable lag.
        ''' </summary>
        Private Function GT1_FillDo4do(ByVal oStm As oStmType, ByVal iBlk As Short, ByVal oDDv As DDvType,
                           ByVal DDeTgt() As Short, ByVal vSidxTgt() As Integer,
                           ByVal RelsToTgtBol() As Boolean, ByVal RelsToTgtPtr() As Short,
                           ByVal RelsToTgtRel() As Short, ByVal RelsToTgtDDe() As Short, ByVal RelsToTgtOff() As Short,
                           ByVal ReferToBlk() As Integer, ByVal HsLag As Decimal, ByVal TimeLagUse As Boolean) As BAR5dataType
            Dim vSidx1(oDDv.Dims.nrd) As Integer
            Dim BAR5dataT1 As New BAR5dataType
            ' An unchanged target vector returns the previous result without any lookup. Otherwise
            ' the vector is copied into vSidxTgtPre, because the caller keeps changing the same
            ' array.
            If vSidxTgt.SequenceEqual(oLay.Block(iBlk).vSidxTgtPre) Then
                Return oStm.oLay.Block(iBlk).ThisValueTypedPre_GT1
            End If
            'Fill Refer TO
            Z_Common.MyCopyMemory(Of Integer)(oLay.Block(iBlk).vSidxTgtPre, 0, vSidxTgt, 0, vSidxTgt.Length)
            For iFld As Short = 1 To oDDv.Dims.nrd
                ' A nonzero refer-to index takes precedence over every target link.
                If ReferToBlk(iFld) Then
                    vSidx1(iFld) = ReferToBlk(iFld)
                    Continue For
                End If
                ' Dimensions with no target link, whether unmatched or marked negative, are read
                ' at index 1.
                If RelsToTgtPtr(iFld) = 0 Then
                    vSidx1(iFld) = 1
                    Continue For
                End If
                If RelsToTgtBol(iFld) Then
                    If RelsToTgtRel(iFld) = 0 Then
                        ' Direct link: the source index is the target index of the linked
                        ' dimension.
                        vSidx1(iFld) = vSidxTgt(RelsToTgtPtr(iFld))
                    Else
                        ' Through a relation, the target index is sought in the entity of
                        ' RelsToTgtDDe, then the related index at the stored offset is read.
                        ' Forward and reverse links take the same path here.
                        oDtb.ENT(RelsToTgtDDe(iFld)).BIdxSeek(oStm, vSidxTgt(RelsToTgtPtr(iFld)))
                        ' With no match, the partly built vector is cached with an empty value and
                        ' that empty value is returned, so a repeat of this target vector also
                        ' yields empty.
                        If oStm.SessionDTB.oEnt(RelsToTgtDDe(iFld)).NoMatch Then
                            oStm.oLay.Block(iBlk).vSidxPre = vSidx1
                            oStm.oLay.Block(iBlk).ThisValueTypedPre_GT1 = BAR5dataT1
                            Return BAR5dataT1
                        End If
                        vSidx1(iFld) = oDtb.ENT(RelsToTgtDDe(iFld)).B_RelMoreGet(oStm, RelsToTgtOff(iFld))
                        ' A related index of 0 is handled like no match.
                        If vSidx1(iFld) = 0 Then
                            oStm.oLay.Block(iBlk).vSidxPre = vSidx1
                            oStm.oLay.Block(iBlk).ThisValueTypedPre_GT1 = BAR5dataT1
                            Return BAR5dataT1
                        End If
                    End If
                End If
            Next

            ' With TimeLagUse, the HsLag argument is ignored and replaced by the lag TimeLag gives
            ' for the time index, which is taken from the last source dimension.
            If TimeLagUse Then
                HsLag = 0D
                Dim bDataNoProcess As Boolean = False
                Dim iTime As Long = vSidx1(oDDv.Dims.nrd)
                If Not TimeLag.ContainsKey(iTime) Then
                    bDataNoProcess = True
                ElseIf TimeLag(iTime) = 0 Then
                    bDataNoProcess = True
                End If
                ' A time index without a lag, or with lag 0, yields an empty value, cached the
                ' same way as the no-match cases.
                If bDataNoProcess = True Then
                    oStm.oLay.Block(iBlk).vSidxPre = vSidx1
                    oStm.oLay.Block(iBlk).ThisValueTypedPre_GT1 = BAR5dataT1
                    Return BAR5dataT1
                Else
                    ' A lag of 2 gives -2, so time index 5 becomes 3.
                    HsLag = -TimeLag(iTime)
                End If
            End If
            ' The lag is added to the index of the last (time) dimension; assigning the sum back
            ' into the Integer element rounds a fractional HsLag.
            If HsLag <> 0D Then
                vSidx1(oDDv.Dims.nrd) += HsLag
            End If
            ' The store is read only when the source vector differs from the last one fetched for
            ' this block; otherwise the cached value stands.
            If vSidx1.SequenceEqual(oStm.oLay.Block(iBlk).vSidxPre) = False Then
                oStm.oLay.Block(iBlk).vSidxPre = vSidx1
                oStm.oLay.Block(iBlk).ThisValueTypedPre_GT1 = Lay_Rga4.GetValueFromSidxesSTD_GT1(oDtb, oDDv, vSidx1)
            End If
            ' Returns from the block cache, which after the branch above holds the value for
            ' vSidx1.
            Return oStm.oLay.Block(iBlk).ThisValueTypedPre_GT1
        End Function

    End Class

End Module
