' Inside the RGT class, these routines turn a block's stored cells into layout rows and cells.
' JarrSet_AJ128 walks every combination of valid dimension entries in BlkNEB and fills LP.jarr128
' and LP.JarrMod for a conjunction. NBuffer_1 routes one buffer of LP.h_FLD_NR slots to a write
' path or to a quick or slow read path. NBuf_CnjDo and NBuf_MayDo turn slot values into display
' row numbers kept in the job or in SL, and NBuffer_1aROslow reads typed values through BR into
' SL.ValuesN. Slots sit in jagged lists addressed as (index \ K_JARR)(index Mod K_JARR), -1 marks
' an empty slot, and each routine has mirrored Decimal and Double overloads.
#If CLOUD = 0 Then
Imports BoardSharedStructures
#Else
Imports BoardSilverlightSharedStructures
#End If
Imports BeamCommon
Imports TYPES_DB
Imports TYPES_Layout
Partial Module Lay_Rga2

    Partial Public Class RGT

        Public oStm As COMMON_TYPES_NET.oStmType
        ''' <summary>
        ''' Read by every routine here: slot count per buffer (h_FLD_NR), dimension counts (mNRD,
        ''' mNRJ), row modes per block (ROWmode) and the jarr128/JarrMod arrays filled by
        ''' JarrSet_AJ128.
        ''' </summary>
        Public LP As TYPES_Layout.LayPropsType  'parametri di stampa  blocco 
        ''' <summary>
        ''' Per-dimension ranges NEBini(k)..NEBend(k) into NEB and NEJ; a negative NEB entry marks a
        ''' position that is skipped when building or decoding combinations.
        ''' </summary>
        Public BlkNEB As Lay_Rga3.NEBtype

        ''' <summary>
        ''' Receives the results of the read paths: the running row counter ThisRow, the row maps
        ''' ValuesROW and VRowDic, and the cell store ValuesN.
        ''' </summary>
        Private SL As LayoutType 'parametri di stampa  layout
        ''' <summary>
        ''' Index into LP.ROWmode that picks the row mode for the read and decode paths below.
        ''' </summary>
        Private wBlk As Short
        ''' <summary>
        ''' Descriptor of the stored variable; its typ chooses the branch in NBuffer_1aROslow and
        ''' its BAR5lst*get methods decode the block found at b5pos.
        ''' </summary>
        Private oDDv As DDvType
        Private LayBlk As BLOCKtype
        ''' <summary>
        ''' Per-dimension multipliers, indexed 1..LP.mNRJ, that NBuf_CnjDo divides by to split a
        ''' packed slot value back into one position per dimension.
        ''' </summary>
        Private dmk() As Decimal
        ''' <summary>
        ''' Stream reader handed to every BAR5lst*get call, so it must be open on the block data
        ''' before a read path runs.
        ''' </summary>
        Private BR As System.IO.BinaryReader

#Region "ROW"

        ''' <summary>
        ''' Returns True once the conjunction wCnj has been expanded. It returns False when wCnj is
        ''' 0 or when too few dimensions have a valid entry; in both cases the arrays hold whatever
        ''' earlier steps left.
        ''' </summary>
        Public Function JarrSet_AJ128(ByRef wCnj As Short) As Boolean
            Dim ct As Integer
            Dim mycrs(32) As Integer, crspart(32) As Integer, k As Short, wk As Decimal, wSpar As Integer, i As Integer, r As Short, Val As Decimal, wd As Decimal, ok As Boolean
            'variante campione ed altri
            If wCnj <> 0 Then
                ApriCNJ(oStm, wCnj)
                LP.nrcnj = oStm.oDtb.DDj(wCnj).IdxMaxRounded
                ' Number of h_FLD_NR-sized groups minus one; for example IdxMaxRounded 255 and
                ' h_FLD_NR 64 give 256 / 64 - 1 = 3, so groups 0..3.
                LP.JarrModNr = ((oStm.oDtb.DDj(wCnj).IdxMaxRounded + 1) / LP.h_FLD_NR) - 1
                LP.jarr128redim(oStm.oDtb.DDj(wCnj).IdxMaxRounded)
                ' Every index up to nrcnj starts at -1, so any index that no combination reaches
                ' reads as empty.
                For i = 0 To LP.nrcnj
                    LP.jarr128(i \ K_JARR)(i Mod K_JARR) = -1
                Next i
                ReDim LP.JarrMod(LP.JarrModNr)
                ' -2 marks a group with no value; the main loop turns a group to -1 when at least
                ' one of its indices receives a value.
                For i = 0 To LP.JarrModNr
                    LP.JarrMod(i) = -2
                Next i
                r = 0
                ' Each cursor is moved to the first position in its range with a non-negative NEB,
                ' and that position is saved in crspart so the odometer can wrap back to it; r
                ' counts how many dimensions found one.
                For k = 1 To LP.mNRD
                    mycrs(k) = BlkNEB.NEBini(k) + 1
                    'cerca coti validi
                    Do Until mycrs(k) > BlkNEB.NEBend(k)
                        If BlkNEB.NEB(mycrs(k)) >= 0 Then
                            crspart(k) = mycrs(k)
                            r += 1
                            Exit Do
                        Else
                            mycrs(k) += 1
                        End If
                    Loop
                Next k
                ' Fewer than mNRJ dimensions with a valid entry means no full combination exists,
                ' so nothing is filled.
                If r < LP.mNRJ Then Exit Function
                ' Odometer over all valid combinations: r is non-zero while some dimension
                ' advanced and 0 once all of them have wrapped.
                Do While r > 0
                    Val = 0 : wd = 0
                    For k = 1 To LP.mNRJ
                        ' Val is the packed key: each cursor's offset from its range start times
                        ' that dimension's multiplier. With dmk(1)=1, dmk(2)=3 and offsets 2 and
                        ' 1, Val = 2 + 3 = 5, while wd sums the NEB values under the cursors.
                        wk = oStm.oDtb.DDj(wCnj).Dims.dmk(k) * (mycrs(k) - BlkNEB.NEBini(k) - 1)
                        Val += wk
                        wd += BlkNEB.NEB(mycrs(k))
                    Next k
                    ct += 1
                    ' Only a positive index from the conjunction's lookup is written; other keys
                    ' are dropped for this combination.
                    wSpar = oStm.oDtb.DDj(wCnj).JAR5128.IdxOf(Val)
                    If wSpar > 0 Then
                        i = wSpar
                        LP.jarr128(i \ K_JARR)(i Mod K_JARR) = wd
                        ' The index is reused as its group number; index 130 with h_FLD_NR 64
                        ' lands in group 2.
                        i = CInt(Math.Truncate(i / LP.h_FLD_NR))
                        LP.JarrMod(i) = -1
                    End If
                    'prossimo 
                    r = 0
                    ' Advances the lowest dimension first. A dimension at its end wraps to crspart
                    ' and the loop carries into the next dimension, while a successful step to a
                    ' valid position sets r and stops the carry.
                    For k = 1 To LP.mNRJ
                        If mycrs(k) = BlkNEB.NEBend(k) Then
                            mycrs(k) = crspart(k)
                        Else
                            mycrs(k) += 1
                            Do Until mycrs(k) > BlkNEB.NEBend(k)
                                If BlkNEB.NEB(mycrs(k)) >= 0 Then
                                    r = k : Exit Do
                                Else
                                    mycrs(k) += 1
                                End If
                            Loop
                        End If
                        ' A scan that ran past the end without meeting a valid entry also wraps,
                        ' so the cursor never stays outside its range and the carry moves on to
                        ' the next dimension.
                        If mycrs(k) > BlkNEB.NEBend(k) Then mycrs(k) = crspart(k)
                        If r > 0 Then Exit For
                    Next k
                Loop

                Return True
            End If
        End Function

        ''' <summary>
        ''' Dispatches one buffer: nothing happens while LP.SubStrada is set, and writes are refused
        ''' for a protected variable. Reads take the quick path only when the block's row mode is 0
        ''' and empty rows are not expected; otherwise they take the slow path.
        ''' </summary>
        Private Sub NBuffer_1(ByRef JarrMIX As List(Of Decimal()), ByRef SparCur As Integer, ByRef wWrite As Boolean, b5pos As Long, Optional ByVal tp As BoardUtilities.TypedPairFast(Of Integer, Decimal) = Nothing)
            If LP.SubStrada <> 0 Then Exit Sub
            If wWrite Then
                If oStm.oDtb.DDv(LayBlk.DDv).prot <> 0 Then Exit Sub
                NBuffer_1aWrite(JarrMIX, SparCur, b5pos, tp)
            Else
                If LP.ROWmode(wBlk) = 0 And Not LP.MayBeEmpty Then
                    NBuffer_1aROquick(JarrMIX, SparCur, b5pos)
                Else
                    NBuffer_1aROslow(JarrMIX, SparCur, b5pos)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Double counterpart of the Decimal dispatcher above, with the same guards and the same
        ''' choice between write, quick read and slow read.
        ''' </summary>
        Private Sub NBuffer_1(ByRef JarrMIX As List(Of Double()), ByRef SparCur As Integer, ByRef wWrite As Boolean, b5pos As Long, Optional ByVal tp As BoardUtilities.TypedPairFast(Of Integer, Double) = Nothing)
            If LP.SubStrada <> 0 Then Exit Sub
            If wWrite Then
                If oStm.oDtb.DDv(LayBlk.DDv).prot <> 0 Then Exit Sub
                NBuffer_1aWrite(JarrMIX, SparCur, b5pos, tp)
            Else
                If LP.ROWmode(wBlk) = 0 And Not LP.MayBeEmpty Then
                    NBuffer_1aROquick(JarrMIX, SparCur, b5pos)
                Else
                    NBuffer_1aROslow(JarrMIX, SparCur, b5pos)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Rewrites one buffer of slots starting at LP.Sparini, replacing each packed combination
        ''' value with a display row number. Returns -1 if any slot received a row and -2 if none
        ''' did.
        ''' </summary>
        Private Function NBuf_CnjDo(ByRef JarrMIX As List(Of Decimal())) As Short
            Dim vvu As Decimal, vvp As Decimal, u1 As Decimal, ValOpNum As Decimal, r As Integer, NewChild As Integer, WasAdded As Boolean
            Dim i As Integer, k As Integer, jMod As Integer = -2 ' usato con gli engine vecchi

            ' k starts one before Sparini because it is incremented before each use.
            k = LP.Sparini - 1
            For i = 1 To LP.h_FLD_NR  'confronto in disordine 
                k += 1
                If JarrMIX(k \ K_JARR)(k Mod K_JARR) > -1 Then
                    vvp = JarrMIX(k \ K_JARR)(k Mod K_JARR)
                    ' The slot is cleared before decoding, so a value that fails any dimension
                    ' check leaves the slot empty.
                    JarrMIX(k \ K_JARR)(k Mod K_JARR) = -1

                    ' Top dimension first: its position is the integer quotient by dmk(mNRJ), plus
                    ' one because positions start after NEBini.
                    u1 = Math.Truncate(vvp / dmk(LP.mNRJ)) + 1
                    If BlkNEB.NEBini(LP.mNRJ) + u1 <= BlkNEB.NEBend(LP.mNRJ) AndAlso BlkNEB.NEB(BlkNEB.NEBini(LP.mNRJ) + u1) >= 0 Then
                        ' Mode 1 keys the row by the slot index itself; mode 2 builds a sum of NEJ
                        ' values over the dimensions to use as the key.
                        If LP.ROWmode(LP.blk) = 1 Then
                            ValOpNum = k
                        ElseIf LP.ROWmode(LP.blk) = 2 Then
                            ValOpNum = BlkNEB.NEJ(BlkNEB.NEBini(LP.mNRJ) + u1)
                        End If

                        For j = LP.mNRJ - 1 To 1 Step -1
                            ' Lower digit as (vvp Mod dmk(j+1)) \ dmk(j), plus one. With dmk(1)=1,
                            ' dmk(2)=4 and vvp=9, the top digit is 9 \ 4 + 1 = 3 and digit 1 is (9
                            ' - 8) \ 1 + 1 = 2.
                            u1 = Math.Truncate((vvp - (Math.Truncate(vvp / dmk(j + 1)) * dmk(j + 1))) / dmk(j)) + 1
                            ' Any out-of-range or negative position abandons this slot and goes on
                            ' to the next one.
                            If BlkNEB.NEBini(j) + u1 > BlkNEB.NEBend(j) OrElse BlkNEB.NEB(BlkNEB.NEBini(j) + u1) < 0 Then GoTo NBuf_CnjDo5
                            If LP.ROWmode(wBlk) = 1 Then
                                ValOpNum = k
                            ElseIf LP.ROWmode(wBlk) = 2 Then
                                ValOpNum += BlkNEB.NEJ(BlkNEB.NEBini(j) + u1)
                            End If
                        Next j
                        jMod = -1
                        If LP.ROWmode(wBlk) = 1 Then
                            NewChild = CInt(ValOpNum)
                        ElseIf LP.ROWmode(wBlk) = 2 Then
                            ' In mode 2 the summed key is looked up in the job conjunction's index
                            ' for its engine width; if the lookup adds a new key, JOBcnjChanged is
                            ' set.
                            If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).EngineBit = EngineBit.b_128 Then
                                NewChild = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).JAR5128.IdxOf(ValOpNum, oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxMax, WasAdded, False, False)
                            Else
                                NewChild = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).JAR5064.IdxOf(ValOpNum, oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxMax, WasAdded, False, False)
                            End If
                            If WasAdded Then oStm.SessionDTB.oJob.JOBcnjChanged = True
                        End If
                        ' JobVrow grows in steps of 300000 with Preserve, so existing row
                        ' assignments are kept.
                        If NewChild > UBound(oStm.SessionDTB.oJob.JobVrow) Then
                            ReDim Preserve oStm.SessionDTB.oJob.JobVrow(UBound(oStm.SessionDTB.oJob.JobVrow) + 300000)
                        End If
                        ' A child seen for the first time takes the next SL.ThisRow, so rows are
                        ' numbered in first-seen order and repeated children share one row.
                        If oStm.SessionDTB.oJob.JobVrow(NewChild) = 0 Then
                            SL.ThisRow += 1
                            oStm.SessionDTB.oJob.JobVrow(NewChild) = SL.ThisRow
                        End If
                        JarrMIX(k \ K_JARR)(k Mod K_JARR) = oStm.SessionDTB.oJob.JobVrow(NewChild)
                    End If
                End If
NBuf_CnjDo5:
            Next i
            Return jMod
        End Function

        ''' <summary>
        ''' Double counterpart of the Decimal decoder above; u1 is held as Long, and for the 128
        ''' engine the key is converted with CDec before the lookup.
        ''' </summary>
        Private Function NBuf_CnjDo(ByRef JarrMIX As List(Of Double())) As Short
            Dim vvu As Double, vvp As Double, u1 As Long, ValOpNum As Double, r As Integer, NewChild As Integer, WasAdded As Boolean
            Dim i As Integer, k As Integer, jMod As Integer = -2 ' usato con gli engine vecchi

            k = LP.Sparini - 1
            For i = 1 To LP.h_FLD_NR  'confronto in disordine 
                k += 1
                If JarrMIX(k \ K_JARR)(k Mod K_JARR) > -1 Then
                    vvp = JarrMIX(k \ K_JARR)(k Mod K_JARR)
                    JarrMIX(k \ K_JARR)(k Mod K_JARR) = -1

                    u1 = Math.Truncate(vvp / dmk(LP.mNRJ)) + 1
                    If BlkNEB.NEBini(LP.mNRJ) + u1 <= BlkNEB.NEBend(LP.mNRJ) AndAlso BlkNEB.NEB(BlkNEB.NEBini(LP.mNRJ) + u1) >= 0 Then
                        If LP.ROWmode(LP.blk) = 1 Then
                            ValOpNum = k
                        ElseIf LP.ROWmode(LP.blk) = 2 Then
                            ValOpNum = BlkNEB.NEJ(BlkNEB.NEBini(LP.mNRJ) + u1)
                        End If

                        For j = LP.mNRJ - 1 To 1 Step -1
                            u1 = Math.Truncate((vvp - (Math.Truncate(vvp / dmk(j + 1)) * dmk(j + 1))) / dmk(j)) + 1
                            If BlkNEB.NEBini(j) + u1 > BlkNEB.NEBend(j) OrElse BlkNEB.NEB(BlkNEB.NEBini(j) + u1) < 0 Then GoTo NBuf_CnjDo5
                            If LP.ROWmode(wBlk) = 1 Then
                                ValOpNum = k
                            ElseIf LP.ROWmode(wBlk) = 2 Then
                                ValOpNum += BlkNEB.NEJ(BlkNEB.NEBini(j) + u1)
                            End If
                        Next j
                        jMod = -1
                        If LP.ROWmode(wBlk) = 1 Then
                            NewChild = CInt(ValOpNum)
                        ElseIf LP.ROWmode(wBlk) = 2 Then
                            If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).EngineBit = EngineBit.b_128 Then
                                NewChild = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).JAR5128.IdxOf(CDec(ValOpNum), oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxMax, WasAdded, False, False)
                            Else
                                NewChild = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).JAR5064.IdxOf(ValOpNum, oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxMax, WasAdded, False, False)
                            End If
                            If WasAdded Then oStm.SessionDTB.oJob.JOBcnjChanged = True
                        End If
                        If NewChild > UBound(oStm.SessionDTB.oJob.JobVrow) Then
                            ReDim Preserve oStm.SessionDTB.oJob.JobVrow(UBound(oStm.SessionDTB.oJob.JobVrow) + 300000)
                        End If
                        If oStm.SessionDTB.oJob.JobVrow(NewChild) = 0 Then
                            SL.ThisRow += 1
                            oStm.SessionDTB.oJob.JobVrow(NewChild) = SL.ThisRow
                        End If
                        JarrMIX(k \ K_JARR)(k Mod K_JARR) = oStm.SessionDTB.oJob.JobVrow(NewChild)
                    End If
                End If
NBuf_CnjDo5:
            Next i
            Return jMod
        End Function

        ''' <summary>
        ''' Walks h_FLD_NR slots after SparCur and gives each distinct row key a display row number
        ''' in first-seen order. SparCur returns advanced by h_FLD_NR for the caller's next buffer.
        ''' </summary>
        Private Sub NBuf_MayDo(ByRef JarrMIX As List(Of Double()), ByRef SparCur As Integer)
            Dim r As Integer, i As Short
            ' When all rows are shown, the dense ValuesROW array holds the mapping, where 0 means
            ' unassigned; otherwise the sparse VRowDic holds only rows that occur.
            If SL.RowsShowAll Then
                For i = 1 To LP.h_FLD_NR
                    SparCur += 1
                    If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                        ' Row key is LP.DHpar plus the slot value, truncated; for example DHpar 10
                        ' and slot value 3 give row key 13.
                        r = CInt(Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)))
                        If SL.ValuesROW(r).Vrow = 0 Then
                            SL.ThisRow += 1
                            SL.ValuesROW(r).Vrow = SL.ThisRow
                        End If
                    End If
                Next i
            Else
                For i = 1 To LP.h_FLD_NR
                    SparCur += 1
                    If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                        r = CInt(Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)))
                        If Not SL.VRowDic.ContainsKey(r) Then
                            SL.ThisRow += 1
                            SL.VRowDic(r) = SL.ThisRow
                        End If
                    End If
                Next i
            End If

        End Sub

        ''' <summary>
        ''' Decimal counterpart of the Double version above, with the same row numbering and the
        ''' same SparCur advance.
        ''' </summary>
        Private Sub NBuf_MayDo(ByRef JarrMIX As List(Of Decimal()), ByRef SparCur As Integer)
            Dim r As Integer, i As Short
            If SL.RowsShowAll Then
                For i = 1 To LP.h_FLD_NR
                    SparCur += 1

                    If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                        r = CInt(Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)))
                        If SL.ValuesROW(r).Vrow = 0 Then
                            SL.ThisRow += 1
                            SL.ValuesROW(r).Vrow = SL.ThisRow
                        End If
                    End If
                Next i
            Else
                For i = 1 To LP.h_FLD_NR
                    SparCur += 1
                    If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then

                        r = CInt(Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)))
                        If Not SL.VRowDic.ContainsKey(r) Then
                            SL.ThisRow += 1
                            SL.VRowDic(r) = SL.ThisRow
                        End If
                    End If
                Next i
            End If
        End Sub



        ''' <summary>
        ''' Reads the block at b5pos for the current variable type and puts each present value into
        ''' SL.ValuesN at the row and column from GetMyRowCol128. Each branch advances SparCur by
        ''' h_FLD_NR except the text type.
        ''' </summary>
        Private Sub NBuffer_1aROslow(ByRef JarrMIX As List(Of Decimal()), ByRef SparCur As Integer, b5pos As Long)
            ' ok is passed to GetMyRowCol128 and is True only when empty rows may occur, not all
            ' rows are shown and there is no job conjunction.
            Dim ro As Integer, co As Integer, i As Short, k As Short, ok As Boolean = (LP.MayBeEmpty AndAlso Not SL.RowsShowAll AndAlso oStm.SessionDTB.oJob.JOBcnj = 0)
            ' k indexes the packed value list, which holds one entry per set bit; starting at -1
            ' makes the first set bit read vals(0).
            k = -1
            Select Case oDDv.typ
                Case 1 'BoolValue = 1
                    Dim vv = oDDv.BAR5lstSget(b5pos, BR) : Dim barr As BitArray = vv.BitArr
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            ' k advances on every set bit, even when the slot itself is empty, so
                            ' that later bits still read their own value from the packed list.
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol128(ro, co, SparCur, ok)
                                SL.ValuesN.Add(ro, co, vv.vals(k))
                            End If
                        End If
                    Next i

                Case 2 'NumValue = 2
                    Dim vv = oDDv.BAR5lstDget(b5pos, BR) : Dim barr As BitArray = vv.BitArr
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol128(ro, co, SparCur, ok)
                                SL.ValuesN.Add(ro, co, vv.vals(k))
                            End If
                        End If
                    Next i

                Case 3  'IntValue = 3
                    Dim vv = oDDv.BAR5lstIget(b5pos, BR) : Dim barr As BitArray = New BitArray(vv.bits)
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol128(ro, co, SparCur, ok)
                                SL.ValuesN.Add(ro, co, vv.vals(k))
                            End If
                        End If
                    Next i

                Case 4 'curValue = 4
                    Dim vv = oDDv.BAR5lstCget(b5pos, BR) : Dim barr As BitArray = vv.BitArr
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol128(ro, co, SparCur, ok)
                                ' Currency values are stored scaled by 10000 and are turned back
                                ' into a Double; a stored 125000 becomes 12.5.
                                SL.ValuesN.Add(ro, co, CType(vv.vals(k) / 10000, Double))
                            End If
                        End If
                    Next i

                Case 5 'STRValue = 5
                    Dim vv = oDDv.BAR5lstT1get(b5pos, BR) : Dim barr As BitArray = New BitArray(vv.bits)
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol128(ro, co, SparCur, ok)
                                SL.ValuesN(ro, co) = vv.vals(k)
                            End If
                        End If
                    Next i

                Case 7 'DATEValue = 7
                    Dim vv = oDDv.BAR5lstGget(b5pos, BR) : Dim barr As BitArray = New BitArray(vv.bits)
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            ' Entries equal to Nothing are skipped; because And does not
                            ' short-circuit, vals(k) is evaluated even for empty slots.
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 And vv.vals(k) <> Nothing Then
                                GetMyRowCol128(ro, co, SparCur, ok)
                                SL.ValuesN(ro, co) = CDate(vv.vals(k))
                                ' UseIt 2 routes the date through SetValueDate; any other setting
                                ' keeps the plain date cell.
                                If LayBlk.UseIt = 2 Then
                                    SetValueDate(SL.ValuesN(ro, co), CDate(vv.vals(k)))
                                Else
                                    SL.ValuesN(ro, co) = CDate(vv.vals(k))
                                End If
                            End If
                        End If
                    Next i
                Case 6 'TXTValue = 6
                    ' Text values are not read here, and SparCur is left unchanged.
                    Return
                Case 8 'T3Value = 8
                    Dim vv = oDDv.BAR5lstT3get(b5pos, BR) : Dim barr As BitArray = New BitArray(vv.bits)
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol128(ro, co, SparCur, ok)
                                ' The T3 cell is rebuilt by RTrimT3 from its current content, the
                                ' page index of the block, the bit position i and the slot
                                ' SparCur.
                                SL.ValuesN(ro, co) = RTrimT3(oStm, SL.ValuesN(ro, co), oDDv, b5pos, vv.pagIdx, i, SparCur, LP)
                            End If
                        End If
                    Next i

            End Select
        End Sub

        ''' <summary>
        ''' Double counterpart of the Decimal reader above, identical branch for branch except that
        ''' cells are located with GetMyRowCol064.
        ''' </summary>
        Private Sub NBuffer_1aROslow(ByRef JarrMIX As List(Of Double()), ByRef SparCur As Integer, b5pos As Long)
            Dim ro As Integer, co As Integer, i As Short, k As Short, ok As Boolean = (LP.MayBeEmpty AndAlso Not SL.RowsShowAll AndAlso oStm.SessionDTB.oJob.JOBcnj = 0)
            k = -1
            Select Case oDDv.typ
                Case 1 'BoolValue = 1
                    Dim vv = oDDv.BAR5lstSget(b5pos, BR) : Dim barr As BitArray = vv.BitArr
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol064(ro, co, SparCur, ok)
                                SL.ValuesN.Add(ro, co, vv.vals(k))
                            End If
                        End If
                    Next i

                Case 2 'NumValue = 2
                    Dim vv = oDDv.BAR5lstDget(b5pos, BR) : Dim barr As BitArray = vv.BitArr
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol064(ro, co, SparCur, ok)
                                SL.ValuesN.Add(ro, co, vv.vals(k))
                            End If
                        End If
                    Next i

                Case 3  'IntValue = 3
                    Dim vv = oDDv.BAR5lstIget(b5pos, BR) : Dim barr As BitArray = New BitArray(vv.bits)
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol064(ro, co, SparCur, ok)
                                SL.ValuesN.Add(ro, co, vv.vals(k))
                            End If
                        End If
                    Next i

                Case 4 'curValue = 4
                    Dim vv = oDDv.BAR5lstCget(b5pos, BR) : Dim barr As BitArray = vv.BitArr
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol064(ro, co, SparCur, ok)
                                SL.ValuesN.Add(ro, co, CType(vv.vals(k) / 10000, Double))
                            End If
                        End If
                    Next i

                Case 5 'STRValue = 5
                    Dim vv = oDDv.BAR5lstT1get(b5pos, BR) : Dim barr As BitArray = New BitArray(vv.bits)
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol064(ro, co, SparCur, ok)
                                SL.ValuesN(ro, co) = vv.vals(k)
                            End If
                        End If
                    Next i

                Case 7 'DATEValue = 7
                    Dim vv = oDDv.BAR5lstGget(b5pos, BR) : Dim barr As BitArray = New BitArray(vv.bits)
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 And vv.vals(k) <> Nothing Then
                                GetMyRowCol064(ro, co, SparCur, ok)
                                SL.ValuesN(ro, co) = CDate(vv.vals(k))
                                If LayBlk.UseIt = 2 Then
                                    SetValueDate(SL.ValuesN(ro, co), CDate(vv.vals(k)))
                                Else
                                    SL.ValuesN(ro, co) = CDate(vv.vals(k))
                                End If
                            End If
                        End If
                    Next i
                Case 6 'TXTValue = 6
                    Return
                Case 8 'T3Value = 8
                    Dim vv = oDDv.BAR5lstT3get(b5pos, BR) : Dim barr As BitArray = New BitArray(vv.bits)
                    For i = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If barr(i) Then
                            k += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                GetMyRowCol064(ro, co, SparCur, ok)
                                SL.ValuesN(ro, co) = RTrimT3(oStm, SL.ValuesN(ro, co), oDDv, b5pos, vv.pagIdx, i, SparCur, LP)
                            End If
                        End If
                    Next i

            End Select
        End Sub

#End Region


    End Class

End Module
