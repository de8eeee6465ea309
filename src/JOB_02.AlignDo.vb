' Gathers values for cells of the target oDDvTgt into page buffers and can rewrite the buffered
' values through a formula. Each AlignDo...Do worker turns a 1-based index vector into a row
' offset and a column coordinate. When the target has isj-flagged dimensions, the row offset is
' resolved to a position through the JAR5128 or JAR5064 lookup of oCnjTgt. The worker then marks
' the cell in a buffer keyed by page number and column coordinate, using Decimal keys for the 128
' variants and Double keys for the 064 variants. AlignDo128 and AlignDo064 call a worker once, or
' once for each combination of propagation indices. The ByRef buffer is saved with BAR5savePage
' and cleared when it reaches BUF_LEN pages, unless CalcNeeded is set; AlignCalc and AlignCalcTEN
' rewrite buffered values through EngAlg.
Imports System.Math

Imports BEng.MGMT_ROLES
Imports BEng.TXT_SCRP
Imports BoardSharedStructures
Imports BoardUtilities
Imports COMMON_TYPES_NET

Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass

        ''' <summary>
        ''' Replaces each flagged entry of wrecX, from slot 0 through h_FLD_UB inclusive, with the
        ''' formula result for that entry, and leaves unflagged slots untouched. CDbl turns a
        ''' Nothing slot into 0 before evaluation, so a flagged but unassigned slot is evaluated as
        ''' 0 rather than raising an error.
        ''' </summary>
        Private Sub AlignCalc(ByVal boolX() As Boolean, ByVal wrecX() As Object, ByVal h_FLD_UB As Integer)

            ' In the evaluator path the input is bound to variable A on ev2, and the result is
            ' read back from EngAlg.formula rather than from ev2.
            If EngAlg.UseEvaluator Then
                For i As Int16 = 0 To h_FLD_UB
                    If boolX(i) Then
                        EngAlg.ev2.SetVariable("A", CDbl(wrecX(i)))
                        wrecX(i) = EngAlg.formula.Value
                    End If
                Next
            Else

                ' In the sheet path the input goes into cell (1, 0) and the output is read from
                ' cell (2, 0). Recalculate must run for every element, or GetValue would return
                ' the result computed for the previous slot.
                For i As Int16 = 0 To h_FLD_UB
                    If boolX(i) Then
                        EngAlg.SF.SetValue(1, 0, CDbl(wrecX(i)))
                        EngAlg.SF.Recalculate()
                        wrecX(i) = EngAlg.SF.GetValue(2, 0)
                    End If
                Next

            End If

        End Sub
        ''' <summary>
        ''' Does the same transformation as AlignCalc but on a Double array with no flag array. A
        ''' slot holding exactly 0.0 counts as empty and is skipped, so a genuine zero input is
        ''' never passed through the formula.
        ''' </summary>
        Private Sub AlignCalcTEN(ByVal wrecX() As Double, ByVal h_FLD_UB As Integer)

            If EngAlg.UseEvaluator Then
                For i As Int16 = 0 To h_FLD_UB
                    If wrecX(i) <> 0.0 Then
                        EngAlg.ev2.SetVariable("A", CDbl(wrecX(i)))
                        wrecX(i) = EngAlg.formula.Value
                    End If
                Next
            Else

                For i As Int16 = 0 To h_FLD_UB
                    If wrecX(i) <> 0.0 Then
                        EngAlg.SF.SetValue(1, 0, CDbl(wrecX(i)))
                        EngAlg.SF.Recalculate()
                        wrecX(i) = EngAlg.SF.GetValue(2, 0)
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' Adds TgtInBigValD into the Decimal-keyed page buffer at the cell addressed by vVidx.
        ''' Index 0 of vVidx is not read; dimensions run from 1 to Dims.nrd and each index is taken
        ''' as 1-based.
        ''' </summary>
        Private Sub AlignDo128Do(ByRef AlignBuf As Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass), ByVal vVidx() As Integer, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean, ByVal CalcNeeded As Boolean)
            Dim x_RaD, x_Cjc As Decimal
            x_RaD = 0
            x_Cjc = 0
            Dim x_RaI As Integer = 0

            ' With CNJ = 0 only dimension 1 feeds the row offset, and it is used directly as the
            ' position without any lookup. For example, with dmk(1) = 1 and vVidx(1) = 258, x_RaD
            ' and x_RaI are both 257, and dimensions 2 and up fold into x_Cjc.
            If (oDDvTgt.CNJ = 0) Then
                'ma non sono mica numeri sparsi?? NO non sono mica numeri sparsi
                x_RaD = oDDvTgt.Dims.dmk(1) * (vVidx(1) - 1)
                x_RaI = CInt(x_RaD)
                For j As Int16 = 2 To oDDvTgt.Dims.nrd
                    x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next
            Else
                ' Dimensions flagged isj add to the row offset, and all others add to the column
                ' coordinate. For example, with dmk = 1, 10, 50, only dimension 1 flagged, and
                ' vVidx = 3, 2, 4, x_RaD = 2 and x_Cjc = 10 + 150 = 160.
                For j As Int16 = 1 To oDDvTgt.Dims.nrd
                    If Not oDDvTgt.Dims.isj(j) Then x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                    If oDDvTgt.Dims.isj(j) Then x_RaD += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next

                ' For a virtual target whose dimensions were not all found or forced, or during
                ' relation propagation that does not loop over all sparsity members, the short
                ' IdxOf form is used. A result of 0 then drops the cell without buffering
                ' anything.
                If (oDDvTgt.IsVirtual AndAlso Not DDJ_AllDimsFound_Or_Forced_LetOpenSparsity) OrElse
                        (DDE_PropagThroughRelRunning AndAlso Not oStm.SessionDTB.oJob.LoopOverAllSparsityMembers) Then
                    x_RaI = 0
                    If oCnjTgt.EngineBit = EngineBit.Engine64_Ref Then
                        x_RaI = oCnjTgt.JAR5128.IdxOf(x_RaD) 'se manca la j, idxOf cerca alla ultima memorizzata, altrimenti esce vlazult
                    Else
                        x_RaI = oCnjTgt.JAR5064.IdxOf(CDbl(x_RaD))
                    End If
                    If x_RaI = 0 Then
                        Return
                    End If
                Else
                    ' Otherwise the extended IdxOf form is bounded by oCnjTgt.IdxMax, and its
                    ' result is used without a zero check.
                    If oCnjTgt.EngineBit = EngineBit.Engine64_Ref Then
                        x_RaI = oCnjTgt.JAR5128.IdxOf(x_RaD, oCnjTgt.IdxMax, False, False, False)
                    Else
                        x_RaI = oCnjTgt.JAR5064.IdxOf(CDbl(x_RaD), oCnjTgt.IdxMax, False, False, False)
                    End If

                End If
            End If

            Dim x_Cjr As Decimal = x_Cjc

            ' Splits the position into a page number and a slot within the page. For example, with
            ' h_FLD_NR = 100, x_RaI = 257 gives recX = 2 and fldX = 57.
            Dim recX As Integer = CInt(Truncate(x_RaI / oDDvTgt.h_FLD_NR))
            Dim fldX As Int16 = (x_RaI - recX * oDDvTgt.h_FLD_NR)

            ' Truncate rounds toward zero, so a negative position yields a negative fldX. For
            ' example, -5 gives recX = 0 and fldX = -5, and that cell is skipped here.
            If fldX >= 0 Then
                Dim TFP = New TypedPairFast(Of Integer, Decimal)(recX, x_Cjr)
                ' A page already in the buffer accumulates: repeated hits on the same cell add
                ' TgtInBigValD to the running total instead of replacing it.
                If AlignBuf.ContainsKey(TFP) Then
                    With AlignBuf(TFP)
                        .boolX(fldX) = True
                        .wrecX(fldX) += TgtInBigValD
                    End With
                Else
                    ' A new page starts from the assigned value. Flushing happens only on this
                    ' path, and only when the count equals BUF_LEN exactly.
                    Dim NewBuf As New JOBAlignBufClass(oDDvTgt)
                    With NewBuf
                        .boolX(fldX) = True
                        .wrecX(fldX) = TgtInBigValD
                        AlignBuf.Add(TFP, NewBuf)
                        ' When CalcNeeded is set, this method never saves or clears, so the buffer
                        ' keeps growing and its values remain available for AlignCalc before
                        ' saving. When it is not set, every buffered page is written, passing the
                        ' Decimal key as the third argument, and the buffer is emptied.
                        If Not CalcNeeded AndAlso AlignBuf.Count = BUF_LEN Then
                            For Each key As TypedPairFast(Of Integer, Decimal) In AlignBuf.Keys
                                oDDvTgt.BAR5savePage(oStm, Nothing, key, AlignBuf(key).boolX, AlignBuf(key).wrecX, True, True, False)
                            Next
                            AlignBuf.Clear()
                        End If
                    End With
                End If
            End If
        End Sub
        ''' <summary>
        ''' Double-keyed counterpart of AlignDo128Do. The row offset is still computed in Decimal,
        ''' and the column coordinate is converted to Double only when the key is built. The way the
        ''' value is written depends on the element type.
        ''' </summary>
        Private Sub AlignDo064Do(ByRef AlignBuf As Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass), ByVal vVidx() As Integer, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean, ByVal CalcNeeded As Boolean)
            Dim x_RaD, x_Cjc As Decimal
            Dim x_RaI As Integer = 0

            If (oDDvTgt.CNJ = 0) Then
                'ma non sono mica numeri sparsi?? NO non sono mica numeri sparsi
                x_RaD = oDDvTgt.Dims.dmk(1) * (vVidx(1) - 1)
                x_RaI = CInt(x_RaD)
                For j As Int16 = 2 To oDDvTgt.Dims.nrd
                    x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next
            Else
                For j As Int16 = 1 To oDDvTgt.Dims.nrd
                    If Not oDDvTgt.Dims.isj(j) Then x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                    If oDDvTgt.Dims.isj(j) Then x_RaD += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next

                ' This uses the same early-exit rule as the 128 variant: a zero from the short
                ' IdxOf form drops the cell.
                If (oDDvTgt.IsVirtual AndAlso Not DDJ_AllDimsFound_Or_Forced_LetOpenSparsity) OrElse
                        (DDE_PropagThroughRelRunning AndAlso Not oStm.SessionDTB.oJob.LoopOverAllSparsityMembers) Then

                    x_RaI = 0
                    If oCnjTgt.EngineBit = EngineBit.Engine64_Ref Then
                        x_RaI = oCnjTgt.JAR5128.IdxOf(x_RaD)
                    Else
                        x_RaI = oCnjTgt.JAR5064.IdxOf(CDbl(x_RaD)) 'se manca la j, idxOf cerca alla ultima memorizzata (per cui può essere che manchi) , altrimenti esce vlazult
                    End If
                    If x_RaI = 0 Then
                        Return
                    End If
                Else
                    If oCnjTgt.EngineBit = EngineBit.Engine64_Ref Then
                        x_RaI = oCnjTgt.JAR5128.IdxOf(x_RaD, oCnjTgt.IdxMax, False, False, False)
                    Else
                        x_RaI = oCnjTgt.JAR5064.IdxOf(CDbl(x_RaD), oCnjTgt.IdxMax, False, False, False)
                    End If

                End If
            End If

            Dim x_Cjr As Decimal = x_Cjc

            Dim recX As Integer = CInt(Truncate(x_RaI / oDDvTgt.h_FLD_NR))
            Dim fldX As Int16 = (x_RaI - recX * oDDvTgt.h_FLD_NR)

            If fldX >= 0 Then
                Dim TFP = New TypedPairFast(Of Integer, Double)(recX, CDbl(x_Cjr))
                ' The type of oDDvBig, when it is set, overrides the target's own type in choosing
                ' how the value is stored.
                Dim typ As Int16 = oDDvTgt.typ
                If Not IsNothing(oDDvBig) Then
                    typ = oDDvBig.typ
                End If
                If AlignBuf.ContainsKey(TFP) Then
                    With AlignBuf(TFP)
                        .boolX(fldX) = True
                        ' For types 5 and 7 the slot is overwritten, so the last write to a cell
                        ' wins and the value comes from TgtInBigValT1 or TgtInBigValG. Every other
                        ' type adds TgtInBigValD, as in the Decimal variant.
                        Select Case typ
                            Case 5
                                .wrecX(fldX) = TgtInBigValT1
                            Case 7
                                .wrecX(fldX) = TgtInBigValG
                            Case Else
                                .wrecX(fldX) += TgtInBigValD
                        End Select
                    End With
                Else
                    Dim NewBuf As New JOBAlignBufClass(oDDvTgt)
                    With NewBuf
                        .boolX(fldX) = True
                        Select Case typ
                            Case 5
                                .wrecX(fldX) = TgtInBigValT1
                            Case 7
                                .wrecX(fldX) = TgtInBigValG
                            Case Else
                                .wrecX(fldX) = TgtInBigValD
                        End Select
                        AlignBuf.Add(TFP, NewBuf)
                        ' In the Double variant the key is passed as the second argument of
                        ' BAR5savePage and the third is Nothing, the reverse of the Decimal
                        ' variant.
                        If Not CalcNeeded AndAlso AlignBuf.Count = BUF_LEN Then
                            For Each key As TypedPairFast(Of Integer, Double) In AlignBuf.Keys
                                oDDvTgt.BAR5savePage(oStm, key, Nothing, AlignBuf(key).boolX, AlignBuf(key).wrecX, True, True, False)
                            Next
                            AlignBuf.Clear()
                        End If
                    End With
                End If
            End If
        End Sub

        ''' <summary>
        ''' Marks cells in the Double-keyed buffer without writing any value, so a flush saves wrecX
        ''' as the buffer was created. It always uses the extended IdxOf form, with no early exit.
        ''' It has no fldX &gt;= 0 check.
        ''' </summary>
        Private Sub AlignDo064DoMXC(ByRef AlignBuf As Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass), ByVal vVidx() As Integer, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean, ByVal CalcNeeded As Boolean)
            Dim x_RaD, x_Cjc As Decimal
            Dim x_RaI As Integer = 0

            If (oDDvTgt.CNJ = 0) Then
                'ma non sono mica numeri sparsi?? NO non sono mica numeri sparsi
                x_RaD = oDDvTgt.Dims.dmk(1) * (vVidx(1) - 1)
                x_RaI = CInt(x_RaD)
                For j As Int16 = 2 To oDDvTgt.Dims.nrd
                    x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next
            Else
                For j As Int16 = 1 To oDDvTgt.Dims.nrd
                    If Not oDDvTgt.Dims.isj(j) Then x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                    If oDDvTgt.Dims.isj(j) Then x_RaD += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next

                If oCnjTgt.EngineBit = EngineBit.Engine64_Ref Then
                    x_RaI = oCnjTgt.JAR5128.IdxOf(x_RaD, oCnjTgt.IdxMax, False, False, False)
                Else
                    x_RaI = oCnjTgt.JAR5064.IdxOf(CDbl(x_RaD), oCnjTgt.IdxMax, False, False, False)
                End If

            End If

            Dim x_Cjr As Decimal = x_Cjc

            ' The page size here is a fixed 16384 instead of the target's h_FLD_NR.
            Const MaxBlockRelRa As Integer = 16384 'così funziona uguale sia in modo Testuale che Relazionale

            ' Int floors rather than truncates. For example, x_RaI = 40000 gives 40000 / 16384 ≈
            ' 2.44, so recX = 2 and fldX = 40000 - 32768 = 7232. A negative position lands on the
            ' previous page with a non-negative slot.
            Dim recX As Integer = CInt(Int(x_RaI / MaxBlockRelRa)) 'così funziona sia in modo Testuale che Relazionale
            Dim fldX As Int16 = (x_RaI - recX * MaxBlockRelRa)

            Dim TFP = New TypedPairFast(Of Integer, Double)(recX, CDbl(x_Cjr))
            ' An existing page only gets its flag set again, so duplicates have no further effect.
            If AlignBuf.ContainsKey(TFP) Then
                With AlignBuf(TFP)
                    .boolX(fldX) = True
                End With
            Else
                Dim NewBuf As New JOBAlignBufClass(oDDvTgt)
                With NewBuf
                    .boolX(fldX) = True
                    AlignBuf.Add(TFP, NewBuf)
                    If Not CalcNeeded AndAlso AlignBuf.Count = BUF_LEN Then
                        For Each key As TypedPairFast(Of Integer, Double) In AlignBuf.Keys
                            oDDvTgt.BAR5savePage(oStm, key, Nothing, AlignBuf(key).boolX, AlignBuf(key).wrecX, True, True, False)
                        Next
                        AlignBuf.Clear()
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Stores an arbitrary object at the cell in the Decimal-keyed buffer. Unlike AlignDo128Do,
        ''' it always uses the extended IdxOf form and has no fldX &gt;= 0 check.
        ''' </summary>
        Private Sub AlignDo128DoObj(ByVal Obj As Object, ByRef AlignBuf As Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass), ByVal vVidx() As Integer, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean, ByVal CalcNeeded As Boolean)
            Dim x_RaD, x_Cjc As Decimal
            x_RaD = 0
            x_Cjc = 0
            Dim x_RaI As Integer = 0

            If (oDDvTgt.CNJ = 0) Then
                'ma non sono mica numeri sparsi?? NO non sono mica numeri sparsi
                x_RaD = oDDvTgt.Dims.dmk(1) * (vVidx(1) - 1)
                x_RaI = CInt(x_RaD)
                For j As Int16 = 2 To oDDvTgt.Dims.nrd
                    x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next
            Else
                For j As Int16 = 1 To oDDvTgt.Dims.nrd
                    If Not oDDvTgt.Dims.isj(j) Then x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                    If oDDvTgt.Dims.isj(j) Then x_RaD += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next

                If oCnjTgt.EngineBit = EngineBit.Engine64_Ref Then
                    x_RaI = oCnjTgt.JAR5128.IdxOf(x_RaD, oCnjTgt.IdxMax, False, False, False)
                Else
                    x_RaI = oCnjTgt.JAR5064.IdxOf(CDbl(x_RaD), oCnjTgt.IdxMax, False, False, False)
                End If

            End If

            Dim x_Cjr As Decimal = x_Cjc

            Dim recX As Integer = CInt(Truncate(x_RaI / oDDvTgt.h_FLD_NR))
            Dim fldX As Int16 = (x_RaI - recX * oDDvTgt.h_FLD_NR)

            ' Repeated hits on the same cell overwrite the earlier object; nothing accumulates.
            Dim TFP = New TypedPairFast(Of Integer, Decimal)(recX, x_Cjr)
            If AlignBuf.ContainsKey(TFP) Then
                With AlignBuf(TFP)
                    .boolX(fldX) = True
                    .wrecX(fldX) = Obj
                End With
            Else
                Dim NewBuf As New JOBAlignBufClass(oDDvTgt)
                With NewBuf
                    .boolX(fldX) = True
                    .wrecX(fldX) = Obj
                    AlignBuf.Add(TFP, NewBuf)
                    If Not CalcNeeded AndAlso AlignBuf.Count = BUF_LEN Then
                        For Each key As TypedPairFast(Of Integer, Decimal) In AlignBuf.Keys
                            oDDvTgt.BAR5savePage(oStm, Nothing, key, AlignBuf(key).boolX, AlignBuf(key).wrecX, True, True, False)
                        Next
                        AlignBuf.Clear()
                    End If
                End With
            End If
        End Sub
        ''' <summary>
        ''' Double-keyed counterpart of AlignDo128DoObj: the same address computation, with the last
        ''' object written to a cell winning. Flushed keys go in the second argument of
        ''' BAR5savePage.
        ''' </summary>
        Private Sub AlignDo064DoObj(ByVal Obj As Object, ByRef AlignBuf As Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass), ByVal vVidx() As Integer, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean, ByVal CalcNeeded As Boolean)
            Dim x_RaD, x_Cjc As Decimal
            Dim x_RaI As Integer = 0

            If (oDDvTgt.CNJ = 0) Then
                'ma non sono mica numeri sparsi?? NO non sono mica numeri sparsi
                x_RaD = oDDvTgt.Dims.dmk(1) * (vVidx(1) - 1)
                x_RaI = CInt(x_RaD)
                For j As Int16 = 2 To oDDvTgt.Dims.nrd
                    x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                Next
            Else
                For j As Int16 = 1 To oDDvTgt.Dims.nrd
                    If Not oDDvTgt.Dims.isj(j) Then x_Cjc += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)
                    If oDDvTgt.Dims.isj(j) Then x_RaD += oDDvTgt.Dims.dmk(j) * (vVidx(j) - 1)

                Next

                If oCnjTgt.EngineBit = EngineBit.Engine64_Ref Then
                    x_RaI = oCnjTgt.JAR5128.IdxOf(x_RaD, oCnjTgt.IdxMax, False, False, False)
                Else
                    x_RaI = oCnjTgt.JAR5064.IdxOf(CDbl(x_RaD), oCnjTgt.IdxMax, False, False, False)
                End If

            End If

            Dim x_Cjr As Decimal = x_Cjc

            Dim recX As Integer = CInt(Truncate(x_RaI / oDDvTgt.h_FLD_NR))
            Dim fldX As Int16 = (x_RaI - recX * oDDvTgt.h_FLD_NR)

            Dim TFP = New TypedPairFast(Of Integer, Double)(recX, CDbl(x_Cjr))
            If AlignBuf.ContainsKey(TFP) Then
                With AlignBuf(TFP)
                    .boolX(fldX) = True
                    .wrecX(fldX) = Obj
                End With
            Else
                Dim NewBuf As New JOBAlignBufClass(oDDvTgt)
                With NewBuf
                    .boolX(fldX) = True
                    .wrecX(fldX) = Obj
                    AlignBuf.Add(TFP, NewBuf)
                    If Not CalcNeeded AndAlso AlignBuf.Count = BUF_LEN Then
                        For Each key As TypedPairFast(Of Integer, Double) In AlignBuf.Keys
                            oDDvTgt.BAR5savePage(oStm, key, Nothing, AlignBuf(key).boolX, AlignBuf(key).wrecX, True, True, False)
                        Next
                        AlignBuf.Clear()
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Feeds AlignDo128Do either once with vVidx as given, or once for every combination drawn
        ''' from the index lists in Propag. vVidx is changed in place and, after the loop, holds the
        ''' indices of the last combination visited.
        ''' </summary>
        Private Sub AlignDo128(ByVal Propag As List(Of PropagType), ByRef AlignBuf As Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass), ByVal vVidx() As Integer, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean, ByVal CalcNeeded As Boolean)


            ' With no Propag list, a single cell is aligned.
            If (IsNothing(Propag)) Then

                AlignDo128Do(AlignBuf, vVidx, False, False, CalcNeeded)

            Else
                ' Positions are reset first, so positions left over from an earlier run cannot
                ' skip combinations.
                For Each p In Propag
                    p.xPos = 0
                Next

                Dim iContinue = True

                While iContinue
                    For Each p In Propag
                        ' Each ListOfIdx must hold at least one index, because element xPos is
                        ' read before any bounds check. An empty Propag list still gives exactly
                        ' one call, with vVidx unchanged.
                        vVidx(p.VidxPos) = p.ListOfIdx(p.xPos)
                    Next

                    AlignDo128Do(AlignBuf, vVidx, False, False, CalcNeeded)

                    iContinue = False
                    ' Advances the positions like an odometer, with entry 0 as the fastest digit.
                    ' A position at its last index wraps to 0 and carries into the next entry. The
                    ' first entry that can advance stops the carry. When every entry wraps,
                    ' iContinue stays False and the loop ends. For example, lists of 2 and 3
                    ' indices give 6 calls.
                    For i As Int16 = 0 To Propag.Count - 1
                        If Propag(i).xPos = Propag(i).ListOfIdx.Count - 1 Then
                            Propag(i).xPos = 0
                        Else
                            Propag(i).xPos = Propag(i).xPos + 1
                            iContinue = True
                        End If

                        If Propag(i).xPos > Propag(i).ListOfIdx.Count - 1 Then
                            Propag(i).xPos = 0
                        End If
                        If iContinue Then Exit For
                    Next
                End While
            End If
        End Sub
        ''' <summary>
        ''' Double-keyed counterpart of AlignDo128. It walks the same odometer over Propag, calls
        ''' AlignDo064Do for each combination, and leaves vVidx holding the last combination.
        ''' </summary>
        Private Sub AlignDo064(ByVal Propag As List(Of PropagType), ByRef AlignBuf As Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass), ByVal vVidx() As Integer, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean, ByVal CalcNeeded As Boolean)


            If (IsNothing(Propag)) Then

                AlignDo064Do(AlignBuf, vVidx, False, False, CalcNeeded)

            Else
                For Each p In Propag
                    p.xPos = 0
                Next

                Dim iContinue = True

                While iContinue
                    For Each p In Propag
                        vVidx(p.VidxPos) = p.ListOfIdx(p.xPos)
                    Next

                    AlignDo064Do(AlignBuf, vVidx, False, False, CalcNeeded)

                    iContinue = False
                    For i As Int16 = 0 To Propag.Count - 1
                        If Propag(i).xPos = Propag(i).ListOfIdx.Count - 1 Then
                            Propag(i).xPos = 0
                        Else
                            Propag(i).xPos = Propag(i).xPos + 1
                            iContinue = True
                        End If

                        If Propag(i).xPos > Propag(i).ListOfIdx.Count - 1 Then
                            Propag(i).xPos = 0
                        End If
                        If iContinue Then Exit For
                    Next
                End While
            End If
        End Sub

        Public Function AlignDoTEN(ByVal iMap0 As Int16, ByVal pVidx() As Integer, ByVal TimeLagUse As Boolean, ByVal Propag As List(Of PropagType), ByVal Delta As Integer, ByVal CalcNeeded As Boolean, ByVal PropagByRelPosIT As Int16) As System.Threading.Tasks.Task
            Return System.Threading.Tasks.Task.Factory.StartNew(
            Sub()
            End Sub)
        End Function
    End Class

End Module
