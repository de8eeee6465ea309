' Collects, for the checked layout blocks, the hash keys of stored cells whose decoded dimension
' indices are all inside the session selection, and returns them as one Decimal list with no
' duplicates, possibly moved along the top dimension. GetJOBtpLst registers as a reader on each
' checked block's store and builds per-dimension selection masks and per-chunk flags
' (JarrModList). It then calls Fill, which picks FillDo1, FillDo2 or FillDo3 from the block's time
' shift. Fields such as nrd, nrj, dmk, DDe and Sparini are overwritten per block and per chunk, so
' overlapping calls on one instance would corrupt each other. MxDynClass runs JOB02MxDyn for
' queued work and signals a wait handle when done.
#Region "Imports"

Imports Microsoft.VisualBasic.FileIO
Imports System.Threading


Imports BoardCalendar

Imports BoardSharedStructures

Imports CmpSharedStructures
Imports SharedStructures
Imports SharedStructures.V5


#End Region

Partial Public Module JOB_02

#Region "Deprecated Class"

    Partial Public NotInheritable Class JOBtpLstClass

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim oDtb As COMMON_TYPES_D.oDtbType
        Dim oLay As TYPES_Layout.LayoutType

        ''' <summary>
        ''' Together with BlkChecked this gates GetJOBtpLst: it returns Nothing unless Checked is
        ''' set and more than one block index is listed.
        ''' </summary>
        Dim Checked As Boolean
        Dim BlkChecked As List(Of Short)

        ''' <summary>
        ''' nrd is the current block's total dimension count, and nrj is how many of the lowest
        ''' dimensions come from conjunction keys; InstatH decodes dimensions nrj+1 to nrd from the
        ''' hash itself.
        ''' </summary>
        Dim nrd As Short
        Dim nrj As Short

        ''' <summary>
        ''' First slot of the chunk now being evaluated, set to I * h_FLD_NR before each
        ''' InstatN/InstatJ call.
        ''' </summary>
        Dim Sparini As Integer
        Dim nrcnj As Integer
        Dim JarrModNr As Integer

        ''' <summary>
        ''' Place values of the current block, so the index of dimension X is Truncate((key Mod
        ''' dmk(X+1)) / dmk(X)) + 1, and the top dimension is just Truncate(key / dmk(nrd)) + 1.
        ''' </summary>
        Dim dmk() As Decimal

        Dim oCnj As TYPES_DB.DDjType
        Dim oDDe As TYPES_DB.DDeType

        Dim DDe() As Short

        ''' <summary>
        ''' One entry per chunk of h_FLD_NR slots; a chunk's InStatus is True if any of its slots is
        ''' selected, and the Fill methods index it by tp.First.
        ''' </summary>
        Dim JarrModList As List(Of JarrModType)

        ''' <summary>
        ''' TimeLag [nr periodi] [nr righe da traslare sul periodo dato]
        ''' </summary>
        Dim TimeLag As Dictionary(Of Integer, Integer)

        ''' <summary>
        ''' Returns Nothing if the gate fails or anything throws; otherwise returns the tpLst filled
        ''' by Fill across all checked blocks, in block order.
        ''' </summary>
        Public Function GetJOBtpLst() As List(Of Decimal)

            If Not Checked OrElse IsNothing(BlkChecked) OrElse BlkChecked.Count <= 1 Then Return Nothing

            Try

                Dim oDDv As TYPES_DB.DDvType

                ' Reader registration: after any pending writer finishes, SLK_READING is reset and
                ' the counter raised so writers can wait until the count drops back to zero in the
                ' Finally block.
                For K As Short = 1 To oLay.BlockNr
                    If oLay.Block(K).DDv > 0 AndAlso BlkChecked.Contains(K) Then
                        oDDv = oDtb.DDv(oLay.Block(K).DDv)

                        If Not oLay.EntrySaving Then oDDv.SLK_WRITING.WaitOne()

                        SyncLock oDDv.SLK_DDV_COUNTERS
                            oDDv.SLK_READING.Reset()
                            oDDv.SLK_READING_COUNTER += 1
                        End SyncLock
                    End If
                Next

                ' Counts time-shifted, time-compliant blocks over all blocks with a store, checked
                ' or not; nrTimeId keeps the last such time entity.
                Dim nrTime As Short = 0
                Dim nrTimeId As Short = 0

                For K As Short = 1 To oLay.BlockNr
                    If oLay.Block(K).DDv > 0 Then
                        oDDv = oDtb.DDv(oLay.Block(K).DDv)
                        Select Case oLay.Block(K).BlockFunction
                            Case e_BlkFunction.PeriodoSuFact

                                If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then

                                    nrTime += 1
                                    nrTimeId = oDDv.time
                                End If

                        End Select

                        If oLay.Block(K).pyear Then

                            If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then

                                nrTime += 1
                                nrTimeId = oDDv.time
                            End If
                        End If
                    End If
                Next

                If nrTime > 0 AndAlso nrTimeId > 0 Then
                    TimeLag = New Dictionary(Of Integer, Integer)

                    ' Builds one lag per period of that time entity, passing -nrTime as the shift;
                    ' FillDo2 later adds this lag to each key's top index.
                    For K As Integer = CInt(oDtb.DDe(nrTimeId).xMin) To CInt(oDtb.DDe(nrTimeId).xMax)
                        TimeLag.Add(K, GetPeriodDelta(oStm, nrTimeId, K, -nrTime))
                    Next

                End If

                For K As Short = 1 To oLay.BlockNr
                    If oLay.Block(K).DDv > 0 AndAlso BlkChecked.Contains(K) Then

                        oDDv = oDtb.DDv(oLay.Block(K).DDv)

                        nrd = oDDv.Dims.nrd
                        nrj = oDDv.Dims.nrj
                        dmk = oDDv.Dims.dmk
                        DDe = oDDv.Dims.DDe

                        For Y As Short = 1 To oDDv.Dims.nrd

                            Dim idxDDe As Short = oDDv.Dims.DDe(Y)
                            ' Masks are cached by dimension entity and built only the first time
                            ' it is seen, so a later block reuses the earlier mask for a shared
                            ' dimension.
                            If Not DDeSelA.ContainsKey(idxDDe) Then
                                Dim SelA() As Byte = oStm.SessionDTB.oSel.SelA
                                Dim SelFlag() As Byte = oStm.SessionDTB.oSel.SelFlag
                                Dim oSelDDe(oDtb.DDe(idxDDe).xMax) As Byte

                                For I As Integer = CInt(oDtb.DDe(idxDDe).xMin) To CInt(oDtb.DDe(idxDDe).xMax)
                                    oSelDDe(I) = Math.Abs(CByte(If(SelA(oDtb.DDe(idxDDe).SelIni - oDtb.DDe(idxDDe).xMin + 1 + I) = SelFlag(oDtb.DDe(idxDDe).Tree), 1, 0)))

                                Next
                                DDeSelA.Add(idxDDe, oSelDDe)
                            End If

                        Next

                        JarrModList = New List(Of JarrModType)

                        If oDDv.CNJ = 0 Then

                            oDDe = oDtb.DDe(oDDv.Dims.DDe(1))
                            ' Without a conjunction, the first dimension's xMax is rounded up to
                            ' whole chunks: xMax 25 with h_FLD_NR 10 gives Truncate(24/10 + 1) *
                            ' 10 = 30, so JarrModNr = 2 and three chunks are built.
                            nrcnj = CInt(Math.Truncate((oDDe.xMax - 1) / oDDv.h_FLD_NR + 1) * oDDv.h_FLD_NR)
                            JarrModNr = CInt(nrcnj / oDDv.h_FLD_NR - 1)

                            For I As Integer = 0 To JarrModNr

                                Dim InstatJ As New JarrModType(oDDv.h_FLD_UB)
                                Sparini = I * oDDv.h_FLD_NR
                                InstatN(oDDv, InstatJ)

                                JarrModList.Add(InstatJ)

                            Next

                        Else

                            oCnj = oDtb.DDj(oDDv.CNJ)

                            nrcnj = oCnj.IdxMaxRounded
                            ' With a conjunction, the rounded maximum index plus one divided by
                            ' the chunk size gives the chunk count; the last chunk index is one
                            ' less.
                            JarrModNr = CInt((oCnj.IdxMaxRounded + 1) / oDDv.h_FLD_NR - 1)

                            For I As Integer = 0 To JarrModNr

                                Dim InstatJ As New JarrModType(oDDv.h_FLD_UB)
                                Sparini = I * oDDv.h_FLD_NR

                                ' The conjunction's engine width picks between Decimal keys and
                                ' Double keys.
                                If oCnj.EngineBit = EngineBit.Eng128 Then InstatJ128(oDDv, InstatJ) Else InstatJ064(oDDv, InstatJ)

                                JarrModList.Add(InstatJ)

                            Next

                        End If

                        ' Fill appends this block's keys to the shared tpLst, reading the dims and
                        ' JarrModList just set up.
                        Fill(oDDv, K)

                    End If
                Next

                Return tpLst

            Catch ex As Exception
                ' Any failure drops the whole result, not just the failing block.
                Return Nothing
            Finally

                ' Runs even if registration stopped partway, so blocks that were never counted are
                ' also decremented; Math.Max keeps the counter from going negative, and
                ' SLK_READING is set only when no reader remains.
                For K As Short = 1 To oLay.BlockNr

                    If oLay.Block(K).DDv > 0 AndAlso BlkChecked.Contains(K) Then

                        Dim oDDv = oDtb.DDv(oLay.Block(K).DDv)

                        SyncLock oDDv.SLK_DDV_COUNTERS

                            oDDv.SLK_READING_COUNTER = Math.Max(0, oDDv.SLK_READING_COUNTER - 1)

                            If oDDv.SLK_READING_COUNTER = 0 Then oDDv.SLK_READING.Set()

                        End SyncLock
                    End If
                Next
            End Try

        End Function

        ''' <summary>
        ''' Checks only the dimensions above the conjunction part (nrd down to nrj+1); if nrd equals
        ''' nrj the loop does nothing and the result is True.
        ''' </summary>
        Public Function InstatH(ByVal hash As Decimal) As Boolean

            InstatH = False
            For X As Short = CShort(nrd) To CShort(nrj + 1) Step -1

                Dim tmpIdx As Decimal
                If X = nrd Then
                    ' Example with nrd 3, dmk(3) 100 and hash 250: Truncate(2.5) + 1 gives index
                    ' 3.
                    tmpIdx = Math.Truncate(hash / dmk(X)) + 1
                Else
                    tmpIdx = Math.Truncate((hash - Math.Truncate(hash / dmk(X + 1)) * dmk(X + 1)) / dmk(X)) + 1
                End If

                ' An index outside the entity's range, or an unselected one, rejects the key at
                ' once.
                If tmpIdx > oDtb.DDe(DDe(X)).xMax _
                    OrElse tmpIdx < oDtb.DDe(DDe(X)).xMin _
                    OrElse DDeSelA(DDe(X))(CInt(tmpIdx)) = 0 Then Exit Function

            Next

            InstatH = True

        End Function

        ''' <summary>
        ''' Same decoding as the Decimal overload, for keys from the 64-bit store, with each index
        ''' converted to Int64.
        ''' </summary>
        Public Function InstatH(ByVal hash As Double) As Boolean

            InstatH = False
            For X As Short = CShort(nrd) To CShort(nrj + 1) Step -1

                Dim tmpIdx As Int64
                If X = nrd Then
                    tmpIdx = CLng(Math.Truncate(hash / dmk(X)) + 1)
                Else
                    tmpIdx = CLng(Math.Truncate((hash - Math.Truncate(hash / dmk(X + 1)) * dmk(X + 1)) / dmk(X)) + 1)
                End If

                If tmpIdx > oDtb.DDe(DDe(X)).xMax _
                    OrElse tmpIdx < oDtb.DDe(DDe(X)).xMin _
                    OrElse DDeSelA(DDe(X))(CInt(tmpIdx)) = 0 Then Exit Function

            Next

            InstatH = True

        End Function

        ''' <summary>
        ''' Flags each slot of the current chunk whose 128-bit conjunction key decodes, on
        ''' dimensions nrj down to 1, to indices that are all selected.
        ''' </summary>
        Private Sub InstatJ128(ByVal oDDv As TYPES_DB.DDvType,
                               ByVal JM As JarrModType)

            Dim Hk As Decimal
            Dim K As Decimal
            Dim g As Decimal

            Dim Y As Short
            Dim W As Short

            Dim Ri As Integer = Sparini - 1

            For I As Short = 0 To CShort(oDDv.h_FLD_UB)

                Ri = Ri + 1
                ' The conjunction array is split into pages of K_JARR entries, so slot Ri is in
                ' page Ri \ K_JARR at offset Ri Mod K_JARR; -1 marks an empty slot.
                K = oCnj.JAR5128.Arr5(CInt(Ri \ COMMON_GEN.K_JARR))(CInt(Ri Mod COMMON_GEN.K_JARR))

                If K <> -1 Then

                    Hk = 0
                    W = 0

                    For Y = CShort(nrj) To 1S Step -1

                        ' First pass divides by the top place value; later passes take the
                        ' remainder by the previous place value. Example with nrj 2, dmk(1) 1,
                        ' dmk(2) 10 and K 23: dimension 2 gets 3 and dimension 1 gets 4.
                        If Hk = 0 Then
                            g = Math.Truncate(K / dmk(Y)) + 1
                            Hk = dmk(Y)
                        Else
                            g = Math.Truncate(K / Hk)
                            g = K - g * Hk
                            Hk = dmk(Y)
                            g = Math.Truncate(g / Hk) + 1
                        End If

                        ' Leaving early keeps W below nrj, so an out-of-range key is never
                        ' flagged.
                        If g > oDtb.DDe(DDe(Y)).xMax OrElse g < oDtb.DDe(DDe(Y)).xMin Then Exit For

                        W = CShort(DDeSelA(DDe(Y))(CInt(g)) + W)

                    Next
                    ' W counts selected dimensions; the slot is in status only when all nrj
                    ' matched.
                    If W = nrj Then JM.SelJ(I) = 1S : JM.InStatus = True

                End If

            Next

        End Sub

        ''' <summary>
        ''' Double/Int64 twin of InstatJ128 for 64-bit conjunction arrays, with the same paging,
        ''' decoding and all-dimensions rule.
        ''' </summary>
        Private Sub InstatJ064(ByVal oDDv As TYPES_DB.DDvType,
                               ByVal JM As JarrModType)

            Dim Hk As Double
            Dim K As Double
            Dim g As Int64

            Dim Y As Short
            Dim W As Short
            Dim X As Short

            Dim Ri As Integer = Sparini - 1

            For I As Short = 0 To CShort(oDDv.h_FLD_UB)

                Ri = Ri + 1
                K = oCnj.JAR5064.Arr5(CInt(Ri \ COMMON_GEN.K_JARR))(CInt(Ri Mod COMMON_GEN.K_JARR))

                If K <> -1 Then

                    Hk = 0
                    W = 0

                    For Y = CShort(nrj) To 1S Step -1

                        If Hk = 0 Then
                            g = CLng(Math.Truncate(K / dmk(Y)) + 1)
                            Hk = dmk(Y)
                        Else
                            g = CLng(Math.Truncate(K / Hk))
                            g = CLng(K - g * Hk)
                            Hk = dmk(Y)
                            g = CLng(Math.Truncate(g / Hk) + 1)
                        End If

                        If g > oDtb.DDe(DDe(Y)).xMax OrElse g < oDtb.DDe(DDe(Y)).xMin Then Exit For
                        X = DDeSelA(DDe(Y))(CInt(g))
                        W = CShort(X + W)
                    Next
                    If W = nrj Then JM.SelJ(I) = 1S : JM.InStatus = True

                End If
            Next

        End Sub

        ''' <summary>
        ''' Without a conjunction the slot position itself is the first dimension's index, checked
        ''' against that entity's mask.
        ''' </summary>
        Private Sub InstatN(ByVal oDDv As TYPES_DB.DDvType,
                           ByVal JM As JarrModType)

            Dim g As Long

            ' Ri is raised before use, so the chunk covers indices Sparini+1 to
            ' Sparini+h_FLD_UB+1; indices past xMax are left unflagged.
            Dim Ri As Integer = Sparini
            For I As Short = 0 To CShort(oDDv.h_FLD_UB)

                Ri = Ri + 1
                g = Ri
                If g <= oDDe.xMax Then

                    If DDeSelA(oDDe.iDDe)(CInt(g)) = 1 Then JM.SelJ(I) = 1S : JM.InStatus = True

                End If
            Next
        End Sub

        ''' <summary>
        ''' Works out the block's shift TLk in top-dimension steps: -1 for PeriodoPrec, -nrPyear for
        ''' PeriodoSuFact, another -nrPyear when pyear is set, then the block offset. pStoric counts
        ''' how many of those shifts use a compliant time entity.
        ''' </summary>
        Sub Fill(ByVal oDDv As TYPES_DB.DDvType,
                 ByVal iBlk As Short)
            Dim TLk As Integer = 0
            Dim nrPyear As Integer = oDDv.nrPyear

            Dim pStoric As Short

            Select Case CType(oLay.Block(iBlk).BlockFunction, e_BlkFunction)

                Case e_BlkFunction.PeriodoPrec  'BUDGET ATTUALE

                    TLk -= 1S

                Case e_BlkFunction.PeriodoSuFact    'PERIODO

                    TLk -= nrPyear

                    If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then pStoric = 1S

            End Select

            If oLay.Block(iBlk).pyear Then

                TLk -= nrPyear

                If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then pStoric += 1S

            End If

            TLk += oLay.Block(iBlk).offset

            ' A compliant time entity takes the per-period TimeLag path; otherwise the shift is
            ' one fixed lag. Example with nrPyear 12, offset 0 and no compliance on PeriodoSuFact:
            ' TLk -12 makes FillDo3 subtract -12 * dmk(nrd), moving each key 12 periods up.
            If TLk = 0 Then
                'Se lo scorrimento temporale fra il BUDGET attuale e il periodo attuale è '0'
                FillDo1(oDDv, iBlk - 1S)

            ElseIf pStoric > 0 Then

                FillDo2(oDDv, iBlk - 1S)

            Else

                FillDo3(oDDv, iBlk - 1S, TLk * oDDv.Dims.dmk(nrd))

            End If

        End Sub

        ''' <summary>
        ''' Keeps each stored key as it is when its upper dimensions are selected and its chunk has
        ''' any selected slot; tpLst.Contains stops duplicates across blocks.
        ''' </summary>
        Private Sub FillDo1(ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short)

            If oDDv.EngineBit = EngineBit.Eng128 Then

                For I As Integer = 0 To oDDv.BAR5128.Count - 1

                    Dim tp = oDDv.BAR5128.tpKeys(I)

                    If InstatH(tp.Second) AndAlso JarrModList(tp.First).InStatus AndAlso Not tpLst.Contains(tp.Second) Then tpLst.Add(tp.Second)

                Next

            Else

                For I As Integer = 0 To oDDv.BAR5064.Count - 1

                    Dim tp = oDDv.BAR5064.tpKeys(I)

                    If InstatH(tp.Second) AndAlso JarrModList(tp.First).InStatus AndAlso Not tpLst.Contains(CDec(tp.Second)) Then tpLst.Add(tp.Second)

                Next

            End If

        End Sub

        Private Sub FillDo2(ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short)

            Dim HsLag As Decimal
            Dim Lk As Integer
            Dim Ix As Integer

            If oDDv.EngineBit = EngineBit.Eng128 Then

                For I As Integer = 0 To oDDv.BAR5128.Count - 1

                    Dim tp = oDDv.BAR5128.tpKeys(I)

                    Try

                        ' Ix is the key's top-dimension index, used as the period number in
                        ' TimeLag.
                        Ix = CInt(Math.Truncate(tp.Second / dmk(nrd)) + 1)

                        ' Periods with no lag entry or a zero lag add nothing on this path.
                        If Not TimeLag.ContainsKey(Ix) Then Continue For

                        Lk = TimeLag(Ix)

                        If Lk = 0 Then Continue For

                        ' The target period must be selected in the time entity's mask; an index
                        ' past the mask array throws, and the per-key Catch skips that key.
                        If DDeSelA(oDDv.time)(Ix + Lk) = 0 Then Continue For

                        HsLag = Lk * dmk(nrd)

                        ' The lag is added, so a negative TimeLag value moves the key to an
                        ' earlier period.
                        If InstatH(tp.Second + HsLag) AndAlso JarrModList(tp.First).InStatus AndAlso Not tpLst.Contains(tp.Second + HsLag) Then tpLst.Add(tp.Second + HsLag)

                    Catch ex As Exception

                    End Try

                Next

            Else

                For I As Integer = 0 To oDDv.BAR5064.Count - 1

                    Dim tp = oDDv.BAR5064.tpKeys(I)

                    Try

                        Ix = CInt(Math.Truncate(tp.Second / dmk(nrd)) + 1)

                        If Not TimeLag.ContainsKey(Ix) Then Continue For

                        Lk = TimeLag(Ix)

                        If Lk = 0 Then Continue For

                        If DDeSelA(oDDv.time)(Ix + Lk) = 0 Then Continue For

                        HsLag = Lk * dmk(nrd)

                        If InstatH(tp.Second + HsLag) AndAlso JarrModList(tp.First).InStatus AndAlso Not tpLst.Contains(CDec(tp.Second + HsLag)) Then tpLst.Add(CDec(tp.Second + HsLag))

                    Catch ex As Exception

                    End Try

                Next

            End If

        End Sub

        ''' <summary>
        ''' Applies one fixed shift to every key by subtracting HsLag, which is TLk * dmk(nrd), with
        ''' the same selection, chunk and duplicate tests as FillDo1.
        ''' </summary>
        Private Sub FillDo3(ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short, ByVal HsLag As Decimal)

            If oDDv.EngineBit = EngineBit.Eng128 Then

                For I As Integer = 0 To oDDv.BAR5128.Count - 1

                    Dim tp = oDDv.BAR5128.tpKeys(I)

                    If InstatH(tp.Second - HsLag) AndAlso JarrModList(tp.First).InStatus AndAlso Not tpLst.Contains(tp.Second - HsLag) Then tpLst.Add(tp.Second - HsLag)

                Next

            Else

                For I As Integer = 0 To oDDv.BAR5064.Count - 1

                    Dim tp = oDDv.BAR5064.tpKeys(I)

                    If InstatH(tp.Second - HsLag) AndAlso JarrModList(tp.First).InStatus AndAlso Not tpLst.Contains(CDec(tp.Second - HsLag)) Then tpLst.Add(CDec(tp.Second - HsLag))

                Next

            End If

        End Sub

    End Class

#End Region

End Module

''' <summary>
''' Runs JOB02MxDyn for one data store on a worker call, serialised per conjunction.
''' </summary>
Public NotInheritable Class MxDynClass

    Dim oStm As COMMON_TYPES_NET.oStmType
    Dim oDDv As TYPES_DB.DDvType
    Dim oDDj As TYPES_DB.DDjType

    ''' <summary>
    ''' The conjunction is looked up once here; a CNJ of zero or less leaves oDDj as Nothing, and
    ''' Exec then runs without a lock.
    ''' </summary>
    Sub New(ByVal _oStm As COMMON_TYPES_NET.oStmType, ByVal _oDDv As TYPES_DB.DDvType)

        oStm = _oStm
        oDDv = _oDDv
        If oDDv.CNJ > 0 Then
            oDDj = oStm.oDtb.DDj(oDDv.CNJ)
        Else
            oDDj = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The signature fits a WaitCallback; state must be Nothing or an AutoResetEvent, otherwise the
    ''' cast in Finally throws.
    ''' </summary>
    Sub Exec(state As Object)
        Try
            If IsNothing(oDDj) Then
                JOB02MxDyn(oStm, oDDv)
            Else
                ' Runs for stores that share a conjunction wait on its SLK_CNJ lock and so never
                ' overlap.
                SyncLock oDDj.SLK_CNJ
                    JOB02MxDyn(oStm, oDDv)
                End SyncLock
            End If

        Catch ex As Exception
            Exit Sub
        Finally
            ' Signalled even after a swallowed exception, so a caller waiting on the event is
            ' always released.
            If Not IsNothing(state) Then CType(state, AutoResetEvent).Set()
        End Try

    End Sub

End Class
