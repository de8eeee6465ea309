' Fills the value grid of one layout block (SL, block wBlk) from the data of variable oDDv. Each
' entry point chooses a path by the variable's storage. The TEN path runs one tenRGA worker per
' map index as a Task, then merges their partial grids into SL.ValuesN. The 128 and 064 paths load
' the variable's records and build LP.jarr064 or LP.jarr128 plus the per-block flags in
' LP.JarrMod, through JarrSet_AN, JarrGet_AJ or JarrSet_AJ064/128. They then hand over to
' NBuffer_3, NBuffer_1 or NBuffer_2, picked by LP.SubStrada and LP.StradaH. The members share
' state through LP, SL, BlkNEB, wBlk, oDDv and oStm, so each JarrSet/JarrGet call must come before
' the NBuffer call that reads the arrays it fills.
#Region "Imports"

Imports BoardSharedStructures.EntityEnums
Imports COMMON_GEN

Imports COMMON_TYPES_NET
Imports DAL = BoardAdapters.DAL
Imports BoardUtilities
Imports BoardSharedStructures
Imports BoardAdapters

Imports TYPES_DB
Imports TYPES_Layout

#End Region

Partial Module Lay_Rga2

    Partial Public NotInheritable Class RGT

#Region " =========  BUFFER INI+INS"

#Region " =========  NBuf_ALL_TEN()"

        ''' <summary>
        ''' Builds one tenRGA worker per map index from 0 to oDDv.BAR5TEN.MAPSnr0 and runs each
        ''' worker's ExecLAY. Only after every task has finished does it call NBuf_ALL_TEN_Reduce,
        ''' which reads each worker's BER, BERtxt and VPeriods.
        ''' </summary>
        Private Sub NBuf_ALL_TEN(ByRef wDDv As Short, blkProgress As Short, blkProgressNr As Short)
            Dim trgaList(oStm.oDtb.MAPSnr0) As Lay_Rga5ten.tenRGA
            Dim LST(oStm.oDtb.MAPSnr0) As Task

            For z As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                ' The map index z is passed twice, once as its own argument and once next to
                ' oStm.oDtb.MAPSnr. Every worker shares oStm, oDDv, block wBlk, BlkNEB, SL and LP.
                trgaList(z) = New Lay_Rga5ten.tenRGA(oStm, oDDv, z, wBlk, BlkNEB, SL, z, oStm.oDtb.MAPSnr, LP)
            Next
            For z As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                ' ExecLAY returns a Task that is already started. With ThreadsOneByOne each task
                ' is awaited before the next worker starts, so the workers run one at a time.
                LST(z) = trgaList(z).ExecLAY()
                If ThreadsOneByOne Then
                    LST(z).Wait()
                End If
            Next
            ' In parallel mode all tasks are started first and awaited together here. The reduce
            ' must not run before this point, because it reads every worker's results.
            If ThreadsOneByOne = False Then
                Task.WaitAll(LST)
            End If

            '/////// Assegna il risultato alla matrice ufficiale dei Valori ( considera se NEJ or NEB )
            NBuf_ALL_TEN_Reduce(wDDv, trgaList, blkProgress, blkProgressNr)

        End Sub

        ''' <summary>
        ''' Merges the per-map worker results into SL.ValuesN for block wBlk. Worker column j goes
        ''' to grid column j + Bini + 1, so the columns Bini+1 to Bend are written. The merge rule
        ''' depends on the case: analytical blocks sum period arrays, text and date values take the
        ''' first non-empty worker, and numbers are summed over all workers.
        ''' </summary>
        Private Sub NBuf_ALL_TEN_Reduce(ByRef wDDv As Short, trgaLst() As Lay_Rga5ten.tenRGA, blkProgress As Short, blkProgressNr As Short)
            ' Row 1 is filled only when LP.MayBeEmpty; otherwise filling starts at row 2.
            Dim nFirstRow As Integer = If(LP.MayBeEmpty, 1, 2)
            Dim ColIdx0 As Integer = SL.Block(wBlk).Bini + 1

            ' For analytical blocks the period settings are taken from worker 0 only
            ' (TimeDDeLogic, wLastLogic, NrCycle, NrCycleLogic, wOffset), so all workers are
            ' expected to agree on them.
            If SL.Block(wBlk).BlockFunction = eBlockFunction.AnalyticalOperation Then
                Dim TimeDDe As Short = trgaLst(0).TimeDDeLogic
                Dim LastrPer As Integer = trgaLst(0).wLastLogic
                Dim vFirst As Integer
                With LayBlk.BlockFunctionAnalytical
                    ' Maps FirstPeriodIdx to the first period index vFirst. A value of 0 or any
                    ' negative from -1 to -3 chooses a rule, and a positive value is used as it
                    ' is. Any value below -3 matches no case and leaves vFirst at 0.
                    Select Case .FirstPeriodIdx
                        Case 0 '1° periodo loaded
                            vFirst = SelectModule.GetFirstPeriodIdxInstatus(oStm, TimeDDe)
                        Case -1 'MONTHS: first month loaded
                            vFirst = oStm.oDtb.HDDVLoadedPeriods(oDDv.idx).FirstLoadedPeriod
                        Case -2 'YEARS: jan
                            ' The year start is found as an offset from the last logic period:
                            ' vFirst = LastrPer + GetPeriodFirst(oStm, TimeDDe, LastrPer).
                            vFirst = LastrPer + GetPeriodFirst(oStm, TimeDDe, LastrPer)
                        Case -3 'MOVING 12 monhts, YEARS: first month available
                            ' This case counts back a window of one year that ends at the last
                            ' logic period. For example, LastrPer = 24 and nrPyear = 12 give
                            ' vFirst = 24 - 12 + 1 = 13.
                            vFirst = LastrPer - oStm.oDtb.DDe(TimeDDe).nrPyear + 1
                        Case Is > 0 'Usa il periodo definito
                            vFirst = LayBlk.BlockFunctionAnalytical.FirstPeriodIdx
                    End Select
                End With
                ' Adds up the VPeriods of all workers key by key. The first time a key is seen it
                ' gets an array of worker 0's NrCycle zeros. Each worker's array is then added
                ' into it element by element, up to that worker's own length.
                Dim vPeriods As New Dictionary(Of TypedPairFast(Of Integer, Integer), Double())
                For z As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                    For Each p In trgaLst(z).VPeriods.Keys
                        If Not vPeriods.ContainsKey(p) Then
                            Dim vx(trgaLst(0).NrCycle - 1) As Double
                            vPeriods.Add(p, vx)
                        End If
                        For ia As Integer = 0 To trgaLst(z).VPeriods(p).Count - 1
                            vPeriods(p)(ia) = vPeriods(p)(ia) + trgaLst(z).VPeriods(p)(ia)
                        Next
                    Next
                Next

                ' The summed period arrays, vFirst and worker 0's cycle and offset values go to
                ' StatsValuesSet, which writes the statistics starting at grid column ColIdx0.
                StatsValuesSet(SL, oDDv, LayBlk.XlsStats, LayBlk.BlockFunctionAnalytical, vPeriods _
                                                      , trgaLst(0).TimeDDeLogic _
                                                      , oStm.oDtb.DDe(trgaLst(0).TimeDDeLogic).xMin _
                                                      , vFirst _
                                                      , trgaLst(0).NrCycle _
                                                      , trgaLst(0).NrCycleLogic _
                                                      , trgaLst(0).wLastLogic _
                                                      , trgaLst(0).wOffset _
                                                      , ColIdx0)


            ElseIf oDDv.typ = eVarType.AlfaNumerical Then
                ' Text cells are not combined: the first worker in map order with a non-empty
                ' string for the cell wins. A cell that is empty in every worker is left as it
                ' was.
                For i As Integer = nFirstRow To SL.ValuesRN
                    For j As Integer = 0 To SL.Block(wBlk).Bend - SL.Block(wBlk).Bini - 1
                        Dim v As String = String.Empty
                        For z As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                            v = trgaLst(z).BERtxt(i, j)
                            If Not String.IsNullOrEmpty(v) Then
                                SL.ValuesN(i, j + ColIdx0) = v
                                Exit For
                            End If
                        Next
                    Next j
                Next i
            ElseIf oDDv.typ = eVarType.Data Then
                ' Date cells hold OLE Automation date numbers. The first worker with a non-zero
                ' value wins and is turned into a Date, so the value 0 counts as "no date".
                For i As Integer = nFirstRow To SL.ValuesRN
                    For j As Integer = 0 To SL.Block(wBlk).Bend - SL.Block(wBlk).Bini - 1
                        Dim v As Double = 0
                        For z As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                            v = trgaLst(z).BER(i, j)
                            If v <> 0 Then
                                SL.ValuesN(i, j + ColIdx0) = Date.FromOADate(v)
                                Exit For
                            End If
                        Next
                    Next j
                Next i
            ElseIf oDDv.typ = eVarType.PercNumber Then
                ' Percentages are summed over all workers and stored divided by 10000. For
                ' example, two workers holding 1500 and 1000 give 2500, which is stored as 0.25. A
                ' total of 0, including values that cancel out, adds no cell.
                For i As Integer = nFirstRow To SL.ValuesRN
                    For j As Integer = 0 To SL.Block(wBlk).Bend - SL.Block(wBlk).Bini - 1
                        Dim v As Double = 0
                        For z As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                            v = v + trgaLst(z).BER(i, j)
                        Next
                        If v <> 0 Then
                            SL.ValuesN.Add(i, j + ColIdx0, v / 10000)
                        End If
                    Next j
                Next i
            Else
                ' Plain numbers are summed over all workers. Cells whose total is exactly 0 are
                ' skipped, so values that cancel out (say 5 and -5) leave the cell unwritten.
                For i As Integer = nFirstRow To SL.ValuesRN
                    For j As Integer = 0 To SL.Block(wBlk).Bend - SL.Block(wBlk).Bini - 1
                        Dim v As Double = 0
                        For z As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                            v = v + trgaLst(z).BER(i, j)
                        Next
                        If v <> 0 Then
                            SL.ValuesN.Add(i, j + ColIdx0, v)
                        End If
                    Next j
                Next i
            End If

            trgaLst = Nothing

            trgaLst = Nothing

        End Sub

#End Region

#Region " =========  NBuf_ALL_128()"

        ''' <summary>
        ''' Fills block wBlk from a variable kept in BAR5128. It decides whether entry insertion is
        ''' active, loads the records and builds the LP mapping array and block flags. Then it
        ''' either buffers everything at once (SubStrada = 1), walks the stored keys one by one
        ''' (StradaH = 1), or buffers against a NEB reduced to the non-CNJ dimensions.
        ''' </summary>
        Private Sub NBuf_ALL_128(ByRef wDDv As Short, blkProgress As Short, blkProgressNr As Short)
            Dim bIns As Boolean
            Dim nRec As Integer
            Dim iRec As Integer

            Dim i As Integer
            Dim dbID As Short
            Dim nr_rec As Short
            Dim vartyp As Short = oDDv.typ

            ' When SubStrada is 1, StradaJ and StradaH are forced to 1 for the rest of this call.
            If LP.SubStrada = 1 Then
                LP.StradaJ = 1
                LP.StradaH = 1
            End If ' 1 record

            ' Insertion is on when entry saving applies (UseIt = 2 with entry allowed, and both
            ' the grid and the block dirty) or when UseIt = 4. In both cases EntryFis must be off,
            ' and the block's DirtyValues flag is required at the end.
            bIns = oStm.oLay.EntrySaving And SL.DirtyValues And LayBlk.AllowEntry And LayBlk.UseIt = 2 And Not LayBlk.EntryFis
            bIns = bIns OrElse (LayBlk.UseIt = 4 AndAlso Not LayBlk.EntryFis)
            bIns = bIns And LayBlk.DirtyValues

            ' Only unprotected variables are loaded here; when they hold no records the method
            ' stops before touching LP. Protected variables skip the load, and nRec stays 0.
            If oDDv.prot = eProtType.None Then
                oDDv.BAR5Load(oStm, False)
                nRec = oDDv.GetNrRec()
                If nRec = 0 Then
                    Exit Sub 'EXIT POINT
                End If
            End If

            'PASSO I parametri variabili per stutture/cnj/dbv
            LP.mNRD = oDDv.Dims.nrd
            LP.DHpar = 0

            ' A variable with a CNJ (dbID > 0) takes its record layout from that CNJ. LP.mNRJ
            ' becomes the CNJ's dimension count, so dimensions 1 to mNRJ are covered by the CNJ
            ' array.
            dbID = oDDv.CNJ
            LP.mNRJ = 0
            If dbID > 0 Then LP.mNRJ = oStm.oDtb.DDj(dbID).Dims.nrd 'Deve marciare sulla stessa struttura output di DDv ?

            LP.DHcnj = 0
            ' w64 is True only when the CNJ engine is SIMD128. It then selects LP.jarr128
            ' throughout; otherwise LP.jarr064 is used.
            Dim w64 = False
            If oDDv.prot = eProtType.None Then
                If dbID > 0 Then 'JSTRJ ha il suo numero di record neb reale
                    w64 = oStm.oDtb.DDj(dbID).EngineBit = EngineBit.SIMD128
                    ' With StradaJ = 2 the CNJ array is rebuilt by JarrSet_AJ128 or JarrSet_AJ064,
                    ' and a False result ends the fill. Otherwise JarrGet_AJ copies the CNJ's
                    ' stored array.
                    If LP.StradaJ = 2 Then 'Matrice logica in output

                        If w64 Then
                            If JarrSet_AJ128(dbID) = False Then Exit Sub
                        Else
                            If JarrSet_AJ064(dbID) = False Then Exit Sub
                        End If

                    Else
                        'JarrSet normale: JARR = JOBMATR per ottimizzare ( MA DEVE MARCIARE su oDDvDims !!!!!!!!!!!!!!!!!!!!!!
                        JarrGet_AJ(dbID)
                    End If
                Else
                    'JarrSet standard
                    If LP.mNRD = 1 Then  'TOTALE GENERALE
                        ' Without a CNJ the array is built from the variable's first dimension
                        ' entity. Both branches do the same thing, and in either case one CNJ
                        ' dimension and one record per slot are assumed. On the CNJ path nr_rec
                        ' keeps its default of 0.
                        JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                        LP.mNRJ = 1
                        nr_rec = 1
                    Else
                        JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                        LP.mNRJ = 1
                        nr_rec = 1
                    End If
                End If
            Else
                ' Protected variables skip all array setup and only set mNRJ and nr_rec to 1.
                LP.mNRJ = 1
                nr_rec = 1
            End If

            '////////////////////////////////////////////////////////////////////////////////////////////////////////////
            If LP.SubStrada = 1 Then 'neb*neb : No correlazione DIMS DDd neb (MAT) per le structure neb

                ' For a CNJ, every JarrMod block is re-evaluated with InstatJ. LP.Sparini is set
                ' to the block's first slot (i * h_FLD_NR) before each call, and InstatJ reads it.
                If dbID > 0 Then
                    'NJ
                    Dim lastnj As Integer = UBound(LP.JarrMod)
                    If w64 Then
                        For i = 0 To lastnj
                            LP.Sparini = i * LP.h_FLD_NR
                            LP.JarrMod(i) = InstatJ(LP.jarr128)
                        Next
                    Else
                        For i = 0 To lastnj
                            LP.Sparini = i * LP.h_FLD_NR
                            LP.JarrMod(i) = InstatJ(LP.jarr064)
                        Next
                    End If
                End If

                ' With SubStrada = 1 the whole variable is buffered in one NBuffer_3 call against
                ' the prepared array.
                If w64 Then
                    NBuffer_3(LP.jarr128, wDDv, nr_rec, vartyp, bIns)
                Else
                    NBuffer_3(LP.jarr064, wDDv, nr_rec, vartyp, bIns)
                End If

                '////////////////////////////////////////////////////////////////////////////////////////////////////////////
            Else 'neb*NB : No correlazione DIMS DDd neb (MAT) per le structure neb

                'QUESTO è IL MODO CORRETTO PER IMPOSTARE i JArrayModels (MaxPrecisato per colonna NJ)
                Dim idx As Integer

                ' With StradaH = 1 the stored keys are walked one by one. Each key's First gives
                ' the JarrMod block and its Second is tested with InstatH.
                If LP.StradaH = 1 Then 'NB*NB

                    If w64 Then

                        Dim zct As Integer = 0
                        For idx = 0 To oDDv.BAR5128.Count - 1
                            With oDDv.BAR5128.tpKeys(idx)
                                zct += 1
                                If InstatH(.Second) Then
                                    ' Sparini is the block's first slot, so Sparini \ h_FLD_NR
                                    ' gives .First back as the JarrMod index. A flag of -2 marks a
                                    ' block with no mapped slot, and that block is skipped.
                                    LP.Sparini = .First * LP.h_FLD_NR
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                        ' Any flag of 0 or more, including the zeros that
                                        ' JarrGet_AJ's ReDim leaves, is replaced by InstatJ's
                                        ' result. Only a flag of -1 then leads to buffering the
                                        ' record.
                                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJ(LP.jarr128)
                                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                            ' iRec is the record position within the whole array.
                                            ' For example, .First = 3, h_FLD_NR = 16384 and nr_rec
                                            ' = 1 give Sparini = 49152 and iRec = 49152.
                                            iRec = LP.Sparini - 1 + nr_rec
                                            NBuffer_1(LP.jarr128, iRec, bIns, oDDv.BAR5128(oDDv.BAR5128.tpKeys(idx)))
                                        End If
                                    End If
                                End If

                                ' Progress is reported only while filling block 1, once every 500
                                ' keys, against nRec.
                                If wBlk = 1 Then
                                    If zct Mod 500 = 0 Then
                                        ProgressLayout(oStm, zct, nRec, blkProgress, blkProgressNr, ThreadGuid)
                                    End If
                                End If

                            End With
                        Next

                    Else
                        ' Same walk as above, using LP.jarr064 when the CNJ engine is not SIMD128
                        ' or there is no CNJ.
                        Dim zct As Integer = 0
                        For idx = 0 To oDDv.BAR5128.Count - 1
                            With oDDv.BAR5128.tpKeys(idx)
                                zct += 1
                                If InstatH(.Second) Then
                                    LP.Sparini = .First * LP.h_FLD_NR
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJ(LP.jarr064)
                                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                            iRec = LP.Sparini - 1 + nr_rec
                                            NBuffer_1(LP.jarr064, iRec, bIns, oDDv.BAR5128(oDDv.BAR5128.tpKeys(idx)))
                                        End If
                                    End If
                                End If
                                If wBlk = 1 Then
                                    If zct Mod 500 = 0 Then
                                        ProgressLayout(oStm, zct, nRec, blkProgress, blkProgressNr, ThreadGuid)
                                    End If
                                End If
                            End With
                        Next

                    End If

                Else 'neb*NJ

                    'NEB in funzione della riduzione totale
                    Dim neb As NEBtype = ReducedNEB()

                    'NEW 7
                    If w64 Then
                        ' Otherwise the NEB is reduced to the dimensions beyond the CNJ ones, and
                        ' NBuffer_2 buffers against that reduced NEB.
                        NBuffer_2(LP.jarr128, nr_rec, bIns, neb)
                    Else
                        NBuffer_2(LP.jarr064, nr_rec, bIns, neb)
                    End If

                End If

            End If

L0:

        End Sub

#End Region

#Region " =========  NBuf_ALL_064()"

        ''' <summary>
        ''' Same flow as NBuf_ALL_128, but it walks the keys and records of BAR5064. The jarr064
        ''' walk also passes the key itself to NBuffer_1.
        ''' </summary>
        Private Sub NBuf_ALL_064(ByRef wDDv As Short, blkProgress As Short, blkProgressNr As Short)
            Dim bIns As Boolean
            Dim nRec As Integer
            Dim iRec As Integer

            Dim i As Integer
            Dim dbID As Short
            Dim nr_rec As Short
            Dim vartyp As Short = oDDv.typ

            If LP.SubStrada = 1 Then
                LP.StradaJ = 1
                LP.StradaH = 1
            End If ' 1 record

            ' Insertion is on for UseIt = 2 with entry saving, entry allowed and a dirty grid, or
            ' for UseIt = 4. EntryFis must be off, and the block itself must be dirty.
            bIns = oStm.oLay.EntrySaving And SL.DirtyValues And LayBlk.AllowEntry And LayBlk.UseIt = 2 And Not LayBlk.EntryFis
            bIns = bIns OrElse (LayBlk.UseIt = 4 AndAlso Not LayBlk.EntryFis)
            bIns = bIns And LayBlk.DirtyValues

            ' An unprotected variable with no records ends the fill here, before LP is touched.
            If oDDv.prot = eProtType.None Then
                oDDv.BAR5Load(oStm, False)
                nRec = oDDv.GetNrRec()
                If nRec = 0 Then
                    Exit Sub 'EXIT POINT
                End If
            End If

            'PASSO I parametri variabili per stutture/cnj/dbv
            LP.mNRD = oDDv.Dims.nrd
            LP.DHpar = 0

            dbID = oDDv.CNJ
            LP.mNRJ = 0
            ' mNRJ counts the dimensions covered by the CNJ array. ReducedNEB later keeps only the
            ' dimensions after it.
            If dbID > 0 Then LP.mNRJ = oStm.oDtb.DDj(dbID).Dims.nrd 'Deve marciare sulla stessa struttura output di DDv ?

            LP.DHcnj = 0
            Dim w64 = False
            If oDDv.prot = eProtType.None Then
                If dbID > 0 Then 'JSTRJ ha il suo numero di record neb reale
                    ' The array width follows the CNJ's EngineBit even though the records come
                    ' from BAR5064.
                    w64 = oStm.oDtb.DDj(dbID).EngineBit = EngineBit.SIMD128
                    If LP.StradaJ = 2 Then 'Matrice logica in output

                        If w64 Then
                            If JarrSet_AJ128(dbID) = False Then Exit Sub
                        Else
                            If JarrSet_AJ064(dbID) = False Then Exit Sub
                        End If

                    Else
                        'JarrSet normale: JARR = JOBMATR per ottimizzare ( MA DEVE MARCIARE su oDDvDims !!!!!!!!!!!!!!!!!!!!!!
                        JarrGet_AJ(dbID)
                    End If
                Else
                    'JarrSet standard
                    If LP.mNRD = 1 Then  'TOTALE GENERALE
                        ' No CNJ: the mapping array is built from the first dimension entity, with
                        ' one CNJ dimension and one record per slot.
                        JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                        LP.mNRJ = 1
                        nr_rec = 1
                    Else
                        JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                        LP.mNRJ = 1
                        nr_rec = 1
                    End If
                End If
            Else
                ' Protected variables skip array setup altogether.
                LP.mNRJ = 1
                nr_rec = 1
            End If

            '////////////////////////////////////////////////////////////////////////////////////////////////////////////
            If LP.SubStrada = 1 Then 'neb*neb : No correlazione DIMS DDd neb (MAT) per le structure neb

                ' Re-evaluates every JarrMod block with InstatJ, setting LP.Sparini to the block's
                ' first slot before each call.
                If dbID > 0 Then
                    'NJ
                    Dim lastnj As Integer = UBound(LP.JarrMod)
                    If w64 Then
                        For i = 0 To lastnj
                            LP.Sparini = i * LP.h_FLD_NR
                            LP.JarrMod(i) = InstatJ(LP.jarr128)
                        Next
                    Else
                        For i = 0 To lastnj
                            LP.Sparini = i * LP.h_FLD_NR
                            LP.JarrMod(i) = InstatJ(LP.jarr064)
                        Next
                    End If
                End If

                ' SubStrada = 1 buffers the whole variable in one NBuffer_3 call.
                If w64 Then
                    NBuffer_3(LP.jarr128, wDDv, nr_rec, vartyp, bIns)
                Else
                    NBuffer_3(LP.jarr064, wDDv, nr_rec, vartyp, bIns)
                End If

                '////////////////////////////////////////////////////////////////////////////////////////////////////////////
            Else 'neb*NB : No correlazione DIMS DDd neb (MAT) per le structure neb

                'QUESTO è IL MODO CORRETTO PER IMPOSTARE i JArrayModels (MaxPrecisato per colonna NJ)
                Dim idx As Integer

                If LP.StradaH = 1 Then 'NB*NB

                    If w64 Then

                        Dim zct As Integer = 0
                        For idx = 0 To oDDv.BAR5064.Count - 1
                            With oDDv.BAR5064.tpKeys(idx)
                                zct += 1
                                If InstatH(.Second) Then
                                    ' The JarrMod index is Sparini \ h_FLD_NR, which is the key's
                                    ' .First. Blocks flagged -2 are skipped, flags of 0 or more
                                    ' are recomputed by InstatJ, and only -1 leads to buffering.
                                    LP.Sparini = .First * LP.h_FLD_NR
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJ(LP.jarr128)
                                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                            ' iRec = Sparini - 1 + nr_rec. With nr_rec = 0 on the
                                            ' CNJ path, block 2 with h_FLD_NR = 16384 gives 32767.
                                            iRec = LP.Sparini - 1 + nr_rec
                                            NBuffer_1(LP.jarr128, iRec, bIns, oDDv.BAR5064(oDDv.BAR5064.tpKeys(idx)))
                                        End If
                                    End If
                                End If

                                ' Progress is reported only for block 1, every 500 keys.
                                If wBlk = 1 Then
                                    If zct Mod 500 = 0 Then
                                        ProgressLayout(oStm, zct, nRec, blkProgress, blkProgressNr, ThreadGuid)
                                    End If
                                End If

                            End With
                        Next

                    Else
                        Dim zct As Integer = 0
                        For idx = 0 To oDDv.BAR5064.Count - 1
                            With oDDv.BAR5064.tpKeys(idx)
                                zct += 1
                                If InstatH(.Second) Then
                                    LP.Sparini = .First * LP.h_FLD_NR
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJ(LP.jarr064)
                                        If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                            iRec = LP.Sparini - 1 + nr_rec
                                            ' Unlike the other NBuffer_1 calls, this one also
                                            ' receives the key itself.
                                            NBuffer_1(LP.jarr064, iRec, bIns, oDDv.BAR5064(oDDv.BAR5064.tpKeys(idx)), oDDv.BAR5064.tpKeys(idx))
                                        End If
                                    End If
                                End If
                                If wBlk = 1 Then
                                    If zct Mod 500 = 0 Then
                                        ProgressLayout(oStm, zct, nRec, blkProgress, blkProgressNr, ThreadGuid)
                                    End If
                                End If
                            End With
                        Next

                    End If

                Else 'neb*NJ

                    'NEB in funzione della riduzione totale
                    Dim neb As NEBtype = ReducedNEB()

                    'NEW 7
                    If w64 Then
                        ' For neb*NJ the NEB is reduced to the non-CNJ dimensions before NBuffer_2
                        ' runs.
                        NBuffer_2(LP.jarr128, nr_rec, bIns, neb)
                    Else
                        NBuffer_2(LP.jarr064, nr_rec, bIns, neb)
                    End If

                End If

            End If

L0:

        End Sub

#End Region

#End Region

#Region " =========  "

        ''' <summary>
        ''' Builds a compact copy of BlkNEB that keeps only dimensions mNRJ+1 to mNRD and only their
        ''' entries greater than -1. Kept entries are packed from index 1 upward. The result arrays
        ''' are as long as BlkNEB.NEB, so the packed entries always fit.
        ''' </summary>
        Public Function ReducedNEB() As Lay_Rga3.NEBtype
            Dim ret As New Lay_Rga3.NEBtype

            ReDim ret.NEBini(LP.mNRD)
            ReDim ret.NEBend(LP.mNRD)
            ReDim ret.NEB(BlkNEB.NEB.Length - 1)
            ReDim ret.Sidx(BlkNEB.NEB.Length - 1)

            Dim w As Integer
            Dim NewBIni As Integer

            ' Dimensions 1 to mNRJ are left at 0 in NEBini and NEBend. The counter w runs on
            ' across dimensions, so each dimension's packed range follows the previous one.
            For k = LP.mNRJ + 1 To LP.mNRD
                NewBIni = -7

                ' Example: NEBini(k) = 10, NEBend(k) = 14, entries 11 to 14 = 5, -1, 7, 8, and w =
                ' 2 on entry. The result is NEB(3..5) = 5, 7, 8 with Sidx 1, 3, 4, NEBini(k) = 2
                ' and NEBend(k) = 5.
                For i = BlkNEB.NEBini(k) + 1 To BlkNEB.NEBend(k)
                    If BlkNEB.NEB(i) > -1 Then
                        w += 1
                        ret.NEB(w) = BlkNEB.NEB(i)
                        ' Sidx keeps each kept entry's 1-based position within its dimension's
                        ' original range, so callers can map packed entries back to their source
                        ' slots.
                        ret.Sidx(w) = i - BlkNEB.NEBini(k)
                        ' NEBini marks the packed index just before the dimension's first kept
                        ' entry. A dimension with no kept entries keeps -7 here, and its NEBend
                        ' equals the previous end.
                        If NewBIni = -7 Then
                            NewBIni = w - 1
                        End If
                    End If
                Next
                ret.NEBini(k) = NewBIni
                ret.NEBend(k) = w
            Next

            Return ret
        End Function

#Region " =========  REVERSE XGEN (from validation engine)"

        Public Function ReverseXGENnoJARR(ByRef wDDv As Short, ByRef hash As Decimal) As Boolean

        End Function

#End Region

#Region " =========  ARREAY CARICAMENTO python OBBLIGATORIO"

        'N[] che prima DECOMPRIME (come progetto) con SYM_N1() 
        Private Sub JarrSet_ANbit(ByRef e As Short, wDDv As Short)
            ' Builds LP.jarr064 and LP.JarrMod for the first dimension entity e, using fixed
            ' blocks of 16384 slots. The value e = 0 leaves LP unchanged. Every slot starts at -1
            ' and every block at -2. Slots mapped in BlkNEB's first dimension receive their NEB
            ' value, and their block is flagged -1.
            Dim i As Integer

            'PYTHON
            If e = Nothing Then Exit Sub


            LP.SparFile = String.Empty

            '7.1.4 Questo era uno dei baco del Oom con i valori max troppo ottimistici
            LP.nrcnj = Math.Truncate(((oStm.oDtb.DDe(e).xMax - 1) / 16384) + 1) * 16384

            ' nrcnjBit keeps the exact xMax, while nrcnj is rounded up to whole blocks.
            LP.nrcnjBit = oStm.oDtb.DDe(e).xMax

            ' nrcnj is xMax rounded up to a multiple of 16384. For example, xMax = 20000 gives
            ' trunc(19999 / 16384 + 1) * 16384 = 32768, so lastL64 = 1 and there are two blocks.
            ' xMax = 16384 gives exactly one block.
            Dim lastL64 As Integer = (LP.nrcnj / 16384) - 1
            ReDim LP.JarrMod(lastL64)
            ' -2 marks a block with no mapped slot; the NBuf walkers skip such blocks.
            For i = 0 To lastL64
                LP.JarrMod(i) = -2 ' NO z NO WR NO CalcATECO
            Next

            LP.jarr064redim(LP.nrcnj)
            ' jarr064 is jagged, with K_JARR slots per chunk, so slot i is at (i \ K_JARR, i Mod
            ' K_JARR). Slots 0 to nrcnj inclusive are set to -1.
            For i = 0 To LP.nrcnj
                LP.jarr064(i \ K_JARR)(i Mod K_JARR) = -1 'cnj
            Next

            Dim xx As Integer
            ' xx is the 1-based position inside the first dimension's NEB range, and it is also
            ' used directly as the slot index.
            For i = BlkNEB.NEBini(1) + 1 To BlkNEB.NEBend(1)
                If BlkNEB.NEB(i) >= 0 Then
                    xx = i - BlkNEB.NEBini(1)
                    LP.jarr064(xx \ K_JARR)(xx Mod K_JARR) = BlkNEB.NEB(i)
                    ' The block of slot xx is (xx - 1) \ 16384. Slot 16384 falls in block 0 and
                    ' slot 16385 in block 1.
                    xx = Math.Truncate((xx - 1) / 16384)
                    LP.JarrMod(xx) = -1
                End If
            Next


        End Sub

        'N[] che prima DECOMPRIME (come progetto) con SYM_N1() 
        Public Sub JarrSet_AN(ByRef e As Short, wDDv As Short)
            ' Same build as JarrSet_ANbit, but with blocks of LP.h_FLD_NR slots, and the block
            ' count is stored in LP.JarrModNr. Slots are filled only in TimeDDE row mode (with NEB
            ' values) or ExtendedCNJ row mode (with NEJ values). In any other mode every slot
            ' stays -1 and every block stays -2.
            Dim i As Integer

            'PYTHON
            If e = Nothing Then Exit Sub

            LP.SparFile = String.Empty

            '7.1.4 Questo era uno dei baco del Oom con i valori max troppo ottimistici
            LP.nrcnj = Math.Truncate(((oStm.oDtb.DDe(e).xMax - 1) / LP.h_FLD_NR) + 1) * LP.h_FLD_NR

            ' With h_FLD_NR = 1000 and xMax = 2500, nrcnj = trunc(2499 / 1000 + 1) * 1000 = 3000,
            ' so JarrModNr = 2 and there are blocks 0 to 2.
            LP.JarrModNr = (LP.nrcnj / LP.h_FLD_NR) - 1
            ReDim LP.JarrMod(LP.JarrModNr)
            For i = 0 To LP.JarrModNr
                LP.JarrMod(i) = -2 ' NO z NO WR NO CalcATECO
            Next

            LP.jarr064redim(LP.nrcnj)
            For i = 0 To LP.nrcnj
                LP.jarr064(i \ K_JARR)(i Mod K_JARR) = -1 'cnj
            Next

            Dim xx As Integer

            ' In TimeDDE row mode each mapped slot holds the NEB value of its first dimension
            ' position.
            If LP.ROWmode(wBlk) = eRowMode.TimeDDE Then
                '///////////// RIGHE
                For i = BlkNEB.NEBini(1) + 1 To BlkNEB.NEBend(1)
                    If BlkNEB.NEB(i) >= 0 Then
                        xx = i - BlkNEB.NEBini(1)
                        LP.jarr064(xx \ K_JARR)(xx Mod K_JARR) = BlkNEB.NEB(i)
                        xx = Math.Truncate((xx - 1) / LP.h_FLD_NR)
                        LP.JarrMod(xx) = -1
                    End If
                Next

                Exit Sub        'EXIT POINT

                '/////////////
            ElseIf LP.ROWmode(wBlk) = eRowMode.ExtendedCNJ Then
                'Silos
                For i = BlkNEB.NEBini(1) + 1 To BlkNEB.NEBend(1)
                    ' ExtendedCNJ mode still decides which slots count by NEB >= 0, but it stores
                    ' the matching NEJ value, converted to Double.
                    If BlkNEB.NEB(i) >= 0 Then
                        xx = i - BlkNEB.NEBini(1)
                        LP.jarr064(xx \ K_JARR)(xx Mod K_JARR) = Convert.ToDouble(BlkNEB.NEJ(i))
                        xx = Math.Truncate((xx - 1) / LP.h_FLD_NR)
                        LP.JarrMod(xx) = -1
                    End If
                Next

            End If

        End Sub

        ''' <summary>
        ''' Copies a stored CNJ's array into LP. The value wCnj = 0 leaves LP unchanged. ReDim
        ''' leaves every JarrMod flag at 0, so the NBuf walkers recompute each block with InstatJ.
        ''' iMap0 is not read.
        ''' </summary>
        Public Sub JarrGet_AJ(ByRef wCnj As Short, Optional iMap0 As Short = 0)

            'PYTHON
            If wCnj = Nothing Then Exit Sub

            ' IdxMaxRounded sets the slot count. The block count is (IdxMaxRounded + 1) /
            ' h_FLD_NR, so the rounded maximum is taken to end one slot before a block boundary.
            LP.nrcnj = oStm.oDtb.DDj(wCnj).IdxMaxRounded()
            LP.JarrModNr = (oStm.oDtb.DDj(wCnj).IdxMaxRounded() + 1) / LP.h_FLD_NR - 1
            ReDim LP.JarrMod(LP.JarrModNr)
            ApriCNJ(oStm, wCnj)

            ' The CNJ is opened first so that its JAR5064 or JAR5128 can be cloned into the LP
            ' array of the same width. Any other EngineBit copies nothing.
            Select Case oStm.oDtb.DDj(wCnj).EngineBit
                Case EngineBit.SIMD64
                    oStm.oDtb.DDj(wCnj).JAR5064.CloneArray(LP.jarr064)
                Case EngineBit.SIMD128
                    oStm.oDtb.DDj(wCnj).JAR5128.CloneArray(LP.jarr128)
            End Select


        End Sub

#End Region

#Region " =========  set EntryValue minDate maxDate"

        ''' <summary>
        ''' Widens hValue by both ends of the interval, so the result covers hDate.First and
        ''' hDate.Last as well as what hValue held before.
        ''' </summary>
        Public Sub SetValueDate(ByRef hValue As Object, hDate As BoardIntervalTime)
            SetValueDate(hValue, hDate.First)
            SetValueDate(hValue, hDate.Last)
        End Sub

        ''' <summary>
        ''' Calcola su hValue obj(Entry,time) il minimo o il massimo a seconda del valore mindate maxdate (false,true .... first(Nothing))
        ''' </summary>
        ''' <param name="hValue"></param>
        ''' <param name="hDate"></param>
        ''' <remarks></remarks>
        Public Sub SetValueDate(ByRef hValue As Object, hDate As Date)

            'anzitutto skippa nello stesso giro le date empty
            If hDate = Nothing Then Exit Sub

            ' The default Date was skipped above, so hValue becomes a plain Date on its first real
            ' value. It turns into an interval only when a second, different date arrives.
            If IsNothing(hValue) Then
                'al primo giro assegna
                hValue = hDate
                Exit Sub
            End If

            'Date-> BoardIntervalTime
            'BoardIntervalTime-> BoardIntervalTime(normalizzato)

            If TypeOf hValue Is Date Then
                ' A repeat of the same date leaves hValue as a single Date.
                If hValue = hDate Then Exit Sub

                ' Two different dates become an ordered interval. For example, a hValue of 5 Mar
                ' combined with 2 Jan gives First = 2 Jan and Last = 5 Mar.
                Dim vt As New BoardIntervalTime
                If hValue < hDate Then
                    vt.First = hValue
                    vt.Last = hDate
                Else
                    vt.First = hDate
                    vt.Last = hValue
                End If
                hValue = vt

            ElseIf TypeOf hValue Is BoardIntervalTime Then

                ' The widened copy vt is assigned back to hValue so the new bounds are kept. A
                ' date inside the interval, or any other type held in hValue, leaves it unchanged.
                Dim vt As BoardIntervalTime = hValue

                ' Only one bound can move per call. Continuing the example, 1 Apr moves Last to 1
                ' Apr, while 1 Feb changes nothing.
                If hDate < vt.First Then
                    vt.First = hDate : hValue = vt
                    Exit Sub
                ElseIf hDate > vt.Last Then
                    vt.Last = hDate : hValue = vt
                    Exit Sub
                End If

            End If

        End Sub

#End Region

#End Region

    End Class

End Module
