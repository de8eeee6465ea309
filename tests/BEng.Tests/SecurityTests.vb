' Exercises the engine's security calls end to end: users and user profiles, per-database
' profiles, folder profiles, database images, SAML sign-in, the cluster service and licence
' information. Most tests act as the fixture user through Req, which reuses the fixture's machine
' cookie; AsOtherUser instead puts a hand-built session into NetTask.oUsrList and switches
' Thread.CurrentPrincipal, so a call can be made as a user with a chosen profile. Secure creates a
' database and gives it its first profiles, and AsDbManager then reaches that database as a user
' whose default database profile is Manager. Every name a test creates carries its own prefix (D1
' to D8) and is deleted in a Finally block, because the user list, the profile files under the
' Users folder and ServerSettings.Default are shared by all tests.
Imports System.Threading
Imports System.Security.Principal
Imports BoardSharedStructures
Imports BoardSharedStructures.Security
Imports BoardUtilities

''' <summary>Users, profiles, database and folder profiles, licence information, SAML, cluster and transporter.</summary>
Public Class SecurityTests

    ''' <summary>
    ''' Path of a file in the engine's Users folder; tests read the stored users and profiles files
    ''' here to check that a change reached disk, not only memory.
    ''' </summary>
    Private Shared Function UsersFile(name As String) As String
        Return Path.Combine(TestEngine.BoardFolder, "Users", name)
    End Function

    ''' <summary>A request of the fixture user on no database.</summary>
    Private Shared Function Req() As ClientRequest
        ' Only the machine cookie is copied from the fixture request, so the engine finds the
        ' fixture's session; each call gets a fresh TaskID, and DbName stays unset.
        Return New ClientRequest With {.MachineCookie = TestEngine.Request.MachineCookie, .TaskID = Guid.NewGuid}
    End Function

    Private Shared Function NewDatabase(name As String) As String
        ' Setting a 2020-2021 time range on a new name is what these tests use to bring the
        ' database into being.
        Net_Database.DTB_TimeSet(TestEngine.Request(name), New DBManagement.DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
        ' The database folder, where the tests then check files such as bm1Hdr.dat and bm1Sct.dat.
        Return Path.Combine(TestEngine.BoardFolder, "Database", name & ".hbmp")
    End Function

    ''' <summary>
    ''' Runs Body as another user, left signed in as the fixture leaves its own (that user has the
    ''' given profile), then signs it out and gives the thread back to the fixture user.
    ''' </summary>
    Private Shared Sub AsOtherUser(name As String, profile As BoardSecurityProfile, body As Action(Of ClientRequest))
        ' Start comes first, so the engine and its user list exist before a session is put into
        ' it.
        TestEngine.Start()
        ' A fresh machine cookie tells this session's requests apart from the fixture's. The tests
        ' steer licence checks and default database profiles through SecProfile.
        Dim u As New COMMON_TYPES_NET.oUsrType With {.UserName = name, .MachineCookie = Guid.NewGuid.ToString("N"), .SecProfile = profile,
            .FirstLogin = Now, .IsActive = True, .LastActivityTime = Now}
        ' The indexer replaces any session already stored under the name instead of failing on a
        ' duplicate.
        NetTask.oUsrList(name) = u
        ' The thread principal is switched too, so calls on this thread present the other user's
        ' identity together with its cookie.
        Thread.CurrentPrincipal = New GenericPrincipal(New BoardIdentity(name), New String() {})
        Try
            body(New ClientRequest With {.MachineCookie = u.MachineCookie, .TaskID = Guid.NewGuid})
        Finally
            ' This runs even when an assertion in Body fails, so a failing test leaves no extra
            ' session behind; TryRemove also tolerates a session Body has already removed.
            NetTask.oUsrList.TryRemove(name, Nothing)
            TestEngine.UseTestPrincipal()
        End Try
    End Sub

    ''' <summary>
    ''' Errors arrive as either of two exception types, each with its own ErrorCode. Any other type
    ''' makes the second CType throw InvalidCastException, which fails the test.
    ''' </summary>
    Private Shared Function Code(ex As Exception) As Integer
        If TypeOf ex Is BoardSecurityException Then Return CType(ex, BoardSecurityException).ErrorCode
        Return CType(ex, BoardServerException).ErrorCode
    End Function

    ' ---- Users ----

    <Fact>
    Public Sub UserSavedIsListedReadAndDeleted()
        Dim user As New BoardUser("D1ann") With {.CommonProfile = "D1none", .PasswordEnabled = True, .PasswordHash = BoardAuthenticationObject.ComputePasswordHash("pw")}
        Net_Security.SEC_ModifyUser(Req, user)
        Assert.Contains("D1ann", Net_Security.SEC_GetUsersList(Req))
        ' Same, not Equal: the object returned is the very instance that was saved.
        Assert.Same(user, Net_Security.SEC_GetUser(Req, "D1ann"))
        ' Reading the secure file back proves that the hash was written to disk.
        Dim stored = SecureSerializer.ReadSecureFile(Of GenericSerializableHashtable(Of String, BoardAuthenticationObject))(UsersFile("BoardAuthenticationObjects.dat"))
        Assert.Equal(user.PasswordHash, CType(stored("D1ann"), BoardUser).PasswordHash)
        Net_Security.SEC_DeleteUser(Req, "D1ann")
        Assert.Null(Net_Security.SEC_GetUser(Req, "D1ann"))
        ' With no user left the list is Nothing.
        Assert.DoesNotContain("D1ann", If(Net_Security.SEC_GetUsersList(Req), New List(Of String)))
    End Sub

    <Fact>
    Public Sub CreateUserIsStoppedAtTheSeatCountOfTheRefusedKey()
        ' With the test key refused, SEC_CreateUser throws 2001 and adds nobody. SEC_ModifyUser,
        ' which the other tests use to add users, is not stopped this way.
        Dim ex = Assert.Throws(Of BoardSecurityException)(Sub() Net_Security.SEC_CreateUser(Req, New BoardUser("D1bob")))
        Assert.Equal(2001, CInt(ex.ErrorCode))
        Assert.Null(Net_Security.SEC_GetUser(Req, "D1bob"))
    End Sub

    <Fact>
    Public Sub FirstUserIsRefusedOnceUsersExist()
        Net_Security.SEC_ModifyUser(Req, New BoardUser("D1first"))
        Try
            ' The tables passed in are empty; the call is still refused with 1021, and the user
            ' already stored is left in place.
            Dim ex = Assert.Throws(Of BoardSecurityException)(Sub() Net_Security.SEC_CreateFirstUser(New GenericSerializableHashtable(Of String, BoardAuthenticationObject), New GenericSerializableHashtable(Of String, BoardSecurityProfile)))
            Assert.Equal(1021, CInt(ex.ErrorCode))
            Assert.NotNull(Net_Security.SEC_GetUser(Req, "D1first"))
        Finally
            Net_Security.SEC_DeleteUser(Req, "D1first")
        End Try
    End Sub

    <Fact>
    Public Sub PasswordChangeChecksTheOldOneAndSavesTheNew()
        ' SEC_ChangePassword takes hashes, not plain text, so both hashes are computed up front.
        Dim oldHash = BoardAuthenticationObject.ComputePasswordHash("old")
        Dim newHash = BoardAuthenticationObject.ComputePasswordHash("new")
        Net_Security.SEC_ModifyUser(Req, New BoardUser("D1pwd") With {.PasswordEnabled = True, .PasswordHash = oldHash})
        Try
            AsOtherUser("D1pwd", New BoardSecurityProfile With {.License = LicenseType.Lite},
                Sub(r)
                    ' Giving the new hash as the old one fails with 1017 and leaves the stored
                    ' hash unchanged, so the correct call that follows succeeds.
                    Dim wrong = Assert.Throws(Of BoardSecurityException)(Sub() Net_Security.SEC_ChangePassword(r, newHash, newHash))
                    Assert.Equal(1017, CInt(wrong.ErrorCode))
                    Net_Security.SEC_ChangePassword(r, oldHash, newHash)
                End Sub)
            ' Read once AsOtherUser has returned, so this checks the persisted result rather than
            ' the session.
            Dim stored = SecureSerializer.ReadSecureFile(Of GenericSerializableHashtable(Of String, BoardAuthenticationObject))(UsersFile("BoardAuthenticationObjects.dat"))
            Assert.Equal(newHash, CType(stored("D1pwd"), BoardUser).PasswordHash)
        Finally
            Net_Security.SEC_DeleteUser(Req, "D1pwd")
        End Try
    End Sub

    <Fact>
    Public Sub PasswordChangeIsRefusedToUnlistedUsersGroupsAndUsersWithoutPassword()
        ' The fixture's own request is refused with 1002 before the group and the password-less
        ' user are tried.
        Dim ex = Assert.Throws(Of BoardSecurityException)(Sub() Net_Security.SEC_ChangePassword(Req, "", "x"))
        Assert.Equal(1002, CInt(ex.ErrorCode))
        ' One batch call adds a Windows group and a user with no password; the Finally removes
        ' both with one batch delete.
        Net_Security.SEC_ModifyUsers(Req, New List(Of BoardAuthenticationObject) From {New WinGroup("D1grp"), New BoardUser("D1nopw")})
        Try
            For Each name In {"D1grp", "D1nopw"}
                ' Each name runs as its own session with a default profile, and both are refused
                ' with 1022.
                AsOtherUser(name, New BoardSecurityProfile,
                    Sub(r) Assert.Equal(1022, CInt(Assert.Throws(Of BoardSecurityException)(Sub() Net_Security.SEC_ChangePassword(r, "", "x")).ErrorCode)))
            Next
        Finally
            Net_Security.SEC_DeleteUsers(Req, New List(Of String) From {"D1grp", "D1nopw"})
        End Try
    End Sub

    <Fact>
    Public Sub UserManagementNeedsAFullLicence()
        ' A Lite licence in the session's profile is enough to refuse reading a user.
        AsOtherUser("D1lite", New BoardSecurityProfile With {.License = LicenseType.Lite},
            Sub(r) Assert.Throws(Of BoardSecurityException)(Sub() Net_Security.SEC_GetUser(r, "tester")))
    End Sub

    ' ---- Profiles ----

    <Fact>
    Public Sub ProfileCreatedRenamedAndDeleted()
        Net_Security.SEC_CreateUserProfile(Req, New BoardSecurityProfile With {.ProfileName = "D2p", .License = LicenseType.Lite})
        Assert.Equal(LicenseType.Lite, Net_Security.SEC_GetUserProfile(Req, "D2p").License)
        Net_Security.SEC_ModifyUser(Req, New BoardUser("D2u") With {.CommonProfile = "D2p"})
        Try
            ' Passing the old name with a profile that has a new name renames the profile: the old
            ' name no longer resolves, and users assigned to it follow the new name.
            Net_Security.SEC_ModifyUserProfile(Req, New BoardSecurityProfile With {.ProfileName = "D2q", .License = LicenseType.Litp}, "D2p")
            Assert.Null(Net_Security.SEC_GetUserProfile(Req, "D2p"))
            Assert.Equal("D2q", Net_Security.SEC_GetUser(Req, "D2u").CommonProfile)
            Dim stored = SecureSerializer.ReadSecureFile(Of GenericSerializableHashtable(Of String, BoardSecurityProfile))(UsersFile("BoardProfiles.dat"))
            Assert.Equal(LicenseType.Litp, stored("D2q").License)
            ' A profile still assigned to a user is not deleted.
            Assert.ThrowsAny(Of Exception)(Sub() Net_Security.SEC_DeleteUserProfile(Req, "D2q"))
            Assert.NotNull(Net_Security.SEC_GetUserProfile(Req, "D2q"))
        Finally
            Net_Security.SEC_DeleteUser(Req, "D2u")
        End Try
        ' Deleted only after D2u is gone, since while a user still held it the delete was refused.
        Net_Security.SEC_DeleteUserProfile(Req, "D2q")
        Assert.Null(Net_Security.SEC_GetUserProfile(Req, "D2q"))
    End Sub

    <Fact>
    Public Sub ModifiedProfileReachesItsSignedOutUsers()
        Net_Security.SEC_CreateUserProfile(Req, New BoardSecurityProfile With {.ProfileName = "D2r", .License = LicenseType.Lite})
        Net_Security.SEC_ModifyUser(Req, New BoardUser("D2v") With {.CommonProfile = "D2r"})
        ' An inactive session that holds a placeholder profile; the test keeps its own reference
        ' to the object.
        Dim idle As New COMMON_TYPES_NET.oUsrType With {.UserName = "D2v", .SecProfile = New BoardSecurityProfile, .IsActive = False}
        NetTask.oUsrList("D2v") = idle
        Try
            Net_Security.SEC_ModifyUserProfile(Req, New BoardSecurityProfile With {.ProfileName = "D2r", .License = LicenseType.Mobile}, "D2r")
            ' Read through the kept reference, so the modify call must have updated the session
            ' object stored in oUsrList.
            Assert.Equal(LicenseType.Mobile, idle.SecProfile.License)
        Finally
            NetTask.oUsrList.TryRemove("D2v", Nothing)
            Net_Security.SEC_DeleteUser(Req, "D2v")
            Net_Security.SEC_DeleteUserProfile(Req, "D2r")
        End Try
    End Sub

    ' ---- Database profiles ----

    Private Shared Function DbProfile(name As String, ParamArray cubes() As KeyValuePair(Of String, CubeAccessMode)) As BoardDbProfile
        ' Both collections start empty rather than Nothing; each pair is added under the cube name
        ' exactly as given.
        Dim p As New BoardDbProfile With {.ProfileName = name, .CubesProfiles = New GenericSerializableHashtable(Of String, CubeAccessMode), .UserSelection = New List(Of UserSelection)}
        For Each c In cubes
            p.CubesProfiles.Add(c.Key, c.Value)
        Next
        Return p
    End Function

    ''' <summary>Gives the database its first profiles: Manager (profile manager, full level) and the others.</summary>
    Private Shared Function Secure(db As String, ParamArray others() As BoardDbProfile) As String
        Dim folder = NewDatabase(db)
        Dim all As New GenericSerializableHashtable(Of String, BoardDbProfile)
        Dim manager = DbProfile("Manager")
        manager.IsProfileManager = True
        ' The Manager profile is both profile manager and at the level that lets AsDbManager read
        ' and change the profiles.
        manager.DbAccessMode = CType(2, DatabaseAccessMode)
        all.Add("Manager", manager)
        For Each p In others
            all.Add(p.ProfileName, p)
        Next
        ' The fixture request can do this only because the database has no profiles yet; once it
        ' has them, the fixture user is refused with 169, so later steps go through AsDbManager.
        Net_Security.SEC_CreateDbProfiles(TestEngine.Request(db), all)
        Return folder
    End Function

    ''' <summary>Runs Body as a user whose profile gives it the Manager profile on every database.</summary>
    Private Shared Sub AsDbManager(db As String, body As Action(Of ClientRequest))
        AsOtherUser("D3mgr", New BoardSecurityProfile With {.DatabaseDefaultProfile = "Manager"},
            Sub(r)
                ' The same session is pointed at the database under test.
                r.DbName = db
                body(r)
            End Sub)
    End Sub

    <Fact>
    Public Sub DbProfileCreatedModifiedAndDeleted()
        Dim p = DbProfile("D3p", New KeyValuePair(Of String, CubeAccessMode)("Sales", CubeAccessMode.Read), New KeyValuePair(Of String, CubeAccessMode)("Cost", CubeAccessMode.Write), New KeyValuePair(Of String, CubeAccessMode)("Hidden", CubeAccessMode.NoAccess))
        p.DbAccessMode = DatabaseAccessMode.GrantWrite
        Dim folder = Secure("D3Sec", p)
        ' The profiles are stored in bm1Sct.dat inside the database folder.
        Assert.True(File.Exists(Path.Combine(folder, "bm1Sct.dat")))
        AsDbManager("D3Sec",
            Sub(r)
                Dim got = Net_Security.SEC_GetDbProfile(r, "D3p")
                Assert.Equal(DatabaseAccessMode.GrantWrite, got.DbAccessMode)
                ' Read and Write are kept (by the case of the name), NoAccess is dropped.
                Assert.Equal(CubeAccessMode.Read, got.CubesProfiles("SALES"))
                Assert.Equal(CubeAccessMode.Write, got.CubesProfiles("COST"))
                Assert.Equal(2, got.CubesProfiles.Count)
                ' Modifying with an empty profile under a new name renames D3p to D3q.
                Net_Security.SEC_ModifyDbProfile(r, DbProfile("D3q"), "D3p")
                Assert.Null(Net_Security.SEC_GetDbProfile(r, "D3p"))
                Assert.NotNull(Net_Security.SEC_GetDbProfile(r, "D3q"))
                ' Deleting the last profiles removes the file.
                Net_Security.SEC_DeleteDbProfiles(r, New List(Of String) From {"D3q", "Manager"})
            End Sub)
        Assert.False(File.Exists(Path.Combine(folder, "bm1Sct.dat")))
    End Sub

    <Fact>
    Public Sub DbProfileSelectionsComeBackPerRunOfEntity()
        Dim p = DbProfile("D3s")
        ' In each array the first number is the entity index and the rest are element indexes.
        ' Entity 3 appears twice, apart from each other, and comes back as two separate selections
        ' in the order given ({3, 5, 3}), not merged into one.
        For Each es In {({3, 1, 2}), ({5, 7}), ({3, 4})}
            Dim sel As New UserSelection(es(0), UserSelectionMode.Strict)
            For Each e In es.Skip(1)
                sel.ElementsList.Add(New UserSelectionElement(e))
            Next
            p.UserSelection.Add(sel)
        Next
        Secure("D3Sel", p)
        AsDbManager("D3Sel",
            Sub(r)
                Dim got = Net_Security.SEC_GetDbProfile(r, "D3s").UserSelection
                Assert.Equal({3, 5, 3}, got.Select(Function(s) s.EntityIdx))
                Assert.Equal({1, 2}, got(0).ElementsList.Select(Function(e) e.ElementIdx))
                Assert.Equal({4}, got(2).ElementsList.Select(Function(e) e.ElementIdx))
            End Sub)
    End Sub

    <Fact>
    Public Sub SessionsAreRefusedWithoutAFullProfileOrWithAnAlteredProfileFile()
        Dim reader = DbProfile("D3r")
        reader.DbAccessMode = DatabaseAccessMode.GrantWrite
        Dim folder = Secure("D3Alt", reader)
        ' The fixture user has no profile on the database; a profile below the full level opens it only in capsules.
        Assert.Equal(169, Code(Assert.ThrowsAny(Of Exception)(Sub() Net_Security.SEC_GetDbProfile(TestEngine.Request("D3Alt"), "D3r"))))
        AsOtherUser("D3rdr", New BoardSecurityProfile With {.DatabaseDefaultProfile = "D3r"},
            Sub(r)
                r.DbName = "D3Alt"
                ' Even a user whose default profile is D3r itself gets 169.
                Assert.Equal(169, Code(Assert.ThrowsAny(Of Exception)(Sub() Net_Security.SEC_GetDbProfile(r, "D3r"))))
            End Sub)
        ' Saving the profile again leaves the previous file beside it as bm1Sct.dat.bak, which the
        ' next line copies over the current one.
        AsDbManager("D3Alt", Sub(r) Net_Security.SEC_ModifyDbProfile(r, reader, "D3r"))
        File.Copy(Path.Combine(folder, "bm1Sct.dat.bak"), Path.Combine(folder, "bm1Sct.dat"), True)
        ' The previous file no longer matches the hash kept in the header: the database does not load.
        AsDbManager("D3Alt", Sub(r) Assert.ThrowsAny(Of Exception)(Sub() Net_Security.SEC_GetDbProfile(r, "D3r")))
        ' The failed load leaves the database out of DTBs.
        Assert.False(BEng_DB.DTBs.ContainsKey("D3Alt"))
    End Sub

    ' ---- Folder profiles ----

    <Fact>
    Public Sub FolderProfilesGiveTheirUsersTheLargerRight()
        Dim a As New FolderProfile With {.Name = "D4a"}
        a.FolderRights("Sales") = TSECURITYACCESS.Read
        Dim b As New FolderProfile With {.Name = "D4b"}
        ' Rights are keyed by folder name: on Sales, a gives Read and b gives Write; only b names
        ' Hr.
        b.FolderRights("Sales") = TSECURITYACCESS.Write
        b.FolderRights("Hr") = TSECURITYACCESS.Read
        Net_Security.SEC_CreateFolderProfiles(Req, New List(Of FolderProfile) From {a, b})
        Try
            Assert.Equal("D4a", Net_Security.SEC_GetFolderProfile(Req, a.Id.ToString).Name)
            ' b is changed after it was created, and SEC_ModifyFolderProfile saves the change.
            b.FolderRights("Hr") = TSECURITYACCESS.NoAccess
            Net_Security.SEC_ModifyFolderProfile(Req, b)
            AsOtherUser("D4u", New BoardSecurityProfile With {.License = LicenseType.Lite, .FolderProfiles = New List(Of Guid) From {a.Id, b.Id}},
                Sub(r)
                    Dim rights = Net_Security.SEC_GetFolderRights(r)
                    ' Write from b outranks Read from a. The lookup by "sales" finds the right
                    ' stored under "Sales", so folder names match without regard to case. Hr takes
                    ' b's NoAccess, since no other profile names it.
                    Assert.Equal(TSECURITYACCESS.Write, rights("sales"))
                    Assert.Equal(TSECURITYACCESS.NoAccess, rights("Hr"))
                End Sub)
            ' The fixture user has no folder profile.
            Assert.Empty(Net_Security.SEC_GetFolderRights(Req))
        Finally
            Net_Security.SEC_DeleteFolderProfiles(Req, New List(Of String) From {a.Id.ToString, b.Id.ToString})
        End Try
        Assert.Null(Net_Security.SEC_GetFolderProfile(Req, a.Id.ToString))
        ' After the delete, the reloaded folder profile list no longer holds b either.
        Assert.False(Net_Security.SEC_FolderProfilesLoad(Req).ContainsKey(b.Id.ToString))
    End Sub

    ' ---- Transporter ----

    Private Shared Function Image(db As String, stream As Stream, ParamArray actions() As String) As DatabaseFileInfo
        ' With no stream the length is 0.
        Return New DatabaseFileInfo(db, stream, If(stream Is Nothing, 0, stream.Length), actions.ToList)
    End Function

    <Fact>
    Public Sub DatabaseImageTakenAndRestoredWithItsActions()
        Dim folder = NewDatabase("D5Img")
        ' The image comes back as a zip of the files matching the patterns.
        Dim got = Net_Database.TRP_DbImageGet(New DatabaseFileRequest With {.Database = "D5Img", .Files = New List(Of String) From {"*.dat"}})
        Dim packed = New IO.Compression.ZipArchive(got.Stream).Entries.Select(Function(e) e.Name).ToList
        Assert.Contains("bm1Hdr.dat", packed)
        ' Listing the zip entries moved the stream, so it is rewound before being sent back.
        got.Stream.Position = 0
        File.Delete(Path.Combine(folder, "bm1Hdr.dat"))
        ' Each action string is a name followed by its argument: "PROCEDUREload" is logged as
        ' PROCEDURE, Done, load separated by tabs, and "DB_BACKUP" takes no argument.
        Net_Database.TRP_DbImageSet(Image("D5Img", got.Stream, "DB_BACKUP", "PROCEDUREload"))
        Assert.True(File.Exists(Path.Combine(folder, "bm1Hdr.dat")))
        ' The result is fetched by database name and machine cookie.
        Dim log = Net_Database.TRP_DbImageSetGetResult(New ClientRequest With {.DbName = "D5Img", .MachineCookie = Req.MachineCookie})
        Assert.Contains("PROCEDURE" & vbTab & "Done" & vbTab & "load", log)
        Assert.Contains("DB_BACKUP" & vbTab & "Done", log)
    End Sub

    <Fact>
    Public Sub ImageOfAMissingDatabaseLeavesTheSettingsAsTheyWere()
        TestEngine.Start()
        ' ServerSettings.Default is shared by every test, so both values are saved here and put
        ' back in the Finally.
        Dim policy = ServerSettings.Default.SavingPolicy
        Dim inMemory = ServerSettings.Default.InMemory
        ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Lazy
        ServerSettings.Default.InMemory = True
        Try
            ' D5None was never created, so the image set throws; the asserts then check that the
            ' settings it might change are as they were set above.
            Assert.ThrowsAny(Of Exception)(Sub() Net_Database.TRP_DbImageSet(Image("D5None", New MemoryStream, "ENTDELETE1")))
            Assert.Equal(SavingPolicyEnum.Lazy, ServerSettings.Default.SavingPolicy)
            Assert.True(ServerSettings.Default.InMemory)
        Finally
            ServerSettings.Default.SavingPolicy = policy
            ServerSettings.Default.InMemory = inMemory
        End Try
    End Sub

    ' ---- SAML ----

    <Fact>
    Public Sub SamlSignInSkipsThePasswordAndStopsAtTheRefusedKey()
        ' No SAMLSettings.xml stands beside the host program.
        Assert.Equal("SAML not configured", Assert.Throws(Of BoardServerException)(Sub() Net_Interface.NET_GetSAMLAuthRequest(Req)).Message)
        ' The user has a password, so an ordinary sign-in has a password to check.
        Net_Security.SEC_ModifyUser(Req, New BoardUser("D7saml") With {.PasswordEnabled = True, .PasswordHash = BoardAuthenticationObject.ComputePasswordHash("pw")})
        Try
            Thread.CurrentPrincipal = New GenericPrincipal(New BoardIdentity("D7saml"), New String() {})
            ' A plain identity with a wrong password is stopped with WrongPassword.
            Dim wrong = Assert.ThrowsAny(Of Exception)(Sub() Net_Interface.NET_RefreshConnection(New ClientRequest With {.Password = "no", .TaskID = Guid.NewGuid}))
            Assert.Equal(BoardErrorCodes.WrongPassword, CType(Code(wrong), BoardErrorCodes))
            Thread.CurrentPrincipal = New GenericPrincipal(New BoardSAMLIdentity("D7saml"), New String() {})
            ' The same wrong password under a SAML identity gets past the password check and is
            ' stopped only at the key.
            Dim refused = Assert.ThrowsAny(Of Exception)(Sub() Net_Interface.NET_RefreshConnection(New ClientRequest With {.Password = "no", .TaskID = Guid.NewGuid}))
            Assert.Contains("Licence key refused", refused.Message)
        Finally
            ' The principal is restored first; TryRemove tolerates the case where the refused call
            ' never stored a session.
            TestEngine.UseTestPrincipal()
            NetTask.oUsrList.TryRemove("D7saml", Nothing)
            Net_Security.SEC_DeleteUser(Req, "D7saml")
        End Try
    End Sub

    ' ---- Cluster ----

    <Fact>
    Public Sub StandaloneEngineUploadsNothingAndServesNoClusterAddress()
        ' A standalone engine still answers the upload with a result rather than Nothing.
        Dim r = Net_Procedure.FLW_ClusterSlaveUploadToMaster(Req, "D8proc", TestEngine.TestUser)
        Assert.NotNull(r)
        ' The contract's receiver answers no address while this engine is not a master.
        Assert.Null(New WCF_ImplementsReceiver.BoardClusterService().GetServerAddress(New WCF_ServiceObjectTypes.GetServerAddressRequest With {.UserName = "tester"}))
        ' A sender calls the master's address on the cluster port: nothing listens there.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        ' Binding port 0 gets a free port from the system, and stopping the listener frees it
        ' again, so nothing listens there when the sender calls.
        Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim sent = Assert.ThrowsAny(Of Exception)(Function() New WCF_ImplementsSender.RemoteClusterService("127.0.0.1", port).GetServerAddress(New WCF_ServiceObjectTypes.GetServerAddressRequest With {.UserName = "tester"}))
        ' The socket error may be wrapped; unwrapping stops at the first SocketException or at the
        ' end of the chain, and in that second case the IsType assert fails.
        While sent.InnerException IsNot Nothing AndAlso Not TypeOf sent Is Net.Sockets.SocketException
            sent = sent.InnerException
        End While
        Assert.IsType(Of Net.Sockets.SocketException)(sent)
    End Sub

    ' ---- Licence information ----

    <Fact>
    Public Sub LicenceInformationShowsTheRefusedKey()
        Assert.Empty(Net_Security.SEC_GetServerKeyParams(Req))
        Dim ex = Assert.Throws(Of BoardSecurityException)(Sub() Net_Security.SEC_LicensesAvailable(Req))
        ' The same code 2001 that stops SEC_CreateUser under the refused key.
        Assert.Equal(2001, CInt(ex.ErrorCode))
        Assert.Equal("Obsolete", Assert.Throws(Of BoardServerException)(Sub() Net_Security.SEC_CreateCloudUser(Req, "D6c", "p")).Message)
    End Sub

End Class
