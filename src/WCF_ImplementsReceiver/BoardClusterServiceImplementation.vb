' Handles the master's side of a cluster in which slave nodes upload and download deltas for the
' databases kept in the shared DTBs dictionary. A slave first announces itself through
' KLS_HereIam, which registers it in KLEslavesStatus or KLMslavesStatus according to
' PrivateNetwork and tells it when to download next. KLS_UL merges its uploaded cube and entity
' deltas and keeps the KLM_DownLoader timer running. KLS_GetNewEntitySidx, KLS_GetNewJarrIdx and
' KLS_SetNewJarrIdx hand out and publish indexes so all nodes agree on them, and KLM_DL applies a
' delta set after dropping large sets whose sizes match the last upload. Shared database state is
' written under the CommitLock write lock, with finer SyncLocks per database, entity or jarr, and
' GetServerAddress routes a user to the least loaded connected slave.
Imports System.Collections.Generic
Imports BoardAdapters
Imports BeamTSL
Imports BoardSharedStructures
Imports BoardUtilities


Namespace WCF_ImplementsReceiver
Public NotInheritable Class BoardClusterServiceImplementation
    ''' <summary>
    ''' Returns Nothing for an unknown database; otherwise stamps the slave's last download time and
    ''' returns the database's Previous cube, jarr and entity deltas. The slave is looked up by
    ''' indexer, so it is expected to be registered already, as KLS_HereIam does for private-network
    ''' slaves.
    ''' </summary>
    Public Shared Function KLE_DL(ByVal Request As BEng.WCF_ServiceObjectTypes.KLE_DLRequest) As BEng.WCF_ServiceObjectTypes.KLE_DLResponse

        If Not DTBs.ContainsKey(Request.DbNam) Then Return Nothing

        KLEslavesStatus(Request.SlaveName).LastDownloadTime = Now

        Dim oDtb As COMMON_TYPES_D.oDtbType
        oDtb = DTBs(Request.DbNam)
        Return New BEng.WCF_ServiceObjectTypes.KLE_DLResponse(oDtb.DbNam, oDtb.KLMdeltaCubesPrevious, oDtb.KLMdeltaJarrsPrevious, oDtb.KLMdeltaEntsPrevious)

    End Function

    ''' <summary>
    ''' For a known database, trims the request's deltas, expands and pre-merges the cubes, then
    ''' applies everything and stores the version under the CommitLock write lock. An unknown
    ''' database is ignored, and the reply is still ErrorCode 0.
    ''' </summary>
    Public Shared Function KLM_DL(ByVal Request As BEng.WCF_ServiceObjectTypes.KLM_DLRequest) As BEng.WCF_ServiceObjectTypes.KLM_DLResponse

        If DTBs.ContainsKey(Request.DbNam) Then


            Dim oDtb As COMMON_TYPES_D.oDtbType
            oDtb = DTBs(Request.DbNam)


            ' A cube set of more than 10 pages whose page count equals the DDv's
            ' KLSlastUploadPagesCount is dropped, and the counter is reset to 0 so the match
            ' suppresses it once only. Example: last upload 25 pages, request 25 pages for that
            ' iDDv, so it is removed and the counter becomes 0; a set of 8 pages is never dropped.
            Dim iDDv128ToRemove As New Generic.List(Of Short)
            For Each iDDv As Short In Request.KLMdeltaCubes.iDDv128.Keys
                If Request.KLMdeltaCubes.iDDv128(iDDv).Count > 10 Then
                    If Request.KLMdeltaCubes.iDDv128(iDDv).Count = oDtb.DDv(iDDv).KLSlastUploadPagesCount Then
                        iDDv128ToRemove.Add(iDDv)
                        oDtb.DDv(iDDv).KLSlastUploadPagesCount = 0
                    End If
                End If
            Next
            ' Keys are collected first and removed afterwards because the loop above is
            ' enumerating the same Keys collection.
            For Each iDDv As Short In iDDv128ToRemove
                Request.KLMdeltaCubes.iDDv128.Remove(iDDv)
            Next

            ' Same rule for the 064 sets, checked against the same KLSlastUploadPagesCount counter
            ' used for the 128 sets.
            Dim iDDv064ToRemove As New Generic.List(Of Short)
            For Each iDDv As Short In Request.KLMdeltaCubes.iDDv064.Keys
                If Request.KLMdeltaCubes.iDDv064(iDDv).Count > 10 Then
                    If Request.KLMdeltaCubes.iDDv064(iDDv).Count = oDtb.DDv(iDDv).KLSlastUploadPagesCount Then
                        iDDv064ToRemove.Add(iDDv)
                        oDtb.DDv(iDDv).KLSlastUploadPagesCount = 0
                    End If
                End If
            Next
            For Each iDDv As Short In iDDv064ToRemove
                Request.KLMdeltaCubes.iDDv064.Remove(iDDv)
            Next

            ' Map numbers run from 0 to MAPSnr0 inclusive, and each map has its own counter in
            ' KLSlastUploadPagesCountTEN.
            For TENnr As Short = 0 To oDtb.MAPSnr0
                Dim iDDv0XXToRemove As New Generic.List(Of Short)
                For Each iDDv As Short In Request.KLMdeltaCubes.iDDvTEN(TENnr).Keys
                    If Request.KLMdeltaCubes.iDDvTEN(TENnr)(iDDv).Count > 10 Then
                        If Request.KLMdeltaCubes.iDDvTEN(TENnr)(iDDv).Count = oDtb.DDv(iDDv).KLSlastUploadPagesCountTEN(TENnr) Then
                            iDDv0XXToRemove.Add(iDDv)
                            oDtb.DDv(iDDv).KLSlastUploadPagesCountTEN(TENnr) = 0
                        End If
                    End If
                Next
                For Each iDDv As Short In iDDv0XXToRemove
                    Request.KLMdeltaCubes.iDDvTEN(TENnr).Remove(iDDv)
                Next
            Next

            ' Jarr sets use a threshold of 1000 entries and a tolerance of 2 against
            ' KLSlastUploadJarrsCount, and the counter is not reset. Example: 1500 against 1502
            ' gives 2, so it is removed; 1500 against 1503 is kept.
            Dim iDDjp128toRemove As New Generic.List(Of Short)
            For Each iDDj As Short In Request.KLMdeltaJarrs.Jarr128.Keys
                If Request.KLMdeltaJarrs.Jarr128(iDDj).Count > 1000 Then
                    If Math.Abs(Request.KLMdeltaJarrs.Jarr128(iDDj).Count - oDtb.DDj(iDDj).KLSlastUploadJarrsCount) <= 2 Then
                        iDDjp128toRemove.Add(iDDj)
                    End If
                End If
            Next
            For Each iDDj As Short In iDDjp128toRemove
                Request.KLMdeltaJarrs.Jarr128.Remove(iDDj)
            Next


            ' Same rule for the 064 jarrs, using the same KLSlastUploadJarrsCount counter.
            Dim iDDjp064toRemove As New Generic.List(Of Short)
            For Each iDDj As Short In Request.KLMdeltaJarrs.Jarr064.Keys
                If Request.KLMdeltaJarrs.Jarr064(iDDj).Count > 1000 Then
                    If Math.Abs(Request.KLMdeltaJarrs.Jarr064(iDDj).Count - oDtb.DDj(iDDj).KLSlastUploadJarrsCount) <= 2 Then
                        iDDjp064toRemove.Add(iDDj)
                    End If
                End If
            Next
            For Each iDDj As Short In iDDjp064toRemove
                Request.KLMdeltaJarrs.Jarr064.Remove(iDDj)
            Next


            ' Unlike the cube pages, every map compares against the single KLSlastUploadJarrsCount
            ' of the DDj.
            For TENnr As Short = 0 To oDtb.MAPSnr0
                Dim iDDjTententoRemove As New Generic.List(Of Short)
                For Each iDDj As Short In Request.KLMdeltaJarrs.JarrTEN(TENnr).Keys
                    If Request.KLMdeltaJarrs.JarrTEN(TENnr)(iDDj).Count > 1000 Then
                        If Math.Abs(Request.KLMdeltaJarrs.JarrTEN(TENnr)(iDDj).Count - oDtb.DDj(iDDj).KLSlastUploadJarrsCount) <= 2 Then
                            iDDjTententoRemove.Add(iDDj)
                        End If
                    End If
                Next
                For Each iDDj As Short In iDDjTententoRemove
                    Request.KLMdeltaJarrs.JarrTEN(TENnr).Remove(iDDj)
                Next
            Next


            ' These two steps run before CommitLock is taken, so only the update and version calls
            ' below hold the write lock.
            KLMsetCubesExpand(oDtb, Request.KLMdeltaCubes)

            KLMupdateCubesPreMergeLocalDeltas(oDtb, Request.KLMdeltaCubes)

            ' The version is updated only when the database is not marked KLSsharedStorage.
            Dim fUpdateVersion As Boolean = Not oDtb.KLSsharedStorage

            ' Finally releases the write lock even if the update or version call throws.
            Try
                CommitLock.EnterWriteLock()
                KLMupdateCubes(oDtb, Request.KLMdeltaEnts, Request.KLMdeltaJarrs, Request.KLMdeltaCubes, fUpdateVersion)
                ' The version is written after the cubes, entities and jarrs, in the same locked
                ' section, so it never precedes the data.
                KLMverSetToDTB(oDtb, Request.TodayNR, Request.DLCounter)
            Finally
                CommitLock.ExitWriteLock()
            End Try

        End If

        ' ErrorCode is 0 on every path, including an unknown database.
        Return New BEng.WCF_ServiceObjectTypes.KLM_DLResponse With {.ErrorCode = 0}

    End Function


    ''' <summary>
    ''' Registers the slave by name in KLEslavesStatus when it reports a private network and in
    ''' KLMslavesStatus otherwise. An existing entry is kept and not replaced by the new SlaveData.
    ''' Replies with the download schedule and the history of the databases the slave clusters.
    ''' </summary>
    Public Shared Function KLS_HereIam(ByVal Request As BEng.WCF_ServiceObjectTypes.KLS_HereIamRequest) As BEng.WCF_ServiceObjectTypes.KLS_HereIamResponse

        If Request.SlaveData.PrivateNetwork Then

            If Not KLEslavesStatus.ContainsKey(Request.SlaveData.SlaveName) Then
                KLEslavesStatus.Add(Request.SlaveData.SlaveName, Request.SlaveData)
            End If

        Else

            If Not KLMslavesStatus.ContainsKey(Request.SlaveData.SlaveName) Then
                KLMslavesStatus.Add(Request.SlaveData.SlaveName, Request.SlaveData)
            End If
            ' Each announcement marks a KLM slave as connected again, which makes it eligible in
            ' GetServerAddress.
            KLMslavesStatus(Request.SlaveData.SlaveName).Disconnected = False

        End If

        Dim HereIamResponse As New BEng.WCF_ServiceObjectTypes.KLS_HereIamResponse
        With HereIamResponse
            .Success = True
            ' Minutes converted to milliseconds; 5 minutes gives 300000.
            .DownloadInterval_ms = MasterParams.DownloadInterval_min * 60000
            ' Time left until the master's next download, plus a jitter of
            ' DownloadMaxDelay_sec*1000*(Rnd()+0.1)/10 ms, which is 1% to 11% of the maximum
            ' delay. Example: 60 s gives 600 to 6600 ms, so slaves do not all start together.
            .NextDownloadInterval_ms = KLM_NextDownLoadTime_ms - GetTickCount() + (MasterParams.DownloadMaxDelay_sec * 1000 * (Rnd() + 0.1) / 10)
            ' A negative value means the scheduled time is already behind the current tick count,
            ' so it is pushed forward one day (86400000 ms).
            If .NextDownloadInterval_ms < 0 Then
                .NextDownloadInterval_ms += 86400000
            End If
            .ClusteredDBsHistory = KLMClusteredDBsHistoryGet(Request.ClusteredDBs)
        End With
        Return HereIamResponse
    End Function

    ''' <summary>
    ''' Records the slave's user count, creates the database on first upload, and notes per-slave
    ''' receive counts for the uploaded cubes. It then merges the entity and cube deltas under the
    ''' database's SLK_KLS lock and makes sure the downloader timer is running. The slave must
    ''' already be in the status dictionary that matches PrivateNetwork.
    ''' </summary>
    Public Shared Function KLS_UL(ByVal Request As BEng.WCF_ServiceObjectTypes.KLS_ULRequest) As BEng.WCF_ServiceObjectTypes.KLS_ULResponse

        If Request.PrivateNetwork Then
            KLEslavesStatus(Request.SlaveName).UsersNr = Request.UsersNR
        Else
            KLMslavesStatus(Request.SlaveName).UsersNr = Request.UsersNR
            KLMslavesStatus(Request.SlaveName).Disconnected = False
        End If

        Dim oDtb As COMMON_TYPES_D.oDtbType

        'lock
        SyncLock Z_Users.SLK_AllDBs

            ' The check and BDB_Add run inside SLK_AllDBs, so two concurrent uploads for a new
            ' name cannot both add it.
            If Not DTBs.ContainsKey(Request.DbNam) Then
                BDB_Add(Request.DbNam, False)
            End If

        End SyncLock

        oDtb = DTBs(Request.DbNam)
        ' Marks that the database received something since the last download cycle.
        oDtb.KLMsomethingUploadedMeanwhile = True

        ' Per-slave map of iDDv to the page count received.
        If Not oDtb.KLMdeltaCubesReceivesCount.ContainsKey(Request.SlaveName) Then
            oDtb.KLMdeltaCubesReceivesCount(Request.SlaveName) = New Dictionary(Of Short, Integer)
        End If
        ' Sets over 10 pages store their count and smaller ones store 0. The 128, 064 and map
        ' kinds share one map keyed by iDDv, so a later kind overwrites an earlier one for the
        ' same iDDv. Example: 40 pages for iDDv 7 stores 40; 5 pages stores 0.
        If Not IsNothing(Request.KLSdeltaCubes) Then
            If Not IsNothing(Request.KLSdeltaCubes.iDDv128) AndAlso Request.KLSdeltaCubes.iDDv128.Count > 0 Then
                For Each iDDv As Short In Request.KLSdeltaCubes.iDDv128.Keys
                    If Request.KLSdeltaCubes.iDDv128(iDDv).Count > 10 Then
                        oDtb.KLMdeltaCubesReceivesCount(Request.SlaveName)(iDDv) = Request.KLSdeltaCubes.iDDv128(iDDv).Count
                    Else
                        oDtb.KLMdeltaCubesReceivesCount(Request.SlaveName)(iDDv) = 0
                    End If
                Next
            End If
            If Not IsNothing(Request.KLSdeltaCubes.iDDv064) AndAlso Request.KLSdeltaCubes.iDDv064.Count > 0 Then
                For Each iDDv As Short In Request.KLSdeltaCubes.iDDv064.Keys
                    If Request.KLSdeltaCubes.iDDv064(iDDv).Count > 10 Then
                        oDtb.KLMdeltaCubesReceivesCount(Request.SlaveName)(iDDv) = Request.KLSdeltaCubes.iDDv064(iDDv).Count
                    Else
                        oDtb.KLMdeltaCubesReceivesCount(Request.SlaveName)(iDDv) = 0
                    End If
                Next
            End If
            ' Each map 0 to MAPSnr0 is visited, and null or empty map sets are skipped.
            For TENnr As Short = 0 To oDtb.MAPSnr0
                If Not IsNothing(Request.KLSdeltaCubes.iDDvTEN(TENnr)) AndAlso Request.KLSdeltaCubes.iDDvTEN(TENnr).Count > 0 Then
                    For Each iDDv As Short In Request.KLSdeltaCubes.iDDvTEN(TENnr).Keys
                        If Request.KLSdeltaCubes.iDDvTEN(TENnr)(iDDv).Count > 10 Then
                            oDtb.KLMdeltaCubesReceivesCount(Request.SlaveName)(iDDv) = Request.KLSdeltaCubes.iDDvTEN(TENnr)(iDDv).Count
                        Else
                            oDtb.KLMdeltaCubesReceivesCount(Request.SlaveName)(iDDv) = 0
                        End If
                    Next
                End If
            Next
        End If
        ' SLK_KLS serialises cube expansion and delta merging for this database across concurrent
        ' uploads.
        SyncLock oDtb.SLK_KLS
            KLMsetCubesExpand(oDtb, Request.KLSdeltaCubes)

            Try

                ' Releases entity bookings held by this slave for the entities it uploaded;
                ' bookings by other slaves stay untouched.
                If Request.KLSdeltaEnts.DDeElements.Count > 0 Then
                    For Each iDDe As Short In Request.KLSdeltaEnts.DDeElements.Keys
                        If oDtb.ENT(iDDe).KLM_Booked AndAlso oDtb.ENT(iDDe).KLM_BookedBySlaveName = Request.SlaveName Then
                            oDtb.ENT(iDDe).KLM_Booked = False
                            oDtb.ENT(iDDe).KLM_BookedBySlaveName = String.Empty
                        End If
                    Next
                End If
                KLMmergeDeltas(oDtb, 0, Nothing, Request.KLSdeltaEnts, Request.KLSdeltaCubes, Nothing)

            Catch ex As Exception
                ' The exception is rethrown unchanged, and leaving the SyncLock block still
                ' releases the lock.
                Throw
            End Try


        End SyncLock


        ' Every upload makes sure the download timer is running, and an already running timer is
        ' left alone.
        If Not KLM_DownLoader.Enabled Then
            KLM_DownLoader.Start()
        End If


        Return New BEng.WCF_ServiceObjectTypes.KLS_ULResponse With {.ErrorCode = 0}
    End Function

    ''' <summary>
    ''' Returns the Sidx for Request.Code in entity iDDe under the entity's SLK_ENT lock. A code
    ''' already in the dictionary is merged without CommitLock. A new code needs BCodMergeKLSallow
    ''' to agree, and then the merge runs under the CommitLock write lock; a refusal returns -1.
    ''' </summary>
    Public Shared Function KLS_GetNewEntitySidx(ByVal Request As BEng.WCF_ServiceObjectTypes.KLS_GetNewEntitySidxRequest) As BEng.WCF_ServiceObjectTypes.KLS_GetNewEntitySidxResponse

        Dim GetNewEntitySidxResponse As New BEng.WCF_ServiceObjectTypes.KLS_GetNewEntitySidxResponse

        Dim oDtb As COMMON_TYPES_D.oDtbType
        Dim oDBE As TYPES_DB.DDeType
        Dim fWritelock As Boolean


        ' The database and entity are indexed directly, so DbNam and iDDe are expected to exist.
        oDtb = BEng_DB.DTBs(Request.DbNam)
        oDtb.KLMsomethingUploadedMeanwhile = True

        oDBE = oDtb.DDe(Request.iDDe)


        fWritelock = False

        SyncLock oDtb.ENT(Request.iDDe).SLK_ENT


            Dim oStm As COMMON_TYPES_NET.oStmType

            oStm = KLS_GetNewoStm(oDtb, Request.iDDe)


            Try
                ' The code dictionary is loaded on demand when it is empty.
                If oDtb.ENT(Request.iDDe).XCDR.dicCX_Count = 0 Then
                    oDtb.ENT(Request.iDDe).BLoadCodeDic(oStm)
                End If


                ' A code not yet known will be added, so the write lock is needed.
                If Not oDtb.ENT(Request.iDDe).XCDR.dicCX_ContainsKey(Request.Code) Then
                    fWritelock = True
                End If

                If fWritelock Then
                    ' On refusal, fWritelock is cleared so Finally does not exit a lock that was
                    ' never entered.
                    If Not oDtb.ENT(Request.iDDe).BCodMergeKLSallow(Request.IsDataReader, Request.SlaveName) Then
                        GetNewEntitySidxResponse.sIdx = -1
                        fWritelock = False
                    End If
                End If


                ' This is skipped only when the refusal above set -1.
                If GetNewEntitySidxResponse.sIdx <> -1 Then

                    If fWritelock Then
                        CommitLock.EnterWriteLock()
                    End If


                    Dim XmaxChanged As Boolean = False
                    Dim fDescXadded As Boolean
                    Dim fCodeXadded As Boolean

                    oDtb.ENT(Request.iDDe).BCodMerge(oStm, Request.Code, True, XmaxChanged, Request.Desc, True, True, True, fDescXadded, fCodeXadded, False, False, False, 0)
                    ' When the range grew or a code was added, Xmax and code widths are
                    ' recomputed, the book saved and the database version bumped.
                    If XmaxChanged OrElse fCodeXadded Then
                        BEng_DD.SetDDeXmax(oStm, Request.iDDe, False)
                        oDtb.ENT(Request.iDDe).ResetCodeDescWidth(oStm.oDtb, False)
                        oDtb.ENT(Request.iDDe).ENT5saveBook(oStm, True)
                        oDtb.DtbVerSet(0, True)
                    End If
                    GetNewEntitySidxResponse.sIdx = oStm.SessionDTB.oEnt(Request.iDDe).Sidx
                    If GetNewEntitySidxResponse.sIdx <> -1 Then
                        ' xMax only grows. Example: xMax 120 and sIdx 125 gives 125; sIdx 110
                        ' leaves 120.
                        oDBE.xMax = Math.Max(oDBE.xMax, GetNewEntitySidxResponse.sIdx)
                    End If

                End If

            Finally

                ' The lock is exited only when it was entered above.
                If fWritelock Then
                    CommitLock.ExitWriteLock()
                End If

            End Try

        End SyncLock


        Return GetNewEntitySidxResponse

    End Function

    ''' <summary>
    ''' Runs fully under the CommitLock write lock and dispatches on EngineBit. The 128 and 064
    ''' storages use IdxOf, while T1D to T4D use IdxOfHshJ on map iMap0. Any other EngineBit leaves
    ''' IdxMax at the response's default.
    ''' </summary>
    Public Shared Function KLS_GetNewJarrIdx(ByVal Request As BEng.WCF_ServiceObjectTypes.KLS_GetNewJarrIdxRequest) As BEng.WCF_ServiceObjectTypes.KLS_GetNewJarrIdxResponse

        Dim GetNewJarrIdxResponse As New BEng.WCF_ServiceObjectTypes.KLS_GetNewJarrIdxResponse

        Dim oDtb As COMMON_TYPES_D.oDtbType
        Dim oDBJ As TYPES_DB.DDjType


        Dim LastIdxMax As Integer
        Try

            CommitLock.EnterWriteLock()

            oDtb = BEng_DB.DTBs(Request.DbNam)
            oDtb.KLMsomethingUploadedMeanwhile = True

            oDBJ = oDtb.DDj(Request.iDDj)
            ' LastIdxMax starts as the current IdxMax and is passed to the lookup.
            LastIdxMax = oDBJ.IdxMax
            Select Case oDBJ.EngineBit
                Case EngineBit.JAR5128
                    GetNewJarrIdxResponse.IdxMax = oDBJ.JAR5128.IdxOf(Request.HshJ_ULong, LastIdxMax, False, True, Request.IsDataEntryPhisical)
                Case EngineBit.JAR5064
                    GetNewJarrIdxResponse.IdxMax = oDBJ.JAR5064.IdxOf(Request.HshJ_ULong, LastIdxMax, False, True, Request.IsDataEntryPhisical)
                Case EngineBit.JAR5T1D
                    GetNewJarrIdxResponse.IdxMax = oDBJ.JAR5T1Ds(Request.iMap0).IdxOfHshJ(Request.HshJ_ULong, LastIdxMax, True, Request.IsDataEntryPhisical, False)
                Case EngineBit.JAR5T2D
                    GetNewJarrIdxResponse.IdxMax = oDBJ.JAR5T2Ds(Request.iMap0).IdxOfHshJ(Request.HshJ_ULong, LastIdxMax, True, Request.IsDataEntryPhisical, False)
                Case EngineBit.JAR5T3D
                    GetNewJarrIdxResponse.IdxMax = oDBJ.JAR5T3Ds(Request.iMap0).IdxOfHshJ(Request.HshJ_ULong, LastIdxMax, True, Request.IsDataEntryPhisical, False)
                Case EngineBit.JAR5T4D
                    GetNewJarrIdxResponse.IdxMax = oDBJ.JAR5T4Ds(Request.iMap0).IdxOfHshJ(Request.HshJ_ULong, LastIdxMax, True, Request.IsDataEntryPhisical, False)
            End Select
            ' Unless it is -1, IdxMax is raised to at least LastIdxMax.
            If LastIdxMax <> -1 Then
                oDBJ.IdxMax = Math.Max(oDBJ.IdxMax, LastIdxMax)
            End If

        Finally

            CommitLock.ExitWriteLock()

        End Try


        Return GetNewJarrIdxResponse

    End Function

    ''' <summary>
    ''' Applies a slave's hash-to-index assignments for one jarr: it sets IdxMax, clears the
    ''' booking, records the receive count, and merges each pair into local storage and into
    ''' KLMdeltaJarrs for other slaves. CommitLock is taken before SLK_CNJ.
    ''' </summary>
    Public Shared Function KLS_SetNewJarrIdx(ByVal Request As BEng.WCF_ServiceObjectTypes.KLS_SetNewJarrIdxRequest) As BEng.WCF_ServiceObjectTypes.KLS_SetNewJarrIdxResponse

        Dim SetNewJarrIdxResponse As New BEng.WCF_ServiceObjectTypes.KLS_SetNewJarrIdxResponse

        Dim oDtb As COMMON_TYPES_D.oDtbType
        Dim oDBJ As TYPES_DB.DDjType

        Try

            CommitLock.EnterWriteLock()

            oDtb = BEng_DB.DTBs(Request.DbNam)
            oDtb.KLMsomethingUploadedMeanwhile = True

            oDBJ = oDtb.DDj(Request.iDDj)


            SyncLock oDBJ.SLK_CNJ


                ' IdxMax takes the slave's value directly, not the larger of the two.
                oDBJ.IdxMax = Request.IdxMax
                oDBJ.KLS_Booked = False
                oDBJ.KLS_BookedByThisSlave = False

                If Not oDtb.KLMdeltaJarrsReceivesCount.ContainsKey(Request.SlaveName) Then
                    oDtb.KLMdeltaJarrsReceivesCount(Request.SlaveName) = New Dictionary(Of Short, Integer)
                End If
                ' Reset to 0, then set to the size of any set over 1000 entries; with several such
                ' sets, the last one checked wins.
                oDtb.KLMdeltaJarrsReceivesCount(Request.SlaveName)(oDBJ.iDDj) = 0

                Dim Idx As Integer
                If Not IsNothing(Request.Jarr128) AndAlso Request.Jarr128.Count > 0 Then
                    If Request.Jarr128.Count > 1000 Then
                        oDtb.KLMdeltaJarrsReceivesCount(Request.SlaveName)(oDBJ.iDDj) = Request.Jarr128.Count
                    End If
                    ' Hashes are Decimal keys for 128, Double for 064 and ULong for the map sets.
                    For Each Hsh As Decimal In Request.Jarr128.Keys
                        Idx = Request.Jarr128(Hsh)
                        oDBJ.JAR5128.IdxMerge(Hsh, Idx)
                        oDtb.KLMdeltaJarrs.MergeJarr128(oDBJ.iDDj, Hsh, Idx)
                    Next
                End If
                If Not IsNothing(Request.Jarr064) AndAlso Request.Jarr064.Count > 0 Then
                    If Request.Jarr064.Count > 1000 Then
                        oDtb.KLMdeltaJarrsReceivesCount(Request.SlaveName)(oDBJ.iDDj) = Request.Jarr064.Count
                    End If
                    For Each Hsh As Double In Request.Jarr064.Keys
                        Idx = Request.Jarr064(Hsh)
                        oDBJ.JAR5064.IdxMerge(Hsh, Idx)
                        oDtb.KLMdeltaJarrs.MergeJarr064(oDBJ.iDDj, Hsh, Idx)
                    Next
                End If
                For TENnr As Short = 0 To oDtb.MAPSnr0
                    If Not IsNothing(Request.JarrTEN(TENnr)) AndAlso Request.JarrTEN(TENnr).Count > 0 Then
                        If Request.JarrTEN(TENnr).Count > 1000 Then
                            oDtb.KLMdeltaJarrsReceivesCount(Request.SlaveName)(oDBJ.iDDj) = Request.JarrTEN(TENnr).Count
                        End If
                        For Each Hsh As ULong In Request.JarrTEN(TENnr).Keys
                            Idx = Request.JarrTEN(TENnr)(Hsh)
                            ' For any other EngineBit, only the delta merge below happens.
                            Select Case oDBJ.EngineBit
                                Case EngineBit.JAR5T1D : oDBJ.JAR5T1Ds(TENnr).IdxMerge(Hsh, Idx)
                                Case EngineBit.JAR5T2D : oDBJ.JAR5T2Ds(TENnr).IdxMerge(Hsh, Idx)
                                Case EngineBit.JAR5T3D : oDBJ.JAR5T3Ds(TENnr).IdxMerge(Hsh, Idx)
                                Case EngineBit.JAR5T4D : oDBJ.JAR5T4Ds(TENnr).IdxMerge(Hsh, Idx)
                            End Select
                            oDtb.KLMdeltaJarrs.MergeJarrTEN(TENnr, oDBJ.iDDj, Hsh, Idx)
                        Next
                    End If
                Next

            End SyncLock

            SetNewJarrIdxResponse.Succeded = True

        Finally

            CommitLock.ExitWriteLock()

        End Try

        Return SetNewJarrIdxResponse

    End Function

    ''' <summary>
    ''' Only the master answers; it returns Nothing otherwise or when no connected slave qualifies.
    ''' </summary>
    Public Shared Function GetServerAddress(ByVal Request As WCF_ServiceObjectTypes.GetServerAddressRequest) As WCF_ServiceObjectTypes.GetServerAddressResponse

        If Not MasterParams.IamMaster Then Return Nothing

        Dim AgentProfile As String
        ' The user's default database profile is uppercased, and any exception in the lookup
        ' leaves it empty.
        Try
            If Not String.IsNullOrEmpty(MasterProfiles(MasterAuthenticationObjects(Request.UserName).CommonProfile).DatabaseDefaultProfile) Then
                AgentProfile = MasterProfiles(MasterAuthenticationObjects(Request.UserName).CommonProfile).DatabaseDefaultProfile.ToUpper
            Else
                AgentProfile = String.Empty
            End If
        Catch ex As Exception
            AgentProfile = String.Empty
        End Try

        Dim SlaveNameLs As List(Of String)
        ' With no profile, every registered slave is a candidate, and disconnected ones are
        ' filtered in the scoring loop.
        If String.IsNullOrEmpty(AgentProfile) Then
            SlaveNameLs = New List(Of String)(KLMslavesStatus.Keys)
        Else
            ' Connected slaves whose OverallProfile matches ignoring case are used; if none match,
            ' connected slaves with no profile are used.
            SlaveNameLs = New List(Of String)
            For Each SlaveName As String In KLMslavesStatus.Keys
                If Not KLMslavesStatus(SlaveName).Disconnected Then
                    If KLMslavesStatus(SlaveName).OverallProfile.ToUpper = AgentProfile Then
                        SlaveNameLs.Add(SlaveName)
                    End If
                End If
            Next
            If SlaveNameLs.Count = 0 Then
                For Each SlaveName As String In KLMslavesStatus.Keys
                    If Not KLMslavesStatus(SlaveName).Disconnected Then
                        If String.IsNullOrEmpty(KLMslavesStatus(SlaveName).OverallProfile) Then
                            SlaveNameLs.Add(SlaveName)
                        End If
                    End If
                Next
            End If
        End If

        Dim BestSlaveName As String
        Dim A, MinA As Double

        MinA = Double.MaxValue
        For Each SlaveName As String In SlaveNameLs
            If Not KLMslavesStatus(SlaveName).Disconnected Then
                ' Load score is (UsersNr+1)*100/PerformanceIndex and the lowest wins, with ties
                ' keeping the first. Example: 4 users at index 50 gives 10, 9 users at index 200
                ' gives 5, so the second is chosen.
                A = ((KLMslavesStatus(SlaveName).UsersNr + 1) * 100) / KLMslavesStatus(SlaveName).PerformanceIndex
                If A < MinA Then
                    MinA = A
                    BestSlaveName = SlaveName
                End If
            End If
        Next

        If String.IsNullOrEmpty(BestSlaveName) Then
            Return Nothing
        Else
            ' The count rises at once so the next call sees the load before the slave's next
            ' KLS_UL overwrites UsersNr.
            KLMslavesStatus(BestSlaveName).UsersNr += 1
            Return New WCF_ServiceObjectTypes.GetServerAddressResponse(KLMslavesStatus(BestSlaveName).SlaveAddress,
                                                                       KLMslavesStatus(BestSlaveName).BasePort,
                                                                       KLMslavesStatus(BestSlaveName).SlaveName)
        End If
    End Function

End Class
End Namespace
