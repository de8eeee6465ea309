' Lays out and computes the blocks of the layout in oStm.oLay in two sweeps over blocks 1 to
' BlockNr. The first sweep decides which data variable each block may compute, keeps per-block
' state in local arrays and builds columns through BLK_00.HdnCOLdo. The flags it collects set
' LayProps.MayBeEmpty, which decides whether rows are built before the data is read or afterwards,
' once empty rows are known. The second sweep, inside a While loop, builds an NEB offset table for
' each block and hands it to a Lay_Rga2.RGT, which runs either inline or on the ThreadPool and is
' joined through AutoResetEvents. The loop runs again for a row pass after empty-row suppression,
' or for the second ROWmode pass of a job with JOBcnj above zero; errors caught in the main Try
' set oStm.oLay.LancioBreak to -1.
Imports System.Threading

Partial Module RGA_01
    ''' <summary>
    ''' When BlkList is Nothing every block is computed; otherwise blocks missing from the list only
    ''' get their columns rebuilt. DataFlowTenCalling matters only when there is one down entity,
    ''' where it turns on MayBeEmpty.
    ''' </summary>
    Public Sub NBlocchi(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal BlkList As List(Of Short), Optional ByVal DataFlowTenCalling As Boolean = False)

#Region "Dichiara ed inizializza"

        '----------------------------------------

        Dim TotalByDone As Boolean
        ' Pass marker read in the While loop. It stays 0 on the JOBcnj = 0 path because that path
        ' jumps past its assignment. It is 1 for the first job pass, which computes blocks with
        ' ROWmode 2, and 2 for the second pass, which computes ROWmode 1.
        Dim appo1 As Short
        Dim IsUseIt4 As Boolean
        Dim doC As Boolean
        Dim AllowLogicEntryDo As Boolean
        Dim TwinExist As Boolean
        Dim LayProps As TYPES_Layout.LayPropsType = oStm.oLay.LayProps
        Dim bls As Short
        Dim doD As Short
        Dim ddvNr As Short
        ' doEh, doQj, oStrada and doRw are indexed by block number 1 to bls. The first sweep fills
        ' them and the second sweep reads them back.
        Dim doEh() As Boolean
        Dim IsQDRfixedGrp As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim k As Short
        Dim doDCount As Short
        Dim doV As Boolean
        Dim doM As Boolean
        Dim IsRefTo As Boolean
        Dim IsProtDdv As Boolean
        Dim appo2 As Integer
        Dim MAYCalc As Boolean
        Dim doQj() As Short
        Dim oStrada() As Short
        Dim doRw() As Short
        Dim DdvCount As Short
        ' Holds one event for each block queued on the ThreadPool. It is joined after each sweep
        ' and again in Finally, so no worker is left running when the Sub ends.
        Dim EvtBlkList As New List(Of AutoResetEvent)
        Dim IsYearCalcolated As Boolean
        Dim Block As Short
        Dim NEBdimMax As Integer
        Dim oNEB As Lay_Rga3.NEBtype
        Dim ent1 As Short

#End Region

        Try
            '----------------------------------------
            LayProps.QdrDwnNr = 0
            LayProps.QdrAcrNr = 0
            doV = False
            doD = 1
            bls = oStm.oLay.BlockNr
            ' Sized to bls, so block numbers 1 to bls are valid indexes; slot 0 is not used by the
            ' sweeps.
            ReDim doQj(bls)
            ReDim oStrada(bls)
            ReDim doRw(bls)
            ReDim LayProps.ROWmode(bls)
            ReDim doEh(bls)
            '----------------------------------------
            oStm.oLay.ThisRow = 0
            LayProps.JarrByteNeeded = False
            ' Reset before the first sweep. ValuesCOL is sized from this value only after every
            ' block has been through HdnCOLdo.
            oStm.oLay.ValuesCN = 0
            DdvCount = 0
            IsProtDdv = False
            '----------------------------------------
            If oStm.oLay.WintOn > 0 Then SelectModule.A_Sel_Frcst_Do_A(oStm, 1)
            If oStm.oLay.RuleDDe > 0 Then SelectModule.A_Sel_Rules_Do_A(oStm, 1)
            '-------------------------------
            COMMON_GEN.ShowCD = COMMON_GEN.ShowCDdefault
            '----------------------------------------
            SelectModule.SelNEXList(oStm, 1, 0)
            '----------------------------------------
            SelectModule.SelNEXList(oStm, 2, 0)
            '----------------------------------------
            RGB_00.NSetEntsPark(oStm.oDtb, oStm.oLay)
            '----------------------------------------
            IsYearCalcolated = False
            '----------------------------------------
            For LayProps.blk = doD To bls
                ' First sweep. It gathers the flags that decide MayBeEmpty and records, for each
                ' block, the data variable and the StradaJ/StradaH values that the second sweep
                ' needs.
                ddvNr = oStm.oLay.Block(LayProps.blk).DDv
                If ddvNr > 0 Then
                    If oStm.oDtb.DDv(ddvNr).typ = 10 Then
                        TwinExist = True
                    End If
                    If oStm.oLay.AllowLogicEntry <> 0 AndAlso oStm.oLay.Block(LayProps.blk).AllowEntry AndAlso oStm.oLay.Block(LayProps.blk).UseIt = 2 Then
                        AllowLogicEntryDo = True
                    End If
                    ' A time 7 variable with a pyear or a BlockFunction leads to one BLoadCodeDic
                    ' call on ENT(7) after the sweep. It also forces every block onto the
                    ' synchronous path later.
                    If oStm.oDtb.DDv(ddvNr).time = 7 Then
                        If oStm.oLay.Block(LayProps.blk).pyear <> 0 OrElse oStm.oLay.Block(LayProps.blk).BlockFunction <> 0 Then
                            IsYearCalcolated = True
                        End If
                    End If
                    LayProps.h_FLD_NR = oStm.oDtb.DDv(ddvNr).h_FLD_NR
                    ' Counted before the MDB/RDB check, so a block dropped by that check still
                    ' adds to the count that is passed to each RGT.
                    DdvCount += 1
                    ' A prot 0 variable needs MDBenabled and any other value needs RDBenabled.
                    ' Otherwise ddvNr becomes 0 and the block is never computed. IsProtDdv is set
                    ' even when RDB is disabled, which later keeps MayBeEmpty off.
                    If oStm.oDtb.DDv(ddvNr).prot = 0 Then
                        If Not COMMON_GEN.MDBenabled Then
                            ddvNr = 0
                        End If
                    Else
                        If Not COMMON_GEN.RDBenabled Then
                            ddvNr = 0
                        End If
                        IsProtDdv = True
                    End If
                End If
                If ddvNr > 0 Then
                    ' AutoNB leaves its results in LayProps.StradaJ/StradaH, which later blocks
                    ' overwrite. The values are saved here per block and restored before that
                    ' block is computed.
                    AutoNB(oStm, LayProps)
                    oStrada(LayProps.blk) = LayProps.StradaJ
                    doRw(LayProps.blk) = LayProps.StradaH
                    ' And binds tighter than OrElse. The test is therefore BlockFunction 3 to 6,
                    ' or exactly 100. For example, 5 and 100 set doV, while 7 does not.
                    If oStm.oLay.Block(LayProps.blk).BlockFunction > 2 And oStm.oLay.Block(LayProps.blk).BlockFunction < 7 _
                        OrElse oStm.oLay.Block(LayProps.blk).BlockFunction = 100 _
                    Then
                        doV = True
                    End If
                    If oStm.oLay.Block(LayProps.blk).UseIt = 4 AndAlso Not oStm.oLay.Block(LayProps.blk).IsTwinQDR AndAlso Not oStm.SessionDTB.oJob.JOBrunning Then IsUseIt4 = True

                    doQj(LayProps.blk) = ddvNr
                    If oStm.oLay.Block(LayProps.blk).tipo = 1 Then
                        oStm.oLay.Block(LayProps.blk).typ = oStm.oDtb.DDv(ddvNr).typ
                    End If
                    ' In a job with JOBcnj above zero, only ROWmode 1 or 2 keeps the block. A
                    ' ROWmode of 0 or 3, for example, zeroes doQj and the block is skipped in both
                    ' passes.
                    If oStm.SessionDTB.oJob.JOBcnj > 0 Then
                        ROWmodeSet(oStm, ddvNr)
                        If LayProps.ROWmode(LayProps.blk) < 1 Or LayProps.ROWmode(LayProps.blk) > 2 Then
                            doQj(LayProps.blk) = 0
                        End If
                    End If
                End If
                '--------------------
                If oStm.oLay.Block(LayProps.blk).AcrDDe > 0 Then
                    RGB_00.NSetEntsBlockAcrDDe(oStm.oDtb, oStm.oLay, oStm.SessionDTB, LayProps.blk)
                    SelectModule.SelNEXList(oStm, 2, 0)
                End If
                BLK_00.HdnCOLdo(oStm, False)
                If oStm.oLay.Block(LayProps.blk).AcrDDe > 0 Then
                    RGB_00.NSetEntsParkGet(oStm.oDtb, oStm.oLay)
                    SelectModule.SelNEXList(oStm, 2, 0)
                End If
                doEh(LayProps.blk) = False
                ' doEh is true when an entity that is not XParent, has Grp 1 and has a FisDDe
                ' entry exists. The scan is skipped for a referring block whose IsRefQdr ends in
                ' 1; for example, 11 skips it and 12 runs it.
                If oStm.oLay.Block(LayProps.blk).IsRefTo = 0 OrElse oStm.oLay.Block(LayProps.blk).IsRefQdr Mod 10 <> 1 Then
                    For k = 1 To oStm.oLay.EntsNr
                        ' = is evaluated before And, so entities outside TotalByDDe are skipped
                        ' only for a TotalBy block.
                        If oStm.oLay.Block(LayProps.blk).TotalBy And oStm.oLay.Block(LayProps.blk).TotalByDDe(k) = 0 Then Continue For
                        If Not oStm.oLay.Ents(k).XParent And oStm.oLay.Ents(k).Grp = 1 And oStm.oLay.Block(LayProps.blk).FisDDe(k) > 0 Then
                            doEh(LayProps.blk) = True
                        End If
                    Next k
                End If
                If (Not IsNothing(oStm.oLay.Block(LayProps.blk).ReferTo)) Then
                    ' A block that refers to different trees and has no Grp 1 fixed entity sets
                    ' TotalByDone, which keeps MayBeEmpty off.
                    If oStm.oLay.Block(LayProps.blk).ReferTo.Count > 0 AndAlso oStm.oLay.Block(LayProps.blk).QDRdifferentTrees AndAlso Not doEh(LayProps.blk) Then
                        TotalByDone = True
                    End If
                End If
            Next LayProps.blk
            If IsYearCalcolated Then
                oStm.oDtb.ENT(7).BLoadCodeDic(oStm)
            End If
            '-----------------------------------------
            ReDim oStm.oLay.ValuesCOL(oStm.oLay.ValuesCN)
            '-----------------------------------------
            doDCount = 0
            ' Counts the down entities that are not XParent.
            For i = 1 To oStm.oLay.EntsDwnNr
                If oStm.oLay.Ents(i).XParent Then Continue For
                doDCount += 1
            Next
            ' For example, three down entities of which two are XParent give a count of 1, so
            ' MayBeEmpty starts False. The next test can still turn it on because EntsDwnNr is 3.
            LayProps.MayBeEmpty = doDCount > 1
            If Not oStm.SessionDTB.oJob.JOBrunning AndAlso Not LayProps.MayBeEmpty AndAlso oStm.oLay.EntsDwnNr > 1 AndAlso Not oStm.oLay.RowsShowAll AndAlso Not TwinExist AndAlso Not TotalByDone Then
                LayProps.MayBeEmpty = True
            End If
            If DataFlowTenCalling AndAlso Not LayProps.MayBeEmpty AndAlso oStm.oLay.EntsDwnNr = 1 Then
                LayProps.MayBeEmpty = True
            End If
            ' Outside a running job, any one of these flags cancels MayBeEmpty. Because every
            ' branch sets False, the order of the ElseIf tests does not change the result.
            If LayProps.MayBeEmpty AndAlso Not oStm.SessionDTB.oJob.JOBrunning Then
                If oStm.oLay.RowsShowAll Then
                    LayProps.MayBeEmpty = False
                ElseIf AllowLogicEntryDo Then
                    LayProps.MayBeEmpty = False
                ElseIf doV Then
                    LayProps.MayBeEmpty = False
                ElseIf IsUseIt4 Then
                    LayProps.MayBeEmpty = False
                ElseIf oStm.oLay.RuleDDe > 0 Then
                    LayProps.MayBeEmpty = False
                ElseIf IsProtDdv Then
                    LayProps.MayBeEmpty = False
                ElseIf TotalByDone Then
                    LayProps.MayBeEmpty = False
                ElseIf TwinExist Then
                    LayProps.MayBeEmpty = False
                End If
            End If
            '-----------------
            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                ' With no JOBcnj, rows are built now. HdnROWdoMay(False) is used when empty rows
                ' may be suppressed, and a result of -1 means failure; otherwise HdnROWdo(True) is
                ' used.
                Try
                    If LayProps.MayBeEmpty AndAlso Not oStm.oLay.RowsShowAll Then
                        If BLK_00.HdnROWdoMay(oStm, False) = -1 Then
                            oStm.oLay.LancioBreak = -1
                            oStm.oLay.LancioBreakErrNr = Err.Number
                            Exit Sub
                        End If
                    Else
                        BLK_00.HdnROWdo(oStm, True)
                    End If

                Catch ex As Exception
                    oStm.oLay.LancioBreak = -1
                    oStm.oLay.LancioBreakErrNr = Err.Number
                    Exit Sub
                End Try
                ' Skips the job sizing, which leaves appo1 at 0.
                GoTo UsciteNBlocchi
            ElseIf LayProps.JarrByteNeeded Then
                ' NEDjIni holds the start offset of each job dimension and NEDjMax holds their
                ' total. For example, dimensions with xMax 4 and 3 give offsets 0 and 4 and a
                ' total of 7.
                If Not oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).ten Then
                    oStm.oLay.NEDjMax = 0
                    Array.Clear(oStm.oLay.NEDjIni, 0, oStm.oLay.NEDjIni.Length)
                    For i = 1 To oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.nrd
                        oStm.oLay.NEDjIni(i) = oStm.oLay.NEDjMax
                        oStm.oLay.NEDjMax += oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(i))).xMax
                    Next
                Else
                    ' A DDj marked ten gets a separate offset table for each Block from 0 to
                    ' MAPSnr0, built the same way.
                    ReDim oStm.oLay.NEDjMax_Ten(oStm.oDtb.MAPSnr0)
                    For Block = 0 To oStm.oDtb.MAPSnr0
                        oStm.oLay.NEDjMax_Ten(Block) = 0
                        Array.Clear(oStm.oLay.NEDjIni_Ten(Block), 0, oStm.oLay.NEDjIni_Ten(Block).Length)
                        For i = 1 To oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.nrd
                            oStm.oLay.NEDjIni_Ten(Block)(i) = oStm.oLay.NEDjMax_Ten(Block)
                            oStm.oLay.NEDjMax_Ten(Block) += oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(i))).xMax
                        Next
                    Next
                End If
            End If
            '-----------
            appo1 = 1
            ' JobVrow gets at least 500000 entries. For example, an IdxMax of 20000 gives 500000
            ' and an IdxMax of 800000 gives 800000.
            appo2 = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxMax
            If appo2 < 500000 Then
                ReDim oStm.SessionDTB.oJob.JobVrow(500000)
            Else
                ReDim oStm.SessionDTB.oJob.JobVrow(appo2)
            End If
UsciteNBlocchi:
            ' MayBeEmpty forces doM to False, so the first sweep computes data before rows are
            ' final. Outside that case doM is True only when no job is running.
            If LayProps.MayBeEmpty Then
                doM = False
            Else
                doM = Not oStm.SessionDTB.oJob.JOBrunning
                ' Here appo1 <> 1 means the JOBcnj = 0 path. Each row first maps to itself through
                ' Vrow, then the value arrays are sized for ValuesRN rows.
                If appo1 <> 1 Then
                    For i = 0 To oStm.oLay.ValuesRN
                        oStm.oLay.ValuesROW(i).Vrow = i
                    Next
                    If Not TryReDimValuesJ(oStm.oLay.ValuesN, oStm.oLay.ValuesRN, oStm.oLay.ValuesCN, oStm.oLay, oStm.SessionDTB.oJob.JOBrunning) Then
                        oStm.oLay.LancioBreak = -1
                        Exit Sub
                    End If
                End If
            End If
            '-----------------------------------
            While True ' goto exit necessita di questo for
                ' Second sweep. It runs again when the While loop repeats.
                For LayProps.blk = doD To bls

                    ' A block outside BlkList keeps only its column build and is not computed.
                    If Not IsNothing(BlkList) AndAlso Not BlkList.Contains(LayProps.blk) Then
                        If oStm.SessionDTB.oJob.JOBcnj = 0 Or oStm.SessionDTB.oJob.JobAcrDDe <> 0 Then
                            Try
                                BLK_00.HdnCOLdo(oStm, True)
                            Catch ex As Exception
                                oStm.oLay.LancioBreak = -1
                                Exit Sub
                            End Try
                        End If
                    Else
                        LayProps.QdrDwnNr = 0
                        LayProps.QdrAcrNr = 0
                        ' Restores the state that the first sweep saved for this block.
                        ddvNr = doQj(LayProps.blk)
                        If ddvNr > 0 Then
                            LayProps.StradaJ = oStrada(LayProps.blk)
                            LayProps.StradaH = doRw(LayProps.blk)
                        End If
                        MAYCalc = ddvNr > 0 AndAlso Not oStm.oLay.Block(LayProps.blk).IsTwinQDR
                        If oStm.oLay.Block(LayProps.blk).IsExpression Then MAYCalc = False
                        ' A TotalBy block is computed only once doM is True.
                        If oStm.oLay.Block(LayProps.blk).TotalBy And Not doM Then
                            MAYCalc = False
                        End If
                        If ddvNr > 0 And oStm.SessionDTB.oJob.JOBcnj > 0 Then
                            ' The first job pass computes ROWmode 2 blocks and the second computes
                            ' ROWmode 1 blocks. The second pass also sets doC when it reaches
                            ' JOBtargetBlk.
                            If appo1 = 1 Then
                                MAYCalc = MAYCalc And LayProps.ROWmode(LayProps.blk) = 2
                            ElseIf appo1 = 2 Then
                                MAYCalc = MAYCalc And LayProps.ROWmode(LayProps.blk) = 1
                                If LayProps.blk = oStm.SessionDTB.oJob.JOBtargetBlk Then doC = True

                            End If
                            ' A CNJ variable is not recomputed while a non-empty JarrByte exists.
                            If oStm.oDtb.DDv(ddvNr).CNJ > 0 AndAlso Not IsNothing(LayProps.JarrByte) AndAlso LayProps.JarrByte.Count() > 0 Then
                                MAYCalc = False
                            End If
                        End If
                        If MAYCalc Then
                            LayProps.h_FLD_NR = oStm.oDtb.DDv(ddvNr).h_FLD_NR
                            ' The block's across entities stay active through HdnCOLdo and the NEB
                            ' build. They are restored once the NEB table is complete.
                            If oStm.oLay.Block(LayProps.blk).AcrDDe > 0 Then
                                RGB_00.NSetEntsBlockAcrDDe(oStm.oDtb, oStm.oLay, oStm.SessionDTB, LayProps.blk)
                                SelectModule.SelNEXList(oStm, 2, 0)
                            End If

                        End If

                        If oStm.SessionDTB.oJob.JOBcnj = 0 Or oStm.SessionDTB.oJob.JobAcrDDe <> 0 Then
                            Try
                                BLK_00.HdnCOLdo(oStm, True)
                            Catch ex As Exception
                                oStm.oLay.LancioBreak = -1
                                Exit Sub
                            End Try
                        End If

                        If MAYCalc Then
                            If oStm.oLay.Block(LayProps.blk).IsRefTo <> 0 Then
                                SelectReferTo(oStm, LayProps.blk)
                            End If
                            ' Each dimension gets a slice of NEB from NEBini(i)+1 to NEBend(i).
                            ' For example, xMax 5 and 2 give slices 1 to 5 and 6 to 7, and NEB is
                            ' sized 7.
                            NEBdimMax = 0
                            oNEB = New Lay_Rga3.NEBtype
                            For i = 1 To oStm.oDtb.DDv(ddvNr).Dims.nrd
                                oNEB.NEBini(i) = NEBdimMax
                                NEBdimMax += oStm.oDtb.DDe(oStm.oDtb.DDv(ddvNr).Dims.DDe(i)).xMax
                                oNEB.NEBend(i) = NEBdimMax
                            Next
                            ReDim oNEB.NEB(NEBdimMax)
                            ' NEJ exists only while a job is running.
                            If oStm.SessionDTB.oJob.JOBrunning Then
                                ReDim oNEB.NEJ(NEBdimMax)
                            End If
                            '----------------------------------------------
                            IsRefTo = False
                            For i = 1 To oStm.oDtb.DDv(ddvNr).Dims.nrd
                                oNEB.NEBList(oStm, CShort(i), (oStm.SessionDTB.oJob.JOBcnj > 0), IsRefTo)
                            Next i
                            oNEB.NEBListPY(oStm, ddvNr)
                            '-----------Inverto la lista
                            For i = 1 To NEBdimMax
                                ' Swaps -1 and 0 and leaves every other value unchanged. For
                                ' example, -1 becomes 0, 0 becomes -1 and 3 stays 3.
                                If oNEB.NEB(i) = -1 Then
                                    oNEB.NEB(i) = 0
                                ElseIf oNEB.NEB(i) = 0 Then
                                    oNEB.NEB(i) = -1
                                End If
                            Next
                            ' Without a Grp 1 fixed entity, every non-negative entry of the first
                            ' dimension's slice gains 2, so 0 becomes 2 while entries at -1 stay
                            ' negative.
                            If Not doEh(LayProps.blk) Then
                                For i = 1 To oNEB.NEBend(1)
                                    If oNEB.NEB(i) >= 0 Then oNEB.NEB(i) += 2
                                Next
                            End If
                            IsQDRfixedGrp = False

                            ' Same kind of scan as doEh, but for Grp 2, and skipped for a
                            ' referring block whose IsRefQdr \ 10 is 1. For example, 12 skips it
                            ' and 21 runs it.
                            If oStm.oLay.Block(LayProps.blk).IsRefTo = 0 OrElse oStm.oLay.Block(LayProps.blk).IsRefQdr \ 10 <> 1 Then
                                For k = 1 To oStm.oLay.EntsNr
                                    If oStm.oLay.Block(LayProps.blk).TotalBy And oStm.oLay.Block(LayProps.blk).TotalByDDe(k) = 0 Then Continue For
                                    If Not oStm.oLay.Ents(k).XParent And oStm.oLay.Ents(k).Grp = 2 And oStm.oLay.Block(LayProps.blk).FisDDe(k) > 0 Then IsQDRfixedGrp = True
                                Next k
                            End If
                            If Not IsQDRfixedGrp Then
                                '------------------------------
                                'tolgo da da to automatically zero suppress
                                j = oStm.oLay.Block(LayProps.blk).Bini + 1
                                ' A variable with tenMode above zero adjusts its last dimension;
                                ' any other variable adjusts its first.
                                If oStm.oDtb.DDv(ddvNr).tenMode > 0 Then
                                    ent1 = oStm.oDtb.DDv(ddvNr).Dims.nrd
                                Else
                                    ent1 = 1
                                End If
                                ' j / 100000 is a Double division. For example, Bini 4 gives j =
                                ' 5, and 5 / 100000 is added to each non-negative entry of the
                                ' chosen slice.
                                For i = oNEB.NEBini(ent1) + 1 To oNEB.NEBend(ent1)
                                    If oNEB.NEB(i) >= 0 Then oNEB.NEB(i) += j / 100000
                                Next
                            End If

                            If oStm.oLay.Block(LayProps.blk).AcrDDe > 0 Then
                                RGB_00.NSetEntsParkGet(oStm.oDtb, oStm.oLay)
                                SelectModule.SelNEXList(oStm, 2, 0)
                            End If

                            ' And binds tighter than Or. The block is computed when its data is
                            ' not empty for the block's VarianceMode, or when it is the job target
                            ' once doC is set.
                            If Not oStm.oDtb.DDv(ddvNr).IsEmpty(oStm.oLay.Block(LayProps.blk).VarianceMode) Or LayProps.blk = oStm.SessionDTB.oJob.JOBtargetBlk And doC Then
                                ' Any of these conditions runs the block inline on this thread.
                                ' These include year calculation, no MultiCore, a single block,
                                ' too many users, doM False, a protected variable, a job without
                                ' DataFlowMultiCore, a running beam and a referring block.
                                If IsYearCalcolated OrElse Not BoardSharedStructures.ServerSettings.Default.MultiCore OrElse oStm.oLay.BlockNr = 1 OrElse NetTask.oUsrList.Skip(0).Count() > TYPES_DB.DB10params.MultiThreadingUsersNrUpperLimit OrElse Not doM OrElse oStm.oDtb.DDv(ddvNr).prot <> 0 _
                                        OrElse (oStm.SessionDTB.oJob.JOBrunning AndAlso Not TYPES_DB.DB10params.DataFlowMultiCore) _
                                        OrElse oStm.BeamRunning OrElse oStm.oLay.Block(LayProps.blk).IsRefTo <> 0 Then

                                    ' With no event passed, NBlocchiDo runs to completion before
                                    ' the loop moves to the next block.
                                    Dim RGT As New Lay_Rga2.RGT(oStm, CType(Z_Users.Clone(LayProps), TYPES_Layout.LayPropsType), oNEB, doQj(LayProps.blk), doEh(LayProps.blk), IsQDRfixedGrp, doM, DdvCount, NetTask.CurrentTaskGuid, Z_Common.CurThreadString())
                                    RGT.NBlocchiDo(Nothing)
                                Else
                                    Dim myMRE As New AutoResetEvent(False)
                                    ' The RGT is built from the clone of LayProps and queued while
                                    ' holding SLK_LayProps. The event is added to EvtBlkList
                                    ' before queueing, so the join below always sees it.
                                    SyncLock oStm.SessionDTB.SLK_LayProps
                                        Dim RGT As New Lay_Rga2.RGT(oStm, CType(Z_Users.Clone(LayProps), TYPES_Layout.LayPropsType), oNEB, doQj(LayProps.blk), doEh(LayProps.blk), IsQDRfixedGrp, doM, DdvCount, NetTask.CurrentTaskGuid, Z_Common.CurThreadString())
                                        EvtBlkList.Add(myMRE)
                                        'The following line runs the RA on a thread from the ThreadPool:
                                        ThreadPool.QueueUserWorkItem(AddressOf RGT.NBlocchiDo, myMRE)
                                    End SyncLock
                                    If Not BoardSharedStructures.ServerSettings.Default.MultiCore OrElse Not doM OrElse oStm.oDtb.DDv(ddvNr).prot <> 0 Then myMRE.WaitOne() : myMRE.Dispose() : EvtBlkList.Remove(myMRE) : myMRE = Nothing
                                End If
                            End If
                            If oStm.oLay.Block(LayProps.blk).IsRefTo <> 0 Then
                                ' Runs after each referring block that went through SelectReferTo.
                                SelectModule.SelPush(oStm, "Keep", False, Nothing, Nothing, Nothing, Nothing)
                            End If

                        End If
                        ' Any nonzero LancioBreak stops the remaining blocks. Workers already
                        ' queued are still joined below.
                        If oStm.oLay.LancioBreak Then Exit For
                    End If
                Next LayProps.blk 'For
                ' Every pooled block must finish before rows are rebuilt or another pass starts.
                If EvtBlkList.Count > 0 Then Z_Common.WAIT_JOIN_HERE(EvtBlkList) : EvtBlkList.Clear()
                ' The loop repeats only after a pass that ran with MayBeEmpty set and doM False
                ' and without a break. Every other case leaves through FineNBlocchi.
                If LayProps.MayBeEmpty And Not doM And Not oStm.oLay.LancioBreak Then
                    If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                        '-----------------------------------------------------------
                        'vado a revisionare tutti i dati se appplico logica di Entrata per-CELL
                        'qd devo trovare le RIGHE di righe senza dati
                        'cioe le righe vuote di tutti qd entrano in modalita entry logiche per CELL
                        'cosi da puntare le righe fisiche.
                        If oStm.oLay.RowsShowAll Then
                            ' RowsShowAll keeps every row, so only the value arrays are resized,
                            ' to ThisRow rows.
                            If Not TryReDimValuesJ(oStm.oLay.ValuesN, oStm.oLay.ThisRow, oStm.oLay.ValuesCN, oStm.oLay, oStm.SessionDTB.oJob.JOBrunning) Then
                                oStm.oLay.LancioBreak = -1
                                Exit Sub
                            End If
                        Else
                            If BLK_00.HdnROWdoMay(oStm, True) = -1 Then
                                oStm.oLay.LancioBreak = -1
                                oStm.oLay.LancioBreakErrNr = Err.Number
                                Exit Sub
                            End If
                            If Not TryReDimValuesJ(oStm.oLay.ValuesN, oStm.oLay.ThisRow, oStm.oLay.ValuesCN, oStm.oLay, oStm.SessionDTB.oJob.JOBrunning) Then
                                oStm.oLay.LancioBreak = -1
                                Exit Sub
                            End If
                        End If

                        '------------
                        doM = True
                        ' The next pass runs with doM True over the rows just kept, with the down
                        ' and across lists cleared. A running job stops here instead.
                        LayProps.QdrDwn = Nothing
                        LayProps.QdrAcr = Nothing
                        LayProps.QdrDwnNr = 0
                        LayProps.QdrAcrNr = 0
                        If oStm.SessionDTB.oJob.JOBrunning Then GoTo FineNBlocchi
                    ElseIf appo1 = 1 Then
                        ' Moves the job to its second pass, which covers ROWmode 1 blocks and the
                        ' target block.
                        appo1 = 2
                        If oStm.SessionDTB.oJob.JOBcnjChanged Then
                            'SAVE CNJ
                            Dim auxCNJthread As New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj), False)
                            ' Saves the CNJ data changed by the first pass before the second pass
                            ' reads it.
                            auxCNJthread.BEngCNJsave()
                        End If
                    Else
                        ' The second job pass is done.
                        Exit While
                    End If
                Else
                    GoTo FineNBlocchi
                End If
            End While
            ' After the second job pass, the value arrays and ValuesRN follow ThisRow, and one
            ' BERs matrix is made for each Block from 0 to MAPSnr0.
            If appo1 = 2 Then
                If Not TryReDimValuesJ(oStm.oLay.ValuesN, oStm.oLay.ThisRow, oStm.oLay.ValuesCN, oStm.oLay, oStm.SessionDTB.oJob.JOBrunning) Then
                    oStm.oLay.LancioBreak = -1
                    Exit Sub
                End If
                oStm.oLay.ValuesRN = oStm.oLay.ThisRow
                ReDim oStm.SessionDTB.oJob.BERs(oStm.oDtb.MAPSnr0)
                Dim appoBer As Integer
                If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                    appoBer = oStm.oLay.BlockNr - 1
                Else
                    ' For example, three blocks with Bini 0 and Bend 5 give 3 * 4 - 1 = 11, so 12
                    ' columns; without JobAcrDDe, three blocks give 3 columns.
                    appoBer = oStm.oLay.BlockNr * (oStm.oLay.Block(1).Bend - oStm.oLay.Block(1).Bini - 1) - 1
                End If
                For Block = 0 To oStm.oDtb.MAPSnr0
                    ReDim oStm.SessionDTB.oJob.BERs(Block)(oStm.oLay.ValuesRN, appoBer)
                Next
            End If
FineNBlocchi:
            ' In a running job with no JOBcnj, rows from 2 to ValuesRN that have a positive Vrow
            ' are marked RowOk; rows 0 and 1 are left unchanged.
            If oStm.SessionDTB.oJob.JOBrunning And oStm.SessionDTB.oJob.JOBcnj = 0 Then
                j = 0
                j = oStm.oLay.ValuesRN
                For i = 2 To j
                    If oStm.oLay.ValuesROW(i).Vrow > 0 Then
                        oStm.oLay.ValuesROW(i).RowOk = 1
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any other failure is reported through LancioBreak and LancioBreakErrNr instead of
            ' being rethrown.
            oStm.oLay.LancioBreak = -1
            oStm.oLay.LancioBreakErrNr = Err.Number
        Finally
            ' Always runs, even after Exit Sub. Blocks still queued to pool threads finish first.
            ' It then undoes the forecast selection made with mode 1 at the start, and errors
            ' there are swallowed so the entity indexes for 1 to DDeNr are still rebuilt.
            If EvtBlkList.Count > 0 Then Z_Common.WAIT_JOIN_HERE(EvtBlkList)
            Try
                If oStm.oLay.WintOn > 0 Then SelectModule.A_Sel_Frcst_Do_A(oStm, 2)
            Catch exx As Exception
            End Try
            For i = 1 To oStm.oDtb.DDeNr
                BEng_DD.ENTindex(oStm, CShort(i))
            Next
        End Try
    End Sub
End Module
