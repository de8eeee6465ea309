Imports System.IO.Compression
Imports System.Text
Imports BoardCapsuleManager
Imports BoardSharedStructures
Imports BoardSharedStructures.Globalization
Imports BoardSharedStructures.Security

Public Class CapsuleTests

#Region "Helpers"

    Private Shared Function Req() As ClientRequestWithFilters
        Return TestEngine.Request()
    End Function

    Private Shared Function Bytes(ByVal Text As String) As Stream
        Return New MemoryStream(Encoding.UTF8.GetBytes(Text))
    End Function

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
        Dim r As ClientRequest = Req()
        NetTask.oUsrList(Name) = New COMMON_TYPES_NET.oUsrType With {.UserName = Name, .SecProfile = Profile, .IsActive = True, .FirstLogin = Now, .LastActivityTime = Now}
        Threading.Thread.CurrentPrincipal = New System.Security.Principal.GenericPrincipal(New BoardIdentity(Name), New String() {})
        Try
            Action(r)
        Finally
            NetTask.oUsrList.TryRemove(Name, Nothing)
            TestEngine.UseTestPrincipal()
        End Try
    End Sub

    Private Shared Function Profile(Optional ByVal License As LicenseType = LicenseType.Full) As BoardSecurityProfile
        Return New BoardSecurityProfile With {.License = License}
    End Function

#End Region

#Region "C1 tree"

    <Fact>
    Public Sub C1_FoldersAndCapsulesAreMadeRenamedAndDeleted()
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

#End Region

#Region "C2 capsule files"

    <Fact>
    Public Sub C2_CapsuleIsSavedReadDownloadedAndUploaded()
        NewCapsule("C2Files\A.cpsx", "<Capsule Name='A'/>")
        Assert.Equal("<Capsule Name='A'/>", Text(Net_Capsules.CPS_GetCapsule(New CapsuleFileRequest With {.CapsulePath = "C2Files\A.cpsx"}).Stream))
        Dim file = Net_Capsules.CPS_DownloadCapsuleFile(New CapsuleFileRequest With {.CapsulePath = "C2Files\A.cpsx"})
        Net_Capsules.CPS_UploadCapsuleFile(New CapsuleFileInfo With {.CapsulePath = "C2Files\B.cpsx", .Stream = file.Stream})
        Dim content = Net_Capsules.CPS_GetCapsuleContent(New CapsuleContentRequest With {.CapsulePath = "C2Files\B.cpsx", .SubPath = "Capsule.bcps"})
        Assert.Equal("<Capsule Name='A'/>", Text(content.Stream))
    End Sub

#End Region

#Region "C3 screens"

    <Fact>
    Public Sub C3_ScreenIsSavedReadAndDeleted()
        NewCapsule("C3Screens\A.cpsx")
        Dim g = Guid.NewGuid
        Net_Capsules.CPS_SaveScreen(New ScreenFileInfo With {.CapsulePath = "C3Screens\A.cpsx", .ScreenGuid = g, .Stream = Bytes("<Screen/>")})
        Assert.Equal("<Screen/>", Text(Net_Capsules.CPS_GetScreen(New ScreenFileRequest With {.CapsulePath = "C3Screens\A.cpsx", .ScreenGuid = g, .CachingId = "c"}).Stream))
        Assert.NotEmpty(Net_Capsules.CPS_GetScreenModifiedDate(Req, "C3Screens\A.cpsx", g))
        Net_Capsules.CPS_DeleteScreen(Req, "C3Screens\A.cpsx", g)
        Assert.Equal(String.Empty, Net_Capsules.CPS_GetScreenModifiedDate(Req, "C3Screens\A.cpsx", g))
    End Sub

#End Region

#Region "C4 locks and properties"

    <Fact>
    Public Sub C4_CapsuleLockHoldsAgainstOthersUntilReleased()
        NewCapsule("C4Locks\A.cpsx")
        Assert.Equal(1, Net_Capsules.CPS_LockCapsule(Req, "C4Locks\A.cpsx"))
        AsUser("c4other", Profile, Sub(q) Assert.Equal(0, Net_Capsules.CPS_LockCapsule(q, "C4Locks\A.cpsx")))
        Net_Capsules.CPS_UnlockCapsule(Req, "C4Locks\A.cpsx")
        AsUser("c4other", Profile, Sub(q) Assert.Equal(1, Net_Capsules.CPS_LockCapsule(q, "C4Locks\A.cpsx")))
    End Sub

    <Fact>
    Public Sub C4_UserAndTilePropertiesAreKept()
        NewCapsule("C4Props\A.cpsx")
        Net_Capsules.CPS_SaveCapsulesProperties(Req, "C4Props\A.cpsx", New CapsuleUserPropertiesShared With {.IsFavorite = True})
        Net_Capsules.CPS_SaveOpenedTime(Req, "C4Props\A.cpsx")
        Dim p = Net_Capsules.CPS_GetCapsulesProperties(Req)("C4Props\A.cpsx")
        Assert.True(p.IsFavorite)
        Assert.True(p.LastOpenedTime > Now.AddMinutes(-1))
        Net_Capsules.CPS_SaveCapsuleTileProperties(Req, "C4Props\A.cpsx", New CapsuleTileProperties With {.Title = "Sales"})
        Assert.Equal("Sales", Net_Capsules.CPS_GetCapsuleTileProperties(Req, "C4Props\A.cpsx").Title)
    End Sub

#End Region

#Region "C5 procedures"

    <Fact>
    Public Sub C5_CapsuleProcedureIsSavedLoadedAndDeleted()
        NewCapsule("C5Proc\A.cpsx")
        Net_Capsules.PRO_SaveCapsuleProcedure(Req, "C5Proc\A.cpsx", "P1", "<Procedure Name='P1'/>")
        Assert.Equal("<Procedure Name='P1'/>", Net_Capsules.PRO_LoadCapsuleProcedure(Req, "C5Proc\A.cpsx", "P1"))
        Net_Capsules.PRO_DeleteCapsuleProcedure(Req, "C5Proc\A.cpsx", "P1")
        Assert.Throws(Of EntryNotFoundException)(Function() Net_Capsules.PRO_LoadCapsuleProcedure(Req, "C5Proc\A.cpsx", "P1"))
    End Sub

    <Fact>
    Public Sub C5_DatabaseProcedureIsSavedAndListed()
        Net_Database.DTB_TimeSet(TestEngine.Request("C5Db"), New DBManagement.DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
        Net_Capsules.PRO_SaveDatabaseProcedure(Req, "P1", "C5Db", "<Procedure Name='Load sales'/>")
        Assert.Equal({"Load sales"}, Net_Capsules.PRO_GetDatabaseProcedures(Req, "C5Db"))
        Assert.Equal("<Procedure Name='Load sales'/>", Net_Capsules.PRO_LoadDatabaseProcedure(Req, "P1", "C5Db"))
        Net_Capsules.PRO_DeleteDatabaseProcedure(Req, "P1", "C5Db")
        Assert.Empty(Net_Capsules.PRO_GetDatabaseProcedures(Req, "C5Db"))
    End Sub

    <Fact>
    Public Sub C5_FailedProcedureIsFrozenAndRunAgain()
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

#End Region

#Region "C6 media"

    <Fact>
    Public Sub C6_MediaIsAddedReadAndDeleted()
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

#End Region

#Region "C7 globalization"

    <Fact>
    Public Sub C7_TranslationsAreStoredAndServed()
        Net_Capsules.CPS_SaveGlobalizationStrings(New List(Of String) From {"C7 Sales"})
        Net_Capsules.CPS_UpdateGlobalizationStrings(Req, "C7it", Now, New List(Of BoardUtilities.TypedPair(Of String, String)) From {New BoardUtilities.TypedPair(Of String, String) With {.First = "C7 Sales", .Second = "Vendite"}})
        Assert.Contains("C7it", Net_Capsules.CPS_GlobalizationGetAvailableFiles(Req, "C7it"))
        Dim d = Net_Capsules.CPS_GetGlobalizationDictionary(New GlobalizationDictionaryRequest With {.Language = "C7it", .LastUpdateDateTime = Date.MinValue})
        Assert.Contains("Vendite", Text(d.Stream))
        Net_Capsules.CPS_DeleteGlobalizationFile(Req, "C7it")
        Assert.DoesNotContain("C7it", Net_Capsules.CPS_GlobalizationGetAvailableFiles(Req, "C7it"))
    End Sub

#End Region

End Class
