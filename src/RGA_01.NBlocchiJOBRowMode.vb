' Builds the per-block entity selections of a job and reads or writes the cube data of each layout
' block, then runs forecast, consolidation and rules. It also decides the row mode of each block
' when a job runs on a conjunction, and merges dates into a single date or an interval.
' NBlocchiJOB moves LayProps.blk through the blocks as a shared cursor. ROWmodeAsk, ROWmodeAsk3,
' ROWmodeSet and RowModeTotalByDwn read the same cursor, and the Ask functions overwrite it, so
' calling them changes the current block. ROWmodeSet writes into LayProps.ROWmode, which
' ROWmodeAsk or ROWmodeAsk3 must size first. The SetValueDate overloads grow a value from Nothing
' to a Date and then to a BoardIntervalTime.
#Region "Imports"

Imports System.Threading
Imports BoardUtilities
Imports BoardSharedStructures.SharedVars
Imports BoardSharedStructures.TYPES_DB
Imports BoardSharedStructures.TYPES_Layout

#End Region

Partial Module RGA_01

    ''' <summary>
    ''' costruisce lo schema delle quality delle entita' richieste
    ''' </summary>
    Public Sub NBlocchiJOB(ByVal oStm As oStmTYPE, ByRef wWriteTarget As Boolean, ByVal HshH As Decimal, ByVal arr3 As UInteger())
        Dim i9DDe As Integer
        Dim i As Integer
        Dim w1Blk As Short
        Dim w9Blk As Short
        Dim wFree As Boolean
        Dim wDDv As Short

        Dim WaitForParallel As New List(Of System.Threading.AutoResetEvent)

        With oStm.oLay.LayProps

            .QdrDwnNr = 0

            Dim wIsTwinQdr As Boolean = False

            ' Write-target mode processes only the job's target block, with no value loading. Read
            ' mode first loads values and then walks every block from 1 to BlockNr.
            If wWriteTarget Then

                w1Blk = oStm.SessionDTB.oJob.JOBtargetBlk
                w9Blk = oStm.SessionDTB.oJob.JOBtargetBlk

            Else

                ' ****** Carica valori in SHMM ******************************************
                LancioTipo6ask(oStm)
                ' A failed resize of the value arrays sets LancioBreak to -1 as the abort signal
                ' and returns before any block is touched.
                If Not TryReDimValuesJ(oStm.oLay.ValuesN, oStm.oLay.ValuesN._Rows, oStm.oLay.ValuesCN, oStm.oLay, True) Then
                    oStm.oLay.LancioBreak = -1
                    Exit Sub
                End If
                w1Blk = 1

                w9Blk = oStm.oLay.BlockNr
                If w9Blk = 1 Then
                    wIsTwinQdr = oStm.oLay.Block(1).RuleIdx
                End If

                If oStm.oLay.ContainsTwinQDR Then
                    LancioTwinQDR(oStm)
                End If

                LancioTipo6(oStm, False, False)
            End If

            Dim bReadExtralev As Boolean = False

            ' Looks for any block on a year-time cube that has a pyear setting or a block
            ' function; one hit is enough. Exceptions are swallowed and keep whatever was found so
            ' far. A True result loads the year entity code dictionary once, before the block
            ' loop.
            Try
                For i = 1 To oStm.oLay.BlockNr
                    wDDv = oStm.oLay.Block(i).DDv
                    If wDDv > 0 AndAlso oStm.oDtb.DDv(wDDv).time = DimTimeDef.year Then
                        If oStm.oLay.Block(i).pyear <> Lay_Pyear.None OrElse oStm.oLay.Block(i).BlockFunction Then
                            bReadExtralev = True
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try

            If bReadExtralev Then
                oStm.oDtb.ENT(DimTimeDef.year).BLoadCodeDic(oStm)
            End If

            ' .blk is LayProps.blk, the shared cursor that called routines such as AutoNB and
            ' SelectReferTo read to know the current block.
            .blk = w1Blk

            While .blk <= w9Blk

                ' Twin-QDR blocks are always skipped. The job target block is skipped unless
                ' wWriteTarget or wIsTwinQdr is set. Example: reading with target block 3 and four
                ' blocks, only blocks 1, 2 and 4 are processed.
                If Not oStm.oLay.Block(.blk).IsTwinQDR AndAlso (Not (.blk = oStm.SessionDTB.oJob.JOBtargetBlk) Or wWriteTarget Or wIsTwinQdr) Then

                    Try

                        .QdrDwnNr = 0

                        wDDv = oStm.oLay.Block(.blk).DDv

                        If wDDv > 0 Then

                            .h_FLD_NR = oStm.oDtb.DDv(wDDv).h_FLD_NR
                            AutoNB(oStm, oStm.oLay.LayProps)

                            If oStm.oLay.Block(.blk).IsRefTo Then
                                SelectReferTo(oStm, .blk)
                            End If

                            If oStm.oLay.Block(.blk).AcrDDe > 0 Then
                                RGB_00.NSetEntsBlockAcrDDe(oStm.oDtb, oStm.oLay, oStm.SessionDTB, .blk)
                                SelNEXList(oStm, 2, 0)
                            End If

                            ' Gives each dimension of the cube a contiguous slice of NEB between
                            ' NEBini and NEBend, sized by that dimension's xMax. Example: xMax 5
                            ' and 3 give slices 0–5 and 5–8, and NEB is sized to index 8.
                            Dim kLavPre As New Lay_Rga3.NEBtype
                            Dim kObjPre(oStm.oDtb.MAPSnr0) As Object
                            Dim i8 As Integer = 0
                            For i9DDe = 1 To oStm.oDtb.DDv(wDDv).Dims.nrd
                                kLavPre.NEBini(i9DDe) = i8
                                i8 += oStm.oDtb.DDe(oStm.oDtb.DDv(wDDv).Dims.DDe(i9DDe)).xMax
                                kLavPre.NEBend(i9DDe) = i8
                            Next
                            ReDim kLavPre.NEB(i8)

                            ' Extra arrays exist only while a job runs. Normal mode gets NEJ, plus
                            ' NEDj when NEDjMax is positive. Conjunction ten mode gets one
                            ' NEDj_Ten row per map, and NEDjMax_Ten is created lazily with
                            ' MAPSnr0+1 entries.
                            If oStm.SessionDTB.oJob.JOBrunning Then
                                If Not oStm.SessionDTB.oJob.JOBcnjTenMode Then
                                    ReDim kLavPre.NEJ(i8)
                                    If oStm.oLay.NEDjMax > 0 Then
                                        ReDim kLavPre.NEDj(oStm.oLay.NEDjMax)
                                    End If
                                Else
                                    If IsNothing(oStm.oLay.NEDjMax_Ten) Then
                                        ReDim oStm.oLay.NEDjMax_Ten(oStm.oDtb.MAPSnr0)
                                    End If
                                    ReDim kLavPre.NEJ_Ten(i8)
                                    ReDim kLavPre.NEDj_Ten(oStm.oDtb.MAPSnr0)
                                    For iMap As Short = 0 To oStm.oDtb.MAPSnr0
                                        If oStm.oLay.NEDjMax_Ten(iMap) > 0 Then
                                            ReDim kLavPre.NEDj_Ten(iMap)(oStm.oLay.NEDjMax_Ten(iMap))
                                        End If
                                    Next iMap
                                End If
                            End If
                            Dim w1Sta As Boolean = False     '.. (normal mode)
                            For i9DDe = 1 To oStm.oDtb.DDv(wDDv).Dims.nrd
                                ' Each dimension's slice is filled in turn. Then NEBListPY adds
                                ' the year-related selection for this cube.
                                kLavPre.NEBList(oStm, i9DDe, False, w1Sta)
                            Next

                            kLavPre.NEBListPY(oStm, wDDv)

                            ' Swaps the marker values -1 and 0 in slots 1 to i8 and leaves every
                            ' other value unchanged; slot 0 is not visited.
                            For I = 1 To i8
                                If kLavPre.NEB(I) = -1 Then
                                    kLavPre.NEB(I) = 0
                                ElseIf kLavPre.NEB(I) = 0 Then
                                    kLavPre.NEB(I) = -1
                                End If
                            Next

                            ' Without a job AcrDDe, each non-negative entry of the first
                            ' dimension's slice gets a small fraction derived from the block's
                            ' Bini. Example: Bini 4 gives wPrt 5, so the entry grows by 5/100000.
                            If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                                Dim wPrt As Integer = oStm.oLay.Block(.blk).Bini + 1
                                For I = 1 To kLavPre.NEBend(1)
                                    If kLavPre.NEB(I) >= 0 Then
                                        kLavPre.NEB(I) = kLavPre.NEB(I) + (wPrt / 100000)
                                    End If
                                Next
                            End If

                            ' In write mode, forecast and rules selections run first with mode 2.
                            ' An unprotected cube is then written per map (ten mode) or through
                            ' NBuf_JWR_STD. A protected cube goes to RGT.RdbScanDF on a clone of
                            ' LayProps instead.
                            If wWriteTarget Then
                                If oStm.oLay.WintOn > 0 Then
                                    SelectModule.A_Sel_Frcst_Do_A(oStm, 2)
                                End If

                                If oStm.oLay.RuleDDe > 0 Then
                                    SelectModule.A_Sel_Rules_Do_A(oStm, 2)
                                End If

                                If oStm.oDtb.DDv(wDDv).prot = 0 Then

                                    If oStm.oDtb.DDv(wDDv).tenMode Then

                                        'parallelize TEN execution
                                        With oStm.oDtb.DDv(wDDv)

                                            Dim tasks(oStm.oDtb.MAPSnr0) As Threading.Tasks.Task

                                            ' Every map worker is renewed with this block's
                                            ' selection and arr3 before any task starts, so no
                                            ' task sees another worker half set up.
                                            For wiMap As Short = 0 To .BAR5TEN.MAPSnr0

                                                oStm.SessionDTB.oJob.tenRGA(wiMap).ReNew(oStm, oStm.oDtb.DDv(wDDv), wiMap, oStm.SessionDTB.oJob.JOBtargetBlk, kLavPre, oStm.oLay, wiMap, oStm.oDtb.MAPSnr, oStm.oLay.LayProps, False)
                                                oStm.SessionDTB.oJob.tenRGA(wiMap).arr3 = arr3

                                            Next wiMap

                                            ' With ThreadsOneByOne, each task is awaited before
                                            ' the next one starts. Otherwise all tasks start, and
                                            ' WaitAll joins them before the next block.
                                            For wiMap As Short = 0 To .BAR5TEN.MAPSnr0
                                                tasks(wiMap) = oStm.SessionDTB.oJob.tenRGA(wiMap).ExecJWR
                                                If ThreadsOneByOne Then
                                                    tasks(wiMap).Wait()
                                                End If
                                            Next

                                            If Not ThreadsOneByOne Then
                                                Threading.Tasks.Task.WaitAll(tasks)
                                            End If

                                        End With

                                    Else

                                        NBuf_JWR_STD(oStm, wDDv, kLavPre, HshH)

                                    End If


                                Else

                                    Dim oFil As New Lay_Rga2.RGT(oStm, Z_Users.Clone(oStm.oLay.LayProps), kLavPre, wDDv, False, False, False, 0, Nothing, Nothing)
                                    oFil.SQLclear = False
                                    oFil.RdbScanDF(oStm, wDDv)

                                End If

                            Else

                                ' Reading happens only for a non-empty cube. In ten mode, each map
                                ' worker first receives kLavPre as BlkNEB, along with arr3.
                                If Not oStm.oDtb.DDv(wDDv).IsEmpty(False) Then

                                    If oStm.oDtb.DDv(wDDv).tenMode Then

                                        For iMap As Short = 0 To oStm.oDtb.DDv(wDDv).BAR5TEN.MAPSnr0
                                            oStm.SessionDTB.oJob.tenRGA(iMap).BlkNEB = kLavPre
                                            oStm.SessionDTB.oJob.tenRGA(iMap).arr3 = arr3
                                        Next
                                    End If

                                    Dim wParallel As Boolean = False
                                    If DB10params.DataFlowMultiCore AndAlso Not bReadExtralev AndAlso wParallel Then
                                        Dim wEvent As New System.Threading.AutoResetEvent(False)
                                        SyncLock oStm.SessionDTB.SLK_LayProps
                                            Dim oRga As New Lay_Rga2.RGT(oStm, Z_Users.Clone(oStm.oLay.LayProps), kLavPre, wDDv, wFree, False, False, 0, NetTask.CurrentTaskGuid, Z_Common.CurThreadString())
                                            WaitForParallel.Add(wEvent)
                                            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf oRga.NBlocchiJOBdo, wEvent)
                                        End SyncLock
                                        If Not BoardSharedStructures.ServerSettings.Default.MultiCore Or oStm.oDtb.DDv(wDDv).prot <> 0 Then
                                            wEvent.WaitOne()
                                            wEvent.Dispose()
                                            WaitForParallel.Remove(wEvent)
                                            wEvent = Nothing
                                        End If
                                    Else
                                        ' The reader works on a clone of LayProps. It is built and
                                        ' run synchronously inside the SLK_LayProps lock, so other
                                        ' users of that lock wait until this block's data is read.
                                        SyncLock oStm.SessionDTB.SLK_LayProps
                                            Dim oRga As New Lay_Rga2.RGT(oStm, Z_Users.Clone(oStm.oLay.LayProps), kLavPre, wDDv, wFree, False, False, 0, NetTask.CurrentTaskGuid, Z_Common.CurThreadString())
                                            oRga.NBlocchiJOBdo(Nothing)
                                        End SyncLock
                                    End If

                                End If


                            End If

                            ' After a reference block, the current selection is pushed under
                            ' "JobKeepTen" in conjunction ten mode, or "JobKeep" otherwise.
                            If oStm.oLay.Block(.blk).IsRefTo Then
                                If oStm.SessionDTB.oJob.JOBcnjTenMode Then
                                    SelPush(oStm, "JobKeepTen", False, Nothing, Nothing, Nothing, Nothing)
                                Else
                                    SelPush(oStm, "JobKeep", False, Nothing, Nothing, Nothing, Nothing)
                                End If
                            End If

                            If oStm.oLay.Block(.blk).AcrDDe > 0 Then
                                RGB_00.NSetEntsParkGet(oStm.oDtb, oStm.oLay)
                                SelNEXList(oStm, 2, 0)
                            End If

                        End If

                    Catch ex As Exception
                        ' The entities set for AcrDDe are restored as after a read.
                        If oStm.oLay.Block(.blk).AcrDDe > 0 Then
                            RGB_00.NSetEntsParkGet(oStm.oDtb, oStm.oLay)
                            SelNEXList(oStm, 2, 0)
                        End If
                    End Try

                End If

                .blk += 1

            End While

            ' Joins every event still held in WaitForParallel, so the post-processing below sees
            ' finished reads.
            WAIT_JOIN_HERE(WaitForParallel)

            Try

                ' Post-processing depends on the target cube's tenMode. Non-ten runs the forecast
                ' (read mode only), the consolidation, and rules when RuleDat is set. Ten passes
                ' True to Frcst_Do, skips consolidation, and runs rules only in read mode. Any
                ' exception here is swallowed.
                If oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).tenMode = False Then

                    If oStm.oLay.WintOn > 0 And wWriteTarget = False Then
                        Lay_Fct.Frcst_Do(oStm, 1, False)
                    End If

                    ConsolidationCube(oStm)

                    If oStm.oLay.RuleDDe > 0 And oStm.oLay.RuleDat = True Then
                        ExecRules(oStm, 1, "V", False)
                    End If

                Else

                    If oStm.oLay.WintOn > 0 And wWriteTarget = False Then
                        Lay_Fct.Frcst_Do(oStm, 1, True)
                    End If

                    If (wWriteTarget = False AndAlso oStm.oLay.RuleDDe > 0) And oStm.oLay.RuleDat = True Then
                        ExecRules(oStm, 1, "V", False)
                    End If

                End If

            Catch ex As Exception

            End Try

        End With

    End Sub

    ''' <summary>
    ''' Returns 0 when no job is running on a conjunction. It returns 1 when at least one eligible
    ''' block ends up forwarder or forwarderFiltered on a cube that has a conjunction. It returns 2
    ''' otherwise, after clearing JOBcnj and setting every block's mode to _none. In every nonzero
    ''' case, LayProps.blk is left at BlockNr+1.
    ''' </summary>
    Public Function ROWmodeAsk(ByVal oStm As oStmTYPE) As Short
        Dim w1Sta As Boolean
        Dim wDDv As Short
        Dim wRet As Short = 0

        If oStm.SessionDTB.oJob.JOBrunning And oStm.SessionDTB.oJob.JOBcnj > 0 Then
            ' Sized BlockNr+1, so index 0 is unused. Blocks that are not evaluated (the target,
            ' non-normal blocks, blocks without a cube) keep 0.
            oStm.oLay.LayProps.ROWmode = New Short(oStm.oLay.BlockNr) {}
            w1Sta = False
            With oStm.oLay
                For oStm.oLay.LayProps.blk = 1 To .BlockNr
                    ' Only normal blocks with a cube, other than the job target, get a mode.
                    ' ROWmodeSet reads the current block from the loop variable LayProps.blk.
                    If Not (oStm.oLay.LayProps.blk = oStm.SessionDTB.oJob.JOBtargetBlk) And .Block(oStm.oLay.LayProps.blk).tipo = LAYOUT_blockTipo.BTP_NORMAL AndAlso .Block(oStm.oLay.LayProps.blk).DDv > 0 Then
                        wDDv = .Block(oStm.oLay.LayProps.blk).DDv
                        ROWmodeSet(oStm, wDDv)
                        If (oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.forwarder Or oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.forwarderFiltered) AndAlso oStm.oDtb.DDv(.Block(oStm.oLay.LayProps.blk).DDv).CNJ > 0 Then
                            w1Sta = True
                        End If
                    End If
                Next
                wRet = 1
                If Not w1Sta Then
                    wRet = 2
                    oStm.SessionDTB.oJob.JOBcnj = 0
                    For oStm.oLay.LayProps.blk = 1 To .BlockNr
                        oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode._none
                    Next
                End If
            End With
        End If
        Return wRet

    End Function

    ''' <summary>
    ''' Returns True as soon as one eligible block comes out fullReadAll. The loop stops there,
    ''' leaving LayProps.blk on that block and later entries at 0. It returns False when no job
    ''' conjunction is running.
    ''' </summary>
    Public Function ROWmodeAsk3(ByVal oStm As oStmTYPE) As Boolean
        Dim w1Sta As Boolean = False
        Dim wDDv As Short

        If oStm.SessionDTB.oJob.JOBrunning And oStm.SessionDTB.oJob.JOBcnj > 0 Then
            oStm.oLay.LayProps.ROWmode = New Short(oStm.oLay.BlockNr) {}
            With oStm.oLay
                For oStm.oLay.LayProps.blk = 1 To .BlockNr
                    If Not (oStm.oLay.LayProps.blk = oStm.SessionDTB.oJob.JOBtargetBlk) And .Block(oStm.oLay.LayProps.blk).tipo = LAYOUT_blockTipo.BTP_NORMAL AndAlso .Block(oStm.oLay.LayProps.blk).DDv > 0 Then
                        wDDv = .Block(oStm.oLay.LayProps.blk).DDv
                        ROWmodeSet(oStm, wDDv)
                        If oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.fullReadAll Then
                            w1Sta = True
                            Exit For
                        End If
                    End If
                Next
            End With
        End If
        Return w1Sta

    End Function

    ''' <summary>
    ''' The checks run in a fixed order, and the first match decides. A protected cube gives _none.
    ''' TotalBy with a matching down entity gives fullReadAll. A reference block whose IsRefQdr ends
    ''' in 1 on a conjunction cube gives fullReadAll. No conjunction gives fullReadAll. The job's
    ''' own conjunction gives forwarder, or fullReadAll for arrByte use. Otherwise the dimension
    ''' match decides. Every fullReadAll also sets JarrByteNeeded.
    ''' </summary>
    Public Sub ROWmodeSet(ByVal oStm As oStmTYPE, ByRef wDDv As Short)
        Dim w1Sta As Boolean
        Dim i As Integer
        Dim k As Short
        Dim j As Short
        Dim i3 As Short

        ' JOBcnj and wDDv are numbers tested as Booleans, so any nonzero value passes; zero leaves
        ' the mode untouched.
        If oStm.SessionDTB.oJob.JOBcnj Then
            If wDDv Then
                If oStm.oDtb.DDv(wDDv).prot Then   'Client fa richieste e non vede i dati riservati
                    oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode._none
                    Exit Sub
                End If
                If oStm.oLay.Block(oStm.oLay.LayProps.blk).TotalBy AndAlso RowModeTotalByDwn(oStm, wDDv) Then
                    oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.fullReadAll
                    oStm.oLay.LayProps.JarrByteNeeded = True
                    Exit Sub
                End If

                If oStm.oDtb.DDv(wDDv).CNJ > 0 AndAlso oStm.oLay.Block(oStm.oLay.LayProps.blk).IsRefTo AndAlso oStm.oLay.Block(oStm.oLay.LayProps.blk).IsRefQdr Mod 10 = 1 Then
                    oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.fullReadAll
                    oStm.oLay.LayProps.JarrByteNeeded = True
                    Exit Sub
                End If

                Dim wCnjDDv As Short = oStm.oDtb.DDv(wDDv).CNJ
                If wCnjDDv = 0 Then
                    oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.fullReadAll
                    oStm.oLay.LayProps.JarrByteNeeded = True
                    Exit Sub
                ElseIf wCnjDDv = oStm.SessionDTB.oJob.JOBcnj Then
                    If oStm.oLay.Block(oStm.oLay.LayProps.blk).UseIt = LAY_useIt.arrByte Then
                        oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.fullReadAll
                        oStm.oLay.LayProps.JarrByteNeeded = True
                        Exit Sub
                    End If
                    oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.forwarder
                    Exit Sub
                End If

                ' Each dimension of the job conjunction must match some dimension of the cube's
                ' conjunction, either directly or through a DDr row with the cube's dimension as
                ' idxl and the job's as idxm. Example: job (A,B) and cube (A,C) with a row idxl=C,
                ' idxm=B give forwarderFiltered; without that row, fullReadAll.
                i3 = oStm.oDtb.DDv(wDDv).CNJ

                For i = 1 To oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.nrd
                    w1Sta = False
                    For k = 1 To oStm.oDtb.DDj(i3).Dims.nrd
                        If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(i) = oStm.oDtb.DDj(i3).Dims.dmh(k) Then
                            w1Sta = True
                        Else
                            For j = 1 To oStm.oDtb.DDrNr
                                If oStm.oDtb.DDr(j).idxl = oStm.oDtb.DDj(i3).Dims.dmh(k) And _
                                oStm.oDtb.DDr(j).idxm = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(i) Then
                                    w1Sta = True
                                    Exit For
                                End If
                            Next
                        End If
                        If w1Sta Then Exit For
                    Next
                    ' The first job dimension without a match ends the search with w1Sta False. A
                    ' job conjunction with no dimensions also leaves w1Sta False and gives
                    ' fullReadAll.
                    If Not w1Sta Then Exit For
                Next
                If w1Sta Then
                    oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.forwarderFiltered
                Else
                    oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = ROWmode.fullReadAll
                    oStm.oLay.LayProps.JarrByteNeeded = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True when any entity index listed in the block's TotalByLst equals the idx of a down
    ''' entity, or is reached from one through a DDr row. In that row the down entity is idxl and
    ''' the listed index is idxm. Without a running job, a cube, TotalBy or a list, the function
    ''' ends without Return and yields False.
    ''' </summary>
    Public Function RowModeTotalByDwn(ByVal oStm As oStmTYPE, ByRef wDDv As Short) As Boolean
        Dim k As Short
        Dim i As Short
        Dim j As Short
        Dim r As Short
        Dim w As String
        Dim w1Sta As Boolean = False
        If oStm.SessionDTB.oJob.JOBrunning Then
            If wDDv Then
                If oStm.oLay.Block(oStm.oLay.LayProps.blk).TotalBy Then
                    If Not IsNothing(oStm.oLay.Block(oStm.oLay.LayProps.blk).TotalByLst) Then
                        w = oStm.oLay.Block(oStm.oLay.LayProps.blk).TotalByLst
                        ' The list holds fixed 7-character numeric fields, and trailing characters
                        ' beyond a multiple of 7 are ignored. Example: a 15-character list gives k
                        ' = 2. A list shorter than 7 gives 0 and the result is False.
                        k = Len(w) \ 7
                        Dim idx As Integer
                        If k Then
                            For i = 1 To k
                                ' CInt raises an exception when a field is not numeric; nothing
                                ' here catches it.
                                idx = CInt(Mid(w, ((i - 1) * 7) + 1, 7))
                                For j = 1 To oStm.oLay.EntsDwnNr
                                    If oStm.oLay.Ents(j).idx = idx Then
                                        w1Sta = True
                                        GoTo fine
                                    Else
                                        For r = 1 To oStm.oDtb.DDrNr
                                            If oStm.oLay.Ents(j).idx = oStm.oDtb.DDr(r).idxl And idx = oStm.oDtb.DDr(r).idxm Then
                                                w1Sta = True
                                                GoTo fine
                                            End If
                                        Next
                                    End If
                                Next
                            Next
                        End If
' Reached either by falling out of the loops with False or by the GoTo on the first match with
' True.
fine:
                        Return w1Sta
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Merges both ends of the interval into hValue, so the result covers the earlier value and the
    ''' whole interval.
    ''' </summary>
    Public Sub SetValueDate(ByRef hValue As Object, ByVal hDate As BoardIntervalTime)
        SetValueDate(hValue, hDate.First.Value)
        SetValueDate(hValue, hDate.Last.Value)
    End Sub

    ''' <summary>
    ''' A default Date compares equal to Nothing and is ignored. Nothing becomes the date itself. A
    ''' different Date becomes an interval ordered from the smaller date to the larger one. An
    ''' interval is widened only when the date falls outside it. Example: day 5 plus day 2 gives
    ''' 2–5, and then day 9 gives 2–9. Any other type of hValue is left unchanged.
    ''' </summary>
    Public Sub SetValueDate(ByRef hValue As Object, ByVal hDate As Date)
        If hDate <> Nothing Then
            If IsNothing(hValue) Then
                hValue = hDate
                Exit Sub
            End If
            If TypeOf hValue Is Date Then
                If hValue <> hDate Then
                    Dim hit = New BoardIntervalTime
                    If hValue < hDate Then
                        hit.First = hValue
                        hit.Last = hDate
                    Else
                        hit.First = hDate
                        hit.Last = hValue
                    End If
                    hValue = hit
                End If
            ElseIf TypeOf hValue Is BoardIntervalTime Then
                ' The widened interval is assigned back to hValue only when an end actually moves;
                ' a date inside the range leaves hValue as it was.
                Dim hit = DirectCast(hValue, BoardIntervalTime)
                If hDate < hit.First Then
                    hit.First = hDate
                    hValue = hit
                ElseIf hDate > hit.Last Then
                    hit.Last = hDate
                    hValue = hit
                End If
            End If
        End If
    End Sub


End Module
