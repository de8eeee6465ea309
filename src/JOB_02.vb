' Drives JLayClass against a target data variable: rebuilding a pattern over every selection box,
' writing a constant, running MxDyn or beam writes, totalling, and listing the periods or members
' linked to an entity. Each writer takes the same lock sequence. It locks on SLK_DDV2, resets
' SLK_WRITING, waits on SLK_READING, does the work, and sets SLK_WRITING again in Finally. Most
' functions catch their own errors and return False, Nothing or 0 instead of throwing. Several of
' them also record the target in oStm.SessionDTB.oJob.JOBtargetDDv as a side effect.
Option Strict Off
Option Explicit On

Imports ExpressionsCache
Imports System.Collections.Concurrent
Imports Extreme.Statistics
Imports COMMON_TYPES_NET
Imports COMMON_TYPES_D
Imports TYPES_DB
Imports BoardSharedStructures
Imports Z_TestUtils

Partial Public Module JOB_02

#Region "Partial "
    'I2L13 CORRECT JOB-02
    Public Function JOB02pattern(ByVal oStm As oStmType) As Boolean
        ' The outer Catch turns every failure into False, including exceptions rethrown from the
        ' save block below.
        Try
            Dim JL As New JLayClass(oStm, False)
            Dim j1 As Int16
            Dim ent As Int16
            Dim ent0 As Int16 = 0
            Dim NewBloom As Integer
            Dim JOBWhere As String = Nothing
            Dim JobToten As Integer = 0
            Dim BoxOfMatchingSels As Integer = 0
            Dim oDDv As DDvType
            Dim Expression As String

            ' Holds one index array per distinct selection box. The comparer chosen by EngineBit
            ' decides which arrays count as equal, so repeated boxes collapse into one.
            Dim BoxOfDims As HashSet(Of UInt32())

            'select all input blocks
            For zJ1 = 1 To oStm.oLay.BlockNr
                Try
                    If oStm.oLay.Block(zJ1).DDv > 0 Then
                        Dim oInputDDv = oStm.oLay.Block(zJ1).oDDv
                        JL.SetDDeSelA(oStm, oInputDDv.Dims.nrd, oInputDDv.Dims.DDe)
                    End If
                Catch ex As Exception
                End Try
            Next
            Dim zIdx As Integer
            ' The time phase runs only when the target has a time dimension.
            If JL.oDDvTgt.time > 0 Then
                '------------------------------------------------
                'TIME SELECTION PHASE
                '------------------------------------------------

                Dim HasFlowBlock As Boolean

                ' A single block with BlockFunction > 2 is enough to switch to the extended
                ' horizon.
                For zJ1 = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(zJ1).BlockFunction > 2 Then
                        HasFlowBlock = True
                    End If
                Next

                Dim IniPeriod As Int32 = CInt(GetFirstPeriodIdxInstatus(oStm, JL.oDDvTgt.time))
                Dim EndPeriod As Int32 = CInt(GetLastPeriodIdxInstatus(oStm, JL.oDDvTgt.time))
                JL.PatternTimeHorizon = New HashSet(Of Integer)
                ' Without a flow block the horizon is IniPeriod..EndPeriod. With one, it starts
                ' nrPyear-1 periods earlier, but never before xMin. Example: IniPeriod 25, nrPyear
                ' 12, xMin 1 starts at 14; with xMin 20 it starts at 20.
                If Not HasFlowBlock Then
                    For zIdx = IniPeriod To EndPeriod
                        JL.PatternTimeHorizon.Add(zIdx)
                    Next
                Else
                    For zIdx = Math.Max(oStm.oDtb.DDe(JL.oDDvTgt.time).xMin, IniPeriod - oStm.oDtb.DDe(JL.oDDvTgt.time).nrPyear + 1) To EndPeriod
                        JL.PatternTimeHorizon.Add(zIdx)
                    Next
                End If

                JL.PatternTimeReplace = New HashSet(Of Integer)
                ' Only positions 1..Count-1 of the time selection array are checked, so position 0
                ' is never added to PatternTimeReplace.
                zIdx = JL.DDeSelA(JL.oDDvTgt.time).Count - 1
                For zJ1 = 1 To zIdx
                    If JL.DDeSelA(JL.oDDvTgt.time)(zJ1) <> 0 Then
                        JL.PatternTimeReplace.Add(zJ1)
                    End If
                Next
            End If

            ' -1 marks that JobAcrDDe is not among the first nrd_H target dimensions. A match is
            ' stored 0-based (ent - 1), so it can index the box arrays directly.
            oStm.SessionDTB.oJob.JOBpatternAcrDDePos0 = -1
            If oStm.SessionDTB.oJob.JobAcrDDe > 0 Then
                For ent = 1 To JL.oDDvTgt.Dims.nrd_H
                    If JL.oDDvTgt.Dims.DDe(ent) = oStm.SessionDTB.oJob.JobAcrDDe Then
                        oStm.SessionDTB.oJob.JOBpatternAcrDDePos0 = ent - 1
                        Exit For
                    End If
                Next
            End If

            '------------------------------------------------------------------------------------------------------
            'Go to SET OBSERVATION

            JL.SelA(oStm)
            ' Publishes the table built by SelA on the job, where the per-box executions below can
            ' reach it.
            oStm.SessionDTB.oJob.BAR5TEN = JL.BAR5TEN

            oDDv = JL.oDDvTgt
            Expression = "Pop"
            ' Expression is always "Pop" here, so the test reduces to SelPushLastMode = "Keep". In
            ' that case a pending kept selection is popped before the per-box pushes.
            If Expression = "Pop" And oStm.SessionDTB.oSel.SelPushLastMode = "Keep" Then
                SelPush(oStm, "Pop")
            End If

            '------------------------------------------------------------------------------------------------------


            Dim dimNrd = oDDv.Dims.nrd
            ' Sized by nrd and filled from index 1. Dimensions with isj set, and the one equal to
            ' JobAcrDDe, are skipped, so JOBentsNr can be smaller than nrd and the trailing slots
            ' stay Nothing.
            ReDim oStm.SessionDTB.oJob.JOBents(dimNrd)
            For j1 = 1 To dimNrd
                If Not oDDv.Dims.isj(j1) And Not oDDv.Dims.DDe(j1) = oStm.SessionDTB.oJob.JobAcrDDe Then
                    ent0 += 1
                    ent = oStm.oDtb.EntTbl(oDDv.Dims.dmh(j1))
                    NewBloom = NewBloom * oStm.SessionDTB.oEnt(ent).Instat
                    oStm.SessionDTB.oJob.JOBents(ent0) = New JOBentsType
                    oStm.SessionDTB.oJob.JOBents(ent0).DDe = ent
                    oStm.SessionDTB.oJob.JOBents(ent0).Tree = oStm.oDtb.DDe(ent).Tree
                    oStm.SessionDTB.oJob.JOBents(ent0).SelIni = oStm.oDtb.DDe(ent).SelIni
                    oStm.SessionDTB.oJob.JOBents(ent0).SelEnd = oStm.oDtb.DDe(ent).SelEnd
                    oStm.SessionDTB.oJob.JOBents(ent0).SelFlag = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(ent).Tree)
                    oStm.SessionDTB.oJob.JOBents(ent0).Targetdmk = oDDv.Dims.dmk(j1)
                    oStm.SessionDTB.oJob.JOBents(ent0).xMin = oStm.oDtb.DDe(ent).xMin
                End If
            Next j1
            oStm.SessionDTB.oJob.JOBentsNr = ent0

            Select Case oDDv.EngineBit
                Case EngineBit.JEngine1
                    BoxOfDims = New HashSet(Of UInt32())(New BoxEqualityComparerJ1(oDDv.Dims.nrd))
                Case EngineBit.JEngine2
                    BoxOfDims = New HashSet(Of UInt32())(New BoxEqualityComparerJ2(oDDv.Dims.nrd))
                Case EngineBit.JEngine3
                    BoxOfDims = New HashSet(Of UInt32())(New BoxEqualityComparerJ3(oDDv.Dims.nrd))
                Case EngineBit.JEngine4
                    BoxOfDims = New HashSet(Of UInt32())(New BoxEqualityComparerJ4(oDDv.Dims.nrd))
            End Select


            ' With no accumulator position, every key of each BAR5TEN map 0..MAPSnr0 is added as
            ' it stands. Otherwise each key is cut to nrd_H entries and the accumulator slot is
            ' zeroed. Example: nrd_H 3, position 1, keys {4,7,2} and {4,9,2} both become {4,0,2}
            ' and merge into one box.
            If oStm.SessionDTB.oJob.JOBpatternAcrDDePos0 = -1 Then
                For ents = 0 To oStm.oDtb.MAPSnr0
                    For Each idxArray As UInt32() In JL.BAR5TEN(ents).Keys
                        BoxOfDims.Add(idxArray)
                    Next
                Next
            Else
                Dim ttIdxDim As UInt32()
                For ents = 0 To oStm.oDtb.MAPSnr0
                    For Each idxArray As UInt32() In JL.BAR5TEN(ents).Keys
                        ' A fresh array is needed on every pass because the HashSet keeps the
                        ' reference; reusing one buffer would change keys already stored.
                        ReDim ttIdxDim(oDDv.Dims.nrd_H - 1)
                        Array.Copy(idxArray, ttIdxDim, oDDv.Dims.nrd_H)
                        ttIdxDim(oStm.SessionDTB.oJob.JOBpatternAcrDDePos0) = 0
                        BoxOfDims.Add(ttIdxDim)
                    Next
                Next
            End If

            ' The number of distinct boxes, passed to every SelJOBexecDoTen call.
            BoxOfMatchingSels = BoxOfDims.Count

            For Each DSels In BoxOfDims
                Dim DSelsData As UInt32()
                ' Zero slots are removed before pushing, so {4,0,2} is pushed as {4,2}, while
                ' SelJOBexecDoTen still receives the original array with its zero. An all-zero box
                ' leaves zSels at -1, and ReDim Preserve then yields an empty array.
                If DSels.Contains(0) Then
                    Dim SelsData(DSels.Length - 1) As UInt32
                    Dim zSels As Int32 = -1
                    For Each item As UInt32 In DSels
                        If item > 0 Then
                            zSels += 1
                            SelsData(zSels) = item
                        End If
                    Next
                    ReDim Preserve SelsData(zSels)
                    DSelsData = SelsData
                Else
                    DSelsData = DSels
                End If
                ' Each box runs as push, execute, pop, so every box starts from the same selection
                ' state. After the loop, "Keep" is pushed once.
                SelPush(oStm, "JobKeepTen", , , , , DSelsData)
                SelJOBexecDoTen(oStm, DSels, JOBWhere, JobToten, BoxOfMatchingSels, JL)
                SelPush(oStm, Expression)
            Next

            SelPush(oStm, "Keep")

            ' Reread from the job after all boxes have executed, so the save writes the table as
            ' it stands then.
            JL.BAR5TEN = oStm.SessionDTB.oJob.BAR5TEN
            ' SLK_WRITING stays reset while waiting for SLK_READING and saving. Finally sets it
            ' again even on failure. The rethrow reaches the outer Catch, which returns False.
            SyncLock JL.oDDvTgt.SLK_DDV2
                Try
                    JL.oDDvTgt.SLK_WRITING.Reset()
                    JL.oDDvTgt.SLK_READING.WaitOne()
                    JL.DBL_Save(False, False, False)
                Catch ex As Exception
                    Throw ex
                Finally
                    JL.oDDvTgt.SLK_WRITING.Set()
                End Try
            End SyncLock
            ' Runs after the lock is released, unlike JOB02eqConstant, which calls BAR5saveBook
            ' inside its lock.
            JL.oDDvTgt.BAR5saveBook(oStm, True, False)

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    'I2L13 CORRECT JOB-02
    Public Function JOB02eqConstant(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByVal ConstantValue As Double) As Boolean
        Try
            Dim JL As New JLayClass(oStm, oDDv, ConstantValue)
            Dim ret As Boolean = True
            SyncLock JL.oDDvTgt.SLK_DDV2
                Try
                    JL.oDDvTgt.SLK_WRITING.Reset()
                    JL.oDDvTgt.SLK_READING.WaitOne()

                    ' The result of EqConstant becomes the return value. DBL_Save runs even when
                    ' EqConstant returns False.
                    ret = JL.EqConstant(oStm)

                    JL.DBL_Save(False, True, False)
                    JL.oDDvTgt.BAR5saveBook(oStm, True, False)
                Catch ex As Exception
                    ' Setting ret has no visible effect, because the rethrow reaches the outer
                    ' Catch, which returns False.
                    ret = False
                    Throw ex
                Finally
                    JL.oDDvTgt.SLK_WRITING.Set()
                End Try
            End SyncLock
            Return ret
        Catch ex As Exception
            Return False
        End Try
    End Function
    'I2L13 CORRECT JOB-02
    Public Function JOB02GetPeriodsBasedOn(ByVal oStm As oStmType, ByVal DDvIdx As Integer, ByVal ByTimeDDe As Int16) As List(Of Int32)
        Dim PeriodsList As New List(Of Int32)
        Try
            ' The target is the first entry of DDvBiggestByIdx(DDvIdx). It is loaded with
            ' FirstFlow0 set only in GetTenAs0AtFirstFlow mode.
            Dim oDDv = oStm.oDtb.DDv(oStm.oDtb.DDvBiggestByIdx(DDvIdx).First)
            Dim FirstFlow0 As Boolean
            FirstFlow0 = oDDv.tenMode = BoardDEFs.en_tenMode.GetTenAs0AtFirstFlow
            oDDv.BAR5Load(oStm, FirstFlow0)
            oStm.SessionDTB.oJob.JOBtargetDDv = oDDv.iDDv

            Dim JL As New JLayClass(oStm, oDDv, False)
            PeriodsList = JL.GetPeriodsBasedOn()
            ' When the requested time dimension is the variable's own, the periods are returned
            ' unchanged. Otherwise the first relation from that time dimension to ByTimeDDe maps
            ' each period through B_RelMoreGet. Periods whose seek reports NoMatch are dropped,
            ' and duplicates are kept once. With no such relation the result is an empty list.
            If ByTimeDDe = oDDv.time Then
                Return PeriodsList
            Else
                Dim SuPerdsList As New List(Of Int32)
                For zr = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(zr).idxl = oDDv.time And oStm.oDtb.DDr(zr).idxm = ByTimeDDe Then
                        For i = 0 To PeriodsList.Count - 1
                            oStm.oDtb.ENT(oDDv.time).BIdxSeek(oStm, PeriodsList(i))
                            If Not oStm.SessionDTB.oEnt(oDDv.time).NoMatch Then
                                Dim tpr = oStm.oDtb.ENT(oDDv.time).B_RelMoreGet(oStm.oDtb.DDr(zr).offs, PeriodsList(i))
                                If Not SuPerdsList.Contains(tpr) Then
                                    SuPerdsList.Add(tpr)
                                End If
                            End If
                        Next
                        Exit For
                    End If
                Next zr
                Return SuPerdsList
            End If
        Catch ex As Exception
            ' Nothing signals an error, which is distinct from an empty list.
            Return Nothing
        End Try
    End Function
    'I2L13 CORRECT JOB-02
    Public Function JOB02GetMembersBasedOn(ByVal oStm As oStmType, ByVal DDvIdx As Integer, ByVal EntityIdx As Integer, ByVal Word As String, ByVal Distance As Integer) As Integer()
        Dim MembersList As New List(Of Int32)
        Try
            Dim oDDv = oStm.oDtb.DDv(oStm.oDtb.DDvBiggestByIdx(DDvIdx).First)
            Dim FirstFlow0 As Boolean
            FirstFlow0 = oDDv.tenMode = BoardDEFs.en_tenMode.GetTenAs0AtFirstFlow
            oDDv.BAR5Load(oStm, FirstFlow0)
            oStm.SessionDTB.oJob.JOBtargetDDv = oDDv.iDDv

            ' DDeD is the 1-based dimension reached, DDeL the relation index (0 when the dimension
            ' is EntityIdx itself), and DDeM that relation's offset.
            Dim DDeD As Int16 = 0
            Dim DDeL As Int16 = 0
            Dim DDeM As Int16 = 0
            Dim isj As Boolean = False
            For zI = 1 To oDDv.Dims.nrd
                If oDDv.Dims.dmh(zI) = EntityIdx Then DDeD = zI : DDeL = 0 : DDeM = 0 : isj = oDDv.Dims.isj(zI) : Exit For
            Next
            ' The inner Exit For leaves only the relation loop. The outer loop keeps going, so the
            ' last dimension with a matching relation wins.
            If DDeD = 0 Then
                For zI = 1 To oDDv.Dims.nrd
                    For i = 1 To oStm.oDtb.DDrNr
                        If oStm.oDtb.DDr(i).idxl = oDDv.Dims.dmh(zI) And oStm.oDtb.DDr(i).idxm = EntityIdx Then
                            DDeD = zI : DDeL = i : DDeM = oStm.oDtb.DDr(i).offs : isj = oDDv.Dims.isj(zI)
                            Exit For
                        End If
                    Next
                Next
            End If
            ' An entity not reachable from any dimension yields an empty array, not the {0}
            ' returned below for an empty member list.
            If DDeD = 0 Then Return MembersList.ToArray
            ' In GetTenAs0AtFirstFlow mode JLayClass lists the members. Otherwise a non-empty
            ' variable fills one bag per dimension entity: typ 1-4 through SelectBasedOn, and typ
            ' 5 through SelectCutIron, but only with a non-empty Word. Any other typ leaves the
            ' list empty.
            If oDDv.tenMode = BoardDEFs.en_tenMode.GetTenAs0AtFirstFlow Then
                Dim JL As New JLayClass(oStm, oDDv, False)
                MembersList = JL.GetMembersBasedOn(DDeD, isj)
            Else
                If Not oDDv.IsEmpty(False) Then
                    Dim entIdxBag As New Dictionary(Of Integer, ConcurrentDictionary(Of Integer, Byte))
                    For z1 As Integer = 1 To oDDv.Dims.nrd
                        entIdxBag.Add(oDDv.Dims.dmh(z1), New ConcurrentDictionary(Of Integer, Byte))
                    Next
                    Select Case oDDv.typ
                        Case 1, 2, 3, 4
                            oDDv.BAR5TEN.SelectBasedOn(oStm, EntityIdx, entIdxBag)
                            MembersList.AddRange(entIdxBag(oDDv.Dims.dmh(DDeD)).Keys)
                        Case 5
                            If Not String.IsNullOrEmpty(Word) Then
                                oDDv.BAR5TEN.SelectCutIron(oStm, EntityIdx, Word, Distance, entIdxBag)
                                MembersList.AddRange(entIdxBag(oDDv.Dims.dmh(DDeD)).Keys)
                            End If
                    End Select
                End If
            End If
            ' Members reached through a relation are translated with offset DDeM. Unmatched
            ' members are dropped and duplicates are kept once.
            If DDeL <> 0 Then
                Dim suPerdsList As New List(Of Int32)
                For i = 0 To MembersList.Count - 1
                    oStm.oDtb.ENT(oDDv.Dims.DDe(DDeD)).BIdxSeek(oStm, MembersList(i))
                    If Not oStm.SessionDTB.oEnt(oDDv.Dims.DDe(DDeD)).NoMatch Then
                        Dim tpr = oStm.oDtb.ENT(oDDv.Dims.DDe(DDeD)).B_RelMoreGet(DDeM, MembersList(i))
                        If Not suPerdsList.Contains(tpr) Then
                            suPerdsList.Add(tpr)
                        End If
                    End If
                Next
                MembersList = suPerdsList
            End If
            ' Slot 0 stays 0 and matches are written from slot 1, so the result always starts with
            ' 0. An empty member list therefore returns {0}.
            Dim MS As Integer() = New Integer(MembersList.Count) {}
            Dim mscnt As Integer = 0
            If MembersList.Count > 0 Then
                Dim p = oStm.oDtb.EntTbl(EntityIdx)
                ' When the dimension's srt is 0, the list is returned in its own order with a
                ' leading 0 added unless one is already there.
                If oStm.oDtb.DDe(oDDv.Dims.DDe(DDeD)).srt = 0 Then
                    If MembersList.Count > 0 Then
                        If MembersList(0) <> 0 Then
                            MembersList.Insert(0, 0)
                        End If
                    End If
                    Return MembersList.ToArray
                End If
                ' Otherwise the order follows IdxPtrStd of EntityIdx's table entry, keeping only
                ' listed members. Example: members {7,3} and IdxPtrStd {3,5,7} give {0,3,7}.
                ' Members absent from IdxPtrStd are left out, and the array is trimmed to mscnt +
                ' 1.
                For Each item In oStm.oDtb.ENT(p).XCDR.IdxPtrStd
                    If MembersList.Contains(item) Then
                        mscnt = mscnt + 1
                        MS(mscnt) = item
                    End If
                Next
            End If
            If mscnt < MS.Length - 1 Then ReDim Preserve MS(mscnt)
            Return MS

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    'I2L13 CORRECT JOB-02
    Public Function JOB02MxDyn(ByVal oStm As oStmType, ByVal oDDv As DDvType) As Boolean
        Try
            oStm.SessionDTB.oJob.JOBtargetDDv = oDDv.iDDv
            ' The flag is set on oDDv before JLayClass is built. Finally clears it through
            ' JL.oDDvTgt, and the outer Catch clears it on oDDv when a failure happens outside the
            ' lock.
            oDDv.MxDynRunning = True
            Dim JL As New JLayClass(oStm, oDDv)
            SyncLock JL.oDDvTgt.SLK_DDV2
                Try
                    JL.oDDvTgt.MxDynRunning = True
                    JL.oDDvTgt.SLK_WRITING.Reset()
                    JL.oDDvTgt.SLK_READING.WaitOne()
                    JL.MxDyn(oStm)
                    ' The eight MxDyn lists on oDDv are dropped once MxDyn succeeds. An exception
                    ' skips this and leaves them as they were.
                    oDDv.BAR5lstSMxDyn = Nothing
                    oDDv.BAR5lstDMxDyn = Nothing
                    oDDv.BAR5lstIMxDyn = Nothing
                    oDDv.BAR5lstCMxDyn = Nothing
                    oDDv.BAR5lstT1MxDyn = Nothing
                    oDDv.BAR5lstGMxDyn = Nothing
                    oDDv.BAR5lstT3MxDyn = Nothing
                    oDDv.BAR5lstBitMxDyn = Nothing
                Catch ex As Exception
                    Throw ex
                Finally
                    JL.oDDvTgt.SLK_WRITING.Set()
                    JL.oDDvTgt.MxDynRunning = False
                End Try
            End SyncLock
            Return True
        Catch ex As Exception
            oDDv.MxDynRunning = False
            Return False
        End Try
    End Function
    Public Function JOB02WriteBeam(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByVal Entities As List(Of Integer), ByVal TsList As List(Of BeamTSL.BtsLearning.TsCls), ByVal WriteTo As BeamTSL.BtsLearning.BeamWriteToEnum, ByVal HereMergeObservedValues As Boolean) As Boolean
        Try
            oStm.SessionDTB.oJob.JOBtargetDDv = oDDv.iDDv
            Dim JL As JLayClass
            ' For a variable linked to a CNJ entry, the entry is opened through ApriCNJ when it is
            ' not running. Its array is then wrapped: JAR5128 for JEngine2 and JAR5064 for any
            ' other engine, and only when Arr5 is Nothing or empty.
            If oDDv.CNJ > 0 Then
                Dim oDDj = oStm.oDtb.DDj(oDDv.CNJ)
                If Not oDDj.run Then
                    ApriCNJ(oStm, oDDj.iDDj)
                End If
                If oDDj.EngineBit = EngineBit.JEngine2 Then
                    If IsNothing(oDDj.JAR5128.Arr5) OrElse oDDj.JAR5128.Arr5.Count = 0 Then
                        oDDj.JAR5128.WrapToArray(oDDj.IdxMaxRounded)
                    End If
                Else
                    If IsNothing(oDDj.JAR5064.Arr5) OrElse oDDj.JAR5064.Arr5.Count = 0 Then
                        oDDj.JAR5064.WrapToArray(oDDj.IdxMaxRounded)
                    End If
                End If
            End If
            JL = New JLayClass(oStm, oDDv)
            SyncLock JL.oDDvTgt.SLK_DDV2
                Try
                    JL.oDDvTgt.MxDynRunning = True
                    JL.oDDvTgt.SLK_WRITING.Reset()
                    JL.oDDvTgt.SLK_READING.WaitOne()
                    ' Uses the same flag, lock sequence and list clearing as JOB02MxDyn. The
                    ' MxDynRunning flag on oDDv is not set beforehand here.
                    JL.WriteBeam(oStm, Entities, TsList, WriteTo, HereMergeObservedValues)
                    oDDv.BAR5lstSMxDyn = Nothing
                    oDDv.BAR5lstDMxDyn = Nothing
                    oDDv.BAR5lstIMxDyn = Nothing
                    oDDv.BAR5lstCMxDyn = Nothing
                    oDDv.BAR5lstT1MxDyn = Nothing
                    oDDv.BAR5lstGMxDyn = Nothing
                    oDDv.BAR5lstT3MxDyn = Nothing
                    oDDv.BAR5lstBitMxDyn = Nothing
                Catch ex As Exception
                    Throw ex
                Finally
                    JL.oDDvTgt.SLK_WRITING.Set()
                    JL.oDDvTgt.MxDynRunning = False
                End Try
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function JOB02total(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByVal PY As Boolean) As Double
        Try
            ' An empty variable returns 0 without building a JLayClass. Errors also return 0, so
            ' callers cannot tell a zero total from a failure.
            If oDDv.IsEmpty(False) Then Return 0
            Dim JL As New JLayClass(oStm, oDDv, PY)
            Return JL.Total(oStm, PY)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Public Function JOB02DataPicker(ByVal oStm As oStmType, ByVal PkrExpression As String, ByVal SelectKeepEntityMember As Dictionary(Of Int16, Integer), ByVal DoSelPop As Boolean) As Double
        Dim DDeOutLst As New Dictionary(Of Int16, List(Of Integer))
        ' Each key maps to the two-element list {0, member}. A Nothing or empty dictionary
        ' forwards an empty map, and DoSelPop is passed through unchanged.
        If Not IsNothing(SelectKeepEntityMember) AndAlso SelectKeepEntityMember.Count > 0 Then
            For Each key In SelectKeepEntityMember.Keys
                Dim plst As New List(Of Integer)
                plst.Add(0)
                plst.Add(SelectKeepEntityMember(key))
                DDeOutLst(key) = plst
            Next
        End If
        Return JOB02DataPicker(oStm, PkrExpression, DDeOutLst, DoSelPop)
    End Function
#End Region
End Module
