' Decodes mixed-radix key values against per-level lookup tables in BlkNEB to decide which record
' slots survive and what numeric offset each carries, then uses the survivors to fill count
' buffers or hand them to per-slot workers. InstatH decodes the levels above mNRJ from a key hash
' into LP.DHpar and LP.DHcnj. InstatJ and InstatJcnj decode the lower levels of every slot in one
' block of a chunked joint array, leaving a summed offset on a hit and -1 on a miss, and return -1
' or -2, which callers cache per block in LP.JarrMod. NBuf_MXC, NBuf_MAY and NBuf_CNJ_STD all set
' LP.mNRD, LP.mNRJ and LP.Sparini before calling these helpers, and the helpers read that shared
' state.
Partial Module Lay_Rga2

    Partial Public Class RGT

        ''' <summary>
        ''' Scans the LP.h_FLD_NR slots that start at LP.Sparini and decodes each unmarked slot
        ''' value digit by digit, from level mNRJ down to 1. ROWmode 0 sums NEB entries and ROWmode
        ''' 3 sums NEJ entries. Returns -1 if at least one slot fully decoded and -2 otherwise.
        ''' </summary>
        Public Function InstatJcnj(ByRef JarrMIX As List(Of Decimal())) As Short
            'Lavora su JarrMIX -------------------------
            Dim k As Integer, j As Integer, i_arr As Integer = -2
            Dim fjD As Decimal, fmj As Decimal, JV As Decimal
            Dim fi_arr As Integer

            ' Starts one before Sparini because the loop increments first, so the slots visited
            ' are Sparini through Sparini + h_FLD_NR - 1.
            fi_arr = LP.Sparini - 1
            If LP.ROWmode(wBlk) = 0 Then
                'Only (0,0) Matrici standard
                'INATTIVA File-Solo Attefidate -------------------------
                For k = 1 To LP.h_FLD_NR
                    fi_arr += 1
                    ' Each slot is addressed as chunk fi_arr \ K_JARR at offset fi_arr Mod K_JARR.
                    ' For example, with K_JARR = 1000, slot 2503 is chunk 2, offset 503. Values of
                    ' -1 or below are already marked and are not decoded again.
                    If JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) <= -1 Then
                        Continue For
                    End If
                    'ripristina valore originale da jarrMIX
                    JV = JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR)
                    'come unico segnale di battuta . . .
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = -1

                    ' Top digit, 1-based. For example, with dmk(2) = 10, dmk(1) = 1, mNRJ = 2 and
                    ' JV = 37, this gives trunc(3.7) + 1 = 4.
                    fjD = Math.Truncate(JV / dmk(LP.mNRJ)) + 1

                    '1^ Step Tenta HIT Uscita Parziale - non serve Exit Function
                    If BlkNEB.NEBini(LP.mNRJ) + fjD > BlkNEB.NEBend(LP.mNRJ) OrElse
                       BlkNEB.NEB(CInt(BlkNEB.NEBini(LP.mNRJ) + fjD)) < 0 Then
                        ' A digit past NEBend for the level, or a negative NEB entry, means that
                        ' level has no mapping, so the slot stays -1.
                        Continue For
                    End If

                    fmj = BlkNEB.NEB(CInt(BlkNEB.NEBini(LP.mNRJ) + fjD))
                    ' Lower digits come from the remainder below the next place value. In the
                    ' example, 37 - 3*10 = 7, so digit trunc(7/1) + 1 = 8 is looked up at
                    ' NEBini(1) + 8.
                    For j = LP.mNRJ - 1 To 1 Step -1
                        'Ribalto fD e calcola sul fly
                        fjD = JV - Math.Truncate(JV / dmk(j + 1)) * dmk(j + 1)
                        fjD = Math.Truncate(fjD / dmk(j)) + 1
                        If BlkNEB.NEBini(j) + fjD > BlkNEB.NEBend(j) OrElse
                           BlkNEB.NEB(CInt(BlkNEB.NEBini(j) + fjD)) < 0 Then
                            ' One missing level discards the whole slot: the sum is not written
                            ' and i_arr is not changed.
                            GoTo Lay_Prox_INH_MML_Get
                        End If
                        fmj += BlkNEB.NEB(CInt(BlkNEB.NEBini(j) + fjD))
                    Next

                    '-1 valore positivo se HIT
                    i_arr = -1

                    ' A full hit replaces the encoded value with the sum of the level entries.
                    ' Every summed entry passed the >= 0 test, so the stored value is not
                    ' negative.
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = fmj
Lay_Prox_INH_MML_Get:
                Next
            ElseIf LP.ROWmode(wBlk) = 3 Then
                'Only (0,3) Matrici standard

                'INATTIVA File-Solo Attefidate -------------------------
                For k = 1 To LP.h_FLD_NR
                    'adj contatore
                    fi_arr += 1
                    If JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) <= -1 Then
                        Continue For
                    End If
                    'ripristina valore originale da jarrMIX
                    JV = JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR)
                    'come unico segnale di battuta . . .
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = -1

                    'Cerca Nj . . .
                    fjD = Math.Truncate(JV / dmk(LP.mNRJ)) + 1
                    ' In ROWmode 3 validity is still judged on NEB, but the amounts taken come
                    ' from the parallel NEJ table at the same index.
                    If BlkNEB.NEBini(LP.mNRJ) + fjD > BlkNEB.NEBend(LP.mNRJ) OrElse
                       BlkNEB.NEB(CInt(BlkNEB.NEBini(LP.mNRJ) + fjD)) < 0 Then
                        Continue For
                    End If

                    'Carica Aggregato per Riga Padre . . .
                    fmj = BlkNEB.NEJ(CInt(BlkNEB.NEBini(LP.mNRJ) + fjD))
                    ' Same remainder decoding as the ROWmode 0 branch, with the bounds check on
                    ' NEB and the sum on NEJ.
                    For j = LP.mNRJ - 1 To 1 Step -1
                        'Ribalto fD e calcola sul fly
                        fjD = JV - Math.Truncate(JV / dmk(j + 1)) * dmk(j + 1)
                        fjD = Math.Truncate(fjD / dmk(j)) + 1
                        If BlkNEB.NEBini(j) + fjD > BlkNEB.NEBend(j) OrElse
                           BlkNEB.NEB(CInt(BlkNEB.NEBini(j) + fjD)) < 0 Then
                            GoTo Lay_Prox_INH_MMJ_Get
                        End If
                        fmj += BlkNEB.NEJ(CInt(BlkNEB.NEBini(j) + fjD))
                    Next

                    '-1 valore positivo se HIT
                    i_arr = -1

                    ' Stores the NEJ sum. A slot that missed at any level keeps the -1 written
                    ' above.
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = fmj
Lay_Prox_INH_MMJ_Get:
                Next

            End If

            ' The Short result is -1 when any slot hit and -2 otherwise. Callers store it in
            ' LP.JarrMod.
            Return i_arr

        End Function

        ''' <summary>
        ''' Double overload with the same flow as the Decimal one. The digit is held as Int64, so
        ''' the truncated quotient becomes an integer index before it is added to NEBini.
        ''' </summary>
        Public Function InstatJcnj(ByRef JarrMIX As List(Of Double())) As Short
            'Lavora su JarrMIX -------------------------
            Dim k As Integer, j As Integer, i_arr As Integer = -2
            Dim fjD As Int64, fmj As Double, JV As Double
            Dim fi_arr As Integer

            fi_arr = LP.Sparini - 1
            If LP.ROWmode(wBlk) = 0 Then
                'Only (0,0) Matrici standard
                'INATTIVA File-Solo Attefidate -------------------------
                For k = 1 To LP.h_FLD_NR
                    ' Same pre-increment as the Decimal overload, so slots Sparini through Sparini
                    ' + h_FLD_NR - 1 are visited.
                    fi_arr += 1
                    If JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) <= -1 Then
                        Continue For
                    End If
                    'ripristina valore originale da jarrMIX
                    JV = JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR)
                    'come unico segnale di battuta . . .
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = -1

                    ' Top digit, for example trunc(37/10) + 1 = 4 when dmk(mNRJ) = 10.
                    fjD = Math.Truncate(JV / dmk(LP.mNRJ)) + 1

                    '1^ Step Tenta HIT Uscita Parziale - non serve Exit Function
                    If BlkNEB.NEBini(LP.mNRJ) + fjD > BlkNEB.NEBend(LP.mNRJ) OrElse
                       BlkNEB.NEB(CInt(BlkNEB.NEBini(LP.mNRJ) + fjD)) < 0 Then
                        Continue For
                    End If

                    fmj = BlkNEB.NEB(CInt(BlkNEB.NEBini(LP.mNRJ) + fjD))
                    For j = LP.mNRJ - 1 To 1 Step -1
                        'Ribalto fD e calcola sul fly
                        fjD = Math.Truncate((JV - Math.Truncate(JV / dmk(j + 1)) * dmk(j + 1)) / dmk(j)) + 1
                        If BlkNEB.NEBini(j) + fjD > BlkNEB.NEBend(j) OrElse
                           BlkNEB.NEB(CInt(BlkNEB.NEBini(j) + fjD)) < 0 Then
                            GoTo Lay_Prox_INH_MML_Get
                        End If
                        fmj += BlkNEB.NEB(CInt(BlkNEB.NEBini(j) + fjD))
                    Next

                    '-1 valore positivo se HIT
                    i_arr = -1

                    ' Written only after every level from mNRJ down to 1 passed. Misses keep -1.
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = fmj
Lay_Prox_INH_MML_Get:
                Next
            ElseIf LP.ROWmode(wBlk) = 3 Then
                'Only (0,3) Matrici standard

                'INATTIVA File-Solo Attefidate -------------------------
                For k = 1 To LP.h_FLD_NR
                    'adj contatore
                    fi_arr += 1
                    If JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) <= -1 Then
                        Continue For
                    End If
                    'ripristina valore originale da jarrMIX
                    JV = JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR)
                    'come unico segnale di battuta . . .
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = -1

                    'Cerca Nj . . .
                    fjD = Math.Truncate(JV / dmk(LP.mNRJ)) + 1
                    If BlkNEB.NEBini(LP.mNRJ) + fjD > BlkNEB.NEBend(LP.mNRJ) OrElse
                       BlkNEB.NEB(CInt(BlkNEB.NEBini(LP.mNRJ) + fjD)) < 0 Then
                        Continue For
                    End If

                    'Carica Aggregato per Riga Padre . . .
                    fmj = BlkNEB.NEJ(CInt(BlkNEB.NEBini(LP.mNRJ) + fjD))
                    ' ROWmode 3 again checks NEB and accumulates NEJ.
                    For j = LP.mNRJ - 1 To 1 Step -1
                        'Ribalto fD e calcola sul fly
                        fjD = Math.Truncate((JV - Math.Truncate(JV / dmk(j + 1)) * dmk(j + 1)) / dmk(j)) + 1
                        If BlkNEB.NEBini(j) + fjD > BlkNEB.NEBend(j) OrElse
                           BlkNEB.NEB(CInt(BlkNEB.NEBini(j) + fjD)) < 0 Then
                            GoTo Lay_Prox_INH_MMJ_Get
                        End If
                        fmj += BlkNEB.NEJ(CInt(BlkNEB.NEBini(j) + fjD))
                    Next

                    '-1 valore positivo se HIT
                    i_arr = -1

                    ' Stores the NEJ-based sum for the slot.
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = fmj
Lay_Prox_INH_MMJ_Get:
                Next

            End If

            ' -2 means no slot in this block hit, including when ROWmode is neither 0 nor 3.
            Return i_arr

        End Function

        ''' <summary>
        ''' Decodes each unmarked slot of the block starting at LP.Sparini across all mNRJ levels,
        ''' always summing NEB. The slot is written only if every level hit. Returns -1 if any slot
        ''' hit and -2 otherwise.
        ''' </summary>
        Private Function InstatJ(ByRef JarrMIX As List(Of Decimal())) As Short
            Dim fmj As Decimal
            Dim j As Short, k As Short, fjD As Decimal, JV As Decimal
            Dim filast As Decimal
            Dim fi_arr As Integer
            Dim cnt_ok As Short
            Dim i_arr As Integer = -2

            ' Pre-increment start: the first slot processed is Sparini itself.
            fi_arr = LP.Sparini - 1
            For j = 1 To LP.h_FLD_NR
                fi_arr += 1
                If JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) <= -1 Then
                    Continue For
                End If
                ' The sum, previous place value and level count are reset for each slot so nothing
                ' carries over from the last one.
                fmj = 0.0!
                filast = 0.0!
                cnt_ok = 0

                'ripristina valore originale da jarrMIX
                JV = JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR)
                'come unico segnale di battuta . . .
                JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = -1

                ' Walks from the most significant level (mNRJ) down to 1.
                For k = LP.mNRJ To 1 Step -1

                    ' filast = 0 marks the first level. There, only the top digit is taken, and
                    ' dmk(k) is remembered for the next level's remainder.
                    If filast = 0.0 Then
                        fjD = Math.Truncate(JV / dmk(k)) + 1
                        filast = dmk(k)
                    Else
                        ' Strips the higher part using the previous place value. For example, with
                        ' JV = 37, filast = 10 and dmk(k) = 1: 37 - 3*10 = 7, giving digit
                        ' trunc(7/1) + 1 = 8.
                        fjD = Math.Truncate(JV / filast)
                        'Devo togliere la parte più significativa esima
                        fjD = JV - fjD * filast
                        filast = dmk(k)
                        fjD = Math.Truncate(fjD / filast) + 1
                    End If

                    'tento di fare l'HIT
                    If BlkNEB.NEBini(k) + fjD > BlkNEB.NEBend(k) OrElse
                       Not (BlkNEB.NEB(CInt(BlkNEB.NEBini(k) + fjD)) >= 0) Then
                        ' Stops at the first level without a mapping. cnt_ok then stays below mNRJ
                        ' and the slot keeps -1.
                        Exit For
                    End If
                    'INSTAT Hit Totale

                    cnt_ok += 1
                    ' Adds this level's NEB entry to the running offset for the slot.
                    fmj += BlkNEB.NEB(CInt(BlkNEB.NEBini(k) + fjD))  'definitivo

                Next

                ' Only a full match writes the sum. With mNRJ = 0 the inner loop is empty, cnt_ok
                ' equals 0, and every unmarked slot becomes 0 and counts as a hit.
                If cnt_ok = LP.mNRJ Then
                    '-1 valore positivo come unico segnale di battuta . . .
                    i_arr = -1
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = fmj
                End If
            Next

            ' -1 if at least one slot hit in the block, otherwise -2.
            Return i_arr
        End Function

        ''' <summary>
        ''' Double overload of InstatJ. The digits, place values and sums are all Doubles, and the
        ''' flow is unchanged.
        ''' </summary>
        Private Function InstatJ(ByRef JarrMIX As List(Of Double())) As Short
            Dim fmj As Double
            Dim j As Short, k As Short, fjD As Double, JV As Double
            Dim filast As Double
            Dim fi_arr As Integer
            Dim cnt_ok As Short
            Dim i_arr As Integer = -2

            fi_arr = LP.Sparini - 1
            For j = 1 To LP.h_FLD_NR
                fi_arr += 1
                If JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) <= -1 Then
                    Continue For
                End If
                fmj = 0.0!
                filast = 0.0!
                cnt_ok = 0

                'ripristina valore originale da jarrMIX
                JV = JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR)
                'come unico segnale di battuta . . .
                JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = -1

                ' The level loop runs from mNRJ down to 1, with filast = 0 marking the first pass.
                For k = LP.mNRJ To 1 Step -1

                    If filast = 0.0 Then
                        fjD = Math.Truncate(JV / dmk(k)) + 1
                        filast = dmk(k)
                    Else
                        fjD = Math.Truncate(JV / filast)
                        'Devo togliere la parte più significativa esima
                        fjD = JV - fjD * filast
                        filast = dmk(k)
                        fjD = Math.Truncate(fjD / filast) + 1
                    End If

                    'tento di fare l'HIT
                    If BlkNEB.NEBini(k) + fjD > BlkNEB.NEBend(k) OrElse
                       Not (BlkNEB.NEB(CInt(BlkNEB.NEBini(k) + fjD)) >= 0) Then
                        Exit For
                    End If
                    'INSTAT Hit Totale

                    cnt_ok += 1
                    fmj += BlkNEB.NEB(CInt(BlkNEB.NEBini(k) + fjD))  'definitivo

                Next

                ' Writes the NEB sum only when all mNRJ levels matched.
                If cnt_ok = LP.mNRJ Then
                    '-1 valore positivo come unico segnale di battuta . . .
                    i_arr = -1
                    JarrMIX(fi_arr \ K_JARR)(fi_arr Mod K_JARR) = fmj
                End If
            Next

            ' The block verdict is cached by callers in LP.JarrMod.
            Return i_arr
        End Function

        ''' <summary>
        ''' Decodes the levels above mNRJ (mNRD down to mNRJ + 1) from a key hash. NEB entries are
        ''' summed into LP.DHpar, and NEJ entries into LP.DHcnj in ROWmode 3. Returns False at the
        ''' first level without a mapping.
        ''' </summary>
        Public Function InstatH(hash As Decimal) As Boolean
            ' Both accumulators are cleared on every call, so callers read them right after a True
            ' result.
            LP.DHpar = 0.0! : LP.DHcnj = 0.0!
            ' With no levels above the joint ones, nothing is decoded, and the key passes with
            ' zero offsets.
            If LP.mNRD <= LP.mNRJ Then
                Return True
            End If

            Dim k As Integer, fjD As Decimal

            ' Level mNRD takes the top digit. Each lower level takes trunc((hash mod dmk(k+1)) /
            ' dmk(k)) + 1. For example, hash = 452 with dmk(3) = 100 and dmk(2) = 10 gives digits
            ' 5 and 6.
            For k = LP.mNRD To LP.mNRJ + 1 Step -1
                'Ribalto fD e calcola sul fly
                If k = LP.mNRD Then
                    fjD = Math.Truncate(hash / dmk(k)) + 1
                Else
                    fjD = hash - Math.Truncate(hash / dmk(k + 1)) * dmk(k + 1)
                    fjD = Math.Truncate(fjD / dmk(k)) + 1
                End If
                If BlkNEB.NEBini(k) + fjD > BlkNEB.NEBend(k) OrElse
                   BlkNEB.NEB(CInt(BlkNEB.NEBini(k) + fjD)) < 0 Then
                    ' On False, DHpar and DHcnj hold partial sums from the levels already passed,
                    ' and callers skip the key.
                    Return False
                End If

                ' Accumulates the parent offset that NBuf_MXC later adds to each slot value.
                LP.DHpar += BlkNEB.NEB(CInt(BlkNEB.NEBini(k) + fjD))

                ' NEJ is read at the same index as NEB, but only in ROWmode 3.
                If LP.ROWmode(wBlk) = 3 Then
                    LP.DHcnj += BlkNEB.NEJ(CInt(BlkNEB.NEBini(k) + fjD))
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Double overload of InstatH. The digit is an Int64 index, and otherwise the rules are the
        ''' same.
        ''' </summary>
        Public Function InstatH(hash As Double) As Boolean
            LP.DHpar = 0.0! : LP.DHcnj = 0.0!
            If LP.mNRD <= LP.mNRJ Then
                Return True
            End If

            Dim k As Integer
            ' The digit is held as Int64, so NEBini(k) + fjD is an integral index.
            Dim fjD As Int64

            For k = LP.mNRD To LP.mNRJ + 1 Step -1
                'Ribalto fD e calcola sul fly
                If k = LP.mNRD Then
                    ' Top level: digit = trunc(hash / dmk(mNRD)) + 1.
                    fjD = Math.Truncate(hash / dmk(k)) + 1
                Else
                    'Ribalto fD e calcola sul fly
                    fjD = Math.Truncate((hash - Math.Truncate(hash / dmk(k + 1)) * dmk(k + 1)) / dmk(k)) + 1
                End If
                If BlkNEB.NEBini(k) + fjD > BlkNEB.NEBend(k) OrElse
                   BlkNEB.NEB(CInt(BlkNEB.NEBini(k) + fjD)) < 0 Then
                    ' Stops at the first missing level. The sums gathered so far stay in LP.
                    Return False
                End If

                LP.DHpar += BlkNEB.NEB(CInt(BlkNEB.NEBini(k) + fjD))  'OK Blindata File db

                ' DHcnj grows only in ROWmode 3 and otherwise remains 0.
                If LP.ROWmode(wBlk) = 3 Then
                    LP.DHcnj += BlkNEB.NEJ(CInt(BlkNEB.NEBini(k) + fjD))
                End If
            Next

            ' Every level from mNRD down to mNRJ + 1 matched.
            Return True

        End Function

        ''' <summary>
        ''' For each key of oDDv, gates the 16384-slot block with InstatH and then with the cached
        ''' or freshly computed InstatJ verdict. It reads the key's bitset and records each
        ''' surviving slot as a bit in a row/column cache. Afterwards it adds the number of marked
        ''' slots of each cache cell to SL.ValuesN. Work happens only when LP.StradaH is Buf_MX.
        ''' </summary>
        Public Sub NBuf_MXC(ByRef wDDv As Short, blkProgress As Short, blkProgressNr As Short)
            Dim nPass As Integer
            ' Starts as Nothing so that the Finally block can tell whether a reader was opened,
            ' including after the early exit below.
            Dim BR As System.IO.BinaryReader = Nothing

            Try
                Dim nlidx As Integer, idx As Integer
                Dim j As Integer
                Dim i_obj As Integer
                Dim i_arr As Integer

                ' Loads the key structures in row mode before the record count is read.
                oDDv.BAR5Load(oStm, True) 'Mode ROW avrà sempre più senso....

                Dim nRec As Integer = oDDv.GetNrRec(0, VarianceModeEnum.BaseLine)
                ' With no baseline records, nothing is opened, and the Finally block still runs
                ' with BR = Nothing.
                If nRec = 0 Then
                    Exit Sub
                End If

                Dim B As Decimal, bVcol As Integer
                ' The reader stays open for the whole key loop and is disposed in Finally.
                BR = oDDv.GetBR(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)

                'CLD Permanente . . .
                LP.mNRD = oDDv.Dims.nrd

                'INSTAT Condizionale . . .
                LP.DHpar = 0.0!  ' NON SERVIREBBE ... = LP.DHini

                ' mNRJ is first taken from the joined structure's dimension count and is then
                ' overridden below.
                i_obj = oDDv.CNJ : LP.mNRJ = 0
                If i_obj > 0 Then
                    LP.mNRJ = oStm.oDtb.DDj(i_obj).Dims.nrd
                End If
                'DIM PerfCNJ INATTIVA FULL . . .
                JarrSet_ANbit(oDDv.Dims.DDe(1), wDDv)
                ' After JarrSet_ANbit the joint depth is forced to 1, so InstatJ decodes a single
                ' level and InstatH covers levels mNRD down to 2.
                LP.mNRJ = 1

                ' Each cell is created lazily. Row indexes come from ValuesROW(..).Vrow and column
                ' indexes from the fractional part of each offset.
                Dim CacheMatrix(SL.ValuesRN, SL.ValuesCN) As BitArray

                ' For any other route the method only loads and opens the reader and leaves
                ' SL.ValuesN unchanged.
                If LP.StradaH = VS_TSL_PackageCls.enumStradaHFrom.Buf_MX Then
                    'CHECK (Layout RGA 02.3.20)
                    If oDDv.EngineBit = BoardSharedStructures.EngineBit.BtDM Then
                        '------------------------------------
                        'CHECK-LEAVE  (Layout RGA 04.3.20)
                        '------------------------------------
                        For i_key As Integer = 0 To oDDv.BAR5128.Count - 1
                            ' Decimal keys are used for the BtDM engine. First is the block number
                            ' and Second is the hash decoded by InstatH.
                            Dim KeyVals As BoardUtilities.TypedPairFast(Of Integer, Decimal) = oDDv.BAR5128.tpKeys(i_key)
                            If InstatH(KeyVals.Second) Then
                                ' Blocks are 16384 slots wide, so block 3 starts at slot 49152.
                                LP.Sparini = KeyVals.First * 16384
                            Else
                                GoTo LOOP_OBJ_TOT_NEXT_128
                            End If

                            ' A cached -2 means an earlier InstatJ run found no slot in this
                            ' block.
                            If LP.JarrMod(LP.Sparini \ 16384) <= -2 Then
                                GoTo LOOP_OBJ_TOT_NEXT_128
                            End If
                            ' Values of 0 or above mean the block has not been evaluated yet.
                            ' InstatJ runs once and its -1 or -2 is cached, so later keys for the
                            ' same block skip decoding.
                            If LP.JarrMod(LP.Sparini \ 16384) >= 0 Then
                                LP.JarrMod(LP.Sparini \ 16384) = InstatJ(LP.jarr064)
                            End If

                            ' Only blocks with at least one hit go on to read the bitset.
                            If LP.JarrMod(LP.Sparini \ 16384) <> -1 Then
                                GoTo LOOP_OBJ_TOT_NEXT_128
                            End If

                            idx = LP.Sparini

                            ' One bit per slot of the block, read through the open reader.
                            Dim bTmp As New BitArray(oDDv.BAR5lstBitget(oDDv.BAR5128(KeyVals), BR).bits)

                            ' Bit i_arr - 1 belongs to slot Sparini + i_arr, so bit 0 maps to
                            ' Sparini + 1.
                            For i_arr = 1 To 16384
                                If bTmp(i_arr - 1) = False Then
                                    Continue For
                                End If
                                nlidx = idx + i_arr
                                'FIX 5
                                If LP.jarr064(nlidx \ K_JARR)(nlidx Mod K_JARR) <= -1 Then
                                    ' Slots that missed in InstatJ hold -1 and are ignored even
                                    ' when their bit is set.
                                    Continue For
                                End If
                                ' The combined offset is split into two parts. For example, DHpar
                                ' + slot value = 12.00003 gives B = 12 and bVcol = CInt(0.00003 *
                                ' 100000) = 3.
                                B = Math.Truncate(LP.DHpar + LP.jarr064(nlidx \ K_JARR)(nlidx Mod K_JARR))
                                bVcol = CInt((LP.DHpar + LP.jarr064(nlidx \ K_JARR)(nlidx Mod K_JARR) - B) * 100000)
                                ' The integer part is remapped through ValuesROW. A negative Vrow
                                ' discards the slot.
                                B = SL.ValuesROW(CInt(B)).Vrow
                                If B < 0 Then
                                    Continue For
                                End If
                                ' The BitArray is sized nrcnjBit + 1, so slot indexes up to
                                ' nrcnjBit fit.
                                If IsNothing(CacheMatrix(CInt(B), bVcol)) Then
                                    '20150711 ricordare che overbooking è posizionato poi ad ultimo giro. . .
                                    CacheMatrix(CInt(B), bVcol) = New BitArray(LP.nrcnjBit + 1)
                                End If
                                ' Setting a bit, rather than counting, means a slot reached twice
                                ' in one cell counts once.
                                CacheMatrix(CInt(B), bVcol)(nlidx) = True

                            Next
LOOP_OBJ_TOT_NEXT_128:
                            ' Counts every key, including skipped ones, so progress is measured
                            ' against nRec.
                            j += 1
                            If wBlk = 1 Then
                                ' Progress is reported every 500 keys and only by block 1.
                                If j Mod 500 = 0 Then
                                    ProgressLayout(oStm, j, nRec, blkProgress, blkProgressNr, ThreadGuid)
                                End If
                            End If

                        Next

                    Else
                        '------------------------------------
                        'CHECK-LEAVE  (Layout RGA 04.3.20)
                        '------------------------------------
                        For i_key As Integer = 0 To oDDv.BAR5064.Count - 1
                            ' Double-keyed variant for non-BtDM engines. Its gating and bit
                            ' handling match the Decimal loop.
                            Dim KeyVals As BoardUtilities.TypedPairFast(Of Integer, Double) = oDDv.BAR5064.tpKeys(i_key)
                            If InstatH(KeyVals.Second) Then
                                LP.Sparini = KeyVals.First * 16384
                            Else
                                GoTo LOOP_OBJ_TOT_NEXT_64
                            End If

                            If LP.JarrMod(LP.Sparini \ 16384) <= -2 Then
                                GoTo LOOP_OBJ_TOT_NEXT_64
                            End If
                            If LP.JarrMod(LP.Sparini \ 16384) >= 0 Then
                                LP.JarrMod(LP.Sparini \ 16384) = InstatJ(LP.jarr064)
                            End If

                            If LP.JarrMod(LP.Sparini \ 16384) <> -1 Then
                                GoTo LOOP_OBJ_TOT_NEXT_64
                            End If

                            idx = LP.Sparini

                            ' Bitset for the current key, read from the same reader.
                            Dim bTmp As New BitArray(oDDv.BAR5lstBitget(oDDv.BAR5064(KeyVals), BR).bits)

                            For i_arr = 1 To 16384
                                If bTmp(i_arr - 1) = False Then
                                    Continue For
                                End If
                                nlidx = idx + i_arr
                                'FIX 5
                                If LP.jarr064(nlidx \ K_JARR)(nlidx Mod K_JARR) <= -1 Then
                                    Continue For
                                End If
                                B = Math.Truncate(LP.DHpar + LP.jarr064(nlidx \ K_JARR)(nlidx Mod K_JARR))
                                ' Same split as the Decimal path: integer part for the row, five
                                ' decimal places for the column.
                                bVcol = CInt((LP.DHpar + LP.jarr064(nlidx \ K_JARR)(nlidx Mod K_JARR) - B) * 100000)
                                B = SL.ValuesROW(CInt(B)).Vrow
                                If B < 0 Then
                                    Continue For
                                End If
                                If IsNothing(CacheMatrix(CInt(B), bVcol)) Then
                                    '20150711 ricordare che overbooking è posizionato poi ad ultimo giro. . .
                                    CacheMatrix(CInt(B), bVcol) = New BitArray(LP.nrcnjBit + 1)
                                End If
                                ' Marks the slot in the lazily created cell bitset.
                                CacheMatrix(CInt(B), bVcol)(nlidx) = True

                            Next
LOOP_OBJ_TOT_NEXT_64:
                            j += 1
                            If wBlk = 1 Then
                                If j Mod 500 = 0 Then
                                    ProgressLayout(oStm, j, nRec, blkProgress, blkProgressNr, ThreadGuid)
                                End If
                            End If

                        Next

                    End If

                    'Esiste sicuramente un nulla semantico iniziale
                    For nPass = 2 To SL.ValuesRN
                        ' Row 1 and column 1 are never visited. Rows whose Vrow is 0 or below are
                        ' skipped.
                        B = SL.ValuesROW(nPass).Vrow
                        If B <= 0 Then
                            GoTo JokerMultiNext1
                        End If

                        ' Visits only the cells that received at least one bit.
                        For bVcol = 2 To SL.ValuesCN
                            If IsNothing(CacheMatrix(CInt(B), bVcol)) Then
                                Continue For
                            End If

                            ' In Visual Basic, True converts to -1, so subtracting a set bit adds
                            ' one. Each cell of ValuesN grows by the number of distinct slots
                            ' marked in it.
                            For nlidx = 1 To LP.nrcnjBit
                                'NON hit fissi acquisti . . .
                                SL.ValuesN(CInt(B), bVcol) -= CacheMatrix(CInt(B), bVcol)(nlidx)
                            Next

                        Next bVcol

JokerMultiNext1:
                    Next nPass
                End If

            Catch ex As Exception
                ' Any failure is rethrown wrapped in the server exception type. Finally still
                ' disposes the reader.
                Throw New BoardSharedStructures.BoardServerException(ex)
            Finally
                If Not IsNothing(BR) Then
                    BR.Dispose()
                End If
            End Try

        End Sub


        ''' <summary>
        ''' Prepares the joint array, either loaded for a joined structure or built from the first
        ''' dimension, and runs NBuf_CnjDo on every block. All blocks are processed and saved while
        ''' holding the joined structure's lock.
        ''' </summary>
        Public Sub NBuf_CNJ_STD(ByRef wDDv As Short)
            'ddv è solo di stima. . .
            Dim i_j As Integer, i_obj As Short, OsBit As Boolean = False
            Dim i_rec As Integer
            ' Clears the sub-route before the key structures are loaded.
            LP.SubStrada = VS_TSL_PackageCls.enumStradaHFrom.None

            oDDv.BAR5Load(oStm, False)

            i_rec = oDDv.GetNrRec(0, VarianceModeEnum.BaseLine)
            ' mNRD is refreshed only when ROWmode is outside 1 to 2. Otherwise the value already
            ' in LP is kept.
            If LP.ROWmode(wBlk) < 1 Or LP.ROWmode(wBlk) > 2 Then
                'XD Componente... x Tutti . . . ok
                LP.mNRD = oDDv.Dims.nrd
            End If
            'INSTAT Condizionale . . .
            LP.DHpar = 0.0!

            ' Without a joined structure (CNJ = 0), mNRJ starts at 0 and is set to 1 in the
            ' branches below.
            i_obj = oDDv.CNJ : LP.mNRJ = 0
            If i_obj > 0 Then
                LP.mNRJ = oStm.oDtb.DDj(i_obj).Dims.nrd
            End If
            'INSTAT Condizionale . . .
            LP.DHcnj = 0.0!
            '------------------------------------
            'CHECK-LEAVE  (Layout RGA 04.3.20)
            '------------------------------------
            If i_obj > 0 Then
                ' The joint array type follows the joined structure's engine: jarr128 for BtDM,
                ' jarr064 otherwise.
                OsBit = oStm.oDtb.DDj(i_obj).EngineBit = BoardSharedStructures.EngineBit.BtDM
                JarrGet_AJ(i_obj, 0)
            ElseIf LP.mNRD = 1 Then  'SpaceAnalysis . . .
                ' Without a joined structure, the array is built from the first dimension, and
                ' OsBit stays False, so jarr064 is used.
                JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                LP.mNRJ = 1
            Else
                JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                LP.mNRJ = 1
            End If

            Dim objLockET As Object
            ' The lock object is taken from DDj(i_obj) even when i_obj is 0, so threads on the
            ' same structure entry serialize the block pass and the save.
            objLockET = oStm.oDtb.DDj(i_obj).SLK_CNJ
            SyncLock objLockET
                If OsBit Then
                    For i_j = 0 To LP.JarrModNr
                        LP.Sparini = i_j * LP.h_FLD_NR
                        ' Sparini \ h_FLD_NR equals i_j, so each block's NBuf_CnjDo result is
                        ' stored in its own JarrMod entry.
                        LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = NBuf_CnjDo(LP.jarr128)
                    Next
                Else
                    For i_j = 0 To LP.JarrModNr
                        LP.Sparini = i_j * LP.h_FLD_NR
                        LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = NBuf_CnjDo(LP.jarr064)
                    Next
                End If

                ' Saved inside the lock, so no other holder of the same lock sees a half-updated
                ' array.
                JOBjarrSave(oStm, i_obj)
            End SyncLock

        End Sub

        'MAY 20131001
        Private Sub NBuf_MAY(ByRef wDDv As Short)
            ' For every key that passes InstatH and the per-block JarrMod/InstatJ gate, calls
            ' NBuf_MayDo on that block of the joint array. Key type and joint array type are
            ' chosen independently.
            Dim i_j As Integer, CNJ As Short
            LP.SubStrada = VS_TSL_PackageCls.enumStradaHFrom.None
            oDDv.BAR5Load(oStm, False)
            If oDDv.GetNrRec(0, VarianceModeEnum.BaseLine) = 0 Then
                Exit Sub
            End If
            ' OFF_i_arr stays 0 with a joined structure and is 1 when the joint array is built
            ' here. This shifts the start index passed to NBuf_MayDo.
            Dim OFF_i_arr As Short

            'CLD Permanente . . .
            LP.mNRD = oDDv.Dims.nrd

            'INSTAT Condizionale . . .
            LP.DHpar = 0.0#
            ' mNRJ comes from the joined structure if there is one. Otherwise the branches below
            ' set it to 1.
            CNJ = oDDv.CNJ : LP.mNRJ = 0
            If CNJ > 0 Then
                LP.mNRJ = oStm.oDtb.DDj(CNJ).Dims.nrd
            End If

            'INSTAT Condizionale . . .
            LP.DHcnj = 0.0#

            Dim OsBit As Boolean = False

            'DIM MatchBit . . .
            If CNJ > 0 Then
                ' BtDM on the joined structure selects jarr128 for InstatJ and NBuf_MayDo.
                OsBit = oStm.oDtb.DDj(CNJ).EngineBit = BoardSharedStructures.EngineBit.BtDM
                JarrGet_AJ(CNJ, 0)
            ElseIf LP.mNRD = 1 Then  'SpaceAnalysis . . .
                JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                LP.mNRJ = 1
                ' Both no-join branches build the array the same way and set the same offset.
                OFF_i_arr = 1
            Else
                JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                LP.mNRJ = 1
                OFF_i_arr = 1
            End If

            ' The outer test picks the key type of oDDv: Decimal keys for BtDM and Double keys
            ' otherwise. OsBit picks the joint array, jarr128 or jarr064.
            If oDDv.EngineBit = BoardSharedStructures.EngineBit.BtDM Then
                If OsBit Then
                    For i_key As Integer = 0 To oDDv.BAR5128.Count - 1
                        Dim KeyVals As BoardUtilities.TypedPairFast(Of Integer, Decimal) = oDDv.BAR5128.tpKeys(i_key)
                        If InstatH(KeyVals.Second) Then
                            ' Blocks here are h_FLD_NR slots wide, which matches the range InstatJ
                            ' scans from Sparini.
                            LP.Sparini = KeyVals.First * LP.h_FLD_NR
                        Else
                            Continue For
                        End If
                        ' A cached -2 skips the block. A value of 0 or above triggers a single
                        ' InstatJ run whose verdict is cached.
                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) <= -2 Then
                            Continue For
                        End If
                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then
                            LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJ(LP.jarr128)
                        End If
                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) <> -1 Then
                            Continue For
                        End If

                        ' For example, with block 2 and h_FLD_NR = 100, i_j is 199 with a joined
                        ' structure and 200 without one.
                        i_j = LP.Sparini - 1 + OFF_i_arr
                        NBuf_MayDo(LP.jarr128, i_j)

                    Next

                Else

                    For i_key As Integer = 0 To oDDv.BAR5128.Count - 1
                        Dim KeyVals As BoardUtilities.TypedPairFast(Of Integer, Decimal) = oDDv.BAR5128.tpKeys(i_key)
                        If InstatH(KeyVals.Second) Then
                            LP.Sparini = KeyVals.First * LP.h_FLD_NR
                        Else
                            Continue For
                        End If
                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) <= -2 Then
                            Continue For
                        End If
                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then
                            LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJ(LP.jarr064)
                        End If
                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) <> -1 Then
                            Continue For
                        End If

                        i_j = LP.Sparini - 1 + OFF_i_arr
                        NBuf_MayDo(LP.jarr064, i_j)

                    Next

                End If

            ElseIf OsBit Then
                ' Double keys with jarr128. The gating is identical to the loops above.
                For i_key As Integer = 0 To oDDv.BAR5064.Count - 1
                    Dim KeyVals As BoardUtilities.TypedPairFast(Of Integer, Double) = oDDv.BAR5064.tpKeys(i_key)
                    If InstatH(KeyVals.Second) Then
                        LP.Sparini = KeyVals.First * LP.h_FLD_NR
                    Else
                        Continue For
                    End If
                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) <= -2 Then
                        Continue For
                    End If
                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then
                        LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJ(LP.jarr128)
                    End If
                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) <> -1 Then
                        Continue For
                    End If

                    i_j = LP.Sparini - 1 + OFF_i_arr
                    NBuf_MayDo(LP.jarr128, i_j)

                Next

            Else

                ' Double keys with jarr064, used when neither the key engine nor the joined
                ' structure is BtDM.
                For i_key As Integer = 0 To oDDv.BAR5064.Count - 1
                    Dim KeyVals As BoardUtilities.TypedPairFast(Of Integer, Double) = oDDv.BAR5064.tpKeys(i_key)
                    If InstatH(KeyVals.Second) Then
                        LP.Sparini = KeyVals.First * LP.h_FLD_NR
                    Else
                        Continue For
                    End If
                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) <= -2 Then
                        Continue For
                    End If
                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then
                        LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJ(LP.jarr064)
                    End If
                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) <> -1 Then
                        Continue For
                    End If

                    i_j = LP.Sparini - 1 + OFF_i_arr
                    ' Called only for blocks whose cached verdict is -1, meaning at least one slot
                    ' decoded fully.
                    NBuf_MayDo(LP.jarr064, i_j)

                Next

            End If

        End Sub

    End Class

End Module
