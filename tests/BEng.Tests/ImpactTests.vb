Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

Public Class ImpactTests

    Public Sub New()
        TestEngine.Start()
    End Sub

    ''' <summary>Creates database Name with an entity Customer (idx 11) of members C1 "Acme North" and C2 "Acme South", and a cube V001 "Sales" by Month and Customer; the entity files are written at once.</summary>
    Private Shared Sub MakeDb(Name As String)
        Dim was = ServerSettings.Default.SavingPolicy
        ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Immediate
        Try
            Net_Database.DTB_TimeSet(TestEngine.Request(Name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
            Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
            ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
            Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(Name), Nothing, ents, -1, False)
            Dim cube As New Cube With {.Idx = -1, .Extended = "Sales", .DataType = DataTypeEnum.Num}
            Dim v As New CubeVersion With {.VersionNumber = 1}
            v.Dimensions.Add(New Dimension With {.EntityIdx = 1})
            v.Dimensions.Add(New Dimension With {.EntityIdx = 11})
            cube.Version.Add(v)
            Net_Database.DTB_CubeDefine(TestEngine.Request(Name), cube, CubeVersionsCreationMode.None, Nothing, False, False)
            Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, "C1", "Acme North"), DBActionEnum.Insert))
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, "C2", "Acme South"), DBActionEnum.Insert))
            Net_Database.DTB_EntityElementsSet(TestEngine.Request(Name), 11, els)
        Finally
            ServerSettings.Default.SavingPolicy = was
        End Try
    End Sub

#Region "Job 11: impact analysis"

    ''' <summary>Runs the start's indexing again (its file watchers take no backslash path under Mono) and waits until Db is in the index.</summary>
    Private Shared Sub Reindex(Db As String)
        ImpactAnalysis.InitializeCpsIndexing()
        Dim limit = Now.AddSeconds(30)
        Do
            Threading.Thread.Sleep(100)
            Dim s = Net_Interface.NET_GetScreenImpactAnalysisStructure(TestEngine.Request(""))
            If s IsNot Nothing AndAlso s.ContainsKey(Db) Then Return
        Loop While Now < limit
        Throw New TimeoutException(Db & " was not indexed")
    End Sub

    Private Shared Function Impact(Db As String, Type As DBItemTypeEnum, Idx As Integer) As List(Of ImpactAnalysisEntry)
        Return Net_Interface.NET_AnalyzeImpact(TestEngine.Request(""), Db, New DataBaseItem With {.Idx = Idx, .ItemType = Type})
    End Function

    Private Shared Sub SaveProcedure(Db As String, Name As String, Xml As String)
        Net_Capsules.PRO_SaveDatabaseProcedure(TestEngine.Request(""), Name, Db, Xml)
    End Sub

    <Fact>
    Public Sub I11_ProcedureUsesOfEntityAndCubeAreFound()
        MakeDb("I11Db")
        SaveProcedure("I11Db", "P1", "<Procedure Name='Load' Description='Nightly'><Step DatabaseName='I11Db' EntityIdx='11' CubeName='V001'/></Procedure>")
        Reindex("I11Db")
        Dim p = Assert.IsType(Of DatabaseProcedureEntry)(Impact("I11Db", DBItemTypeEnum.Entity, 11).Single)
        Assert.Equal({"Load", "Nightly", "I11Db"}, {p.ProcedureName, p.ProcedureDescription, p.DatabaseName})
        Assert.Equal("Load", CType(Impact("I11Db", DBItemTypeEnum.InfoCube, 1).Single, DatabaseProcedureEntry).ProcedureName)
        Dim s = Net_Interface.NET_GetScreenImpactAnalysisStructure(TestEngine.Request(""))
        Assert.Equal(2, s("I11Db").Count)
    End Sub

    ' Every element with DatabaseName opens a scope, nested scopes index their elements under each
    ' database; details come from data-flow elements only; a procedure without a name, a
    ' non-numeric entity and a system database are left out.
    <Fact>
    Public Sub I11_ProcedureScopesDetailsAndSkips()
        MakeDb("I11Scope")
        SaveProcedure("I11Scope", "P1", "<Procedure Name='Flow'><DataFlow DatabaseName='I11Scope' Detail='into Sales'><Step DatabaseName='I11Other' EntityIdx='12'/><Step EntityIdx='x'/></DataFlow><Step DatabaseName='~Sys' EntityIdx='11'/></Procedure>")
        SaveProcedure("I11Scope", "P2", "<Procedure><Step DatabaseName='I11Scope' EntityIdx='11'/></Procedure>")
        Reindex("I11Scope")
        Dim p = CType(Impact("I11Scope", DBItemTypeEnum.Entity, 12).Single, DatabaseProcedureEntry)
        Assert.Equal({"Flow", "into Sales"}, {p.ProcedureName, p.Details})
        Assert.Null(Impact("I11Scope", DBItemTypeEnum.Entity, 11))
        Assert.Null(Impact("I11Other", DBItemTypeEnum.Entity, 12))
        Assert.Null(Impact("~Sys", DBItemTypeEnum.Entity, 11))
        Assert.Null(Impact("I11None", DBItemTypeEnum.Entity, 11))
    End Sub

    ' A database named in the AvoidIndexingDBs setting is not indexed.
    <Fact>
    Public Sub I11_DatabasesToAvoidAreNotIndexed()
        MakeDb("I11Avoid")
        MakeDb("I11Keep")
        SaveProcedure("I11Avoid", "P1", "<Procedure Name='A'><Step DatabaseName='I11Avoid' EntityIdx='11'/></Procedure>")
        SaveProcedure("I11Keep", "P1", "<Procedure Name='K'><Step DatabaseName='I11Keep' EntityIdx='11'/></Procedure>")
        Dim was = ServerSettings.Default.AvoidIndexingDBs
        ServerSettings.Default.AvoidIndexingDBs = "I11Avoid; Other"
        Try
            Reindex("I11Keep")
        Finally
            ServerSettings.Default.AvoidIndexingDBs = was
        End Try
        Assert.Null(Impact("I11Avoid", DBItemTypeEnum.Entity, 11))
    End Sub

#End Region

#Region "Job 15: crawler"

    Private Shared Sub Scan(Db As String)
        Net_Procedure.FLW_CrawlerScan(TestEngine.Request(Db), "scan", "", New List(Of String) From {Db}, True)
    End Sub

    Private Shared Function Grid(r As LayoutResponse) As String
        Dim s = ""
        For i = 0 To r.Values.GetLength(0) - 1
            For j = 0 To r.Values.GetLength(1) - 1
                s &= CStr(r.Values(i, j)) & ";"
            Next
            s &= vbLf
        Next
        Return s
    End Function

    <Fact>
    Public Sub I15_ScannedMemberIsFoundWithItsLayoutAndSelection()
        MakeDb("I15Db")
        Scan("I15Db")
        Dim found = Net_Crawler.CRW_Find(TestEngine.Request("I15Db"), "Acme")(CrawlerSourceEnum.SrcDDv)
        Assert.Equal({"C1", "C2"}, found.Select(Function(f) CType(f.Second, CrawlerMemberResult).MemberCode))
        Dim south = found.Single(Function(f) CType(f.Second, CrawlerMemberResult).MemberDesc = "Acme South")
        Dim sel = Net_Crawler.CRW_GetSelect(TestEngine.Request("I15Db"), south.First, 0, 0)
        Assert.Equal({11, 2}, {sel.EntityIdx, sel.ElementsList.Single.ElementIdx})
        Dim lay = Net_Crawler.CRW_GetLayout(TestEngine.Request("I15Db"), south.First, 0)
        Assert.Equal("V001", CType(lay.Blocks.Values.Single, InfocubeBlock).CubeName)
        lay.RowShowAll = True
        Dim id = Guid.NewGuid
        Dim args As New GenericSerializableHashtable(Of Guid, ExecuteLayoutArgument)
        args.Add(id, New ExecuteLayoutArgument With {.DBName = "I15Db", .Layout = lay})
        Dim r = Net_Interface.NET_LayoutToScreen(TestEngine.Request("I15Db"), args, id)(id)
        Assert.Equal(BoardErrorCodes.NoError, r.ErrorCode)
        Assert.Contains("Acme North", Grid(r))
        Assert.Contains("Acme South", Grid(r))
    End Sub

    ' Cubes and entities of the current database are found by prefix and by contained text;
    ' an explicit entity and member skip the ID; an unknown ID is refused.
    <Fact>
    Public Sub I15_CubesEntitiesAndExplicitIndexes()
        MakeDb("I15Find")
        Scan("I15Find")
        Dim rq = TestEngine.Request("I15Find")
        Assert.Equal(1, CType(Net_Crawler.CRW_Find(rq, "ales")(CrawlerSourceEnum.Cube).Single.Second, CrawlerCubeResult).CubeIdx)
        Assert.Equal(11, CType(Net_Crawler.CRW_Find(rq, "Cust")(CrawlerSourceEnum.SrcDDe).Single.Second, CrawlerEntityResult).EntityIdx)
        Assert.Empty(Net_Crawler.CRW_Find(rq, "Nothing here").Values.SelectMany(Function(l) l))
        Assert.Equal(11, Net_Crawler.CRW_GetLayout(rq, Guid.Empty, 11).Entities.Single.EntityIdx)
        Assert.Equal(1, Net_Crawler.CRW_GetSelect(rq, Guid.NewGuid, 11, 1).ElementsList.Single.ElementIdx)
        Assert.Throws(Of KeyNotFoundException)(Function() Net_Crawler.CRW_GetSelect(rq, Guid.NewGuid, 11, 0))
    End Sub

#End Region

#Region "Nexel"

    ''' <summary>A layout by customer: block 1 the cube Sales (nothing behind the closed cube gate), block 2 the algorithm 1+2, block 3 the Nexel rule Formula.</summary>
    Private Shared Function NexelLayout(Db As String, Formula As String) As CoreLayout
        Dim lay As New CoreLayout With {.Title = "I Nexel", .DatabaseName = Db, .RowShowAll = True}
        Dim c As New InfocubeBlock With {.Position = 0, .CubeName = "V001"}
        Dim a As New AlgorithmBlock With {.BlockType = T_ALGO, .Position = 1, .Algorithm = "1+2"}
        Dim n As New AlgorithmBlock With {.BlockType = T_ALGO, .Position = 2, .Algorithm = "5", .PointAndClickMode = PointAndClickMode.RuleByLayoutRowColumn, .PointAndClickFormula = Formula}
        lay.Blocks.Add(c.ID, c)
        lay.Blocks.Add(a.ID, a)
        lay.Blocks.Add(n.ID, n)
        lay.ByRowIdx.Add(11)
        Return lay
    End Function

    <Fact>
    Public Sub NexelRuleIsComputedInPlace()
        MakeDb("INexel")
        Dim r = Net_Interface.NXL_NexelWriteInplace(TestEngine.Request("INexel"), NexelLayout("INexel", "=[2]*10"), Guid.NewGuid)
        Assert.Equal(BoardErrorCodes.NoError, r.ErrorCode)
        Assert.Contains("1;Acme North;3;30;" & vbLf & "2;Acme South;3;30;", Grid(r))
    End Sub

    <Fact>
    Public Sub NexelConfigurationIsSavedWrittenBackAndRemoved()
        MakeDb("INexelCfg")
        Dim rq = TestEngine.Request("INexelCfg")
        Net_Database.NXL_ConfigurationSave(rq, New NexelConfiguration With {.CoreLayout = NexelLayout("INexelCfg", "=[2]*10")}, "I1")
        Assert.Equal("I Nexel", Net_Database.NXL_ConfigurationsLoad(rq).Single.CoreLayout.Title)
        Dim a = Net_Procedure.FLW_NexelWriteBack(TestEngine.Request("INexelCfg"), "I1 flow", "", "I1", False, False)
        Assert.NotNull(a)
        Assert.ThrowsAny(Of Exception)(Function() Net_Procedure.FLW_NexelWriteBack(TestEngine.Request("INexelCfg"), "I2 flow", "", "I2", False, False))
        Assert.True(Net_Database.NXL_ConfigurationRemove(rq, "I1"))
        Assert.Empty(Net_Database.NXL_ConfigurationsLoad(rq))
    End Sub

#End Region

End Class
