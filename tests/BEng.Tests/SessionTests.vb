' Exercises the engine's Net_* and Net_Task entry points against one shared time database and the
' signed-in test user, asserting what each call returns. EnsureDb creates that database only when
' the engine has not loaded it yet. Each selection test reaches it through Sel, which builds a
' request carrying a screen cache ID and client selections. Plain builds a bare request tied to
' the test user only by its machine cookie. Tests that change shared state (the thread principal,
' the user's culture, the admin flag, registered tasks) put it back in Finally blocks, so later
' tests again see the signed-in administrator.
Imports System.Globalization
Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures

''' <summary>
''' Start/stop, sign-in and session, selections and elements, single values, server
''' information and task control, through the Net_* entry points.
''' </summary>
Public Class SessionTests

    ''' <summary>
    ''' Name of the time database shared by these tests; every count and member index asserted below
    ''' depends on the year range EnsureDb gives it.
    ''' </summary>
    Private Const Db As String = "A1Time"

    ''' <summary>A database with the time entities of 2020 to 2022 (36 months, 12 quarters, 3 years).</summary>
    Private Shared Sub EnsureDb()
        ' The check lets every test call EnsureDb in any order without redefining the time of a
        ' database that is already loaded.
        If Not BEng_DB.DTBs.ContainsKey(Db) Then
            ' Three years with quarters active gives 36 months, 12 quarters and 3 years; month
            ' index 13 is January 2021 only because the range starts in 2020, so changing YearFrom
            ' shifts every index the tests use.
            Dim t As New DBManagement.DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022, .ActiveQuarter = True}
            Net_Database.DTB_TimeSet(TestEngine.Request(Db), t, True)
        End If
    End Sub

    ''' <summary>A request of the test user as a plain ClientRequest, as the entry points that take one get it.</summary>
    Private Shared Function Plain(Optional DbName As String = "") As ClientRequest
        ' A new TaskID keeps each call a distinct task, and the cookie ties it to the signed-in
        ' test user; an empty DbName gives a request bound to no database, as the server-wide
        ' calls take it.
        Return New ClientRequest With {.DbName = DbName, .MachineCookie = TestEngine.Request().MachineCookie, .TaskID = Guid.NewGuid}
    End Function

    ''' <summary>A request on the time database from a screen, with the selections given as (entity, members...).</summary>
    Private Shared Function Sel(ParamArray s()() As Integer) As ClientRequestWithFilters
        ' Ensuring the database here lets any selection test be the first to run.
        EnsureDb()
        Dim r = TestEngine.Request(Db)
        ' The cache key names the screen the request comes from; the disconnect test uses the same
        ' key in the user's layout cache.
        r.ServerCacheID = "A1Screen"
        r.ClientFilters = New ClientFilters
        ' Both collections get an empty entry for the database, so Sel() with no arguments means a
        ' request with no selection at all.
        r.ClientFilters.Pages(Db) = New List(Of UserSelection)
        r.ClientFilters.Selections(Db) = New List(Of UserSelection)
        For Each e In s
            Dim u As New UserSelection With {.EntityIdx = e(0)}
            ' The first integer of each array is the entity and the rest are member indices, so
            ' Year2021 selects member 2 of the year entity.
            For Each i In e.Skip(1) : u.ElementsList.Add(New UserSelectionElement(i)) : Next
            r.ClientFilters.Selections(Db).Add(u)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Joining the codes lets one assertion check both the members returned and their order.
    ''' </summary>
    Private Shared Function Codes(l As IEnumerable(Of Element)) As String
        Return String.Join(",", l.Select(Function(e) e.Code))
    End Function

    ''' <summary>
    ''' Member 2 of the year entity is 2021, the second year counted from 2020.
    ''' </summary>
    Private Shared ReadOnly Year2021 As Integer() = {TimeEnts.Year, 2}

    ' ---- Start / stop --------------------------------------------------------------------

    <Fact>
    Public Sub ServerCloseSavesAndRemovesTheLockOfEachLoadedDatabase()
        EnsureDb()
        ' A lock file in the database folder stands for an open lock that the close has to clear.
        Dim lck = Path.Combine(TestEngine.BoardFolder, "Database", Db & ".hbmp", "DBLock.lck")
        File.WriteAllText(lck, "lock")
        Assert.True(Net_Interface.NET_SavePendingChanges(True))
        Assert.True(Net_Interface.NET_ServerClose())
        Assert.False(File.Exists(lck))
        ' The databases stay loaded: the engine still answers on them.
        Assert.Equal("2021", Net_Interface.NET_ElementByIdx(Plain(Db), 6, 2).Code)
    End Sub

    <Fact>
    Public Sub WebServicesStayClosedWithoutAValidKey()
        TestEngine.Start()
        ' The key file the test engine supplies does not allow web services, and the call answers
        ' False rather than throwing.
        Assert.False(Net_Interface.NET_WebServicesAllowed(TestEngine.KeyFile()))
    End Sub

    ' ---- Sign in / session ---------------------------------------------------------------

    <Fact>
    Public Sub ConnectOfAnUnknownPrincipalIsRefusedAndLeavesTheSignedInUser()
        TestEngine.Start()
        ' The principal is per thread, so replacing it makes the engine see an identity it holds
        ' no user for.
        Thread.CurrentPrincipal = New GenericPrincipal(New BoardIdentity("A1Stranger"), New String() {})
        Try
            Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_Connect(New ClientRequest With {.TaskID = Guid.NewGuid},
                False, False, KeyFileController.LicenseEnum.None, False, False, False, False, "", 0, Nothing))
            ' The refusal carries the principal-not-found code, and the stranger must not be added
            ' to the user list.
            Assert.Equal(BoardErrorCodes.SystemPrincipalNotFound, ex.ErrorCode)
            Assert.False(NetTask.oUsrList.ContainsKey("A1Stranger"))
        Finally
            ' Restoring the principal in Finally keeps a failed assertion from leaving later tests
            ' on the stranger's identity.
            TestEngine.UseTestPrincipal()
        End Try
        ' Refreshing under the restored principal shows the session of the signed-in user survived
        ' the refused connect.
        Assert.True(Net_Interface.NET_RefreshConnection(Plain()))
    End Sub

    <Fact>
    Public Sub PingAcceptsTheEngineIdentityAndRefusesOthers()
        TestEngine.Start()
        Assert.True(Net_Interface.NET_Ping())
        ' The same user name under a plain GenericIdentity, instead of the identity
        ' UseTestPrincipal sets, must be refused with the ping-deny code.
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(TestEngine.TestUser), New String() {})
        Try
            Dim ex = Assert.Throws(Of BoardSecurityException)(Function() Net_Interface.NET_Ping())
            Assert.Equal(BoardErrorCodes.PingDENY, ex.ErrorCode)
        Finally
            TestEngine.UseTestPrincipal()
        End Try
    End Sub

    <Fact>
    Public Sub UpdateUserCultureSetsTheCultureAndTrimmedLanguage()
        TestEngine.Start()
        Dim u = NetTask.oUsrList(TestEngine.TestUser)
        ' The user object is shared by every test, so its old culture and language are kept to put
        ' back afterwards.
        Dim oldCulture = u.ClientCulture, oldLang = u.LanguageElements
        Try
            ' The padded " it " checks that the language is stored trimmed, while the culture is
            ' stored as given.
            Net_Interface.NET_UpdateUserCulture(Plain(), " it ", New CultureInfo("it-IT"))
            Assert.Equal("it-IT", u.ClientCulture.Name)
            Assert.Equal("it", u.LanguageElements)
        Finally
            u.ClientCulture = oldCulture : u.LanguageElements = oldLang
        End Try
    End Sub

    <Fact>
    Public Sub DisconnectKeepsTheSeatOutsideOnlineModeAndDropsTheLayoutCache()
        TestEngine.Start()
        Dim u = NetTask.oUsrList(TestEngine.TestUser)
        ' An entry under the screen key gives the disconnect a layout cache to drop.
        u.oLays("A1Screen") = New Dictionary(Of Guid, TYPES_Layout.LayoutType)
        Assert.True(Net_Interface.NET_Disconnect(Plain()))
        ' The same instance is still registered and active: outside online mode a disconnect keeps
        ' the seat and only clears the layouts.
        Assert.Same(u, NetTask.oUsrList(TestEngine.TestUser))
        Assert.True(u.IsActive)
        Assert.Empty(u.oLays)
        ' Refreshing leaves the session in use for the tests that follow.
        Assert.True(Net_Interface.NET_RefreshConnection(Plain()))
    End Sub

    <Fact>
    Public Sub SamlCallsSayItIsNotConfiguredWithoutItsSettingsFile()
        TestEngine.Start()
        ' The test folder holds no SAML settings file, so both the request and the validation fail
        ' with the same message.
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_GetSAMLAuthRequest(Plain()))
        Assert.Contains("SAML not configured", ex.Message)
        ex = Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_ValidateSAMLResponse(Plain(), "<Response/>"))
        Assert.Contains("SAML not configured", ex.Message)
    End Sub

    ' ---- Selections and elements ---------------------------------------------------------

    <Fact>
    Public Sub SelectKeepAnswersTheActiveCountsOfTheSelection()
        Dim r = Net_Interface.NET_SelectKeep(Sel(Year2021), 0)
        ' With 2021 selected the active counts narrow on every entity of the time tree: 12 months
        ' (entity 1), 4 quarters (3) and 1 year (6).
        Dim counts = r.ClientFilters.ActiveCountSelection(Db)
        Assert.Equal(12, counts(1))
        Assert.Equal(4, counts(3))
        Assert.Equal(1, counts(6))
        Assert.NotNull(r.ServerFilters.Selections(Db))
    End Sub

    <Fact>
    Public Sub SelectToMovesAYearSelectionDownToItsMonths()
        ' Moving the selection to entity 1 replaces the year with its months, indices 13 to 24,
        ' because the months of 2020 take 1 to 12.
        Dim r = Net_Interface.NET_SelectTo(Sel(Year2021), 1, False)
        Dim s = Assert.Single(r.ClientFilters.Selections(Db))
        Assert.Equal(1, s.EntityIdx)
        Assert.Equal(Enumerable.Range(13, 12), s.ElementsList.Select(Function(e) e.ElementIdx))
    End Sub

    <Fact>
    Public Sub SelectToWithoutAnotherEntityOfTheTreeAnswersNothing()
        ' Member 1 of the month entity moved to the same entity has no other entity to go to, so
        ' no client filters come back.
        Dim r = Net_Interface.NET_SelectTo(Sel({1, 1}), 1, False)
        Assert.Null(r.ClientFilters)
    End Sub

    <Fact>
    Public Sub SelectResetAllAnswersNothingWithoutDatabaseSecurity()
        ' The test database has no security defined, so a reset answers Nothing.
        Assert.Null(Net_Interface.NET_SelectResetAll(Sel(Year2021)))
    End Sub

    <Fact>
    Public Sub EntityElementsListsTheSelectedMembersOnly()
        ' Start row 0 and count 100 would cover every month, but the 2021 selection limits the
        ' list to its 12, and ArrayPosition -1 means nothing follows.
        Dim r = Net_Interface.NET_EntityElements(Sel(Year2021), 1, 0, 100, BoardUtilities.SearchOption.Contains, "", False, False)
        Assert.Equal(12, r.Elements.Count)
        Assert.Equal("202101", r.Elements(0).Code)
        Assert.Equal(-1, r.ArrayPosition)
    End Sub

    <Fact>
    Public Sub EntityElementsPagesAndSaysWhereToGoOn()
        Dim r = Net_Interface.NET_EntityElements(Sel(), 1, 0, 5, BoardUtilities.SearchOption.Contains, "", False, False)
        ' With no selection, five rows from row 0 are January to May 2020, and ArrayPosition 5 is
        ' the row the next page starts from.
        Assert.Equal("202001,202002,202003,202004,202005", Codes(r.Elements))
        Assert.Equal(5, r.ArrayPosition)
        ' From row 34 only two of the 36 months remain, fewer than the five asked, so
        ' ArrayPosition goes back to -1.
        r = Net_Interface.NET_EntityElements(Sel(), 1, 34, 5, BoardUtilities.SearchOption.Contains, "", False, False)
        Assert.Equal("202211,202212", Codes(r.Elements))
        Assert.Equal(-1, r.ArrayPosition)
    End Sub

    <Fact>
    Public Sub EntityElementsSearchesDescriptionsOrCodePrefixes()
        ' NoEmptySearch matches the text within descriptions, giving the March of each of the
        ' three years.
        Dim r = Net_Interface.NET_EntityElements(Sel(), 1, 0, 100, BoardUtilities.SearchOption.NoEmptySearch, "mar", False, False)
        Assert.Equal("202003,202103,202203", Codes(r.Elements))
        ' NoEmptyBoth with "2022" matches the codes beginning with it, and the count of 2 stops
        ' after the first two.
        r = Net_Interface.NET_EntityElements(Sel(), 1, 0, 2, BoardUtilities.SearchOption.NoEmptyBoth, "2022", False, False)
        Assert.Equal("202201,202202", Codes(r.Elements))
        ' With the expression flag on, the search text is a regular expression on the code, so
        ' only January and February 2021 match.
        r = Net_Interface.NET_EntityElements(Sel(), 1, 0, 100, BoardUtilities.SearchOption.NoEmptyCode, "^2021(0[1-2])$", True, False)
        Assert.Equal("202101,202102", Codes(r.Elements))
    End Sub

    <Fact>
    Public Sub EntityElementsReturnInactiveGivesTheMembersOutsideTheSelection()
        ' Return inactive lists the 24 months outside 2021 in order; rows 10 to 13 run across the
        ' gap, from November 2020 straight to February 2022.
        Dim r = Net_Interface.NET_EntityElements(Sel(Year2021), 1, 10, 4, BoardUtilities.SearchOption.Contains, "", False, True)
        Assert.Equal("202011,202012,202201,202202", Codes(r.Elements))
    End Sub

    <Fact>
    Public Sub EntityElementsOfAnEntityWithoutMembersAnswerNothing()
        ' Entity 7 has no members in this database, and the call answers Nothing rather than an
        ' empty list.
        Assert.Null(Net_Interface.NET_EntityElements(Sel(), 7, 0, 10, BoardUtilities.SearchOption.Contains, "", False, False))
    End Sub

    <Fact>
    Public Sub ActiveCountByEntityCountsWithoutTheClientSelection()
        ' The counts ignore the client selection of 2021 and give the whole database: 36, 12 and
        ' 3, with 0 for entity 7.
        Dim c = Net_Interface.NET_ActiveCountByEntity(Sel(Year2021))
        Assert.Equal(36, c(1))
        Assert.Equal(12, c(3))
        Assert.Equal(3, c(6))
        Assert.Equal(0, c(7))
    End Sub

    <Fact>
    Public Sub ElementsByIdxComeInTheAskedOrder()
        EnsureDb()
        ' Quarter indices 5 then 1 come back in that order, the first quarter of 2021 before that
        ' of 2020.
        Dim l = Net_Interface.NET_ElementListByIdx(Plain(Db), 3, New List(Of Integer) From {5, 1})
        Assert.Equal("202101,202001", Codes(l))
        Assert.Equal("Q.1/21", l(0).Description)
        ' No year 9 exists; the call returns an element with Idx 0 and an empty code instead of
        ' Nothing.
        Dim missing = Net_Interface.NET_ElementByIdx(Plain(Db), 6, 9)
        Assert.Equal(0, missing.Idx)
        Assert.Equal("", missing.Code)
    End Sub

    <Fact>
    Public Sub SelectionAsTextDescribesTheSelection()
        ' The second argument picks what to describe: 0 gives the full text with the entity name,
        ' 6 just the year, and 1 selected over all months, 12 of 36.
        Assert.Equal("Year: 2021", Net_Interface.NET_GetSelectionAsText(Sel(Year2021), 0).Trim())
        Assert.Equal("2021", Net_Interface.NET_GetSelectionAsText(Sel(Year2021), 6).Trim())
        Assert.Equal("12/36", Net_Interface.NET_GetSelectionAsText(Sel(Year2021), 1).Trim())
        ' With nothing selected the answer is exactly All, with no padding to trim.
        Assert.Equal("All", Net_Interface.NET_GetSelectionAsText(Sel(), 0))
    End Sub

    ' ---- Single values -------------------------------------------------------------------

    <Fact>
    Public Sub GetValueOfAnEmptyCubeIsZero()
        EnsureDb()
        ' Idx -1 asks for a new cube, dimensioned on the month entity only.
        Dim c As New Cube With {.Idx = -1, .Extended = "A1Sales", .DataType = DataTypeEnum.Floating}
        c.Version.Add(New CubeVersion)
        c.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = TimeEnts.Month})
        ' The cube is defined only when no cube version already bears this extended name, so
        ' running again on the loaded database adds no second one.
        If BEng_DB.DTBs(Db).HDDv Is Nothing OrElse Not BEng_DB.DTBs(Db).HDDv.Values.Any(Function(v) v(0).est = "A1Sales") Then
            Net_Database.DTB_CubeDefine(TestEngine.Request(Db), c, Nothing, New List(Of DBManagement.DB_Group), False, False)
        End If
        ' A cube that holds no data gives 0 both for the selection and for the data-picker address
        ' written as database[cube].
        Assert.Equal(0.0, Net_Interface.NET_GetValue(Sel(Year2021), "A1Sales", False))
        Assert.Equal(0.0, Net_Interface.NET_DataPickerGetValue(Sel(), Db & "[A1Sales]", Nothing))
    End Sub

    ' ---- Server information --------------------------------------------------------------

    <Fact>
    Public Sub LoadedDatabasesListTheDatabasesTheEngineCanOpen()
        EnsureDb()
        Assert.Contains(Db, Net_Interface.NET_GetLoadeDatabases(Plain()))
    End Sub

    <Fact>
    Public Sub RestoreListNamesTheBackedUpDatabasesSorted()
        TestEngine.Start()
        Dim bk = Path.Combine(TestEngine.BoardFolder, "A1Backups")
        ' Two folders end in .hbmp and one does not; only the first two count as backed-up
        ' databases.
        For Each d In {"A1Zeta.hbmp", "A1Alpha.hbmp", "A1NotADatabase"}
            Directory.CreateDirectory(Path.Combine(bk, d))
        Next
        ' Names come back without the extension and sorted, so A1Alpha precedes A1Zeta although
        ' created after it.
        Assert.Equal({"A1Alpha", "A1Zeta"}, Net_Interface.NET_DbRestoreGetList(Plain(), bk))
        ' A backup folder that does not exist is an error with the NotFound code, not an empty
        ' list.
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_DbRestoreGetList(Plain(), Path.Combine(bk, "A1Missing")))
        Assert.Equal(BoardErrorCodes.NotFound, ex.ErrorCode)
    End Sub

    <Fact>
    Public Sub SpeedTestReportsItsMeasures()
        TestEngine.Start()
        Assert.Contains("CPU", Net_Interface.NET_SpeedTest(Plain()))
    End Sub

    ' ---- Task control --------------------------------------------------------------------

    Private Shared Function AddTask(User As String, Method As String, Optional Worker As Thread = Nothing) As BoardTaskInfo
        TestEngine.Start()
        ' Writing the task straight into the engine's task list makes it visible to the Net_Task
        ' calls without running any work; RunningThread stays Nothing unless a worker is passed.
        Dim t As New BoardTaskInfo With {.TaskGuid = Guid.NewGuid, .UserName = User, .FullMethodName = Method, .StartTime = Now, .RunningThread = Worker}
        NetTask.BoardTaskList(t.TaskGuid) = t
        Return t
    End Function

    <Fact>
    Public Sub GetTaskAndGetAllTasksShowRunningTasks()
        Dim mine = AddTask(TestEngine.TestUser, "BEng.Net_Interface.NET_GetValue")
        Dim other = AddTask("A1Other", "BEng.Net_Interface.NET_GetValue")
        Dim u = NetTask.oUsrList(TestEngine.TestUser)
        Try
            ' As administrator the test user gets a single task by its GUID and sees the tasks of
            ' every user; an unknown GUID gives Nothing.
            Assert.Same(mine, Net_Task.TSK_GetTask(Plain(), mine.TaskGuid))
            Assert.Null(Net_Task.TSK_GetTask(Plain(), Guid.NewGuid))
            Assert.Contains(other, Net_Task.TSK_GetAllTasks(Plain()))
            ' Without the admin flag, TSK_GetAllTasks keeps only the caller's own tasks.
            u.SecProfile.IsAdmin = False
            Dim own = Net_Task.TSK_GetAllTasks(Plain())
            Assert.Contains(mine, own)
            Assert.DoesNotContain(other, own)
        Finally
            ' The flag and both tasks are put back or removed so the shared profile and task list
            ' are as the other tests expect.
            u.SecProfile.IsAdmin = True
            NetTask.TaskRemove(mine.TaskGuid) : NetTask.TaskRemove(other.TaskGuid)
        End Try
    End Sub

    ' A user who is no administrator neither sees nor stops the task of another signed-in user.
    <Fact>
    Public Sub TaskOfAnotherSignedInUserIsHiddenAndKeptFromANonAdministrator()
        Dim other = AddTask("A1Peer", "BEng.Net_Interface.CLOUD_ListFiles")
        ' The peer is registered as an active user, so the refusal below comes from the admin
        ' check rather than from the peer being signed out.
        NetTask.oUsrList("A1Peer") = New COMMON_TYPES_NET.oUsrType With {.UserName = "A1Peer", .IsActive = True, .FirstLogin = Now, .LastActivityTime = Now}
        Dim u = NetTask.oUsrList(TestEngine.TestUser)
        u.SecProfile.IsAdmin = False
        Try
            Assert.Null(Net_Task.TSK_GetTask(Plain(), other.TaskGuid))
            ' A non-administrator's stop request on the peer's task leaves its stop flag False.
            Net_Task.TSK_TaskStop(Plain(), other.TaskGuid)
            Assert.False(other.IsStopRequested)
        Finally
            u.SecProfile.IsAdmin = True
            NetTask.TaskRemove(other.TaskGuid)
            ' TryRemove needs a variable to receive the removed user, even though it is not used.
            Dim gone As COMMON_TYPES_NET.oUsrType = Nothing
            NetTask.oUsrList.TryRemove("A1Peer", gone)
        End Try
    End Sub

    <Fact>
    Public Sub TaskStopFlagsSoftKillMethodsAndKillsTheOthers()
        ' A CLOUD_ListFiles task only gets its stop flag, while a NET_GetValue task with a worker
        ' thread is stopped outright.
        Dim soft = AddTask(TestEngine.TestUser, "BEng.Net_Interface.CLOUD_ListFiles")
        ' The worker sleeps forever and runs in the background, so it cannot keep the test process
        ' alive if the stop fails.
        Dim worker As New Thread(Sub() Thread.Sleep(Timeout.Infinite)) With {.IsBackground = True}
        worker.Start()
        Dim hard = AddTask(TestEngine.TestUser, "BEng.Net_Interface.NET_GetValue", worker)
        Dim stranger = AddTask("A1Other", "BEng.Net_Interface.NET_GetValue")
        Try
            Net_Task.TSK_TaskStop(Plain(), soft.TaskGuid)
            Assert.True(soft.IsStopRequested)
            ' A soft stop only raises the flag; the task stays listed for its own code to notice.
            Assert.Same(soft, Net_Task.TSK_GetTask(Plain(), soft.TaskGuid))
            Net_Task.TSK_TaskStop(Plain(), hard.TaskGuid)
            Assert.True(hard.IsStopRequested)
            ' A hard stop raises the flag, takes the task out of the list and ends its thread,
            ' which Join confirms within five seconds.
            Assert.Null(Net_Task.TSK_GetTask(Plain(), hard.TaskGuid))
            Assert.True(worker.Join(5000))
            ' A task of a user who is not signed in is left alone.
            Net_Task.TSK_TaskStop(Plain(), stranger.TaskGuid)
            Assert.False(stranger.IsStopRequested)
        Finally
            ' The hard task is not removed here because its stop already took it out of the list.
            NetTask.TaskRemove(soft.TaskGuid) : NetTask.TaskRemove(stranger.TaskGuid)
        End Try
    End Sub

    <Fact>
    Public Sub EntityElementsWithoutACountGivesTheRestFromTheRow()
        ' A count of 0 means all the remaining rows: from row 10 of the twelve months of 2021 that
        ' leaves November and December, and no position to go on from.
        Dim r = Net_Interface.NET_EntityElements(Sel(Year2021), 1, 10, 0, BoardUtilities.SearchOption.Contains, "", False, False)
        Assert.Equal("202111,202112", Codes(r.Elements))
        Assert.Equal(-1, r.ArrayPosition)
    End Sub

End Class
