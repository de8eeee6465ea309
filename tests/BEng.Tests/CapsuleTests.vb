' Tests drive the capsule service end to end against the test engine, covering the folder tree,
' capsule files, screens, locks and properties, procedures, media and translations, and checking
' each result through the service's own read calls or the files it writes. Every test works in its
' own folder or name prefix (C1Tree, C2Keep, C5Db and so on), so tests that share one Board folder
' do not see each other's files, locks or check points. AsUser swaps in a second signed-in user
' and a matching thread principal, then restores the test principal. Calls that take no request
' argument run as whatever principal the thread holds at that moment.
Imports System.IO.Compression
Imports System.Text
Imports BoardCapsuleManager
Imports BoardSharedStructures
Imports BoardSharedStructures.Globalization
Imports BoardSharedStructures.Security

Public Class CapsuleTests

#Region "Helpers"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test; the engine and
    ''' its Board folder must be ready before any service call below.
    ''' </summary>
    Public Sub New()
        TestEngine.Start()
    End Sub

    ''' <summary>
    ''' Tests pass Req without parentheses, and Visual Basic still calls the function there, so each
    ''' service call gets a fresh request from the test engine rather than a shared one.
    ''' </summary>
    Private Shared Function Req() As ClientRequestWithFilters
        Return TestEngine.Request()
    End Function

    ''' <summary>
    ''' The MemoryStream starts at position 0, so it can be handed straight to save and upload calls
    ''' without rewinding.
    ''' </summary>
    Private Shared Function Bytes(ByVal Text As String) As Stream
        Return New MemoryStream(Encoding.UTF8.GetBytes(Text))
    End Function

    ''' <summary>
    ''' Disposing the reader also closes the source stream, so a stream passed here cannot be read a
    ''' second time.
    ''' </summary>
    Private Shared Function Text(ByVal Source As Stream) As String
        Using r As New StreamReader(Source)
            Return r.ReadToEnd
        End Using
    End Function

    ''' <summary>Saves a capsule whose definition is Definition.</summary>
    Private Shared Sub NewCapsule(ByVal CapsulePath As String, Optional ByVal Definition As String = "<Capsule/>")
        Net_Capsules.CPS_SaveCapsule(New CapsuleFileInfo With {.CapsulePath = CapsulePath, .Stream = Bytes(Definition)})
    End Sub

    ''' <summary>Runs Action as another signed-in user with Profile; the test user comes back after.</summary>
    Private Shared Sub AsUser(ByVal Name As String, ByVal Profile As BoardSecurityProfile, ByVal Action As Action(Of ClientRequest))
        ' The request is taken while the test principal is still in place, before the switch
        ' below.
        Dim r As ClientRequest = Req()
        ' The entry makes the service see Name as an active signed-in user with Profile; the
        ' licence and folder settings on that profile decide the refusals asserted inside Action.
        NetTask.oUsrList(Name) = New COMMON_TYPES_NET.oUsrType With {.UserName = Name, .SecProfile = Profile, .IsActive = True, .FirstLogin = Now, .LastActivityTime = Now}
        ' Calls without a request argument follow this principal, which is why CPS_GetCapsule and
        ' CPS_SaveCapsule inside Action obey Profile.
        Threading.Thread.CurrentPrincipal = New System.Security.Principal.GenericPrincipal(New BoardIdentity(Name), New String() {})
        Try
            Action(r)
        Finally
            ' Runs even when an assertion inside Action throws, so a failing test never leaves the
            ' extra user registered or the thread running as that user for later tests.
            NetTask.oUsrList.TryRemove(Name, Nothing)
            TestEngine.UseTestPrincipal()
        End Try
    End Sub

    ''' <summary>
    ''' Only the licence is set; every other profile setting keeps its default, which the tests
    ''' below change where they need folder or procedure rules.
    ''' </summary>
    Private Shared Function Profile(Optional ByVal License As LicenseType = LicenseType.Full) As BoardSecurityProfile
        Return New BoardSecurityProfile With {.License = License}
    End Function

    ''' <summary>
    ''' The capsule modification log sits under Dataset\Log of the Board folder; the path is joined
    ''' with a backslash, so it assumes Windows separators.
    ''' </summary>
    Private Shared Function CapsuleLog() As String
        Return TestEngine.BoardFolder & "\Dataset\Log\CapsuleModification.log"
    End Function

#End Region

#Region "Tree"

    ''' <summary>
    ''' MakeDirectory creates both levels of "C1Tree\Sub" in one call. The rename then moves A up
    ''' one level as B, and the folder rename carries B and the now empty Sub along. DeleteDirectory
    ''' returns the refreshed tree, which is checked directly without a second read.
    ''' </summary>
    <Fact>
    Public Sub FoldersAndCapsulesAreMadeRenamedAndDeleted()
        Net_Capsules.CPS_MakeDirectory(Req, "C1Tree\Sub")
        NewCapsule("C1Tree\Sub\A.cpsx")
        Net_Capsules.CPS_RenameCapsule(Req, "C1Tree\Sub\A.cpsx", "C1Tree\B.cpsx")
        Net_Capsules.CPS_RenameDirectory(Req, "C1Tree", "C1Tree2")
        Dim node = Net_Capsules.CPS_GetCapsulesTree(Req, False).Directories.Single(Function(d) d.Name = "C1Tree2")
        Assert.Equal({"B.cpsx"}, node.Files)
        Assert.Equal("Sub", node.Directories.Single.Name)
        Dim tree = Net_Capsules.CPS_DeleteDirectory(Req, "C1Tree2")
        Assert.DoesNotContain(tree.Directories, Function(d) d.Name = "C1Tree2")
    End Sub

    ''' <summary>
    ''' With Allow mode only listed folders show, and the listing does not reach subfolders:
    ''' C1Open\Sub holds a capsule yet is absent. Passing True to CPS_GetCapsulesTree lists C1Closed
    ''' anyway. In the deny case the listed folder is refused, and AllowCapsulesMainFolder False
    ''' refuses a save directly in the Capsules root.
    ''' </summary>
    <Fact>
    Public Sub ProfileFoldersLimitTheTreeAndTheCapsules()
        NewCapsule("C1Open\A.cpsx")
        NewCapsule("C1Closed\A.cpsx")
        NewCapsule("C1Open\Sub\A.cpsx")
        Dim allow = Profile()
        allow.AllowCapsulesFolders = CapsulesAccessMode.Allow
        allow.CapsulesFolders.Add("C1Open")
        AsUser("c1allow", allow, Sub(q)
                                     Dim tree = Net_Capsules.CPS_GetCapsulesTree(q, False)
                                     Dim open = tree.Directories.Single(Function(d) d.Name = "C1Open")
                                     Assert.True(open.IsSelectable)
                                     Assert.Equal({"A.cpsx"}, open.Files)
                                     Assert.Empty(open.Directories)
                                     Assert.DoesNotContain(tree.Directories, Function(d) d.Name = "C1Closed")
                                     Assert.Contains(Net_Capsules.CPS_GetCapsulesTree(q, True).Directories, Function(d) d.Name = "C1Closed")
                                     Assert.Throws(Of UnauthorizedAccessException)(Function() Net_Capsules.CPS_GetCapsule(New CapsuleFileRequest With {.CapsulePath = "C1Closed\A.cpsx"}))
                                 End Sub)
        Dim deny = Profile()
        deny.CapsulesFolders.Add("C1Closed")
        deny.AllowCapsulesMainFolder = False
        AsUser("c1deny", deny, Sub(q)
                                   Assert.NotNull(Net_Capsules.CPS_GetCapsule(New CapsuleFileRequest With {.CapsulePath = "C1Open\A.cpsx"}))
                                   Assert.Throws(Of UnauthorizedAccessException)(Function() Net_Capsules.CPS_GetCapsule(New CapsuleFileRequest With {.CapsulePath = "C1Closed\A.cpsx"}))
                                   Assert.Throws(Of UnauthorizedAccessException)(Sub() Net_Capsules.CPS_SaveCapsule(New CapsuleFileInfo With {.CapsulePath = "C1Main.cpsx", .Stream = Bytes("x")}))
                               End Sub)
    End Sub

    ''' <summary>
    ''' The full tree lists every file, such as notes.txt, while the ordinary tree lists none of
    ''' them. A path whose ".." parts climb out of the Capsules folder is refused with
    ''' UnauthorizedAccessException rather than being created.
    ''' </summary>
    <Fact>
    Public Sub FullTreeShowsEveryFileAndPathsStayInTheCapsulesFolder()
        Net_Capsules.CPS_MakeDirectory(Req, "C1Full")
        File.WriteAllText(Path.Combine(TestEngine.BoardFolder, "Capsules", "C1Full", "notes.txt"), "x")
        Assert.Equal({"notes.txt"}, Net_Capsules.CPS_GetFullCapsulesTree(Req, False).Directories.Single(Function(d) d.Name = "C1Full").Files)
        Assert.Empty(Net_Capsules.CPS_GetCapsulesTree(Req, False).Directories.Single(Function(d) d.Name = "C1Full").Files)
        Assert.Throws(Of UnauthorizedAccessException)(Function() Net_Capsules.CPS_MakeDirectory(Req, "C1Full\..\..\C1Out"))
    End Sub

    <Fact>
    Public Sub ChangesAreLoggedWhenAsked()
        NewCapsule("C1Log\A.cpsx")
        ' CpsModificationLogEvents is shared engine state, so the old value is kept and put back
        ' in the Finally, leaving logging as it was for other tests even if the delete throws.
        Dim was = DB10params.CpsModificationLogEvents
        DB10params.CpsModificationLogEvents = True
        Try
            Net_Capsules.CPS_DeleteCapsule(Req, "C1Log\A.cpsx")
        Finally
            DB10params.CpsModificationLogEvents = was
        End Try
        ' The log line is tab separated: the action, "Path: " with the capsule path relative to
        ' Capsules, and "User: " with the signed-in user.
        Assert.Contains("Capsule Deleted" & vbTab & "Path: C1Log\A.cpsx" & vbTab & "User: " & TestEngine.TestUser, BoardUtilities.BoardAsyncLogger.GetLogText(CapsuleLog))
    End Sub

    <Fact>
    Public Sub LicenceBelowAdvancedIsRefusedCapsuleWrites()
        NewCapsule("C1Lic\A.cpsx")
        AsUser("c1standard", Profile(LicenseType.Standard), Sub(q)
                                                               Assert.Throws(Of BoardSecurityException)(Function() Net_Capsules.CPS_MakeDirectory(q, "C1Lic\Sub"))
                                                               Assert.Throws(Of BoardSecurityException)(Sub() Net_Capsules.CPS_SaveCapsule(New CapsuleFileInfo With {.CapsulePath = "C1Lic\A.cpsx", .Stream = Bytes("x")}))
                                                               Net_Capsules.CPS_CopyCapsuleFile(q, "C1Lic\A.cpsx", "C1Lic\B.cpsx")
                                                               Net_Capsules.DBM_LockDBManager(q, "C1LicDb", DbManagerLockType.Undefined)
                                                           End Sub)
        AsUser("c1lite", Profile(LicenseType.Litp), Sub(q) Assert.Throws(Of BoardSecurityException)(Sub() Net_Capsules.DBM_LockDBManager(q, "C1LicDb", DbManagerLockType.Undefined)))
        Assert.Equal("<Capsule/>", Text(Net_Capsules.CPS_GetCapsule(New CapsuleFileRequest With {.CapsulePath = "C1Lic\B.cpsx"}).Stream))
    End Sub

#End Region

#Region "Capsule files"

    <Fact>
    Public Sub CapsuleIsSavedReadDownloadedAndUploaded()
        NewCapsule("C2Files\A.cpsx", "<Capsule Name='A'/>")
        Assert.Equal("<Capsule Name='A'/>", Text(Net_Capsules.CPS_GetCapsule(New CapsuleFileRequest With {.CapsulePath = "C2Files\A.cpsx"}).Stream))
        Dim file = Net_Capsules.CPS_DownloadCapsuleFile(New CapsuleFileRequest With {.CapsulePath = "C2Files\A.cpsx"})
        Net_Capsules.CPS_UploadCapsuleFile(New CapsuleFileInfo With {.CapsulePath = "C2Files\B.cpsx", .Stream = file.Stream})
        Dim content = Net_Capsules.CPS_GetCapsuleContent(New CapsuleContentRequest With {.CapsulePath = "C2Files\B.cpsx", .SubPath = "Capsule.bcps"})
        Assert.Equal("<Capsule Name='A'/>", Text(content.Stream))
        Assert.Equal(IO.File.GetLastWriteTime(Path.Combine(TestEngine.BoardFolder, "Capsules", "C2Files", "B.cpsx")).ToString("yyyy-MM-dd HH:mm:ss"), Net_Capsules.CPS_GetCapsuleModifiedDate(Req, "C2Files\B.cpsx"))
        Net_Capsules.CPS_NetworkBenchmark(New DummyStreamInfo With {.Stream = Bytes("x")})
    End Sub

    <Fact>
    Public Sub FailedUploadsCopiesAndRenamesKeepTheFilesThere()
        NewCapsule("C2Keep\A.cpsx", "A")
        NewCapsule("C2Keep\B.cpsx", "B")
        Assert.ThrowsAny(Of Exception)(Sub() Net_Capsules.CPS_UploadCapsuleFile(New CapsuleFileInfo With {.CapsulePath = "C2Keep\A.cpsx", .Stream = Bytes("not a zip")}))
        Assert.ThrowsAny(Of IOException)(Sub() Net_Capsules.CPS_CopyCapsuleFile(Req, "C2Keep\B.cpsx", "C2Keep\A.cpsx"))
        Assert.ThrowsAny(Of IOException)(Sub() Net_Capsules.CPS_RenameCapsule(Req, "C2Keep\B.cpsx", "C2Keep\A.cpsx"))
        Assert.Equal("A", Text(Net_Capsules.CPS_GetCapsule(New CapsuleFileRequest With {.CapsulePath = "C2Keep\A.cpsx"}).Stream))
        Assert.Equal({"A.cpsx", "B.cpsx"}, Net_Capsules.CPS_GetCapsulesTree(Req, False).Directories.Single(Function(d) d.Name = "C2Keep").Files)
    End Sub

    <Fact>
    Public Sub DatabaseRenameReachesScreensAndProcedures()
        NewCapsule("C2Rename\A.cpsx")
        Dim g = Guid.NewGuid
        Net_Capsules.CPS_SaveScreen(New ScreenFileInfo With {.CapsulePath = "C2Rename\A.cpsx", .ScreenGuid = g, .Stream = Bytes("<Screen DefaultDatabase='Old'><Block><DatabaseName>old</DatabaseName></Block><Other DatabaseName='Keep'/></Screen>")})
        Net_Capsules.PRO_SaveCapsuleProcedure(Req, "C2Rename\A.cpsx", "P1", "<Procedure><Step DatabaseName='Old'/></Procedure>")
        Net_Capsules.CPS_DbRename(Req, "C2Rename\A.cpsx", New List(Of RenameDatabaseName) From {New RenameDatabaseName With {.OldName = "Old", .NewName = "New"}})
        Dim screen = Text(Net_Capsules.CPS_GetScreen(New ScreenFileRequest With {.CapsulePath = "C2Rename\A.cpsx", .ScreenGuid = g}).Stream)
        Assert.Contains("<Screen DefaultDatabase=""New""><Block><DatabaseName>New</DatabaseName></Block><Other DatabaseName=""Keep"" /></Screen>", screen)
        Assert.Contains("DatabaseName=""New""", Net_Capsules.PRO_LoadCapsuleProcedure(Req, "C2Rename\A.cpsx", "P1"))
    End Sub

#End Region

#Region "Screens"

    <Fact>
    Public Sub ScreenIsSavedReadAndDeleted()
        NewCapsule("C3Screens\A.cpsx")
        Dim g = Guid.NewGuid
        Net_Capsules.CPS_SaveScreen(New ScreenFileInfo With {.CapsulePath = "C3Screens\A.cpsx", .ScreenGuid = g, .Stream = Bytes("<Screen/>")})
        Assert.Equal("<Screen/>", Text(Net_Capsules.CPS_GetScreen(New ScreenFileRequest With {.CapsulePath = "C3Screens\A.cpsx", .ScreenGuid = g, .CachingId = "c"}).Stream))
        Assert.NotEmpty(Net_Capsules.CPS_GetScreenModifiedDate(Req, "C3Screens\A.cpsx", g))
        Net_Capsules.CPS_DeleteScreen(Req, "C3Screens\A.cpsx", g)
        Assert.Equal(String.Empty, Net_Capsules.CPS_GetScreenModifiedDate(Req, "C3Screens\A.cpsx", g))
    End Sub

    <Fact>
    Public Sub ScreenLocksAndNewerVersionsRefuseOthers()
        NewCapsule("C3Locks\A.cpsx")
        Dim g = Guid.NewGuid
        Dim opened = Now.AddMinutes(-5)
        Net_Capsules.CPS_SaveScreen(New ScreenFileInfo With {.CapsulePath = "C3Locks\A.cpsx", .ScreenGuid = g, .Stream = Bytes("<Screen/>")})
        Assert.Throws(Of InvalidOperationException)(Sub() Net_Capsules.CPS_CheckScreenHasNewVersion(Req, "C3Locks\A.cpsx", g, opened))
        Assert.Throws(Of InvalidOperationException)(Sub() Net_Capsules.CPS_LockScreen(Req, "C3Locks\A.cpsx", g, opened))
        Net_Capsules.CPS_CheckScreenHasNewVersion(Req, "C3Locks\A.cpsx", g, Now.AddMinutes(1))
        Net_Capsules.CPS_LockScreen(Req, "C3Locks\A.cpsx", g, Now.AddMinutes(1))
        AsUser("c3other", Profile, Sub(q) Assert.Throws(Of InvalidOperationException)(Sub() Net_Capsules.CPS_LockScreen(q, "C3Locks\A.cpsx", g, Now.AddMinutes(1))))
        Net_Capsules.CPS_UnlockScreen(Req, "C3Locks\A.cpsx", g)
        Assert.Equal(1, Net_Capsules.CPS_LockCapsule(Req, "C3Locks\A.cpsx"))
        AsUser("c3other", Profile, Sub(q)
                                       Assert.Throws(Of InvalidOperationException)(Sub() Net_Capsules.CPS_LockScreen(q, "C3Locks\A.cpsx", g, Now.AddMinutes(1)))
                                       Assert.Throws(Of InvalidOperationException)(Sub() Net_Capsules.CPS_LockProcedure(q, "C3Locks\A.cpsx", "P1", "P1", Now))
                                   End Sub)
        Net_Capsules.CPS_UnlockCapsule(Req, "C3Locks\A.cpsx")
        AsUser("c3other", Profile, Sub(q) Net_Capsules.CPS_LockScreen(q, "C3Locks\A.cpsx", g, Now.AddMinutes(1)))
    End Sub

#End Region

#Region "Locks and properties"

    <Fact>
    Public Sub CapsuleLockHoldsAgainstOthersUntilReleased()
        NewCapsule("C4Locks\A.cpsx")
        Assert.Equal(1, Net_Capsules.CPS_LockCapsule(Req, "C4Locks\A.cpsx"))
        AsUser("c4other", Profile, Sub(q) Assert.Equal(0, Net_Capsules.CPS_LockCapsule(q, "C4Locks\A.cpsx")))
        Net_Capsules.CPS_UnlockCapsule(Req, "C4Locks\A.cpsx")
        AsUser("c4other", Profile, Sub(q) Assert.Equal(1, Net_Capsules.CPS_LockCapsule(q, "C4Locks\A.cpsx")))
    End Sub

    <Fact>
    Public Sub UserAndTilePropertiesAreKept()
        NewCapsule("C4Props\A.cpsx")
        Net_Capsules.CPS_SaveCapsulesProperties(Req, "C4Props\A.cpsx", New CapsuleUserPropertiesShared With {.IsFavorite = True})
        Net_Capsules.CPS_SaveOpenedTime(Req, "C4Props\A.cpsx")
        Dim p = Net_Capsules.CPS_GetCapsulesProperties(Req)("C4Props\A.cpsx")
        Assert.True(p.IsFavorite)
        Assert.True(p.LastOpenedTime > Now.AddMinutes(-1))
        Net_Capsules.CPS_SaveCapsuleTileProperties(Req, "C4Props\A.cpsx", New CapsuleTileProperties With {.Title = "Sales"})
        Assert.Equal("Sales", Net_Capsules.CPS_GetCapsuleTileProperties(Req, "C4Props\A.cpsx").Title)
    End Sub

    <Fact>
    Public Sub DatabaseManagerAndProcedureLocksHoldAgainstOthers()
        Net_Capsules.DBM_LockDBManager(Req, "C4Db", DbManagerLockType.Undefined)
        Net_Capsules.DBM_LockDBProcedure(Req, "C4Db", "P1")
        AsUser("c4other", Profile, Sub(q)
                                       Assert.Throws(Of InvalidOperationException)(Sub() Net_Capsules.DBM_LockDBManager(q, "C4Db", DbManagerLockType.Undefined))
                                       Assert.Throws(Of InvalidOperationException)(Sub() Net_Capsules.DBM_LockDBProcedure(q, "C4Db", "P1"))
                                       Net_Capsules.DBM_UnlockDBProcedure(q, "C4Db", "P1")
                                   End Sub)
        Net_Capsules.DBM_UnlockDBManager(Req, "C4Db", DbManagerLockType.Undefined)
        Net_Capsules.DBM_UnlockDBProcedure(Req, "C4Db", "P1")
        AsUser("c4other", Profile, Sub(q)
                                       Net_Capsules.DBM_LockDBManager(q, "C4Db", DbManagerLockType.Undefined)
                                       Net_Capsules.DBM_LockDBProcedure(q, "C4Db", "P1")
                                   End Sub)
    End Sub

    <Fact>
    Public Sub QueryMessagesOfAUserWithoutQueriesAreEmpty()
        ' A user who never ran a query gets an empty list rather than an error.
        AsUser("c4new", Profile, Sub(q) Assert.Empty(Net_Capsules.DBM_GetQueryMessages(q)))
    End Sub

#End Region

#Region "Procedures"

    <Fact>
    Public Sub CapsuleProcedureIsSavedLoadedAndDeleted()
        NewCapsule("C5Proc\A.cpsx")
        Net_Capsules.PRO_SaveCapsuleProcedure(Req, "C5Proc\A.cpsx", "P1", "<Procedure Name='P1'/>")
        Assert.Equal("<Procedure Name='P1'/>", Net_Capsules.PRO_LoadCapsuleProcedure(Req, "C5Proc\A.cpsx", "P1"))
        Net_Capsules.PRO_DeleteCapsuleProcedure(Req, "C5Proc\A.cpsx", "P1")
        Assert.Throws(Of EntryNotFoundException)(Function() Net_Capsules.PRO_LoadCapsuleProcedure(Req, "C5Proc\A.cpsx", "P1"))
    End Sub

    <Fact>
    Public Sub DatabaseProcedureIsSavedAndListed()
        Net_Database.DTB_TimeSet(TestEngine.Request("C5Db"), New DBManagement.DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
        Net_Capsules.PRO_SaveDatabaseProcedure(Req, "P1", "C5Db", "<Procedure Name='Load sales'/>")
        Assert.Equal({"Load sales"}, Net_Capsules.PRO_GetDatabaseProcedures(Req, "C5Db"))
        Assert.Equal("<Procedure Name='Load sales'/>", Net_Capsules.PRO_LoadDatabaseProcedure(Req, "P1", "C5Db"))
        Net_Capsules.PRO_DeleteDatabaseProcedure(Req, "P1", "C5Db")
        Assert.Empty(Net_Capsules.PRO_GetDatabaseProcedures(Req, "C5Db"))
    End Sub

    <Fact>
    Public Sub FailedProcedureIsFrozenAndRunAgain()
        Dim id = Guid.NewGuid
        Dim context = "<Context ID='" & id.ToString & "'/>"
        Net_Capsules.PRO_UpdateCheckPoint(Req, context)
        Assert.Equal(context, Net_Capsules.PRO_GetCheckPoint(Req, id.ToString))
        Net_Capsules.PRO_ReportFailedProcedure(Req, "P1", "e", "a", "c", id)
        Assert.Null(Net_Capsules.PRO_GetCheckPoint(Req, id.ToString))
        Assert.Equal(context, Net_Capsules.PRO_GetFrozenProcedure(Req, id))
        Net_Capsules.PRO_RunFrozenProcedure(Req, context)
        Assert.Null(Net_Capsules.PRO_GetFrozenProcedure(Req, id))
        Assert.Equal(context, Net_Capsules.PRO_GetCheckPoint(Req, id.ToString))
    End Sub

    <Fact>
    Public Sub ProfileWithoutProcedureEditingIsRefused()
        NewCapsule("C5Deny\A.cpsx")
        Dim p = Profile()
        p.DenyProcedureEditing = True
        AsUser("c5deny", p, Sub(q) Assert.Throws(Of UnauthorizedAccessException)(Sub() Net_Capsules.PRO_SaveCapsuleProcedure(q, "C5Deny\A.cpsx", "P1", "<Procedure/>")))
        Assert.Throws(Of DirectoryNotFoundException)(Sub() Net_Capsules.PRO_SaveDatabaseProcedure(Req, "P1", "C5NoDb", "<Procedure/>"))
    End Sub

    <Fact>
    Public Sub ContextIdComesFromXmlOrJson()
        Net_Capsules.PRO_UpdateCheckPoint(Req, "<Context><ContextID>C5x</ContextID></Context>")
        Net_Capsules.PRO_UpdateCheckPoint(Req, "{""ID"": ""C5j"", ""Step"": 2}")
        Assert.Contains("C5x", Net_Capsules.PRO_GetCheckPoint(Req, "C5x"))
        Assert.Contains("""Step"": 2", Net_Capsules.PRO_GetCheckPoint(Req, "C5j"))
        Net_Capsules.PRO_DeleteCheckPoint(Req, "C5j")
        Assert.Null(Net_Capsules.PRO_GetCheckPoint(Req, "C5j"))
        Assert.Throws(Of ArgumentException)(Sub() Net_Capsules.PRO_UpdateCheckPoint(Req, "<Context/>"))
    End Sub

    <Fact>
    Public Sub BatchFilesAndMessagesAreServed()
        File.WriteAllText(Path.Combine(TestEngine.BoardFolder, "Job", "C5Run.BAT"), "echo")
        Assert.Contains(Net_Capsules.PRO_GetBatchFiles(Req), Function(f) f.Path.EndsWith("C5Run.BAT"))
        Dim m As New MailboxMessagesBoard.MailboxMessage With {.Text = "C5 done"}
        BoardMailboxManager.PostMessage(TestEngine.TestUser, m)
        Assert.Contains(Net_Capsules.PRO_GetMessages(Req), Function(x) x.Id = m.Id)
        Net_Capsules.PRO_DeleteMessage(Req, m.Id)
        Assert.DoesNotContain(Net_Capsules.PRO_GetMessages(Req), Function(x) x.Id = m.Id)
        Threading.Thread.CurrentPrincipal = New System.Security.Principal.GenericPrincipal(New BoardIdentity("c5ghost"), New String() {})
        Try
            Assert.IsType(Of DisconnectMessage)(Net_Capsules.PRO_GetMessages(New ClientRequest).Single)
        Finally
            TestEngine.UseTestPrincipal()
        End Try
    End Sub

    <Fact>
    Public Sub SecuredDatabaseProcedureGoesThroughTheDatabaseSession()
        Net_Database.DTB_TimeSet(TestEngine.Request("C5Sec"), New DBManagement.DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
        Net_Database.DTB_SecuritySave(TestEngine.Request("C5Sec"), Nothing)
        Assert.True(BEng_Security.DtbHasSecurityFile("C5Sec"))
        Net_Capsules.PRO_SaveDatabaseProcedure(TestEngine.Request("C5Sec"), "P1", "C5Sec", "<Procedure Name='Secured'/>")
        Assert.Equal({"Secured"}, Net_Capsules.PRO_GetDatabaseProcedures(Req, "C5Sec"))
        Net_Capsules.DBM_LockDBProcedure(TestEngine.Request("C5Sec"), "C5Sec", "P1")
    End Sub

#End Region

#Region "Media"

    <Fact>
    Public Sub MediaIsAddedReadAndDeleted()
        NewCapsule("C6Media\A.cpsx")
        Dim g = Guid.NewGuid
        Dim before = Now.AddMinutes(-1)
        Net_Capsules.CPS_AddMedia(New MediaFileInfo With {.CapsulePath = "C6Media\A.cpsx", .MediaGuid = g, .FileName = "logo.png", .Stream = Bytes("png")})
        Dim m = Net_Capsules.CPS_GetMedia(New MediaFileRequest With {.CapsulePath = "C6Media\A.cpsx", .MediaGuid = g})
        Assert.Equal("logo.png", m.FileName)
        Assert.Equal("png", Text(m.Stream))
        Assert.True(Net_Capsules.CPS_IsMediaChanged(Req, "C6Media\A.cpsx", g, before))
        Assert.False(Net_Capsules.CPS_IsMediaChanged(Req, "C6Media\A.cpsx", g, Now.AddMinutes(1)))
        Net_Capsules.CPS_DeleteMedia(Req, "C6Media\A.cpsx", g)
        Assert.Throws(Of EntryNotFoundException)(Function() Net_Capsules.CPS_GetMedia(New MediaFileRequest With {.CapsulePath = "C6Media\A.cpsx", .MediaGuid = g}))
    End Sub

    <Fact>
    Public Sub MediaOfTheSameGuidIsReplaced()
        NewCapsule("C6Replace\A.cpsx")
        Dim g = Guid.NewGuid
        Net_Capsules.CPS_AddMedia(New MediaFileInfo With {.CapsulePath = "C6Replace\A.cpsx", .MediaGuid = g, .FileName = "a.png", .Stream = Bytes("1")})
        Net_Capsules.CPS_AddMedia(New MediaFileInfo With {.CapsulePath = "C6Replace\A.cpsx", .MediaGuid = g, .FileName = "dir\b.png", .Stream = Bytes("2")})
        Dim m = Net_Capsules.CPS_GetMedia(New MediaFileRequest With {.CapsulePath = "C6Replace\A.cpsx", .MediaGuid = g})
        Assert.Equal("b.png", m.FileName)
        Assert.Equal("2", Text(m.Stream))
        Assert.Throws(Of FileNotFoundException)(Function() Net_Capsules.CPS_IsMediaChanged(Req, "C6Replace\None.cpsx", g, Now))
    End Sub

#End Region

#Region "Globalization"

    <Fact>
    Public Sub TranslationsAreStoredAndServed()
        Net_Capsules.CPS_SaveGlobalizationStrings(New List(Of String) From {"C7 Sales"})
        Net_Capsules.CPS_UpdateGlobalizationStrings(Req, "C7it", Now, New List(Of BoardUtilities.TypedPair(Of String, String)) From {New BoardUtilities.TypedPair(Of String, String) With {.First = "C7 Sales", .Second = "Vendite"}})
        Assert.Contains("C7it", Net_Capsules.CPS_GlobalizationGetAvailableFiles(Req, "C7it"))
        Dim d = Net_Capsules.CPS_GetGlobalizationDictionary(New GlobalizationDictionaryRequest With {.Language = "C7it", .LastUpdateDateTime = Date.MinValue})
        Assert.Contains("Vendite", Text(d.Stream))
        Net_Capsules.CPS_DeleteGlobalizationFile(Req, "C7it")
        Assert.DoesNotContain("C7it", Net_Capsules.CPS_GlobalizationGetAvailableFiles(Req, "C7it"))
    End Sub

    <Fact>
    Public Sub StaleCopiesAreRefusedAndNotSentAgain()
        Dim pairs = New List(Of BoardUtilities.TypedPair(Of String, String)) From {New BoardUtilities.TypedPair(Of String, String) With {.First = "C7 Cost", .Second = "Coste"}}
        Net_Capsules.CPS_UpdateGlobalizationStrings(Req, "C7es", Now, pairs)
        Dim d = Net_Capsules.CPS_GetGlobalizationDictionary(New GlobalizationDictionaryRequest With {.Language = "C7es", .LastUpdateDateTime = Date.MinValue})
        Assert.Equal(0L, Net_Capsules.CPS_GetGlobalizationDictionary(New GlobalizationDictionaryRequest With {.Language = "C7es", .LastUpdateDateTime = d.LastUpdateDateTime}).Stream.Length)
        Assert.Throws(Of InvalidOperationException)(Sub() Net_Capsules.CPS_UpdateGlobalizationStrings(Req, "C7es", d.LastUpdateDateTime.AddMinutes(-1), pairs))
        Net_Capsules.CPS_SaveGlobalizationStrings(New List(Of String) From {"C7 Cost", "C7 Cost"})
        Dim words = File.ReadAllText(Path.Combine(TestEngine.BoardFolder, "Dataset", "Localization", "Words.xml"))
        ' Splitting on "C7 Cost" gives one piece more than the number of occurrences: one
        ' occurrence gives 2 pieces, so 2 - 1 = 1. This proves that saving the duplicate pair
        ' stored the word only once.
        Assert.Equal(1, words.Split({"C7 Cost"}, StringSplitOptions.None).Length - 1)
    End Sub

#End Region

End Class
