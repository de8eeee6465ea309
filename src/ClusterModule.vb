' Keeps a cluster of server processes in step. Each slave's pending edits to entities, index maps
' and cube pages are swapped out and uploaded to a master. The master gathers them, rotates its
' own buffers, and pushes the previous interval's deltas to each connected consuming slave, one
' thread-pool item per slave. Timers drive the flow: KLS_Delayer starts KLS_UpLoader,
' KLM_DownLoader runs the master's distribution and KLE_DownLoader pulls from the master, while
' the upload and distribution handlers share SLK_KLM. Incoming cube deltas pass through
' KLMsetCubesExpand, KLMupdateCubesPreMergeLocalDeltas and KLMupdateCubes in that order, because
' compaction packs values by set bit and the pre-merge clears bits. Deltas come in three cube
' families (iDDv128, iDDv064 and per-map iDDvTEN), where a (-1,-1) page key or a zero-length key
' array marks a reset of the cube.
Imports System.IO.Path
Imports BoardUtilities
Imports BoardSharedStructures
Imports BEng.WCF_ServiceObjectTypes

Public Module ClusterModule

    Public KLS_DbStoragePath As String
    ''' <summary>
    ''' Keyed by slave name. KLM_DownLoader sends to each entry that is a data consumer and not
    ''' marked disconnected. KLS_SlavesLauncher reads BasePort from it, so a launched slave with no
    ''' entry here throws KeyNotFoundException and ends that launch loop.
    ''' </summary>
    Public KLMslavesStatus, KLEslavesStatus As Dictionary(Of String, SlaveDataType)
    ''' <summary>
    ''' KLM_NextDownLoadTime_ms is a position within the 24-hour cycle of the tick counter, set by
    ''' KLM_DownLoader on each tick. KLE_DownLoadInterval_ms is the interval the master last
    ''' returned, and it is applied at the start of the next KLE tick.
    ''' </summary>
    Public KLM_NextDownLoadTime_ms, KLE_DownLoadInterval_ms As Integer
    ''' <summary>
    ''' Incremented once per KLM_DownLoader tick. With the day number, it is stamped on each
    ''' database's version and on every delta sent, so a slave's reported DLCounter can be compared
    ''' with the master's.
    ''' </summary>
    Public KLM_DLCounter As Long
    ''' <summary>
    ''' When this is left Nothing, KLMClusteredDBsHistoryGet drops per-database errors without
    ''' logging them.
    ''' </summary>
    Public KLS_ErrLog As KLS_ErrLogType
    Public KLS_TmpClusteredDBsHistory As Dictionary(Of String, KLM_DLRequest)

    Public Const KLS_MIN_NR_TO_RECOGNISE_CUBES As Integer = 10
    Public Const KLS_MIN_NR_TO_RECOGNISE_JARRS As Integer = 1000
    ''' <summary>
    ''' 24 × 60 × 60 × 1000, one day in milliseconds; KLM_DownLoader uses it to fold the tick count
    ''' into a daily cycle.
    ''' </summary>
    Public Const msPerDay As Integer = 86400000

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to whichever Timer object the field
    ''' holds. Assigning a new Timer, as KLS_Delayer_Elapsed does, moves the handler to the new
    ''' object.
    ''' </summary>
    Public WithEvents KLS_UpLoader As Timers.Timer
    Public WithEvents KLM_DownLoader As Timers.Timer
    Public WithEvents KLE_DownLoader As Timers.Timer
    Public WithEvents KLS_Delayer As Timers.Timer
    Public WithEvents KLS_SlavesLauncher As Timers.Timer

#Region "SLAVE"

#Region "SLAVE MULTI-THREAD SUPPORT"
#Region "KLM_UL"

    ''' <summary>
    ''' Held for the whole of an upload tick and of a master distribution tick, so within one
    ''' process those two never run at the same time.
    ''' </summary>
    Public SLK_KLM As New Object

#End Region
#End Region

#Region "DOWNLOADS"
    ''' <summary>
    ''' Deletes day files that have fallen out of the history window, for each database listed in
    ''' SlaveParams.ClusteredDBs that is loaded here. A database whose folder cannot be read or
    ''' whose file names cannot be compared is skipped by the empty Catch, and the other databases
    ''' still run.
    ''' </summary>
    Private Sub KLMClusteredDBsHistoryPurge()
        For Each DbNam As String In CLST_VISIBLE_CommonTypes.SlaveParams.ClusteredDBs.Keys
            If BEng_DB.DTBs.ContainsKey(DbNam) Then
                Try
                    Dim ThisoDtb As oDtbType = BEng_DB.DTBs(DbNam)
                    If IO.Directory.Exists(ThisoDtb.KLMdailyFilePath) Then
                        ' Today has no time part, so its OA date converts to a whole day number.
                        Dim ThisDate As Date = Today
                        Dim ThisToday As Integer = ThisDate.ToOADate
                        Dim aux As New List(Of String)
                        For Each f As String In IO.Directory.GetFiles(ThisoDtb.KLMdailyFilePath, "*.dat")
                            ' Keeps the same window the reader uses. With today at day 100 and
                            ' DailyHistoryLenght 7, files named 93 or lower are deleted, while
                            ' KLMClusteredDBsHistoryGet reads only names above 93, so no file is
                            ' read after it becomes due for deletion.
                            If FileGetName(f) <= ThisToday - CLST_VISIBLE_CommonTypes.MasterParams.DailyHistoryLenght Then
                                aux.Add(f)
                            End If
                        Next
                        For Each f As String In aux
                            FileKill(f)
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds, per database, the catch-up a reconnecting worker needs, based on the worker's
    ''' TodayNr and DLCounter. It returns Nothing, not an empty dictionary, when history is disabled
    ''' (DailyHistoryLenght = 0). Dictionary keys ignore case. A database that throws is left out,
    ''' and the error is logged when KLS_ErrLog is set.
    ''' </summary>
    Public Function KLMClusteredDBsHistoryGet(ByVal ClusteredDBs As GenericSerializableHashtable(Of String, ClusteredDBtype)) As Dictionary(Of String, KLM_DLRequest)

        If CLST_VISIBLE_CommonTypes.MasterParams.DailyHistoryLenght = 0 Then Return Nothing

        Dim ret As New Dictionary(Of String, KLM_DLRequest)(StringComparer.InvariantCultureIgnoreCase)

        For Each DbNam As String In ClusteredDBs.Keys
            If BEng_DB.DTBs.ContainsKey(DbNam) Then
                Try
                    Dim ThisoDtb As oDtbType = BEng_DB.DTBs(DbNam)
                    ' Skipped while the master's own KLMTodayNr is still 0; a slave TodayNr of -1
                    ' is skipped the same way a few steps below.
                    If ThisoDtb.KLMTodayNr = 0 Then Continue For

                    Dim SlaveKLMTodayNr As Integer = ClusteredDBs(DbNam).TodayNr
                    Dim SlaveKLMDLCounter As Long = ClusteredDBs(DbNam).DLCounter
                    If SlaveKLMTodayNr = -1 Then Continue For

                    ' Clamps to the current day, so a stored day number ahead of the clock still
                    ' compares equal to a slave that has reached today.
                    Dim ThisToday As Integer = CInt(Math.Min(ThisoDtb.KLMTodayNr, Today.ToOADate))
                    ' Nothing is sent when the slave already holds this day and this download
                    ' counter.
                    If SlaveKLMTodayNr = ThisToday AndAlso SlaveKLMDLCounter = ThisoDtb.KLMDLCounter Then Continue For

                    If IO.Directory.Exists(ThisoDtb.KLMdailyFilePath) Then
                        Dim HistoryToSend As Boolean = False
                        Dim ClusteredDBsHistoryGetOne As New KLM_DLRequest((True), ThisoDtb)

                        Dim DailyHistoryToMerge As New List(Of String)
                        For Each f As String In IO.Directory.GetFiles(ThisoDtb.KLMdailyFilePath, "*.dat")
                            ' File names are day numbers. Assigning the name string to an Integer
                            ' converts it, so a name that is not a number throws, and the Catch
                            ' drops this database from the result.
                            Dim ThisFileNam As Integer = GetFileNameWithoutExtension(f)
                            ' Today's file is left out, because today's deltas come from the
                            ' in-memory daily buffers at the step below. Example: today 100,
                            ' history 7, slave at 95: files 96 to 99 qualify, 94 and 95 are at or
                            ' below the slave's day, and 100 is excluded.
                            If ThisFileNam <> Today.ToOADate AndAlso ThisFileNam > SlaveKLMTodayNr Then
                                If ThisFileNam > Today.ToOADate - CLST_VISIBLE_CommonTypes.MasterParams.DailyHistoryLenght Then
                                    DailyHistoryToMerge.Add(f)
                                End If
                            End If
                        Next
                        If DailyHistoryToMerge.Count > 0 Then
                            ' Sorting puts the day files in ascending order when their names have
                            ' equal length, as they do within one folder. Because the merge below
                            ' lets later values win, newer days override older ones.
                            DailyHistoryToMerge.Sort()
                            For Each f As String In DailyHistoryToMerge
                                ' Each file holds one saved KLM_DLRequest. Its entity, cube and
                                ' index-map deltas are merged into the request being built, using
                                ' mode 2 of KLMmergeDeltas.
                                Dim Ho64 As KLM_DLRequest = SerializationHelper.DeserializeFromBinaryFile(f)
                                KLMmergeDeltas(ThisoDtb, 2, ClusteredDBsHistoryGetOne, Ho64.KLMdeltaEnts, Ho64.KLMdeltaCubes, Ho64.KLMdeltaJarrs)
                            Next
                            HistoryToSend = True
                        End If

                        ' Today's in-memory daily deltas are added only when the master's version
                        ' day is today and the slave's counter is behind the master's.
                        If SlaveKLMTodayNr <= Today.ToOADate Then
                            If ThisoDtb.KLMTodayNr = Today.ToOADate AndAlso SlaveKLMDLCounter < ThisoDtb.KLMDLCounter Then
                                KLMmergeDeltas(ThisoDtb, 2, ClusteredDBsHistoryGetOne, ThisoDtb.KLMdeltaEntsDaily, ThisoDtb.KLMdeltaCubesDaily, ThisoDtb.KLMdeltaJarrsDaily)
                                HistoryToSend = True
                            End If
                        End If

                        If HistoryToSend Then
                            ' Sent in compacted form, so only the values of set bits travel. The
                            ' receiver spreads them back with KLMsetCubesExpand before merging.
                            ClusteredDBsHistoryGetOne.KLMdeltaCubes = KLMgetCubesCompact(ThisoDtb, ClusteredDBsHistoryGetOne.KLMdeltaCubes)
                            ClusteredDBsHistoryGetOne.DbNam = DbNam
                            KLMverGetFromDTB(ThisoDtb, ClusteredDBsHistoryGetOne.TodayNR, ClusteredDBsHistoryGetOne.DLCounter)
                            ret.Add(DbNam, ClusteredDBsHistoryGetOne)
                        End If

                    End If

                Catch ex As Exception
                    If Not IsNothing(KLS_ErrLog) Then KLS_ErrLog.LogUpdate(KLS_ErrLogType.EventType.MasterDownload, ex, DbNam, String.Empty)
                End Try
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Turns compacted cube deltas back into full rows in place. Each packed wrecX holds only the
    ''' values for set bits, in field order, and is spread into an array of h_FLD_UB + 1 slots
    ''' indexed by field. Example: h_FLD_UB 3, Bits F,T,F,T and packed a,b give Nothing,a,Nothing,b.
    ''' This must run before anything changes Bits, because the unpacking order is read from them.
    ''' </summary>
    Public Sub KLMsetCubesExpand(ByVal oDtb As oDtbType, ByRef KLMdeltaCubesSource As KLSdeltaCubesType)

        Dim HasTENs As Integer = 0
        ' Returns at once when all three families are empty.
        If KLMdeltaCubesSource.iDDv128.Count + KLMdeltaCubesSource.iDDv064.Count = 0 Then
            For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                HasTENs += KLMdeltaCubesSource.iDDvTEN(iMap0).Count
            Next
            If HasTENs = 0 Then Exit Sub
        End If

        ' Each 128 page's wrecX is replaced by the full-width array, so the caller's delta object
        ' holds expanded rows afterwards.
        If KLMdeltaCubesSource.iDDv128.Count > 0 Then
            With KLMdeltaCubesSource.iDDv128
                For Each iDDv As Int16 In .Keys
                    Dim oDDv As DDvType = oDtb.DDv(iDDv)
                    ' Cubes flagged tmpLocalCube are left alone here, as they are in compaction
                    ' and merging.
                    If Not oDDv.tmpLocalCube Then
                        Dim iLastBit As Int16 = oDDv.h_FLD_UB
                        For Each tp As TypedPairFast(Of Integer, Decimal) In .Item(iDDv).Keys
                            ' The (-1,-1) key is the reset marker and carries no values to expand.
                            If tp.First <> -1 OrElse tp.Second <> -1 Then
                                With .Item(iDDv).Item(tp)
                                    Dim TMP_wrecX(iLastBit) As Object
                                    Dim TMP_cptr As Int16 = -1
                                    For idx As Int16 = 0 To oDDv.h_FLD_UB
                                        If .Bits(idx) = True Then
                                            TMP_cptr += 1
                                            TMP_wrecX(idx) = .wrecX(TMP_cptr)
                                        End If
                                    Next
                                    .wrecX = TMP_wrecX
                                End With
                            End If
                        Next
                    End If
                Next
            End With
        End If

        ' The 064 family is expanded the same way, keyed by an Integer/Double pair.
        If KLMdeltaCubesSource.iDDv064.Count > 0 Then
            With KLMdeltaCubesSource.iDDv064
                For Each iDDv As Int16 In .Keys
                    Dim oDDv As DDvType = oDtb.DDv(iDDv)
                    If Not oDDv.tmpLocalCube Then
                        Dim iLastBit As Int16 = oDDv.h_FLD_UB
                        For Each tp As TypedPairFast(Of Integer, Double) In .Item(iDDv).Keys
                            If tp.First <> -1 OrElse tp.Second <> -1 Then
                                With .Item(iDDv).Item(tp)
                                    Dim TMP_wrecX(iLastBit) As Object
                                    Dim TMP_cptr As Int16 = -1
                                    For idx As Int16 = 0 To oDDv.h_FLD_UB
                                        If .Bits(idx) = True Then
                                            TMP_cptr += 1
                                            TMP_wrecX(idx) = .wrecX(TMP_cptr)
                                        End If
                                    Next
                                    .wrecX = TMP_wrecX
                                End With
                            End If
                        Next
                    End If
                Next
            End With
        End If

        If HasTENs > 0 Then
            For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                If KLMdeltaCubesSource.iDDvTEN(iMap0).Count > 0 Then
                    With KLMdeltaCubesSource.iDDvTEN(iMap0)
                        For Each iDDv As Int16 In .Keys
                            Dim oDDv As DDvType = oDtb.DDv(iDDv)
                            If Not oDDv.tmpLocalCube Then
                                Dim iLastBit As Int16 = oDDv.h_FLD_UB
                                For Each A As UInt32() In .Item(iDDv).Keys
                                    ' A zero-length key array is the TEN reset marker and carries
                                    ' no values to expand.
                                    If A.Length <> 0 Then
                                        For Each cptr As Integer In .Item(iDDv).Item(A).Keys
                                            With .Item(iDDv).Item(A).Item(cptr)
                                                Dim TMP_wrecX(iLastBit) As Object
                                                Dim TMP_cptr As Int16 = -1
                                                For idx As Int16 = 0 To oDDv.h_FLD_UB
                                                    If .Bits(idx) = True Then
                                                        TMP_cptr += 1
                                                        TMP_wrecX(idx) = .wrecX(TMP_cptr)
                                                    End If
                                                Next
                                                .wrecX = TMP_wrecX
                                            End With
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End With
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds a new delta set for sending and leaves the page dictionaries of the source as they
    ''' are. For each page, wrecX is cut down to the values of set bits, in field order. Example:
    ''' Bits T,F,T with wrecX x,y,z give x,z. Cubes flagged tmpLocalCube are left out, so their
    ''' deltas never leave this process.
    ''' </summary>
    Public Function KLMgetCubesCompact(ByVal oDtb As oDtbType, ByVal KLMdeltaCubesSource As KLSdeltaCubesType) As KLSdeltaCubesType

        Dim KLMdeltaCubesDestination As New KLSdeltaCubesType(oDtb.MAPSnr0)
        If KLMdeltaCubesSource.CubeIdxsToClear.Count > 0 Then
            ' The clear sets are copied only when some cube is to be cleared; otherwise the new
            ' set keeps what its constructor gives it.
            KLMdeltaCubesDestination.CubeIdxsToClear = New HashSet(Of Integer)(KLMdeltaCubesSource.CubeIdxsToClear)
            KLMdeltaCubesDestination.TimeIdxsToClear = New KeyValuePair(Of Int16, List(Of Integer))(KLMdeltaCubesSource.TimeIdxsToClear.Key, KLMdeltaCubesSource.TimeIdxsToClear.Value)
        End If

        Dim HasTENs As Integer = 0
        If KLMdeltaCubesSource.iDDv128.Count + KLMdeltaCubesSource.iDDv064.Count = 0 Then
            For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                HasTENs += KLMdeltaCubesSource.iDDvTEN(iMap0).Count
            Next
            If HasTENs = 0 Then Return KLMdeltaCubesDestination
        End If

        ' Every source key of a 128 cube is kept in the new page dictionary, reset markers
        ' included.
        If KLMdeltaCubesSource.iDDv128.Count > 0 Then
            With KLMdeltaCubesSource.iDDv128
                For Each iDDv As Int16 In .Keys
                    Dim oDDv As DDvType = oDtb.DDv(iDDv)
                    If Not oDDv.tmpLocalCube Then
                        Dim ThisNew As New Dictionary(Of TypedPairFast(Of Integer, Decimal), DeltaCubeBitsAndValuesType)
                        For Each tp As TypedPairFast(Of Integer, Decimal) In .Item(iDDv).Keys
                            Dim DeltaCubeBitsAndValuesTypeNew As New DeltaCubeBitsAndValuesType(oDDv.h_FLD_UB, False)
                            ' A reset marker gets a fresh entry with no bits or values copied, so
                            ' only its key reaches the receiver.
                            If tp.First <> -1 OrElse tp.Second <> -1 Then
                                With .Item(iDDv).Item(tp)
                                    DeltaCubeBitsAndValuesTypeNew.Bits = .Bits
                                    Dim Count As Int16 = -1
                                    For i As Int16 = 0 To oDDv.h_FLD_UB
                                        If .Bits(i) Then Count += 1
                                    Next
                                    ' After the count, Count is the index of the last packed
                                    ' value. With no bits set it stays -1 and Math.Max keeps one
                                    ' slot, so the array always has at least one element.
                                    DeltaCubeBitsAndValuesTypeNew.wrecX = New Object(Math.Max(0, Count)) {}
                                    Count = -1
                                    For i As Int16 = 0 To oDDv.h_FLD_UB
                                        If .Bits(i) Then
                                            Count += 1
                                            DeltaCubeBitsAndValuesTypeNew.wrecX(Count) = .wrecX(i)
                                        End If
                                    Next
                                End With
                            End If
                            ThisNew.Add(tp, DeltaCubeBitsAndValuesTypeNew)
                        Next
                        KLMdeltaCubesDestination.iDDv128.Add(iDDv, ThisNew)
                    End If
                Next
            End With
        End If

        If KLMdeltaCubesSource.iDDv064.Count > 0 Then
            With KLMdeltaCubesSource.iDDv064
                For Each iDDv As Int16 In .Keys
                    Dim oDDv As DDvType = oDtb.DDv(iDDv)
                    If Not oDDv.tmpLocalCube Then
                        Dim ThisNew As New Dictionary(Of TypedPairFast(Of Integer, Double), DeltaCubeBitsAndValuesType)
                        For Each tp As TypedPairFast(Of Integer, Double) In .Item(iDDv).Keys
                            Dim DeltaCubeBitsAndValuesTypeNew As New DeltaCubeBitsAndValuesType(oDDv.h_FLD_UB, False)
                            If tp.First <> -1 OrElse tp.Second <> -1 Then
                                With .Item(iDDv).Item(tp)
                                    DeltaCubeBitsAndValuesTypeNew.Bits = .Bits
                                    Dim Count As Int16 = -1
                                    For i As Int16 = 0 To oDDv.h_FLD_UB
                                        If .Bits(i) Then Count += 1
                                    Next
                                    DeltaCubeBitsAndValuesTypeNew.wrecX = New Object(Math.Max(0, Count)) {}
                                    Count = -1
                                    For i As Int16 = 0 To oDDv.h_FLD_UB
                                        If .Bits(i) Then
                                            Count += 1
                                            DeltaCubeBitsAndValuesTypeNew.wrecX(Count) = .wrecX(i)
                                        End If
                                    Next
                                End With
                            End If
                            ThisNew.Add(tp, DeltaCubeBitsAndValuesTypeNew)
                        Next
                        KLMdeltaCubesDestination.iDDv064.Add(iDDv, ThisNew)
                    End If
                Next
            End With
        End If

        ' TEN pages are compacted per map and per chapter number with the same packing as the 128
        ' and 064 families.
        If HasTENs > 0 Then
            For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                If KLMdeltaCubesSource.iDDvTEN(iMap0).Count > 0 Then
                    With KLMdeltaCubesSource.iDDvTEN(iMap0)
                        For Each iDDv As Int16 In .Keys
                            Dim oDDv As DDvType = oDtb.DDv(iDDv)
                            If Not oDDv.tmpLocalCube Then
                                Dim ThisNew As New Dictionary(Of UInt32(), Dictionary(Of Integer, DeltaCubeBitsAndValuesType))
                                For Each A As UInt32() In .Item(iDDv).Keys
                                    If A.Length <> 0 Then
                                        ThisNew.Add(A, New Dictionary(Of Integer, DeltaCubeBitsAndValuesType))
                                        For Each cptr As Integer In .Item(iDDv).Item(A).Keys
                                            Dim DeltaCubeBitsAndValuesTypeNew As New DeltaCubeBitsAndValuesType(oDDv.h_FLD_UB, False)
                                            With .Item(iDDv).Item(A).Item(cptr)
                                                DeltaCubeBitsAndValuesTypeNew.Bits = .Bits
                                                Dim Count As Int16 = -1
                                                For i As Int16 = 0 To oDDv.h_FLD_UB
                                                    If .Bits(i) Then Count += 1
                                                Next
                                                DeltaCubeBitsAndValuesTypeNew.wrecX = New Object(Math.Max(0, Count)) {}
                                                Count = -1
                                                For i As Int16 = 0 To oDDv.h_FLD_UB
                                                    If .Bits(i) Then
                                                        Count += 1
                                                        DeltaCubeBitsAndValuesTypeNew.wrecX(Count) = .wrecX(i)
                                                    End If
                                                Next
                                            End With
                                            ThisNew(A)(cptr) = DeltaCubeBitsAndValuesTypeNew
                                        Next
                                    Else
                                        ' The map reset marker is kept, with fresh entries and no
                                        ' values copied, so the reset reaches the receiver.
                                        ThisNew.Add(A, New Dictionary(Of Integer, DeltaCubeBitsAndValuesType))
                                        For Each cptr As Integer In .Item(iDDv).Item(A).Keys
                                            ThisNew(A)(cptr) = New DeltaCubeBitsAndValuesType(oDDv.h_FLD_UB, False)
                                        Next
                                    End If
                                Next
                                KLMdeltaCubesDestination.iDDvTEN(iMap0).Add(iDDv, ThisNew)
                            End If
                        Next
                    End With
                End If
            Next
        End If

        Return KLMdeltaCubesDestination

    End Function

    ''' <summary>
    ''' Merges a source delta into one of four targets chosen by TargetMode. Mode 0 targets the
    ''' master's current KLM buffers, without index maps. Mode 1 targets the daily buffers, mode 2
    ''' the buffers of DeltaTargetSet, and mode 3 the pending KLS cubes, with no entities or index
    ''' maps. Any other value leaves every target Nothing. Source cubes must be in expanded form,
    ''' since their values are read by field index.
    ''' </summary>
    Public Sub KLMmergeDeltas(ByVal oDtb As oDtbType, ByVal TargetMode As Int16,
                              ByRef DeltaTargetSet As KLM_DLRequest,
                              ByVal KLMdeltaEnts_Source As KLSdeltaEntsType,
                              ByVal KLMdeltaCubes_Source As KLSdeltaCubesType,
                              ByVal KLMdeltaJarrs_Source As KLSdeltaJarrsType)

        Dim TMP_KLSdeltaEnts As KLSdeltaEntsType
        Dim TMP_KLSdeltaCubes As KLSdeltaCubesType
        Dim TMP_KLSdeltaJarrs As KLSdeltaJarrsType

        Select Case TargetMode
            Case 0
                TMP_KLSdeltaEnts = oDtb.KLMdeltaEnts
                TMP_KLSdeltaCubes = oDtb.KLMdeltaCubes
            Case 1
                TMP_KLSdeltaEnts = oDtb.KLMdeltaEntsDaily
                TMP_KLSdeltaCubes = oDtb.KLMdeltaCubesDaily
                TMP_KLSdeltaJarrs = oDtb.KLMdeltaJarrsDaily
            Case 2
                TMP_KLSdeltaEnts = DeltaTargetSet.KLMdeltaEnts
                TMP_KLSdeltaCubes = DeltaTargetSet.KLMdeltaCubes
                TMP_KLSdeltaJarrs = DeltaTargetSet.KLMdeltaJarrs
            Case 3
                ' Mode 3 has no entity target, so its callers pass Nothing for the entity source.
                TMP_KLSdeltaEnts = Nothing
                TMP_KLSdeltaCubes = oDtb.KLSdeltaCubes
        End Select

        ' Entities merge element by element: first the code and description, then the relation
        ' value for each map.
        If Not IsNothing(KLMdeltaEnts_Source) AndAlso KLMdeltaEnts_Source.DDeElements.Count > 0 Then
            With KLMdeltaEnts_Source
                For Each iDDe As Short In .DDeElements.Keys
                    For Each ELM As KLSdeltaElementType In .DDeElements(iDDe).Values
                        TMP_KLSdeltaEnts.MergeElement(iDDe, ELM.Sidx, ELM.Code, ELM.Desc)
                        For Each iMap0 As Int16 In ELM.RelsOffsMoreIdx.Keys
                            TMP_KLSdeltaEnts.MergeRels(iDDe, ELM.Sidx, iMap0, ELM.RelsOffsMoreIdx(iMap0))
                        Next
                    Next
                Next
            End With
        End If

        ' Skipped for modes 0 and 3, which have no index-map target.
        If Not IsNothing(KLMdeltaJarrs_Source) AndAlso Not IsNothing(TMP_KLSdeltaJarrs) Then
            ' Index deltas are merged key by key; the later value wins.
            If Not IsNothing(KLMdeltaJarrs_Source.Jarr128) Then
                For Each iDDj As Short In KLMdeltaJarrs_Source.Jarr128.Keys
                    If Not TMP_KLSdeltaJarrs.Jarr128.ContainsKey(iDDj) Then
                        TMP_KLSdeltaJarrs.Jarr128.Item(iDDj) = New Dictionary(Of Decimal, Integer)
                    End If
                    For Each k As Decimal In KLMdeltaJarrs_Source.Jarr128(iDDj).Keys
                        TMP_KLSdeltaJarrs.Jarr128(iDDj).Item(k) = KLMdeltaJarrs_Source.Jarr128(iDDj).Item(k)
                    Next
                Next
            End If
            If Not IsNothing(KLMdeltaJarrs_Source.Jarr064) Then
                For Each iDDj As Short In KLMdeltaJarrs_Source.Jarr064.Keys
                    If Not TMP_KLSdeltaJarrs.Jarr064.ContainsKey(iDDj) Then
                        TMP_KLSdeltaJarrs.Jarr064.Item(iDDj) = New Dictionary(Of Double, Integer)
                    End If
                    For Each k As Double In KLMdeltaJarrs_Source.Jarr064(iDDj).Keys
                        TMP_KLSdeltaJarrs.Jarr064(iDDj).Item(k) = KLMdeltaJarrs_Source.Jarr064(iDDj).Item(k)
                    Next
                Next
            End If
            For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                If Not IsNothing(KLMdeltaJarrs_Source.JarrTEN(iMap0)) Then
                    For Each iDDj As Short In KLMdeltaJarrs_Source.JarrTEN(iMap0).Keys
                        ' The target's per-map tables must exist for every map up to MAPSnr0; only
                        ' the inner dictionary is created on demand.
                        If Not TMP_KLSdeltaJarrs.JarrTEN(iMap0).ContainsKey(iDDj) Then
                            TMP_KLSdeltaJarrs.JarrTEN(iMap0).Item(iDDj) = New Dictionary(Of ULong, Integer)
                        End If
                        For Each HashKey As ULong In KLMdeltaJarrs_Source.JarrTEN(iMap0)(iDDj).Keys
                            TMP_KLSdeltaJarrs.JarrTEN(iMap0)(iDDj).Item(HashKey) = KLMdeltaJarrs_Source.JarrTEN(iMap0)(iDDj).Item(HashKey)
                        Next
                    Next
                End If
            Next
        End If

        Dim CubeIdxsToClear As Boolean = False

        ' Per cube, a (-1,-1) key in the source first empties the target's pages for that cube
        ' under SLK_DDV_KLS, so the reset replaces earlier deltas instead of mixing with them.
        If KLMdeltaCubes_Source.iDDv128.Count > 0 Then
            ' Only modes 0 and 3 take over the source's clear sets, and only when the source has
            ' cube pages.
            If TargetMode = 0 OrElse TargetMode = 3 Then
                CubeIdxsToClear = True
            End If
            With KLMdeltaCubes_Source.iDDv128
                For Each iDDv As Int16 In .Keys
                    Dim oDDv As DDvType = oDtb.DDv(iDDv)
                    If Not oDDv.tmpLocalCube Then

                        For Each tp As TypedPairFast(Of Integer, Decimal) In .Item(iDDv).Keys
                            If tp.First = -1 AndAlso tp.Second = -1 Then
                                SyncLock oDDv.SLK_DDV_KLS
                                    If TMP_KLSdeltaCubes.iDDv128.ContainsKey(oDDv.iDDv) Then
                                        TMP_KLSdeltaCubes.iDDv128.Item(oDDv.iDDv).Clear()
                                    End If
                                End SyncLock
                                Exit For
                            End If
                        Next

                        For Each tp As TypedPairFast(Of Integer, Decimal) In .Item(iDDv).Keys
                            With .Item(iDDv).Item(tp)
                                ' Finds or creates the target page. The reset marker is created in
                                ' the target too, so the target still carries the reset. Set bits
                                ' then overwrite field by field: a target with T,F and 1,_ and a
                                ' source with F,T and _,5 become T,T and 1,5.
                                Dim TMP_bav As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(Nothing, oDDv, tp, TMP_KLSdeltaCubes)
                                If tp.First <> -1 OrElse tp.Second <> -1 Then
                                    For i As Int16 = 0 To oDDv.h_FLD_UB
                                        If .Bits(i) Then
                                            TMP_bav.Bits(i) = True
                                            TMP_bav.wrecX(i) = .wrecX(i)
                                        End If
                                    Next
                                End If
                            End With
                        Next

                    End If
                Next
            End With
        End If

        ' The 064 family repeats the reset-then-overlay steps of the 128 family.
        If KLMdeltaCubes_Source.iDDv064.Count > 0 Then
            If TargetMode = 0 OrElse TargetMode = 3 Then
                CubeIdxsToClear = True
            End If
            With KLMdeltaCubes_Source.iDDv064
                For Each iDDv As Int16 In .Keys
                    Dim oDDv As DDvType = oDtb.DDv(iDDv)
                    If Not oDDv.tmpLocalCube Then

                        For Each tp As TypedPairFast(Of Integer, Double) In .Item(iDDv).Keys
                            If tp.First = -1 AndAlso tp.Second = -1 Then
                                SyncLock oDDv.SLK_DDV_KLS
                                    If TMP_KLSdeltaCubes.iDDv064.ContainsKey(oDDv.iDDv) Then
                                        TMP_KLSdeltaCubes.iDDv064.Item(oDDv.iDDv).Clear()
                                    End If
                                End SyncLock
                                Exit For
                            End If
                        Next

                        For Each tp As TypedPairFast(Of Integer, Double) In .Item(iDDv).Keys
                            With .Item(iDDv).Item(tp)
                                Dim TMP_bav As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(Nothing, oDDv, tp, TMP_KLSdeltaCubes)
                                If tp.First <> -1 OrElse tp.Second <> -1 Then
                                    For i As Int16 = 0 To oDDv.h_FLD_UB
                                        If .Bits(i) Then
                                            TMP_bav.Bits(i) = True
                                            TMP_bav.wrecX(i) = .wrecX(i)
                                        End If
                                    Next
                                End If
                            End With
                        Next

                    End If
                Next
            End With
        End If

        ' The TEN family repeats the steps for each map, with a zero-length key array as the reset
        ' marker.
        For iMap0 As Int16 = 0 To oDtb.MAPSnr0
            If KLMdeltaCubes_Source.iDDvTEN(iMap0).Count > 0 Then
                If TargetMode = 0 OrElse TargetMode = 3 Then
                    CubeIdxsToClear = True
                End If
                With KLMdeltaCubes_Source.iDDvTEN(iMap0)
                    For Each iDDv As Int16 In .Keys
                        Dim oDDv As DDvType = oDtb.DDv(iDDv)
                        If Not oDDv.tmpLocalCube Then

                            For Each A As UInt32() In .Item(iDDv).Keys
                                If A.Length = 0 Then
                                    SyncLock oDDv.SLK_DDV_KLS
                                        If TMP_KLSdeltaCubes.iDDvTEN(iMap0).ContainsKey(oDDv.iDDv) Then
                                            TMP_KLSdeltaCubes.iDDvTEN(iMap0).Item(oDDv.iDDv).Clear()
                                        End If
                                    End SyncLock
                                    Exit For
                                End If
                            Next

                            For Each A As UInt32() In .Item(iDDv).Keys
                                For Each cptr As Integer In .Item(iDDv).Item(A).Keys
                                    With .Item(iDDv).Item(A).Item(cptr)
                                        ' Each key array and chapter gets its target entry. For
                                        ' the marker array, entries are created but no bits are
                                        ' copied.
                                        Dim TMP_bav As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(Nothing, oDDv, iMap0, A, cptr, TMP_KLSdeltaCubes)
                                        If A.Length <> 0 Then
                                            For i As Int16 = 0 To oDDv.h_FLD_UB
                                                If .Bits(i) Then
                                                    TMP_bav.Bits(i) = True
                                                    TMP_bav.wrecX(i) = .wrecX(i)
                                                End If
                                            Next
                                        End If
                                    End With
                                Next
                            Next

                        End If
                    Next
                End With
            End If
        Next

        ' The target's clear sets are replaced, not unioned, by the source's.
        If CubeIdxsToClear Then
            TMP_KLSdeltaCubes.CubeIdxsToClear = KLMdeltaCubes_Source.CubeIdxsToClear
            TMP_KLSdeltaCubes.TimeIdxsToClear = KLMdeltaCubes_Source.TimeIdxsToClear
        End If

    End Sub

    ''' <summary>
    ''' Keeps local edits that are not yet uploaded from being overwritten by an incoming master
    ''' delta. For each page present both in the local pending KLSdeltaCubes and in KLMdeltaCubes,
    ''' the incoming page's bits are cleared wherever the local page has a bit set. Example: local
    ''' T,F,F and master T,T,F leave master F,T,F. Values stay as they are, since only the bits
    ''' decide what is applied. This runs after KLMsetCubesExpand, whose unpacking reads those same
    ''' bits.
    ''' </summary>
    Public Sub KLMupdateCubesPreMergeLocalDeltas(ByVal oDtb As oDtbType, KLMdeltaCubes As KLSdeltaCubesType)

        For Each iDDv As Int16 In oDtb.KLSdeltaCubes.iDDv128.Keys
            If KLMdeltaCubes.iDDv128.ContainsKey(iDDv) Then
                Dim oDDv As DDvType = oDtb.DDv(iDDv)
                If Not oDDv.tmpLocalCube Then
                    ' Cubes whose idx is in KLSdatareadingCubeIdxs are skipped, here and in
                    ' KLMupdateCubes.
                    If IsNothing(oDtb.KLSdatareadingCubeIdxs) OrElse Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                        SyncLock oDDv.SLK_DDV_KLS
                            For Each tp As TypedPairFast(Of Integer, Decimal) In oDtb.KLSdeltaCubes.iDDv128(iDDv).Keys
                                If KLMdeltaCubes.iDDv128(iDDv).ContainsKey(tp) Then
                                    Dim MasterBav As DeltaCubeBitsAndValuesType = KLMdeltaCubes.iDDv128(iDDv)(tp)
                                    With oDtb.KLSdeltaCubes.iDDv128(iDDv)(tp).Bits
                                        For i As Int32 = 0 To oDDv.h_FLD_UB
                                            If .Item(i) Then
                                                MasterBav.Bits(i) = False
                                            End If
                                        Next
                                    End With
                                End If
                            Next
                        End SyncLock
                    End If
                End If
            End If
        Next

        For Each iDDv As Int16 In oDtb.KLSdeltaCubes.iDDv064.Keys
            If KLMdeltaCubes.iDDv064.ContainsKey(iDDv) Then
                Dim oDDv As DDvType = oDtb.DDv(iDDv)
                If Not oDDv.tmpLocalCube Then
                    If IsNothing(oDtb.KLSdatareadingCubeIdxs) OrElse Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                        SyncLock oDDv.SLK_DDV_KLS
                            For Each tp As TypedPairFast(Of Integer, Double) In oDtb.KLSdeltaCubes.iDDv064(iDDv).Keys
                                If KLMdeltaCubes.iDDv064(iDDv).ContainsKey(tp) Then
                                    Dim MasterBav As DeltaCubeBitsAndValuesType = KLMdeltaCubes.iDDv064(iDDv)(tp)
                                    With oDtb.KLSdeltaCubes.iDDv064(iDDv)(tp).Bits
                                        For i As Int32 = 0 To oDDv.h_FLD_UB
                                            If .Item(i) Then
                                                MasterBav.Bits(i) = False
                                            End If
                                        Next
                                    End With
                                End If
                            Next
                        End SyncLock
                    End If
                End If
            End If
        Next

        For iMap0 As Int16 = 0 To oDtb.MAPSnr0
            For Each iDDv As Int16 In oDtb.KLSdeltaCubes.iDDvTEN(iMap0).Keys
                If KLMdeltaCubes.iDDvTEN(iMap0).ContainsKey(iDDv) Then
                    Dim oDDv As DDvType = oDtb.DDv(iDDv)
                    If Not oDDv.tmpLocalCube Then
                        If IsNothing(oDtb.KLSdatareadingCubeIdxs) OrElse Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                            SyncLock oDDv.SLK_DDV_KLS
                                For Each A As UInt32() In oDtb.KLSdeltaCubes.iDDvTEN(iMap0)(iDDv).Keys
                                    ' Matching uses the master dictionary's comparer on the key
                                    ' arrays.
                                    If KLMdeltaCubes.iDDvTEN(iMap0)(iDDv).ContainsKey(A) Then
                                        For Each cptr As Integer In KLMdeltaCubes.iDDvTEN(iMap0)(iDDv)(A).Keys
                                            Dim MasterBav As DeltaCubeBitsAndValuesType = KLMdeltaCubes.iDDvTEN(iMap0)(iDDv)(A)(cptr)
                                            With oDtb.KLSdeltaCubes.iDDvTEN(iMap0)(iDDv)(A)(cptr).Bits
                                                For i As Int32 = 0 To oDDv.h_FLD_UB
                                                    If .Item(i) Then
                                                        MasterBav.Bits(i) = False
                                                    End If
                                                Next
                                            End With
                                        Next
                                    End If
                                Next
                            End SyncLock
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Applies a downloaded or collected delta to this process's own data through a new session.
    ''' Entities are applied first, then index maps, then the iDDv128, iDDv064 and TEN cubes, then
    ''' optional realignment. DDvCountByIdx counts, across all three cube families, how many DDvs of
    ''' each cube idx the delta touches. MergeAutoAlignIdxs gathers the cubes whose split parts were
    ''' only partly updated. With SaveBook set, books are written and the saving policy is NoData
    ''' until the Finally restores OriginalSavingPolicy.
    ''' </summary>
    Public Sub KLMupdateCubes(ByVal oDtb As oDtbType, ByVal HereKLSdeltaEnts As KLSdeltaEntsType,
                              ByVal HereKLSdeltaJarrs As KLSdeltaJarrsType, ByVal HereKLSdeltaCubes As KLSdeltaCubesType,
                              ByVal SaveBook As Boolean)

        ' Start tick for the elapsed figure handed to ElapsedSet at the end.
        Dim Col01tick As Integer = GetTickCount
        Dim MergeAutoAlignIdxs As New HashSet(Of Integer)
        Dim DDvCountByIdx As New Dictionary(Of Integer, Integer)
        Dim oStm As oStmType
        If Not IsNothing(HereKLSdeltaEnts) AndAlso HereKLSdeltaEnts.DDeElements.Count > 0 Then
            oStm = KLS_GetNewoStm(oDtb, 0)
        Else
            oStm = KLS_GetNewoStm(oDtb, -1)
        End If

        Try

            If SaveBook Then
                ServerSettings.Default.SavingPolicy = SavingPolicyEnum.NoData
            End If

            If Not IsNothing(HereKLSdeltaEnts) AndAlso HereKLSdeltaEnts.DDeElements.Count > 0 Then

                Dim DBtouch As Boolean = False
                For Each iDDe As Short In HereKLSdeltaEnts.DDeElements.Keys
                    Dim oENT As clsENT = oDtb.ENT(iDDe)

                    ' Both entity locks are held while all of this entity's elements are applied.
                    SyncLock oENT.SLK_ENT
                        SyncLock oENT.SLK_TMP
                            Dim ENTtouch As Boolean = False
                            Dim CodeDesc_Touch As Boolean = False
                            Dim UpdatedDesc As Boolean = False
                            For Each K As KLSdeltaElementType In HereKLSdeltaEnts.DDeElements(iDDe).Values
                                ' Elements without a code carry only relation values and skip
                                ' BCodMerge.
                                If Not String.IsNullOrEmpty(K.Code) Then
                                    If Not String.IsNullOrEmpty(K.Desc) Then
                                        CodeDesc_Touch = True
                                    End If
                                    Dim ThisInserted As Boolean = True
                                    Dim ThisMatched As Boolean
                                    Dim ThisAlignedByCode As Boolean
                                    Dim ThisDescUpdated As Boolean = False
                                    oDtb.ENT(iDDe).BCodMerge(oStm, K.Code, ThisInserted, ThisMatched, K.Desc, Not String.IsNullOrEmpty(K.Desc), True, True, ThisAlignedByCode, UpdatedDesc, False, ThisDescUpdated, True, K.Sidx)
                                    ' An element counts as a change when BCodMerge matched it or a
                                    ' description was updated.
                                    If ThisMatched Or UpdatedDesc Then
                                        ENTtouch = True
                                        DBtouch = True
                                    End If
                                End If

                                ' Relation values are applied per map, even for elements without a
                                ' code.
                                For Each iMap0 As Int16 In K.RelsOffsMoreIdx.Keys

                                    Dim ThisMainRelMoreUpdated As Boolean = False
                                    ' Seeks the row by Sidx; the relation value is written only
                                    ' when the row exists and its value differs.
                                    oStm.SessionDTB.oEnt(iDDe).Index = ENTindexEnum.idx
                                    Dim ThisIdx As Int32 = K.Sidx
                                    Dim ThisRelMore As Int32 = K.RelsOffsMoreIdx(iMap0)
                                    oDtb.ENT(iDDe).BIdxSeek(oStm, ThisIdx)
                                    If Not oStm.SessionDTB.oEnt(iDDe).NoMatch AndAlso oDtb.ENT(iDDe).B_RelMoreGet(oStm, iMap0) <> ThisRelMore Then
                                        oDtb.ENT(iDDe).B_RelMoreSet(oStm, iMap0, ThisRelMore)
                                        ThisMainRelMoreUpdated = True
                                    End If
                                    If ThisMainRelMoreUpdated Then
                                        ENTtouch = True
                                        If ServerSettings.Default.InMemory Then
                                            SyncLock oDtb.ENT(iDDe).SLK_TMP
                                                ' The list slot is iMap0 - 4; for example, map 6
                                                ' reloads slot 2.
                                                Dim ThisIdxMore As Short = iMap0 - 4
                                                Dim tmpT As New THREADS.EMLXthreadClass(oDtb.ENT(iDDe), ThisIdxMore, oStm.SessionDTB.TMPloaded)
                                                oDtb.ENT(iDDe).EntsMoreSidxList(ThisIdxMore) = tmpT.LoadEntsMoreSidx(Nothing)
                                            End SyncLock
                                        End If
                                    End If
                                Next
                            Next
                            ' A touched entity refreshes its item count and idx range on the
                            ' descriptor and the session, resets widths when codes or descriptions
                            ' arrived, and saves its book.
                            If ENTtouch Then
                                oDtb.DDe(iDDe).ItemNr = oDtb.ENT(iDDe).GetItemNr
                                oStm.SessionDTB.oEnt(iDDe).Instat = oDtb.ENT(iDDe).GetItemNr
                                oDtb.DDe(iDDe).xMin = oDtb.ENT(iDDe).IdxMin
                                oDtb.DDe(iDDe).xMax = oDtb.ENT(iDDe).IdxMax

                                If CodeDesc_Touch Then
                                    oDtb.ENT(iDDe).ResetCodeDescWidth(oDtb, False)
                                End If

                                oDtb.ENT(iDDe).ENT5saveBook(oStm, True)
                                ' Profiled entities also reset their index-map modification list.
                                If oDtb.DDe(iDDe).Profiled Then oDtb.ENT(iDDe).ResetJarrModList()

                            End If
                        End SyncLock
                    End SyncLock
                Next

                ' The database version is set once for all entities, not once per entity.
                If DBtouch Then oDtb.DtbVerSet(0, True)
            End If

            If Not IsNothing(HereKLSdeltaJarrs) AndAlso Not IsNothing(HereKLSdeltaJarrs.Jarr128) AndAlso HereKLSdeltaJarrs.Jarr128.Count > 0 Then
                For Each iDDj As Short In HereKLSdeltaJarrs.Jarr128.Keys
                    ' Jarr128 values are merged only when SaveBook is set and this process is not
                    ' the master. Jarr064 and TEN maps merge on any non-master whatever SaveBook
                    ' is. All three save only when SaveBook is set.
                    If SaveBook Then
                        If Not CLST_VISIBLE_CommonTypes.IamMaster Then
                            Dim TouchJarr As Boolean = False
                            For Each k As Decimal In HereKLSdeltaJarrs.Jarr128(iDDj).Keys
                                Dim v As Integer = HereKLSdeltaJarrs.Jarr128(iDDj).Item(k)
                                If oDtb.DDj(iDDj).JAR5128.IdxMerge(k, v) Then
                                    TouchJarr = True
                                End If
                            Next
                            If TouchJarr Then
                                oDtb.DDj(iDDj).ResetJarrModList(-1)
                            End If
                        End If
                        Dim tmp As New THREADS.CNJthreadClass(oStm, oDtb.DDj(iDDj), False)
                        tmp.BEngCNJsave()
                    End If
                Next
            End If
            If Not IsNothing(HereKLSdeltaJarrs) AndAlso Not IsNothing(HereKLSdeltaJarrs.Jarr064) AndAlso HereKLSdeltaJarrs.Jarr064.Count > 0 Then
                For Each iDDj As Short In HereKLSdeltaJarrs.Jarr064.Keys
                    If Not CLST_VISIBLE_CommonTypes.IamMaster Then
                        Dim TouchJarr As Boolean = False
                        For Each k As Double In HereKLSdeltaJarrs.Jarr064(iDDj).Keys
                            Dim v As Integer = HereKLSdeltaJarrs.Jarr064(iDDj).Item(k)
                            If oDtb.DDj(iDDj).JAR5064.IdxMerge(k, v) Then
                                TouchJarr = True
                            End If
                        Next
                        If TouchJarr Then
                            oDtb.DDj(iDDj).ResetJarrModList(-1)
                        End If
                    End If
                    If SaveBook Then
                        Dim tmp As New THREADS.CNJthreadClass(oStm, oDtb.DDj(iDDj), False)
                        tmp.BEngCNJsave()
                    End If
                Next
            End If
            ' TEN maps pick the page store by the table's EngineBit; a table with any other
            ' EngineBit merges nothing.
            For iMap0 As Short = 0 To oDtb.MAPSnr0
                If Not IsNothing(HereKLSdeltaJarrs) AndAlso Not IsNothing(HereKLSdeltaJarrs.JarrTEN(iMap0)) AndAlso HereKLSdeltaJarrs.JarrTEN(iMap0).Count > 0 Then
                    For Each iDDj As Short In HereKLSdeltaJarrs.JarrTEN(iMap0).Keys
                        If Not CLST_VISIBLE_CommonTypes.IamMaster Then
                            Dim TouchJarr As Boolean = False
                            For Each HashKey As ULong In HereKLSdeltaJarrs.JarrTEN(iMap0)(iDDj).Keys
                                Dim v As Integer = HereKLSdeltaJarrs.JarrTEN(iMap0)(iDDj).Item(HashKey)
                                Select Case oDtb.DDj(iDDj).EngineBit
                                    Case EngineBit.B11
                                        ' B11 maps take 32-bit keys, and CUInt throws
                                        ' OverflowException for a key above UInt32.MaxValue.
                                        If oDtb.DDj(iDDj).JAR5T1Ds(iMap0).IdxMerge(CUInt(HashKey), v) Then TouchJarr = True
                                    Case EngineBit.B12
                                        If oDtb.DDj(iDDj).JAR5T2Ds(iMap0).IdxMerge(HashKey, v) Then TouchJarr = True
                                    Case EngineBit.B13
                                        If oDtb.DDj(iDDj).JAR5T3Ds(iMap0).IdxMerge(HashKey, v) Then TouchJarr = True
                                    Case EngineBit.B14
                                        If oDtb.DDj(iDDj).JAR5T4Ds(iMap0).IdxMerge(HashKey, v) Then TouchJarr = True
                                End Select
                            Next
                            If TouchJarr Then
                                oDtb.DDj(iDDj).ResetJarrModList(iMap0)
                            End If
                        End If
                        If SaveBook Then
                            Dim tmp As New THREADS.CNJthreadClass(oStm, oDtb.DDj(iDDj), False)
                            tmp.BEngCNJsave()
                        End If
                    Next
                End If
            Next

            Dim CubeIdxsToClear As Boolean = False
            ' This first pass only counts. The split check below compares the count with the
            ' number of DDvs sharing the idx. Counts keep growing as the 064 and TEN families are
            ' counted, so a cube split across families is judged on the count reached so far.
            If HereKLSdeltaCubes.iDDv128.Count > 0 Then
                With HereKLSdeltaCubes.iDDv128
                    For Each iDDv As Int16 In .Keys
                        Dim oDDv As DDvType = oDtb.DDv(iDDv)
                        If Not DDvCountByIdx.ContainsKey(oDDv.idx) Then DDvCountByIdx(oDDv.idx) = 0
                        DDvCountByIdx(oDDv.idx) += 1
                    Next
                    ' Idxs already reset by a marker during this 128 pass; the 064 pass keeps a
                    ' set of its own.
                    Dim DDvCancelledByMergerCubeIdxs As New HashSet(Of Integer)
                    For Each iDDv As Int16 In .Keys
                        Dim oDDv As DDvType = oDtb.DDv(iDDv)
                        If Not oDDv.tmpLocalCube AndAlso Not oDDv.hiddenInSlaveProfile Then
                            If IsNothing(oDtb.KLSdatareadingCubeIdxs) OrElse Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                                ' Writer protocol: SLK_WRITING is reset and SLK_READING awaited
                                ' before the cube is loaded, and the Finally sets SLK_WRITING
                                ' again even when a page fails.
                                SyncLock oDDv.SLK_DDV2
                                    Try
                                        oDDv.SLK_WRITING.Reset()
                                        oDDv.SLK_READING.WaitOne()
                                        oDDv.BAR5Load(oStm, True)

                                        ' Example: HDDv(7) holds 3 DDvs and the delta touched 2 of
                                        ' them, so 2 < 3 and idx 7 is queued for realignment.
                                        If oDtb.HDDv(oDDv.idx).Count > 1 AndAlso DDvCountByIdx(oDDv.idx) < oDtb.HDDv(oDDv.idx).Count Then
                                            If IsNothing(oDtb.KLSdatareadingCubeIdxs) Then
                                                MergeAutoAlignIdxs.Add(oDDv.idx)
                                            Else
                                                If Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                                                    MergeAutoAlignIdxs.Add(oDDv.idx)
                                                End If
                                            End If
                                        End If

                                        For Each tp As TypedPairFast(Of Integer, Decimal) In .Item(iDDv).Keys
                                            ' A reset marker reinitialises every DDv sharing this
                                            ' idx and marks the idx, so the period clear below is
                                            ' not run on freshly reset data.
                                            If tp.First = -1 AndAlso tp.Second = -1 Then
                                                DDvCancelledByMergerCubeIdxs.Add(oDDv.idx)
                                                For Each DDvSplitted As DDvType In oDtb.HDDv(oDDv.idx)
                                                    DDvSplitted.InitializeBAR5(oStm, True, CLST_VISIBLE_CommonTypes.IamMaster, True, False, -1, False)
                                                Next
                                                Exit For
                                            End If
                                        Next

                                        If Not DDvCancelledByMergerCubeIdxs.Contains(oDDv.idx) Then
                                            If Not oDDv.IsEmpty(False) Then
                                                ' The time selection is built once per call and
                                                ' shared by all cubes that need clearing;
                                                ' CubeIdxsToClear records that it exists.
                                                If Not IsNothing(HereKLSdeltaCubes.CubeIdxsToClear) AndAlso HereKLSdeltaCubes.CubeIdxsToClear.Contains(oDDv.idx) Then
                                                    If Not CubeIdxsToClear Then
                                                        KLSupdateCubesClearPeriodsSelect(oStm, HereKLSdeltaCubes)
                                                        CubeIdxsToClear = True
                                                    End If
                                                    KLSupdateCubesClearPeriods(oStm, oDDv, HereKLSdeltaCubes, -1)
                                                End If
                                            End If
                                        End If

                                        Dim Touch128 As Boolean = False
                                        Try
                                            For Each tp As TypedPairFast(Of Integer, Decimal) In .Item(iDDv).Keys
                                                If tp.First <> -1 OrElse tp.Second <> -1 Then
                                                    Dim ThisBav As DeltaCubeBitsAndValuesType = .Item(iDDv).Item(tp)
                                                    ' A page with no values means removal. tpKeysReset
                                                    ' runs in the Finally once any page has been
                                                    ' removed, even if a later page throws.
                                                    If IsNothing(ThisBav) OrElse IsNothing(ThisBav.wrecX) Then
                                                        Touch128 = True
                                                        oDDv.BAR5removeTP128(oStm, tp, True)
                                                    Else
                                                        Dim bits064(oDDv.h_FLD_UB) As Boolean
                                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                                            bits064(idx) = ThisBav.Bits(idx)
                                                        Next
                                                        ' The 128 key is passed with an empty 064 pair
                                                        ' beside it; the 064 path below does the reverse.
                                                        oDDv.BAR5savePage(oStm, New TypedPairFast(Of Integer, Double), tp, bits064, ThisBav.wrecX, True, False, True)
                                                    End If
                                                End If
                                            Next
                                        Finally
                                            If Touch128 Then oDDv.BAR5128.tpKeysReset()
                                        End Try

                                        ' The book is saved while the cube's locks are still held.
                                        If SaveBook Then oDDv.BAR5saveBook(oStm, False, False, False)
                                    Catch ex As Exception
                                        Throw ex
                                    Finally
                                        oDDv.SLK_WRITING.Set()
                                    End Try
                                End SyncLock
                            End If
                        End If
                    Next
                End With
            End If

            ' The 064 family repeats the 128 steps with its own key type and removal call;
            ' DDvCountByIdx keeps counting on from the 128 pass.
            If HereKLSdeltaCubes.iDDv064.Count > 0 Then
                With HereKLSdeltaCubes.iDDv064
                    For Each iDDv As Int16 In .Keys
                        Dim oDDv As DDvType = oDtb.DDv(iDDv)
                        If Not DDvCountByIdx.ContainsKey(oDDv.idx) Then DDvCountByIdx(oDDv.idx) = 0
                        DDvCountByIdx(oDDv.idx) += 1
                    Next
                    Dim DDvCancelledByMergerCubeIdxs As New HashSet(Of Integer)
                    For Each iDDv As Int16 In .Keys
                        Dim oDDv As DDvType = oDtb.DDv(iDDv)
                        If Not oDDv.tmpLocalCube AndAlso Not oDDv.hiddenInSlaveProfile Then
                            If IsNothing(oDtb.KLSdatareadingCubeIdxs) OrElse Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                                SyncLock oDDv.SLK_DDV2
                                    Try
                                        oDDv.SLK_WRITING.Reset()
                                        oDDv.SLK_READING.WaitOne()
                                        oDDv.BAR5Load(oStm, True)
                                        If oDtb.HDDv(oDDv.idx).Count > 1 AndAlso DDvCountByIdx(oDDv.idx) < oDtb.HDDv(oDDv.idx).Count Then
                                            If IsNothing(oDtb.KLSdatareadingCubeIdxs) Then
                                                MergeAutoAlignIdxs.Add(oDDv.idx)
                                            Else
                                                If Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                                                    MergeAutoAlignIdxs.Add(oDDv.idx)
                                                End If
                                            End If
                                        End If

                                        For Each tp As TypedPairFast(Of Integer, Double) In .Item(iDDv).Keys
                                            If tp.First = -1 AndAlso tp.Second = -1 Then
                                                DDvCancelledByMergerCubeIdxs.Add(oDDv.idx)
                                                For Each DDvSplitted As DDvType In oDtb.HDDv(oDDv.idx)
                                                    DDvSplitted.InitializeBAR5(oStm, True, CLST_VISIBLE_CommonTypes.IamMaster, True, False, -1, False)
                                                Next
                                                Exit For
                                            End If
                                        Next

                                        If Not DDvCancelledByMergerCubeIdxs.Contains(oDDv.idx) Then
                                            If Not oDDv.IsEmpty(False) Then
                                                If Not IsNothing(HereKLSdeltaCubes.CubeIdxsToClear) AndAlso HereKLSdeltaCubes.CubeIdxsToClear.Contains(oDDv.idx) Then
                                                    If Not CubeIdxsToClear Then
                                                        KLSupdateCubesClearPeriodsSelect(oStm, HereKLSdeltaCubes)
                                                        CubeIdxsToClear = True
                                                    End If
                                                    KLSupdateCubesClearPeriods(oStm, oDDv, HereKLSdeltaCubes, -1)
                                                End If
                                            End If
                                        End If

                                        Dim Touch064 As Boolean = False
                                        Try
                                            For Each tp As TypedPairFast(Of Integer, Double) In .Item(iDDv).Keys
                                                If tp.First <> -1 OrElse tp.Second <> -1 Then
                                                    Dim ThisBav As DeltaCubeBitsAndValuesType = .Item(iDDv).Item(tp)
                                                    If IsNothing(ThisBav) OrElse IsNothing(ThisBav.wrecX) Then
                                                        Touch064 = True
                                                        oDDv.BAR5removeTP064(oStm, tp, True)
                                                    Else
                                                        Dim bits064(oDDv.h_FLD_UB) As Boolean
                                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                                            bits064(idx) = ThisBav.Bits(idx)
                                                        Next
                                                        oDDv.BAR5savePage(oStm, tp, New TypedPairFast(Of Integer, Decimal), bits064, ThisBav.wrecX, True, False, True)
                                                    End If
                                                End If
                                            Next
                                        Finally
                                            If Touch064 Then oDDv.BAR5064.tpKeysReset()
                                        End Try

                                        If SaveBook Then oDDv.BAR5saveBook(oStm, False, False, False)
                                    Catch ex As Exception
                                        Throw ex
                                    Finally
                                        oDDv.SLK_WRITING.Set()
                                    End Try
                                End SyncLock
                            End If
                        End If
                    Next
                End With
            End If

            Dim RangeAbleDDv As New HashSet(Of DDvType)
            ' One set per map holds the DDvs with TEN pages in that map. RangeAbleDDv is their
            ' union, so each DDv is locked once for all of its maps.
            Dim ten As HashSet(Of DDvType)() = Array.CreateInstance(GetType(HashSet(Of DDvType)), oDtb.MAPSnr0 + 1)
            For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                ten(iMap0) = New HashSet(Of DDvType)
                ' A map with no TEN delta can still need clearing. For each cube idx to clear, the
                ' biggest DDv of that idx is cleared in this map if it is in ten mode and holds
                ' data, and the idx is queued for realignment.
                If HereKLSdeltaCubes.iDDvTEN(iMap0).Count = 0 Then
                    If Not IsNothing(HereKLSdeltaCubes.CubeIdxsToClear) AndAlso HereKLSdeltaCubes.CubeIdxsToClear.Count > 0 Then
                        For Each CubeIdx As Integer In HereKLSdeltaCubes.CubeIdxsToClear
                            Dim ThisDDv As DDvType = oDtb.DDv(BEng_DD.GetBiggestDDvByIdx(oDtb, CubeIdx).First)
                            If ThisDDv.tenMode > 0 AndAlso Not ThisDDv.IsEmpty(False) Then
                                If Not CubeIdxsToClear Then
                                    KLSupdateCubesClearPeriodsSelect(oStm, HereKLSdeltaCubes)
                                    CubeIdxsToClear = True
                                End If
                                KLSupdateCubesClearPeriods(oStm, ThisDDv, HereKLSdeltaCubes, iMap0)
                                MergeAutoAlignIdxs.Add(CubeIdx)
                            End If
                        Next
                    End If
                Else
                    With HereKLSdeltaCubes.iDDvTEN(iMap0)
                        For Each iDDv As Int16 In .Keys
                            Dim oDDv As DDvType = oDtb.DDv(iDDv)
                            RangeAbleDDv.Add(oDDv)
                            ten(iMap0).Add(oDDv)
                            If Not DDvCountByIdx.ContainsKey(oDDv.idx) Then DDvCountByIdx(oDDv.idx) = 0
                            DDvCountByIdx(oDDv.idx) += 1
                        Next
                    End With
                End If
            Next

            ' Each DDv is locked once, with the same writer protocol as the other families, and
            ' all of its maps are merged inside that lock.
            For Each oDDv As DDvType In RangeAbleDDv
                If Not oDDv.tmpLocalCube AndAlso Not oDDv.hiddenInSlaveProfile Then
                    If IsNothing(oDtb.KLSdatareadingCubeIdxs) OrElse Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                        SyncLock oDDv.SLK_DDV2
                            Try
                                oDDv.SLK_WRITING.Reset()
                                oDDv.SLK_READING.WaitOne()
                                oDDv.BAR5Load(oStm, True)

                                Dim ThisSplMergers As New List(Of KLM_UPDATE_CUBES_TEN_CLASS)

                                For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                                    If ten(iMap0).Contains(oDDv) Then
                                        Dim tmp As New KLM_UPDATE_CUBES_TEN_CLASS(oStm, oDtb, oDDv, iMap0, HereKLSdeltaCubes, DDvCountByIdx, MergeAutoAlignIdxs, SaveBook, CubeIdxsToClear)
                                        ThisSplMergers.Add(tmp)
                                    End If
                                Next

                                ' One merger runs per map, one after another, since the mergers
                                ' share the session and MergeAutoAlignIdxs. The DDv locks taken
                                ' above stay held by this thread for the whole run.
                                For Each KUPC As KLM_UPDATE_CUBES_TEN_CLASS In ThisSplMergers
                                    ' SelectionPerformed is passed in and read back, so a
                                    ' selection built by one merger is reused by the next merger
                                    ' and by later DDvs.
                                    KUPC.SelectionPerformed = CubeIdxsToClear
                                    KUPC.Exec()
                                    CubeIdxsToClear = KUPC.SelectionPerformed
                                Next
                            Catch ex As Exception
                                Throw ex
                            Finally
                                oDDv.SLK_WRITING.Set()
                            End Try
                        End SyncLock
                    End If
                End If
            Next

            ' Drops the time selection built for clearing once all cubes are done.
            If CubeIdxsToClear Then
                SelResetAll(oStm, True)
            End If

            Try
                ' Realignment runs only with CubesAutoAlign on and some idx queued; errors in it
                ' are swallowed by the empty Catch.
                If CLST_VISIBLE_CommonTypes.iSlaveData.CubesAutoAlign AndAlso MergeAutoAlignIdxs.Count <> 0 Then

                    ' Without a clearing selection the session has no user, profile or selection
                    ' flags yet, so they are set up here the same way
                    ' KLSupdateCubesClearPeriodsSelect sets them up.
                    If Not CubeIdxsToClear Then
                        oStm.oUsr = New oUsrType
                        oStm.SessionDTB.oSct.Profile = PITAGORA()
                        BDB_SessionOpenENT(oStm)
                        oStm.SessionDTB.oSel.SelFlag = Array.CreateInstance(GetType(Byte), oDtb.TreeNr + 1)
                        SelResetAll(oStm, True)
                    End If

                    oStm.SessionDTB.oSel.SelEnt = 0
                    ' The queue of cube idxs to summarise is replaced by exactly the idxs gathered
                    ' during this merge.
                    oStm.oDtb.KLSsummarizingCubeIdxsNEXT.Clear()
                    For Each IN0 As Integer In MergeAutoAlignIdxs
                        oStm.oDtb.KLSsummarizingCubeIdxsNEXT.Add(IN0)
                    Next
                    AlignListOfCubeIdx(oStm, MergeAutoAlignIdxs.ToList, False, True, False)

                End If
            Catch ex As Exception
            End Try

            ElapsedSet(Col01tick, 3, True)
        Finally
            If SaveBook Then ServerSettings.Default.SavingPolicy = CLST_VISIBLE_CommonTypes.OriginalSavingPolicy
        End Try

    End Sub

    ''' <summary>
    ''' Clears cube data for the periods in TimeIdxsToClear. A Key of 0 reinitialises every DDv
    ''' sharing the cube's idx. Any other key clears periods through VRBclearBasedOnTPkey, and only
    ''' when Value holds more than one entry. The 128 and 064 paths pass -1 for the map, the TEN
    ''' paths pass their own map, and errors are swallowed.
    ''' </summary>
    Private Sub KLSupdateCubesClearPeriods(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByVal HereKLSdeltaCubes As KLSdeltaCubesType, ByVal this_iMap0 As Int16)
        Try
            If HereKLSdeltaCubes.TimeIdxsToClear.Key = 0 Then
                For Each oDDv_Any As DDvType In oStm.oDtb.HDDv(oDDv.idx)
                    oDDv_Any.InitializeBAR5(oStm, True, CLST_VISIBLE_CommonTypes.IamMaster, True, False, -1, False)
                Next

            ElseIf HereKLSdeltaCubes.TimeIdxsToClear.Value.Count > 1 Then
                JOB_00.VRBclearBasedOnTPkey(oStm, oDDv, True, this_iMap0, HereKLSdeltaCubes.TimeIdxsToClear)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds on the caller's session a selection over entity TimeIdxsToClear.Key. It starts a
    ''' fresh user, profile and entity session, resets the selection, then adds one selection set
    ''' per entry of TimeIdxsToClear.Value from index 1 on, so entry 0 is never a set. Example:
    ''' Value a,b,c gives SelSet(1)=b, SelSet(2)=c and SelSetNr 2. Errors are swallowed.
    ''' </summary>
    Private Sub KLSupdateCubesClearPeriodsSelect(ByVal oStm As oStmType, ByVal HereKLSdeltaCubes As KLSdeltaCubesType)
        Try
            If HereKLSdeltaCubes.TimeIdxsToClear.Value.Count > 0 Then

                oStm.oUsr = New oUsrType
                oStm.SessionDTB.oSct.Profile = PITAGORA()
                BDB_SessionOpenENT(oStm)
                oStm.SessionDTB.oSel.SelFlag = Array.CreateInstance(GetType(Byte), oStm.oDtb.TreeNr + 1)
                SelResetAll(oStm, True)

                Dim A As TYPES_DB.clsSessionDTB = oStm.SessionDTB
                For SelSetNr As Integer = 1 To HereKLSdeltaCubes.TimeIdxsToClear.Value.Count - 1
                    ' ReDim Preserve grows the array by one on each pass and keeps the sets
                    ' already written.
                    ReDim Preserve A.oSel.SelSet(SelSetNr)
                    A.oSel.SelSet(SelSetNr).SelNr = 1
                    A.oSel.SelSet(SelSetNr).ENT = HereKLSdeltaCubes.TimeIdxsToClear.Key
                    A.oSel.SelSet(SelSetNr).idx = HereKLSdeltaCubes.TimeIdxsToClear.Value(SelSetNr)
                    A.oSel.SelSet(SelSetNr).mode = 1
                    A.oSel.SelSetNr = SelSetNr
                    A.oSel.SelSetCur = 1
                Next

                A.oSel.SelMode = 1
                SelSetOrder(oStm)
                SelLancio(oStm, False)
                SelRicalaAll(oStm)
                SelEntDoneDo(oStm)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts each extra local server process in turn, waiting KLS_MIN_NR_TO_RECOGNISE_JARRS (1000)
    ''' milliseconds before each start. A slave missing from KLMslavesStatus throws
    ''' KeyNotFoundException and stops the loop.
    ''' </summary>
    Private Sub KLS_SlavesLauncher_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles KLS_SlavesLauncher.Elapsed
        For Each Slv As SlaveDataType In CLST_VISIBLE_CommonTypes.MultiProcessMoreInstancesSlaves
            Threading.Thread.Sleep(KLS_MIN_NR_TO_RECOGNISE_JARRS)
            BoardUtilities.Utils.StartNewServerWorker(Slv.SlaveName, KLMslavesStatus(Slv.SlaveName).BasePort)
        Next
    End Sub

    ''' <summary>
    ''' Starts periodic uploading, on a data provider only. Example: UploadInterval_min 20 gives 20
    ''' × 1000 × 60 = 1,200,000 ms between ticks. Each tick of this timer replaces KLS_UpLoader with
    ''' a new Timer.
    ''' </summary>
    Private Sub KLS_Delayer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles KLS_Delayer.Elapsed
        If CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider Then
            ' Comparing a number with Nothing tests for zero, so an unset interval becomes 20
            ' minutes.
            If CLST_VISIBLE_CommonTypes.iSlaveData.UploadInterval_min = Nothing Then
                CLST_VISIBLE_CommonTypes.iSlaveData.UploadInterval_min = 20
            End If

            KLS_UpLoader = New System.Timers.Timer(CLST_VISIBLE_CommonTypes.iSlaveData.UploadInterval_min * 1000 * 60)
            KLS_UpLoader.AutoReset = True
            KLS_UpLoader.Start()
            GC.KeepAlive(KLS_UpLoader)
        End If
    End Sub

    ''' <summary>
    ''' Runs one upload on the calling thread. It shares the handler's IAMWORKING flag, so it
    ''' returns at once when a timer tick is already uploading, and any upload exception reaches the
    ''' caller.
    ''' </summary>
    Public Sub KLS_UpLoader_FromProcedure()
        KLS_UpLoader_Elapsed(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Uploads each slave database's pending deltas to the master. A tick that finds a run in
    ''' progress is dropped, not queued. When this process is itself the master, the receiver is
    ''' called in-process instead of over the network.
    ''' </summary>
    Private Sub KLS_UpLoader_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles KLS_UpLoader.Elapsed

        If CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider Then

            ' Static, so one flag covers every call of this handler, timer ticks and
            ' KLS_UpLoader_FromProcedure alike; the Finally clears it.
            Static IAMWORKING As Boolean
            If Not IAMWORKING Then
                IAMWORKING = True
                Try
                    ' SLK_KLM is taken inside the busy check, so a tick that overlaps a master
                    ' distribution waits for it to finish.
                    SyncLock SLK_KLM
                        Dim t0 As Integer
                        t0 = GetTickCount()
#Region "INIT"
                        ' Uses the address in iSlaveData.MasterAddress and port BasePort + 5, the
                        ' port KLX_ServiceHostOpen listens on.
                        Dim wsHttp As New WCF_ImplementsSender.RemoteClusterService(CLST_VISIBLE_CommonTypes.iSlaveData.MasterAddress,
                                                ServerSettings.Default.BasePort + 5)
#End Region

                        For Each oDtb As oDtbType In BEng_DB.DTBs.Values

                            Dim talkToMaster As Boolean = False
                            Dim ULRequest As KLS_ULRequest
                            Dim SlaveDeltaCubes As KLSdeltaCubesType
                            ' The pending buffers are swapped for empty ones under SLK_KLS, so
                            ' edits made during the upload go into the new buffers. If compacting
                            ' or sending throws, the swapped-out deltas are merged back under the
                            ' newer edits.
                            SyncLock oDtb.SLK_KLS
                                If oDtb.iSlave Then
                                    ' Only slave databases with something pending talk to the
                                    ' master; the rest are passed over for this tick.
                                    If Not oDtb.KLSdeltaCubes.IsEmpty(oDtb.MAPSnr0) OrElse Not oDtb.KLSdeltaEnts.IsEmpty() Then
                                        talkToMaster = True
                                        ULRequest = New KLS_ULRequest
                                        ULRequest.KLSdeltaEnts = oDtb.KLSdeltaEnts
                                        oDtb.KLSdeltaEnts = New KLSdeltaEntsType
                                        SlaveDeltaCubes = oDtb.KLSdeltaCubes
                                        oDtb.KLSdeltaCubes = New KLSdeltaCubesType(oDtb.MAPSnr0)
                                    End If
                                End If
                            End SyncLock

                            If talkToMaster Then

                                Try
                                    ' KLSlastUploadPagesCount records how many pages of each DDv
                                    ' this upload carries; failures here are ignored by the empty
                                    ' Catch.
                                    If Not SlaveDeltaCubes.IsEmpty(oDtb.MAPSnr0) Then
                                        For Each iDDv As Short In SlaveDeltaCubes.iDDv128.Keys
                                            If SlaveDeltaCubes.iDDv128(iDDv).Count > 0 Then
                                                oDtb.DDv(iDDv).KLSlastUploadPagesCount = SlaveDeltaCubes.iDDv128(iDDv).Count
                                            End If
                                        Next

                                        For Each iDDv As Short In SlaveDeltaCubes.iDDv064.Keys
                                            If SlaveDeltaCubes.iDDv064(iDDv).Count > 0 Then
                                                oDtb.DDv(iDDv).KLSlastUploadPagesCount = SlaveDeltaCubes.iDDv064(iDDv).Count
                                            End If
                                        Next

                                        For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                                            For Each iDDv As Short In SlaveDeltaCubes.iDDvTEN(iMap0).Keys
                                                If SlaveDeltaCubes.iDDvTEN(iMap0)(iDDv).Count > 0 Then
                                                    oDtb.DDv(iDDv).KLSlastUploadPagesCountTEN(iMap0) = SlaveDeltaCubes.iDDvTEN(iMap0)(iDDv).Count
                                                End If
                                            Next
                                        Next

                                    End If
                                Catch ex As Exception
                                End Try

                                Try
                                    ' Compaction builds a new object, so SlaveDeltaCubes keeps its
                                    ' expanded form for KLSrestorePendingDeltas.
                                    ULRequest.KLSdeltaCubes = KLMgetCubesCompact(oDtb, SlaveDeltaCubes)
                                    ' The clear sets are set from the source even when compaction
                                    ' did not copy them.
                                    ULRequest.KLSdeltaCubes.CubeIdxsToClear = SlaveDeltaCubes.CubeIdxsToClear
                                    ULRequest.KLSdeltaCubes.TimeIdxsToClear = SlaveDeltaCubes.TimeIdxsToClear

                                    System.Threading.Thread.Sleep(200)

                                    ULRequest.DbNam = oDtb.DbNam

                                    ULRequest.SlaveName = CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName

                                    ' Number of users currently in NetTask.oUsrList.
                                    ULRequest.UsersNR = (From pair As KeyValuePair(Of String, oUsrType) In NetTask.oUsrList Skip 0).Count

                                    ULRequest.PrivateNetwork = CLST_VISIBLE_CommonTypes.iSlaveData.PrivateNetwork

                                    If CLST_VISIBLE_CommonTypes.IamMaster Then
                                        ' In-process call when this process is the master.
                                        WCF_ImplementsReceiver.BoardClusterServiceImplementation.KLS_UL(ULRequest)
                                    Else
                                        wsHttp.KLS_UL(ULRequest)
                                    End If
                                Catch ex As Exception
                                    ' Throw keeps the stack trace. The remaining databases wait
                                    ' for the next tick, and System.Timers.Timer discards
                                    ' exceptions raised in Elapsed.
                                    KLSrestorePendingDeltas(oDtb, ULRequest.KLSdeltaEnts, SlaveDeltaCubes)
                                    Throw
                                End Try
                            End If

                        Next

#Region "END"
                        ElapsedSet(t0, 1, True)
#End Region
                    End SyncLock
                Finally
                    IAMWORKING = False
                End Try
            End If

        End If

    End Sub

    ''' <summary>
    ''' Puts deltas that could not be uploaded back into the pending buffers. Edits made since the
    ''' swap are merged on top, so they still win.
    ''' </summary>
    Private Sub KLSrestorePendingDeltas(ByVal oDtb As oDtbType, ByVal SentEnts As KLSdeltaEntsType, ByVal SentCubes As KLSdeltaCubesType)
        SyncLock oDtb.SLK_KLS
            Dim NewerEnts As KLSdeltaEntsType = oDtb.KLSdeltaEnts
            Dim NewerCubes As KLSdeltaCubesType = oDtb.KLSdeltaCubes
            oDtb.KLSdeltaEnts = SentEnts
            oDtb.KLSdeltaCubes = SentCubes
            For Each iDDe As Short In NewerEnts.DDeElements.Keys
                For Each ELM As KLSdeltaElementType In NewerEnts.DDeElements(iDDe).Values
                    ' Newer entity edits are merged into the restored set, so they override the
                    ' values of the failed upload.
                    SentEnts.MergeElement(iDDe, ELM.Sidx, ELM.Code, ELM.Desc)
                    For Each iMap0 As Int16 In ELM.RelsOffsMoreIdx.Keys
                        SentEnts.MergeRels(iDDe, ELM.Sidx, iMap0, ELM.RelsOffsMoreIdx(iMap0))
                    Next
                Next
            Next
            ' Mode 3 merges the newer cube pages into SentCubes, which is now the pending buffer.
            ' If the newer set has any cube pages, its clear sets replace the restored ones.
            KLMmergeDeltas(oDtb, 3, Nothing, Nothing, NewerCubes, Nothing)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pulls this slave's delta for each slave database from the master and applies it in three
    ''' steps: expand, keep local pending edits, then merge with books saved. Unlike the other two
    ''' handlers it does not take SLK_KLM. An exception from the call or the merge ends the tick,
    ''' and the remaining databases wait for the next one.
    ''' </summary>
    Private Sub KLE_DownLoader_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles KLE_DownLoader.Elapsed

        Static IAMWORKING As Boolean
        If Not IAMWORKING Then
            IAMWORKING = True
            Try
                Dim t0 As Integer = GetTickCount()

#Region "INIT"
                Dim wsHttp As WCF_ImplementsSender.RemoteClusterService

                ' Setting Interval on a running System.Timers.Timer restarts its countdown. With
                ' several databases, the last response's NextDownloadInterval_ms is the one that
                ' stays.
                KLE_DownLoader.Interval = KLE_DownLoadInterval_ms

                wsHttp = New WCF_ImplementsSender.RemoteClusterService(CLST_VISIBLE_CommonTypes.iSlaveData.MasterAddress,
                                                ServerSettings.Default.BasePort + 5)
#End Region

                For Each oDtb As oDtbType In BEng_DB.DTBs.Values

                    If oDtb.iSlave Then
                        ' The request names the database and this slave; the response carries the
                        ' master's deltas and the next intervals.
                        Dim ULRequest As New KLE_DLRequest
                        ULRequest.DbNam = oDtb.DbNam
                        ULRequest.SlaveName = CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName
                        Dim DLResponse As KLE_DLResponse = wsHttp.KLE_DL(ULRequest)

                        ' Stored for the start of the next tick, while NextDownloadInterval_ms
                        ' governs only the time until that tick.
                        KLE_DownLoadInterval_ms = DLResponse.DownloadInterval_ms

                        KLE_DownLoader.Interval = DLResponse.NextDownloadInterval_ms

                        ' Order matters: expanding reads the bits that the pre-merge then clears,
                        ' and KLMupdateCubes needs expanded rows.
                        KLMsetCubesExpand(oDtb, DLResponse.KLMdeltaCubes)
                        KLMupdateCubesPreMergeLocalDeltas(oDtb, DLResponse.KLMdeltaCubes)
#Region "MERGE"
                        KLMupdateCubes(oDtb, DLResponse.KLMdeltaEnts, DLResponse.KLMdeltaJarrs, DLResponse.KLMdeltaCubes, True)
#End Region

                    End If

                Next

                ElapsedSet(t0, 2, True)
            Finally
                IAMWORKING = False
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Master distribution tick. It folds local pending edits into the current KLM buffers and
    ''' rotates them into the Previous buffers. It applies those to the master's own data when
    ''' flagged, then sends them in parallel to each connected consuming slave. Last, it merges them
    ''' into the day's history and saves it.
    ''' </summary>
    Private Sub KLM_DownLoader_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles KLM_DownLoader.Elapsed

        Static IAMWORKING As Boolean
        If Not IAMWORKING Then
            IAMWORKING = True
            Try
                SyncLock SLK_KLM
#Region "INIT"
                    Dim WEDaily As Boolean
                    Dim t0 As Integer = GetTickCount()
                    ' When t0 is negative, VB Mod keeps the sign of the dividend, so adding
                    ' msPerDay and taking Mod again keeps tDay in 0 .. msPerDay - 1. Example: t0 =
                    ' -1000 gives 86,399,000.
                    Dim tDay As Integer = ((t0 Mod msPerDay) + msPerDay) Mod msPerDay
                    ' WEDaily marks the tick after which the 24-hour cycle rolls over. Example:
                    ' tDay 86,000,000 with a 10-minute interval gives 86,600,000 > 86,400,000, so
                    ' WEDaily is True and the next time is 200,000.
                    WEDaily = tDay + CLST_VISIBLE_CommonTypes.MasterParams.DownloadInterval_min * 60000 > 86400000

                    KLM_NextDownLoadTime_ms = CInt((tDay + CLST_VISIBLE_CommonTypes.MasterParams.DownloadInterval_min * 60000) Mod 86400000)

                    ' The counter grows every tick, even for databases with nothing to send.
                    KLM_DLCounter += 1
#End Region

#Region "SLAVE2MASTER (+2SLAVES)"

                    For Each oDtb As oDtbType In BEng_DB.DTBs.Values

                        Dim ULRequest As KLSdeltaEntsType
                        Dim SlaveDeltaCubes As KLSdeltaCubesType
                        SyncLock oDtb.SLK_KLS
                            ' When this process is also a slave of the database, its own pending
                            ' edits join the master's current buffers through mode 0, and its
                            ' pending buffers restart empty.
                            If oDtb.iSlave Then
                                If Not oDtb.KLSdeltaCubes.IsEmpty(oDtb.MAPSnr0) OrElse Not oDtb.KLSdeltaEnts.IsEmpty() Then
                                    ULRequest = oDtb.KLSdeltaEnts
                                    oDtb.KLSdeltaEnts = New KLSdeltaEntsType
                                    SlaveDeltaCubes = oDtb.KLSdeltaCubes
                                    oDtb.KLSdeltaCubes = New KLSdeltaCubesType(oDtb.MAPSnr0)
                                    KLMmergeDeltas(oDtb, 0, Nothing, ULRequest, SlaveDeltaCubes, Nothing)
                                End If
                            End If
                            ' The rotation happens under SLK_KLS. The current buffers become
                            ' Previous and fresh ones take new edits, so edits arriving from now
                            ' on go to the new buffers.
                            oDtb.KLMdeltaEntsPrevious = oDtb.KLMdeltaEnts
                            oDtb.KLMdeltaEnts = New KLSdeltaEntsType
                            oDtb.KLMdeltaJarrsPrevious = oDtb.KLMdeltaJarrs
                            oDtb.KLMdeltaJarrs = New KLSdeltaJarrsType(oDtb.MAPSnr0)
                            oDtb.KLMdeltaCubesPrevious = oDtb.KLMdeltaCubes
                            oDtb.KLMdeltaCubes = New KLSdeltaCubesType(oDtb.MAPSnr0)
                        End SyncLock

                        ' Nothing is applied, stamped, sent or saved for a database whose Previous
                        ' sets are all empty.
                        If Not oDtb.KLMdeltaCubesPrevious.IsEmpty(oDtb.MAPSnr0) OrElse
                           Not oDtb.KLMdeltaJarrsPrevious.IsEmpty(oDtb.MAPSnr0) OrElse
                           Not oDtb.KLMdeltaEntsPrevious.IsEmpty() Then

                            ' KLMsomethingUploadedMeanwhile decides whether the master applies
                            ' Previous to its own data; the flag is cleared either way.
                            If oDtb.KLMsomethingUploadedMeanwhile Then
                                KLMupdateCubes(oDtb, oDtb.KLMdeltaEntsPrevious, oDtb.KLMdeltaJarrsPrevious, oDtb.KLMdeltaCubesPrevious, True)
                            End If
                            oDtb.KLMsomethingUploadedMeanwhile = False

                            ' The version is stamped before sending, with today's day number and
                            ' this tick's counter.
                            KLMverSetToDTB(oDtb, CInt(Today.ToOADate), KLM_DLCounter)
                            Dim timeout As Integer = 250
                            ' A positive DB10params.Dummy(4) replaces the default 250 ms pause
                            ' before sending.
                            If DB10params.Dummy(4) > 0 Then
                                timeout = DB10params.Dummy(4)
                            End If
                            Threading.Thread.Sleep(timeout)
                            Dim massiveDone As New List(Of Threading.AutoResetEvent)

                            For Each SlaveName As String In KLMslavesStatus.Keys
                                ' The process's own slave name is skipped only for a database it
                                ' is a slave of.
                                If Not oDtb.iSlave OrElse SlaveName <> CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName Then
                                    ' Only consumers that are not marked disconnected receive the
                                    ' delta.
                                    If KLMslavesStatus(SlaveName).DataConsumer AndAlso Not KLMslavesStatus(SlaveName).Disconnected Then
                                        Dim CubeDeltaToBeSent As KLSdeltaCubesType = oDtb.KLMdeltaCubesPrevious
                                        If oDtb.KLMdeltaCubesReceivesCount.ContainsKey(SlaveName) Then
                                            CubeDeltaToBeSent = New KLSdeltaCubesType(oDtb.MAPSnr0)
                                            If Not IsNothing(oDtb.KLMdeltaCubesPrevious.iDDv128) AndAlso oDtb.KLMdeltaCubesPrevious.iDDv128.Count > 0 Then
                                                For Each iDDv As Short In oDtb.KLMdeltaCubesPrevious.iDDv128.Keys
                                                    Dim touch As Boolean = False
                                                    If oDtb.KLMdeltaCubesReceivesCount(SlaveName).ContainsKey(iDDv) Then
                                                        If Math.Abs(oDtb.KLMdeltaCubesReceivesCount(SlaveName)(iDDv) - oDtb.KLMdeltaCubesPrevious.iDDv128.Item(iDDv).Count) <= 2 Then
                                                            touch = True
                                                        End If
                                                    End If
                                                    If Not touch Then
                                                        CubeDeltaToBeSent.iDDv128.Item(iDDv) = oDtb.KLMdeltaCubesPrevious.iDDv128.Item(iDDv)
                                                    End If
                                                Next
                                            End If
                                            If Not IsNothing(oDtb.KLMdeltaCubesPrevious.iDDv064) AndAlso oDtb.KLMdeltaCubesPrevious.iDDv064.Count > 0 Then
                                                For Each iDDv As Short In oDtb.KLMdeltaCubesPrevious.iDDv064.Keys
                                                    Dim touch As Boolean = False
                                                    If oDtb.KLMdeltaCubesReceivesCount(SlaveName).ContainsKey(iDDv) Then
                                                        If Math.Abs(oDtb.KLMdeltaCubesReceivesCount(SlaveName)(iDDv) - oDtb.KLMdeltaCubesPrevious.iDDv064.Item(iDDv).Count) <= 2 Then
                                                            touch = True
                                                        End If
                                                    End If
                                                    If Not touch Then
                                                        CubeDeltaToBeSent.iDDv064.Item(iDDv) = oDtb.KLMdeltaCubesPrevious.iDDv064.Item(iDDv)
                                                    End If
                                                Next
                                            End If
                                            For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                                                If Not IsNothing(oDtb.KLMdeltaCubesPrevious.iDDvTEN(iMap0)) AndAlso oDtb.KLMdeltaCubesPrevious.iDDvTEN(iMap0).Count > 0 Then
                                                    For Each iDDv As Short In oDtb.KLMdeltaCubesPrevious.iDDvTEN(iMap0).Keys
                                                        Dim touch As Boolean = False
                                                        If oDtb.KLMdeltaCubesReceivesCount(SlaveName).ContainsKey(iDDv) Then
                                                            If Math.Abs(oDtb.KLMdeltaCubesReceivesCount(SlaveName)(iDDv) - oDtb.KLMdeltaCubesPrevious.iDDvTEN(iMap0).Item(iDDv).Count) <= 2 Then
                                                                touch = True
                                                            End If
                                                        End If
                                                        If Not touch Then
                                                            CubeDeltaToBeSent.iDDvTEN(iMap0).Item(iDDv) = oDtb.KLMdeltaCubesPrevious.iDDvTEN(iMap0).Item(iDDv)
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If

                                        ' Index-map deltas are filtered per slave. A map whose
                                        ' entry count is within 2 of what that slave sent in
                                        ' (KLMdeltaJarrsReceivesCount) is left out. Example: the
                                        ' slave sent 10 entries for map 3 and Previous holds 11;
                                        ' |10 - 11| = 1 ≤ 2, so map 3 is not sent back to it.
                                        ' Slaves with no receive record get the whole set.
                                        Dim JarrDeltaToBeSent As KLSdeltaJarrsType = oDtb.KLMdeltaJarrsPrevious
                                        If oDtb.KLMdeltaJarrsReceivesCount.ContainsKey(SlaveName) Then
                                            JarrDeltaToBeSent = New KLSdeltaJarrsType(oDtb.MAPSnr0)
                                            If Not IsNothing(oDtb.KLMdeltaJarrsPrevious.Jarr128) AndAlso oDtb.KLMdeltaJarrsPrevious.Jarr128.Count > 0 Then
                                                For Each iDDj As Short In oDtb.KLMdeltaJarrsPrevious.Jarr128.Keys
                                                    Dim touch As Boolean = False
                                                    If oDtb.KLMdeltaJarrsReceivesCount(SlaveName).ContainsKey(iDDj) Then
                                                        If Math.Abs(oDtb.KLMdeltaJarrsReceivesCount(SlaveName)(iDDj) - oDtb.KLMdeltaJarrsPrevious.Jarr128.Item(iDDj).Count) <= 2 Then
                                                            touch = True
                                                        End If
                                                    End If
                                                    If Not touch Then
                                                        JarrDeltaToBeSent.Jarr128.Item(iDDj) = oDtb.KLMdeltaJarrsPrevious.Jarr128.Item(iDDj)
                                                    End If
                                                Next
                                            End If
                                            If Not IsNothing(oDtb.KLMdeltaJarrsPrevious.Jarr064) AndAlso oDtb.KLMdeltaJarrsPrevious.Jarr064.Count > 0 Then
                                                For Each iDDj As Short In oDtb.KLMdeltaJarrsPrevious.Jarr064.Keys
                                                    Dim touch As Boolean = False
                                                    If oDtb.KLMdeltaJarrsReceivesCount(SlaveName).ContainsKey(iDDj) Then
                                                        If Math.Abs(oDtb.KLMdeltaJarrsReceivesCount(SlaveName)(iDDj) - oDtb.KLMdeltaJarrsPrevious.Jarr064.Item(iDDj).Count) <= 2 Then
                                                            touch = True
                                                        End If
                                                    End If
                                                    If Not touch Then
                                                        JarrDeltaToBeSent.Jarr064.Item(iDDj) = oDtb.KLMdeltaJarrsPrevious.Jarr064.Item(iDDj)
                                                    End If
                                                Next
                                            End If
                                            For iMap0 As Int16 = 0 To oDtb.MAPSnr0
                                                If Not IsNothing(oDtb.KLMdeltaJarrsPrevious.JarrTEN(iMap0)) AndAlso oDtb.KLMdeltaJarrsPrevious.JarrTEN(iMap0).Count > 0 Then
                                                    For Each iDDj As Short In oDtb.KLMdeltaJarrsPrevious.JarrTEN(iMap0).Keys
                                                        Dim touch As Boolean = False
                                                        If oDtb.KLMdeltaJarrsReceivesCount(SlaveName).ContainsKey(iDDj) Then
                                                            If Math.Abs(oDtb.KLMdeltaJarrsReceivesCount(SlaveName)(iDDj) - oDtb.KLMdeltaJarrsPrevious.JarrTEN(iMap0).Item(iDDj).Count) <= 2 Then
                                                                touch = True
                                                            End If
                                                        End If
                                                        If Not touch Then
                                                            JarrDeltaToBeSent.JarrTEN(iMap0).Item(iDDj) = oDtb.KLMdeltaJarrsPrevious.JarrTEN(iMap0).Item(iDDj)
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If

                                        ' Each send runs on the thread pool, with its own
                                        ' AutoResetEvent passed as the work item's state.
                                        ' LastDownloadTime is set when the send is queued, not
                                        ' when it ends.
                                        Dim threadObj As New KLM_DL_Class(SlaveName, oDtb, CInt(Today.ToOADate), KLM_DLCounter,
                                                                          oDtb.KLMdeltaEntsPrevious, JarrDeltaToBeSent, oDtb.KLMdeltaCubesPrevious,
                                                                          KLMslavesStatus(SlaveName).SlaveAddress, KLMslavesStatus(SlaveName).BasePort)
                                        Dim resetEvent As New Threading.AutoResetEvent(False)
                                        massiveDone.Add(resetEvent)
                                        Threading.ThreadPool.QueueUserWorkItem(AddressOf threadObj.Exec, resetEvent)
                                        KLMslavesStatus(SlaveName).LastDownloadTime = Now
                                    End If
                                End If
                            Next
                            WAIT_JOIN_HERE(massiveDone)

                            ' History is written only when DailyHistoryLenght > 0 and either
                            ' FaultTolerance is on or this is the roll-over tick. Previous is
                            ' first merged into the daily buffers through mode 1.
                            If CLST_VISIBLE_CommonTypes.MasterParams.DailyHistoryLenght > 0 Then
                                If CLST_VISIBLE_CommonTypes.MasterParams.FaultTolerance OrElse WEDaily Then
                                    KLMmergeDeltas(oDtb, 1, Nothing, oDtb.KLMdeltaEntsPrevious, oDtb.KLMdeltaCubesPrevious, oDtb.KLMdeltaJarrsPrevious)
                                    If Not oDtb.KLMdeltaCubesDaily.IsEmpty(oDtb.MAPSnr0) OrElse Not oDtb.KLMdeltaJarrsDaily.IsEmpty(oDtb.MAPSnr0) OrElse Not oDtb.KLMdeltaEntsDaily.IsEmpty Then
                                        ' The day-file folder gets the same version stamp as the
                                        ' database.
                                        KLMverSetToThisPath(oDtb.KLMdailyFilePath & "\", CInt(Today.ToOADate), KLM_DLCounter)
                                        IO.Path.Combine(oDtb.KLMdailyFilePath, Today.ToOADate.ToString & ".dat")
                                        ' Built from the daily buffers before they are replaced,
                                        ' so the roll-over below does not swap out what is saved.
                                        Dim HistoryDaily As New KLM_DLRequest(oDtb, CInt(Today.ToOADate), KLM_DLCounter, oDtb.KLMdeltaEntsDaily, oDtb.KLMdeltaJarrsDaily, oDtb.KLMdeltaCubesDaily)
                                        ' On the roll-over tick the daily buffers restart empty,
                                        ' and files out of the window are purged.
                                        If WEDaily Then
                                            oDtb.KLMdeltaEntsDaily = New KLSdeltaEntsType
                                            oDtb.KLMdeltaCubesDaily = New KLSdeltaCubesType(oDtb.MAPSnr0)
                                            oDtb.KLMdeltaJarrsDaily = New KLSdeltaJarrsType(oDtb.MAPSnr0)
                                            KLMClusteredDBsHistoryPurge()
                                        End If
                                        Dim resetEvent As New Threading.AutoResetEvent(False)
                                        ' Saved on the thread pool; nothing in this handler waits
                                        ' for the save.
                                        Threading.ThreadPool.QueueUserWorkItem(Sub(state) HistoryDaily.Save(), resetEvent)
                                    End If
                                End If
                            End If
                        End If

                    Next

#End Region

                End SyncLock

            Finally
                IAMWORKING = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Finds or creates the page entry for a 128 key in a delta set. The set is HereKLSdeltaCubes
    ''' when given, else the session's own KLSdeltaCubes when oStm.AntiCamera is set, else the
    ''' database's pending KLSdeltaCubes. oStm may be Nothing only when HereKLSdeltaCubes is given.
    ''' A new entry is built with (h_FLD_UB, True), and callers change the delta by writing into the
    ''' returned entry's arrays.
    ''' </summary>
    Public Function GetMyBitsAndValues(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByVal tp As TypedPairFast(Of Integer, Decimal), Optional ByVal HereKLSdeltaCubes As KLSdeltaCubesType = Nothing) As DeltaCubeBitsAndValuesType
        Dim ThisDeltaCubes As KLSdeltaCubesType
        If Not IsNothing(HereKLSdeltaCubes) Then
            ThisDeltaCubes = HereKLSdeltaCubes
        ElseIf oStm.AntiCamera Then
            ThisDeltaCubes = oStm.KLSdeltaCubes
        Else
            ThisDeltaCubes = oStm.oDtb.KLSdeltaCubes
        End If
        If Not ThisDeltaCubes.iDDv128.ContainsKey(oDDv.iDDv) Then
            ThisDeltaCubes.iDDv128.Add(oDDv.iDDv, New Dictionary(Of TypedPairFast(Of Integer, Decimal), DeltaCubeBitsAndValuesType))
        End If
        SyncLock oDDv.SLK_DDV_KLS
            If Not ThisDeltaCubes.iDDv128(oDDv.iDDv).ContainsKey(tp) Then
                ThisDeltaCubes.iDDv128(oDDv.iDDv)(tp) = New DeltaCubeBitsAndValuesType(oDDv.h_FLD_UB, True)
            End If
        End SyncLock
        Return ThisDeltaCubes.iDDv128(oDDv.iDDv)(tp)
    End Function

    ''' <summary>
    ''' Same lookup as the Decimal overload, for the 064 family.
    ''' </summary>
    Public Function GetMyBitsAndValues(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByVal tp As TypedPairFast(Of Integer, Double), Optional ByVal HereKLSdeltaCubes As KLSdeltaCubesType = Nothing) As DeltaCubeBitsAndValuesType
        Dim ThisDeltaCubes As KLSdeltaCubesType
        If Not IsNothing(HereKLSdeltaCubes) Then
            ThisDeltaCubes = HereKLSdeltaCubes
        ElseIf oStm.AntiCamera Then
            ThisDeltaCubes = oStm.KLSdeltaCubes
        Else
            ThisDeltaCubes = oStm.oDtb.KLSdeltaCubes
        End If
        If Not ThisDeltaCubes.iDDv064.ContainsKey(oDDv.iDDv) Then
            ThisDeltaCubes.iDDv064.Add(oDDv.iDDv, New Dictionary(Of TypedPairFast(Of Integer, Double), DeltaCubeBitsAndValuesType))
        End If
        SyncLock oDDv.SLK_DDV_KLS
            If Not ThisDeltaCubes.iDDv064(oDDv.iDDv).ContainsKey(tp) Then
                ThisDeltaCubes.iDDv064(oDDv.iDDv)(tp) = New DeltaCubeBitsAndValuesType(oDDv.h_FLD_UB, True)
            End If
        End SyncLock
        Return ThisDeltaCubes.iDDv064(oDDv.iDDv)(tp)
    End Function

    ''' <summary>
    ''' TEN overload. The per-DDv dictionary is created with the comparer of the DDv's map for its
    ''' EngineBit, so key arrays are compared by that comparer. For an EngineBit outside B11 to B14
    ''' nothing is created, and the lookup below throws KeyNotFoundException.
    ''' </summary>
    Public Function GetMyBitsAndValues(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByVal iMap0 As Short, ByVal arr3 As UInt32(), ByVal cptr As Integer, Optional ByVal HereKLSdeltaCubes As KLSdeltaCubesType = Nothing) As DeltaCubeBitsAndValuesType
        Dim ThisDeltaCubes As KLSdeltaCubesType
        If Not IsNothing(HereKLSdeltaCubes) Then
            ThisDeltaCubes = HereKLSdeltaCubes
        ElseIf oStm.AntiCamera Then
            ThisDeltaCubes = oStm.KLSdeltaCubes
        Else
            ThisDeltaCubes = oStm.oDtb.KLSdeltaCubes
        End If
        If Not ThisDeltaCubes.iDDvTEN(iMap0).ContainsKey(oDDv.iDDv) Then
            Select Case oDDv.EngineBit
                Case EngineBit.B11
                    ThisDeltaCubes.iDDvTEN(iMap0).Add(oDDv.iDDv, New Dictionary(Of UInt32(), Dictionary(Of Integer, DeltaCubeBitsAndValuesType))(oDDv.BAR5TEN.MAPSlist(iMap0).tmpDICeqJ1))
                Case EngineBit.B12
                    ThisDeltaCubes.iDDvTEN(iMap0).Add(oDDv.iDDv, New Dictionary(Of UInt32(), Dictionary(Of Integer, DeltaCubeBitsAndValuesType))(oDDv.BAR5TEN.MAPSlist(iMap0).tmpDICeqJ2))
                Case EngineBit.B13
                    ThisDeltaCubes.iDDvTEN(iMap0).Add(oDDv.iDDv, New Dictionary(Of UInt32(), Dictionary(Of Integer, DeltaCubeBitsAndValuesType))(oDDv.BAR5TEN.MAPSlist(iMap0).tmpDICeqJ3))
                Case EngineBit.B14
                    ThisDeltaCubes.iDDvTEN(iMap0).Add(oDDv.iDDv, New Dictionary(Of UInt32(), Dictionary(Of Integer, DeltaCubeBitsAndValuesType))(oDDv.BAR5TEN.MAPSlist(iMap0).tmpDICeqJ4))
            End Select
        End If
        SyncLock oDDv.SLK_DDV_KLS
            If Not ThisDeltaCubes.iDDvTEN(iMap0)(oDDv.iDDv).ContainsKey(arr3) Then
                ThisDeltaCubes.iDDvTEN(iMap0)(oDDv.iDDv)(arr3) = New Dictionary(Of Integer, DeltaCubeBitsAndValuesType)
            End If
            If Not ThisDeltaCubes.iDDvTEN(iMap0)(oDDv.iDDv)(arr3).ContainsKey(cptr) Then
                ThisDeltaCubes.iDDvTEN(iMap0)(oDDv.iDDv)(arr3)(cptr) = New DeltaCubeBitsAndValuesType(oDDv.h_FLD_UB, True)
            End If
        End SyncLock
        Return ThisDeltaCubes.iDDvTEN(iMap0)(oDDv.iDDv)(arr3)(cptr)
    End Function

    ''' <summary>
    ''' Applies one map's TEN delta for one cube. KLMupdateCubes runs one instance per map, in
    ''' turn, while it holds the cube's locks. CubeIdxs is the caller's MergeAutoAlignIdxs, so
    ''' anything added here reaches the caller.
    ''' </summary>
    Public NotInheritable Class KLM_UPDATE_CUBES_TEN_CLASS

        Private oStm As oStmType
        Private oDtb As oDtbType
        Private oDDv As DDvType
        Private iMap0 As Short
        Private HereKLSdeltaCubes As KLSdeltaCubesType
        Private DDvCountByIdx As Dictionary(Of Integer, Integer)
        Private CubeIdxs As HashSet(Of Integer)
        Private SaveBook As Boolean
        ''' <summary>
        ''' Starts from the caller's value and is read back through SelectionPerformed after Exec.
        ''' </summary>
        Private SelectPerformed As Boolean

        ''' <summary>
        ''' The ByRef flag is only read here; the caller gets the result back through
        ''' SelectionPerformed.
        ''' </summary>
        Public Sub New(ByVal _oStm As oStmType, ByVal _oDtb As oDtbType, ByVal _oDDv As DDvType, ByVal _iMap0 As Short,
                       ByVal _HereKLSdeltaCubes As KLSdeltaCubesType, ByVal _DDvCountByIdx As Dictionary(Of Integer, Integer),
                       ByVal _CubeIdxs As HashSet(Of Integer), ByVal _SaveBook As Boolean, ByRef _SelectPerformed As Boolean)
            oStm = _oStm
            oDtb = _oDtb
            oDDv = _oDDv
            iMap0 = _iMap0
            HereKLSdeltaCubes = _HereKLSdeltaCubes
            DDvCountByIdx = _DDvCountByIdx
            CubeIdxs = _CubeIdxs
            SaveBook = _SaveBook
            SelectPerformed = _SelectPerformed
        End Sub

        ''' <summary>
        ''' Whether the time selection for clearing has been built on the shared session.
        ''' </summary>
        Public Property SelectionPerformed As Boolean
            Get
                Return SelectPerformed
            End Get
            Set(value As Boolean)
                SelectPerformed = value
            End Set
        End Property

        ''' <summary>
        ''' Applies the TEN pages for one map of one DDv. The split check and reset marker work as
        ''' in KLMupdateCubes, except that a reset reinitialises only this map. Each key array is
        ''' then mapped to a page unit in tenDICS, and chapters are packed from set bits into an
        ''' array typed by oDDv.typ. The page is merged into the existing one or stored as new.
        ''' </summary>
        Public Sub Exec()

            Try
                With HereKLSdeltaCubes.iDDvTEN(iMap0)(oDDv.iDDv)
                    Dim TouchCubeIdxs As New HashSet(Of Integer)

                    ' Same split check as in KLMupdateCubes, but DDvCountByIdx now holds the
                    ' counts from all three families.
                    If oDtb.HDDv(oDDv.idx).Count > 1 AndAlso DDvCountByIdx(oDDv.idx) < oDtb.HDDv(oDDv.idx).Count Then
                        If IsNothing(oDtb.KLSdatareadingCubeIdxs) Then
                            CubeIdxs.Add(oDDv.idx)
                        Else
                            If Not oDtb.KLSdatareadingCubeIdxs.Contains(oDDv.idx) Then
                                CubeIdxs.Add(oDDv.idx)
                            End If
                        End If
                    End If

                    For Each A As UInt32() In .Keys
                        If A.Length = 0 Then
                            TouchCubeIdxs.Add(oDDv.idx)
                            For Each oDDv_Any As DDvType In oDtb.HDDv(oDDv.idx)
                                oDDv_Any.InitializeBAR5(oStm, True, CLST_VISIBLE_CommonTypes.IamMaster, True, False, iMap0, False)
                            Next
                            Exit For
                        End If
                    Next

                    ' Period clearing is skipped after a reset and on an empty cube.
                    If Not TouchCubeIdxs.Contains(oDDv.idx) AndAlso Not oDDv.IsEmpty Then
                        If Not IsNothing(HereKLSdeltaCubes.CubeIdxsToClear) AndAlso HereKLSdeltaCubes.CubeIdxsToClear.Contains(oDDv.idx) Then
                            If Not SelectPerformed Then
                                KLSupdateCubesClearPeriodsSelect(oStm, HereKLSdeltaCubes)
                                SelectPerformed = True
                            End If
                            KLSupdateCubesClearPeriods(oStm, oDDv, HereKLSdeltaCubes, iMap0)
                        End If
                    End If

                    ' The value array type follows oDDv.typ: Single for Alfanumeric, Double for
                    ' Floating and Percent, Int16 for Integer, String for Time and DateTime for
                    ' Datetime. A typ matched by no Case writes no pages.
                    Select Case oDDv.typ
                        Case DataTypeEnum.Alfanumeric
                            For Each A As UInt32() In .Keys
                                Dim ThisUnit As UInt32
                                Dim ThisPageExists As Boolean
                                ' Each key array maps to a page unit in tenDICS for this map.
                                If oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(A) Then
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Item(A)
                                    ThisPageExists = True
                                Else
                                    ' A new key array gets the next unit number, equal to the
                                    ' current count. Example: with 5 units registered, a new array
                                    ' becomes unit 5.
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Count
                                    oDDv.BAR5TEN.tenDICS(iMap0).Add(A, ThisUnit)
                                    ThisPageExists = False
                                End If
                                Dim oTen As BAR5TENpageTypeS
                                If ThisPageExists Then
                                    oTen = oDDv.BAR5TEN.PageGet_S(iMap0, ThisUnit)
                                End If

                                Dim TMP_page As New BAR5TENpageTypeS(oDDv.h_FLD_NR)
                                For Each cptr As Integer In .Item(A).Keys
                                    With .Item(A).Item(cptr)
                                        Dim myCount As Int32 = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then myCount += 1
                                        Next
                                        ' With no bits set, myCount stays -1, and an upper bound
                                        ' of -1 gives a zero-length array.
                                        Dim TMP_wrecX(myCount) As Single
                                        myCount = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then
                                                myCount += 1
                                                ' CType throws when a value cannot become Single,
                                                ' and the exception leaves Exec through the Catch.
                                                TMP_wrecX(myCount) = CType(.wrecX(idx), Single)
                                            End If
                                        Next
                                        Dim TMP_cpage As New BAR5TENchapterTypeS(.Bits, TMP_wrecX)
                                        TMP_page.cptr.Add(cptr, TMP_cpage)
                                    End With
                                Next
                                If ThisPageExists Then
                                    ' An existing page merges the new chapters through
                                    ' MergeUpdateHBMP; a new unit gets the built page.
                                    oTen.MergeUpdateHBMP(TMP_page)
                                Else
                                    oDDv.BAR5TEN.PageSet_S(iMap0, ThisUnit, TMP_page)
                                End If
                            Next

                        Case DataTypeEnum.Floating, DataTypeEnum.Percent
                            For Each A As UInt32() In .Keys
                                Dim ThisUnit As UInt32
                                Dim ThisPageExists As Boolean
                                If oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(A) Then
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Item(A)
                                    ThisPageExists = True
                                Else
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Count
                                    oDDv.BAR5TEN.tenDICS(iMap0).Add(A, ThisUnit)
                                    ThisPageExists = False
                                End If
                                Dim oTen As BAR5TENpageTypeD
                                If ThisPageExists Then
                                    oTen = oDDv.BAR5TEN.PageGet_D(iMap0, ThisUnit)
                                End If

                                Dim TMP_page As New BAR5TENpageTypeD(oDDv.h_FLD_NR)
                                For Each cptr As Integer In .Item(A).Keys
                                    With .Item(A).Item(cptr)
                                        Dim myCount As Int32 = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then myCount += 1
                                        Next
                                        Dim TMP_wrecX(myCount) As Double
                                        myCount = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then
                                                myCount += 1
                                                TMP_wrecX(myCount) = CType(.wrecX(idx), Double)
                                            End If
                                        Next
                                        Dim TMP_cpage As New BAR5TENchapterTypeD(.Bits, TMP_wrecX)
                                        TMP_page.cptr.Add(cptr, TMP_cpage)
                                    End With
                                Next
                                If ThisPageExists Then
                                    oTen.MergeUpdateHBMP(TMP_page)
                                Else
                                    oDDv.BAR5TEN.PageSet_D(iMap0, ThisUnit, TMP_page)
                                End If
                            Next

                        Case DataTypeEnum.Integer
                            For Each A As UInt32() In .Keys
                                Dim ThisUnit As UInt32
                                Dim ThisPageExists As Boolean
                                If oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(A) Then
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Item(A)
                                    ThisPageExists = True
                                Else
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Count
                                    oDDv.BAR5TEN.tenDICS(iMap0).Add(A, ThisUnit)
                                    ThisPageExists = False
                                End If
                                Dim oTen As BAR5TENpageTypeI
                                If ThisPageExists Then
                                    oTen = oDDv.BAR5TEN.PageGet_I(iMap0, ThisUnit)
                                End If

                                Dim TMP_page As New BAR5TENpageTypeI(oDDv.h_FLD_NR)
                                For Each cptr As Integer In .Item(A).Keys
                                    With .Item(A).Item(cptr)
                                        Dim myCount As Int32 = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then myCount += 1
                                        Next
                                        Dim TMP_wrecX(myCount) As Int16
                                        myCount = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then
                                                myCount += 1
                                                ' CType to Int16 throws OverflowException for a
                                                ' value outside -32,768 .. 32,767.
                                                TMP_wrecX(myCount) = CType(.wrecX(idx), Int16)
                                            End If
                                        Next
                                        Dim TMP_cpage As New BAR5TENchapterTypeI(.Bits, TMP_wrecX)
                                        TMP_page.cptr.Add(cptr, TMP_cpage)
                                    End With
                                Next
                                If ThisPageExists Then
                                    oTen.MergeUpdateHBMP(TMP_page)
                                Else
                                    oDDv.BAR5TEN.PageSet_I(iMap0, ThisUnit, TMP_page)
                                End If
                            Next

                        Case DataTypeEnum.Time
                            For Each A As UInt32() In .Keys
                                Dim ThisUnit As UInt32
                                Dim ThisPageExists As Boolean
                                If oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(A) Then
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Item(A)
                                    ThisPageExists = True
                                Else
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Count
                                    oDDv.BAR5TEN.tenDICS(iMap0).Add(A, ThisUnit)
                                    ThisPageExists = False
                                End If
                                Dim oTen As BAR5TENpageTypeT1
                                If ThisPageExists Then
                                    oTen = oDDv.BAR5TEN.PageGet_T1(iMap0, ThisUnit)
                                End If

                                Dim TMP_page As New BAR5TENpageTypeT1(oDDv.h_FLD_NR)
                                For Each cptr As Integer In .Item(A).Keys
                                    With .Item(A).Item(cptr)
                                        Dim myCount As Int32 = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then myCount += 1
                                        Next
                                        Dim TMP_wrecX(myCount) As String
                                        myCount = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then
                                                myCount += 1
                                                TMP_wrecX(myCount) = CType(.wrecX(idx), String)
                                            End If
                                        Next
                                        Dim TMP_cpage As New BAR5TENchapterTypeT1(.Bits, TMP_wrecX)
                                        TMP_page.cptr.Add(cptr, TMP_cpage)
                                    End With
                                Next
                                If ThisPageExists Then
                                    oTen.MergeUpdateHBMP(TMP_page)
                                Else
                                    oDDv.BAR5TEN.PageSet_T1(iMap0, ThisUnit, TMP_page)
                                End If
                            Next

                        Case DataTypeEnum.Datetime
                            For Each A As UInt32() In .Keys
                                Dim ThisUnit As UInt32
                                Dim ThisPageExists As Boolean
                                If oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(A) Then
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Item(A)
                                    ThisPageExists = True
                                Else
                                    ThisUnit = oDDv.BAR5TEN.tenDICS(iMap0).Count
                                    oDDv.BAR5TEN.tenDICS(iMap0).Add(A, ThisUnit)
                                    ThisPageExists = False
                                End If
                                Dim oTen As BAR5TENpageTypeG
                                If ThisPageExists Then
                                    oTen = oDDv.BAR5TEN.PageGet_G(iMap0, ThisUnit)
                                End If

                                Dim TMP_page As New BAR5TENpageTypeG(oDDv.h_FLD_NR)
                                For Each cptr As Integer In .Item(A).Keys
                                    With .Item(A).Item(cptr)
                                        Dim myCount As Int32 = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then myCount += 1
                                        Next
                                        Dim TMP_wrecX(myCount) As DateTime
                                        myCount = -1
                                        For idx As Int16 = 0 To oDDv.h_FLD_UB
                                            If .Bits(idx) = True Then
                                                myCount += 1
                                                TMP_wrecX(myCount) = CType(.wrecX(idx), DateTime)
                                            End If
                                        Next
                                        Dim TMP_cpage As New BAR5TENchapterTypeG(.Bits, TMP_wrecX)
                                        TMP_page.cptr.Add(cptr, TMP_cpage)
                                    End With
                                Next
                                If ThisPageExists Then
                                    oTen.MergeUpdateHBMP(TMP_page)
                                Else
                                    oDDv.BAR5TEN.PageSet_G(iMap0, ThisUnit, TMP_page)
                                End If
                            Next

                    End Select
                    ' The book is saved once per map, after all pages of that map are written.
                    If SaveBook Then
                        oDDv.BAR5saveBook(oStm, False, False)
                    End If
                End With
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

    End Class

#End Region

#Region "DataStructs"

#Region "KLS_ErrLog"
    ''' <summary>
    ''' Counts cluster errors and keeps the details of the last one; each LogUpdate also appends a
    ''' record to a log file per month and slave name.
    ''' </summary>
    Public Class KLS_ErrLogType

        Public ErrorsNr As Long
        Public LastDbName As String
        Public LastErrorMessage As String
        Public LastDate As Date
        Public LastSlaveName As String
        Public LastErrEvent As EventType

        Enum EventType
            SlaveUpload
            MasterDownload
            AntDownload
        End Enum

        Sub New()
            ErrorsNr = 0
            LastDbName = String.Empty
            LastErrorMessage = String.Empty
            LastDate = Date.MinValue
        End Sub

        ''' <summary>
        ''' Updates the counters and last-error fields before writing, so they change even when the
        ''' file write fails.
        ''' </summary>
        Sub LogUpdate(ByVal ThisEvent As EventType, ByVal ex As Exception, ByVal ThisDbNam As String, ByVal ThisSlaveName As String)
            ErrorsNr += 1
            LastErrEvent = ThisEvent
            LastErrorMessage = ex.Message
            LastDate = Now
            LastDbName = ThisDbNam
            LastSlaveName = ThisSlaveName

            Try
                Dim s0 As String = String.Empty
                s0 &= "ErrorNr:" & vbTab & ErrorsNr.ToString & vbCrLf
                s0 &= "SlaveName:" & vbTab & LastSlaveName & vbCrLf
                s0 &= "DtbName:" & vbTab & LastDbName & vbCrLf
                s0 &= "ErrType:" & vbTab & LastErrEvent.ToString & vbCrLf
                s0 &= "ErrorMessage:" & vbTab & LastErrorMessage & vbCrLf
                s0 &= "ErrorDate:" & vbTab & LastDate.ToString & vbCrLf
                ' The file name is built from the year and month and from the slave name passed
                ' in, cleaned by FileNameGetValidChars. A failure to log is swallowed.
                BoardAsyncLogger.Log(pathBASE & "\Dataset\Log\ClusterError_" & Format(Now, "yyyyMM") & "_" & FileNameGetValidChars(ThisSlaveName) & ".log", s0, False)
            Catch inex As Exception
            End Try
        End Sub
    End Class
#End Region

#Region "DataEntryBuffers"

    Public Enum KLSprofileModeEnum
        Normal
        Exploring
        Selecting
        Activated
    End Enum

#End Region

#Region "ServiceHost"
    ''' <summary>
    ''' The cluster contract this server serves, master and slave alike, at BasePort + 5: the
    ''' master takes the slaves' calls there, a slave the master's pushes.
    ''' </summary>
    Public KLX_ServiceHost As ServiceModel.ServiceHost

    ''' <summary>
    ''' Hosts the cluster receiver on net.tcp at localhost, port BasePort + 5, with a streamed
    ''' binding and exception marshalling. Open throws when the port is already in use.
    ''' </summary>
    Public Sub KLX_ServiceHostOpen()
        KLX_ServiceHost = New ServiceModel.ServiceHost(GetType(WCF_ImplementsReceiver.BoardClusterService))
        KLX_ServiceHost.AddServiceEndpoint(GetType(WCF_ServiceInterface.IBoardClusterService), BindingFactory.CreateClientBinding(ServiceModel.TransferMode.Streamed, Security.BindingSecurityMode.Default, 10),
                                           "net.tcp://localhost:" & (ServerSettings.Default.BasePort + 5) & "/BoardClusterService")
        KLX_ServiceHost.Description.Behaviors.Add(New WcfExceptionManagement.ExceptionMarshallingBehavior())
        KLX_ServiceHost.Open()
    End Sub
#End Region

#Region "KLS_HereIam"
    ''' <summary>
    ''' Announces this slave to the master with its slave data and its clustered databases. A new
    ''' proxy is created on each call.
    ''' </summary>
    Public Function KLS_HereIam() As WCF_ServiceObjectTypes.KLS_HereIamResponse

        Dim wsHttp As New WCF_ImplementsSender.RemoteClusterService(CLST_VISIBLE_CommonTypes.iSlaveData.MasterAddress,
                                                  ServerSettings.Default.BasePort + 5)


        Dim KLS_HereIamRequest As New WCF_ServiceObjectTypes.KLS_HereIamRequest
        KLS_HereIamRequest.SlaveData = CLST_VISIBLE_CommonTypes.iSlaveData
        KLS_HereIamRequest.ClusteredDBs = CLST_VISIBLE_CommonTypes.SlaveParams.ClusteredDBs

        Return wsHttp.KLS_HereIam(KLS_HereIamRequest)

    End Function

#End Region

#Region "KLS_GetNewEntitySidx"
    ''' <summary>
    ''' Asks the master for the Sidx of an entity code, sending this slave's name along; the answer
    ''' comes back in the response.
    ''' </summary>
    Public Function KLS_GetNewEntitySidx(ByVal DbNam As String, ByVal iDDe As Short, ByVal Code As String, ByVal Desc As String, ByVal IsDataReader As Boolean) As WCF_ServiceObjectTypes.KLS_GetNewEntitySidxResponse

        Dim wsHttp As New WCF_ImplementsSender.RemoteClusterService(CLST_VISIBLE_CommonTypes.iSlaveData.MasterAddress,
                                                  ServerSettings.Default.BasePort + 5)


        Dim req As New WCF_ServiceObjectTypes.KLS_GetNewEntitySidxRequest
        req.DbNam = DbNam
        req.iDDe = iDDe
        req.Code = Code
        req.Desc = Desc
        req.IsDataReader = IsDataReader
        req.SlaveName = CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName

        Return wsHttp.KLS_GetNewEntitySidx(req)

    End Function

#End Region

#End Region

#Region "KLS_GetNewCnjIdx"
    ''' <summary>
    ''' Asks the master for the index of a hashed key in one map of an index table; a new proxy is
    ''' created on each call.
    ''' </summary>
    Public Function KLS_GetNewCnjIdx(ByVal DbNam As String, ByVal iDDj As Short, ByVal HshJ_ULong As ULong, ByVal IsDataEntryPhisical As Boolean, ByVal iMap0 As Int16) As WCF_ServiceObjectTypes.KLS_GetNewJarrIdxResponse

        Dim wsHttp As New WCF_ImplementsSender.RemoteClusterService(CLST_VISIBLE_CommonTypes.iSlaveData.MasterAddress,
                                                  ServerSettings.Default.BasePort + 5)


        Dim req As New WCF_ServiceObjectTypes.KLS_GetNewJarrIdxRequest
        req.DbNam = DbNam
        req.iDDj = iDDj
        req.iMap0 = iMap0
        req.HshJ_ULong = HshJ_ULong
        req.IsDataEntryPhisical = IsDataEntryPhisical

        Return wsHttp.KLS_GetNewJarrIdx(req)

    End Function
#End Region

#Region "KLS_SetNewCnjIdx"
    ''' <summary>
    ''' Sends one index table's current maximum and its entries in all three families to the master,
    ''' with this slave's name.
    ''' </summary>
    Public Function KLS_SetNewCnjIdx(ByVal DbNam As String, ByVal iDDj As Short, ByVal SlaveCurIdxMax As Integer, ByVal Jarr128 As Dictionary(Of Decimal, Integer), ByVal Jarr064 As Dictionary(Of Double, Integer), ByVal JarrTEN() As Dictionary(Of ULong, Integer)) As WCF_ServiceObjectTypes.KLS_SetNewJarrIdxResponse

        Dim wsHttp As New WCF_ImplementsSender.RemoteClusterService(CLST_VISIBLE_CommonTypes.iSlaveData.MasterAddress,
                                                  ServerSettings.Default.BasePort + 5)


        Dim req As New WCF_ServiceObjectTypes.KLS_SetNewJarrIdxRequest
        req.DbNam = DbNam
        req.SlaveName = CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName
        req.iDDj = iDDj
        req.IdxMax = SlaveCurIdxMax
        req.Jarr128 = Jarr128
        req.Jarr064 = Jarr064
        req.JarrTEN = JarrTEN

        Return wsHttp.KLS_SetNewJarrIdx(req)

    End Function
#End Region

#End Region

End Module
