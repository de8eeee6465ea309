' Builds, for one conjunction, the chunked ULong buffer jarrTENi that maps each engine index to a
' row of the job being built, plus the per-block status array LPdyn.JarrMod. NBuf_CNJ_TEN loads
' the current engine array through JarrGet_AJ. Then, under the engine's SLK_CNJ lock, it runs
' NBuf_CnjDo on each block of h_FLD_NR slots, and JOBjarrSave stores deep copies of the result in
' the job. NBuf_CnjDo checks each entry's decoded indexes against the NEB ranges, gives it a row
' number in JobVrow and writes that number back scaled by 100000. JOBjarrRetrieve restores a saved
' copy, reruns the mapping with NBuf_CnjDoSlim and puts back the saved JarrMod. JarrSet_AJTEN
' fills the buffer instead from every combination of non-negative NEB positions, and QdrDoCnjTEN
' copies a value to each flagged position that shares its JarrTgtTEN target.
Option Strict Off
Option Explicit On

Imports COMMON_GEN
Imports TOLLS = COMMON_TOLLS.Tolls
Imports COMMON_TYPES_D
Imports BoardSharedStructures
Imports TYPES_DB
Imports COMMON_TYPES_NET
Imports TYPES_Layout


Partial Public Module Lay_Rga5ten


    Partial Public Class tenRGA

        'Types

        'Blocco NEBULA
        '

        '[TOTAL] ==>
        'TENBUFFERs (Rows) for each TEN3 of JARR2ROW =====================================================================================================================================================================================================

        Private Function JarrSet_AJTEN(ByVal DDjEngine As EngineBit, ByVal oDDvDims As DDvTypeDims) As Boolean
            '=============================================================================================
            'Setta il JARR con i JA corrispondenti ad una sezione del DDv
            '=============================================================================================

            Dim wNRC As Integer
            ' Fills jarrTENi by enumerating, like an odometer, every combination of non-negative
            ' NEB positions in dimensions nrd_H+1..mNRD, and marks each touched block in JarrMod;
            ' returns False when some dimension has no usable position.
            Dim iJA As Integer
            Dim wCounter As Short
            Dim iJ As Short

            ' oVet holds the current NEB position of each dimension and oVetIni its first
            ' non-negative one; both are indexed by dimension number, so mNRD must not exceed 32.
            Dim oVet(32) As Integer
            Dim oVetIni(32) As Integer
            Dim vNEJ As Double

            ' Example: IdxMaxRounded = 999 and h_FLD_NR = 100 give nrcnj = 999 and JarrModNr =
            ' 1000 / 100 - 1 = 9, that is blocks 0..9 of 100 slots. The division is
            ' floating-point, so it is exact only when IdxMaxRounded + 1 is a multiple of
            ' h_FLD_NR.
            LPdyn.nrcnj = oDDj.IdxMaxRounded(iMap0)
            LPdyn.JarrModNr = (oDDj.IdxMaxRounded(iMap0) + 1) / oDDv.h_FLD_NR - 1

            Me.jarrTENredim(oDDj.IdxMaxRounded(iMap0))


            ' Slot n lives in chunk n \ K_JARR at offset n Mod K_JARR; with K_JARR = 1000, slot
            ' 2500 is chunk 2, offset 500.
            For wNRC = 0 To LPdyn.nrcnj
                Me.jarrTENi(wNRC \ K_JARR)(wNRC Mod K_JARR) = 0
            Next wNRC

            ' -2 marks a block with no mapped slot; a block becomes -1 once any slot in it is
            ' written below.
            ReDim LPdyn.JarrMod(LPdyn.JarrModNr)
            For wNRC = 0 To LPdyn.JarrModNr
                LPdyn.JarrMod(wNRC) = -2
            Next wNRC


            wCounter = 0
            Dim vGiroJ As Integer
            ' Finds the first non-negative NEB entry of every dimension 1..mNRD. When a dimension
            ' has none, the For ends with oVet past NEBend and wCounter is not incremented.
            For iJ = 1 To LP.mNRD
                For oVet(iJ) = BlkNEB.NEBini(iJ) + 1 To BlkNEB.NEBend(iJ)
                    If BlkNEB.NEB(oVet(iJ)) >= 0.0# Then
                        oVetIni(iJ) = oVet(iJ)
                        wCounter += 1
                        Exit For
                    End If
                Next
            Next iJ

            ' Returning here leaves jarrTENi all zero and JarrMod all -2.
            If wCounter < LP.mNRD Then Return False

            ' wCounter stays nonzero only while the advance step below moved some dimension
            ' forward.
            Do While wCounter > 0
                vNEJ = 0.0#
                ' Only dimensions above nrd_H are summed and later enumerated; dimensions 1..nrd_H
                ' are only checked for a usable position above.
                For iJ = oDDvDims.nrd_H + 1 To LP.mNRD
                    vNEJ += BlkNEB.NEB(oVet(iJ))
                Next iJ
                vGiroJ += 1

                'GET IdxOf
                Select Case oDDj.EngineBit
                    Case EngineBit._101_1D
                        ' Positions become zero-based offsets, because the scan starts at NEBini +
                        ' 1: NEBini = 10 and oVet = 13 give offset 2.
                        iJA = oDDj.JAR5T1Ds(iMap0).IdxOfGet(oVet(oDDvDims.nrd_H + 1) - BlkNEB.NEBini(oDDvDims.nrd_H + 1) - 1)
                    Case EngineBit._101_2D
                        iJA = oDDj.JAR5T2Ds(iMap0).IdxOfGet(oVet(oDDvDims.nrd_H + 1) - BlkNEB.NEBini(oDDvDims.nrd_H + 1) - 1, oVet(oDDvDims.nrd_H + 2) - BlkNEB.NEBini(oDDvDims.nrd_H + 2) - 1)
                    Case EngineBit._101_3D
                        iJA = oDDj.JAR5T3Ds(iMap0).IdxOfGet(oVet(oDDvDims.nrd_H + 1) - BlkNEB.NEBini(oDDvDims.nrd_H + 1) - 1, oVet(oDDvDims.nrd_H + 2) - BlkNEB.NEBini(oDDvDims.nrd_H + 2) - 1, oVet(oDDvDims.nrd_H + 3) - BlkNEB.NEBini(oDDvDims.nrd_H + 3) - 1)
                    Case EngineBit._101_4D
                        iJA = oDDj.JAR5T4Ds(iMap0).IdxOfGet(oVet(oDDvDims.nrd_H + 1) - BlkNEB.NEBini(oDDvDims.nrd_H + 1) - 1, oVet(oDDvDims.nrd_H + 2) - BlkNEB.NEBini(oDDvDims.nrd_H + 2) - 1, oVet(oDDvDims.nrd_H + 3) - BlkNEB.NEBini(oDDvDims.nrd_H + 3) - 1, oVet(oDDvDims.nrd_H + 4) - BlkNEB.NEBini(oDDvDims.nrd_H + 4) - 1)
                End Select

                'DO "mappa(iJA)"(MAP)
                If iJA > 0 Then
                    ' Index 0 is never written, so its slot keeps the zero set above.
                    wNRC = iJA
                    ' The energy sum is scaled by 100000 and converted to ULong; a sum of 1.5 is
                    ' stored as 150000.
                    Me.jarrTENi(wNRC \ K_JARR)(wNRC Mod K_JARR) = vNEJ * 100000.0#
                    ' Fix gives the block of the slot: iJA = 250 with h_FLD_NR = 100 marks block
                    ' 2.
                    wNRC = Fix(wNRC / oDDv.h_FLD_NR)
                    LPdyn.JarrMod(wNRC) = -1
                End If

                'TUTTO CIO' VIENE RIPETUTO FINCHè...
                wCounter = 0
                ' Advances the lowest dimension to its next non-negative position. A dimension
                ' already at NEBend wraps to oVetIni and carries into the next dimension. Example:
                ' positions {4, 6} with 6 = NEBend wrap to 4 and the next dimension moves on.
                For iJ = oDDvDims.nrd_H + 1 To LP.mNRD
                    If oVet(iJ) = BlkNEB.NEBend(iJ) Then
                        oVet(iJ) = oVetIni(iJ)
                    Else
                        For oVet(iJ) = oVet(iJ) + 1 To BlkNEB.NEBend(iJ)
                            If BlkNEB.NEB(oVet(iJ)) >= 0.0# Then
                                wCounter = iJ
                                Exit For
                            End If
                        Next
                    End If
                    ' A forward scan that finds no later non-negative entry leaves oVet past
                    ' NEBend, so the dimension wraps and carries as well.
                    If oVet(iJ) > BlkNEB.NEBend(iJ) Then oVet(iJ) = oVetIni(iJ)
                    ' The carry stops at the first dimension that advanced. When every dimension
                    ' wraps, wCounter stays 0 and the Do loop ends after visiting each combination
                    ' once.
                    If wCounter > 0 Then Exit For
                Next iJ

            Loop

            Return True
        End Function

        Private Function JarrGet_AJ(ByVal DDjEngine As EngineBit) As Boolean
            '=============================================================================================
            'Passa alla corrispondente dimensione del JARR2ROW i valori del jarr(DDj dimension => K_TENBYTE!!!!)...
            '=============================================================================================

            If DDjEngine < EngineBit._101_1D Then
                ' Engines below _101_1D load nothing: jarrTENi and JarrMod are left as they were,
                ' and the call still reports success.
                Return True
            End If

            ' Any exception while sizing or cloning yields False, which makes NBuf_CNJ_TEN return
            ' before taking its lock.
            Try
                LPdyn.nrcnj = oDDj.IdxMaxRounded(iMap0)
                LPdyn.JarrModNr = (oDDj.IdxMaxRounded(iMap0) + 1) / oDDv.h_FLD_NR - 1
                ' ReDim without Preserve drops earlier block codes; NBuf_CNJ_TEN then writes every
                ' entry 0..JarrModNr.
                ReDim LPdyn.JarrMod(LPdyn.JarrModNr)

                'Converte da TEN3(TENBYTE) a K_TENBYTE
                Select Case DDjEngine
                    Case EngineBit._101_1D
                        ' CloneArray puts the engine's stored values into jarrTENi; there is one
                        ' branch per dimension count of the engine.
                        oDDj.JAR5T1Ds(iMap0).CloneArray(Me.jarrTENi)
                    Case EngineBit._101_2D
                        oDDj.JAR5T2Ds(iMap0).CloneArray(Me.jarrTENi)
                    Case EngineBit._101_3D
                        oDDj.JAR5T3Ds(iMap0).CloneArray(Me.jarrTENi)
                    Case EngineBit._101_4D
                        oDDj.JAR5T4Ds(iMap0).CloneArray(Me.jarrTENi)
                End Select
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Entry point that loads the data and engine state, maps every block through NBuf_CnjDo
        ''' and saves the outcome for oDDj.iDDj.
        ''' </summary>
        Public Sub NBuf_CNJ_TEN()
            '############################################################################################################
            'Passa a jarrTENi il valore dei record che corrispondono alla combinazione Ctg
            '############################################################################################################
            'ALGORITMO delle ROW2; DimNEB e Iperbox da StartingJA
            Dim wJA As Integer

            LP.SubStrada = 0

            'Setta numero RighE
            oDDv.BAR5Load(oStm, False)
            oDDv.GetNrRec(0, VarianceModeEnum.BaseLine)
            ' With ROWmode 1 or 2, mNRD keeps its earlier value; any other mode takes it from
            ' oDDv's dimension count.
            If (LP.ROWmode(wBlk) < 1) Or (LP.ROWmode(wBlk) > 2) Then
                LP.mNRD = oDDv.Dims.nrd
            End If

            'Buffer JA
            LPdyn.DHpar = 0
            ' mNRJ is how many decoded indexes NBuf_CnjDo checks for each slot.
            LP.mNRJ = oDDj.Dims.nrd
            LPdyn.DHcnj = 0

            ' GET JARRAY dello STATO ATTUALE
            If Not JarrGet_AJ(oDDj.EngineBit) Then Exit Sub

            'VALUT'aRow[AJ,Iflag]
            SyncLock oDDj.SLK_CNJ
                ' Holding SLK_CNJ across both the block loop and JOBjarrSave keeps other code that
                ' takes this lock from interleaving with the mapping or the save.
                For wJA = 0 To LPdyn.JarrModNr
                    LPdyn.Sparini = wJA * oDDv.h_FLD_NR
                    ' Sparini \ LP.h_FLD_NR equals wJA when LP and oDDv use the same field count.
                    LPdyn.JarrMod(LPdyn.Sparini \ LP.h_FLD_NR) = NBuf_CnjDo()

                Next wJA
                JOBjarrSave(oStm, oDDj.iDDj)
            End SyncLock


        End Sub

        ''' <summary>
        ''' Maps one block of h_FLD_NR slots starting at LPdyn.Sparini. It returns -1 if at least
        ''' one slot received a row number and -2 otherwise, the same codes JarrSet_AJTEN uses in
        ''' JarrMod.
        ''' </summary>
        Private Function NBuf_CnjDo() As Short
            'Get Energies of each Enjoy into a JARR
            '=/=/=/=/=/=/=/=/=/=/=/=/=/=/=/

            Dim iNr As Integer  'Nr OF Row into JA Engine
            Dim iJA As Integer  'Nr OF Row into CNJ Engine
            Dim iFld As Integer
            Dim iJ As Integer
            Dim JAj() As Integer
            Dim JAi() As Integer
            Dim vCHK As Short
            Dim wTema As Integer
            Dim TENi As ULong
            Dim TENj As ULong   'Simpli
            Dim TENc As ULong
            Dim b_Overflow As Boolean

            wTema = -2
            ' iNr runs from Sparini to Sparini + h_FLD_NR - 1.
            iNr = LPdyn.Sparini - 1
            For iFld = 1 To LP.h_FLD_NR
                iNr += 1
                If (Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR) > 0) Then
                    TENi = Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR)
                    ' The slot is marked done before any check, so an entry that fails a check
                    ' below stays ULong.MaxValue.
                    Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR) = ULong.MaxValue 'No more to be done!!!

                    'Coniugate of TENi in JAi[]
                    Select Case oDDj.EngineBit
                        ' SidxsOf decodes the stored value into one index per engine dimension.
                        Case EngineBit._101_1D : JAi = oDDj.JAR5T1Ds(iMap0).SidxsOf(TENi)
                        Case EngineBit._101_2D : JAi = oDDj.JAR5T2Ds(iMap0).SidxsOf(TENi)
                        Case EngineBit._101_3D : JAi = oDDj.JAR5T3Ds(iMap0).SidxsOf(TENi)
                        Case EngineBit._101_4D : JAi = oDDj.JAR5T4Ds(iMap0).SidxsOf(TENi)
                    End Select

                    TENj = 0

                    'AND X OF TEN3-1
                    For iJ = 0 To LP.mNRJ - 1
                        TENc = JAi(iJ)
                        ' Join dimension iJ is checked against NEB dimension nrd_H + 1 + iJ, with
                        ' TENc taken as an offset from NEBini. Example: NEBini = 10, NEBend = 15
                        ' and TENc = 3 test NEB(13); TENc = 6 fails because 16 > 15.
                        vCHK = iJ + oDDv.Dims.nrd_H + 1
                        If (BlkNEB.NEBini(vCHK) + TENc <= BlkNEB.NEBend(vCHK)) AndAlso (BlkNEB.NEB(BlkNEB.NEBini(vCHK) + TENc) >= 0.0#) Then
                            ' In mode 1 the key is the slot index itself; in mode 2 it is the sum
                            ' of the NEJ values at the accepted positions.
                            If LP.ROWmode(wBlk) = 1 Then
                                TENj = iNr
                            ElseIf LP.ROWmode(wBlk) = 2 Then
                                TENj += BlkNEB.NEJ(BlkNEB.NEBini(vCHK) + TENc)
                            End If
                        Else
                            ' Leaving early skips row assignment for this slot and keeps wTema
                            ' unchanged.
                            GoTo vSkipDo
                        End If
                    Next iJ


                    wTema = -1


                    If LP.ROWmode(wBlk) = 1 Then
                        'IN TEN(j) ENCODED ENERGY (IN ROW PARSED) ....
                        iJA = TENj
                    ElseIf LP.ROWmode(wBlk) = 2 Then

                        ' In mode 2 the key is re-encoded in the job's own conjunction engine:
                        ' TENj + 1 plus a constant that depends on the dimension count, decoded by
                        ' SidxsOf. IdxOfSet then returns the index and may raise b_Overflow.
                        With Me.oStm.oDtb.DDj(Me.oStm.SessionDTB.oJOB.JOBcnj)
                            Select Case .EngineBit
                                Case EngineBit._101_1D
                                    TENi = TENj + 1 : JAj = .JAR5T1Ds(iMap0).SidxsOf(TENi)
                                    iJA = .JAR5T1Ds(iMap0).IdxOfSet(JAj(0), b_Overflow, False, False, False)
                                Case EngineBit._101_2D
                                    TENi = TENj + 1 + 2000000000 : JAj = .JAR5T2Ds(iMap0).SidxsOf(TENi)
                                    iJA = .JAR5T2Ds(iMap0).IdxOfSet(JAj(0), JAj(1), b_Overflow, False, False, False)
                                Case EngineBit._101_3D
                                    TENi = TENj + 1 + 100000000 + 100000000000000 : JAj = .JAR5T3Ds(iMap0).SidxsOf(TENi)
                                    iJA = .JAR5T3Ds(iMap0).IdxOfSet(JAj(0), JAj(1), JAj(2), b_Overflow, False, False, False)
                                Case EngineBit._101_4D
                                    TENi = TENj + 1 + 2500000 + 250000000000 + 2500000000000000 : JAj = .JAR5T4Ds(iMap0).SidxsOf(TENi)
                                    iJA = .JAR5T4Ds(iMap0).IdxOfSet(JAj(0), JAj(1), JAj(2), JAj(3), b_Overflow, False, False, False)
                            End Select
                        End With
                        ' An overflow in IdxOfSet flags the job's conjunction as changed.
                        If b_Overflow Then
                            Me.oStm.SessionDTB.oJOB.JOBcnjChanged = True
                        End If
                    End If
                    ' JobVrow grows by 300000 entries when iJA passes its upper bound; Preserve
                    ' keeps the row numbers already assigned.
                    If iJA > UBound(oStm.SessionDTB.oJOB.JobVrow) Then
                        ReDim Preserve oStm.SessionDTB.oJOB.JobVrow(UBound(oStm.SessionDTB.oJOB.JobVrow) + 300000)
                    End If
                    ' The first slot that reaches a given iJA takes the next SL.ThisRow, and later
                    ' slots reaching the same iJA reuse it, so they share one row.
                    If oStm.SessionDTB.oJOB.JobVrow(iJA) = 0 Then
                        SL.ThisRow += 1
                        oStm.SessionDTB.oJOB.JobVrow(iJA) = SL.ThisRow
                    End If
                    ' Row numbers are stored scaled like energies: row 7 becomes 700000.
                    Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR) = oStm.SessionDTB.oJOB.JobVrow(iJA) * 100000.0#

                Else
                    'Fine
                    Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR) = ULong.MaxValue
                End If
vSkipDo:
            Next iFld

            ' wTema is -2 or -1, so the conversion to Short cannot overflow.
            Return wTema

        End Function 'NBuf_CnjDo

        ''' <summary>
        ''' Variant for buffers restored by JOBjarrRetrieve, whose slots hold scaled row numbers. It
        ''' handles only slots strictly between 0 and ULong.MaxValue and leaves zero slots at 0. It
        ''' decodes the engine's own Arr5 value at the same index rather than the slot value.
        ''' </summary>
        Private Function NBuf_CnjDoSlim() As Short
            'Get Energies of each Enjoy into a JARR
            '=/=/=/=/=/=/=/=/=/=/=/=/=/=/=/

            Dim iNr As Integer  'Nr OF Row into JA Engine
            Dim iJA As Integer  'Nr OF Row into CNJ Engine
            Dim iFld As Integer
            Dim iJ As Integer
            Dim JAj() As Integer
            Dim vCHK As Short
            Dim wTema As Integer
            Dim TEN30col As ULong 'TEN3 in OriginalJOB
            Dim TENj As ULong   'Simpli
            Dim TENc As ULong
            Dim b_Overflow As Boolean

            wTema = -2
            iNr = LPdyn.Sparini - 1
            For iFld = 1 To LP.h_FLD_NR
                iNr += 1
                If (Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR) > 0) AndAlso (Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR) < ULong.MaxValue) Then
                    'Disable next ROW into JOB being constructed
                    Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR) = ULong.MaxValue 'No more to be done!!!

                    Select Case oDDj.EngineBit
                        ' The Arr5 entry at iNr supplies the value to decode, because the slot no
                        ' longer holds it.
                        Case EngineBit._101_1D : TEN30col = oDDj.JAR5T1Ds(iMap0).Arr5(iNr \ K_JARR)(iNr Mod K_JARR) : JAj = oDDj.JAR5T1Ds(iMap0).SidxsOf(TEN30col)
                        Case EngineBit._101_2D : TEN30col = oDDj.JAR5T2Ds(iMap0).Arr5(iNr \ K_JARR)(iNr Mod K_JARR) : JAj = oDDj.JAR5T2Ds(iMap0).SidxsOf(TEN30col)
                        Case EngineBit._101_3D : TEN30col = oDDj.JAR5T3Ds(iMap0).Arr5(iNr \ K_JARR)(iNr Mod K_JARR) : JAj = oDDj.JAR5T3Ds(iMap0).SidxsOf(TEN30col)
                        Case EngineBit._101_4D : TEN30col = oDDj.JAR5T4Ds(iMap0).Arr5(iNr \ K_JARR)(iNr Mod K_JARR) : JAj = oDDj.JAR5T4Ds(iMap0).SidxsOf(TEN30col)
                    End Select

                    TENj = 0

                    'AND X OF TEN3-1
                    For iJ = 0 To LP.mNRJ - 1
                        ' Same acceptance test and key building as in NBuf_CnjDo, so a restored
                        ' buffer maps to the same rows.
                        TENc = JAj(iJ)
                        vCHK = iJ + oDDv.Dims.nrd_H + 1
                        If (BlkNEB.NEBini(vCHK) + TENc <= BlkNEB.NEBend(vCHK)) AndAlso (BlkNEB.NEB(BlkNEB.NEBini(vCHK) + TENc) >= 0.0#) Then
                            If LP.ROWmode(wBlk) = 1 Then
                                TENj = iNr
                            ElseIf LP.ROWmode(wBlk) = 2 Then
                                TENj += BlkNEB.NEJ(BlkNEB.NEBini(vCHK) + TENc)
                            End If
                        Else
                            GoTo vSkipDo
                        End If
                    Next iJ


                    ' A failed check jumps past this line, so a block returns -1 only if some slot
                    ' passed.
                    wTema = -1

                    If LP.ROWmode(wBlk) = 1 Then
                        'IN TEN(j) ENCODED ENERGY (IN ROW PARSED) ....
                        iJA = TENj
                    ElseIf LP.ROWmode(wBlk) = 2 Then
                        With Me.oStm.oDtb.DDj(Me.oStm.SessionDTB.oJOB.JOBcnj)
                            Select Case .EngineBit
                                Case EngineBit._101_1D
                                    TEN30col = TENj + 1 : JAj = .JAR5T1Ds(iMap0).SidxsOf(TEN30col)
                                    iJA = .JAR5T1Ds(iMap0).IdxOfSet(JAj(0), b_Overflow, False, False, False)
                                Case EngineBit._101_2D
                                    TEN30col = TENj + 1 + 2000000000 : JAj = .JAR5T2Ds(iMap0).SidxsOf(TEN30col)
                                    iJA = .JAR5T2Ds(iMap0).IdxOfSet(JAj(0), JAj(1), b_Overflow, False, False, False)
                                Case EngineBit._101_3D
                                    TEN30col = TENj + 1 + 100000000 + 100000000000000 : JAj = .JAR5T3Ds(iMap0).SidxsOf(TEN30col)
                                    iJA = .JAR5T3Ds(iMap0).IdxOfSet(JAj(0), JAj(1), JAj(2), b_Overflow, False, False, False)
                                Case EngineBit._101_4D
                                    TEN30col = TENj + 1 + 2500000 + 250000000000 + 2500000000000000 : JAj = .JAR5T4Ds(iMap0).SidxsOf(TEN30col)
                                    iJA = .JAR5T4Ds(iMap0).IdxOfSet(JAj(0), JAj(1), JAj(2), JAj(3), b_Overflow, False, False, False)
                            End Select
                        End With
                        If b_Overflow Then
                            Me.oStm.SessionDTB.oJOB.JOBcnjChanged = True
                        End If
                    End If
                    ' Same growth step and row numbering as NBuf_CnjDo, sharing JobVrow and
                    ' SL.ThisRow with it.
                    If iJA > UBound(oStm.SessionDTB.oJOB.JobVrow) Then
                        ReDim Preserve oStm.SessionDTB.oJOB.JobVrow(UBound(oStm.SessionDTB.oJOB.JobVrow) + 300000)
                    End If

                    If oStm.SessionDTB.oJOB.JobVrow(iJA) = 0 Then
                        SL.ThisRow += 1
                        oStm.SessionDTB.oJOB.JobVrow(iJA) = SL.ThisRow
                    End If
                    Me.jarrTENi(iNr \ K_JARR)(iNr Mod K_JARR) = oStm.SessionDTB.oJOB.JobVrow(iJA) * 100000.0#

                End If
vSkipDo:
            Next iFld

            Return wTema

        End Function 'NBuf_CnjDoSlim

        ''' <summary>
        ''' Stores deep copies of jarrTENi and LPdyn.JarrMod in the job under key wCnj. For the
        ''' job's own conjunction it also rebuilds the JarrByte flags.
        ''' </summary>
        Private Sub JOBjarrSave(ByVal oStm As oStmType, ByVal wCnj As Short)
            '==============================================================================
            'Save the Job's JARR of LABELs
            '==============================================================================
            Dim wJA As Integer
            Dim wJOINJ As Integer
            Dim oJOB As oJobType

            'Set veto variable
            oJOB = oStm.SessionDTB.oJOB

            'Create the key if does not exist yet
            If Not oJOB.jarrTENtmp(iMap0).ContainsKey(wCnj) Then oJOB.jarrTENtmp(iMap0).Add(wCnj, Nothing)
            ' The JarrMod copy goes to the Day or the All store by IsByDay, so retrieval must run
            ' with the same IsByDay value.
            If IsByDay Then
                If Not oJOB.JarrModTmpDayTEN(iMap0).ContainsKey(wCnj) Then oJOB.JarrModTmpDayTEN(iMap0).Add(wCnj, Nothing)
            Else
                If Not oJOB.JarrModTmpAllTEN(iMap0).ContainsKey(wCnj) Then oJOB.JarrModTmpAllTEN(iMap0).Add(wCnj, Nothing)
            End If


            ' JarrByte is sized from the conjunction's IdxMaxRounded; entry 0 and every slot not
            ' flagged below stay 0.
            If (wCnj = oJOB.JOBcnj) And LP.JarrByteNeeded Then
                wJOINJ = oStm.oDtb.DDj(wCnj).IdxMaxRounded(iMap0)
                ReDim LPdyn.JarrByte(wJOINJ)
                For wJA = 1 To wJOINJ
                    ' A slot below ULong.MaxValue has received a row number in NBuf_CnjDo, so it
                    ' gets flag 1.
                    If jarrTENi(wJA \ K_JARR)(wJA Mod K_JARR) < ULong.MaxValue Then
                        LPdyn.JarrByte(wJA) = 1
                    End If
                Next wJA
            End If

            ' Each chunk is copied into a new array, so later changes to jarrTENi do not reach the
            ' stored copy.
            oJOB.jarrTENtmp(iMap0)(wCnj) = New List(Of ULong())
            For Each MyTEN As ULong() In jarrTENi
                Dim iTEN() As ULong
                iTEN = New ULong(MyTEN.Length - 1) {}
                Array.Copy(sourceArray:=MyTEN, destinationArray:=iTEN, length:=MyTEN.Length)
                oJOB.jarrTENtmp(iMap0)(wCnj).Add(iTEN)

            Next


            If IsByDay Then
                'Update Copy of Modification to be called by DrawAllYrows
                ReDim oJOB.JarrModTmpDayTEN(iMap0)(wCnj)(0 To LPdyn.JarrMod.Length - 1)
                ' The stored copy is resized to the exact length of the current JarrMod before
                ' copying.
                Array.Copy(sourceArray:=LPdyn.JarrMod, destinationArray:=oJOB.JarrModTmpDayTEN(iMap0)(wCnj), length:=LPdyn.JarrMod.Length)
            Else
                'Update Copy of Modification to be called by DrawAllYrows
                ReDim oJOB.JarrModTmpAllTEN(iMap0)(wCnj)(0 To LPdyn.JarrMod.Length - 1)
                Array.Copy(sourceArray:=LPdyn.JarrMod, destinationArray:=oJOB.JarrModTmpAllTEN(iMap0)(wCnj), length:=LPdyn.JarrMod.Length)
            End If

            If (wCnj = oJOB.JOBcnj) And LP.JarrByteNeeded Then
                ' JarrByteTmp keeps a copy of the flags just built, under the same condition as
                ' above.
                ReDim LPdyn.JarrByteTmp(0 To LPdyn.JarrByte.Length - 1)
                Array.Copy(sourceArray:=LPdyn.JarrByte, destinationArray:=LPdyn.JarrByteTmp, length:=LPdyn.JarrByte.Length)
            End If

        End Sub
        ''' <summary>
        ''' Restores what JOBjarrSave stored for wCnj; the keys for the same iMap0 and IsByDay must
        ''' already exist. wCnj is not changed.
        ''' </summary>
        Public Sub JOBjarrRetrieve(ByRef wCnj As Short)
            '==============================================================================
            'Get the Job's JARR of LABELs
            '==============================================================================
            Dim wJA As Integer
            Dim oJOB As oJobType

            'Set veto variable
            oJOB = oStm.SessionDTB.oJOB

            'Bufferize the list of energies to be observed
            Me.jarrTENi = New List(Of ULong())

            ' Copies each stored chunk into a fresh array, so the stored version stays untouched.
            For Each MyTEN As ULong() In oJOB.jarrTENtmp(iMap0)(wCnj)
                Dim iTEN() As ULong
                iTEN = New ULong(MyTEN.Length - 1) {}
                Array.Copy(sourceArray:=MyTEN, destinationArray:=iTEN, length:=MyTEN.Length)
                jarrTENi.Add(iTEN)
            Next

            'Setup del nr Righe da Displayare
            LPdyn.nrcnj = oDDj.IdxMaxRounded(iMap0)
            LPdyn.JarrModNr = (oDDj.IdxMaxRounded(iMap0) + 1) / oDDv.h_FLD_NR - 1
            ReDim LPdyn.JarrMod(LPdyn.JarrModNr)

            'Adjust values
            For wJA = 0 To LPdyn.JarrModNr
                ' This uses JarrModNr as computed above for the restored join.
                LPdyn.Sparini = wJA * oDDv.h_FLD_NR
                ' NBuf_CnjDoSlim updates jarrTENi, JobVrow and SL.ThisRow; the block codes it
                ' returns here are replaced by the saved copy below.
                LPdyn.JarrMod(LPdyn.Sparini \ LP.h_FLD_NR) = NBuf_CnjDoSlim()
            Next wJA

            If IsByDay Then
                'Recall Ridimensionato...
                ReDim LPdyn.JarrMod(0 To oJOB.JarrModTmpDayTEN(iMap0)(wCnj).Length - 1)
                ' The saved JarrMod is put back at its own length, which can differ from JarrModNr
                ' + 1.
                Array.Copy(sourceArray:=oJOB.JarrModTmpDayTEN(iMap0)(wCnj), destinationArray:=LPdyn.JarrMod, length:=oJOB.JarrModTmpDayTEN(iMap0)(wCnj).Length)
            Else
                'Recall Ridimensionato...
                ReDim LPdyn.JarrMod(0 To oJOB.JarrModTmpAllTEN(iMap0)(wCnj).Length - 1)
                Array.Copy(sourceArray:=oJOB.JarrModTmpAllTEN(iMap0)(wCnj), destinationArray:=LPdyn.JarrMod, length:=oJOB.JarrModTmpAllTEN(iMap0)(wCnj).Length)
            End If


        End Sub

        ''' <summary>
        ''' LayBlk.AsDbl chooses whether values are propagated through BER or through SL.ValuesN.
        ''' </summary>
        Public Sub QdrDoCnjTEN(ByVal oStm As oStmType)
            If LayBlk.AsDbl Then
                QdrDoCnjTEN_DBL(oStm)
            Else
                QdrDoCnjTEN_ALL(oStm)
            End If
        End Sub

        ''' <summary>
        ''' Copies each source row's ValuesN entry in column wBlk + 1 to every flagged position with
        ''' the same JarrTgtTEN target, clearing flags so each position is filled at most once.
        ''' </summary>
        Private Sub QdrDoCnjTEN_ALL(ByVal oStm As oStmType)

            Dim iJ As Integer
            Dim iJA As Integer
            Dim iJAub As Integer
            Dim vTgtTEN As Decimal
            Dim aSNV As Object
            Dim oJOB As oJobType

            oJOB = oStm.SessionDTB.oJOB

            ' The inner loop scans up to the upper bound of LP.JarrByte, not just QdrDwnNr.
            iJAub = UBound(LP.JarrByte)

            For iJ = 1 To LP.QdrDwnNr
                ' Only flagged positions whose row already has a value act as sources.
                If LP.JarrByte(iJ) = 1 AndAlso (Not SL.ValuesN.GetIsNothingALL(oJOB.JobVrow(iJ), wBlk + 1)) Then
                    aSNV = SL.ValuesN(oJOB.JobVrow(iJ), wBlk + 1)
                    ' Targets are compared as Decimal, which holds every ULong exactly.
                    vTgtTEN = Me.LPdyn.JarrTgtTEN(iJ \ K_JARR)(iJ Mod K_JARR)
                    Me.LPdyn.JarrByte(iJ) = 0
                    ' Example: positions 3 and 7 share one target and 3 has a value; at iJ = 3
                    ' that value is copied to 7's row and 7's flag is cleared, so iJ = 7 is
                    ' skipped later.
                    For iJA = 1 To iJAub
                        If LP.JarrByte(iJA) = 1 AndAlso
                            CDec(Me.LPdyn.JarrTgtTEN(iJA \ K_JARR)(iJA Mod K_JARR)) = vTgtTEN Then

                            SL.ValuesN(oJOB.JobVrow(iJA), wBlk + 1) = aSNV
                            LP.JarrByte(iJA) = 0
                        End If
                    Next iJA

                End If
            Next iJ

        End Sub

        ''' <summary>
        ''' Same propagation as QdrDoCnjTEN_ALL, but for column 0 of BER, with a nonzero value
        ''' marking a source and all flags kept in LPdyn.JarrByte.
        ''' </summary>
        Private Sub QdrDoCnjTEN_DBL(ByVal oStm As oStmType)

            Dim iJ As Integer
            Dim iJA As Integer
            Dim iJAub As Integer
            Dim vTgtTEN As ULong
            Dim vDTA As Double
            Dim oJOB As oJobType

            oJOB = oStm.SessionDTB.oJOB

            iJAub = UBound(Me.LPdyn.JarrByte)
            For iJ = 1 To LP.QdrDwnNr
                If Me.LPdyn.JarrByte(iJ) = 1 AndAlso BER(oJOB.JobVrow(iJ), 0) <> 0.0# Then
                    vDTA = BER(oJOB.JobVrow(iJ), 0)
                    vTgtTEN = Me.LPdyn.JarrTgtTEN(iJ \ K_JARR)(iJ Mod K_JARR)
                    ' The source's flag is cleared before the inner loop, so the source position
                    ' does not match itself.
                    Me.LPdyn.JarrByte(iJ) = 0
                    For iJA = 1 To iJAub
                        If Me.LPdyn.JarrByte(iJA) = 1 Then
                            ' Targets are compared as ULong, so only exactly equal targets receive
                            ' the value.
                            If Me.LPdyn.JarrTgtTEN(iJA \ K_JARR)(iJA Mod K_JARR) = vTgtTEN Then
                                BER(oJOB.JobVrow(iJA), 0) = vDTA
                                Me.LPdyn.JarrByte(iJA) = 0
                            End If
                        End If
                    Next iJA
                End If
            Next iJ

        End Sub

        '[TOTAL] <== TENBUFFERs (Rows) for each TEN3 of JARR2ROW -----------------------------------------------------------------------------------------------------------------------------------

    End Class


End Module
