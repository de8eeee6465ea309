' Runs the clear, summarize and data-flow jobs that write into DDv cubes, and all of them share
' working state through oStm.SessionDTB.oJob and the layout oStm.oLay. The clear routines either
' delete a cube's files and reinitialize its pages or remove selected time periods. When the
' session selection is partial, VRBclearSelectedRange builds a one-block layout and clears through
' JOBlancioCLR instead. JOBdoSum builds a two-block layout and calls JOBlancioSUM once for each
' same-named DDv version, while the three JOBlancioFLW routines pick an FLWmodeEnum mode and jump
' back to the JOBlancioFLWstart label with a slower mode whenever a check fails. Every launcher
' first calls JOBentsSet to fix the target block, target DDv, rule flags and aggregation
' dimension, and each one ends in a Finally that zeroes the target fields, clears JOBrunning and
' copies JOBcnjChanged into the caller's DbChanged.
Imports System.IO
Imports System.Collections.Generic
Imports BoardKeyFileController
Imports BoardSharedStructures
Imports BoardUtilities
Imports Microsoft.AnalysisServices.AdomdClient

Module JOB_00

    ''' <summary>
    ''' Block property names with no explicit values, so they count up from 0 in declaration order:
    ''' Tipo1 is 0, IsEmpty is 2 and IsTwinQDR is 14. Reordering the members changes every value.
    ''' </summary>
    Private Enum JobBlkPropsEnum
        Tipo1
        Tipo6
        IsEmpty
        DimsEqual
        DimsRelated
        DimsMissing
        IsReferTo
        IsTotalby
        ByTEMPO
        RULEbyRow
        RULEbyCol
        Virtualized
        CalcEX
        IsCONSTANT
        IsTwinQDR
    End Enum

    ''' <summary>
    ''' Data-flow strategies chosen by the JOBlancioFLW routines. When NBlocchi raises LancioBreak,
    ''' a run steps down from LargeMatrix to SmallMatrix and then to CellBased. JOIN is used only by
    ''' the join shortcut. The name of the final value, taken through ToString, becomes part of the
    ''' data-flow log text, so renaming a member changes the log.
    ''' </summary>
    Public Enum FLWmodeEnum As Byte
        HBMP = 0
        Pattern = 1
        LargeMatrix = 2
        SmallMatrix = 3
        CellBased = 4
        JOIN = 5
    End Enum

    ''' <summary>
    ''' Wipes every version of the cube named wNam: its .bm files on disk, the variance pages of the
    ''' biggest version, and the BAR5 store of each version. Unprotected versions are reinitialized
    ''' inline. Protected ones are cleared by an RdbMain work item on the thread pool, and all
    ''' queued items are joined before DD_Reset runs. With ReLoadDD False, rifare reports whether
    ''' ResetConjointDltDfn returned nonzero and so forced the reset.
    ''' </summary>
    Public Sub VRBclearEntirely(oStm As COMMON_TYPES_NET.oStmType, ByRef wNam As String, ByRef ReLoadDD As Boolean, Optional ByRef rifare As Boolean = False)
        Dim ii As Short
        ' Holds one event for each queued protected-cube clear. Handles already awaited in
        ' single-core mode are removed, so WAIT_JOIN_HERE only waits on items that are still
        ' running.
        Dim JoinHandles As New List(Of Threading.AutoResetEvent)
        Dim DDvIdx As Integer
        Dim oDDv As TYPES_DB.DDvType

        Try
            ' Deletes matching files in the database root folder. Any failure here or in the Map
            ' folder loop is swallowed by the outer Try, so the in-memory reset below still runs.
            FileKill(oStm.oDtb.pathDbNam & wNam & "*.bm*")

            ' A missing Map folder makes EnumerateFiles throw. This inner Catch ends the folder
            ' loop at that point but does not stop the page reset further down.
            Try
                ' Map folders are indexed from 0 to MAPSnr0 and named with five digits, so ii = 3
                ' gives Map00003.
                For ii = 0 To oStm.oDtb.MAPSnr0
                    Dim oDirInfo As New DirectoryInfo(Path.Combine(oStm.oDtb.pathDbNam, "Map" & ii.ToString("00000")))

                    ' A three-character extension pattern such as *.bmD also matches extensions
                    ' that merely begin with bmD. The EndsWith test therefore limits deletion to
                    ' names that end in an uppercase D, and the H pass below does the same for H.
                    For Each fd In oDirInfo.EnumerateFiles(wNam & "*.bmD")
                        If fd.Name.EndsWith("D") Then fd.Delete()
                    Next

                    For Each fd In oDirInfo.EnumerateFiles(wNam & "*.bmH")
                        If fd.Name.EndsWith("H") Then fd.Delete()
                    Next
                Next

            Catch ex1 As Exception
            End Try

        Catch ex As Exception
        End Try

        ' The variance reset works only on the biggest version of the name; the later loop visits
        ' every version.
        DDvIdx = GetBiggestDDvByNam(oStm.oDtb, wNam)
        oDDv = oStm.oDtb.DDv(DDvIdx)

        'Inizializzazione variabile di destinazione
        If oDDv.tenMode > 0 AndAlso oDDv.tenVarianceList.Count > 0 Then
            ' Runs only for cubes with tenMode above 0 and at least one variance mode.
            ' AddictablePeriods variance is zeroed first, then every stored page gets a freshly
            ' constructed variance page.
            If oDDv.tenVarianceList.Contains(VarianceModeEnum.AddictablePeriods) Then
                oDDv.BAR5TEN.VarZerator(VarianceModeEnum.AddictablePeriods)
            End If

            For iMap0 As Short = 0 To oStm.oDtb.MAPSnr0
                ' The keys are copied into dkl so the loop walks a snapshot rather than the live
                ' tenDICS dictionary while pages are written back.
                Dim dkl As New List(Of UInteger())
                dkl.AddRange(oDDv.BAR5TEN.tenDICS(iMap0).Keys)

                For Each keyDest As UInteger() In dkl
                    Dim iRecDest As UInteger = oDDv.BAR5TEN.tenDICS(iMap0)(keyDest)

                    ' typ 1 uses the S page type and typ 2 or 4 uses the D type. Any other typ
                    ' leaves the variance pages untouched.
                    Select Case oDDv.typ
                        Case 1
                            ' Reads the master-base page at this record and writes a new default S
                            ' page as the variance for the same key; the D branch below does the
                            ' same with D pages.
                            Dim pDest As Z_Test.BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, iRecDest, VarianceModeEnum.MasterBase)

                            oDDv.BAR5TEN.PageSet_S_VAR(iMap0, pDest, New Z_Test.BAR5TENpageTypeS, keyDest)

                        Case 2, 4
                            Dim pDest As Z_Test.BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, iRecDest, VarianceModeEnum.MasterBase)

                            oDDv.BAR5TEN.PageSet_D_VAR(iMap0, pDest, New Z_Test.BAR5TENpageTypeD, keyDest)

                    End Select

                Next
            Next
        End If

        ' Every DDv slot named wNam is visited, and each one is handled while holding that slot's
        ' SLK_DDV2 lock.
        For ii = 1 To oStm.oDtb.DDvNr
            If oStm.oDtb.DDv(ii).nam = wNam Then
                SyncLock oStm.oDtb.DDv(ii).SLK_DDV2
                    ' prot = 0 versions are reinitialized inline. Protected versions need an RGT
                    ' whose RdbMain is set up with SQLclear and VrbTotal = -7 and then queued to
                    ' the thread pool.
                    If oStm.oDtb.DDv(ii).prot = 0 Then
                        oStm.oDtb.DDv(ii).InitializeBAR5(oStm, True, True, False, False, -1, True)
                    Else
                        Dim Handle_VrbCallReady As New Threading.AutoResetEvent(False)
                        Dim RGa As Lay_Rga2.RGT

                        ' The RGT is built and queued while SLK_LayProps is held, and its handle
                        ' joins JoinHandles before the work item is queued.
                        SyncLock oStm.SessionDTB.SLK_LayProps
                            RGa = New Lay_Rga2.RGT(oStm, New TYPES_Layout.LayPropsType, New Lay_Rga3.NEBtype, ii, False, False, False, 0, Nothing, Nothing)
                            RGa.SQLclear = True
                            RGa.VrbTotal = -7
                            JoinHandles.Add(Handle_VrbCallReady)

                            ' The handle is passed as the work item's state. Both the single-core
                            ' wait below and WAIT_JOIN_HERE depend on the work item setting it; if
                            ' it is never set, they block.
                            Threading.ThreadPool.QueueUserWorkItem(AddressOf RGa.RdbMain, Handle_VrbCallReady)

                        End SyncLock
                        ' Without MultiCore, each protected clear is awaited before the next
                        ' version is visited, so the clears run one after another. The handle is
                        ' then disposed and removed from JoinHandles so the final join never
                        ' touches it. With MultiCore, all protected clears run in parallel until
                        ' the join.
                        If Not ServerSettings.Default.MultiCore Then
                            Handle_VrbCallReady.WaitOne()
                            Handle_VrbCallReady.Dispose()
                            JoinHandles.Remove(Handle_VrbCallReady)
                            Handle_VrbCallReady = Nothing
                        End If

                    End If

                End SyncLock
            End If
        Next
        ' Blocks until every handle still in the list has been signalled, so DD_Reset never runs
        ' while a protected version is still being cleared.
        Call WAIT_JOIN_HERE(JoinHandles)

        ' With ReLoadDD False, the DD is reset only when ResetConjointDltDfn returns nonzero, and
        ' rifare reports that. With ReLoadDD True, DD_Reset always runs, with True as its third
        ' argument.
        If Not ReLoadDD Then
            rifare = False
            rifare = (ResetConjointDltDfn(oStm) <> 0)

            If rifare Then
                Call DD_Reset(oStm, False, False, False, False, False, Nothing)
            End If
        Else
            Call DD_Reset(oStm, False, True, False, False, False, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' this_iMap0 = -1 means every map. In that case the whole clear runs under the cube's SLK_DDV2
    ''' lock and the period list is not passed on. For a single map no lock is taken here and
    ''' KLM_TimePeriodsToClear is forwarded.
    ''' </summary>
    Public Sub VRBclearBasedOnTPkey(oStm As COMMON_TYPES_NET.oStmType, oDDv As TYPES_DB.DDvType, KLM_Downloading As Boolean, this_iMap0 As Short, Optional KLM_TimePeriodsToClear As KeyValuePair(Of Short, List(Of Integer)) = Nothing)
        If this_iMap0 = -1 Then
            SyncLock oDDv.SLK_DDV2
                VRBclearBasedOnTPkeyDo(oStm, oDDv, KLM_Downloading, this_iMap0)
            End SyncLock
        Else
            VRBclearBasedOnTPkeyDo(oStm, oDDv, KLM_Downloading, this_iMap0, KLM_TimePeriodsToClear)
        End If
    End Sub

    ''' <summary>
    ''' Loads the BAR5 store, reverting to master when tenMode is 0. Small single-dimension cubes
    ''' are then cleared through a layout job; all other cubes have their selected time periods
    ''' removed in the way their engine type requires.
    ''' </summary>
    Private Sub VRBclearBasedOnTPkeyDo(oStm As COMMON_TYPES_NET.oStmType, oDDv As TYPES_DB.DDvType, KLM_Downloading As Boolean, this_iMap0 As Short, Optional KLM_TimePeriodsToClear As KeyValuePair(Of Short, List(Of Integer)) = Nothing)
        Dim Revert2master As Boolean = (oDDv.tenMode = 0)

        oDDv.BAR5Load(oStm, Revert2master)

        ' Handles one dimension whose DDe index is at most 10 through VRBclearSelectedRange. For
        ' this shape that method always takes its layout path and never calls back into this
        ' method, so no recursion occurs.
        If oDDv.Dims.nrd = 1 And oDDv.Dims.DDe(1) <= 10 Then
            ' Protected or empty cubes are skipped. The screen state is reset, JobAcrDDe is zeroed
            ' before and after, and the layout of h_FLD_NR is loaded into oStm.oLay, because
            ' VRBclearSelectedRange rewrites that layout's blocks.
            If oDDv.prot = 0 AndAlso Not oDDv.IsEmpty(False) Then
                oStm.SessionDTB.oScr.Initialize()
                oStm.SessionDTB.oJob.JobAcrDDe = 0
                oStm.oLay = GetMyLayout(oStm, oDDv.h_FLD_NR)
                Call VRBclearSelectedRange(oStm, oDDv, True)
                oStm.SessionDTB.oJob.JobAcrDDe = 0
            End If

        Else
            ' All four modular engines clear through the same BAR5TEN call with the map and the
            ' period list; this_iMap0 = -1 is passed through unchanged.
            Select Case oDDv.EngineBit
                Case EngineBit.MODULAR_DAILY
                    oDDv.BAR5TEN.ClearSelectedPeriods(oStm, this_iMap0, KLM_Downloading, KLM_TimePeriodsToClear)

                Case EngineBit.MODULAR_WEEKLY
                    oDDv.BAR5TEN.ClearSelectedPeriods(oStm, this_iMap0, KLM_Downloading, KLM_TimePeriodsToClear)

                Case EngineBit.MODULAR_TENDAILY
                    oDDv.BAR5TEN.ClearSelectedPeriods(oStm, this_iMap0, KLM_Downloading, KLM_TimePeriodsToClear)

                Case EngineBit.MODULAR_TENMONTHLY
                    oDDv.BAR5TEN.ClearSelectedPeriods(oStm, this_iMap0, KLM_Downloading, KLM_TimePeriodsToClear)

                Case EngineBit.BIT128
                    ' An empty 128-bit store needs no clearing and is not saved.
                    If oDDv.BAR5128.Count = 0 Then
                        Exit Sub
                    End If

                    ' Collects the stored period keys whose Second value passes InstatHask; only
                    ' those periods are cleared.
                    Dim TimePeriodsNotFull As New List(Of TypedPairFast(Of Integer, Decimal))

                    For i = 0 To oDDv.BAR5128.Count - 1
                        Dim tp = oDDv.BAR5128.tpKeys(i)

                        If InstatHask(oStm, oDDv, tp.Second) Then
                            TimePeriodsNotFull.Add(tp)
                        End If

                    Next

                    ' When no period is selected, the method exits without saving the book.
                    If TimePeriodsNotFull.Count <= 0 Then
                        Exit Sub

                    End If

                    ' When every stored period is selected, the whole store is reinitialized
                    ' instead. For example, 5 of 5 periods selected means reinitialize, while 3 of
                    ' 5 means remove those three. If InitializeBAR5 throws, the code falls back to
                    ' removing the periods one at a time. tpKeysReset runs in Finally either way,
                    ' and an exception from a removal still propagates after it.
                    If TimePeriodsNotFull.Count = oDDv.BAR5128.Count Then
                        Try
                            oDDv.InitializeBAR5(oStm, True, True, KLM_Downloading, False, -1, False)

                        Catch ex As Exception
                            Try
                                For Each k In TimePeriodsNotFull
                                    oDDv.BAR5removeTP128(oStm, k, KLM_Downloading)
                                Next

                            Finally
                                oDDv.BAR5128.tpKeysReset()

                            End Try

                        End Try

                    Else
                        Try
                            For Each k In TimePeriodsNotFull
                                oDDv.BAR5removeTP128(oStm, k, KLM_Downloading)
                            Next

                        Finally
                            oDDv.BAR5128.tpKeysReset()

                        End Try

                    End If

                    ' Saves once after either path, so the book is written after all removals are
                    ' done.
                    oDDv.BAR5saveBook(oStm, False, False, False)

                    Exit Sub

                Case EngineBit.BIT064
                    ' Same flow as the 128-bit case, using Double period values and
                    ' BAR5removeTP064.
                    If oDDv.BAR5064.Count = 0 Then
                        Exit Sub
                    End If

                    Dim TimePeriodsNotFull As New List(Of TypedPairFast(Of Integer, Double))

                    For i = 0 To oDDv.BAR5064.Count - 1
                        Dim tp = oDDv.BAR5064.tpKeys(i)

                        If InstatHask(oStm, oDDv, tp.Second) Then
                            TimePeriodsNotFull.Add(tp)
                        End If
                    Next

                    If TimePeriodsNotFull.Count <= 0 Then
                        Exit Sub
                    End If

                    If TimePeriodsNotFull.Count = oDDv.BAR5064.Count Then
                        Try
                            oDDv.InitializeBAR5(oStm, True, True, KLM_Downloading, False, -1, False)

                        Catch ex As Exception
                            Try
                                For Each k In TimePeriodsNotFull
                                    oDDv.BAR5removeTP064(oStm, k, KLM_Downloading)
                                Next

                            Finally
                                oDDv.BAR5064.tpKeysReset()

                            End Try

                        End Try

                    Else
                        Try
                            For Each k In TimePeriodsNotFull
                                oDDv.BAR5removeTP064(oStm, k, KLM_Downloading)
                            Next

                        Finally
                            oDDv.BAR5064.tpKeysReset()

                        End Try

                    End If

                    ' Only the two bit engines save the book here; the modular cases rely on
                    ' ClearSelectedPeriods alone.
                    oDDv.BAR5saveBook(oStm, False, False, False)

            End Select
        End If

    End Sub

    ''' <summary>
    ''' Clears the part of oDDv that the session selection covers. If the selection is full, the
    ''' work goes to VRBclearBasedOnTPkey. Otherwise a one-block layout with algorithm "a" is built
    ''' and JOBlancioCLR clears through it. The job fields are reset at the end.
    ''' </summary>
    Public Sub VRBclearSelectedRange(oStm As COMMON_TYPES_NET.oStmType, oDDv As TYPES_DB.DDvType, UseThisCubeVersion As Boolean)
        Dim i As Short
        Dim rifare As Boolean
        Dim NotFull As Boolean = False

        ' NotFull decides which path runs. One dimension with DDe at most 10 is always treated as
        ' partial. With CNJ = 0 only the first dimension is compared: ItemNr 12 with Instat 12 is
        ' full, while Instat 5 is partial. With a conjoint, any isj dimension whose Instat is
        ' below its ItemNr makes the selection partial.
        If oDDv.Dims.nrd = 1 And oDDv.Dims.DDe(1) <= 10 Then
            NotFull = True

        ElseIf oDDv.CNJ = 0 Then
            If oStm.SessionDTB.oEnt(oDDv.Dims.DDe(1)).Instat < oStm.oDtb.DDe(oDDv.Dims.DDe(1)).ItemNr Then
                NotFull = True
            End If

        Else
            For i = 1 To oDDv.Dims.nrd
                If oDDv.Dims.isj(i) Then
                    If oStm.SessionDTB.oEnt(oDDv.Dims.DDe(i)).Instat < oStm.oDtb.DDe(oDDv.Dims.DDe(i)).ItemNr Then
                        NotFull = True
                    End If
                End If
            Next

        End If

        ' For a full selection, -1 makes the callee take SLK_DDV2 and clear all maps, and this
        ' method then exits without touching the layout.
        If Not NotFull Then
            Call VRBclearBasedOnTPkey(oStm, oDDv, False, -1)
            Exit Sub
        End If

        ' Under Capsuling, JobAcrDDe keeps the value the caller set.
        If Not oStm.SessionDTB.Capsuling Then
            oStm.SessionDTB.oJob.JobAcrDDe = 0
        End If

        ' ReDim Block(1) creates slots 0 and 1, and only slot 1 is used. A block with tipo 1 and a
        ' non-blank alg is exactly what JOBentsSet looks for when it picks the target block.
        oStm.oLay.IsJOB = True
        oStm.oLay.BlockNr = 1

        ReDim oStm.oLay.Block(1)

        oStm.oLay.Block(1).Initialize()
        oStm.oLay.Block(1).nam = oDDv.nam
        oStm.oLay.Block(1).alg = "a"
        oStm.oLay.Block(1).tipo = 1

        ' wTargetDDv 0 lets JOBentsSet resolve the biggest DDv of the block name and fill the
        ' layout and screen entities for execution, without aggregation boosting.
        Call JOBentsSet(oStm, 0, True, False, RamBoosterLevel.WithoutRamboosting)

        ' UseThisCubeVersion replaces the resolved biggest version with this exact oDDv.
        If UseThisCubeVersion Then
            oStm.SessionDTB.oJob.JOBtargetDDv = oDDv.iDDv
        End If

        ' JOBbiggestDDv is set to the target, so the emptiness test and the clear below refer to
        ' the same version.
        oStm.SessionDTB.oJob.JOBbiggestDDv = oStm.SessionDTB.oJob.JOBtargetDDv

        ' The clear runs only when the cube is protected or holds data; an empty, unprotected cube
        ' goes straight to the reset.
        If oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv).prot <> 0 _
           OrElse Not oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv).IsEmpty(False) Then

            oStm.SessionDTB.oJob.JOBsummarizing = True

            ' Passes Nothing for wContinue, and rifare receives DbChanged. When the clear changed
            ' the conjoint, DtbVerSet(0, True) follows.
            Call JOBlancioCLR(oStm, True, oDDv.iDDv, Nothing, rifare)

            If rifare Then
                Call oStm.oDtb.DtbVerSet(0, True)
            End If

        End If

        ' Releases job RAM and zeroes the job fields so the next job starts from zero. JobVrow is
        ' dropped only when a conjoint was active, and errors here are ignored.
        Try
            Call NLiberaJarr(oStm)

            oStm.SessionDTB.oJob.JOBTotalsNeeded = False
            oStm.SessionDTB.oJob.JOBtargetBlk = 0
            oStm.SessionDTB.oJob.JOBtargetDDv = 0

            If oStm.SessionDTB.oJob.JOBcnj <> 0 Then
                oStm.SessionDTB.oJob.JobVrow = Nothing
            End If

            oStm.SessionDTB.oJob.JOBcnj = 0
            oStm.SessionDTB.oJob.JOBcnjChanged = False
            oStm.SessionDTB.oJob.JOBsummarizing = False
            oStm.SessionDTB.oJob.JobAcrDDe = 0

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Realigns every version named DDvNam, or only wDDv, from the biggest version, and returns the
    ''' last JOBlancioSUM result. It returns False when none ran or an error occurred. tenMode cubes
    ''' use tenAlignHDDv instead and return True. Otherwise the selection is parked and reset, each
    ''' version is summarized while holding its own lock, the selection is restored and the job
    ''' fields are released. DDvNam and DbChanged are outputs, and a positive DDvIdx overrides the
    ''' name passed in.
    ''' </summary>
    Public Function JOBdoSum(oStm As COMMON_TYPES_NET.oStmType, ByRef DDvIdx As Integer, ByRef DDvNam As String, ByRef wDDv As Short,
                             UseFilters As Boolean, Optional ByRef DbChanged As Boolean = False, Optional ForceAllPages As Boolean = True) As Boolean
        Dim [Continue] As Boolean = False
        Dim wContinue As Boolean
        Dim iDDv As Short
        Dim ii As Short
        Dim i1 As Short
        Dim i2 As Short

        Try
            If Not oStm.SessionDTB.Capsuling Then
                oStm.SessionDTB.oJob.JobAcrDDe = 0
            End If

            ' A positive wDDv limits the range i1..i2 to that one slot and takes its name.
            If wDDv > 0 Then
                DDvNam = oStm.oDtb.DDv(wDDv).nam
                i1 = wDDv
                i2 = wDDv
            Else
                ' A positive DDvIdx is compared with each slot's idx field, and the first matching
                ' slot's name replaces DDvNam.
                If DDvIdx > 0 Then
                    For ii = 1 To oStm.oDtb.DDvNr
                        If oStm.oDtb.DDv(ii).idx = DDvIdx Then
                            DDvNam = oStm.oDtb.DDv(ii).nam
                            Exit For
                        End If
                    Next
                End If

                ' i1 ends as the first slot whose trimmed name matches and i2 as the last; the
                ' version loops below walk i1 to i2 inclusive. For example, matches at 3 and 7
                ' give i1 = 3 and i2 = 7.
                For ii = 1 To oStm.oDtb.DDvNr
                    If Trim(oStm.oDtb.DDv(ii).nam) = Trim(DDvNam) Then
                        If i1 = 0 Then
                            i1 = ii
                        End If
                        i2 = ii
                    End If
                Next
            End If

            ' A blank name jumps to the release block, and the function returns False.
            If Trim(DDvNam) = String.Empty Then
                Exit Try
            End If

            ' The version is resolved by name, separately from i1..i2, so the ten-mode check below
            ' always looks at the biggest version.
            Dim DDv As TYPES_DB.DDvType = oStm.oDtb.DDv(GetBiggestDDvByNam(oStm.oDtb, DDvNam))

            '***************************************************************************************
            '              Gestione Dati Variance
            '***************************************************************************************
            If DDv.tenMode > 0 Then
                ' tenMode cubes are aligned by tenAlignHDDv, which is skipped when the cube is
                ' empty, and reported as success. The return happens before any layout is built.
                If Not DDv.IsEmpty(False) Then
                    Call tenAlignHDDv(oStm, DDv.idx, ForceAllPages)
                End If

                JOBdoSum = True

                Exit Function
            End If


            '-----------------------------------------------------------------------------------
            '3-Apre e carica la DDv destinazione
            oStm.oLay.IsJOB = True
            oStm.oLay.BlockNr = 1

            ' Two slots are allocated now, but BlockNr = 1, so JOBentsSet sees only the target.
            ' The second slot is used for the summarize layout further down.
            ReDim oStm.oLay.Block(2)

            oStm.oLay.Block(1).Initialize()
            oStm.oLay.Block(2).Initialize()
            oStm.oLay.Block(1).nam = DDvNam
            oStm.oLay.Block(1).alg = "a"
            oStm.oLay.Block(1).tipo = 1

            ' Large-matrix boosting lets JOBentsSet choose an aggregation dimension. The resolved
            ' target becomes the biggest version that all the others are aligned from.
            Call JOBentsSet(oStm, 0, True, False, RamBoosterLevel.RamboostLargeMatrix)

            oStm.SessionDTB.oJob.JOBbiggestDDv = oStm.SessionDTB.oJob.JOBtargetDDv

            '	Se la tabella e' vuota esce senza fare nulla
            '-----------------------------------------------------------------------------------
            If (oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv).prot = 0) AndAlso
               (oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv).GetNrRec(0, VarianceModeEnum.MasterBase) = 0) Then

                ' Handles a biggest version that is unprotected and holds no master-base records:
                ' each other version that still has records is reinitialized, and the summarize is
                ' skipped. If any initialization throws, DoNothing turns True and the full
                ' summarize runs instead.
                Dim DoNothing As Boolean = False

                Try
                    For iDDv = i1 To i2
                        If iDDv <> oStm.SessionDTB.oJob.JOBbiggestDDv AndAlso oStm.oDtb.DDv(iDDv).GetNrRec(0, VarianceModeEnum.MasterBase) <> 0 Then
                            SyncLock oStm.oDtb.DDv(iDDv).SLK_DDV2
                                oStm.oDtb.DDv(iDDv).InitializeBAR5(oStm, True, True, False, True, -1, False)
                            End SyncLock
                        End If
                    Next

                    DoNothing = False

                Catch ex As Exception
                    DoNothing = True

                End Try

                If Not DoNothing Then
                    Exit Try
                End If
            End If

            ' Summarize layout: block 1 is the source with an empty algorithm and block 2 is the
            ' target with "a", and both name DDvNam.
            oStm.oLay.BlockNr = 2
            oStm.oLay.Block(1).nam = DDvNam
            oStm.oLay.Block(1).alg = String.Empty
            oStm.oLay.Block(1).tipo = 1
            oStm.oLay.Block(2).nam = DDvNam
            oStm.oLay.Block(2).alg = "a"
            oStm.oLay.Block(2).tipo = 1

            oStm.SessionDTB.oJob.JOBsummarizing = True

            ' Reset before the loop. JOBlancioSUM's Finally sets it when the conjoint of any
            ' version changed.
            DbChanged = False

            '-----------------------------------------------------------------------------------------------------------------------
            '-2.4-Inizio allineamento su tutte le dimensioni (si parte dalla destinazione)
            '-----------------------------------------------------------------------------------------------------------------------
            Dim oSelPark As New TYPES_DB.clsSelPark

            ' The current selection is parked here and popped after the loop, so the temporary
            ' selection changes below do not persist.
            Call SelPark(oStm, oSelPark, "Push", False)

            '3_	disabilita tutte le Selset
            '-------------------------------------------------------------------------------------------------------------------
            Call CheckSelSet(oStm, 6, 0)
            '1_	disabilita tutti gli elementi
            '-------------------------------------------------------------------------------------------------------------------
            Call SelEntDoneDo(oStm)
            'integro la selezione sessione da quella memorizzata
            '-------------------------------------------------------------------------------------------------------------------
            If oStm.SessionDTB.oSel.SelSetNr > 0 Then
                ' Stored selection sets are re-run in mode 1; without any stored sets, every
                ' selection is reset.
                oStm.SessionDTB.oSel.SelMode = 1
                Call SelLancio(oStm, True)
            Else
                Call SelResetAll(oStm, True)
            End If

            Call SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
            '-----------------------------------------------------------------------------------------------------------------------
            '-2.4-Start Loop sulle dimensioni della destinazione
            '-----------------------------------------------------------------------------------------------------------------------
            For iDDv = i1 To i2
                ' Each version other than the biggest is aligned from the biggest while holding
                ' that version's SLK_DDV2 lock. The first False result stops the loop, and leaving
                ' through Exit For inside SyncLock still releases the lock.
                If iDDv <> oStm.SessionDTB.oJob.JOBbiggestDDv Then
                    SyncLock oStm.oDtb.DDv(iDDv).SLK_DDV2
                        [Continue] = JOBlancioSUM(oStm, True, oStm.SessionDTB.oJob.JOBbiggestDDv, iDDv, wContinue, UseFilters, DbChanged)

                        If Not [Continue] Then
                            Exit For
                        End If
                    End SyncLock
                End If
            Next


            '-----------------------------------------------------------------------------------------------------------------------
            '3.7-Rimuove la selezione temporanea simulata
            '-----------------------------------------------------------------------------------------------------------------------
            Call SelPark(oStm, oSelPark, "Pop", False)

            Call SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)

            '3.9-se DB changed o la dtbver rimane invariata dovuta ad errori recupera le liste da disco
            '-----------------------------------------------------------------------------------------------------------------------
            If DbChanged Then
                ' A changed conjoint triggers DtbVerSet(0, True) once for the whole run, not once
                ' per version.
                Call oStm.oDtb.DtbVerSet(0, True)
            End If

        Catch ex As Exception
            ' Any exception makes the function return False, and the release block below still
            ' runs.
            [Continue] = False
        End Try

        '2.5-Svuota e libera le ram
        Try
            ' This block runs in every case, including after Exit Try. It frees the job arrays and
            ' zeroes the target fields.
            Call NLiberaJarr(oStm)

            oStm.SessionDTB.oJob.JOBTotalsNeeded = False
            oStm.SessionDTB.oJob.JOBtargetBlk = 0
            oStm.SessionDTB.oJob.JOBtargetDDv = 0

            If oStm.SessionDTB.oJob.JOBcnj <> 0 Then
                oStm.SessionDTB.oJob.JobVrow = Nothing
            End If

            oStm.SessionDTB.oJob.JOBcnj = 0
            oStm.SessionDTB.oJob.JOBcnjChanged = False
            oStm.SessionDTB.oJob.JOBsummarizing = False
            oStm.SessionDTB.oJob.JobAcrDDe = 0

        Catch ex As Exception
        End Try

        JOBdoSum = [Continue]

    End Function

    ''' <summary>
    ''' Returns True when some tipo-1 block other than the job target names a DDv that has wDDe at
    ''' dimension 2 or later. Every DDv slot with that block's name is checked, and the first
    ''' dimension is never considered. For example, a source block whose DDv has dimensions (T, P,
    ''' C) matches wDDe = P or C but not T.
    ''' </summary>
    Public Function RamBoosterCheckDDe(oStm As COMMON_TYPES_NET.oStmType, wDDe As Short) As Boolean
        Dim ii As Short
        Dim i As Short
        Dim i1 As Short

        '------------------------------------------------------------------------------------------------------------------
        '1-Cerca se ci sono ddv diverse su altri blocchi dello stesso ddv che puntano a quella ddv nella stessa DDe
        '------------------------------------------------------------------------------------------------------------------

        With oStm.oLay 'SFC V.3.0.2.1
            For ii = 1 To .BlockNr
                '1.1-Filtra il blocco corrente del JOB e i blocchi formula (rif. a modelli)

                If (ii <> oStm.SessionDTB.oJob.JOBtargetBlk) AndAlso (.Block(ii).tipo = 1) Then
                    For i = 1 To oStm.oDtb.DDvNr
                        '1.1.1-CERCA tutte le DDV uguali al ddv del blocco ii SU SU altri blocchi del JOB
                        If oStm.oDtb.DDv(i).nam = .Block(ii).nam Then
                            For i1 = 2 To oStm.oDtb.DDv(i).Dims.nrd
                                '1.2.3-CERCA se la DDv corrente ha alla dimensione j la DDe del blocco da aggiungere
                                If oStm.oDtb.DDv(i).Dims.DDe(i1) = wDDe Then

                                    Return True

                                End If
                            Next
                        End If
                    Next
                End If
            Next

        End With

        Return False

    End Function

    ''' <summary>
    ''' Prepares a job from oStm.oLay. It clears the entity slots, picks the target block and target
    ''' DDv, and evaluates the layout rules. It then chooses the aggregation dimension JobAcrDDe
    ''' with its hash JobAcrHsh and splits the target's dimensions between layout and screen
    ''' entities. It returns True only when a target is found and wJobExec is True. BoosterLevel is
    ''' ByRef, so a rule can lower the caller's level to WithoutRamboosting.
    ''' </summary>
    Public Function JOBentsSet(oStm As COMMON_TYPES_NET.oStmType, ByRef wTargetDDv As Short, ByRef wJobExec As Boolean, ByRef AsNormal As Boolean, ByRef BoosterLevel As RamBoosterLevel) As Boolean
        Dim EmptyEnt As TYPES_Layout.ODEntsType
        Dim ii As Short
        Dim iBlk As Short
        Dim iDim As Short
        Dim iCnj As Short
        Dim nScr As Short
        Dim nLay As Short
        Dim wDDe As Short
        Dim MinDDe As Short
        Dim MaxDDe As Short
        Dim Trovata As Boolean
        Dim oTgt As TYPES_DB.DDvType

        ' Resets slots 1 to 32: screen entities only when the job is executing, layout entities
        ' always.
        For ii = 1 To 32
            If wJobExec Then
                oStm.SessionDTB.oScr.Ents(ii) = EmptyEnt
            End If
            oStm.oLay.Ents(ii) = EmptyEnt
        Next

        ' The target fields start at 0, so a failed search leaves no stale target behind.
        oStm.SessionDTB.oJob.JOBtargetBlk = 0
        oStm.SessionDTB.oJob.JOBtargetDDv = 0
        oStm.SessionDTB.oJob.JOBcnj = 0
        oStm.SessionDTB.oJob.JobAcrDDe = 0

        ' A tipo-1 block with BlockFunction 8, 9 or 200 marks JobAcrDDe as -1. The aggregation
        ' step below turns that mark into a real dimension or 0.
        For ii = 1 To oStm.oLay.BlockNr
            If oStm.oLay.Block(ii).BlockFunction = 8 OrElse oStm.oLay.Block(ii).BlockFunction = 9 OrElse oStm.oLay.Block(ii).BlockFunction = 200 Then
                If oStm.oLay.Block(ii).tipo = 1 Then
                    oStm.SessionDTB.oJob.JobAcrDDe = -1
                End If
            End If
        Next

        With oStm.oLay
            ' The first tipo-1 block with a non-blank algorithm becomes the target. iBlk keeps
            ' that value after Exit For and is read below, so a found target always ends this loop
            ' through Exit For.
            For iBlk = 1 To .BlockNr
                If .Block(iBlk).tipo = 1 And Trim(.Block(iBlk).alg) <> "" Then
                    oStm.SessionDTB.oJob.JOBtargetBlk = iBlk
                    JOBentsSet = True
                    Exit For
                End If
            Next

            If oStm.SessionDTB.oJob.JOBtargetBlk <> 0 Then
                ' wTargetDDv 0 means the biggest DDv named by the target block is used; otherwise
                ' the caller's slot is used. In both cases JOBcnj is taken from the chosen DDv.
                If wTargetDDv = 0 Then
                    oStm.SessionDTB.oJob.JOBtargetDDv = oStm.oDtb.DDvBiggestByNam(.Block(iBlk).nam)
                    oStm.SessionDTB.oJob.JOBcnj = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).CNJ
                Else
                    oStm.SessionDTB.oJob.JOBtargetDDv = wTargetDDv
                    oStm.SessionDTB.oJob.JOBcnj = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).CNJ
                End If

                oStm.SessionDTB.oJob.JOBcnjTenMode = False
                ' True only when there is a conjoint whose DDj entry has ten set. AndAlso stops
                ' early, so DDj(0) is never read.
                oStm.SessionDTB.oJob.JOBcnjTenMode = (oStm.SessionDTB.oJob.JOBcnj > 0) AndAlso oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).ten

                If oStm.SessionDTB.oJob.JOBtargetDDv <> 0 Then
                    oTgt = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)

                    '1-Regole sul layout
                    '-----------------------------------------------------------------------------------------------------------
                    .RuleDDe = 0
                    .RuleOn = 0

                    ' Only one rule is kept: once RuleDDe is nonzero, later blocks are skipped.
                    ' However, a rule whose DDe is not a plain target dimension resets RuleDDe to
                    ' 0, so the next block's rule can still be tried.
                    For ii = 1 To .BlockNr
                        If .Block(ii).RuleIdx <> 0 And .RuleDDe = 0 Then
                            .RuleDDe = GetRulesDDe(oStm, .Block(ii).RuleIdx)

                            ' RuleOn 1 means the rule's DDe is the target's first dimension and
                            ' that dimension is not isj. RuleOn 2 means it matches another non-isj
                            ' dimension; that dimension becomes JobAcrDDe, and boosting is
                            ' switched off so the boost step below cannot replace it.
                            If .RuleDDe = oTgt.Dims.DDe(1) And Not oTgt.Dims.isj(1) Then
                                .RuleOn = 1
                            Else
                                Trovata = False

                                For iDim = 1 To oTgt.Dims.nrd
                                    If oTgt.Dims.DDe(iDim) = .RuleDDe And Not oTgt.Dims.isj(iDim) Then
                                        Trovata = True
                                    End If
                                Next

                                If Trovata Then
                                    .RuleOn = 2
                                    oStm.SessionDTB.oJob.JobAcrDDe = .RuleDDe
                                    BoosterLevel = RamBoosterLevel.WithoutRamboosting
                                Else
                                    .RuleDDe = 0
                                    .RuleOn = 0
                                End If
                            End If

                            ' Records where the rule applies. On the target block it sets RuleDat
                            ' for a single-block layout and RuleAlg otherwise; on other blocks,
                            ' tipo 1 sets RuleDat and tipo 2 sets RuleAlg.
                            If .RuleOn > 0 Then
                                If ii = oStm.SessionDTB.oJob.JOBtargetBlk Then
                                    If oStm.oLay.BlockNr = 1 Then
                                        oStm.oLay.RuleDat = True
                                    Else
                                        oStm.oLay.RuleAlg = True
                                    End If
                                Else
                                    Select Case oStm.oLay.Block(ii).tipo
                                        Case 1
                                            oStm.oLay.RuleDat = True
                                        Case 2
                                            oStm.oLay.RuleAlg = True
                                    End Select
                                End If
                            End If
                        End If
                    Next

                    '2-Dimensione di accorpamento
                    '-----------------------------------------------------------------------------------------------------------
                    If BoosterLevel <> RamBoosterLevel.WithoutRamboosting Then
                        ' With boosting, JobAcrDDe is picked among target dimensions 2..nrd that
                        ' are not isj, have Instat above 1 and appear in another source block, as
                        ' RamBoosterCheckDDe reports. Any earlier -1 mark is dropped here.
                        Dim DDeList As New List(Of Short)

                        oStm.SessionDTB.oJob.JobAcrDDe = 0

                        For ii = 2 To oTgt.Dims.nrd
                            If Not oTgt.Dims.isj(ii) Then
                                wDDe = oTgt.Dims.DDe(ii)

                                If oStm.SessionDTB.oEnt(wDDe).Instat > 1 AndAlso RamBoosterCheckDDe(oStm, wDDe) Then
                                    DDeList.Add(wDDe)
                                End If
                            End If
                        Next

                        ' Small matrix takes the candidate with the lowest Instat. Large matrix
                        ' takes the highest, unless that is above 100000, in which case it takes
                        ' the lowest. For example, Instat 50 and 300 give the 300 one, while 50
                        ' and 150000 give the 50 one. Comparisons are strict, so ties keep the
                        ' first candidate in dimension order.
                        If DDeList.Count > 0 Then
                            wDDe = 0
                            MinDDe = 0
                            MaxDDe = 0

                            For Each iEnt As Short In DDeList
                                If MinDDe = 0 OrElse oStm.SessionDTB.oEnt(iEnt).Instat < oStm.SessionDTB.oEnt(MinDDe).Instat Then
                                    MinDDe = iEnt
                                End If
                            Next

                            For Each iEnt As Short In DDeList
                                If MaxDDe = 0 OrElse oStm.SessionDTB.oEnt(iEnt).Instat > oStm.SessionDTB.oEnt(MaxDDe).Instat Then
                                    MaxDDe = iEnt
                                End If
                            Next

                            Select Case BoosterLevel
                                Case RamBoosterLevel.RamboostSmallMatrix
                                    wDDe = MinDDe

                                Case RamBoosterLevel.RamboostLargeMatrix
                                    If oStm.SessionDTB.oEnt(MaxDDe).Instat > 100000 Then
                                        wDDe = MinDDe
                                    Else
                                        wDDe = MaxDDe
                                    End If

                            End Select

                            oStm.SessionDTB.oJob.JobAcrDDe = wDDe
                        End If

                    ElseIf oStm.SessionDTB.oJob.JobAcrDDe = -1 Then
                        ' Handles the -1 mark without boosting. For tenMode 0, the last target
                        ' dimension is used if it is not isj, so nrd 3 gives DDe(3). For tenMode
                        ' cubes, the first dimension is used when its DDe is at most 10. A
                        ' single-dimension target gets 0.
                        oStm.SessionDTB.oJob.JobAcrDDe = 0

                        ii = oTgt.Dims.nrd

                        If ii > 1 Then
                            If oTgt.tenMode = 0 Then
                                If Not oTgt.Dims.isj(ii) Then
                                    oStm.SessionDTB.oJob.JobAcrDDe = oTgt.Dims.DDe(ii)
                                End If
                            ElseIf oTgt.Dims.DDe(1) <= 10 Then
                                oStm.SessionDTB.oJob.JobAcrDDe = oTgt.Dims.DDe(1)
                            End If
                        End If

                    ElseIf oStm.SessionDTB.oJob.JobAcrDDe > 0 Then
                        ' A preset JobAcrDDe, such as one set by a rule, is kept only if it is a
                        ' non-isj target dimension in position 2 or later.
                        Trovata = False

                        For ii = 2 To oTgt.Dims.nrd
                            If Not oTgt.Dims.isj(ii) AndAlso oStm.SessionDTB.oJob.JobAcrDDe = oTgt.Dims.DDe(ii) Then
                                Trovata = True
                            End If
                        Next

                        If Not Trovata Then
                            oStm.SessionDTB.oJob.JobAcrDDe = 0
                        End If
                    End If

                    ' JobAcrHsh takes the dmk of the target dimension equal to JobAcrDDe,
                    ' converted to Double. It stays 0 when there is no aggregation dimension.
                    oStm.SessionDTB.oJob.JobAcrHsh = 0

                    If oStm.SessionDTB.oJob.JobAcrDDe > 0 Then
                        For ii = 2 To oTgt.Dims.nrd
                            If oStm.SessionDTB.oJob.JobAcrDDe = oTgt.Dims.DDe(ii) Then
                                oStm.SessionDTB.oJob.JobAcrHsh = CDbl(oTgt.Dims.dmk(ii))
                            End If
                        Next
                    End If

                    '3-Entita' di layout e di sessione
                    '-----------------------------------------------------------------------------------------------------------
                    If oTgt.CNJ > 0 And Not AsNormal Then
                        ' With a conjoint, and AsNormal False, the layout first gets every DDj
                        ' conjoint dimension as group 1, and then each non-isj target dimension is
                        ' placed. When executing, the aggregation dimension joins the layout as
                        ' group 2 and the rest become screen entities; otherwise all of them go to
                        ' the layout as group 3.
                        iCnj = oTgt.CNJ
                        nScr = 0
                        nLay = 0

                        For ii = 1 To oStm.oDtb.DDj(iCnj).Dims.nrd
                            nLay += 1
                            .Ents(nLay).idx = oStm.oDtb.DDj(iCnj).Dims.dmh(ii)
                            .Ents(nLay).Grp = 1
                        Next

                        For ii = 1 To oTgt.Dims.nrd
                            If Not oTgt.Dims.isj(ii) Then
                                If wJobExec Then
                                    If oTgt.Dims.DDe(ii) = oStm.SessionDTB.oJob.JobAcrDDe Then
                                        nLay += 1
                                        .Ents(nLay).idx = oTgt.Dims.dmh(ii)
                                        .Ents(nLay).Grp = 2
                                    Else
                                        nScr += 1
                                        oStm.SessionDTB.oScr.Ents(nScr).idx = oTgt.Dims.dmh(ii)
                                    End If
                                Else
                                    nLay += 1
                                    .Ents(nLay).idx = oTgt.Dims.dmh(ii)
                                    .Ents(nLay).Grp = 3
                                End If
                            End If
                        Next

                    Else
                        ' Without a conjoint, the first target dimension is layout group 1, and
                        ' dimensions 2..nrd follow the same rule. For example, dimensions A, B and
                        ' C with JobAcrDDe = C during execution give layout A (group 1) and C
                        ' (group 2), with B on the screen.
                        nScr = 0
                        nLay = 1

                        .Ents(nLay).idx = oTgt.Dims.dmh(1)
                        .Ents(nLay).Grp = 1

                        For ii = 2 To oTgt.Dims.nrd
                            If wJobExec Then
                                If oTgt.Dims.DDe(ii) = oStm.SessionDTB.oJob.JobAcrDDe Then
                                    nLay += 1
                                    .Ents(nLay).idx = oTgt.Dims.dmh(ii)
                                    .Ents(nLay).Grp = 2
                                Else
                                    nScr += 1
                                    oStm.SessionDTB.oScr.Ents(nScr).idx = oTgt.Dims.dmh(ii)
                                End If
                            Else
                                nLay += 1
                                .Ents(nLay).idx = oTgt.Dims.dmh(ii)
                                .Ents(nLay).Grp = 3
                            End If
                        Next
                    End If

                    ' When executing, group-3 entities are set and the function returns True here.
                    ' Without wJobExec, control falls through to the reset below, so the call
                    ' returns False with the target fields zeroed even when a target was found.
                    If wJobExec Then
                        Call NSetEntsG3(oStm)
                    End If

                    If wJobExec Then
                        Exit Function
                    End If
                End If
            End If
        End With

        oStm.SessionDTB.oJob.JOBtargetDDv = 0
        oStm.SessionDTB.oJob.JOBcnj = 0
        oStm.SessionDTB.oJob.JOBtargetBlk = 0

        JOBentsSet = False

    End Function

    ''' <summary>
    ''' Computes one job step and writes it back. The target block is temporarily tipo 2 while
    ''' blocks are loaded and calculated, then restored to 1 before NBlocchiJOB writes. The
    ''' selection vocabularies for formulas and rules are prepared at the start and reset in
    ''' Finally. Exceptions are swallowed.
    ''' </summary>
    Public Sub JOBexec(oStm As COMMON_TYPES_NET.oStmType, ByVal HshH As Decimal, ByVal arr3() As UInteger, ByRef wJOBstep As Integer, Optional TenPatternMode As Boolean = False, Optional JL2 As JOB_02.JLayClass = Nothing)
        Dim ii1 As Short
        Dim BackupMod As Boolean

        Try
            oStm.oLay.Block(oStm.SessionDTB.oJob.JOBtargetBlk).tipo = 2

            BackupMod = False

            'SFC 4084 REV.  //1-nei caso di blocco unico modello
            '------------------------------------------------------------------------------------------------------------------------
            If oStm.oLay.BlockNr = 1 And oStm.SessionDTB.oJob.JOBtargetBlk = 1 AndAlso oStm.oLay.Block(oStm.SessionDTB.oJob.JOBtargetBlk).RuleIdx <> 0 Then
                ' A single block that is the target and carries a rule stays tipo 1, and BackupMod
                ' skips the value calculation and consolidation below.
                oStm.oLay.Block(oStm.SessionDTB.oJob.JOBtargetBlk).tipo = 1

                BackupMod = True
            End If

            '1-Aggiorna il vocabolario x le seleziioni in formule usate nel layout (se previste)
            '------------------------------------------------------------------------------------------------------------------------
            If oStm.oLay.WintOn > 0 Then
                Call A_Sel_Frcst_Do_A(oStm, 1)
            End If
            '1-Aggiorna il vocabolario x le seleziioni in regole usate nel layout (se previste)
            '------------------------------------------------------------------------------------------------------------------------
            If oStm.oLay.RuleDDe > 0 Then
                Call A_Sel_Rules_Do_A(oStm, 1)
            End If

            ' In pattern mode, each step starts with the BERs arrays of every map zeroed.
            If TenPatternMode Then
                For ii1 = 0 To oStm.oDtb.MAPSnr0
                    Array.Clear(oStm.SessionDTB.oJob.BERs(ii1), 0, oStm.SessionDTB.oJob.BERs(ii1).Length)
                Next
            End If

            '-1.15-Carica e computa i blocchi in RAM
            '----------------------------------------------------------------------------------------------------------------------
            Call NBlocchiJOB(oStm, False, HshH, arr3)

            ' On the first step, totals are not yet requested, and unless the job is summarizing,
            ' GloFormuleFF prepares the formulas.
            If wJOBstep = 1 Then
                oStm.SessionDTB.oJob.JOBTotalsNeeded = False

                If Not oStm.SessionDTB.oJob.JOBsummarizing Then
                    oStm.EngAlg.GloFormuleFF(oStm, False, False)
                End If
            End If

            ' DoDwnTotals runs before the calculation with (0, True) and again after it with (1,
            ' False), but only while JOBTotalsNeeded is set.
            If oStm.SessionDTB.oJob.JOBTotalsNeeded Then
                Call DoDwnTotals(oStm, 0, True)
            End If

            ' The calculation happens only for non-summarizing jobs outside BackupMod. Pattern
            ' steps use JL2.PatternCalc and other steps use ValuesCalcFFjob. Consolidation
            ' follows, and then ExecRules when the layout has a rule applied to algorithms.
            If Not oStm.SessionDTB.oJob.JOBsummarizing And Not BackupMod Then
                If TenPatternMode Then
                    JL2.PatternCalc()
                Else
                    oStm.EngAlg.ValuesCalcFFjob(oStm)
                End If

                ConsolidationCube(oStm)

                '-1.1.3-Se prevista Annota regola sulle variabili record della riga
                '----------------------------------------------------------------------------------------------------------------------
                If oStm.oLay.RuleDDe > 0 And oStm.oLay.RuleAlg Then
                    Call ExecRules(oStm, 2, "V", False)
                End If

            End If
            If oStm.SessionDTB.oJob.JOBTotalsNeeded Then
                Call DoDwnTotals(oStm, 1, False)        '-1.5-Ricalcola i totali se fatti al momento del caricamento.......
            End If

            ' Restored before writing, so the block leaves this step with tipo 1 again.
            oStm.oLay.Block(oStm.SessionDTB.oJob.JOBtargetBlk).tipo = 1

            ' Pattern steps write without taking the cube lock or using the reading and writing
            ' events.
            If TenPatternMode Then
                Call NBlocchiJOB(oStm, True, HshH, arr3)

            Else
                ' Other writes go to the target block's DDv while holding its SLK_DDV2 lock.
                ' SLK_WRITING is reset before the write and set again in Finally, and writing
                ' starts only after SLK_READING is signalled.
                With oStm.oDtb.DDv(oStm.oLay.Block(oStm.SessionDTB.oJob.JOBtargetBlk).DDv)
                    SyncLock .SLK_DDV2
                        Try
                            .SLK_WRITING.Reset()
                            .SLK_READING.WaitOne()

                            Call NBlocchiJOB(oStm, True, HshH, arr3)
                        Finally
                            .SLK_WRITING.Set()

                        End Try
                    End SyncLock
                End With

            End If

            '-----------------------------------------------------------------------------------------------------------------
        Catch ex As Exception
        Finally
            '-----------------------------------------------------------------------------------------------------------------------
            '	Finally block should never throw
            '-----------------------------------------------------------------------------------------------------------------------

            '2-Succ.te resetta il vocabolario x le seleziioni in formule usate nel layout (se previste)
            '------------------------------------------------------------------------------------------------------------------------
            Try
                ' Runs in Finally, so vocabularies prepared with argument 1 are reset with
                ' argument 2 even after a failure. Errors raised here are ignored.
                If oStm.oLay.WintOn > 0 Then
                    Call A_Sel_Frcst_Do_A(oStm, 2)
                End If

                If oStm.oLay.RuleDDe > 0 Then
                    Call A_Sel_Rules_Do_A(oStm, 2)
                End If

            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Deletes this thread's temporary job files from pathTEMP, matched by the current thread
    ''' string and an extension starting with J; errors are ignored. Every launcher calls it first,
    ''' so a job on this thread does not pick up files left by an earlier run.
    ''' </summary>
    Public Sub JOBkillTemp()
        On Error Resume Next

        FileKill(pathTEMP & Z_Common.CurThreadString() & "*.J*")

    End Sub

    ''' <summary>
    ''' Clears the target through JOB02clear, using the layout already prepared by JOBentsSet. The
    ''' BAR5 store of wDDv is loaded first, reverting to master when tenMode is 0. On error,
    ''' wContinue becomes False. Error 7 is logged as a data-clear out-of-memory event and rethrown
    ''' as a server exception with the JobOutOfMemory code. The Finally zeroes the job fields and
    ''' sets DbChanged when the conjoint changed.
    ''' </summary>
    Public Sub JOBlancioCLR(oStm As COMMON_TYPES_NET.oStmType, ByRef Summarize As Boolean, ByRef wDDv As Short, ByRef wContinue As Boolean,
                                            Optional ByRef DbChanged As Boolean = False, Optional BoosterLevel As RamBoosterLevel = RamBoosterLevel.WithoutRamboosting)

        Dim msg As String = String.Empty

        Try
            ' JOBrunning stays True until the Finally, and LancioBreak starts this run at 0.
            oStm.SessionDTB.oJob.JOBrunning = True

            oStm.oLay.LancioBreak = 0

            Call JOBkillTemp()

            Call ApriVRB(oStm, True)

            With oStm.oDtb.DDv(wDDv)
                Dim Revert2master As Boolean = (.tenMode = 0)

                .BAR5Load(oStm, Revert2master)
            End With

            Call JOB_02.JOB02clear(oStm, False)

            Call ChiudiVRB(oStm)

            Call NLiberaRam(oStm, False, True, False)

            ' The data-clear log entry is written only when HBMPlogEvents is on and a target
            ' exists. MemoryStatusGet refreshes the RAM figures used in the description, and
            ' versions are shown with three digits, so 7 becomes 007.
            If DB10params.HBMPlogEvents AndAlso (oStm.SessionDTB.oJob.JOBtargetDDv > 0) Then
                Call MemoryStatusGet(oStm)

                msg = "Target = " & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]"
                Dim ActDescr As String = "[" & oStm.SessionDTB.RAMprocess.ToString() & "/" & oStm.SessionDTB.RAMfree.ToString() & "]Mb"

                Call DtbLogSet(oStm, "DC", "DataClear", False, Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]",
                               String.Empty, 0, 0, 0, 0, ActDescr, String.Empty)
            End If

        Catch ex As Exception
            wContinue = False

            ' Inside a Catch, the Err object reflects the caught exception. Only number 7
            ' escalates; any other error is absorbed after wContinue is cleared.
            If Err.Number = 7 Then
                Call oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, "30061", "DataClear Out of Memory", "JOBlaunch", "DB", msg)

                Throw New BoardServerException(BoardErrorCodes.JobOutOfMemory)
            End If

        Finally
            Call ChiudiVRB(oStm)

            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.SessionDTB.oJob.JOBTotalsNeeded = False
            oStm.SessionDTB.oJob.JOBtargetBlk = 0
            oStm.SessionDTB.oJob.JOBtargetDDv = 0

            If oStm.SessionDTB.oJob.JOBcnj <> 0 Then
                oStm.SessionDTB.oJob.JobVrow = Nothing
            End If

            oStm.SessionDTB.oJob.JOBcnj = 0

            ' JOBcnjChanged is copied into DbChanged and then cleared, so it never carries over to
            ' the next job. DbChanged is only ever set here, never cleared.
            If oStm.SessionDTB.oJob.JOBcnjChanged Then
                DbChanged = True
            End If

            oStm.SessionDTB.oJob.JOBcnjChanged = False
        End Try

    End Sub

    ''' <summary>
    ''' Aligns TargetDDv from BiggestDDv through JOB02align and returns that result. Both conjoints
    ''' are opened and both BAR5 stores loaded first, reverting to master for tenMode 0. Errors
    ''' return False and clear wContinue, and error 7 escalates as in JOBlancioCLR. The Finally
    ''' zeroes the target and copies JOBcnjChanged into DbChanged.
    ''' </summary>
    Public Function JOBlancioSUM(oStm As COMMON_TYPES_NET.oStmType, ByRef Summarize As Boolean, ByVal BiggestDDv As Short, ByRef TargetDDv As Short, ByRef wContinue As Boolean, UseFilters As Boolean, ByRef DbChanged As Boolean) As Boolean
        Dim ris As Boolean = False
        Dim msg As String = String.Empty

        Try
            ' The pair is placed in oJob for the alignment. The Finally zeroes JOBtargetDDv but
            ' leaves JOBbiggestDDv as set here.
            oStm.SessionDTB.oJob.JOBbiggestDDv = BiggestDDv
            oStm.SessionDTB.oJob.JOBtargetDDv = TargetDDv

            oStm.SessionDTB.oJob.JOBrunning = True

            oStm.oLay.LancioBreak = 0

            Call JOBkillTemp()

            Dim oBiggest As TYPES_DB.DDvType = oStm.oDtb.DDv(BiggestDDv)
            Dim oTarget As TYPES_DB.DDvType = oStm.oDtb.DDv(TargetDDv)

            Call ApriCNJ(oStm, oBiggest.CNJ)
            Call ApriCNJ(oStm, oTarget.CNJ)

            Dim Revert2masterBiggest As Boolean = (oBiggest.tenMode = 0)
            Call oBiggest.BAR5Load(oStm, Revert2masterBiggest)

            Dim Revert2masterTarget As Boolean = (oTarget.tenMode = 0)
            Call oTarget.BAR5Load(oStm, Revert2masterTarget)

            ' With filters, JOB02clear(True) clears the target. Without them, the selection is
            ' pushed and reset, the whole target is reinitialized, and the selection is popped
            ' again after JOB02align.
            If UseFilters Then
                Call JOB_02.JOB02clear(oStm, True)
            Else
                Call SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
                Call SelResetAll(oStm, False)

                Call oTarget.InitializeBAR5(oStm, True, True, False, True, -1, False)
            End If

            ' The align result becomes the return value unless a later step throws.
            ris = JOB_02.JOB02align(oStm)

            If Not UseFilters Then
                Call SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)
            End If

            Call ChiudiVRB(oStm)

            Call NLiberaRam(oStm, False, True, False)

            If DB10params.HBMPlogEvents AndAlso (oStm.SessionDTB.oJob.JOBtargetDDv > 0) Then
                Call MemoryStatusGet(oStm)

                msg = "Target = " & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]"
                Dim ActDescr As String = "[" & oStm.SessionDTB.RAMprocess.ToString() & "/" & oStm.SessionDTB.RAMfree.ToString() & "]Mb"

                Call DtbLogSet(oStm, "DC", "DataClear", False, Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]",
                               String.Empty, 0, 0, 0, 0, ActDescr, String.Empty)
            End If

        Catch ex As Exception
            ris = False
            wContinue = False

            If Err.Number = 7 Then
                Call oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, "30061", "DataClear Out of Memory", "JOBlaunch", "DB", msg)

                Throw New BoardServerException(BoardErrorCodes.JobOutOfMemory)
            End If

        Finally
            Call ChiudiVRB(oStm)

            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.SessionDTB.oJob.JOBTotalsNeeded = False
            oStm.SessionDTB.oJob.JOBtargetBlk = 0
            oStm.SessionDTB.oJob.JOBtargetDDv = 0

            If oStm.SessionDTB.oJob.JOBcnj <> 0 Then
                oStm.SessionDTB.oJob.JobVrow = Nothing
            End If

            oStm.SessionDTB.oJob.JOBcnj = 0

            If oStm.SessionDTB.oJob.JOBcnjChanged Then
                DbChanged = True
            End If

            oStm.SessionDTB.oJob.JOBcnjChanged = False
        End Try

        Return ris

    End Function

    ''' <summary>
    ''' Older data-flow launcher. It first scans block algorithms and settings to rule out fast
    ''' modes, then enters JOBlancioFLWstart with an FLWmode. There it runs JOBentsSet and the
    ''' layout checks, and jumps back with a slower mode whenever a condition fails. The chosen path
    ''' ends in JOB02flow or SelJOBexec. Screen entities are saved under Capsuling and written back
    ''' in the Finally, which also resets all job fields.
    ''' </summary>
    Public Sub JOBlancioFLW_BackCompatible(oStm As COMMON_TYPES_NET.oStmType, ByRef Summarize As Boolean, ByRef wDDv As Short, ByRef wContinue As Boolean, LoopOverAllSparsityMembers As Boolean, ByRef DbChanged As Boolean)
        Dim ii As Short
        Dim NewEnts(32) As TYPES_Layout.ODEntsType
        Dim msg As String = String.Empty
        Dim IsScreen As Boolean

        Dim Restore__SessionDTB_NewEnts_nr As Short
        Dim Restore__SessionDTB_NewEnts_prim As Short

        Dim AdvancedModeOk As Boolean
        Dim PD_DDhDictionary As Dictionary(Of Short, TYPES_DB.DDvTypeDims)
        Dim PD_DDhDictionaryTraspose As Dictionary(Of Short, TYPES_DB.DDvTypeDims)
        Dim FLWmode As FLWmodeEnum
        Dim QuickDataRead As Boolean
        Dim QuickDataUpdate As Boolean
        Dim UseLayRubbering As Boolean
        Dim FLWmodeReSumRequired As Boolean

        Dim BoosterLevel As RamBoosterLevel
        Dim NotPatternMode As Boolean = False

        Dim IhaveTotalization As Boolean
        Dim IAmRefTo As Boolean
        Dim ThereAreRuleRecAllr As Boolean

        Try

            ' Under Capsuling, the 32 screen entity slots and both counts are saved for the
            ' Finally. Otherwise NewEnts stays at default values, so the Finally leaves the screen
            ' entities empty and both counts at 0.
            If oStm.SessionDTB.Capsuling Then
                For ii = 1 To 32
                    NewEnts(ii) = oStm.SessionDTB.oScr.Ents(ii)
                Next

                Restore__SessionDTB_NewEnts_nr = oStm.SessionDTB.oScr.EntsNr
                Restore__SessionDTB_NewEnts_prim = oStm.SessionDTB.oScr.EntsNrPrim

            End If

            ' dummyStr "NoLancio" is a one-time request to skip the run: the marker is cleared and
            ' the method returns, but the Finally still runs its reset.
            IsScreen = Not (oStm.dummyStr = "NoLancio")

            If Not IsScreen Then
                oStm.dummyStr = String.Empty
                Exit Sub
            End If

            ' The run flags start cleared; the algorithm scan and DB10params below may switch them
            ' on.
            oStm.SessionDTB.oJob.JOBrunning = True
            oStm.SessionDTB.oJob.JOBassumeNullEqZero = False
            oStm.SessionDTB.oJob.JOBdisableHbmpMode = False
            oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = False

            oStm.oLay.LancioBreak = 0

            Call JOBkillTemp()

            ' For each block, tipo-1 blocks with BlockFunction 8 or 9 mark JobAcrDDe as -1.
            ' Algorithms are lowercased and stripped of spaces. Additive ones with no * or /
            ' disable HBMP and advanced pattern mode, so "a+b" does and "a*b-c" does not. Any
            ' "if(" disables both once the layout has more than one block.
            For ii = 1 To oStm.oLay.BlockNr 'SFC V.2.2.0.1
                If (oStm.oLay.Block(ii).BlockFunction = 8 Or oStm.oLay.Block(ii).BlockFunction = 9) AndAlso
                   (oStm.oLay.Block(ii).tipo = 1) Then

                    oStm.SessionDTB.oJob.JobAcrDDe = -1
                End If

                If Not String.IsNullOrEmpty(oStm.oLay.Block(ii).alg) Then
                    Dim nopLayAlgo As String = Replace(oStm.oLay.Block(ii).alg.ToLower(), " ", "")

                    If nopLayAlgo.Contains("+") OrElse nopLayAlgo.Contains("-") Then
                        If Not nopLayAlgo.Contains("*") AndAlso Not nopLayAlgo.Contains("/") Then
                            oStm.SessionDTB.oJob.JOBdisableHbmpMode = True
                            oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = True
                        End If

                    End If

                    If nopLayAlgo.Contains("if(") AndAlso (oStm.oLay.BlockNr > 1) Then
                        oStm.SessionDTB.oJob.JOBdisableHbmpMode = True
                        oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = True
                    End If

                End If
            Next

            '3-Layout semantic evaluation & Cube navigator
            '------------------------------------------------------------------------------------------------------------------
            '-3.1-assume VARS #NM = 0 if Null ham or han in #VL
            '------------------------------------------------------------------------------------------------------------------

            If DB10params.AssumeNullEqZero Then
                ' Database settings can only add restrictions here; they never re-enable a mode
                ' that the scan disabled.
                oStm.SessionDTB.oJob.JOBassumeNullEqZero = True
            End If

            If DB10params.DisableDataFlowHbmpMode Then
                oStm.SessionDTB.oJob.JOBdisableHbmpMode = True
            End If

            If DB10params.DisablePatternAdvancedMode Then
                oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = True
            End If
            ' Rule state is cleared so JOBentsSet recomputes it from the layout.
            oStm.oLay.RuleDDe = 0
            oStm.oLay.RuleOn = 0
            oStm.oLay.RuleDat = False
            oStm.oLay.RuleAlg = False

            FLWmode = FLWmodeEnum.HBMP

            QuickDataRead = False
            QuickDataUpdate = False

            ' With a single block, an algorithm that contains the letter a anywhere, such as "a"
            ' or "max(b)", is a quick-update candidate. It stays one only when HBMP is allowed,
            ' there is no rule, the DDv is unprotected and GloFormuleFF yields a usable evaluator.
            ' Without an a, the run is a quick read in LargeMatrix mode.
            If oStm.oLay.BlockNr = 1 Then
                If InStr(oStm.oLay.Block(1).alg.ToLower(), "a") > 0 Then
                    QuickDataUpdate = True

                    ' QUICK ALGO PER IL ROW
                    Dim ISCon As Boolean = False

                    If oStm.oLay.Block(1).BlockFunction <> 0 Then
                        ISCon = True
                    End If

                    If DB10params.DisableDataFlowHbmpMode Then
                        QuickDataUpdate = False
                    End If
                    If oStm.oLay.Block(1).RuleIdx > 0 Then QuickDataUpdate = False

                    Dim quickAlgoClean As String = Replace(oStm.oLay.Block(1).alg.ToLower(), " ", "")

                    If oStm.oDtb.DDv(oStm.oLay.Block(1).DDv).prot <> 0 Then QuickDataUpdate = False
                    If Not ISCon And QuickDataUpdate Then
                        Call oStm.EngAlg.GloFormuleFF(oStm, QuickDataUpdate, False)
                        If IsNothing(oStm.EngAlg.ev2) OrElse Not oStm.EngAlg.UseEvaluator Then
                            QuickDataUpdate = False
                        End If
                    End If

                    ' Any BlockFunction on a single block raises the MisuseOfFunctions error;
                    ' because ISCon is set, the evaluator step above was skipped.
                    If ISCon Then
                        Throw New BoardServerException(BoardErrorCodes.MisuseOfFunctions) '3012 = Misuse of Functions
                    End If

                    If QuickDataUpdate Then
                        FLWmode = FLWmodeEnum.HBMP
                    Else
                        FLWmode = FLWmodeEnum.LargeMatrix
                    End If
                Else
                    QuickDataRead = True
                    FLWmode = FLWmodeEnum.LargeMatrix
                End If
            End If

            ' Later tests override earlier ones: summarizing or disabled HBMP gives LargeMatrix,
            ' and a shifted block or NexelON gives CellBased in every case.
            If oStm.SessionDTB.oJob.JOBsummarizing Then
                FLWmode = FLWmodeEnum.LargeMatrix
            End If
            If oStm.SessionDTB.oJob.JOBdisableHbmpMode Then
                FLWmode = FLWmodeEnum.LargeMatrix
            End If

            If oStm.oLay.TraslaBlk <> 0 Then
                FLWmode = FLWmodeEnum.CellBased
            End If

            If oStm.oLay.NexelON Then
                'Attiva la reinterpolazione MatrixMode
                FLWmode = FLWmodeEnum.CellBased
            End If

            '--------------------------------------------------------------------------------------------------------------------
JOBlancioFLWstart:
            '--------------------------------------------------------------------------------------------------------------------

            Select Case FLWmode  'CHECK RAM tot.le riservabile
                ' Each pass through JOBlancioFLWstart maps the current mode to a booster level.
                ' HBMP, Pattern and CellBased run without boosting, and each matrix mode uses its
                ' matching boost.
                Case FLWmodeEnum.HBMP, FLWmodeEnum.Pattern
                    BoosterLevel = RamBoosterLevel.WithoutRamboosting

                Case FLWmodeEnum.LargeMatrix
                    BoosterLevel = RamBoosterLevel.RamboostLargeMatrix

                Case FLWmodeEnum.SmallMatrix
                    BoosterLevel = RamBoosterLevel.RamboostSmallMatrix

                Case FLWmodeEnum.CellBased
                    BoosterLevel = RamBoosterLevel.WithoutRamboosting

            End Select

            ' A layout with no target ends the run. BoosterLevel may come back lowered when a rule
            ' has claimed the aggregation dimension.
            If Not JOBentsSet(oStm, wDDv, True, False, BoosterLevel) Then
                Exit Sub
            End If

            ' Collects the DDe of every screen entity, plus the aggregation dimension unless a
            ' RuleOn 2 rule owns it. This key list is later handed to JOBtpLstClass for the
            ' pattern path.
            Dim JL2_JOBentIdxList As New List(Of Integer)

            For ii = 1 To oStm.SessionDTB.oScr.EntsNr
                JL2_JOBentIdxList.Add(oStm.SessionDTB.oScr.Ents(ii).DDe)
            Next

            If oStm.SessionDTB.oJob.JobAcrDDe > 0 Then
                If oStm.oLay.RuleOn <> 2 Then
                    JL2_JOBentIdxList.Add(oStm.SessionDTB.oJob.JobAcrDDe)
                End If
            End If

            oStm.SessionDTB.oJob.JOBcnjChanged = False

            ' The rubber and transpose dictionaries are kept and passed to
            ' RubberCubeResetToOriginal before several mode changes and again in the Finally.
            UseLayRubbering = NGetLayRubberAndTrasposable(oStm)

            NSetEntsAll(oStm.oDtb, oStm.oLay, oStm.SessionDTB)

            '4.1.1-Carica tutte le ddv layrubber (QUELLE PRESENTI TRA I BLOCCHI)
            '--------------------------------------------------------------------------------------------------------------------
            If UseLayRubbering Then
                PD_DDhDictionary = RubberCubeDo(oStm, False)
            End If
            '4.1.3-Carica tutti i dictionary x le dimensioni dimentiche
            '--------------------------------------------------------------------------------------------------------------------
            If oStm.oLay.PD_TrasposeIn Then
                PD_DDhDictionaryTraspose = PD_Traspose(oStm)
            End If

            '4.3-Clear del semaforo delle entita' in DDe
            '---------------------------------------------------------------------------------------------------------------
            For ii = 1 To oStm.oDtb.DDeNr
                oStm.SessionDTB.oEnt(ii).Index = TYPES_DB.ENTindexEnum.idx
            Next

            Call ChiudiVRB(oStm)
            Call NChkLay(oStm.oDtb, oStm.oLay, oStm.SessionDTB, False, False, False, False)

            ' Semaforo below 2 means the layout check did not pass, so the run ends without any
            ' flow.
            If oStm.oLay.Semaforo < 2 Then
                Exit Sub
            End If

            '------------------------------------------------------------------------------------------------------------------------
            '4.2-Definisce layout operativo e decide se attivare o meno l'hbmp mode
            '------------------------------------------------------------------------------------------------------------------------
            If FLWmode <> FLWmodeEnum.CellBased Then
                ' Outside CellBased, any TotalBy block, ReferTo block or block with a function
                ' forces CellBased and a restart from the label.
                For ii = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(ii).TotalBy Then IhaveTotalization = True
                    If oStm.oLay.Block(ii).IsRefTo <> 0 Then IAmRefTo = True
                    If oStm.oLay.Block(ii).BlockFunction > 0 Then ThereAreRuleRecAllr = True
                Next

                If IhaveTotalization OrElse IAmRefTo OrElse ThereAreRuleRecAllr Then
                    FLWmode = FLWmodeEnum.CellBased

                    GoTo JOBlancioFLWstart
                End If

                ' UseIt 4 blocks with any positive Rofs offset set ModuloAuto. The run then
                ' restarts in CellBased, undoing the transpose first.
                Dim ExternalDatarefed As Boolean = False
                Dim ModuloAuto As Boolean = False

                For ii = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(ii).UseIt = 4 Then
                        ExternalDatarefed = True

                        For ii2 As Short = 1 To 32
                            If oStm.oLay.Block(ii).Rofs(ii2) > 0 Then
                                ModuloAuto = True

                                Exit For
                            End If
                        Next
                    End If
                Next

                If Not ExternalDatarefed And oStm.SessionDTB.oJob.JobAcrDDe < 0 Then
                    ExternalDatarefed = True
                    ModuloAuto = True
                End If

                If ModuloAuto Then
                    FLWmode = FLWmodeEnum.CellBased

                    If oStm.oLay.PD_TrasposeIn Then
                        Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)
                    End If

                    GoTo JOBlancioFLWstart
                End If


                ' Matrix modes need an aggregation dimension that all blocks share. CellBased is
                ' forced in any of these cases: the target is protected, JobAcrDDe is not
                ' positive, or ROWmodeAsk3 returns True. It is also forced when a rule sits on a
                ' dimension other than the first layout entity (RuleOn 1) or the aggregation
                ' dimension (RuleOn 2), or when a source block lacks the aggregation dimension.
                If FLWmode = FLWmodeEnum.LargeMatrix Or FLWmode = FLWmodeEnum.SmallMatrix Then
                    If Not ExternalDatarefed AndAlso oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).prot <> 0 Then
                        ExternalDatarefed = True
                    End If
                    If Not ExternalDatarefed AndAlso oStm.SessionDTB.oJob.JobAcrDDe <= 0 Then
                        ExternalDatarefed = True
                    End If

                    If Not ExternalDatarefed Then
                        ExternalDatarefed = ROWmodeAsk3(oStm)
                    End If

                    If Not ExternalDatarefed Then
                        If ThereAreRuleRecAllr AndAlso oStm.SessionDTB.oJob.JobAcrDDe <= 10 Then
                            ExternalDatarefed = True
                        End If
                    End If

                    If Not ExternalDatarefed Then
                        If oStm.oLay.RuleOn <> 0 AndAlso (oStm.oLay.RuleDDe <> 0) Then
                            If oStm.oLay.RuleOn = 1 AndAlso (oStm.oLay.RuleDDe <> oStm.oLay.Ents(1).DDe) Then
                                ExternalDatarefed = True
                            End If
                            If oStm.oLay.RuleOn = 2 AndAlso (oStm.oLay.RuleDDe <> oStm.SessionDTB.oJob.JobAcrDDe) Then
                                ExternalDatarefed = True
                            End If
                        End If
                    End If


                    ' jj1 is the layout column where the target block holds JobAcrDDe. Any other
                    ' block with a DDv whose FisDDe in that column is 0 lacks the aggregation
                    ' dimension.
                    If Not ExternalDatarefed Then
                        Dim jj1 As Short = 0

                        ii = oStm.SessionDTB.oJob.JOBtargetBlk
                        For jj2 As Short = 1 To oStm.oLay.EntsNr
                            If oStm.oLay.Block(ii).FisDDe(jj2) = oStm.SessionDTB.oJob.JobAcrDDe Then
                                jj1 = jj2
                                Exit For
                            End If
                        Next

                        For ii = 1 To oStm.oLay.BlockNr 'SFC V.3.0.2.1
                            If ii <> oStm.SessionDTB.oJob.JOBtargetBlk AndAlso oStm.oLay.Block(ii).DDv > 0 AndAlso oStm.oLay.Block(ii).FisDDe(jj1) = 0 Then
                                ExternalDatarefed = True

                                Exit For
                            End If
                        Next
                    End If

                    If ExternalDatarefed Then
                        FLWmode = FLWmodeEnum.CellBased

                        If oStm.oLay.PD_TrasposeIn Then
                            Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)
                        End If

                        GoTo JOBlancioFLWstart
                    End If

                End If
            End If
            '------------------------------------------------------------------------------------------------------------------
            '6-Start FLOW <<<---------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------------------

            Call aam(oStm)
            '07-10-2009
            Call ApriVRB(oStm, True)

            '-A-Inizializzazione variabili up dal layout (tolta la direttiva )
            'Questa sezione va prima del caricamento dei blocchi....
            '------------------------------------------------------------------------------------------------------------------
            For ii = 1 To oStm.oLay.BlockNr
                ' BlockFunction 8, 9 or 200 on a tipo-1 block sets WintOn to 7, which makes
                ' Frcst_Do run. On other blocks the function is cleared to 0 in the layout itself,
                ' so it stays cleared if the flow restarts.
                If oStm.oLay.Block(ii).IsTwinQDR Then oStm.oLay.ContainsTwinQDR = True

                If (oStm.oLay.Block(ii).BlockFunction = 8 OrElse oStm.oLay.Block(ii).BlockFunction = 9 OrElse oStm.oLay.Block(ii).BlockFunction = 200) Then
                    If oStm.oLay.Block(ii).tipo = 1 Then
                        oStm.oLay.WintOn = 7

                        'Attivo sempre l'aggregazione totale progressiva utenze....
                    Else
                        oStm.oLay.Block(ii).BlockFunction = 0
                    End If
                End If
            Next

            If oStm.oLay.WintOn > 0 Then
                Call Frcst_Do(oStm, 0, False)
            End If

            AdvancedModeOk = False
            FLWmodeReSumRequired = False

            ' Quick update needs only block 1's BAR5 store, and the mode analysis below is
            ' skipped.
            If QuickDataUpdate Then
                With oStm.oDtb.DDv(oStm.oLay.Block(1).DDv)
                    Dim Revert2master As Boolean = (.tenMode = 0)

                    .BAR5Load(oStm, Revert2master)
                End With

            Else
                Dim DdvList As New List(Of TYPES_DB.DDvType)

                ' HBMP first tries advanced mode. A two-block layout whose second block has an
                ' algorithm also tries the re-summarize path. Any rule disables both.
                If FLWmode = FLWmodeEnum.HBMP Then  'SFC V.2.1.0.1
                    AdvancedModeOk = True

                    If oStm.oLay.BlockNr = 2 AndAlso Not String.IsNullOrEmpty(oStm.oLay.Block(2).alg) Then
                        FLWmodeReSumRequired = True
                    End If

                    If oStm.oLay.RuleOn > 0 Then
                        AdvancedModeOk = False
                        FLWmodeReSumRequired = False
                    End If

                    For ii = 1 To oStm.oLay.BlockNr
                        If oStm.oLay.Block(ii).DDv > 0 And Not DdvList.Contains(oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv)) Then
                            ' In VB, True is -1, so nrd + (JobAcrDDe <> 0) equals 1 for nrd 1
                            ' without aggregation or for nrd 2 with aggregation. For example, nrd
                            ' 2 and JobAcrDDe 5 give 2 - 1 = 1. Because And binds tighter than Or,
                            ' the second test is CNJ > 0 together with nrd = nrj. Either test
                            ' disables advanced mode.
                            If (oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrd + (oStm.SessionDTB.oJob.JobAcrDDe <> 0)) = 1 _
                               Or oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).CNJ > 0 And oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrd = oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrj Then

                                AdvancedModeOk = False  ' 2-DBindepStorage() allowed with sparsity and CNJ<>0
                            End If

                            ' Protected DDvs disable both modes and are left out of DdvList, so
                            ' they never count toward the two-DDv re-summarize rule.
                            If oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).prot <> 0 Then
                                AdvancedModeOk = False
                                FLWmodeReSumRequired = False
                            Else
                                DdvList.Add(oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv))
                            End If
                        End If

                        ' Only BlockFunction 0 and 2 are compatible with these modes.
                        Select Case oStm.oLay.Block(ii).BlockFunction
                            Case 0, 2
                                'DO NOTHING
                            Case Else
                                AdvancedModeOk = False
                                FLWmodeReSumRequired = False

                        End Select
                    Next

                    ' Re-summarize needs exactly two distinct unprotected DDvs. If the second one
                    ' has a conjoint and sparsity members are not all looped, each of its first
                    ' nrj dimensions must match a dimension of the first DDv. A match means an
                    ' equal DDe, a DDr whose idxl and idxm map through EntTbl to a first-DDv
                    ' dimension and this dimension, or a positive DDeSingIdx. The first unmatched
                    ' dimension cancels re-summarize.
                    If FLWmodeReSumRequired Then
                        If DdvList.Count <> 2 Then
                            FLWmodeReSumRequired = False
                        Else
                            If (DdvList(1).CNJ > 0) AndAlso Not LoopOverAllSparsityMembers Then
                                Dim HasNoEqual As Boolean

                                For ii1 As Short = 1 To DdvList(1).Dims.nrj
                                    HasNoEqual = False

                                    For jj1 As Short = 1 To DdvList(0).Dims.nrd
                                        If DdvList(1).Dims.DDe(ii1) = DdvList(0).Dims.DDe(jj1) Then
                                            HasNoEqual = True
                                            Exit For
                                        End If
                                    Next

                                    If Not HasNoEqual Then
                                        For jj1 As Short = 1 To DdvList(0).Dims.nrd
                                            For jj2 As Short = 1 To oStm.oDtb.DDrNr
                                                If oStm.oDtb.EntTbl(oStm.oDtb.DDr(jj2).idxl) = DdvList(0).Dims.DDe(jj1) _
                                                    AndAlso oStm.oDtb.EntTbl(oStm.oDtb.DDr(jj2).idxm) = DdvList(1).Dims.DDe(ii1) Then

                                                    HasNoEqual = True
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    End If

                                    If Not HasNoEqual Then
                                        If oStm.SessionDTB.DDeSingIdx(DdvList(1).Dims.DDe(ii1)) > 0 Then
                                            HasNoEqual = True
                                        End If
                                    End If

                                    If Not HasNoEqual Then
                                        FLWmodeReSumRequired = False

                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' Advanced mode also needs all listed DDvs to share nrd and nrj, and to have
                    ' the same DDe and isj at each position.
                    If AdvancedModeOk Then
                        For ii1 As Short = 0 To CShort(DdvList.Count - 1)
                            For jj1 As Short = ii1 + 1 To CShort(DdvList.Count - 1)
                                If DdvList(ii1).Dims.nrd <> DdvList(jj1).Dims.nrd _
                                    Or DdvList(ii1).Dims.nrj <> DdvList(jj1).Dims.nrj Then

                                    AdvancedModeOk = False
                                    Exit For
                                End If

                                For ii2 As Short = 1 To DdvList(ii1).Dims.nrd
                                    If DdvList(ii1).Dims.DDe(ii2) <> DdvList(jj1).Dims.DDe(ii2) _
                                        Or DdvList(ii1).Dims.isj(ii2) <> DdvList(jj1).Dims.isj(ii2) Then

                                        AdvancedModeOk = False
                                        Exit For
                                    End If
                                Next
                            Next

                            If Not AdvancedModeOk Then
                                Exit For
                            End If
                        Next
                    End If

                    ' Formulas are compiled once for these paths; a missing ev2 or formula turns
                    ' both paths off.
                    If AdvancedModeOk Or FLWmodeReSumRequired Then

                        Call oStm.EngAlg.GloFormuleFF(oStm, QuickDataUpdate, False)

                        If IsNothing(oStm.EngAlg.ev2) OrElse IsNothing(oStm.EngAlg.formula) Then  'Questo controllo va fatto su ev2 & formula
                            AdvancedModeOk = False
                            FLWmodeReSumRequired = False
                        End If
                    End If

                    ' When neither fast path applies, the session keys are turned into a tpLst. If
                    ' that fails or the list is empty, the run restarts in LargeMatrix. Otherwise
                    ' Pattern without boosting is chosen. With an aggregation dimension the run
                    ' restarts from the label so JOBentsSet is redone; without one it continues in
                    ' this pass.
                    If Not AdvancedModeOk And Not FLWmodeReSumRequired Then
                        '2.2.2-copia lista sessione in un'array temporanea
                        Try
                            oStm.SessionDTB.oJob.tpLst = New JOB_02.JOBtpLstClass(oStm, JL2_JOBentIdxList).GetJOBtpLst()
                        Catch ex As Exception
                            oStm.SessionDTB.oJob.tpLst = Nothing
                        End Try

                        If IsNothing(oStm.SessionDTB.oJob.tpLst) OrElse (oStm.SessionDTB.oJob.tpLst.Count = 0) Then
                            FLWmode = FLWmodeEnum.LargeMatrix
                            GoTo JOBlancioFLWstart

                        Else  'SFC 3149 rev. //2-org.to try by pattern
                            FLWmode = FLWmodeEnum.Pattern
                            BoosterLevel = RamBoosterLevel.WithoutRamboosting

                            If oStm.SessionDTB.oJob.JobAcrDDe > 0 Then
                                GoTo JOBlancioFLWstart
                            End If

                        End If

                    End If
                End If

                ' Fast paths load every listed DDv, reverting to master where tenMode is 0. Other
                ' modes build fresh temporary arrays and load the blocks through NBlocchi.
                If AdvancedModeOk Or FLWmodeReSumRequired Then
                    For Each dv In DdvList
                        Dim Revert2master As Boolean = (dv.tenMode = 0)

                        dv.BAR5Load(oStm, Revert2master)
                    Next

                Else
                    'SFC 4086
                    oStm.SessionDTB.oJob.jarr128tmp = New Dictionary(Of Short, List(Of Decimal()))
                    oStm.SessionDTB.oJob.jarr064tmp = New Dictionary(Of Short, List(Of Double()))

                    oStm.SessionDTB.oJob.JarrModTmpAll = New Dictionary(Of Short, Short())
                    oStm.SessionDTB.oJob.JarrModTmpDay = New Dictionary(Of Short, Short())

                    '-------------------------------------------------------------------------------------------------------------------
                    NBlocchi(oStm, Nothing, False)

                    ' The comparison yields a Boolean, and True becomes -1 in the And, so the
                    ' result equals LancioBreak when the level matches and 0 otherwise. For
                    ' example, LancioBreak 1 at the large-matrix boost falls back to SmallMatrix,
                    ' and at the small-matrix boost to CellBased; each fallback clears LancioBreak
                    ' first.
                    If (oStm.oLay.LancioBreak And (BoosterLevel = RamBoosterLevel.RamboostLargeMatrix)) <> 0 Then
                        oStm.oLay.LancioBreak = 0

                        FLWmode = FLWmodeEnum.SmallMatrix
                        GoTo JOBlancioFLWstart

                    ElseIf (oStm.oLay.LancioBreak And (BoosterLevel = RamBoosterLevel.RamboostSmallMatrix)) <> 0 Then
                        oStm.oLay.LancioBreak = 0

                        FLWmode = FLWmodeEnum.CellBased
                        GoTo JOBlancioFLWstart
                    End If

                End If

            End If

            ' The rule vocabulary is reset with argument 2 before any flow runs.
            If oStm.oLay.RuleDDe > 0 Then
                Call A_Sel_Rules_Do_A(oStm, 2)
            End If

            ' A break that triggered no fallback, such as one raised without boosting, ends the
            ' run.
            If oStm.oLay.LancioBreak <> 0 Then
                Exit Sub
            End If

            '------------------------------------------------------------------------------------------------------------------------
            '4.5-Scelta FLOW
            '------------------------------------------------------------------------------------------------------------------------
            FLWmode = FLWmodeEnum.HBMP

            ' FLWmode is set to HBMP only for the log; the path itself is chosen by the flags.
            ' Re-summarize calls JOB02flow with its third argument True. Advanced mode or quick
            ' update calls it normally, and a False result restarts in CellBased with quick update
            ' off. Otherwise the mode follows tpLst and the booster level, and SelJOBexec receives
            ' True for quick reads, summaries or non-pattern runs.
            If FLWmodeReSumRequired Then
                Call JOB_02.JOB02flow(oStm, False, True, False, False, False, False)

            ElseIf AdvancedModeOk Or QuickDataUpdate Then
                If Not JOB_02.JOB02flow(oStm, QuickDataUpdate, False, False, False, False, False) Then
                    FLWmode = FLWmodeEnum.CellBased

                    QuickDataUpdate = False
                    GoTo JOBlancioFLWstart
                End If

            Else
                If (IsNothing(oStm.SessionDTB.oJob.tpLst) OrElse oStm.SessionDTB.oJob.tpLst.Count = 0) Or oStm.SessionDTB.oJob.JOBdisableHbmpMode Then
                    NotPatternMode = True
                End If

                If Not NotPatternMode Then
                    FLWmode = FLWmodeEnum.Pattern
                Else
                    Select Case BoosterLevel
                        Case RamBoosterLevel.RamboostLargeMatrix
                            FLWmode = FLWmodeEnum.LargeMatrix
                        Case RamBoosterLevel.RamboostSmallMatrix
                            FLWmode = FLWmodeEnum.SmallMatrix
                        Case RamBoosterLevel.WithoutRamboosting
                            FLWmode = FLWmodeEnum.CellBased
                    End Select
                End If

                Call SelJOBexec(oStm, QuickDataRead Or oStm.SessionDTB.oJob.JOBsummarizing Or NotPatternMode)
            End If

            ' Support files are closed and RAM is freed before logging, so the RAM figures are
            ' read after the release.
            Call ChiudiVRB(oStm)

            Call NLiberaRam(oStm, False, True, False)

            If DB10params.HBMPlogEvents AndAlso (oStm.SessionDTB.oJob.JOBtargetDDv > 0) Then
                Call MemoryStatusGet(oStm)

                msg = "Target = " & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]"

                Dim EvalFlag As String

                ' A "+" after the mode name in the log marks runs where the evaluator existed and
                ' was in use.
                If Not IsNothing(oStm.EngAlg.ev2) AndAlso oStm.EngAlg.UseEvaluator Then
                    EvalFlag = "+"
                Else
                    EvalFlag = String.Empty
                End If

                Dim ActDescr As String = "[" & oStm.SessionDTB.RAMprocess.ToString() & "/" & oStm.SessionDTB.RAMfree.ToString() & "]Mb"

                Call DtbLogSet(oStm, "DF", "DataFlow", False, Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]",
                               String.Empty, 0, 0, 0, 0, ActDescr, FLWmode.ToString() & EvalFlag)
            End If

        Catch ex As Exception
            ' Error 7 is logged as a data-flow out-of-memory event and rethrown; other errors only
            ' clear wContinue.
            wContinue = False

            If Err.Number = 7 Then
                Call oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, "30060", "DataFlow Out of Memory", "JOBlaunch", "DB", msg)

                Throw New BoardServerException(BoardErrorCodes.JobOutOfMemory)
            End If

        Finally
            ' Rubber and transpose changes are undone even after a failure, before the job fields
            ' are zeroed.
            If UseLayRubbering Then Call RubberCubeResetToOriginal(oStm, PD_DDhDictionary)
            If oStm.oLay.PD_TrasposeIn Then Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)

            Call ChiudiVRB(oStm)
            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.SessionDTB.oJob.JOBTotalsNeeded = False
            oStm.SessionDTB.oJob.JOBassumeNullEqZero = False
            oStm.SessionDTB.oJob.JOBdisableHbmpMode = False
            oStm.SessionDTB.oJob.JOBtargetBlk = 0
            oStm.SessionDTB.oJob.JOBtargetDDv = 0

            If oStm.SessionDTB.oJob.JOBcnj <> 0 Then
                oStm.SessionDTB.oJob.JobVrow = Nothing
            End If

            oStm.SessionDTB.oJob.JOBcnj = 0

            If oStm.SessionDTB.oJob.JOBcnjChanged Then
                DbChanged = True
            End If
            oStm.SessionDTB.oJob.JOBcnjChanged = False

            ' The whole screen entity array, including slot 0, is cleared before the saved slots 1
            ' to 32 and both counts are copied back.
            Array.Clear(oStm.SessionDTB.oScr.Ents, 0, oStm.SessionDTB.oScr.Ents.Length)

            For ii = 1 To 32
                oStm.SessionDTB.oScr.Ents(ii) = NewEnts(ii)
            Next

            oStm.SessionDTB.oScr.EntsNr = Restore__SessionDTB_NewEnts_nr
            oStm.SessionDTB.oScr.EntsNrPrim = Restore__SessionDTB_NewEnts_prim

        End Try

    End Sub

    ''' <summary>
    ''' Current data-flow launcher. Compared with the older one, it also handles "@" algorithms
    ''' through UseCalcEX, ModeH 8 and ten-mode targets, which may only use HBMP. It adds a join
    ''' shortcut for three-block layouts and, in advanced mode, an alignment step that builds
    ''' virtual cubes so each source matches the target's dimensions. TryForceHBMP relaxes several
    ''' checks that would otherwise fall back to CellBased.
    ''' </summary>
    Public Sub JOBlancioFLW(oStm As COMMON_TYPES_NET.oStmType, ByRef Summarize As Boolean, ByRef wDDv As Short, ByRef wContinue As Boolean, LoopOverAllSparsityMembers As Boolean, ByRef DbChanged As Boolean, TryForceHBMP As Boolean)
        Dim ii As Short
        Dim NewEnts(32) As TYPES_Layout.ODEntsType
        Dim msg As String = String.Empty
        Dim IsScreen As Boolean

        Dim Restore__SessionDTB_NewEnts_nr As Short
        Dim Restore__SessionDTB_NewEnts_prim As Short

        Dim AdvancedModeOk As Boolean
        Dim PD_DDhDictionary As Dictionary(Of Short, TYPES_DB.DDvTypeDims)
        Dim PD_DDhDictionaryTraspose As Dictionary(Of Short, TYPES_DB.DDvTypeDims)
        Dim FLWmode As FLWmodeEnum
        Dim QuickDataRead As Boolean
        Dim QuickDataUpdate As Boolean
        Dim UseLayRubbering As Boolean
        Dim FLWmodeReSumRequired As Boolean

        Dim BoosterLevel As RamBoosterLevel
        Dim NotPatternMode As Boolean = False
        Dim ThereAreRuleRecAllr As Boolean
        Dim QdrDDe As Short

        Dim IsSingleDB As Boolean = False

        Try
            If oStm.SessionDTB.Capsuling Then
                For ii = 1 To 32
                    NewEnts(ii) = oStm.SessionDTB.oScr.Ents(ii)
                Next

                Restore__SessionDTB_NewEnts_nr = oStm.SessionDTB.oScr.EntsNr
                Restore__SessionDTB_NewEnts_prim = oStm.SessionDTB.oScr.EntsNrPrim

            End If

            IsScreen = Not (oStm.dummyStr = "NoLancio")

            If Not IsScreen Then
                oStm.dummyStr = String.Empty
                Exit Sub
            End If

            oStm.SessionDTB.oJob.JOBrunning = True
            oStm.SessionDTB.oJob.JOBassumeNullEqZero = False
            oStm.SessionDTB.oJob.JOBdisableHbmpMode = False
            oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = False
            oStm.SessionDTB.oJob.LoopOverAllSparsityMembers = LoopOverAllSparsityMembers

            oStm.oLay.LancioBreak = 0

            Call JOBkillTemp()

            For ii = 1 To oStm.oLay.BlockNr
                If (oStm.oLay.Block(ii).BlockFunction = 8 OrElse oStm.oLay.Block(ii).BlockFunction = 9 OrElse oStm.oLay.Block(ii).BlockFunction = 200) Then
                    If oStm.oLay.Block(ii).tipo = 1 Then
                        oStm.SessionDTB.oJob.JobAcrDDe = -1
                    End If
                End If

                If Not String.IsNullOrEmpty(oStm.oLay.Block(ii).alg) Then
                    Dim nopLayAlgo As String = Replace(oStm.oLay.Block(ii).alg.ToLower(), " ", "")

                    ' An algorithm that starts with @, has no | and passes
                    ' ParseTitleIsReservedKeyword is left as it is. Anything else switches on
                    ' UseCalcEX, with the text after @ as its arguments and the block algorithm
                    ' replaced by "a"; for example, "@x|y" gives the arguments "x|y".
                    If nopLayAlgo.Trim.StartsWith("@") Then  'sfc 9380

                        If Not nopLayAlgo.Contains("|") AndAlso ParseTitleIsReservedKeyword(oStm, nopLayAlgo, False, True) Then
                            ' IT'S A DDR NAME
                        Else
                            oStm.EngAlg.UseCalcEX = True
                            oStm.EngAlg.UseCalcEXargs = nopLayAlgo.Remove(0, 1).Trim
                            oStm.oLay.Block(ii).alg = "a"
                        End If
                    End If

                    ' ByCellBaseRequired detects additive constants and numeric IF arguments.
                    ' Unless TryForceHBMP is set, they disable HBMP and advanced pattern mode.
                    If Not TryForceHBMP AndAlso ByCellBaseRequired(nopLayAlgo) Then  ' force mode
                        oStm.SessionDTB.oJob.JOBdisableHbmpMode = True
                        oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = True
                    End If

                End If

            Next

            '3-Layout semantic evaluation & Cube navigator
            '------------------------------------------------------------------------------------------------------------------
            '-3.1-assume VARS #NM = 0 if Null ham or han in #VL
            '------------------------------------------------------------------------------------------------------------------

            If DB10params.AssumeNullEqZero Then
                oStm.SessionDTB.oJob.JOBassumeNullEqZero = True
            End If

            ' ModeH 8 disables HBMP here and forces CellBased further down.
            If DB10params.DisableDataFlowHbmpMode Or DB10params.ModeH = 8 Then
                oStm.SessionDTB.oJob.JOBdisableHbmpMode = True
            End If

            If DB10params.DisablePatternAdvancedMode Then
                oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = True
            End If

            ' A tipo-1 block whose biggest DDv has tenMode sets IsSingleDB and forces
            ' TryForceHBMP. From then on, any mode other than HBMP at the label ends the run
            ' without a flow.
            For iBlk As Short = 1 To oStm.oLay.BlockNr
                If oStm.oLay.Block(iBlk).tipo = 1 Then
                    Dim iBigDDv As Short = GetBiggestDDvByNam(oStm.oDtb, oStm.oLay.Block(iBlk).nam)

                    If iBigDDv > 0 AndAlso oStm.oDtb.DDv(iBigDDv).tenMode > 0 Then
                        IsSingleDB = True
                        TryForceHBMP = True
                        Exit For
                    End If
                End If
            Next

            oStm.oLay.RuleDDe = 0
            oStm.oLay.RuleOn = 0
            oStm.oLay.RuleDat = False
            oStm.oLay.RuleAlg = False

            FLWmode = FLWmodeEnum.HBMP

            QuickDataRead = False
            QuickDataUpdate = False

            ' The quick analysis is skipped when an @ algorithm has switched on UseCalcEX.
            If oStm.oLay.BlockNr = 1 AndAlso Not oStm.EngAlg.UseCalcEX Then
                If InStr(oStm.oLay.Block(1).alg.ToLower(), "a") > 0 Then
                    QuickDataUpdate = True

                    ' QUICK ALGO PER IL ROW
                    Dim ISCon As Boolean = False

                    If oStm.oLay.Block(1).BlockFunction <> 0 Then
                        ISCon = True
                    End If

                    If DB10params.DisableDataFlowHbmpMode Then
                        QuickDataUpdate = False
                    End If
                    If oStm.oLay.Block(1).RuleIdx > 0 Then QuickDataUpdate = False

                    Dim quickAlgoClean As String = Replace(oStm.oLay.Block(1).alg.ToLower(), " ", "")

                    If oStm.oDtb.DDv(oStm.oLay.Block(1).DDv).prot <> 0 Then QuickDataUpdate = False
                    If Not ISCon And QuickDataUpdate Then
                        Call oStm.EngAlg.GloFormuleFF(oStm, QuickDataUpdate, False)
                        If IsNothing(oStm.EngAlg.ev2) OrElse Not oStm.EngAlg.UseEvaluator Then
                            QuickDataUpdate = False
                        End If
                    End If

                    If ISCon Then
                        Throw New BoardServerException(BoardErrorCodes.MisuseOfFunctions) '3012 = Misuse of Functions
                    End If

                    If QuickDataUpdate Then
                        FLWmode = FLWmodeEnum.HBMP
                    Else
                        FLWmode = FLWmodeEnum.LargeMatrix
                    End If
                Else
                    QuickDataRead = True
                    FLWmode = FLWmodeEnum.LargeMatrix
                End If
            End If

            If oStm.SessionDTB.oJob.JOBsummarizing Then
                FLWmode = FLWmodeEnum.LargeMatrix
            End If
            If oStm.SessionDTB.oJob.JOBdisableHbmpMode Then
                FLWmode = FLWmodeEnum.LargeMatrix
            End If

            If oStm.oLay.TraslaBlk <> 0 Then
                FLWmode = FLWmodeEnum.CellBased
            End If

            If oStm.oLay.NexelON Then
                'Attiva la reinterpolazione MatrixMode
                FLWmode = FLWmodeEnum.CellBased
            End If

            ' ModeH 8 sets CellBased last, overriding every choice above.
            If DB10params.ModeH = 8 Then
                FLWmode = FLWmodeEnum.CellBased
            End If

            '--------------------------------------------------------------------------------------------------------------------
JOBlancioFLWstart:
            '--------------------------------------------------------------------------------------------------------------------

            If IsSingleDB AndAlso FLWmode <> FLWmodeEnum.HBMP Then  ' forza solo la datamatrix....
                ' Leaves before JOBentsSet, so no target is set; the Finally still resets state
                ' and restores the screen entities.
                Exit Sub
            End If

            Select Case FLWmode  'CHECK RAM tot.le riservabile
                Case FLWmodeEnum.HBMP, FLWmodeEnum.Pattern
                    BoosterLevel = RamBoosterLevel.WithoutRamboosting

                Case FLWmodeEnum.LargeMatrix
                    BoosterLevel = RamBoosterLevel.RamboostLargeMatrix

                Case FLWmodeEnum.SmallMatrix
                    BoosterLevel = RamBoosterLevel.RamboostSmallMatrix

                Case FLWmodeEnum.CellBased
                    BoosterLevel = RamBoosterLevel.WithoutRamboosting

            End Select

            If Not JOBentsSet(oStm, wDDv, True, False, BoosterLevel) Then
                Exit Sub
            End If

            Dim JL2_JOBentIdxList As New List(Of Integer)

            For ii = 1 To oStm.SessionDTB.oScr.EntsNr
                JL2_JOBentIdxList.Add(oStm.SessionDTB.oScr.Ents(ii).DDe)
            Next

            If oStm.SessionDTB.oJob.JobAcrDDe > 0 Then
                If oStm.oLay.RuleOn <> 2 Then
                    JL2_JOBentIdxList.Add(oStm.SessionDTB.oJob.JobAcrDDe)
                End If
            End If

            oStm.SessionDTB.oJob.JOBcnjChanged = False

            UseLayRubbering = NGetLayRubberAndTrasposable(oStm)

            NSetEntsAll(oStm.oDtb, oStm.oLay, oStm.SessionDTB)

            '4.1.1-Carica tutte le ddv layrubber (QUELLE PRESENTI TRA I BLOCCHI)
            '--------------------------------------------------------------------------------------------------------------------
            If UseLayRubbering Then
                PD_DDhDictionary = RubberCubeDo(oStm, False)
            End If
            '4.1.3-Carica tutti i dictionary x le dimensioni dimentiche
            '--------------------------------------------------------------------------------------------------------------------
            If oStm.oLay.PD_TrasposeIn Then
                PD_DDhDictionaryTraspose = PD_Traspose(oStm)
            End If

            '4.3-Clear del semaforo delle entita' in DDe
            '---------------------------------------------------------------------------------------------------------------
            For ii = 1 To oStm.oDtb.DDeNr
                oStm.SessionDTB.oEnt(ii).Index = TYPES_DB.ENTindexEnum.idx
            Next

            Call ChiudiVRB(oStm)
            Call NChkLay(oStm.oDtb, oStm.oLay, oStm.SessionDTB, False, False, False, False)

            If oStm.oLay.Semaforo < 2 Then
                Exit Sub
            End If

            ' SomethingElseWrite is True when a single block is a quick read or holds data, or
            ' when any non-target block has a non-empty DDv. An error while probing ends the run.
            Dim SomethingElseWrite As Boolean = False

            Try
                If oStm.oLay.BlockNr = 1 Then
                    If QuickDataRead OrElse (Not oStm.oLay.Block(1).oDDv.IsEmpty(False)) Then
                        SomethingElseWrite = True
                    End If
                Else
                    For ii = 1 To oStm.oLay.BlockNr 'SFC V.3.0.2.1
                        If ii <> oStm.SessionDTB.oJob.JOBtargetBlk AndAlso Not IsNothing(oStm.oLay.Block(ii).oDDv) AndAlso Not oStm.oLay.Block(ii).oDDv.IsEmpty(False) Then
                            SomethingElseWrite = True

                            Exit For
                        End If
                    Next
                End If

            Catch
                Exit Sub
            End Try

            ' Join shortcut: it applies with JoinMode, three blocks, the third block as target, a
            ' tenMode 0 target with typ at most 4, and both sources having fewer dimensions than
            ' the target. JOB02join_STD then runs and flow selection is skipped. For example,
            ' sources of 2 and 3 dimensions into a 4-dimension target qualify, but a 4-dimension
            ' source does not.
            If oStm.SessionDTB.oJob.JoinMode AndAlso oStm.oLay.BlockNr = 3 AndAlso
               oStm.SessionDTB.oJob.JOBtargetBlk = 3 AndAlso oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).tenMode = 0 AndAlso
               oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).typ <= 4 Then

                Dim JoinAmongSameTimeGranularity_model As Boolean = True

                For ii = 1 To oStm.oLay.BlockNr - 1
                    If oStm.oLay.Block(ii).DDv = 0 Then
                        JoinAmongSameTimeGranularity_model = False
                        Exit For

                    ElseIf oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrd >= oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).Dims.nrd Then
                        JoinAmongSameTimeGranularity_model = False
                        Exit For
                    End If
                Next

                If JoinAmongSameTimeGranularity_model Then
                    Call oStm.EngAlg.GloFormuleFF(oStm, False, False)
                    FLWmode = FLWmodeEnum.JOIN

                    Call JOB_02.JOB02join_STD(oStm)

                    GoTo JOBlancioFLWexit
                End If
            End If

            '------------------------------------------------------------------------------------------------------------------------
            '4.2-Definisce layout operativo e decide se attivare o meno l'hbmp mode
            '------------------------------------------------------------------------------------------------------------------------
            If FLWmode <> FLWmodeEnum.CellBased Then
                ' Here only BlockFunction above 2 forces CellBased; functions 1 and 2 remain
                ' eligible.
                For ii = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(ii).BlockFunction > 2 Then
                        ThereAreRuleRecAllr = True
                    End If
                Next

                If ThereAreRuleRecAllr Then
                    FLWmode = FLWmodeEnum.CellBased

                    GoTo JOBlancioFLWstart
                End If

                ' External data means a non-empty DDv on a block whose DDv differs from the
                ' target, with no ReferTo. UseIt 4 blocks count only when TryForceHBMP is set.
                Dim ExternalDatarefed As Boolean = False

                For ii = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(ii).DDv <> oStm.SessionDTB.oJob.JOBtargetDDv Then
                        Dim blk01_UseIt_ForceHbmp As Boolean = (oStm.oLay.Block(ii).UseIt = 4 AndAlso Not TryForceHBMP)

                        If Not IsNothing(oStm.oLay.Block(ii).oDDv) AndAlso (Not oStm.oLay.Block(ii).oDDv.IsEmpty(False)) AndAlso Not blk01_UseIt_ForceHbmp AndAlso IsNothing(oStm.oLay.Block(ii).ReferTo) Then
                            ExternalDatarefed = True
                        End If
                    End If
                Next

                ' Without external data: if nothing else is written and the target is empty, the
                ' run ends; if something else is written, it restarts in CellBased; if the target
                ' holds data, it continues.
                If Not ExternalDatarefed Then
                    If Not SomethingElseWrite Then
                        If oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).IsEmpty(False) Then
                            Exit Sub
                        End If
                    Else
                        FLWmode = FLWmodeEnum.CellBased

                        If oStm.oLay.PD_TrasposeIn Then
                            Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)
                        End If

                        GoTo JOBlancioFLWstart
                    End If
                End If

                ' ModuloAuto_usato is set by a UseIt 4 block with a positive Rofs in a layout of
                ' fewer than 3 blocks. It forces CellBased unless TryForceHBMP is set and external
                ' data exists.
                Dim ModuloAuto_presente As Boolean = False
                Dim ModuloAuto_usato As Boolean = False

                For ii = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(ii).UseIt = 4 Then
                        For ii2 As Short = 1 To 32
                            If oStm.oLay.Block(ii).Rofs(ii2) > 0 Then
                                If oStm.oLay.BlockNr < 3 Then
                                    ModuloAuto_usato = True
                                End If

                                Exit For
                            End If
                        Next
                    End If
                Next

                If Not ModuloAuto_presente And oStm.SessionDTB.oJob.JobAcrDDe < 0 Then
                    ModuloAuto_presente = True
                    ModuloAuto_usato = True
                End If

                If ModuloAuto_usato Then
                    If Not TryForceHBMP OrElse Not ExternalDatarefed Then
                        FLWmode = FLWmodeEnum.CellBased

                        If oStm.oLay.PD_TrasposeIn Then
                            Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)
                        End If

                        GoTo JOBlancioFLWstart
                    End If
                End If

                ' Applies the older launcher's matrix-mode checks, recorded in
                ' ModuloAuto_presente; any one of them restarts in CellBased.
                If FLWmode = FLWmodeEnum.LargeMatrix Or FLWmode = FLWmodeEnum.SmallMatrix Then
                    If Not ModuloAuto_presente AndAlso oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).prot <> 0 Then
                        ModuloAuto_presente = True
                    End If
                    If Not ModuloAuto_presente AndAlso oStm.SessionDTB.oJob.JobAcrDDe <= 0 Then
                        ModuloAuto_presente = True
                    End If

                    If Not ModuloAuto_presente Then
                        ModuloAuto_presente = ROWmodeAsk3(oStm)
                    End If

                    If Not ModuloAuto_presente Then
                        If ThereAreRuleRecAllr AndAlso oStm.SessionDTB.oJob.JobAcrDDe <= 10 Then
                            ModuloAuto_presente = True
                        End If
                    End If

                    If Not ModuloAuto_presente Then
                        If oStm.oLay.RuleOn <> 0 AndAlso (oStm.oLay.RuleDDe <> 0) Then
                            If oStm.oLay.RuleOn = 1 AndAlso (oStm.oLay.RuleDDe <> oStm.oLay.Ents(1).DDe) Then
                                ModuloAuto_presente = True
                            End If
                            If oStm.oLay.RuleOn = 2 AndAlso (oStm.oLay.RuleDDe <> oStm.SessionDTB.oJob.JobAcrDDe) Then
                                ModuloAuto_presente = True
                            End If
                        End If
                    End If

                    If Not ModuloAuto_presente Then
                        Dim jj1 As Short = 0

                        ii = oStm.SessionDTB.oJob.JOBtargetBlk
                        For jj2 As Short = 1 To oStm.oLay.EntsNr
                            If oStm.oLay.Block(ii).FisDDe(jj2) = oStm.SessionDTB.oJob.JobAcrDDe Then
                                jj1 = jj2
                                Exit For
                            End If
                        Next

                        For ii = 1 To oStm.oLay.BlockNr 'SFC V.3.0.2.1
                            If ii <> oStm.SessionDTB.oJob.JOBtargetBlk AndAlso oStm.oLay.Block(ii).DDv > 0 AndAlso oStm.oLay.Block(ii).FisDDe(jj1) = 0 Then
                                ModuloAuto_presente = True

                                Exit For
                            End If
                        Next
                    End If

                    If ModuloAuto_presente Then
                        FLWmode = FLWmodeEnum.CellBased

                        If oStm.oLay.PD_TrasposeIn Then
                            Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)
                        End If

                        GoTo JOBlancioFLWstart
                    End If

                End If
            End If
            '------------------------------------------------------------------------------------------------------------------
            '6-Start FLOW <<<---------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------------------

            Call aam(oStm)
            '07-10-2009
            Call ApriVRB(oStm, True)

            '-A-Inizializzazione variabili up dal layout (tolta la direttiva )
            'Questa sezione va prima del caricamento dei blocchi....
            '------------------------------------------------------------------------------------------------------------------
            For ii = 1 To oStm.oLay.BlockNr
                If oStm.oLay.Block(ii).IsTwinQDR Then oStm.oLay.ContainsTwinQDR = True

                If (oStm.oLay.Block(ii).BlockFunction = 8 OrElse oStm.oLay.Block(ii).BlockFunction = 9 OrElse oStm.oLay.Block(ii).BlockFunction = 200) Then
                    If oStm.oLay.Block(ii).tipo = 1 Then
                        oStm.oLay.WintOn = 7

                        'Attivo sempre l'aggregazione totale progressiva utenze....
                    Else
                        oStm.oLay.Block(ii).BlockFunction = 0
                    End If
                End If
            Next

            If oStm.oLay.WintOn > 0 Then
                Call Frcst_Do(oStm, 0, False)
            End If

            AdvancedModeOk = False
            FLWmodeReSumRequired = False

            If QuickDataUpdate Then
                With oStm.oDtb.DDv(oStm.oLay.Block(1).DDv)
                    Dim Revert2master As Boolean = (.tenMode = 0)

                    .BAR5Load(oStm, Revert2master)
                End With

            Else
                Dim DdvList As New List(Of TYPES_DB.DDvType)

                If FLWmode = FLWmodeEnum.HBMP Then  'SFC V.2.1.0.1
                    AdvancedModeOk = True

                    If oStm.oLay.BlockNr = 2 AndAlso Not String.IsNullOrEmpty(oStm.oLay.Block(2).alg) AndAlso Not oStm.EngAlg.UseCalcEX Then
                        FLWmodeReSumRequired = True
                    End If

                    If oStm.oLay.RuleOn > 0 Then
                        AdvancedModeOk = False
                        FLWmodeReSumRequired = False
                    End If

                    For ii = 1 To oStm.oLay.BlockNr
                        ' tipo 6 blocks rule out both fast paths.
                        If oStm.oLay.Block(ii).tipo = 6 Then
                            AdvancedModeOk = False
                            FLWmodeReSumRequired = False
                        End If

                        If oStm.oLay.Block(ii).DDv > 0 And Not DdvList.Contains(oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv)) Then
                            ' With TryForceHBMP, the single-dimension and all-conjoint
                            ' restrictions are skipped, and they never apply to UseIt 4 blocks.
                            ' True counts as -1 in the sum here too.
                            If Not TryForceHBMP Then
                                If (oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrd + (oStm.SessionDTB.oJob.JobAcrDDe <> 0)) = 1 AndAlso oStm.oLay.Block(ii).UseIt <> 4 Then
                                    AdvancedModeOk = False
                                End If

                                ' 2-DBindepStorage() allowed with sparsity and CNJ<>0
                                If oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).CNJ > 0 And oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrd = oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrj AndAlso
                                   oStm.oLay.Block(ii).UseIt <> 4 Then
                                    AdvancedModeOk = False
                                End If
                            End If

                            If oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).prot <> 0 Then
                                AdvancedModeOk = False
                                FLWmodeReSumRequired = False
                            Else
                                DdvList.Add(oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv))
                            End If
                        End If

                        ' Offsets, previous-year references or any function cancel re-summarize
                        ' but not advanced mode, which accepts BlockFunction 0, 1 and 2.
                        If (oStm.oLay.Block(ii).pyear <> 0) OrElse (oStm.oLay.Block(ii).offset <> 0) OrElse (oStm.oLay.Block(ii).BlockFunction > 0) Then
                            FLWmodeReSumRequired = False
                        End If

                        Select Case oStm.oLay.Block(ii).BlockFunction
                            Case 0, 1, 2
                                'DO NOTHING
                            Case Else
                                AdvancedModeOk = False
                                FLWmodeReSumRequired = False

                        End Select
                    Next

                    If FLWmodeReSumRequired Then
                        If DdvList.Count <> 2 Then
                            FLWmodeReSumRequired = False
                        Else
                            If (DdvList(1).CNJ > 0) AndAlso Not LoopOverAllSparsityMembers Then
                                Dim HasNoEqual As Boolean

                                For ii1 As Short = 1 To DdvList(1).Dims.nrj
                                    HasNoEqual = False

                                    For jj1 As Short = 1 To DdvList(0).Dims.nrd
                                        If DdvList(1).Dims.DDe(ii1) = DdvList(0).Dims.DDe(jj1) Then
                                            HasNoEqual = True
                                            Exit For
                                        End If
                                    Next

                                    If Not HasNoEqual Then
                                        For jj1 As Short = 1 To DdvList(0).Dims.nrd
                                            For jj2 As Short = 1 To oStm.oDtb.DDrNr
                                                If oStm.oDtb.EntTbl(oStm.oDtb.DDr(jj2).idxl) = DdvList(0).Dims.DDe(jj1) _
                                                    AndAlso oStm.oDtb.EntTbl(oStm.oDtb.DDr(jj2).idxm) = DdvList(1).Dims.DDe(ii1) Then

                                                    HasNoEqual = True
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    End If

                                    If Not HasNoEqual Then
                                        If oStm.SessionDTB.DDeSingIdx(DdvList(1).Dims.DDe(ii1)) > 0 Then
                                            HasNoEqual = True
                                        End If
                                    End If

                                    If Not HasNoEqual Then
                                        FLWmodeReSumRequired = False

                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If

                    If Not AdvancedModeOk And Not FLWmodeReSumRequired Then
                        '2.2.2-copia lista sessione in un'array temporanea
                        Try
                            oStm.SessionDTB.oJob.tpLst = New JOB_02.JOBtpLstClass(oStm, JL2_JOBentIdxList).GetJOBtpLst()
                        Catch ex As Exception
                            oStm.SessionDTB.oJob.tpLst = Nothing
                        End Try

                        If IsNothing(oStm.SessionDTB.oJob.tpLst) OrElse (oStm.SessionDTB.oJob.tpLst.Count = 0) Then
                            FLWmode = FLWmodeEnum.LargeMatrix
                            GoTo JOBlancioFLWstart

                        Else  'SFC 3149 rev. //2-org.to try by pattern
                            FLWmode = FLWmodeEnum.Pattern
                            BoosterLevel = RamBoosterLevel.WithoutRamboosting

                            If oStm.SessionDTB.oJob.JobAcrDDe > 0 Then
                                GoTo JOBlancioFLWstart
                            End If

                        End If

                    End If
                End If

                ' After loading, each block i gets Bini = i and Bend = i + 1, and the value
                ' columns number BlockNr + 1. For example, two blocks give ValuesCN 3 and
                ' ValuesCOL sized 0..3, with columns 2 and 3 marked "V". GloFormuleFF then
                ' compiles with its third argument True.
                If AdvancedModeOk Or FLWmodeReSumRequired Then
                    For Each dv In DdvList
                        Dim Revert2master As Boolean = (dv.tenMode = 0)

                        dv.BAR5Load(oStm, Revert2master)
                    Next

                    ' SFC PATCH
                    For ii = 1 To oStm.oLay.BlockNr
                        oStm.oLay.Block(ii).Bini = ii
                        oStm.oLay.Block(ii).Bend = ii + 1
                    Next

                    oStm.oLay.ValuesCN = oStm.oLay.BlockNr + 1
                    ReDim oStm.oLay.ValuesCOL(oStm.oLay.ValuesCN)

                    For iCol As Integer = oStm.oLay.ValuesCN To 2 Step -1
                        oStm.oLay.ValuesCOL(iCol).LTVG = "V"
                    Next

                    Call oStm.EngAlg.GloFormuleFF(oStm, False, True)
                Else
                    'SFC 4086
                    oStm.SessionDTB.oJob.jarr128tmp = New Dictionary(Of Short, List(Of Decimal()))
                    oStm.SessionDTB.oJob.jarr064tmp = New Dictionary(Of Short, List(Of Double()))

                    oStm.SessionDTB.oJob.JarrModTmpAll = New Dictionary(Of Short, Short())
                    oStm.SessionDTB.oJob.JarrModTmpDay = New Dictionary(Of Short, Short())

                    '-------------------------------------------------------------------------------------------------------------------
                    NBlocchi(oStm, Nothing, False)

                    If (oStm.oLay.LancioBreak And (BoosterLevel = RamBoosterLevel.RamboostLargeMatrix)) <> 0 Then
                        oStm.oLay.LancioBreak = 0

                        FLWmode = FLWmodeEnum.SmallMatrix
                        GoTo JOBlancioFLWstart

                    ElseIf (oStm.oLay.LancioBreak And (BoosterLevel = RamBoosterLevel.RamboostSmallMatrix)) <> 0 Then
                        oStm.oLay.LancioBreak = 0

                        FLWmode = FLWmodeEnum.CellBased
                        GoTo JOBlancioFLWstart
                    End If

                End If

            End If

            If oStm.oLay.RuleDDe > 0 Then
                Call A_Sel_Rules_Do_A(oStm, 2)
            End If

            If oStm.oLay.LancioBreak <> 0 Then
                Exit Sub
            End If

            '------------------------------------------------------------------------------------------------------------------------
            '4.4-Allineamento dei blocchi sorgente alla struttura della destinazione (cubi virtuali)
            '------------------------------------------------------------------------------------------------------------------------
            If AdvancedModeOk Then
                ' Alignment: every non-target block with a DDv is matched against the target's
                ' dimensions, and a virtual cube is built when the layouts differ. AllBlocksOk
                ' becomes True only in a success branch. If no non-target block has a DDv it stays
                ' False, and the run restarts in LargeMatrix.
                Dim TgtDDv As TYPES_DB.DDvType = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)
                Dim AllBlocksOk As Boolean
                Dim TgtNrd As Short
                Dim MatchedDims As Short

                AllBlocksOk = False
                TgtNrd = TgtDDv.Dims.nrd

                For iBlk As Short = 1 To oStm.oLay.BlockNr
                    Dim NeedsQDR As Boolean = False
                    Dim DimMissing As Boolean = False
                    Dim DoVirtualize As Boolean = False
                    Dim MissingDDe As Short = 0

                    oStm.oLay.Block(iBlk).Job_QDR_Needed = False

                    If oStm.oLay.Block(iBlk).DDv <> 0 AndAlso iBlk <> oStm.SessionDTB.oJob.JOBtargetBlk Then
                        Dim SrcDDv As TYPES_DB.DDvType = oStm.oDtb.DDv(oStm.oLay.Block(iBlk).DDv)

                        ' Same DDe sequence with no ReferTo or TotalBy: an equal isj needs nothing
                        ' more, and otherwise a summarize virtual cube replaces the source. The
                        ' branch for differing isj does not set AllBlocksOk.
                        If SrcDDv.Dims.DDe.SequenceEqual(TgtDDv.Dims.DDe) AndAlso (Not oStm.oLay.Block(iBlk).IsRefTo) <> 0 AndAlso Not oStm.oLay.Block(iBlk).TotalBy Then
                            If SrcDDv.Dims.isj.SequenceEqual(TgtDDv.Dims.isj) Then
                                AllBlocksOk = True
                            Else
                                DoVirtualize = True
                                Call JOB_02.JOB02setVirtualCubeSummarize(oStm, iBlk, SrcDDv, TgtDDv, MissingDDe, False)
                                SrcDDv = oStm.oLay.Block(iBlk).oDDv
                            End If

                        Else
                            Dim DimFound(TgtDDv.Dims.nrd) As Boolean
                            Dim ForceMissing As Boolean

                            MatchedDims = 0

                            ' For ReferTo blocks, each selection's entity is mapped to the source
                            ' dimension with the same DDe, or failing that to one in the same
                            ' Tree, and the first selected element is recorded. A selection that
                            ' cannot be mapped restarts the run in LargeMatrix. A ReferTo virtual
                            ' cube then replaces SrcDDv.
                            If oStm.oLay.Block(iBlk).IsRefTo <> 0 Then
                                FLWmodeReSumRequired = False
                                oStm.oLay.Block(iBlk).Job_RFT_TBY = True
                                oStm.oLay.Block(iBlk).Job_ReferTo = New Dictionary(Of Short, TypedPair(Of Short, Integer))

                                For Each oSel As UserSelection In oStm.oLay.Block(iBlk).ReferTo
                                    Dim EntIdx As Integer = oSel.EntityIdx
                                    Dim RefDDe As Short = oStm.oDtb.EntTbl(EntIdx)
                                    Dim Found As Boolean = False

                                    For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                        If RefDDe = SrcDDv.Dims.DDe(iSrc) Then
                                            Found = True
                                            oStm.oLay.Block(iBlk).Job_ReferTo(SrcDDv.Dims.DDe(iSrc)) = New TypedPair(Of Short, Integer)(RefDDe, oSel.ElementsList(0).ElementIdx)
                                        End If
                                    Next

                                    If Not Found AndAlso oStm.oDtb.DDe(RefDDe).Tree <> 0 Then
                                        For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                            If oStm.oDtb.DDe(RefDDe).Tree = oStm.oDtb.DDe(SrcDDv.Dims.DDe(iSrc)).Tree Then
                                                Found = True
                                                oStm.oLay.Block(iBlk).Job_ReferTo(SrcDDv.Dims.DDe(iSrc)) = New TypedPair(Of Short, Integer)(RefDDe, oSel.ElementsList(0).ElementIdx)
                                            End If
                                        Next
                                    End If

                                    If Not Found Then
                                        AdvancedModeOk = False
                                        FLWmode = FLWmodeEnum.LargeMatrix
                                        GoTo JOBlancioFLWstart
                                    End If
                                Next

                                Call JOB_02.JOB02setVirtualCubeReferTo(oStm, iBlk)
                                SrcDDv = oStm.oLay.Block(iBlk).oDDv

                            ElseIf oStm.oLay.Block(iBlk).TotalBy Then
                                FLWmodeReSumRequired = False
                                oStm.oLay.Block(iBlk).Job_RFT_TBY = True
                                oStm.oLay.Block(iBlk).Job_TotalBy = New Dictionary(Of Short, Short)

                                For Each TbyDDe As Short In oStm.oLay.Block(iBlk).TotalByDDe
                                    Dim Found As Boolean = False

                                    For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                        If TbyDDe = SrcDDv.Dims.DDe(iSrc) Then
                                            Found = True
                                            oStm.oLay.Block(iBlk).Job_TotalBy(SrcDDv.Dims.DDe(iSrc)) = TbyDDe
                                        End If
                                    Next

                                    If Not Found AndAlso oStm.oDtb.DDe(TbyDDe).Tree <> 0 Then
                                        For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                            If oStm.oDtb.DDe(TbyDDe).Tree = oStm.oDtb.DDe(SrcDDv.Dims.DDe(iSrc)).Tree Then
                                                Found = True
                                                oStm.oLay.Block(iBlk).Job_TotalBy(SrcDDv.Dims.DDe(iSrc)) = TbyDDe
                                            End If
                                        Next
                                    End If
                                Next

                                Call JOB_02.JOB02setVirtualCubeTotalBy(oStm, iBlk)
                                SrcDDv = oStm.oLay.Block(iBlk).oDDv
                            End If

                            ForceMissing = False

                            ' Each target dimension is matched in order of preference. First comes
                            ' an equal DDe; then a DDr from a source dmh to the target dmh, which
                            ' counts and needs virtualizing; then a DDr in the reverse direction,
                            ' which marks a QDR but does not count in MatchedDims. Dimensions left
                            ' unmatched set DimMissing.
                            For iTgt As Short = 1 To TgtDDv.Dims.nrd
                                Dim DimOk As Boolean = False

                                For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                    If SrcDDv.Dims.DDe(iSrc) = TgtDDv.Dims.DDe(iTgt) Then
                                        DimOk = True
                                        DimFound(iTgt) = True
                                        MatchedDims += 1
                                        Exit For
                                    End If
                                Next

                                If Not DimOk Then
                                    For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                        For iDDr As Short = 1 To oStm.oDtb.DDrNr
                                            If oStm.oDtb.DDr(iDDr).idxl = SrcDDv.Dims.dmh(iSrc) AndAlso oStm.oDtb.DDr(iDDr).idxm = TgtDDv.Dims.dmh(iTgt) Then
                                                DoVirtualize = True
                                                DimOk = True
                                                DimFound(iTgt) = True
                                                MatchedDims += 1
                                                Exit For
                                            End If
                                        Next

                                        If DimOk Then Exit For
                                    Next
                                End If

                                If Not DimOk Then
                                    For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                        For iDDr As Short = 1 To oStm.oDtb.DDrNr
                                            If oStm.oDtb.DDr(iDDr).idxl = TgtDDv.Dims.dmh(iTgt) AndAlso oStm.oDtb.DDr(iDDr).idxm = SrcDDv.Dims.dmh(iSrc) Then
                                                oStm.oLay.Block(iBlk).Job_QDR_Needed = True
                                                NeedsQDR = True
                                                DimOk = True
                                                DimFound(iTgt) = True

                                                If TryForceHBMP Then
                                                    QdrDDe = TgtDDv.Dims.DDe(iTgt)
                                                End If

                                                Exit For
                                            End If
                                        Next

                                        If DimOk Then Exit For
                                    Next
                                End If

                                If Not DimOk Then
                                    DimMissing = True
                                End If
                            Next

                            ' A missing dimension always marks the block for QDR, and the block is
                            ' virtualized unless a reverse DDr was already found.
                            If DimMissing Then
                                DoVirtualize = Not NeedsQDR
                                oStm.oLay.Block(iBlk).Job_QDR_Needed = True
                            End If

                            ' When every target dimension is counted, the source is virtualized if
                            ' it has more dimensions, or as many in a different order or with
                            ' different isj. For example, target (A, B, C) and source (A, C, B)
                            ' are reordered this way.
                            If MatchedDims = TgtNrd Then
                                AllBlocksOk = True

                                If SrcDDv.Dims.nrd > TgtDDv.Dims.nrd Then
                                    DoVirtualize = True
                                ElseIf SrcDDv.Dims.nrd = TgtDDv.Dims.nrd Then
                                    For iDim As Short = 1 To SrcDDv.Dims.nrd
                                        If SrcDDv.Dims.DDe(iDim) <> TgtDDv.Dims.DDe(iDim) Or SrcDDv.Dims.isj(iDim) <> TgtDDv.Dims.isj(iDim) Then
                                            DoVirtualize = True
                                        End If
                                    Next
                                End If

                            ElseIf MatchedDims = TgtNrd - 1 AndAlso Not oStm.oLay.Block(iBlk).IsTwinQDR Then
                                ' One uncounted target dimension on a non-twin block: the first
                                ' dimension never found becomes MissingDDe and QDR is cleared. If
                                ' that dimension was matched only by a reverse DDr, no gap is
                                ' found and QDR stays set. With TryForceHBMP, UseIt 4 and a
                                ' recorded QdrDDe, it then becomes a forced missing dimension
                                ' instead.
                                For iTgt As Short = 1 To TgtDDv.Dims.nrd
                                    If Not DimFound(iTgt) Then
                                        MissingDDe = TgtDDv.Dims.DDe(iTgt)
                                        oStm.oLay.Block(iBlk).Job_QDR_Needed = False
                                        Exit For
                                    End If
                                Next

                                If TryForceHBMP AndAlso oStm.oLay.Block(iBlk).Job_QDR_Needed AndAlso oStm.oLay.Block(iBlk).UseIt = 4 AndAlso QdrDDe > 0 Then
                                    NeedsQDR = False
                                    MissingDDe = QdrDDe
                                    ForceMissing = True
                                    DoVirtualize = Not NeedsQDR
                                    oStm.oLay.Block(iBlk).Job_QDR_Needed = False
                                End If

                                AllBlocksOk = True

                            Else
                                ' Two or more uncounted dimensions are accepted only when QDR is
                                ' needed; otherwise alignment fails at this block.
                                DoVirtualize = Not NeedsQDR

                                If Not oStm.oLay.Block(iBlk).Job_QDR_Needed Then
                                    AllBlocksOk = False
                                    Exit For
                                End If
                            End If

                            ' Ten-mode sources are always virtualized unless the run is
                            ' re-summarizing.
                            If oStm.oDtb.DDv(oStm.oLay.Block(iBlk).DDv).tenMode > 0 AndAlso Not FLWmodeReSumRequired Then
                                DoVirtualize = True
                            End If

                            If DoVirtualize Then
                                Call JOB_02.JOB02setVirtualCubeSummarize(oStm, iBlk, SrcDDv, TgtDDv, MissingDDe, ForceMissing)
                                SrcDDv = oStm.oLay.Block(iBlk).oDDv
                            End If
                        End If
                    End If
                Next

                ' A failed alignment clears every QDR flag and restarts in LargeMatrix without
                ' advanced mode.
                If Not AllBlocksOk Then
                    For iBlk As Short = 1 To oStm.oLay.BlockNr
                        oStm.oLay.Block(iBlk).Job_QDR_Needed = False
                    Next

                    AdvancedModeOk = False
                    FLWmode = FLWmodeEnum.LargeMatrix
                    GoTo JOBlancioFLWstart
                End If
            End If

            '------------------------------------------------------------------------------------------------------------------------
            '4.5-Scelta FLOW
            '------------------------------------------------------------------------------------------------------------------------
            FLWmode = FLWmodeEnum.HBMP

            If FLWmodeReSumRequired Then
                Call JOB_02.JOB02flow(oStm, False, True, False, False, False, False)

            ElseIf AdvancedModeOk Or QuickDataUpdate Then
                If Not JOB_02.JOB02flow(oStm, QuickDataUpdate, False, False, False, False, False) Then
                    FLWmode = FLWmodeEnum.CellBased

                    QuickDataUpdate = False
                    GoTo JOBlancioFLWstart
                End If

            Else
                If (IsNothing(oStm.SessionDTB.oJob.tpLst) OrElse oStm.SessionDTB.oJob.tpLst.Count = 0) Or oStm.SessionDTB.oJob.JOBdisableHbmpMode Then
                    NotPatternMode = True
                End If

                If Not NotPatternMode Then
                    FLWmode = FLWmodeEnum.Pattern
                Else
                    Select Case BoosterLevel
                        Case RamBoosterLevel.RamboostLargeMatrix
                            FLWmode = FLWmodeEnum.LargeMatrix
                        Case RamBoosterLevel.RamboostSmallMatrix
                            FLWmode = FLWmodeEnum.SmallMatrix
                        Case RamBoosterLevel.WithoutRamboosting
                            FLWmode = FLWmodeEnum.CellBased
                    End Select
                End If

                Call SelJOBexec(oStm, QuickDataRead Or oStm.SessionDTB.oJob.JOBsummarizing Or NotPatternMode)
            End If

' The join shortcut jumps here, so it gets the same close, release and logging as the other paths.
JOBlancioFLWexit:
            Call ChiudiVRB(oStm)

            Call NLiberaRam(oStm, False, True, False)

            If DB10params.HBMPlogEvents AndAlso (oStm.SessionDTB.oJob.JOBtargetDDv > 0) Then
                Call MemoryStatusGet(oStm)

                msg = "Target = " & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]"

                Dim EvalFlag As String

                If Not IsNothing(oStm.EngAlg.ev2) AndAlso oStm.EngAlg.UseEvaluator Then
                    EvalFlag = "+"
                Else
                    EvalFlag = String.Empty
                End If

                Dim ActDescr As String = "[" & oStm.SessionDTB.RAMprocess.ToString() & "/" & oStm.SessionDTB.RAMfree.ToString() & "]Mb"

                Call DtbLogSet(oStm, "DF", "DataFlow", False, Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]",
                               String.Empty, 0, 0, 0, 0, ActDescr, FLWmode.ToString() & EvalFlag)
            End If

        Catch ex As Exception
            wContinue = False

            If Err.Number = 7 Then
                Call oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, "30060", "DataFlow Out of Memory", "JOBlaunch", "DB", msg)

                Throw New BoardServerException(BoardErrorCodes.JobOutOfMemory)
            End If

        Finally
            If UseLayRubbering Then Call RubberCubeResetToOriginal(oStm, PD_DDhDictionary)
            If oStm.oLay.PD_TrasposeIn Then Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)

            Call ChiudiVRB(oStm)
            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.SessionDTB.oJob.JOBTotalsNeeded = False
            oStm.SessionDTB.oJob.JOBassumeNullEqZero = False
            oStm.SessionDTB.oJob.JOBdisableHbmpMode = False
            oStm.SessionDTB.oJob.JOBtargetBlk = 0
            oStm.SessionDTB.oJob.JOBtargetDDv = 0

            If oStm.SessionDTB.oJob.JOBcnj <> 0 Then
                oStm.SessionDTB.oJob.JobVrow = Nothing
            End If

            oStm.SessionDTB.oJob.JOBcnj = 0

            If oStm.SessionDTB.oJob.JOBcnjChanged Then
                DbChanged = True
            End If
            oStm.SessionDTB.oJob.JOBcnjChanged = False

            Array.Clear(oStm.SessionDTB.oScr.Ents, 0, oStm.SessionDTB.oScr.Ents.Length)

            For ii = 1 To 32
                oStm.SessionDTB.oScr.Ents(ii) = NewEnts(ii)
            Next

            oStm.SessionDTB.oScr.EntsNr = Restore__SessionDTB_NewEnts_nr
            oStm.SessionDTB.oScr.EntsNrPrim = Restore__SessionDTB_NewEnts_prim

        End Try

    End Sub

    ''' <summary>
    ''' Data-flow launcher for ten-mode targets. It follows JOBlancioFLW, but every fallback goes to
    ''' Pattern instead of a matrix or cell mode, boosting is never used, and the Pattern path ends
    ''' with JOB02pattern and tenAlignHDDv. A single block without the letter a assigns a constant.
    ''' CheckPattern lets the label be entered only once in Pattern mode; any later jump back ends
    ''' the run.
    ''' </summary>
    Public Sub JOBlancioFLW_TEN(oStm As COMMON_TYPES_NET.oStmType, ByRef Summarize As Boolean, ByRef wDDv As Short, ByRef wContinue As Boolean, LoopOverAllSparsityMembers As Boolean, ByRef DbChanged As Boolean, TryForceHBMP As Boolean)
        Dim ii As Short
        Dim NewEnts(32) As TYPES_Layout.ODEntsType
        Dim msg As String = String.Empty
        Dim IsScreen As Boolean
        Dim Restore__SessionDTB_NewEnts_nr As Short
        Dim Restore__SessionDTB_NewEnts_prim As Short
        Dim AdvancedModeOk As Boolean
        Dim PD_DDhDictionary As Dictionary(Of Short, TYPES_DB.DDvTypeDims)
        Dim PD_DDhDictionaryTraspose As Dictionary(Of Short, TYPES_DB.DDvTypeDims)
        Dim FLWmode As FLWmodeEnum
        Dim UseLayRubbering As Boolean
        Dim BoosterLevel As RamBoosterLevel
        Dim ThereAreRuleRecAllr As Boolean
        Dim QdrDDe As Short

        Try
            If oStm.SessionDTB.Capsuling Then
                For ii = 1 To 32
                    NewEnts(ii) = oStm.SessionDTB.oScr.Ents(ii)
                Next

                Restore__SessionDTB_NewEnts_nr = oStm.SessionDTB.oScr.EntsNr
                Restore__SessionDTB_NewEnts_prim = oStm.SessionDTB.oScr.EntsNrPrim

            End If

            IsScreen = Not (oStm.dummyStr = "NoLancio")

            If Not IsScreen Then
                oStm.dummyStr = String.Empty
                Exit Sub
            End If

            oStm.SessionDTB.oJob.JOBrunning = True
            oStm.SessionDTB.oJob.JOBassumeNullEqZero = False
            oStm.SessionDTB.oJob.JOBdisableHbmpMode = False
            oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = False
            oStm.SessionDTB.oJob.LoopOverAllSparsityMembers = LoopOverAllSparsityMembers

            oStm.oLay.LancioBreak = 0

            Call JOBkillTemp()

            For ii = 1 To oStm.oLay.BlockNr
                If (oStm.oLay.Block(ii).BlockFunction = 8 OrElse oStm.oLay.Block(ii).BlockFunction = 9 OrElse oStm.oLay.Block(ii).BlockFunction = 200) Then
                    If oStm.oLay.Block(ii).tipo = 1 Then
                        oStm.SessionDTB.oJob.JobAcrDDe = -1
                    End If
                End If

                If Not String.IsNullOrEmpty(oStm.oLay.Block(ii).alg) Then
                    Dim nopLayAlgo As String = Replace(oStm.oLay.Block(ii).alg.ToLower(), " ", "")

                    If nopLayAlgo.Trim.StartsWith("@") Then  'sfc 9380

                        If Not nopLayAlgo.Contains("|") AndAlso ParseTitleIsReservedKeyword(oStm, nopLayAlgo, False, True) Then
                            ' IT'S A DDR NAME
                        Else
                            oStm.EngAlg.UseCalcEX = True
                            oStm.EngAlg.UseCalcEXargs = nopLayAlgo.Remove(0, 1).Trim
                            oStm.oLay.Block(ii).alg = "a"
                        End If
                    End If

                    If Not TryForceHBMP AndAlso ByCellBaseRequired(nopLayAlgo) Then  ' force mode
                        oStm.SessionDTB.oJob.JOBdisableHbmpMode = True
                        oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = True
                    End If

                End If

            Next

            '3-Layout semantic evaluation & Cube navigator
            '------------------------------------------------------------------------------------------------------------------
            '-3.1-assume VARS #NM = 0 if Null ham or han in #VL
            '------------------------------------------------------------------------------------------------------------------

            If DB10params.AssumeNullEqZero Then
                oStm.SessionDTB.oJob.JOBassumeNullEqZero = True
            End If

            If DB10params.DisableDataFlowHbmpMode Then
                oStm.SessionDTB.oJob.JOBdisableHbmpMode = True
            End If

            If DB10params.DisablePatternAdvancedMode Then
                oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = True
            End If

            ' Only this launcher copies DisablePatternMatrixMode into the job.
            If DB10params.DisablePatternMatrixMode Then
                oStm.SessionDTB.oJob.JOBdisablePatternMatrixMode = True
            End If

            oStm.oLay.RuleDDe = 0
            oStm.oLay.RuleOn = 0
            oStm.oLay.RuleDat = False
            oStm.oLay.RuleAlg = False

            FLWmode = FLWmodeEnum.HBMP

            Dim QuickDataRead As Boolean = False
            Dim QuickDataUpdate As Boolean = False

            Dim CheckPattern As Boolean
            Dim admitPatternIn2steps As Boolean
            Dim FLWmodeReSumRequired As Boolean

            If oStm.oLay.BlockNr = 1 AndAlso Not oStm.EngAlg.UseCalcEX Then
                If InStr(oStm.oLay.Block(1).alg.ToLower(), "a") > 0 Then
                    QuickDataUpdate = True

                    ' QUICK ALGO PER IL ROW
                    Dim ISCon As Boolean = False

                    If oStm.oLay.Block(1).BlockFunction <> 0 Then
                        ISCon = True
                    End If

                    If DB10params.DisableDataFlowHbmpMode Then
                        QuickDataUpdate = False
                    End If
                    If oStm.oLay.Block(1).RuleIdx > 0 Then QuickDataUpdate = False

                    Dim quickAlgoClean As String = Replace(oStm.oLay.Block(1).alg.ToLower(), " ", "")

                    If oStm.oDtb.DDv(oStm.oLay.Block(1).DDv).prot <> 0 Then QuickDataUpdate = False
                    If Not ISCon And QuickDataUpdate Then
                        Call oStm.EngAlg.GloFormuleFF(oStm, QuickDataUpdate, False)
                        If IsNothing(oStm.EngAlg.ev2) OrElse Not oStm.EngAlg.UseEvaluator Then
                            QuickDataUpdate = False
                        End If
                    End If

                    If ISCon Then Throw New BoardServerException(BoardErrorCodes.MisuseOfFunctions) '3012 = Misuse of Functions

                    If QuickDataUpdate Then
                        FLWmode = FLWmodeEnum.HBMP
                    Else
                        ' Without a usable evaluator, a quick update falls back to Pattern instead
                        ' of LargeMatrix.
                        FLWmode = FLWmodeEnum.Pattern
                    End If
                Else
                    ' A single block without an a assigns a constant. Val reads the leading
                    ' number, so "12.5" gives 12.5 and "3x" gives 3. Zero ends the run; any other
                    ' value is written into the biggest DDv of the block name by JOB02eqConstant.
                    ' Errors are ignored, and the run always ends here.
                    QuickDataRead = True

                    Dim varSrc1 As Double

                    Try
                        varSrc1 = Val(oStm.oLay.Block(1).alg)  'SFC 4557/
                        If varSrc1 = 0.0 Then
                            Exit Sub
                        End If

                        Dim DestDDvTen2Master As TYPES_DB.DDvType = oStm.oDtb.DDv(BEng_DD.GetBiggestDDvByNam(oStm.oDtb, oStm.oLay.Block(1).nam))

                        JOB_02.JOB02eqConstant(oStm, DestDDvTen2Master, varSrc1)

                    Catch ex As Exception

                    End Try

                    Exit Sub
                End If
            End If

            ' Conditions that send the other launchers to LargeMatrix or CellBased select Pattern
            ' here.
            If oStm.SessionDTB.oJob.JOBsummarizing Then
                FLWmode = FLWmodeEnum.Pattern
            End If

            If oStm.SessionDTB.oJob.JOBdisableHbmpMode Then
                FLWmode = FLWmodeEnum.Pattern
            End If

            If oStm.oLay.TraslaBlk <> 0 Then
                FLWmode = FLWmodeEnum.Pattern
            End If

            If oStm.oLay.NexelON Then
                'Attiva la reinterpolazione MatrixMode
                FLWmode = FLWmodeEnum.Pattern
            End If

            ' With ModeH 8, admitPatternIn2steps drops quick update, and every run that reaches
            ' the alignment step switches to Pattern, so virtual cubes are never built.
            CheckPattern = False
            admitPatternIn2steps = (DB10params.ModeH = 8)
            AdvancedModeOk = False
            FLWmodeReSumRequired = False

            '--------------------------------------------------------------------------------------------------------------------
JOBlancioFLWstart:
            '--------------------------------------------------------------------------------------------------------------------

            If CheckPattern Then
                ' A second arrival at the label after Pattern was chosen ends the run, which
                ' limits the number of restarts.
                Exit Sub
            End If

            ' Entering in Pattern clears the fast-path flags left by an earlier pass and sets
            ' CheckPattern.
            If FLWmode = FLWmodeEnum.Pattern Then
                ' questa re-impostazione serve qualora in corso d'opera ci fossero
                ' cambiamenti negli assunti della funzione JOBlancioFLW()
                QuickDataUpdate = False
                AdvancedModeOk = False
                FLWmodeReSumRequired = False
                CheckPattern = True
            End If

            'CHECK RAM tot.le riservabile
            BoosterLevel = RamBoosterLevel.WithoutRamboosting

            ' Always called without boosting, so JOBentsSet only resolves a -1 mark or a rule
            ' dimension and never picks a boosted aggregation dimension.
            If Not JOBentsSet(oStm, wDDv, True, False, BoosterLevel) Then
                Exit Sub
            End If

            oStm.SessionDTB.oJob.JOBcnjChanged = False

            UseLayRubbering = NGetLayRubberAndTrasposable(oStm)

            NSetEntsAll(oStm.oDtb, oStm.oLay, oStm.SessionDTB)

            '4.1.1-Carica tutte le ddv layrubber (QUELLE PRESENTI TRA I BLOCCHI)
            '--------------------------------------------------------------------------------------------------------------------
            If UseLayRubbering Then
                PD_DDhDictionary = RubberCubeDo(oStm, False)
            End If
            '4.1.3-Carica tutti i dictionary x le dimensioni dimentiche
            '--------------------------------------------------------------------------------------------------------------------
            If oStm.oLay.PD_TrasposeIn Then
                PD_DDhDictionaryTraspose = PD_Traspose(oStm)
            End If

            '4.3-Clear del semaforo delle entita' in DDe
            '---------------------------------------------------------------------------------------------------------------
            For ii = 1 To oStm.oDtb.DDeNr
                oStm.SessionDTB.oEnt(ii).Index = TYPES_DB.ENTindexEnum.idx
            Next

            Call ChiudiVRB(oStm)
            Call NChkLay(oStm.oDtb, oStm.oLay, oStm.SessionDTB, False, False, False, False)

            If oStm.oLay.Semaforo < 2 Then
                Exit Sub
            End If

            ' Unlike JOBlancioFLW, having nothing else to write ends the run here whatever the
            ' target holds.
            Try
                Dim SomethingElseWrite As Boolean = False

                If oStm.oLay.BlockNr = 1 Then
                    If QuickDataRead OrElse (Not oStm.oLay.Block(1).oDDv.IsEmpty(False)) Then
                        SomethingElseWrite = True
                    End If
                Else
                    For ii = 1 To oStm.oLay.BlockNr 'SFC V.3.0.2.1
                        If ii <> oStm.SessionDTB.oJob.JOBtargetBlk AndAlso Not IsNothing(oStm.oLay.Block(ii).oDDv) AndAlso Not oStm.oLay.Block(ii).oDDv.IsEmpty(False) Then
                            SomethingElseWrite = True

                            Exit For
                        End If
                    Next
                End If

                If Not SomethingElseWrite Then
                    Exit Sub
                End If

            Catch
                Exit Sub
            End Try

            ' Same join shortcut as JOBlancioFLW, but through JOB02join_TEN and without the
            ' tenMode 0 requirement.
            If oStm.SessionDTB.oJob.JoinMode AndAlso oStm.oLay.BlockNr = 3 AndAlso
               oStm.SessionDTB.oJob.JOBtargetBlk = 3 AndAlso
               oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).typ <= 4 Then

                Dim JoinAmongSameTimeGranularity_model As Boolean = True

                For ii = 1 To oStm.oLay.BlockNr - 1
                    If oStm.oLay.Block(ii).DDv = 0 Then
                        JoinAmongSameTimeGranularity_model = False
                        Exit For

                    ElseIf oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrd >= oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).Dims.nrd Then
                        JoinAmongSameTimeGranularity_model = False
                        Exit For
                    End If
                Next

                If JoinAmongSameTimeGranularity_model Then
                    Call oStm.EngAlg.GloFormuleFF(oStm, False, False)
                    FLWmode = FLWmodeEnum.JOIN

                    Call JOB_02.JOB02join_TEN(oStm)

                    GoTo JOBlancioFLWexit
                End If
            End If

            '------------------------------------------------------------------------------------------------------------------------
            '4.2-Definisce layout operativo e decide se attivare o meno l'hbmp mode
            '------------------------------------------------------------------------------------------------------------------------
            If FLWmode <> FLWmodeEnum.Pattern Then
                ' These checks run only before Pattern is chosen, and each one falls back to
                ' Pattern.
                For ii = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(ii).BlockFunction > 2 Then
                        ThereAreRuleRecAllr = True
                    End If
                Next

                If ThereAreRuleRecAllr AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                    FLWmode = FLWmodeEnum.Pattern

                    GoTo JOBlancioFLWstart
                End If

                Dim ExternalDatarefed As Boolean = False

                For ii = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(ii).DDv <> oStm.SessionDTB.oJob.JOBtargetDDv Then
                        Dim blk01_UseIt_ForceHbmp As Boolean = (oStm.oLay.Block(ii).UseIt = 4 AndAlso Not TryForceHBMP)

                        If Not IsNothing(oStm.oLay.Block(ii).oDDv) AndAlso
                           (Not oStm.oLay.Block(ii).oDDv.IsEmpty(False)) AndAlso
                           Not blk01_UseIt_ForceHbmp AndAlso
                           IsNothing(oStm.oLay.Block(ii).ReferTo) Then
                            ExternalDatarefed = True
                        End If
                    End If
                Next

                ' SomethingElseWrite is already known to be True here, so a lack of external data
                ' always leads to Pattern.
                If Not ExternalDatarefed AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                    FLWmode = FLWmodeEnum.Pattern

                    If oStm.oLay.PD_TrasposeIn Then
                        Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)
                    End If

                    GoTo JOBlancioFLWstart
                End If

                Dim ModuloAuto_presente As Boolean = False
                Dim ModuloAuto_usato As Boolean = False

                For ii = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(ii).UseIt = 4 Then

                        For ii2 As Short = 1 To 32
                            If oStm.oLay.Block(ii).Rofs(ii2) > 0 Then
                                If oStm.oLay.BlockNr < 3 Then
                                    ModuloAuto_usato = True
                                End If

                                Exit For
                            End If
                        Next

                    End If
                Next

                If Not ModuloAuto_presente And oStm.SessionDTB.oJob.JobAcrDDe < 0 Then
                    ModuloAuto_presente = True
                    ModuloAuto_usato = True
                End If

                If ModuloAuto_usato Then
                    If Not TryForceHBMP OrElse Not ExternalDatarefed Then
                        If FLWmode <> FLWmodeEnum.Pattern Then
                            FLWmode = FLWmodeEnum.Pattern

                            If oStm.oLay.PD_TrasposeIn Then
                                Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)
                            End If

                            GoTo JOBlancioFLWstart
                        End If
                    End If
                End If
            End If '26-04-2013
            '------------------------------------------------------------------------------------------------------------------
            '6-Start FLOW <<<---------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------------------

            Call aam(oStm)  '07-10-2009

            Call ApriVRB(oStm, True)

            '-A-Inizializzazione variabili up dal layout (tolta la direttiva )
            'Questa sezione va prima del caricamento dei blocchi....
            '------------------------------------------------------------------------------------------------------------------
            For ii = 1 To oStm.oLay.BlockNr
                If oStm.oLay.Block(ii).IsTwinQDR Then oStm.oLay.ContainsTwinQDR = True

                If (oStm.oLay.Block(ii).BlockFunction = 8 OrElse oStm.oLay.Block(ii).BlockFunction = 9 OrElse oStm.oLay.Block(ii).BlockFunction = 200) Then
                    If oStm.oLay.Block(ii).tipo = 1 Then
                        oStm.oLay.WintOn = 7

                        'Attivo sempre l'aggregazione totale progressiva utenze....
                    Else
                        oStm.oLay.Block(ii).BlockFunction = 0
                    End If
                End If
            Next

            If oStm.oLay.WintOn > 0 Then
                Call Frcst_Do(oStm, 0, False)
            End If

            ' ModeH 8 never uses the quick-update path.
            If admitPatternIn2steps Then
                QuickDataUpdate = False
            End If

            If QuickDataUpdate Then
                With oStm.oDtb.DDv(oStm.oLay.Block(1).DDv)
                    Dim Revert2master As Boolean = (.tenMode = 0)

                    .BAR5Load(oStm, Revert2master)
                End With

            Else
                Dim DdvList As New List(Of TYPES_DB.DDvType)

                If FLWmode = FLWmodeEnum.HBMP Then 'seleziona la modalita hbmp mode
                    AdvancedModeOk = True

                    If oStm.oLay.BlockNr = 2 AndAlso Not String.IsNullOrEmpty(oStm.oLay.Block(2).alg) AndAlso Not oStm.EngAlg.UseCalcEX Then
                        FLWmodeReSumRequired = True
                    End If

                    If oStm.oLay.RuleOn > 0 Then
                        AdvancedModeOk = False
                        FLWmodeReSumRequired = False
                    End If

                    For ii = 1 To oStm.oLay.BlockNr
                        If oStm.oLay.Block(ii).tipo = 6 Then
                            AdvancedModeOk = False
                            FLWmodeReSumRequired = False
                        End If

                        If oStm.oLay.Block(ii).DDv > 0 And Not DdvList.Contains(oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv)) Then
                            If Not TryForceHBMP Then
                                If (oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrd + (oStm.SessionDTB.oJob.JobAcrDDe <> 0)) = 1 AndAlso oStm.oLay.Block(ii).UseIt <> 4 Then
                                    AdvancedModeOk = False
                                End If

                                If oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).CNJ > 0 And oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrd = oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).Dims.nrj AndAlso
                                   oStm.oLay.Block(ii).UseIt <> 4 Then
                                    AdvancedModeOk = False
                                End If
                            End If

                            If oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv).prot <> 0 Then
                                AdvancedModeOk = False
                                FLWmodeReSumRequired = False
                            Else
                                DdvList.Add(oStm.oDtb.DDv(oStm.oLay.Block(ii).DDv))
                            End If
                        End If

                        If (oStm.oLay.Block(ii).pyear <> 0) OrElse (oStm.oLay.Block(ii).offset <> 0) OrElse (oStm.oLay.Block(ii).BlockFunction > 0) Then
                            FLWmodeReSumRequired = False
                        End If

                        Select Case oStm.oLay.Block(ii).BlockFunction
                            Case 0, 1, 2
                            Case Else
                                AdvancedModeOk = False
                                FLWmodeReSumRequired = False

                        End Select
                    Next

                    If FLWmodeReSumRequired Then
                        If DdvList.Count <> 2 Then
                            FLWmodeReSumRequired = False
                        Else
                            If (DdvList(1).CNJ > 0) AndAlso Not LoopOverAllSparsityMembers Then
                                Dim HasNoEqual As Boolean

                                For ii1 As Short = 1 To DdvList(1).Dims.nrj
                                    HasNoEqual = False

                                    For jj1 As Short = 1 To DdvList(0).Dims.nrd
                                        If DdvList(1).Dims.DDe(ii1) = DdvList(0).Dims.DDe(jj1) Then
                                            HasNoEqual = True
                                            Exit For
                                        End If
                                    Next

                                    If Not HasNoEqual Then
                                        For jj1 As Short = 1 To DdvList(0).Dims.nrd
                                            For jj2 As Short = 1 To oStm.oDtb.DDrNr
                                                If oStm.oDtb.EntTbl(oStm.oDtb.DDr(jj2).idxl) = DdvList(0).Dims.DDe(jj1) _
                                                    AndAlso oStm.oDtb.EntTbl(oStm.oDtb.DDr(jj2).idxm) = DdvList(1).Dims.DDe(ii1) Then

                                                    HasNoEqual = True
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    End If

                                    If Not HasNoEqual Then
                                        If oStm.SessionDTB.DDeSingIdx(DdvList(1).Dims.DDe(ii1)) > 0 Then
                                            HasNoEqual = True
                                        End If
                                    End If

                                    If Not HasNoEqual Then
                                        FLWmodeReSumRequired = False

                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

                ' Fast paths load every DDv without reverting to master, unlike the other
                ' launchers. A non-Pattern run that qualifies for neither path goes back as
                ' Pattern.
                If AdvancedModeOk OrElse FLWmodeReSumRequired Then
                    For Each dv In DdvList
                        dv.BAR5Load(oStm, False)
                    Next

                    ' SFC PATCH
                    For ii = 1 To oStm.oLay.BlockNr
                        oStm.oLay.Block(ii).Bini = ii
                        oStm.oLay.Block(ii).Bend = ii + 1
                    Next

                    oStm.oLay.ValuesCN = oStm.oLay.BlockNr + 1
                    ReDim oStm.oLay.ValuesCOL(oStm.oLay.ValuesCN)

                    For iCol As Integer = oStm.oLay.ValuesCN To 2 Step -1
                        oStm.oLay.ValuesCOL(iCol).LTVG = "V"
                    Next

                    Call oStm.EngAlg.GloFormuleFF(oStm, False, True)

                ElseIf FLWmode <> FLWmodeEnum.Pattern Then
                    FLWmode = FLWmodeEnum.Pattern
                    GoTo JOBlancioFLWstart
                End If

            End If

            ' The rule vocabulary reset and the break check apply only in HBMP; Pattern checks
            ' LancioBreak after NBlocchi.
            If FLWmode = FLWmodeEnum.HBMP Then
                If oStm.oLay.RuleDDe > 0 Then
                    Call A_Sel_Rules_Do_A(oStm, 2)
                End If

                If oStm.oLay.LancioBreak <> 0 Then
                    Exit Sub
                End If
            End If

            '------------------------------------------------------------------------------------------------------------------------
            '4.4-Allineamento dei blocchi sorgente alla struttura della destinazione (cubi virtuali)
            '------------------------------------------------------------------------------------------------------------------------
            If AdvancedModeOk Then
                Dim TgtDDv As TYPES_DB.DDvType = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)
                Dim AllBlocksOk As Boolean
                Dim TgtNrd As Short
                Dim MatchedDims As Short

                AllBlocksOk = False
                TgtNrd = TgtDDv.Dims.nrd

                For iBlk As Short = 1 To oStm.oLay.BlockNr
                    Dim NeedsQDR As Boolean = False
                    Dim DimMissing As Boolean = False
                    Dim DoVirtualize As Boolean = False
                    Dim MissingDDe As Short = 0

                    oStm.oLay.Block(iBlk).Job_QDR_Needed = False

                    If oStm.oLay.Block(iBlk).DDv <> 0 AndAlso iBlk <> oStm.SessionDTB.oJob.JOBtargetBlk Then
                        Dim SrcDDv As TYPES_DB.DDvType = oStm.oDtb.DDv(oStm.oLay.Block(iBlk).DDv)

                        ' Identical DDe with differing isj is virtualized only when
                        ' admitPatternIn2steps is off and the mode is not Pattern.
                        If SrcDDv.Dims.DDe.SequenceEqual(TgtDDv.Dims.DDe) AndAlso (Not oStm.oLay.Block(iBlk).IsRefTo) <> 0 AndAlso Not oStm.oLay.Block(iBlk).TotalBy Then
                            If SrcDDv.Dims.isj.SequenceEqual(TgtDDv.Dims.isj) Then
                                AllBlocksOk = True
                            ElseIf Not admitPatternIn2steps AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                                Call JOB_02.JOB02setVirtualCubeSummarize(oStm, iBlk, SrcDDv, TgtDDv, MissingDDe, False)
                                SrcDDv = oStm.oLay.Block(iBlk).oDDv
                                AllBlocksOk = True
                            End If

                        Else
                            Dim DimFound(TgtDDv.Dims.nrd) As Boolean
                            Dim ForceMissing As Boolean

                            MatchedDims = 0

                            If oStm.oLay.Block(iBlk).IsRefTo <> 0 Then
                                FLWmodeReSumRequired = False
                                oStm.oLay.Block(iBlk).Job_RFT_TBY = True
                                oStm.oLay.Block(iBlk).Job_ReferTo = New Dictionary(Of Short, TypedPair(Of Short, Integer))

                                For Each oSel As UserSelection In oStm.oLay.Block(iBlk).ReferTo
                                    Dim EntIdx As Integer = oSel.EntityIdx
                                    Dim RefDDe As Short = oStm.oDtb.EntTbl(EntIdx)
                                    Dim Found As Boolean = False

                                    For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                        If RefDDe = SrcDDv.Dims.DDe(iSrc) Then
                                            Found = True
                                            oStm.oLay.Block(iBlk).Job_ReferTo(SrcDDv.Dims.DDe(iSrc)) = New TypedPair(Of Short, Integer)(RefDDe, oSel.ElementsList(0).ElementIdx)
                                        End If
                                    Next

                                    If Not Found AndAlso oStm.oDtb.DDe(RefDDe).Tree <> 0 Then
                                        For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                            If oStm.oDtb.DDe(RefDDe).Tree = oStm.oDtb.DDe(SrcDDv.Dims.DDe(iSrc)).Tree Then
                                                Found = True
                                                oStm.oLay.Block(iBlk).Job_ReferTo(SrcDDv.Dims.DDe(iSrc)) = New TypedPair(Of Short, Integer)(RefDDe, oSel.ElementsList(0).ElementIdx)
                                            End If
                                        Next
                                    End If

                                    ' A ReferTo selection that cannot be mapped sends the run to
                                    ' Pattern instead of LargeMatrix.
                                    If Not Found AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                                        FLWmode = FLWmodeEnum.Pattern
                                        GoTo JOBlancioFLWstart
                                    End If
                                Next

                                If Not admitPatternIn2steps AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                                    Call JOB_02.JOB02setVirtualCubeReferTo(oStm, iBlk)
                                    SrcDDv = oStm.oLay.Block(iBlk).oDDv
                                End If

                            ElseIf oStm.oLay.Block(iBlk).TotalBy Then
                                FLWmodeReSumRequired = False
                                oStm.oLay.Block(iBlk).Job_RFT_TBY = True
                                oStm.oLay.Block(iBlk).Job_TotalBy = New Dictionary(Of Short, Short)

                                For Each TbyDDe As Short In oStm.oLay.Block(iBlk).TotalByDDe
                                    Dim Found As Boolean = False

                                    For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                        If TbyDDe = SrcDDv.Dims.DDe(iSrc) Then
                                            Found = True
                                            oStm.oLay.Block(iBlk).Job_TotalBy(SrcDDv.Dims.DDe(iSrc)) = TbyDDe
                                        End If
                                    Next

                                    If Not Found AndAlso oStm.oDtb.DDe(TbyDDe).Tree <> 0 Then
                                        For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                            If oStm.oDtb.DDe(TbyDDe).Tree = oStm.oDtb.DDe(SrcDDv.Dims.DDe(iSrc)).Tree Then
                                                Found = True
                                                oStm.oLay.Block(iBlk).Job_TotalBy(SrcDDv.Dims.DDe(iSrc)) = TbyDDe
                                            End If
                                        Next
                                    End If
                                Next

                                If Not admitPatternIn2steps AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                                    Call JOB_02.JOB02setVirtualCubeTotalBy(oStm, iBlk)
                                    SrcDDv = oStm.oLay.Block(iBlk).oDDv
                                End If
                            End If

                            ForceMissing = False

                            For iTgt As Short = 1 To TgtDDv.Dims.nrd
                                Dim DimOk As Boolean = False

                                For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                    If SrcDDv.Dims.DDe(iSrc) = TgtDDv.Dims.DDe(iTgt) Then
                                        DimOk = True
                                        DimFound(iTgt) = True
                                        MatchedDims += 1
                                        Exit For
                                    End If
                                Next

                                If Not DimOk Then
                                    For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                        For iDDr As Short = 1 To oStm.oDtb.DDrNr
                                            If oStm.oDtb.DDr(iDDr).idxl = SrcDDv.Dims.dmh(iSrc) AndAlso oStm.oDtb.DDr(iDDr).idxm = TgtDDv.Dims.dmh(iTgt) Then
                                                DoVirtualize = True
                                                DimOk = True
                                                DimFound(iTgt) = True
                                                MatchedDims += 1
                                                Exit For
                                            End If
                                        Next

                                        If DimOk Then Exit For
                                    Next
                                End If

                                If Not DimOk Then
                                    For iSrc As Short = 1 To SrcDDv.Dims.nrd
                                        For iDDr As Short = 1 To oStm.oDtb.DDrNr
                                            If oStm.oDtb.DDr(iDDr).idxl = TgtDDv.Dims.dmh(iTgt) AndAlso oStm.oDtb.DDr(iDDr).idxm = SrcDDv.Dims.dmh(iSrc) Then
                                                oStm.oLay.Block(iBlk).Job_QDR_Needed = True
                                                NeedsQDR = True
                                                DimOk = True
                                                DimFound(iTgt) = True

                                                If TryForceHBMP Then
                                                    QdrDDe = TgtDDv.Dims.DDe(iTgt)
                                                End If

                                                Exit For
                                            End If
                                        Next

                                        If DimOk Then Exit For
                                    Next
                                End If

                                If Not DimOk Then
                                    DimMissing = True
                                End If
                            Next

                            If DimMissing Then
                                DoVirtualize = Not NeedsQDR
                                oStm.oLay.Block(iBlk).Job_QDR_Needed = True
                            End If

                            ' With admitPatternIn2steps, the first block that is not identical to
                            ' the target switches the run to Pattern before any virtual cube is
                            ' built.
                            If admitPatternIn2steps AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                                FLWmode = FLWmodeEnum.Pattern
                                GoTo JOBlancioFLWstart
                            End If

                            If MatchedDims = TgtNrd Then
                                AllBlocksOk = True

                                If SrcDDv.Dims.nrd > TgtDDv.Dims.nrd Then
                                    DoVirtualize = True
                                ElseIf SrcDDv.Dims.nrd = TgtDDv.Dims.nrd Then
                                    For iDim As Short = 1 To SrcDDv.Dims.nrd
                                        If SrcDDv.Dims.DDe(iDim) <> TgtDDv.Dims.DDe(iDim) Or SrcDDv.Dims.isj(iDim) <> TgtDDv.Dims.isj(iDim) Then
                                            DoVirtualize = True
                                        End If
                                    Next
                                End If

                            ElseIf MatchedDims = TgtNrd - 1 AndAlso Not oStm.oLay.Block(iBlk).IsTwinQDR Then
                                For iTgt As Short = 1 To TgtDDv.Dims.nrd
                                    If Not DimFound(iTgt) Then
                                        MissingDDe = TgtDDv.Dims.DDe(iTgt)
                                        oStm.oLay.Block(iBlk).Job_QDR_Needed = False
                                        Exit For
                                    End If
                                Next

                                If TryForceHBMP AndAlso oStm.oLay.Block(iBlk).Job_QDR_Needed AndAlso oStm.oLay.Block(iBlk).UseIt = 4 AndAlso QdrDDe > 0 Then
                                    NeedsQDR = False
                                    MissingDDe = QdrDDe
                                    ForceMissing = True
                                    DoVirtualize = Not NeedsQDR
                                    oStm.oLay.Block(iBlk).Job_QDR_Needed = False
                                End If

                                AllBlocksOk = True

                            Else
                                DoVirtualize = Not NeedsQDR

                                If Not oStm.oLay.Block(iBlk).Job_QDR_Needed Then
                                    AllBlocksOk = False
                                    Exit For
                                End If
                            End If

                            If DoVirtualize AndAlso Not admitPatternIn2steps AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                                Call JOB_02.JOB02setVirtualCubeSummarize(oStm, iBlk, SrcDDv, TgtDDv, MissingDDe, ForceMissing)
                                SrcDDv = oStm.oLay.Block(iBlk).oDDv
                            End If
                        End If
                    End If
                Next

                ' Reaching this point with admitPatternIn2steps always switches to Pattern, since
                ' no virtual cube was built.
                If admitPatternIn2steps AndAlso FLWmode <> FLWmodeEnum.Pattern Then
                    FLWmode = FLWmodeEnum.Pattern
                    GoTo JOBlancioFLWstart
                End If

                ' A failed alignment clears the QDR flags and falls back to Pattern.
                If Not AllBlocksOk Then
                    For iBlk As Short = 1 To oStm.oLay.BlockNr
                        oStm.oLay.Block(iBlk).Job_QDR_Needed = False
                    Next

                    If FLWmode <> FLWmodeEnum.Pattern Then
                        FLWmode = FLWmodeEnum.Pattern
                        GoTo JOBlancioFLWstart
                    End If
                End If
            End If

            ' Pattern gets per-map temporary arrays indexed 0 to MAPSnr0, so MAPSnr0 = 2 gives
            ' three dictionaries of each kind. It then loads the blocks with NBlocchi in ten mode,
            ' and a break ends the run.
            If FLWmode = FLWmodeEnum.Pattern Then
                CheckPattern = True

                ReDim oStm.SessionDTB.oJob.jarrTENtmp(oStm.oDtb.MAPSnr0)
                ReDim oStm.SessionDTB.oJob.JarrModTmpAllTEN(oStm.oDtb.MAPSnr0)
                ReDim oStm.SessionDTB.oJob.JarrModTmpDayTEN(oStm.oDtb.MAPSnr0)

                For ii1 As Short = 0 To oStm.oDtb.MAPSnr0
                    oStm.SessionDTB.oJob.jarrTENtmp(ii1) = New Dictionary(Of Short, List(Of ULong()))
                    oStm.SessionDTB.oJob.JarrModTmpAllTEN(ii1) = New Dictionary(Of Short, Short())
                    oStm.SessionDTB.oJob.JarrModTmpDayTEN(ii1) = New Dictionary(Of Short, Short())
                Next

                NBlocchi(oStm, Nothing, True)

                '----------------------------------------------------------------------------------------------------------------------
                'CHECK RE-SUMMARIZE .. e VFP
                '----------------------------------------------------------------------------------------------------------------------
                If oStm.oLay.LancioBreak <> 0 Then Exit Sub
            End If

            '------------------------------------------------------------------------------------------------------------------------
            '4.5-Scelta FLOW
            '------------------------------------------------------------------------------------------------------------------------
            FLWmode = FLWmodeEnum.HBMP

            If FLWmodeReSumRequired Then
                Call JOB_02.JOB02flow(oStm, False, True, False, False, False, False)

            ElseIf AdvancedModeOk Or QuickDataUpdate Then
                If Not JOB_02.JOB02flow(oStm, QuickDataUpdate, False, False, False, False, False) Then
                    FLWmode = FLWmodeEnum.Pattern
                    GoTo JOBlancioFLWstart
                End If

            Else
                ' When JOB02pattern returns True, the target DDv is realigned with tenAlignHDDv
                ' without forcing all pages.
                FLWmode = FLWmodeEnum.Pattern

                '-4.9-Aggiorna ddv di output sia in JOBlanciorun o Lanciojobdbrun
                '------------------------------------------------------------------------------------------------------------------------
                If JOB_02.JOB02pattern(oStm) Then
                    With oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)
                        Call Z_Test.tenAlignHDDv(oStm, .idx, False)
                    End With
                End If
            End If

            '-5-Chiude il gruppo di file di supporto nel caso provenga dal job or no.
            '------------------------------------------------------------------------------------------------------------------------
JOBlancioFLWexit:
            Call ChiudiVRB(oStm)

            Call NLiberaRam(oStm, False, True, False)

            If DB10params.HBMPlogEvents AndAlso (oStm.SessionDTB.oJob.JOBtargetDDv > 0) Then
                Call MemoryStatusGet(oStm)

                msg = "Target = " & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]"

                Dim EvalFlag As String

                If Not IsNothing(oStm.EngAlg.ev2) AndAlso oStm.EngAlg.UseEvaluator Then
                    EvalFlag = "+"
                Else
                    EvalFlag = String.Empty
                End If

                Dim AcrDescr As String

                ' Pattern runs with an aggregation dimension add "[ by <DDe est>]" after the
                ' logged mode.
                If FLWmode = FLWmodeEnum.Pattern AndAlso oStm.SessionDTB.oJob.JobAcrDDe > 0 Then
                    AcrDescr = "[ by " & oStm.oDtb.DDe(oStm.SessionDTB.oJob.JobAcrDDe).est & "]"
                Else
                    AcrDescr = String.Empty
                End If

                Dim ActDescr As String = "[" & oStm.SessionDTB.RAMprocess.ToString() & "/" & oStm.SessionDTB.RAMfree.ToString() & "]Mb"

                Call DtbLogSet(oStm, "DF", "DataFlow", False, Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & "  [Ver:" & Format(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver, "000") & "]",
                               String.Empty, 0, 0, 0, 0, ActDescr, FLWmode.ToString() & EvalFlag & AcrDescr)
            End If

        Catch ex As Exception
            wContinue = False

            If Err.Number = 7 Then
                Call oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, "30060", "DataFlow Out of Memory", "JOBlaunch", "DB", msg)

                Throw New BoardServerException(BoardErrorCodes.JobOutOfMemory)
            End If

        Finally
            If UseLayRubbering Then Call RubberCubeResetToOriginal(oStm, PD_DDhDictionary)
            If oStm.oLay.PD_TrasposeIn Then Call RubberCubeResetToOriginal(oStm, PD_DDhDictionaryTraspose)

            Call ChiudiVRB(oStm)
            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.SessionDTB.oJob.JOBTotalsNeeded = False
            oStm.SessionDTB.oJob.JOBassumeNullEqZero = False
            oStm.SessionDTB.oJob.JOBdisableHbmpMode = False
            oStm.SessionDTB.oJob.JOBtargetBlk = 0
            oStm.SessionDTB.oJob.JOBtargetDDv = 0

            If oStm.SessionDTB.oJob.JOBcnj <> 0 Then
                oStm.SessionDTB.oJob.JobVrow = Nothing
            End If

            oStm.SessionDTB.oJob.JOBcnj = 0

            If oStm.SessionDTB.oJob.JOBcnjChanged Then
                DbChanged = True
            End If
            oStm.SessionDTB.oJob.JOBcnjChanged = False

            Array.Clear(oStm.SessionDTB.oScr.Ents, 0, oStm.SessionDTB.oScr.Ents.Length)

            For ii = 1 To 32
                oStm.SessionDTB.oScr.Ents(ii) = NewEnts(ii)
            Next

            oStm.SessionDTB.oScr.EntsNr = Restore__SessionDTB_NewEnts_nr
            oStm.SessionDTB.oScr.EntsNrPrim = Restore__SessionDTB_NewEnts_prim

        End Try

    End Sub

    ''' <summary>
    ''' Scans a formula for numeric literals that force cell-based processing. It returns True when
    ''' a + or - is directly followed by a digit, or when a ; is followed by a digit inside IF, AND,
    ''' OR or NOT (commas count as ;). Formulas without +, - or IF( return False at once, and any
    ''' exception returns True. For example, "A+1" is True, "A+B" False, "IF(A&gt;0,1,B)" True and
    ''' "IF(A&gt;0;B;C)" False.
    ''' </summary>
    Private Function ByCellBaseRequired(algo As String) As Boolean
        '-----------------------------------------------------------------------------------------------------------------
        Dim Algo_cln As String
        Dim IF_deep As Short
        Dim ii As Short
        Dim ii1 As Short
        Dim jj As Integer

        If String.IsNullOrWhiteSpace(algo) Then
            Return False
        End If

        '-0-Definizione variabili di lavoro
        '-----------------------------------------------------------------------------------------------------------------
        IF_deep = 0

        Try
            '-1-Ricerca delle lista delle ddv coinvolte
            '-----------------------------------------------------------------------------------------------------------------
            algo = Trim(algo)
            If algo = String.Empty Then
                Return False
            End If
            ' The text is uppercased, spaces are removed and commas become semicolons, so both
            ' argument separators are treated alike.
            Algo_cln = UCase(algo).Replace(" ", "").Replace(",", ";").Trim()
            If Not Algo_cln.Contains("+") AndAlso Not Algo_cln.Contains("-") AndAlso Not Algo_cln.Contains("IF(") Then
                Return False
            End If

            '1.1-Controllo sintattico della formula
            '-----------------------------------------------------------------------------------------------------------------
            If algo <> "" Then
                ' ii is moved forward inside the loop: ii1 - 1 is added before Next adds 1, so a
                ' recognized AND( or NOT( skips 4 characters and IF( or OR( skips 3.
                For ii = 1 To Len(Algo_cln)
                    'ii1	fa saltare i caratteri gia' riconosciuti come funzione
                    '-------------------------------------------------------------------------------------------------------------
                    ii1 = 1

                    ' Each function opening raises IF_deep, and each closing parenthesis lowers
                    ' it, never below 0. Semicolons count only while IF_deep is positive.
                    Select Case Mid(Algo_cln, ii, 4)
                        Case "AND(", "NOT("
                            IF_deep += 1
                            ii1 = 4

                        Case Else
                            Select Case Mid(Algo_cln, ii, 3)
                                Case "IF(", "OR("
                                    IF_deep += 1
                                    ii1 = 3

                                Case Else
                                    Select Case Mid(Algo_cln, ii, 1)
                                        Case "+", "-"
                                            ' A sign at the very end makes Mid return an empty
                                            ' string, and Asc of an empty string throws, so "A+"
                                            ' is reported as True through the Catch. Digits are
                                            ' ASCII codes 48 to 57.
                                            jj = Asc(Mid(Algo_cln, ii + 1, 1))
                                            If jj >= 48 AndAlso jj <= 57 Then ' se è un numero...
                                                Return True
                                            End If

                                        Case ";"
                                            If IF_deep > 0 Then
                                                jj = Asc(Mid(Algo_cln, ii + 1, 1))
                                                If jj >= 48 AndAlso jj <= 57 Then ' se è un numero...
                                                    Return True
                                                End If
                                            End If

                                        Case ")"
                                            If IF_deep > 0 Then
                                                IF_deep -= 1
                                            End If

                                            IF_deep = Math.Max(IF_deep, 0)
                                            ii1 = 1

                                    End Select
                            End Select
                    End Select

                    '-2-Salta al termine della funzione riconosciuta
                    '-------------------------------------------------------------------------------------------------------------
                    ii = ii + ii1 - 1
                Next

            End If

            Return False

        Catch ex As Exception
            Return True
        End Try

    End Function

End Module
