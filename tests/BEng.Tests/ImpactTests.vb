' Checks that the server's impact analysis, crawler search and Nexel layouts find what small test
' databases, procedures and capsules define. MakeDb builds each database with a Customer entity at
' index 11 and a cube at index 1, and SaveProcedure or SaveCapsule then store items that point at
' them. Impact analysis runs in the background, so the impact tests poll through WaitFor and
' Impact until entries appear. Crawler tests call Scan before CRW_Find, because a search only sees
' what a scan has collected. Each test uses databases with names of its own, which keeps its index
' entries and crawler results apart from the other tests'.
Imports BoardCapsuleManager
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

Public Class ImpactTests

    Public Sub New()
        ' xUnit builds a new instance for each Fact, so the engine is started before every test.
        TestEngine.Start()
    End Sub

    ''' <summary>Creates database Name with an entity Customer (idx 11) of members C1 "Acme North" and C2 "Acme South", and a cube V001 "Sales" by Month and Customer; the entity files are written at once.</summary>
    Private Shared Sub MakeDb(Name As String)
        ' The shared saving policy is kept here and restored in the Finally, so a failing
        ' definition call still leaves the setting as it was for the tests that follow.
        Dim was = ServerSettings.Default.SavingPolicy
        ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Immediate
        Try
            ' The time range comes first; the entity, cube and element calls below all go to the
            ' same database through requests for Name.
            Net_Database.DTB_TimeSet(TestEngine.Request(Name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
            Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
            ' Idx -1 with Add asks the server to pick the index; the rest of the method, and every
            ' test, relies on it landing at 11.
            ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
            Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(Name), Nothing, ents, -1, False)
            ' Idx -1 again lets the server number the cube; the tests address it as InfoCube 1
            ' and, in blocks and procedures, as V001.
            Dim cube As New Cube With {.Idx = -1, .Extended = "Sales", .DataType = DataTypeEnum.Num}
            Dim v As New CubeVersion With {.VersionNumber = 1}
            ' The cube's dimensions are Month and then entity 11, so each value is a month and
            ' customer pair.
            v.Dimensions.Add(New Dimension With {.EntityIdx = TimeEnts.Month})
            v.Dimensions.Add(New Dimension With {.EntityIdx = 11})
            cube.Version.Add(v)
            Net_Database.DTB_CubeDefine(TestEngine.Request(Name), cube, CubeVersionsCreationMode.None, Nothing, False, False)
            Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
            ' Index 0 with Insert lets the server number the members; the crawler tests expect C1
            ' as element 1 and C2 as element 2, in insert order.
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, "C1", "Acme North"), DBActionEnum.Insert))
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, "C2", "Acme South"), DBActionEnum.Insert))
            Net_Database.DTB_EntityElementsSet(TestEngine.Request(Name), 11, els)
        Finally
            ServerSettings.Default.SavingPolicy = was
        End Try
    End Sub

#Region "Impact analysis"

    ''' <summary>Polls until Done holds: the watchers index a change half a minute after the last event.</summary>
    Private Shared Sub WaitFor(Done As Func(Of Boolean))
        ' The deadline is 60 seconds and each pass sleeps 500 ms before checking, so there are
        ' about 120 checks at most.
        Dim limit = Now.AddSeconds(60)
        Do
            Threading.Thread.Sleep(500)
            Try
                ' Exceptions are swallowed because Done often calls Count on an Impact result that
                ' is still Nothing before indexing, which throws until the entries exist.
                If Done() Then Return
            Catch ex As Exception
            End Try
        Loop While Now < limit
        ' The loop only ends without returning when the deadline passes.
        Throw New TimeoutException("not indexed")
    End Sub

    ''' <summary>
    ''' The request carries no database; Db picks the index instead. The tests expect Nothing for an
    ''' item that was never indexed and an empty list once its entries have been replaced.
    ''' </summary>
    Private Shared Function Impact(Db As String, Type As DBItemTypeEnum, Idx As Integer) As List(Of ImpactAnalysisEntry)
        Return Net_Interface.NET_AnalyzeImpact(TestEngine.Request(""), Db, New DataBaseItem With {.Idx = Idx, .ItemType = Type})
    End Function

    Private Shared Sub SaveProcedure(Db As String, Name As String, Xml As String)
        Net_Capsules.PRO_SaveDatabaseProcedure(TestEngine.Request(""), Name, Db, Xml)
    End Sub

    ''' <summary>Saves capsule Cps as a client does: its definition (home screen Id, procedure P1), the screen Id with the Blocks of database Db, and the procedure Proc.</summary>
    Private Shared Sub SaveCapsule(Cps As String, Db As String, Id As Guid, Name As String, Blocks As String, Proc As String)
        ' Id is both the only screen and the home screen, which the crawler reports as
        ' ThisIsTheHomeScreen.
        Dim c As New Capsule With {.HomeScreen = Id}
        c.ScreenList.Add(Id, Name)
        c.ProceduresList.Add("P1", "P1")
        Dim ms As New MemoryStream
        ' The capsule is serialized into memory. The position is reset so that CPS_SaveCapsule
        ' reads the stream from its start rather than from its end.
        Call New Runtime.Serialization.DataContractSerializer(GetType(Capsule)).WriteObject(ms, c)
        ms.Position = 0
        Net_Capsules.CPS_SaveCapsule(New CapsuleFileInfo With {.CapsulePath = Cps, .Stream = ms})
        ' Blocks is inserted as raw child elements of Screen, and DefaultDatabase names the
        ' database those blocks fall back to.
        Dim scr = "<Screen DefaultDatabase='" & Db & "' ScreenName='" & Name & "' Guid='" & Id.ToString & "'>" & Blocks & "</Screen>"
        Net_Capsules.CPS_SaveScreen(New ScreenFileInfo With {.CapsulePath = Cps, .ScreenGuid = Id, .Stream = New MemoryStream(Text.Encoding.UTF8.GetBytes(scr))})
        ' The procedure is saved as P1, the name listed in the capsule's ProceduresList.
        Net_Capsules.PRO_SaveCapsuleProcedure(TestEngine.Request(""), Cps, "P1", Proc)
    End Sub

    ' Procedures saved while the server runs: every element with DatabaseName opens a scope,
    ' nested scopes index their elements under each database; details come from data-flow
    ' elements only; a procedure without a name, a non-numeric entity, a system database and a
    ' database named in the AvoidIndexingDBs setting are left out.
    <Fact>
    Public Sub DatabaseProceduresAreFoundWithScopesDetailsAndSkips()
        MakeDb("I11Db")
        MakeDb("I11Scope")
        MakeDb("I11Avoid")
        ' I11Avoid is the database the test expects the AvoidIndexingDBs setting to exclude; its
        ' procedure is well formed, so only that setting can keep it out.
        SaveProcedure("I11Avoid", "P1", "<Procedure Name='A'><Step DatabaseName='I11Avoid' EntityIdx='11'/></Procedure>")
        SaveProcedure("I11Db", "P1", "<Procedure Name='Load' Description='Nightly'><Step DatabaseName='I11Db' EntityIdx='11' CubeName='V001'/></Procedure>")
        ' The DataFlow opens an I11Scope scope, so entity 12 is expected under I11Scope with
        ' Detail "into Sales". EntityIdx 'x' is not numeric, and the trailing Step opens a
        ' system-database scope of its own.
        SaveProcedure("I11Scope", "P1", "<Procedure Name='Flow'><DataFlow DatabaseName='I11Scope' Detail='into Sales'><Step DatabaseName='I11Other' EntityIdx='12'/><Step EntityIdx='x'/></DataFlow><Step DatabaseName='~Sys' EntityIdx='11'/></Procedure>")
        ' P2 has no Name, so entity 11 is expected to stay unindexed under I11Scope.
        SaveProcedure("I11Scope", "P2", "<Procedure><Step DatabaseName='I11Scope' EntityIdx='11'/></Procedure>")
        ' Both databases must be indexed before the asserts, since Impact gives Nothing until
        ' then.
        WaitFor(Function() Impact("I11Db", DBItemTypeEnum.Entity, 11) IsNot Nothing AndAlso Impact("I11Scope", DBItemTypeEnum.Entity, 12) IsNot Nothing)
        Dim p = Assert.IsType(Of DatabaseProcedureEntry)(Impact("I11Db", DBItemTypeEnum.Entity, 11).Single)
        Assert.Equal({"Load", "Nightly", "I11Db"}, {p.ProcedureName, p.ProcedureDescription, p.DatabaseName})
        ' The Step's CubeName V001 indexes the same procedure under cube 1 too.
        Assert.Equal("Load", CType(Impact("I11Db", DBItemTypeEnum.InfoCube, 1).Single, DatabaseProcedureEntry).ProcedureName)
        Dim s = Net_Interface.NET_GetScreenImpactAnalysisStructure(TestEngine.Request(""))
        ' The two keys for I11Db are entity 11 and cube 1, both reached from the one Step.
        Assert.Equal(2, s("I11Db").Count)
        p = CType(Impact("I11Scope", DBItemTypeEnum.Entity, 12).Single, DatabaseProcedureEntry)
        Assert.Equal({"Flow", "into Sales"}, {p.ProcedureName, p.Details})
        Assert.Null(Impact("I11Scope", DBItemTypeEnum.Entity, 11))
        Assert.Null(Impact("I11Other", DBItemTypeEnum.Entity, 12))
        Assert.Null(Impact("~Sys", DBItemTypeEnum.Entity, 11))
        ' I11None was never created, so nothing is indexed under it.
        Assert.Null(Impact("I11None", DBItemTypeEnum.Entity, 11))
        Assert.Null(Impact("I11Avoid", DBItemTypeEnum.Entity, 11))
    End Sub

    ' A capsule saved while the server runs: its screen is found under the cube and the entity of
    ' its blocks, its procedure under the cube it writes; saved again, its new entries replace
    ' the old ones.
    <Fact>
    Public Sub CapsuleScreenAndProcedureAreFoundAndReplaced()
        MakeDb("I11Cps")
        Dim g = Guid.NewGuid
        ' The screen has a cube block and an entity block, and the procedure writes cube V001.
        SaveCapsule("I11Cps\Home.cpsx", "I11Cps", g, "Sales review", "<InfoCubeBlock DatabaseName='I11Cps' CubeName='V001'/><EntityBlock DatabaseName='I11Cps' EntityIdx='11'/>", "<Procedure Name='Load'><Step DatabaseName='I11Cps' CubeName='V001'/></Procedure>")
        ' The cube gets two entries, the screen and the procedure. Until then Count throws on
        ' Nothing, and WaitFor absorbs that.
        WaitFor(Function() Impact("I11Cps", DBItemTypeEnum.InfoCube, 1).Count = 2)
        ' The index stores the capsule path lower-cased, with the platform separator in place of
        ' the backslash.
        Dim cps = Path.Combine("i11cps", "home.cpsx")
        Dim cube = Impact("I11Cps", DBItemTypeEnum.InfoCube, 1)
        Dim scr = cube.OfType(Of ScreenEntry).Single
        Assert.Equal({"Sales review", g.ToString, cps}, {scr.ScreenName, scr.ScreenID.ToString, scr.CapsulePath})
        Dim p = cube.OfType(Of CapsuleProcedureEntry).Single
        Assert.Equal({"Load", cps}, {p.ProcedureName, p.CapsulePath})
        Assert.Equal(g, CType(Impact("I11Cps", DBItemTypeEnum.Entity, 11).Single, ScreenEntry).ScreenID)
        Dim s = Net_Interface.NET_GetScreenImpactAnalysisStructure(TestEngine.Request(""))("I11Cps")
        ' The keys come in the order of the screen's blocks: the cube first, then the entity.
        Assert.Equal({"InfoCube 1", "Entity 11"}, s.Keys.Select(Function(k) k.ItemType.ToString & " " & k.Idx))
        ' The screen is saved again with the same Guid but only an entity block, and the procedure
        ' now writes entity 11.
        SaveCapsule("I11Cps\Home.cpsx", "I11Cps", g, "Store review", "<EntityBlock DatabaseName='I11Cps' EntityIdx='11'/>", "<Procedure Name='Load stores'><Step DatabaseName='I11Cps' EntityIdx='11'/></Procedure>")
        WaitFor(Function() Impact("I11Cps", DBItemTypeEnum.Entity, 11).Count = 2)
        ' The cube keeps an empty list, not Nothing, once its old entries have been replaced.
        Assert.Empty(Impact("I11Cps", DBItemTypeEnum.InfoCube, 1))
        Dim ent = Impact("I11Cps", DBItemTypeEnum.Entity, 11)
        Assert.Equal({"Store review", "Load stores"}, {ent.OfType(Of ScreenEntry).Single.ScreenName, ent.OfType(Of CapsuleProcedureEntry).Single.ProcedureName})
    End Sub

    ' Capsules under Pinboard, and those in a folder or file starting with an underscore, are left
    ' out of the running index, the full index and the crawler; a third with the same screen stays.
    <Fact>
    Public Sub PinboardAndUnderscoreCapsulesAreSkipped()
        MakeDb("I11Skip")
        Dim blocks = "<EntityBlock DatabaseName='I11Skip' EntityIdx='11'/>"
        ' All three capsules share the screen title and blocks, so only their paths decide what is
        ' skipped.
        SaveCapsule("Pinboard\Notes.cpsx", "I11Skip", Guid.NewGuid, "I11 skipped", blocks, "<Procedure Name='P'/>")
        SaveCapsule("I11Skip\_Draft.cpsx", "I11Skip", Guid.NewGuid, "I11 skipped", blocks, "<Procedure Name='P'/>")
        SaveCapsule("I11Skip\Control.cpsx", "I11Skip", Guid.NewGuid, "I11 skipped", blocks, "<Procedure Name='P'/>")
        Dim kept = {Path.Combine("i11skip", "control.cpsx")}
        WaitFor(Function() Impact("I11Skip", DBItemTypeEnum.Entity, 11).Count > 0)
        Assert.Equal(kept, Impact("I11Skip", DBItemTypeEnum.Entity, 11).OfType(Of ScreenEntry).Select(Function(e) e.CapsulePath))
        ' This rebuilds the full index from the stored capsules, and it must leave the same single
        ' entry as the running index.
        ImpactAnalysis.InitializeCpsIndexing()
        WaitFor(Function() Impact("I11Skip", DBItemTypeEnum.Entity, 11).Count > 0)
        Assert.Equal(kept, Impact("I11Skip", DBItemTypeEnum.Entity, 11).OfType(Of ScreenEntry).Select(Function(e) e.CapsulePath))
        Scan("I11Skip")
        ' The crawler reports the capsule's file name without folder or extension, so only Control
        ' appears.
        Dim found = Net_Crawler.CRW_Find(TestEngine.Request("I11Skip"), "I11 skipped")(CrawlerSourceEnum.SrcScr)
        Assert.Equal({"Control"}, found.Select(Function(f) CType(f.Second, CrawlerScreenResult).CpsxName))
    End Sub

#End Region

#Region "Crawler"

    Private Shared Sub Scan(Db As String)
        ' The scan covers only Db.
        Net_Procedure.FLW_CrawlerScan(TestEngine.Request(Db), "scan", "", New List(Of String) From {Db}, True)
    End Sub

    ''' <summary>
    ''' Every cell is followed by ";", even the last one, and each row ends with a line feed; values
    ''' 1, Acme North, 3, 30 give "1;Acme North;3;30;" and then a line feed.
    ''' </summary>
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
    Public Sub ScannedMemberIsFoundWithItsLayoutAndSelection()
        MakeDb("I15Db")
        Scan("I15Db")
        ' "Acme" matches the descriptions of both members, so the member source returns C1 and C2.
        Dim found = Net_Crawler.CRW_Find(TestEngine.Request("I15Db"), "Acme")(CrawlerSourceEnum.SrcDDv)
        Assert.Equal({"C1", "C2"}, found.Select(Function(f) CType(f.Second, CrawlerMemberResult).MemberCode))
        Dim south = found.Single(Function(f) CType(f.Second, CrawlerMemberResult).MemberDesc = "Acme South")
        ' The result's key leads to a selection of entity 11, element 2, which is Acme South, the
        ' second member inserted.
        Dim sel = Net_Crawler.CRW_GetSelect(TestEngine.Request("I15Db"), south.First, 0, 0)
        Assert.Equal({11, 2}, {sel.EntityIdx, sel.ElementsList.Single.ElementIdx})
        Dim lay = Net_Crawler.CRW_GetLayout(TestEngine.Request("I15Db"), south.First, 0)
        Assert.Equal("V001", CType(lay.Blocks.Values.Single, InfocubeBlock).CubeName)
        ' The cube holds no data, so both customers appear only because every row is shown.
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
    Public Sub CubesEntitiesAndExplicitIndexes()
        MakeDb("I15Find")
        Scan("I15Find")
        Dim rq = TestEngine.Request("I15Find")
        ' "ales" is found inside "Sales", and "Cust" as the start of "Customer".
        Assert.Equal(1, CType(Net_Crawler.CRW_Find(rq, "ales")(CrawlerSourceEnum.Cube).Single.Second, CrawlerCubeResult).CubeIdx)
        Assert.Equal(11, CType(Net_Crawler.CRW_Find(rq, "Cust")(CrawlerSourceEnum.SrcDDe).Single.Second, CrawlerEntityResult).EntityIdx)
        Assert.Empty(Net_Crawler.CRW_Find(rq, "Nothing here").Values.SelectMany(Function(l) l))
        ' With Guid.Empty, the entity index alone gives a layout by entity 11.
        Assert.Equal(11, Net_Crawler.CRW_GetLayout(rq, Guid.Empty, 11).Entities.Single.EntityIdx)
        Assert.Equal(1, Net_Crawler.CRW_GetSelect(rq, Guid.NewGuid, 11, 1).ElementsList.Single.ElementIdx)
        ' Member index 0 matches no element, so the lookup throws.
        Assert.Throws(Of KeyNotFoundException)(Function() Net_Crawler.CRW_GetSelect(rq, Guid.NewGuid, 11, 0))
    End Sub

    ' A capsule is found by its name, which leads to its home screen, and its screen by its title.
    <Fact>
    Public Sub CapsuleAndItsHomeScreenAreFound()
        MakeDb("I15Cps")
        Dim g = Guid.NewGuid
        SaveCapsule("I15Cps\Planning.cpsx", "I15Cps", g, "Quarterly review", "<EntityBlock DatabaseName='I15Cps' EntityIdx='11'/>", "<Procedure Name='P'/>")
        Scan("I15Cps")
        Dim r = CType(Net_Crawler.CRW_Find(TestEngine.Request("I15Cps"), "Planning")(CrawlerSourceEnum.SrcScr).Single.Second, CrawlerScreenResult)
        ' The capsule's name finds it, and the result points at its home screen g.
        Assert.Equal({"Planning", "Quarterly review", g.ToString, "True"}, {r.CpsxName, r.ScreenTitle, r.ScreenID.ToString, r.ThisIsTheHomeScreen.ToString})
        r = CType(Net_Crawler.CRW_Find(TestEngine.Request("I15Cps"), "Quarterly")(CrawlerSourceEnum.SrcScr).Single.Second, CrawlerScreenResult)
        Assert.Equal(g, r.ScreenID)
    End Sub

    ' Words split by a double space are each searched: the screen is found by one of them.
    <Fact>
    Public Sub ScreenIsFoundByOneOfWordsSplitByADoubleSpace()
        MakeDb("I15Words")
        Dim g = Guid.NewGuid
        SaveCapsule("I15Words\Budget.cpsx", "I15Words", g, "Quarterly review", "<EntityBlock DatabaseName='I15Words' EntityIdx='11'/>", "<Procedure Name='P'/>")
        Scan("I15Words")
        ' The double space splits the text into two words. "Quarter" matches the title "Quarterly
        ' review" even though "Zulu" matches nothing.
        Dim found = Net_Crawler.CRW_Find(TestEngine.Request("I15Words"), "Quarter  Zulu")(CrawlerSourceEnum.SrcScr)
        Assert.Equal(g, CType(found.Single.Second, CrawlerScreenResult).ScreenID)
    End Sub

#End Region

#Region "Nexel"

    ''' <summary>A layout by customer: block 1 the cube Sales (nothing behind the closed cube gate), block 2 the algorithm 1+2, block 3 the Nexel rule Formula.</summary>
    Private Shared Function NexelLayout(Db As String, Formula As String) As CoreLayout
        Dim lay As New CoreLayout With {.Title = "I Nexel", .DatabaseName = Db, .RowShowAll = True}
        Dim c As New InfocubeBlock With {.Position = 0, .CubeName = "V001"}
        ' This block always evaluates to 3.
        Dim a As New AlgorithmBlock With {.BlockType = T_ALGO, .Position = 1, .Algorithm = "1+2"}
        ' The rule formula replaces the Algorithm "5". [2] names the block at position 1, so every
        ' row gets 3*10 = 30.
        Dim n As New AlgorithmBlock With {.BlockType = T_ALGO, .Position = 2, .Algorithm = "5", .PointAndClickMode = PointAndClickMode.RuleByLayoutRowColumn, .PointAndClickFormula = Formula}
        lay.Blocks.Add(c.ID, c)
        lay.Blocks.Add(a.ID, a)
        lay.Blocks.Add(n.ID, n)
        ' Rows run over entity 11, the customers; all of them show, since the cube is empty.
        lay.ByRowIdx.Add(11)
        Return lay
    End Function

    <Fact>
    Public Sub NexelRuleIsComputedInPlace()
        MakeDb("INexel")
        Dim r = Net_Interface.NXL_NexelWriteInplace(TestEngine.Request("INexel"), NexelLayout("INexel", "=[2]*10"), Guid.NewGuid)
        Assert.Equal(BoardErrorCodes.NoError, r.ErrorCode)
        ' Each customer row holds its index, its description, 3 from "1+2" and 30 from the rule.
        Assert.Contains("1;Acme North;3;30;" & vbLf & "2;Acme South;3;30;", Grid(r))
    End Sub

    <Fact>
    Public Sub NexelConfigurationIsSavedWrittenBackAndRemoved()
        MakeDb("INexelCfg")
        Dim rq = TestEngine.Request("INexelCfg")
        ' The configuration is stored under the name I1, which the write-back below refers to.
        Net_Database.NXL_ConfigurationSave(rq, New NexelConfiguration With {.CoreLayout = NexelLayout("INexelCfg", "=[2]*10")}, "I1")
        Assert.Equal("I Nexel", Net_Database.NXL_ConfigurationsLoad(rq).Single.CoreLayout.Title)
        Dim a = Net_Procedure.FLW_NexelWriteBack(TestEngine.Request("INexelCfg"), "I1 flow", "", "I1", False, False)
        Assert.NotNull(a)
        ' No configuration named I2 exists, so the write-back must fail.
        Assert.ThrowsAny(Of Exception)(Function() Net_Procedure.FLW_NexelWriteBack(TestEngine.Request("INexelCfg"), "I2 flow", "", "I2", False, False))
        ' Removal reports True for an existing name and leaves the database without
        ' configurations.
        Assert.True(Net_Database.NXL_ConfigurationRemove(rq, "I1"))
        Assert.Empty(Net_Database.NXL_ConfigurationsLoad(rq))
    End Sub

#End Region

End Class
