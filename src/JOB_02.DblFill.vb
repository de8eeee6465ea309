' Copies source-variable values into per-key, per-block buffers of the layout, shifting each
' source's time key by the block's lag. Fill_BackCompatible and DBL_Fill walk the layout blocks
' and work out a period shift for each one from its function, pyear flag and offset. They route it
' to DBL_FillDo1 (no shift), DBL_FillDo2 (a lag per period from TimeLag) or DBL_FillDo3 (one fixed
' shift), and DBL_Fill also sends QDR and RFT_TBY blocks to DBL_FillDo4. Each FillDo routine picks
' its storage by EngineBit: Decimal-keyed BAR5128, Double-keyed BAR5064, or one task per map for
' any other engine. Source variables other than the job target are read under a shared reader
' count tied to SLK_WRITING and SLK_READING.
Imports BoardSharedStructures
Imports BoardUtilities

Partial Public Module JOB_02

#Region "JLayClass"

    Partial Public NotInheritable Class JLayClass
        'DbManagementStructures

        'Layout

        'variabili deserialized from oStm 
        '__________________________________________

        Public Sub Fill_BackCompatible(ByVal oStm As COMMON_TYPES_NET.oStmType)
            ' Older fill path: every block with a DDv goes through this single pass, with no
            ' QDR/RFT_TBY split, no virtual-block handling and no tenMode check.
            Dim I As Short
            Dim oDDv As TYPES_DB.DDvType
            Dim j As Integer
            Dim nrPyear As Integer
            ' Counts the time functions that asked for the E form on a Compliant time entity; a
            ' nonzero count routes the block to DBL_FillDo2.
            Dim aFuncE As Short

            ' Blocks are 1-based, but the slot passed down is i - 1, matching the zero-based lists
            ' that the FillDo routines build with one entry per block.
            For i = 1 To oLay.BlockNr
                If oLay.Block(i).DDv > 0 Then
                    ' The source variable is looked up in the database by the block's DDv index;
                    ' DBL_Fill uses the oDDv object stored on the block instead.
                    oDDv = oDtb.DDv(oLay.Block(i).DDv)
                    Try
                        ' The job's target variable is neither waited on nor counted as a reader;
                        ' any other source first blocks on SLK_WRITING (unless the layout is
                        ' saving entries) and then joins the reader count.
                        If oDDv.iDDv <> oStm.SessionDTB.oJob.JOBtargetDDv Then
                            If Not oLay.EntrySaving Then
                                oDDv.SLK_WRITING.WaitOne()
                            End If
                            ' Resetting SLK_READING and raising the counter under SLK_DDV_COUNTERS
                            ' keep SLK_READING unsignalled while a reader is active; the Finally
                            ' clause undoes both.
                            SyncLock oDDv.SLK_DDV_COUNTERS
                                oDDv.SLK_READING.Reset()
                                oDDv.SLK_READING_COUNTER += 1
                            End SyncLock
                        End If

                        ' j is the shift in periods: L subtracts 1, E subtracts nrPyear, a nonzero
                        ' pyear subtracts nrPyear again, and the block offset is added last.
                        ' Example: BlockFunction 2, nrPyear 12, pyear 0, offset 0 gives j = -12.
                        j = 0
                        aFuncE = 0
                        nrPyear = oDDv.nrPyear
                        Select Case oLay.Block(i).BlockFunction
                            Case 1
                                j -= 1
                            Case 2
                                j -= nrPyear
                                ' On a Compliant custom time entity the E shift is not used as a
                                ' fixed distance; aFuncE sends the block to DBL_FillDo2, which
                                ' takes each period's lag from TimeLag.
                                If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then
                                    aFuncE = 1
                                End If
                        End Select

                        If oLay.Block(i).pyear <> 0 Then
                            j -= nrPyear
                            If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then
                                aFuncE += 1
                            End If
                        End If
                        j += oLay.Block(i).offset

                        ' Order matters: a zero total shift goes to DBL_FillDo1 even when aFuncE
                        ' is set, e.g. BlockFunction 2 with nrPyear 12 and offset 12.
                        If j = 0 Then
                            'current time context
                            Me.DBL_FillDo1(oDDv, CShort(i - 1))
                        ElseIf aFuncE > 0 Then
                            'E case of L/E aggregation
                            Me.DBL_FillDo2(oDDv, CShort(i - 1))
                        Else
                            ' The period shift becomes a key shift when multiplied by the target's
                            ' dmk at nrdTgt, so j = -1 with dmk 100 passes -100 and every key
                            ' moves forward by 100.
                            Me.DBL_FillDo3(oDDv, CShort(i - 1), j * oDDv.Dims.dmk(nrdTgt))
                        End If
                    Finally
                        If oDDv.iDDv <> oStm.SessionDTB.oJob.JOBtargetDDv Then
                            SyncLock oDDv.SLK_DDV_COUNTERS
                                ' Finally also runs when an exception came before the counter was
                                ' raised, so the decrement is clamped at zero; SLK_READING is set
                                ' again only when the last reader leaves.
                                oDDv.SLK_READING_COUNTER = Math.Max(0, oDDv.SLK_READING_COUNTER - 1)
                                If oDDv.SLK_READING_COUNTER = 0 Then
                                    oDDv.SLK_READING.Set()
                                End If
                            End SyncLock
                        End If
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Main fill: the first pass handles ordinary blocks like Fill_BackCompatible, with the
        ''' differences noted below; the second pass hands blocks flagged Job_QDR_Needed or
        ''' Job_RFT_TBY to DBL_FillDo4.
        ''' </summary>
        Public Sub DBL_Fill(ByVal oStm As COMMON_TYPES_NET.oStmType)
            Dim I As Short
            Dim oDDv As TYPES_DB.DDvType
            Dim j As Integer
            Dim nrPyear As Integer
            Dim aFuncE As Short
            Dim bTime As Boolean

            For i = 1 To oLay.BlockNr
                ' Blocks needing QDR or RFT_TBY are skipped here and handled only in the second
                ' loop.
                If oLay.Block(i).DDv > 0 AndAlso
                       Not oLay.Block(i).Job_QDR_Needed AndAlso
                       Not oLay.Block(i).Job_RFT_TBY Then

                    oDDv = oLay.Block(i).oDDv

                    'First do check and lock for data request DDS dataMart
                    Try
                        ' Besides the job target variable, virtual blocks also take no reader
                        ' lock.
                        If Not oLay.Block(i).IsVirtual AndAlso oDDv.iDDv <> oStm.SessionDTB.oJob.JOBtargetDDv Then
                            If Not oLay.EntrySaving Then oDDv.SLK_WRITING.WaitOne()
                            SyncLock oDDv.SLK_DDV_COUNTERS
                                oDDv.SLK_READING.Reset()
                                oDDv.SLK_READING_COUNTER += 1
                            End SyncLock
                        End If

                        j = 0
                        aFuncE = 0
                        bTime = True
                        ' A virtual block gets a time shift only when IsVirtualTime is set;
                        ' otherwise j stays 0 and it is filled as current time through
                        ' DBL_FillDo1.
                        If oLay.Block(i).IsVirtual Then bTime = oLay.Block(i).IsVirtualTime

                        If bTime Then
                            nrPyear = oDDv.nrPyear
                            Select Case oLay.Block(i).BlockFunction
                                Case 1
                                    j -= 1
                                Case 2
                                    j -= nrPyear
                                    If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then
                                        aFuncE = 1
                                    End If
                            End Select

                            If oLay.Block(i).pyear <> 0 Then
                                j -= nrPyear
                                If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then
                                    aFuncE += 1
                                End If
                            End If

                            j += oLay.Block(i).offset
                        End If

                        If j = 0 Then
                            'current time context
                            Me.DBL_FillDo1(oDDv, CShort(i - 1))
                        ElseIf aFuncE > 0 Then
                            'e case of L/E
                            Me.DBL_FillDo2(oDDv, CShort(i - 1))
                        Else
                            ' When tenMode is 0 the shift is scaled to key units with dmk at
                            ' nrdTgt; otherwise DBL_FillDo3 receives the raw period count, e.g.
                            ' -12 rather than -12 * dmk.
                            If oDDv.tenMode = 0 Then j = CInt(j * oDDv.Dims.dmk(nrdTgt))
                            Me.DBL_FillDo3(oDDv, CShort(i - 1), j)
                        End If
                    Finally
                        If Not oLay.Block(i).IsVirtual AndAlso oDDv.iDDv <> oStm.SessionDTB.oJob.JOBtargetDDv Then
                            SyncLock oDDv.SLK_DDV_COUNTERS
                                oDDv.SLK_READING_COUNTER = Math.Max(0, oDDv.SLK_READING_COUNTER - 1)
                                If oDDv.SLK_READING_COUNTER = 0 Then oDDv.SLK_READING.Set()
                            End SyncLock
                        End If
                    End Try
                End If
            Next i

            'contesto QDR
            Dim Rsc As Short
            Dim iD As Short
            Dim oDDVty As TYPES_DB.DDvType
            Dim oDims As TYPES_DB.DDvTypeDims
            Dim HsLag As Decimal
            Dim nrPyear1 As Integer
            Dim errorC As Short
            Dim bFuncE As Boolean

            ' Second pass: it visits every block with a DDv, but only QDR/RFT_TBY blocks are
            ' filled; the Finally clause runs for all of them.
            For Rsc = 1 To oLay.BlockNr
                If oLay.Block(Rsc).DDv > 0 Then
                    '-------------inizio blocco variabili-------------
                    oDDVty = oLay.Block(Rsc).oDDv
                    '-------------inizio blocco Index-------------
                    Try
                        If oLay.Block(Rsc).Job_QDR_Needed OrElse oLay.Block(Rsc).Job_RFT_TBY Then
                            ' oDims comes from the database entry for the block's DDv, while the
                            ' shift below is read from the dims of the block's own oDDv.
                            oDims = oDtb.DDv(oLay.Block(Rsc).DDv).Dims
                            j = 0
                            errorC = 0
                            HsLag = 0
                            bFuncE = False
                            ' Virtual blocks keep HsLag 0 and bFuncE False, so DBL_FillDo4 fills
                            ' them with no time shift.
                            If Not oLay.Block(Rsc).IsVirtual Then
                                ' The shift is computed only when the last dimension's DDe entry
                                ' is at most 10; otherwise j stays 0 and the block is passed with
                                ' no shift.
                                If oDDVty.Dims.DDe(oDDVty.Dims.nrd) <= 10 Then
                                    nrPyear1 = oDDVty.nrPyear
                                    Select Case oLay.Block(Rsc).BlockFunction
                                        Case 1 'L
                                            j -= 1
                                        Case 2 'E
                                            j -= nrPyear1
                                            If oStm.oDtb.DDe(oDDVty.time).CustomTimeEntity.Compliant Then
                                                errorC = 1
                                            End If
                                    End Select
                                    If oLay.Block(Rsc).pyear <> 0 Then
                                        j -= nrPyear1
                                        If oStm.oDtb.DDe(oDDVty.time).CustomTimeEntity.Compliant Then
                                            errorC += 1
                                        End If
                                    End If
                                    j += oLay.Block(Rsc).offset
                                End If

                                ' Same three-way choice as the first pass, expressed as arguments:
                                ' no shift, the E form through bFuncE, or a key shift scaled by
                                ' dmk of this variable's own last dimension rather than nrdTgt.
                                ' Example: j = -1 with dmk 50 gives HsLag -50.
                                If j = 0 Then
                                    HsLag = 0
                                    bFuncE = False
                                ElseIf errorC > 0 Then
                                    HsLag = 0
                                    bFuncE = True
                                Else
                                    HsLag = j * oDDVty.Dims.dmk(oDDVty.Dims.nrd)
                                    bFuncE = False
                                End If
                            End If
                            ' DBL_FillDo4 also receives the layout object and the database-side
                            ' dims, and the zero-based block slot.
                            Me.DBL_FillDo4(oLay, oDDVty, CShort(Rsc - 1), oDims, HsLag, bFuncE)
                        End If
                    Finally
                        ' Every DDe entry of the block's dims is forced back to its absolute
                        ' value, whether or not the block was filled and even when the fill threw.
                        For iD = 1 To oDDVty.Dims.nrd
                            oDDVty.Dims.DDe(iD) = Math.Abs(oDDVty.Dims.DDe(iD))
                        Next
                    End Try
                End If
            Next Rsc

        End Sub

        'TenGrids
        Private Sub DBL_FillDo1(ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short)
            ' Current-time fill: each source key keeps its time part, so values land on the same
            ' key in the layout buffers.
            Dim k As TypedPairFast(Of Integer, Decimal)
            Dim Values As List(Of Double())
            Dim aVals() As Double
            Dim k5 As TypedPairFast(Of Integer, Double)
            Dim Valuesh As List(Of Double())
            Dim aValsh() As Double

            Select Case oDDv.EngineBit
                Case 2
                    For Rsc As Integer = 0 To oDDv.BAR5128.Count - 1
                        k = oDDv.BAR5128.tpKeys(Rsc)
                        ' A key is copied only when its time part passes InstatH and its first
                        ' part is in status in JarrModListTgt.
                        If Me.InstatH(k.Second) AndAlso Me.JarrModListTgt(k.First).InStatus Then
                            ' The first block to reach a key creates its list with one slot per
                            ' layout block: Nothing for blocks without a DDv, a zeroed array of
                            ' h_FLD_UB + 1 values otherwise, so later blocks can write by index.
                            If Not Me.BAR5128_DBL.ContainsKey(k) Then
                                Values = New List(Of Double())
                                For i As Short = 1 To oLay.BlockNr
                                    If oLay.Block(i).DDv = 0 Then
                                        Values.Add(Nothing)
                                    Else
                                        aVals = New Double(Me.oDDvTgt.h_FLD_UB) {}
                                        Values.Add(aVals)
                                    End If
                                Next i
                                Me.BAR5128_DBL.Add(k, Values)
                            End If
                            ' The block's slot is replaced by the array returned from
                            ' DBL_FillValsD rather than filled in place.
                            Me.BAR5128_DBL(k)(iBlkPointer) = DBL_FillValsD(oDDv, oDDv.BAR5128.Item(k))
                        End If
                    Next Rsc
                Case 1
                    'Versione QDR Spalmata 20170418 BEG
                    For Rsc5 As Integer = 0 To oDDv.BAR5064.Count - 1
                        k5 = oDDv.BAR5064.tpKeys(Rsc5)
                        If Me.InstatH(k5.Second) AndAlso Me.JarrModListTgt(k5.First).InStatus Then
                            If Not Me.BAR5064_DBL.ContainsKey(k5) Then
                                Valuesh = New List(Of Double())
                                For i As Short = 1 To oLay.BlockNr
                                    If oLay.Block(i).DDv = 0 Then
                                        Valuesh.Add(Nothing)
                                    Else
                                        aValsh = New Double(Me.oDDvTgt.h_FLD_UB) {}
                                        Valuesh.Add(aValsh)
                                    End If
                                Next i
                                Me.BAR5064_DBL.Add(k5, Valuesh)
                            End If
                            ' Same pattern as the EngineBit 2 branch, on the Double-keyed BAR5064
                            ' map and its BAR5064_DBL buffers.
                            Me.BAR5064_DBL(k5)(iBlkPointer) = DBL_FillValsD(oDDv, oDDv.BAR5064.Item(k5))
                        End If
                    Next Rsc5
                    'Versione QDR Spalmata 20170418 END
                Case Else
                    'Name as Engine (TEN)
                    Dim tsk(oDDv.oDtb.MAPSnr0) As Threading.Tasks.Task
                    ' One task per map from 0 to MAPSnr0; with ThreadsOneByOne each is awaited as
                    ' soon as it starts, otherwise all run together and are awaited at the end, so
                    ' the method returns only after every map is filled.
                    For j As Short = 0 To oDDv.oDtb.MAPSnr0
                        tsk(j) = TEN_FillDo1(j, oDDv, iBlkPointer)
                        If COMMON_TYPES_NET.ThreadsOneByOne Then tsk(j).Wait()
                    Next j
                    If Not COMMON_TYPES_NET.ThreadsOneByOne Then Threading.Tasks.Task.WaitAll(tsk)
            End Select
        End Sub
        ''' <summary>
        ''' E-form fill: instead of one fixed shift, each key's period looks up its own lag in
        ''' TimeLag, and the value is stored under the key moved by that many periods.
        ''' </summary>
        Private Sub DBL_FillDo2(ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short)
            Dim HsLag As Decimal
            Dim iLag As Integer
            Dim Rsc As Integer
            Dim HsN As Integer
            Dim k As TypedPairFast(Of Integer, Decimal)
            Dim kLag As TypedPairFast(Of Integer, Decimal)
            Dim Values As List(Of Double())
            Dim aVals() As Double
            Dim ex As Exception
            Dim k5 As TypedPairFast(Of Integer, Double)
            Dim k5Lag As TypedPairFast(Of Integer, Double)
            Dim hsN5 As Integer
            Dim Rsc5 As Integer
            Dim Valuesh As List(Of Double())
            Dim aValsh() As Double
            Dim exH As Exception
            Select Case oDDv.EngineBit
                Case 2
                    For Rsc = 0 To oDDv.BAR5128.Count - 1
                        k = oDDv.BAR5128.tpKeys(Rsc)
                        ' Any exception for a key, including a failed lookup at HsN + iLag, is
                        ' caught and only that key is dropped; the loop goes on.
                        Try
                            ' HsN is the key's 1-based period: a time part of 250 with dmkTgt 100
                            ' gives Truncate(2.5) + 1 = 3.
                            HsN = CInt(Math.Truncate(k.Second / dmkTgt(nrdTgt)) + 1)
                            ' Keys whose period has no TimeLag entry, a zero lag, or a zero
                            ' DDeSelA entry at the lagged period are skipped; Continue For inside
                            ' Try moves on to the next key.
                            If Me.TimeLag.ContainsKey(HsN) Then
                                iLag = Me.TimeLag.Item(HsN)
                                If iLag = 0 Then Continue For
                                If Me.DDeSelA(oDDv.time)(HsN + iLag) = 0 Then Continue For
                                ' HsLag is the negated lag in key units, so k.Second - HsLag moves
                                ' the key by iLag periods: time 1250 (period 13, dmkTgt 100) with
                                ' iLag -12 lands on time 50.
                                HsLag = -iLag * dmkTgt(nrdTgt)
                                If Me.InstatH(k.Second - HsLag) AndAlso Me.JarrModListTgt(k.First).InStatus Then
                                    kLag = New TypedPairFast(Of Integer, Decimal)(k.First, k.Second - HsLag)
                                    If Not Me.BAR5128_DBL.ContainsKey(kLag) Then
                                        Values = New List(Of Double())
                                        For i As Short = 1 To oLay.BlockNr
                                            If oLay.Block(i).DDv = 0 Then
                                                Values.Add(Nothing)
                                            Else
                                                aVals = New Double(Me.oDDvTgt.h_FLD_UB) {}
                                                Values.Add(aVals)
                                            End If
                                        Next i
                                        Me.BAR5128_DBL.Add(kLag, Values)
                                    End If
                                    Me.BAR5128_DBL(kLag)(iBlkPointer) = DBL_FillValsD(oDDv, oDDv.BAR5128.Item(k))
                                End If
                            End If
                        Catch ex
                        End Try
                    Next Rsc
                Case 1
                    'Versione QDR Spalmata 20170418 BEG
                    For Rsc5 = 0 To oDDv.BAR5064.Count - 1
                        k5 = oDDv.BAR5064.tpKeys(Rsc5)
                        Try
                            hsN5 = CInt(Math.Truncate(k5.Second / dmkTgt(nrdTgt)) + 1)
                            If Me.TimeLag.ContainsKey(hsN5) Then
                                iLag = Me.TimeLag.Item(hsN5)
                                If iLag = 0 Then Continue For
                                If Me.DDeSelA(oDDv.time)(hsN5 + iLag) = 0 Then Continue For
                                ' This branch keeps HsLag positive and adds it, which gives the
                                ' same destination key as the EngineBit 2 branch.
                                HsLag = iLag * dmkTgt(nrdTgt)
                                If Me.InstatH(k5.Second + HsLag) AndAlso Me.JarrModListTgt(k5.First).InStatus Then
                                    '--------
                                    k5Lag = New TypedPairFast(Of Integer, Double)(k5.First, k5.Second + HsLag)
                                    If Not Me.BAR5064_DBL.ContainsKey(k5Lag) Then
                                        Valuesh = New List(Of Double())
                                        For i As Short = 1 To oLay.BlockNr
                                            If oLay.Block(i).DDv = 0 Then
                                                Valuesh.Add(Nothing)
                                            Else
                                                aValsh = New Double(Me.oDDvTgt.h_FLD_UB) {}
                                                Valuesh.Add(aValsh)
                                            End If
                                        Next i
                                        Me.BAR5064_DBL.Add(k5Lag, Valuesh)
                                    End If
                                    Me.BAR5064_DBL(k5Lag)(iBlkPointer) = DBL_FillValsD(oDDv, oDDv.BAR5064.Item(k5))
                                End If
                            End If
                        Catch exH
                        End Try
                    Next Rsc5
                    'Versione QDR Spalmata 20170418 END
                Case Else
                    'Solo nei casi con aggregazione su L e E simultanei
                    Dim tskE(oDDv.oDtb.MAPSnr0) As Threading.Tasks.Task
                    For el As Short = 0 To oDDv.oDtb.MAPSnr0
                        ' Same per-map task pattern as DBL_FillDo1, through TEN_FillDo2.
                        tskE(el) = TEN_FillDo2(el, oDDv, iBlkPointer)
                        If COMMON_TYPES_NET.ThreadsOneByOne Then tskE(el).Wait()
                    Next el
                    If Not COMMON_TYPES_NET.ThreadsOneByOne Then Threading.Tasks.Task.WaitAll(tskE)
            End Select
        End Sub
        ''' <summary>
        ''' Fixed-shift fill: every in-status key is stored under its time part minus HsLag, so the
        ''' negative HsLag the callers pass for earlier periods moves values forward. Example: HsLag
        ''' -100 stores time 300 under 400.
        ''' </summary>
        Private Sub DBL_FillDo3(ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short, ByVal HsLag As Decimal)
            Dim k As TypedPairFast(Of Integer, Decimal)
            Dim kLag As TypedPairFast(Of Integer, Decimal)
            Dim k5 As TypedPairFast(Of Integer, Double)
            Dim k5Lag As TypedPairFast(Of Integer, Double)
            Select Case oDDv.EngineBit
                Case 2
                    Dim Values As List(Of Double())
                    Dim aVals() As Double
                    For Rsc As Integer = 0 To oDDv.BAR5128.Count - 1
                        k = oDDv.BAR5128.tpKeys(Rsc)
                        ' InstatH is tested on the shifted time, so values whose destination falls
                        ' outside it are dropped.
                        If Me.InstatH(k.Second - HsLag) AndAlso Me.JarrModListTgt(k.First).InStatus Then
                            kLag = New TypedPairFast(Of Integer, Decimal)(k.First, k.Second - HsLag)
                            If Not Me.BAR5128_DBL.ContainsKey(kLag) Then
                                Values = New List(Of Double())
                                For i As Short = 1 To oLay.BlockNr
                                    If oLay.Block(i).DDv = 0 Then
                                        Values.Add(Nothing)
                                    Else
                                        aVals = New Double(Me.oDDvTgt.h_FLD_UB) {}
                                        Values.Add(aVals)
                                    End If
                                Next i
                                Me.BAR5128_DBL.Add(kLag, Values)
                            End If
                            Me.BAR5128_DBL(kLag)(iBlkPointer) = DBL_FillValsD(oDDv, oDDv.BAR5128.Item(k))
                        End If
                    Next Rsc
                Case 1
                    Dim Valuesh As List(Of Double())
                    Dim aValsh() As Double
                    For ijk As Integer = 0 To oDDv.BAR5064.Count - 1
                        k5 = oDDv.BAR5064.tpKeys(ijk)
                        If Me.InstatH(k5.Second - HsLag) AndAlso Me.JarrModListTgt(k5.First).InStatus Then
                            '--------
                            k5Lag = New TypedPairFast(Of Integer, Double)(k5.First, k5.Second - HsLag)
                            If Not Me.BAR5064_DBL.ContainsKey(k5Lag) Then
                                Valuesh = New List(Of Double())
                                For i As Short = 1 To oLay.BlockNr
                                    If oLay.Block(i).DDv = 0 Then
                                        Valuesh.Add(Nothing)
                                    Else
                                        aValsh = New Double(Me.oDDvTgt.h_FLD_UB) {}
                                        Valuesh.Add(aValsh)
                                    End If
                                Next i
                                Me.BAR5064_DBL.Add(k5Lag, Valuesh)
                            End If
                            Me.BAR5064_DBL(k5Lag)(iBlkPointer) = DBL_FillValsD(oDDv, oDDv.BAR5064.Item(k5))
                        End If
                    Next ijk
                Case Else
                    Dim tsk(oDDv.oDtb.MAPSnr0) As Threading.Tasks.Task
                    ' The TEN path takes the shift as an Integer; CInt rounds a fractional Decimal
                    ' and throws if the value is out of Integer range.
                    Dim i As Integer = CInt(HsLag)
                    For j As Short = 0 To oDDv.oDtb.MAPSnr0
                        tsk(j) = TEN_FillDo3(j, oDDv, iBlkPointer, i)
                        If COMMON_TYPES_NET.ThreadsOneByOne Then tsk(j).Wait()
                    Next j
                    If Not COMMON_TYPES_NET.ThreadsOneByOne Then Threading.Tasks.Task.WaitAll(tsk)
            End Select
        End Sub
    End Class

#End Region

End Module
