' Opens, loads, closes and time-initialises databases held in the shared DTBs dictionary, and
' coordinates how concurrent sessions use them. BDB_Add and BDB_Load resolve the paths, then
' BDB_Open checks the file through BDB_OpenChkFile, reads the header, runs the security check,
' loads the dictionary and builds entities via BDB_SessionOpenENT and DD_Open, and finally reads
' per-database trace options. Failed file or version checks end in BDB_Close, which resets the
' session's database fields. BDB_SessionOpen_Lock coordinates sessions on one loaded database
' through its exclusive-holder fields, a users queue and two counters, polling in 250 ms steps up
' to a configured limit.
Option Compare Text
Option Strict Off
Option Explicit On

Imports BoardSharedLogics.CLib
Imports BoardSharedStructures
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports TYPES_DB

Partial Public Module BEng_DB

    ''' <summary>
    ''' Success is signalled by returning normally and failure by a BoardServerException; the
    ''' Boolean result is never assigned. Each wait loop below sleeps 250 ms per pass for up to
    ''' WriteTimeout passes, so a WriteTimeout of 40 allows about 10 seconds per wait. Before every
    ''' timeout throw, the caller is removed from LK_UsersQueue so that it does not block others.
    ''' </summary>
    Public Function BDB_SessionOpen_Lock(ByVal oStm As oStmType, ByVal DbNam As String, ByVal IsCapsuling As Boolean, Optional ByVal HereDbMode As DbModeEnum = DbModeEnum.READ_ONLY) As Boolean

        Dim resetele As Boolean
        Dim inQueue As Boolean
        Dim i As Integer
        Dim NowT As Date
        Dim waittime As Integer
        waittime = ServerSettings.Default.WriteTimeout

        ' The first step handles an existing exclusive holder. OADate differences are in days, so
        ' 0.0208333 is 1/48 of a day, or 30 minutes. A holder idle longer than that is dropped. If
        ' the holder is this same user, an EXCLUSIVE request keeps the lock but clears
        ' persistency, and any other mode releases the lock unless it was marked persistent. A
        ' different user must wait for release.
        If Not IsNothing(DTBs(DbNam).LK_ExclusiveUser) Then
            NowT = Now
            If (NowT.ToOADate - DTBs(DbNam).LK_ExclusiveLastActivityTime.ToOADate) > 0.020833333333333332 Then
                DTBs(DbNam).LK_ExclusiveUser = Nothing
                DTBs(DbNam).LK_ExclusivePersistency = False
            ElseIf DTBs(DbNam).LK_ExclusiveUser Is oStm.oUsr Then
                If HereDbMode = DbModeEnum.EXCLUSIVE Then
                    DTBs(DbNam).LK_ExclusivePersistency = False
                Else
                    If DTBs(DbNam).LK_ExclusivePersistency = False Then
                        DTBs(DbNam).LK_ExclusiveUser = Nothing
                        DTBs(DbNam).LK_ExclusivePersistency = False
                    Else
                    End If
                End If
            Else
                ' This waits for another user's exclusive lock to be released. The ElapsedCode
                ' columns 5 to 10 each count the sleeps of one particular wait loop.
                For i = 1 To waittime
                    If IsNothing(DTBs(DbNam).LK_ExclusiveUser) Then Exit For
                    Threading.Thread.Sleep(250)
                    ElapsedCode(0, 5) += 1
                Next
                If Not IsNothing(DTBs(DbNam).LK_ExclusiveUser) Then
                    If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
                    Throw New BoardServerException(CType(4007, BoardErrorCodes))
                End If
            End If
        End If

        ' READ_ONLY returns at once without joining the queue or touching any counter. DATA_ENTRY
        ' and DATA_FLOW first wait until no DD-resettable session is active. They then bump
        ' NotQueuedUsersNR, which makes later DD_RESETTABLE and exclusive requests wait for them.
        Select Case HereDbMode
            Case DbModeEnum.READ_ONLY
                oStm.ThreadQueued = True
                Exit Function
            Case DbModeEnum.DATA_ENTRY, DbModeEnum.DATA_FLOW
                oStm.ThreadQueued = False
                resetele = True
                For i = 1 To waittime
                    ' Exit For inside SyncLock still releases the lock, so leaving early does not
                    ' leave SLK_RESETTABLE_NR held.
                    SyncLock (DTBs(DbNam).SLK_RESETTABLE_NR)
                        If DTBs(DbNam).DDresettableNR <= 0 Then
                            resetele = False
                            Exit For
                        End If
                    End SyncLock

                    Threading.Thread.Sleep(250)
                    ElapsedCode(0, 6) += 1
                Next
                If resetele Then
                    If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
                    Throw New BoardServerException(BoardErrorCodes.GENERIC_TIMEOUT)
                End If
                SyncLock (DTBs(DbNam).SLK_NOTQUEUEDUSER_NR)
                    DTBs(DbNam).NotQueuedUsersNR += 1
                End SyncLock
                Exit Function
        End Select

        ' The remaining modes, EXCLUSIVE, READ_WRITE_FAST, READ_WRITE_SLOW and DD_RESETTABLE, run
        ' under SLK_DB, so only one such request at a time can change the queue or the exclusive
        ' holder here.
        SyncLock (DTBs(DbNam).SLK_DB)
            Try
                ' If the caller is already at the head of the queue, it waits until the queue
                ' empties or the head changes, and then drops its old entry below before queueing
                ' again.
                If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) AndAlso DTBs(DbNam).LK_UsersQueue(0) Is oStm.oUsr Then
                    resetele = True
                    For i = 1 To waittime
                        If DTBs(DbNam).LK_UsersQueue.Count = 0 OrElse Not (DTBs(DbNam).LK_UsersQueue(0) Is oStm.oUsr) Then
                            resetele = False
                            Exit For
                        End If

                        Threading.Thread.Sleep(250)
                        ElapsedCode(0, 7) += 1
                    Next
                    If resetele Then
                        If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
                        Throw New BoardServerException(BoardErrorCodes.GENERIC_TIMEOUT)
                    End If
                End If

                If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then
                    DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
                    oStm.ThreadQueued = False
                End If

                ' An exclusive request takes the lock only when the queue is empty. With
                ' DbExclusiveOnEmptyQueues set, it also needs both the DD-resettable and
                ' not-queued counters to be zero; otherwise an empty queue alone is enough.
                If IsNothing(DTBs(DbNam).LK_ExclusiveUser) Then
                    DTBs(DbNam).LK_ExclusivePersistency = False
                    If HereDbMode = DbModeEnum.EXCLUSIVE Then
                        resetele = True
                        For i = 1 To waittime
                            If DTBs(DbNam).LK_UsersQueue.Count = 0 Then
                                If Not DB10params.DbExclusiveOnEmptyQueues OrElse (DTBs(DbNam).DDresettableNR <= 0 AndAlso DTBs(DbNam).NotQueuedUsersNR <= 0) Then
                                    resetele = False
                                    Exit For
                                End If
                            End If

                            Threading.Thread.Sleep(250)
                            ElapsedCode(0, 8) += 1
                        Next
                        If resetele Then
                            If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
                            Throw New BoardServerException(BoardErrorCodes.GENERIC_TIMEOUT)
                        End If

                        DTBs(DbNam).LK_ExclusiveUser = oStm.oUsr
                        DTBs(DbNam).LK_ExclusivePersistency = False
                    End If
                End If

                ' Refreshing the activity time on every call by the holder keeps the 30-minute
                ' staleness check at the top from dropping an active exclusive lock.
                If Not IsNothing(DTBs(DbNam).LK_ExclusiveUser) AndAlso DTBs(DbNam).LK_ExclusiveUser Is oStm.oUsr Then
                    DTBs(DbNam).LK_ExclusiveLastActivityTime = Now
                End If

                inQueue = False

                ' Only the read-write and DD_RESETTABLE modes join LK_UsersQueue, and a user is
                ' added at most once. The DDresettable flag recorded here decides the counter
                ' handling that follows.
                Select Case HereDbMode
                    Case DbModeEnum.READ_WRITE_FAST, DbModeEnum.READ_WRITE_SLOW, DbModeEnum.DD_RESETTABLE
                        If Not DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then
                            DTBs(DbNam).LK_UsersQueue.Add(oStm.oUsr)
                            oStm.ThreadQueued = True
                            oStm.DDresettable = (HereDbMode = DbModeEnum.DD_RESETTABLE)
                        End If
                        inQueue = True

                    Case DbModeEnum.EXCLUSIVE ' not need to push in Queue
                        oStm.ThreadQueued = True

                    Case DbModeEnum.READ_ONLY ' not need to push in Queue
                    Case DbModeEnum.DATA_ENTRY ' not need to push in Queue
                    Case DbModeEnum.DATA_FLOW ' not need to push in Queue

                End Select

                ' A DD_RESETTABLE request increments DDresettableNR before waiting, which stops
                ' new DATA_ENTRY and DATA_FLOW sessions from starting. It then waits for the
                ' sessions already counted in NotQueuedUsersNR to drain. On timeout the increment
                ' is undone.
                If inQueue Then 'only READ_WRITE_FAST,READ_WRITE_SLOW,DD_RESETTABLE
                    If oStm.DDresettable Then
                        SyncLock (DTBs(DbNam).SLK_RESETTABLE_NR)
                            DTBs(DbNam).DDresettableNR += 1
                        End SyncLock
                        resetele = True
                        For i = 1 To waittime
                            SyncLock (DTBs(DbNam).SLK_NOTQUEUEDUSER_NR)
                                If DTBs(DbNam).NotQueuedUsersNR <= 0 Then
                                    resetele = False
                                    Exit For
                                End If
                            End SyncLock

                            Threading.Thread.Sleep(250)
                            ElapsedCode(0, 9) += 1
                        Next
                        If resetele Then
                            SyncLock (DTBs(DbNam).SLK_RESETTABLE_NR)
                                DTBs(DbNam).DDresettableNR -= 1
                            End SyncLock
                            If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
                            Throw New BoardServerException(BoardErrorCodes.GENERIC_TIMEOUT)
                        End If
                    End If

                    ' This waits until the caller reaches the head of the queue. On success the
                    ' caller stays queued at the head, and any DDresettableNR increment is kept.
                    For i = 1 To waittime
                        If DTBs(DbNam).LK_UsersQueue(0) Is oStm.oUsr Then
                            inQueue = False
                            Exit For
                        End If

                        Threading.Thread.Sleep(250)
                        ElapsedCode(0, 10) += 1
                    Next
                End If

                ' If the caller never reached the head, all state added in this call is reverted:
                ' the queue entry, ThreadQueued and the resettable count.
                If inQueue Then 'only READ_WRITE_FAST,READ_WRITE_SLOW,DD_RESETTABLE
                    DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
                    oStm.ThreadQueued = False
                    SyncLock (DTBs(DbNam).SLK_RESETTABLE_NR)
                        If oStm.DDresettable Then DTBs(DbNam).DDresettableNR -= 1
                    End SyncLock
                    If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
                    Throw New BoardServerException(BoardErrorCodes.GENERIC_TIMEOUT)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End SyncLock

    End Function

    ''' <summary>
    ''' Each per-entity array gets slots 0 to DDeNr, but only slots 1 to DDeNr receive a
    ''' clsSessionENT, built with its own entity index. Index 0 stays empty, and DDeNr must already
    ''' be loaded before this is called.
    ''' </summary>
    Public Sub BDB_SessionOpenENT(ByVal oStm As oStmType)

        ReDim oStm.SessionDTB.oEnt(oStm.oDtb.DDeNr)
        ReDim oStm.SessionDTB.DDeInstat(oStm.oDtb.DDeNr)
        ReDim oStm.SessionDTB.DDeSingIdx(oStm.oDtb.DDeNr)
        ReDim oStm.SessionDTB.DDeSingEst(oStm.oDtb.DDeNr)

        ReDim oStm.SessionDTB.EntsInstat(oStm.oDtb.DDeNr)

        For i As Int16 = 1 To oStm.oDtb.DDeNr
            oStm.SessionDTB.oEnt(i) = New clsSessionENT(i)
        Next i

    End Sub

    ''' <summary>
    ''' Appends one relation to DDr by growing the array one slot at a time with its contents
    ''' preserved, so relations occupy indexes 1 to DDrNr.
    ''' </summary>
    Private Sub DTBdd_TIMEsubRel(ByVal oStm As oStmType, ByRef wless As Integer, ByRef wmore As Integer, ByRef wOffs As Int16)
        oStm.oDtb.DDrNr += 1
        ReDim Preserve oStm.oDtb.DDr(oStm.oDtb.DDrNr)
        With oStm.oDtb.DDr(oStm.oDtb.DDrNr)
            .idxl = wless
            .idxm = wmore
            .offs = wOffs
        End With
    End Sub

    ''' <summary>
    ''' Fills the entity at index xprd with the given name, est and sizes, and makes it visible to
    ''' users. Because xwde is ByRef, the caller's variable is also overwritten with 32.
    ''' </summary>
    Private Sub DTBdd_TIMEsubTime(ByVal oStm As oStmType, ByRef xnam As String, ByRef xest As String, ByRef xwco As Int16, ByRef xwde As Int16, ByRef xdmx As Integer, ByRef xprd As Int16)

        xwde = 32

        With oStm.oDtb.DDe(xprd)
            .idx = xprd
            .nam = xnam
            .est = xest
            .wco = xwco
            .wde = xwde
            .dmx = xdmx

            .AllowUserView = 1
        End With

    End Sub


    ''' <summary>
    ''' On Error Resume Next lets every reset step run even if closing the dictionary or the XML
    ''' fails. The session's path, name and count fields end up empty or zero, and the working
    ''' directory returns to pathBASE.
    ''' </summary>
    Public Sub BDB_Close(ByVal oStm As oStmType)
        'CloseDB

        On Error Resume Next

        Call DD_Close(oStm, False, True)

        Call oStm.oDtb.BeXmlDDClose(True)

        FileClose()

        oStm.oDtb.pathDbName = String.Empty
        oStm.oDtb.pathDbNam = String.Empty
        oStm.oDtb.DbNam = String.Empty
        oStm.oDtb.pathDTB = String.Empty
        oStm.oDtb.DDeNr = 0
        oStm.oDtb.DDjNr = 0
        oStm.oDtb.DDrNr = 0
        oStm.oDtb.DDvNr = 0
        oStm.oDtb.pathDTBlast = String.Empty
        oStm.oDtb.AsyFY = 0

        ChDir(pathBASE)

    End Sub

    ''' <summary>
    ''' Does nothing when no database name is set. Any runtime error, including the read-only
    ''' exception thrown below, goes to LOG_TRAP, which sets DtbStr and closes the database rather
    ''' than passing the error to the caller.
    ''' </summary>
    Public Sub BDB_TimeSet(ByVal oStm As oStmType, ByVal NewTime As DtbTimePropertiesClass, ByVal DtbCreate As Boolean)

        On Error GoTo LOG_TRAP

        If oStm.oDtb.DbNam = String.Empty Then
            Exit Sub
        End If

        ' The first delete runs under Resume Next because the folder may not exist yet. Once the
        ' folders exist, the second pass deletes the files again with errors trapped.
        If DtbCreate Then
            On Error Resume Next

            FileKill(oStm.oDtb.pathDbNam & "*.*")
            MkFolder(oStm.oDtb.pathDTB, False)
            MkFolder(oStm.oDtb.pathDTB & "\Vectors", False)

            On Error GoTo LOG_TRAP

            FileKill(oStm.oDtb.pathDbNam & "*.*")
            FileKill(oStm.oDtb.pathDbNam & "Vectors\*.*")

        End If

        If FileExists(oStm.oDtb.pathDbName) Then
            Dim finfo As New IO.FileInfo(oStm.oDtb.pathDbName)
            If finfo.IsReadOnly Then
                Throw New BoardServerException(BoardErrorCodes.SERVER_DATABASE_READONLY)
                Exit Sub
            End If
        End If

        ' Creation follows a fixed order: the time dictionary is built, the dictionary is created
        ' and reloaded, and the session entity arrays are sized from the loaded DDeNr before
        ' DD_Open uses them. ExFrmTime runs whether or not the database was just created.
        If DtbCreate Then

            DTBdd_TIME(oStm)

            BeDD_Create(oStm, NewTime)

            BeDD_Load(oStm, True, Nothing)

            BDB_SessionOpenENT(oStm)

            Call DD_Open(oStm, False, False, False)

        End If

        ExFrmTime(oStm, DtbCreate, NewTime)

        Exit Sub

LOG_TRAP:

        If Err.Number > 0 Then DtbStr = "KOPermission Denied"

        Resume LOG_EXIT

LOG_EXIT:

        Call BDB_Close(oStm)

    End Sub

    ''' <summary>
    ''' Returns True only when the full load reaches its end. When the file check or version check
    ''' fails, the function closes the database, clears DbNam and records a code in dummy. Security
    ''' failures throw instead.
    ''' </summary>
    Private Function BDB_Open(ByVal oStm As oStmType) As Boolean
        Dim bl As Boolean
        Dim SctData As New oSctType

        oStm.oDtb.AsyFY = 0
        oStm.oDtb.DTBcorrupted = False

        If oStm.oDtb.DbNam = String.Empty Then Exit Function
        If Len(Trim$(oStm.oDtb.pathDbName)) = 0 Then Exit Function

        bl = BDB_OpenChkFile(oStm)

        If Not bl Then
            Call BDB_Close(oStm)

            oStm.oDtb.DbNam = String.Empty
            oStm.dummy = 9141
        Else
            MemoryStatusLog(oStm, "BDB_Open", 0)

            ProgressGeneric(oStm, 1, "Loading DB <" & oStm.oDtb.DbNam & ">")
            oStm.oDtb.BeDDheaderDeserialize()

            oStm.oDtb.h_FLD_NR = oStm.oDtb.BeXmlHDR.h_FLD_NR
            oStm.oDtb.h_FLD_NR_DAY = oStm.oDtb.BeXmlHDR.h_FLD_NR_DAY
            oStm.oDtb.MAPSnr = oStm.oDtb.BeXmlHDR.MAPSnr
            ' A configured map count of zero or less defaults to 8, and a header count of 0 takes
            ' the configured value. A differing header count is replaced and saved only when no
            ' Map00000 folder exists yet, so a database that already has map folders keeps its
            ' stored count. MAPSnr0 is the last zero-based map index.
            If DB10params.MAPS.MAPS_NR <= 0 Then DB10params.MAPS.MAPS_NR = 8
            If oStm.oDtb.MAPSnr = 0 Then oStm.oDtb.MAPSnr = DB10params.MAPS.MAPS_NR
            If oStm.oDtb.MAPSnr <> DB10params.MAPS.MAPS_NR Then
                If Not System.IO.Directory.Exists(oStm.oDtb.pathDbNam & "Map" & 0.ToString("00000")) Then
                    oStm.oDtb.BeXmlHDR.MAPSnr = DB10params.MAPS.MAPS_NR
                    oStm.oDtb.MAPSnr = oStm.oDtb.BeXmlHDR.MAPSnr
                    oStm.oDtb.BeDDheaderSerialize()
                End If
            End If
            oStm.oDtb.MAPSnr0 = oStm.oDtb.MAPSnr - 1

            Call oStm.oDtb.Initialize(oStm, True)

            oStm.oDtb.BeXmlRulesDeserialize()

            oStm.oDtb.BeXmlForecastDeserialize()

            ' se il db è precedente alla sesta vers s.isp.allora non ha i dati occorrenti al security
            If oStm.oDtb.BeXmlHDR.DtbLastVer \ 100 < 7 Then

                Call BDB_Close(oStm)

                oStm.oDtb.DbNam = String.Empty
                oStm.dummy = 9142

            Else
                SecurityCheckMain(oStm.oDtb, SctData, oStm.oDtb.BeXmlHDR.SCTdate)

                ' A negative SctPassOn always fails. A positive one fails unless the session is
                ' capsuling or the profile's PassDbLevel is at least 2, and in that case SctPassOn
                ' is forced to -1.
                If oStm.oDtb.SctPassOn < 0 Then
                    oStm.dummy = 9147
                    Throw New BoardSecurityException(BoardErrorCodes.CLIENT_PASSWORD_CHECK_FAILED)
                ElseIf oStm.oDtb.SctPassOn > 0 And oStm.SessionDTB.Capsuling = False And SctData.PassDbLevel < 2 Then
                    oStm.dummy = 9148
                    oStm.oDtb.SctPassOn = -1
                    Throw New BoardSecurityException(BoardErrorCodes.CLIENT_PASSWORD_CHECK_FAILED)
                End If

                bl = oStm.oDtb.BeXmlHDR.DtbLastUpdate < 6

                BeDD_Load(oStm, True, Nothing)

                ' When DtbLastUpdate is below 6, loading stops right after BeDD_Load. The
                ' function's result is never set on that path, so the caller gets False.
                If bl Then
                    Exit Function
                End If

                MemoryStatusLog(oStm, "BeDD_Load", 1)

                Call BDB_SessionOpenENT(oStm)

                ' EntCutOff from the header replaces the default, and a header value of 0 falls
                ' back to 1000.
                oStm.oDtb.AsyCutOffNr = 1000
                oStm.oDtb.AsyCutOffNr = oStm.oDtb.BeXmlHDR.EntCutOff
                If oStm.oDtb.AsyCutOffNr = 0 Then
                    oStm.oDtb.AsyCutOffNr = 1000
                End If

                Call DD_Open(oStm, True, True, True)

                MemoryStatusLog(oStm, "Overall Values", 9)

                ' From here on, errors in the remaining steps are ignored, so the load still
                ' reaches Return True.
                On Error Resume Next

                Call DD_ChkOver(oStm)

                oStm.oDtb.pathDTBlast = oStm.oDtb.pathDTB

                If SctData.Profile <> PITAGORA() Then
                    oStm.oDtb.WordPassLast = Trim$(UCase$(SctData.Profile))
                End If

                oStm.oDtb.AsyFY = 0

                If oStm.oDtb.BeXmlHDR.TimeProperties.ActiveFiscalYear Then
                    oStm.oDtb.AsyFY = oStm.oDtb.BeXmlHDR.TimeProperties.FiscalYearBeginOnMonth
                End If

                ' A header with both YearFrom and YearTo at -7 has its time properties rebuilt
                ' from the database, and the header is saved again.
                If oStm.oDtb.BeXmlHDR.TimeProperties.YearFrom = -7 And oStm.oDtb.BeXmlHDR.TimeProperties.YearTo = -7 Then
                    TimePropertiesGetFromDTB(oStm)
                    oStm.oDtb.BeDDheaderSerialize()
                End If

                oStm.oDtb.oCommon = CommonXMLtype.CommonXmlLoad(oStm)

                oStm.oDtb.KLMsettings()

                Dim PrtTmp As DReadProtocols = DReadProtocols.LoadProtocols(oStm)
                oStm.oDtb.DataReadProtocolsWithoutAppendSet(PrtTmp)

                BDB_ReadOptions(oStm.oDtb)

                Return True
            End If
        End If 'canopen

    End Function

    ''' <summary>
    ''' Enables tracing per entity from lines in Common\DbOptions.txt that start with "trace",
    ''' ignoring case. For example, "Trace: Sales" becomes "sales" after every "trace" and colon is
    ''' stripped. The result is compared with the trimmed lower-case est of entities 11 to DDeNr,
    ''' and only the first match is flagged. Any exception turns tracing off as a whole.
    ''' </summary>
    Private Sub BDB_ReadOptions(ByVal oDtb As oDtbType)
        Try
            oDtb.TraceOn = False
            Dim OptCommonDir As String = IO.Path.Combine(oDtb.pathDbNam, "Common")
            Dim dbOptions As New List(Of String)
            If System.IO.Directory.Exists(OptCommonDir) Then
                Dim optionsFile As String = IO.Path.Combine(OptCommonDir, "DbOptions.txt")
                If Z_Users.FileExists(optionsFile) Then
                    dbOptions.AddRange(System.IO.File.ReadAllLines(optionsFile))
                    Dim ChkStr As String
                    For k As Integer = 1 To dbOptions.Count

                        If dbOptions(k - 1).Trim.ToLower.StartsWith("trace") Then
                            ChkStr = dbOptions(k - 1).Trim.ToLower
                            ChkStr = ChkStr.Replace("trace", "").Replace(":", "").Trim
                            For m As Integer = 11 To oDtb.DDeNr
                                If ChkStr = oDtb.DDe(m).est.Trim.ToLower Then
                                    oDtb.DDe(m).Trace = True
                                    oDtb.TraceOn = True
                                    Exit For
                                End If
                            Next m
                        End If
                    Next k
                End If
            End If
        Catch ex As Exception
            oDtb.TraceOn = False
        End Try

    End Sub

    ''' <summary>
    ''' A missing file, a read-only file in a non-capsuling session, or any trapped error ends at
    ''' LOG_EXIT, which returns False, closes the database and clears DbNam.
    ''' </summary>
    Private Function BDB_OpenChkFile(ByVal oStm As oStmType) As Boolean

        On Error GoTo LOG_TRAP

        oStm.oDtb.DTBcorrupted = False

        If FileExists(oStm.oDtb.pathDbName) Then

            oStm.oDtb.DTBisRO = False

            ' If reading the attributes fails, the ROste handler treats the file as read-only
            ' instead of failing.
            On Error GoTo ROste

            oStm.oDtb.DTBisRO = (GetAttr(oStm.oDtb.pathDbName) And vbReadOnly) <> 0

            GoTo CHK0

ROste:
            Resume RO0

RO0:
            oStm.oDtb.DTBisRO = True

CHK0:

            On Error GoTo LOG_TRAP

            ' A capsuling session is always marked secDTBro and may open a read-only file. Other
            ' sessions are rejected when the file is read-only.
            If oStm.SessionDTB.Capsuling Then

                oStm.oDtb.secDTBex = False
                oStm.oDtb.secDTBro = True

            Else
                oStm.oDtb.secDTBex = False
                oStm.oDtb.secDTBro = False

                If oStm.oDtb.DTBisRO Then
                    GoTo LOG_EXIT
                End If

            End If

            BDB_OpenChkFile = True

            On Error Resume Next

            Err.Clear()

            Exit Function

        End If

        GoTo LOG_EXIT

LOG_TRAP:
        Resume LOG_EXIT

LOG_EXIT:
        BDB_OpenChkFile = False
        Call BDB_Close(oStm)
        oStm.oDtb.DbNam = String.Empty
        Exit Function

    End Function

    ''' <summary>
    ''' Does nothing when the name is already loaded. The shared oStmMain is pointed at a fresh
    ''' oDtbType and session for the load, then reset afterwards, and the new database is added to
    ''' DTBs only if BDB_Load succeeds.
    ''' </summary>
    Public Sub BDB_Add(ByVal OpenDbName As String, Optional ByVal IsClustered As Boolean = False)
        Dim odtb As oDtbType
        If Not DTBs.ContainsKey(OpenDbName) Then
            odtb = New oDtbType
            oStmMain.oDtb = odtb
            oStmMain.SessionDTB = New clsSessionDTB
            oStmMain.SessionDTB.oSct.Profile = PITAGORA()
            ' Once the loaded count reaches MaxDbInMemoryNr, databases are unloaded, excluding
            ' names starting with "~" and the one being opened. With a limit of 5 and 6
            ' candidates, indexes 0 and 1 are unloaded, which leaves 4. Eviction errors are
            ' ignored.
            If DTBs.Count > 0 AndAlso DTBs.Count > (ServerSettings.Default.MaxDbInMemoryNr - 1) Then
                Dim PossibleUnload As New List(Of String)
                Try
                    Dim kp As Dictionary(Of String, oDtbType).KeyCollection = DTBs.Keys
                    For Each k As String In kp
                        If Not k.StartsWith("~") AndAlso k.ToUpper <> OpenDbName.ToUpper Then
                            PossibleUnload.Add(k)
                        End If
                    Next
                    If PossibleUnload.Count > (ServerSettings.Default.MaxDbInMemoryNr - 1) Then
                        For k As Integer = 0 To PossibleUnload.Count - ServerSettings.Default.MaxDbInMemoryNr
                            NetDatabase.DTBUnload(PossibleUnload(k), True)
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If
            Dim Dbloaded As Boolean = BDB_Load(oStmMain, OpenDbName, False, IsClustered:=IsClustered)
            If Dbloaded Then
                DTBs.Add(OpenDbName, odtb)
            End If
            oStmMain.oDtb = Nothing
            oStmMain.SessionDTB = New clsSessionDTB
            oStmMain.SessionDTB.oSct.Profile = PITAGORA()

        End If
    End Sub

    ''' <summary>
    ''' When ShowMessage is False, exceptions are swallowed and the function returns whatever bl
    ''' held at that moment. A missing database forces ShowMessage to True, so not-found errors
    ''' always reach the caller.
    ''' </summary>
    Public Function BDB_Load(ByVal oStm As oStmType, ByVal OpenDbName As String, ByVal ShowMessage As Boolean, Optional ByVal DataMartDtbx As String = "", Optional ByVal IsClustered As Boolean = False) As Boolean

        Dim bl As Boolean = False

        Try
            ' A name that is already loaded counts as success, unless a DataMartDtbx is given,
            ' which always forces a load.
            If DataMartDtbx = String.Empty And DTBs.ContainsKey(OpenDbName) Then

                Return True
                Exit Try

            End If

            If IsNothing(oStm.oDtb) Then
                oStm.oDtb = New COMMON_TYPES_D.oDtbType
            End If
            Call SetDbNam(oStm, OpenDbName, DataMartDtbx, IsClustered)

            ' If the main header file is missing, the header is read from pathDbNam plus DbName
            ' when that file exists. Otherwise the database is reported as not found.
            If Not FileExists(oStm.oDtb.pathDbName) Then 'new dtb or no header
                If FileExists(oStm.oDtb.pathDbNam & DbName) Then
                    oStm.oDtb.BeDDheaderDeserialize()
                Else
                    ShowMessage = True
                    Throw New BoardServerException(BoardErrorCodes.SERVER_DATABASE_NOT_FOUND, OpenDbName)
                    Exit Try
                End If
            End If

            oStm.oDtb.DTBisRO = True
            bl = BDB_Open(oStm)

            If bl = True Then

                ' This branch turns an open that cleared DbNam into an error. A PassOn of -1 is
                ' reported as a password failure, and any other value as a permission failure.
                If oStm.oDtb.DbNam = String.Empty Then 'dtb NON APERTO perchè 'cclease'

                    Select Case oStm.SessionDTB.oSct.PassOn
                        Case -1
                            Throw New BoardServerException(BoardErrorCodes.CLIENT_PASSWORD_CHECK_FAILED)
                        Case Else
                            Throw New BoardServerException(BoardErrorCodes.CLIENT_USER_PERMISSION_DENIED)
                    End Select

                Else 'dtb opened

                    Call oStm.oDtb.NetDataDictionary(-1)

                    ' Security coordinates are loaded only outside the transporter, when security
                    ' is active overall, the name does not start with "~", and the database is
                    ' listed in DTBSecurityActive. The language dictionary is loaded whenever
                    ' IsTransporter is False.
                    If IsTransporter = False Then
                        If DTBsSecurityActive Then
                            If oStm.oDtb.DbNam.StartsWith("~") = False Then
                                If DTBSecurityActive.Contains(oStm.oDtb.DbNam) Then
                                    NetSecurity.SecurityLoadCoordinatesFromSctDTB(oStm.oDtb)
                                End If
                            End If
                        End If
                        oStm.oDtb.LangDic(oStm)
                    End If

                    bl = True
                End If
            End If

        Catch ex As Exception
            If ShowMessage Then
                Throw ex
            End If

        End Try

        Return bl

    End Function

    Public Function BDB_SwitchRW(ByVal oStm As oStmType) As Boolean

        BDB_SwitchRW = True

    End Function

End Module
