' Runs procedure steps through Net_Procedure and Net_Valet, each test on its own named database.
' MakeDb here gives Customer three members with codes and descriptions and a Sales cube by
' Customer with no data; TestEngine.RevenueDatabase supplies data where values are needed. Extract
' and backup tests read the files the engine wrote under TestEngine.BoardFolder. Tests on outside
' sources check only the error. Valet calls run inside WithValet, which grants the user's
' AllowValet only for the call.
Imports BoardSharedStructures
Imports BoardUtilities

''' <summary>Procedure steps: calculations and selections, extract and reload, backup,
''' outside sources, Valet and predictive runs, each through its Net_* entry point.</summary>
Public Class ProcedureTests

    Private Const Cust As Integer = 11

    Private Shared Function Req(db As String) As ClientRequestWithFilters
        Return TestEngine.Request(db)
    End Function

    ''' <summary>A database with the entity Customer (idx 11, members C1..C3) and the cube V001 "Sales" by Customer.</summary>
    Private Shared Sub MakeDb(db As String)
        Net_Database.DTB_TimeSet(Req(db), New DBManagement.DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 4, .DescWidth = 10, .MaxItemNumber = 100}, DBActionEnum.Add)
        Net_Database.DTB_EntitiesDefinitionSet(Req(db), Nothing, ents, -1, False)
        Dim c As New Cube With {.Idx = -1, .Extended = "Sales", .DataType = DataTypeEnum.Floating}
        c.Version.Add(New CubeVersion With {.VersionNumber = 1})
        c.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = Cust})
        Net_Database.DTB_CubeDefine(Req(db), c, CubeVersionsCreationMode.None, Nothing, False, False)
        Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
        For i = 1 To 3
            ' Element index 0 with Insert lets the engine number the members. Codes C1 to C3 and
            ' descriptions Cust 1 to Cust 3 are what the extract tests expect back, in that order.
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, "C" & i, "Cust " & i), DBActionEnum.Insert))
        Next
        Net_Database.DTB_EntityElementsSet(Req(db), Cust, els)
    End Sub

    ''' <summary>
    ''' Folder where extracts of db are written: Dataset\db under the board folder.
    ''' </summary>
    Private Shared Function DatasetFolder(db As String) As String
        Return Path.Combine(TestEngine.BoardFolder, "Dataset", db)
    End Function

    ' Calculations and selections

    <Fact>
    Public Sub SelectionAnswersWithAnActionResponse()
        MakeDb("C2Sel")
        Dim r = Net_Procedure.FLW_Selection(Req("C2Sel"), False, "P", "")
        Assert.IsType(Of ActionResponse)(r)
    End Sub

    <Fact>
    Public Sub DataFlowComputesItsAlgorithmOnTheCubeCells()
        TestEngine.RevenueDatabase("C2Flow")
        Dim lay As New CoreLayout With {.DatabaseName = "C2Flow"}
        lay.ByRowIdx.Add(Cust)
        ' The block's Algorithm a*2 doubles each cell of V001; no Position is set, and the row
        ' entity is Customer.
        Dim b As New InfocubeBlock With {.BlockType = EngineConstants.T_INFOCUBE, .CubeName = "V001", .DatabaseName = "C2Flow", .Algorithm = "a*2"}
        lay.Blocks.Add(b.ID, b)
        Net_Procedure.FLW_DataFlow(Req("C2Flow"), "P", "", lay, False, False, False)
        Assert.Equal(407.0, CDbl(Net_Procedure.FLW_GetCubeValue(Req("C2Flow"), "P", "", "V001"))) ' (150 + 45.5 + 8) * 2
    End Sub

    <Fact>
    Public Sub EntitiesByTreeListsTheTimeTreeOnly()
        MakeDb("C2Tree")
        ' For tree 1, the list holds entities 1 and 6 but not Customer, which has no relation to
        ' the time entities.
        Dim l = Net_Procedure.FLW_GetEntitiesByTree(Req("C2Tree"), "P", "", 1)
        Assert.Contains(1, l)
        Assert.Contains(6, l)
        Assert.DoesNotContain(Cust, l)
    End Sub

    ' Extract, reload, data mart

    <Fact>
    Public Sub ExtractEntityWritesCodesAndDescriptionsWithItsCfg()
        MakeDb("C2Ext")
        ' The file starts with a header holding the entity name twice, then one code, tab,
        ' description line per member. A .Cfg with the same base name is written beside it.
        Net_Procedure.FLW_ExtractEntity(Req("C2Ext"), "P", "", Cust, "C2cust.txt", True)
        Dim lines = File.ReadAllLines(Path.Combine(DatasetFolder("C2Ext"), "C2cust.txt"))
        Assert.Equal({"Customer" & vbTab & "Customer", "C1" & vbTab & "Cust 1", "C2" & vbTab & "Cust 2", "C3" & vbTab & "Cust 3"}, lines)
        Assert.True(File.Exists(Path.Combine(DatasetFolder("C2Ext"), "C2cust.Cfg")))
    End Sub

    ' An entity with no parent entity is extracted as a tree of its own members.
    <Fact>
    Public Sub ExtractTreeOfAnEntityWithNoParentWritesItsMembers()
        MakeDb("C2TreeExt")
        Net_Procedure.FLW_ExtractTree(Req("C2TreeExt"), "P", "", Cust, "C2tree.txt", True)
        Dim lines = File.ReadAllLines(Path.Combine(DatasetFolder("C2TreeExt"), "C2tree.txt"))
        Assert.Equal({"Customer" & vbTab & "Customer", "C1" & vbTab & "Cust 1", "C2" & vbTab & "Cust 2", "C3" & vbTab & "Cust 3"}, lines)
    End Sub

    <Fact>
    Public Sub AllTreesExtractWritesEachEntityUnderItsInternalName()
        MakeDb("C2Round")
        ' Each tree is written to All\Trees under its internal name, D followed by the entity
        ' index in three digits, so Customer becomes D011.csv and D011.Cfg.
        Net_Procedure.FLW_AllTreesExtract(Req("C2Round"), "P", "", "", True)
        Dim trees = Path.Combine(DatasetFolder("C2Round"), "All", "Trees")
        Assert.Equal("C3" & vbTab & "Cust 3", File.ReadAllLines(Path.Combine(trees, "D011.csv")).Last())
        Assert.Equal("Code0000100000D011Customer", File.ReadAllLines(Path.Combine(trees, "D011.Cfg")).First())
    End Sub

    <Fact>
    Public Sub ReloadWithoutAnExtractFolderEndsWithAClearError()
        MakeDb("C2NoExt")
        ' No extract was ever made for C2NoExt, so the reload finds no folder, and its message
        ' carries the Folder_does_not_exists key.
        Dim ex = Assert.Throws(Of BoardServerException)(Sub() Net_Procedure.FLW_AllCubesReload(Req("C2NoExt"), "P", "", "", False, False))
        Assert.Contains("Folder_does_not_exists", ex.Message)
    End Sub

    ' Backup, restore, crawler, cluster

    <Fact>
    Public Sub BackupThenRestoreByName()
        MakeDb("C2Bk")
        ' Backup root; this database's backup lands in _Backup\C2Bk.hbmp, where bm1Hdr.dat is
        ' looked for.
        Dim bk = BEng_DB.pathBASE & "\Database\_Backup"
        Net_Procedure.FLW_DbBackup(Req("C2Bk"), "P", "", bk, 0)
        Assert.True(File.Exists(Path.Combine(TestEngine.BoardFolder, "Database", "_Backup", "C2Bk.hbmp", "bm1Hdr.dat")))
        Assert.NotNull(Net_Procedure.FLW_DbRestore(Req("C2Bk"), "P", "", "C2Bk").DD)
    End Sub

    <Fact>
    Public Sub RestoreWithoutABackupEndsWithBackupDirectoryError()
        MakeDb("C2NoBk")
        ' No backup was taken for C2NoBk, so the restore has nothing to read.
        Dim ex = Assert.Throws(Of BoardServerException)(Sub() Net_Procedure.FLW_DbRestore(Req("C2NoBk"), "P", "", "C2NoBk"))
        Assert.Contains("BackupDirectoryError", ex.Message)
    End Sub

    ' Outside sources (no SQL Server, SSAS or BW here)

    <Fact>
    Public Sub FastTrackWithoutASourceEndsWithDatabaseNotAvailable()
        MakeDb("C2Ftk")
        ' An empty FastTrackConfiguration names no source that could be reached.
        Dim ex = Assert.Throws(Of BoardServerException)(Sub() Net_Procedure.FLW_FastTrackEXEC(Req("C2Ftk"), "P", "", New FastTrack.FastTrackConfiguration, "C2ftk"))
        Assert.Contains("FastTrackDatabaseNotAvailable", ex.Message)
    End Sub

    ' Valet

    Private Shared Function WithValet(Of T)(f As Func(Of T)) As T
        ' Turns on AllowValet in the user's security profile, runs f, and turns it off in Finally
        ' even when f throws. The flag is always left False, whatever it was before.
        Dim u = NetTask.oUsrList(TestEngine.TestUser)
        u.SecProfile.AllowValet = True
        Try
            Return f()
        Finally
            u.SecProfile.AllowValet = False
        End Try
    End Function

    ' A blend in flat mode keeps the mode as the database default, read back from its file once the memory copy is gone.
    <Fact>
    Public Sub ValetFlatModeBlendIsKeptAsTheDatabaseDefault()
        MakeDb("C2Vlt")
        ' Before any blend, the database has no standard parameters.
        Assert.Null(Net_Valet.VLT_GetDtbStandardParams(Req("C2Vlt")))
        ' The csv goes into the shared FastTrack folder, and the file list is read before the file
        ' is opened by name.
        File.WriteAllText(Path.Combine(TestEngine.BoardFolder, "Dataset", "FastTrack", "C2flat.csv"), "Customer;Sales" & vbLf & "C1;1" & vbLf & "C2;2" & vbLf)
        Net_Valet.VLT_GetValetFilesAtConnect(Req("C2Vlt"))
        Dim v = WithValet(Function() Net_Valet.VLT_ManageSharedFile(Req("C2Vlt"), "C2flat.csv", False, True, False, False, ""))
        WithValet(Function() Net_Valet.VLT_DtbBlend(Req("C2Vlt"), v.Params, True))
        Assert.True(File.Exists(Path.Combine(TestEngine.BoardFolder, "Database", "C2Vlt.hbmp", "FastTrackFilters.dat")))
        Net_Database.DTB_Unload(Req("C2Vlt"), True)
        Assert.True(WithValet(Function() Net_Valet.VLT_GetDtbStandardParams(Req("C2Vlt"))).FlatMode)
    End Sub

    <Fact>
    Public Sub ValetPresetSaveNeedsTheUsersFilters()
        MakeDb("C2Pre")
        Dim user = NetTask.oUsrList(TestEngine.TestUser)
        Dim kept = user.UserValetFilters
        ' The user's filters are cleared for the test and put back in Finally. With none, the save
        ' returns False and no preset under that name is listed.
        user.UserValetFilters = Nothing
        Try
            Assert.False(WithValet(Function() Net_Valet.VLT_SharedFilterSave(Req("C2Pre"), "C2preset")))
            Assert.DoesNotContain("C2preset", WithValet(Function() Net_Valet.VLT_SharedFiltersGetProtocolNames(Req("C2Pre"))))
        Finally
            user.UserValetFilters = kept
        End Try
    End Sub

    <Fact>
    Public Sub ValetFilesListTheSharedFastTrackFolderSpreadsheetsFirst()
        MakeDb("C2Files")
        Dim folder = Path.Combine(TestEngine.BoardFolder, "Dataset", "FastTrack")
        File.WriteAllText(Path.Combine(folder, "C2a.json"), "{}")
        File.WriteAllText(Path.Combine(folder, "C2b.csv"), "Customer;Sales" & vbLf & "C1;5")
        File.WriteAllText(Path.Combine(folder, "C2c.csv~"), "")
        ' Only names starting with C2 are kept, so files from other tests in the shared folder do
        ' not disturb the order check.
        Dim l = Net_Valet.VLT_GetValetFilesAtConnect(Req("C2Files")).Where(Function(f) f.StartsWith("C2")).ToList()
        ' The csv comes before the json, and the file ending in ~ is not listed.
        Assert.Equal({"C2b.csv", "C2a.json"}, l)
    End Sub

    ' Predictive scenarios and clustering

    <Fact>
    Public Sub PredictiveRunOfAnUnknownScenarioFailsQuietly()
        MakeDb("C2Beam")
        ' An unknown scenario name and an unknown clustering name both return a result whose
        ' Succeeded is False instead of throwing.
        Assert.False(Net_Procedure.FLW_BeamPredictiveRunByScenarioName(Req("C2Beam"), False, "none", False, "P", "").Succeeded)
        Assert.False(Net_Procedure.FLW_BeamClusteringRunByClusteringName(Req("C2Beam"), False, "none", "P", "").Succeeded)
    End Sub

End Class
