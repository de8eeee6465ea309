Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardSharedStructures.Security
Imports BoardUtilities

''' <summary>Data entry, and the other renders (spread, sync, pivot, Excel check file).
''' The renders use SalesDatabase (an empty cube and an algorithm block); the entries write the
''' Revenue cube of RevenueDatabase and read the values back.</summary>
Public Class EntryTests

    ''' <summary>A layout by customer: block 1 the writable cube Sales, block 2 the algorithm.</summary>
    Private Shared Function Lay(Db As String, Optional Algorithm As String = "1+2") As CoreLayout
        Dim l As New CoreLayout With {.Title = "Sales by customer", .DatabaseName = Db}
        Dim b As New InfocubeBlock With {.BlockType = T_INFOCUBE, .Position = 0, .CubeName = "V001", .AllowChanges = True}
        Dim a As New AlgorithmBlock With {.BlockType = T_ALGO, .Position = 1, .Algorithm = Algorithm}
        l.Blocks.Add(b.ID, b)
        l.Blocks.Add(a.ID, a)
        l.Entities.Add(New LayoutEntity With {.EntityIdx = 11, .Group = EntityGroup.Row})
        l.ByRowIdx.Add(11)
        Return l
    End Function

    Private Shared Function Req(Db As String, Optional CacheID As String = "NCache") As ClientRequestWithFilters
        Dim rq = TestEngine.Request(Db)
        rq.ServerCacheID = CacheID
        Return rq
    End Function

    ''' <summary>The grid as text, a line per row, cells split by ";".</summary>
    Private Shared Function Grid(r As LayoutResponse) As String
        Dim s = ""
        For i = 0 To r.Values.GetLength(0) - 1
            For j = 0 To r.Values.GetLength(1) - 1
                s &= CStr(r.Values(i, j)) & If(j < r.Values.GetLength(1) - 1, ";", "")
            Next
            s &= vbLf
        Next
        Return s
    End Function

    ''' <summary>Renders Lay(Db) to the spread under the cache ID and layout GUID that data entry then looks up.</summary>
    Private Shared Function Spread(Db As String, id As Guid, Optional CacheID As String = "NCache") As LayoutResponse
        Return Net_Interface.NET_LayoutToSpread(Req(Db, CacheID), Lay(Db), id)
    End Function

    Private Shared Function Cell(Col As Integer, Value As Double) As SpreadCellChangedClass()
        Return {New SpreadCellChangedClass(2, Col, Value, 3.0)}
    End Function

    ''' <summary>Runs Body as another signed-in user with the given licence, then gives the thread back to the fixture user.</summary>
    Private Shared Sub AsUser(Name As String, License As LicenseType, Body As Action(Of ClientRequestWithFilters))
        TestEngine.Start()
        Dim u As New COMMON_TYPES_NET.oUsrType With {.UserName = Name, .MachineCookie = Guid.NewGuid.ToString("N"),
            .SecProfile = New BoardSecurityProfile With {.IsAdmin = True, .License = License}, .FirstLogin = Now, .IsActive = True, .LastActivityTime = Now}
        NetTask.oUsrList(Name) = u
        Thread.CurrentPrincipal = New GenericPrincipal(New BoardIdentity(Name), New String() {})
        Try
            Body(New ClientRequestWithFilters With {.MachineCookie = u.MachineCookie, .TaskID = Guid.NewGuid, .ServerCacheID = "NCache"})
        Finally
            NetTask.oUsrList.TryRemove(Name, Nothing)
            TestEngine.UseTestPrincipal()
        End Try
    End Sub

#Region "Renders"

    ' The spread has a row per customer and a column for the algorithm block (row 0 tags it "b");
    ' the cube block, whose cube holds no data, gets no column.
    <Fact>
    Public Sub LayoutToSpreadGivesARowPerCustomer()
        TestEngine.SalesDatabase("NSpread")
        Dim g = Grid(Spread("NSpread", Guid.NewGuid))
        Assert.StartsWith(";;b" & vbLf & ";Sales by customer;1+2" & vbLf, g)
        Assert.Contains("1;Cust C1;3" & vbLf & "2;Cust C2;3" & vbLf & "3;Cust C3;3", g)
    End Sub

    ' A selection in the layout keeps its members only; the pivot takes it the same way.
    <Fact>
    Public Sub LayoutSelectionKeepsItsMembers()
        TestEngine.SalesDatabase("NSel")
        Dim l = Lay("NSel")
        Dim sel As New UserSelection(11, UserSelectionMode.Keep)
        sel.ElementsList.Add(New UserSelectionElement With {.ElementIdx = 2})
        l.Selections = New List(Of UserSelection) From {sel}
        Dim rq = Req("NSel")
        rq.ClientFilters = New ClientFilters
        Dim g = Grid(Net_Interface.NET_LayoutToSpread(rq, l, Guid.NewGuid))
        Assert.EndsWith(";Sales by customer;1+2" & vbLf & "1;Cust C2;3" & vbLf, g)
        g = Grid(Net_Interface.NET_LayoutToPivotTable(rq, l, Guid.NewGuid))
        Assert.EndsWith("1;Cust C2;3;Cust C2" & vbLf, g)
        Assert.DoesNotContain("C1", g)
    End Sub

    <Fact>
    Public Sub LayoutToScreenSyncAnswersEachLayoutUnderItsGuid()
        TestEngine.SalesDatabase("NSync")
        Dim g1 = Guid.NewGuid, g2 = Guid.NewGuid
        Dim list As New GenericSerializableHashtable(Of Guid, CoreLayout)
        list.Add(g1, Lay("NSync"))
        list.Add(g2, Lay("NSync", "2*3"))
        Dim r = Net_Interface.NET_LayoutToScreenSync(Req("NSync"), list, g2)
        Assert.Equal(2, r.Count)
        Assert.Contains("2;Cust C2;3", Grid(r(g1)))
        Assert.Contains("2;Cust C2;6", Grid(r(g2)))
    End Sub

    ' The pivot repeats the row entity as a column of its own.
    <Fact>
    Public Sub LayoutToPivotTableAddsTheRowEntityColumn()
        TestEngine.SalesDatabase("NPivot")
        Dim r = Net_Interface.NET_LayoutToPivotTable(Req("NPivot"), Lay("NPivot"), Guid.NewGuid)
        Assert.Contains("2;Cust C2;3;Cust C2", Grid(r))
    End Sub

    ' A Nexel layout rendered for the designer leaves an Excel check file that NXL_GetExcelCheckFile hands back.
    <Fact>
    Public Sub ExcelCheckFileComesFromADesignerRender()
        TestEngine.SalesDatabase("NCheck")
        Dim l = Lay("NCheck")
        Dim n As New AlgorithmBlock With {.BlockType = T_ALGO, .Position = 2, .Algorithm = "5", .PointAndClickMode = PointAndClickMode.RuleByLayoutRowColumn, .PointAndClickFormula = "=[2]*10"}
        l.Blocks.Add(n.ID, n)
        Dim rq = Req("NCheck")
        rq.IsNexelDesigner = True
        Assert.Contains("2;Cust C2;3;30", Grid(Net_Interface.NET_LayoutToSpread(rq, l, Guid.NewGuid)))
        Dim f = Net_Interface.NXL_GetExcelCheckFile(New ExcelFileRequest)
        Dim head(3) As Byte
        f.Stream.Read(head, 0, 4)
        Assert.Equal({&HD0, &HCF, &H11, &HE0}, head.Select(Function(b) CInt(b)))
    End Sub

#End Region

#Region "Data entry"

    ''' <summary>Revenue (V001), or another cube, of RevenueDatabase by store, with the total row.</summary>
    Private Shared Function RevLay(Db As String, Optional Cube As String = "V001") As CoreLayout
        Dim l As New CoreLayout With {.Title = "Revenue by store", .DatabaseName = Db, .DownTotal = True, .RowShowAll = True, .ColShowAll = True}
        Dim b As New InfocubeBlock With {.BlockType = T_INFOCUBE, .Position = 0, .CubeName = Cube, .AllowChanges = True}
        l.Blocks.Add(b.ID, b)
        l.Entities.Add(New LayoutEntity With {.EntityIdx = 11, .Group = EntityGroup.Row})
        l.ByRowIdx.Add(11)
        Return l
    End Function

    ''' <summary>A request under CacheID that selects the one month Month (13 is January 2021) when given.</summary>
    Private Shared Function RevReq(Db As String, CacheID As String, Optional Month As Integer = 0) As ClientRequestWithFilters
        Dim rq = Req(Db, CacheID)
        rq.ClientFilters = New ClientFilters
        If Month > 0 Then
            Dim sel As New UserSelection(TimeEnts.Month, UserSelectionMode.Keep)
            sel.ElementsList.Add(New UserSelectionElement With {.ElementIdx = Month})
            rq.ClientFilters.Selections(Db) = New List(Of UserSelection) From {sel}
        End If
        Return rq
    End Function

    ''' <summary>The values of ROM, MIL, TUR, NAP and the total, e.g. "150;45.5;8;0;203.5".</summary>
    Private Shared Function Values(r As LayoutResponse) As String
        Return String.Join(";", Enumerable.Range(2, r.Values.GetLength(0) - 2).Select(Function(i) CStr(r.Values(i, 2))))
    End Function

    ''' <summary>Values of a fresh layout of Revenue by store, of the month Month when given.</summary>
    Private Shared Function Stores(Db As String, Optional Month As Integer = 0) As String
        Return Values(Net_Interface.NET_LayoutToSpread(RevReq(Db, "NFresh" & Guid.NewGuid.ToString("N"), Month), RevLay(Db), Guid.NewGuid))
    End Function

    ''' <summary>Makes Db with an attachment cube by month and store, writes "ROM invoice" through
    ''' ROM's cell of a layout on month 13, and opens Db again.</summary>
    Private Shared Sub WriteAttachment(Db As String)
        TestEngine.RevenueDatabase(Db)
        Dim cube As New Cube With {.Idx = -1, .Name = "Docs", .Extended = "Docs", .DataType = DataTypeEnum.Attachment}
        cube.Version.Add(New CubeVersion With {.VersionNumber = 1})
        cube.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = TimeEnts.Month})
        cube.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = 11})
        Net_Database.DTB_CubeDefine(TestEngine.Request(Db), cube, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Net_Interface.NET_SetBLOBtoDatabase(New BLOBFileWriteInfo With {.Request = RevReq(Db, "NCache", 13), .Layout = RevLay(Db, "V002"),
            .Cell = New SpreadCellChangedClass(2, 2, 1, 0), .Stream = New MemoryStream(Text.Encoding.UTF8.GetBytes("ROM invoice"))})
        Reopen(Db)
    End Sub

    ''' <summary>Saves the pending changes, unloads Db and opens it again.</summary>
    Private Shared Sub Reopen(Db As String)
        Assert.True(Net_Interface.NET_SavePendingChanges(True))
        Assert.True(Net_Database.DTB_Unload(TestEngine.Request(Db), True))
        Net_Database.DTB_OpenByName(TestEngine.Request(Db))
    End Sub

    ' An entry on the cached layout writes MIL's total over the months: the answer grid and a fresh
    ' layout show it. Without a cached layout the entry builds one; an old value that is no longer the
    ' stored one is refused, as the engine checks it, and nothing is written.
    <Fact>
    Public Sub DataEntryWritesTheCube()
        TestEngine.RevenueDatabase("NEntry")
        Dim id = Guid.NewGuid
        Net_Interface.NET_LayoutToSpread(RevReq("NEntry", "NCache"), RevLay("NEntry"), id)
        Dim r = Net_Interface.NET_DataEntry(RevReq("NEntry", "NCache"), RevLay("NEntry"), id, {New SpreadCellChangedClass(3, 2, 60.0, 45.5)}, False, False, False)
        Assert.Equal("150;60;8;0;218", Values(r))
        Assert.Equal("150;60;8;0;218", Stores("NEntry"))
        Net_Interface.NET_DataEntry(RevReq("NEntry", "NNew"), RevLay("NEntry"), Guid.NewGuid, {New SpreadCellChangedClass(3, 2, 61.0, 60.0)}, False, False, False)
        Net_Interface.NET_DataEntry(RevReq("NEntry", "NStale"), RevLay("NEntry"), Guid.NewGuid, {New SpreadCellChangedClass(3, 2, 70.0, 45.5)}, False, False, False)
        Reopen("NEntry")
        Assert.Equal("150;61;8;0;219", Stores("NEntry"))
    End Sub

    ' With one month selected the block is physical. Changes kept with AvoidSaving are not written
    ' until the commit writes them; with none kept the commit is refused.
    <Fact>
    Public Sub CommitWritesTheKeptChangesAndNeedsSome()
        TestEngine.RevenueDatabase("NCommit")
        Dim id = Guid.NewGuid
        Net_Interface.NET_LayoutToSpread(RevReq("NCommit", "NCache", 13), RevLay("NCommit"), id)
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_DataEntryCommitChanges(RevReq("NCommit", "NCache", 13), RevLay("NCommit"), id, Nothing, False))
        Assert.Equal(BoardErrorCodes.CubeWriteDENY, ex.ErrorCode)
        Net_Interface.NET_DataEntry(RevReq("NCommit", "NCache", 13), RevLay("NCommit"), id, {New SpreadCellChangedClass(5, 2, 12.0, 0.0)}, False, False, True)
        Assert.Equal("120;45.5;8;0;173.5", Stores("NCommit", 13))
        Net_Interface.NET_DataEntryCommitChanges(RevReq("NCommit", "NCache", 13), RevLay("NCommit"), id, Nothing, False)
        Reopen("NCommit")
        Assert.Equal("120;45.5;8;12;185.5", Stores("NCommit", 13))
    End Sub

    ' The straight entry writes on the layout cached under the cache ID and GUID: another cache ID,
    ' or another GUID, finds none.
    <Fact>
    Public Sub StraightEntryWritesOnTheCachedLayout()
        TestEngine.RevenueDatabase("NStraight")
        Dim id = Guid.NewGuid, cell = {New SpreadCellChangedClass(4, 2, 9.0, 8.0)}
        Net_Interface.NET_LayoutToSpread(RevReq("NStraight", "NCacheA", 13), RevLay("NStraight"), id)
        Assert.False(Net_Interface.NET_DataEntryStraight(RevReq("NStraight", "NCacheB", 13), id, cell, False))
        Assert.False(Net_Interface.NET_DataEntryStraight(RevReq("NStraight", "NCacheA", 13), Guid.NewGuid, cell, False))
        Assert.True(Net_Interface.NET_DataEntryStraight(RevReq("NStraight", "NCacheA", 13), id, cell, False))
        Reopen("NStraight")
        Assert.Equal("120;45.5;9;0;174.5", Stores("NStraight", 13))
    End Sub

    ' Inserting a row writes the cube value at the given members, here NAP in January 2021, which
    ' had no data.
    <Fact>
    Public Sub InsertRowsWritesAMemberWithoutData()
        TestEngine.RevenueDatabase("NInsert")
        Dim axis As New GenericSerializableHashtable(Of Integer, Integer) From {{1, 13}, {11, 4}}
        Dim values As New GenericSerializableHashtable(Of String, Object) From {{"V001", 5.0}}
        Assert.True(Net_Interface.NET_InsertRows(RevReq("NInsert", "NCache"), axis, values, False))
        Reopen("NInsert")
        Assert.Equal("150;45.5;8;5;208.5", Stores("NInsert"))
    End Sub

    ' A Spreadsheet licence may not insert rows nor enter straight; a licence 4 (Mobile) may not enter.
    <Fact>
    Public Sub LicencesThatMayNotWriteAreRefused()
        TestEngine.SalesDatabase("NLic")
        AsUser("nsheet", LicenseType.Spreadsheet,
            Sub(rq)
                rq.DbName = "NLic" : rq.ClientFilters = New ClientFilters
                Dim values As New GenericSerializableHashtable(Of String, Object) From {{"V001", 4.0}}
                Dim ex = Assert.Throws(Of BoardSecurityException)(Function() Net_Interface.NET_InsertRows(rq, New GenericSerializableHashtable(Of Integer, Integer), values, False))
                Assert.Equal(BoardErrorCodes.DDVpass_DENY, ex.ErrorCode)
                Dim id = Guid.NewGuid
                Net_Interface.NET_LayoutToSpread(rq, Lay("NLic"), id)
                ex = Assert.Throws(Of BoardSecurityException)(Function() Net_Interface.NET_DataEntryStraight(rq, id, Cell(2, 5.0), False))
                Assert.Equal(BoardErrorCodes.CubeWriteDENY, ex.ErrorCode)
            End Sub)
        AsUser("nmobile", LicenseType.Mobile,
            Sub(rq)
                rq.DbName = "NLic"
                Dim ex = Assert.Throws(Of BoardSecurityException)(Function() Net_Interface.NET_DataEntry(rq, Lay("NLic"), Guid.NewGuid, Cell(2, 5.0), False, False, False))
                Assert.Equal(BoardErrorCodes.HolderHasNoWrite, ex.ErrorCode)
            End Sub)
    End Sub

    ' XLS_BCube with a new value writes one cell, here ROM's total over the months, which is spread
    ' on the months as they stood (120:30).
    <Fact>
    Public Sub BCubeWritesANewValue()
        TestEngine.RevenueDatabase("NBCube")
        Assert.Equal("Saved <Revenue>=200", Net_Interface.XLS_BCube(RevReq("NBCube", "NCache"), "Revenue", {"ROM"}, "", 200.0).ObjectResponse)
        Assert.Equal(200.0, Net_Interface.XLS_BCube(RevReq("NBCube", "NCache"), "Revenue", {"ROM"}, "").ObjectResponse)
        Reopen("NBCube")
        Assert.Equal("160;45.5;8;0;213.5", Stores("NBCube", 13))
    End Sub

    ' A script's range of members, given first to last or last to first, selects the members
    ' between its ends.
    <Fact>
    Public Sub ScriptRangeSelectsItsMembersInEitherOrder()
        TestEngine.RevenueDatabase("NRange")
        For Each crd In {"Store=ROM:TUR", "Store=TUR:ROM"}
            Dim f = Net_Interface.XLS_GetFiltersFromScript(TestEngine.Request("NRange"), {crd}).Single()
            Assert.Equal(11, f.EntityIdx)
            Assert.Equal({1, 2, 3}, f.ElementsList.Select(Function(e) e.ElementIdx))
        Next
    End Sub

    ' On the ~Security database XLS_BCube writes a user's Users Disabled and Users Profile (a Text
    ' cube); the lookups of the security map hold them once the map reloads (here as a profile is
    ' deleted), and the profile saved by SEC_ProfilesSave is there.
    <Fact>
    Public Sub BCubeWritesTheSecurityMap()
        TestEngine.Start()
        Dim active = BEng_DB.DTBsSecurityActive, list = BEng_DB.DtbList, profiles = NetSecurity.MasterProfiles
        Dim sec = BEng_DB.DTBsSecurity, lng = BEng_DB.DTBsLanguage, dis = BEng_DB.DTBsDisabled, fld = BEng_DB.DTBsFolderProfiles
        Dim rq = TestEngine.Request("~Security")
        Dim Plain = Function() New ClientRequest With {.MachineCookie = rq.MachineCookie, .TaskID = Guid.NewGuid}
        Try
            Net_Database.DTB_TimeSet(rq, New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
            For Each n In {"Users", "Profiles", "Languages", "Folder Profile List"}
                Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
                ents.Add(New CoreEntity With {.Idx = -1, .Description = n, .MaxItemNumber = 1000}, DBActionEnum.Add)
                Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request("~Security"), Nothing, ents, -1, False)
            Next
            For Each c In {Tuple.Create("Users Profile", DataTypeEnum.Text), Tuple.Create("Users Language", DataTypeEnum.Text), Tuple.Create("Users Disabled", DataTypeEnum.Num), Tuple.Create("Assigned Folders Profiles", DataTypeEnum.BinaryBoolean)}
                Dim cube As New Cube With {.Idx = -1, .Extended = c.Item1, .DataType = c.Item2}
                cube.Version.Add(New CubeVersion With {.VersionNumber = 1})
                cube.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = 11})
                If c.Item2 = DataTypeEnum.BinaryBoolean Then cube.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = 14})
                Net_Database.DTB_CubeDefine(TestEngine.Request("~Security"), cube, CubeVersionsCreationMode.None, Nothing, False, False)
            Next
            Net_Security.SEC_ModifyUser(Plain(), New BoardUser("YEntAnn"))
            Z_Users.DtbListLoad()
            Dim saved As New GenericSerializableHashtable(Of String, BoardSecurityProfile)
            For Each p In profiles
                saved.Add(p.Key, p.Value)
            Next
            saved.Add("YEntProf", New BoardSecurityProfile With {.ProfileName = "YEntProf"})
            Assert.True(Net_Security.SEC_ProfilesSave(Plain(), saved))
            Net_Security.SEC_CreateUserProfile(Plain(), New BoardSecurityProfile With {.ProfileName = "YEntTmp"})
            Assert.Equal("Saved <Users Disabled>=1", Net_Interface.XLS_BCube(TestEngine.Request("~Security"), "Users Disabled", {"YEntAnn"}, "", 1).ObjectResponse)
            Assert.Equal("Saved <Users Profile>=YEntProf", Net_Interface.XLS_BCube(TestEngine.Request("~Security"), "Users Profile", {"YEntAnn"}, "", "YEntProf").ObjectResponse)
            Net_Security.SEC_DeleteUserProfile(Plain(), "YEntTmp")
            Assert.True(BEng_DB.DTBsDisabled("YEntAnn"))
            Assert.Equal("YEntProf", BEng_DB.DTBsSecurity("YEntAnn"))
            Assert.NotNull(Net_Security.SEC_GetUserProfile(Plain(), "YEntProf"))
        Finally
            BEng_DB.DTBsSecurityActive = False
            If NetSecurity.MasterAuthenticationObjects.ContainsKey("YEntAnn") Then Net_Security.SEC_DeleteUser(Plain(), "YEntAnn")
            For Each p In {"YEntProf", "YEntTmp"}.Where(Function(x) NetSecurity.MasterProfiles.ContainsKey(x))
                Net_Security.SEC_DeleteUserProfile(Plain(), p)
            Next
            Net_Database.DTB_DeleteDataBase(TestEngine.Request("~Security"))
            BEng_DB.DTBs.Remove("~Security")
            BEng_DB.DTBsSecurityActive = active : BEng_DB.DtbList = list
            BEng_DB.DTBsSecurity = sec : BEng_DB.DTBsLanguage = lng : BEng_DB.DTBsDisabled = dis : BEng_DB.DTBsFolderProfiles = fld
        End Try
    End Sub

    ' An attachment written through a cell of a layout of an attachment cube, one month selected,
    ' is read back by NET_GetBLOBfromDatabase from the place that the cell then shows.
    <Fact>
    Public Sub AttachmentWrittenThroughACellIsReadBack()
        WriteAttachment("NBlob")
        Dim cell = Net_Interface.NET_LayoutToSpread(RevReq("NBlob", "NCache2", 13), RevLay("NBlob", "V002"), Guid.NewGuid).Values(2, 2)
        Dim f = Net_Interface.NET_GetBLOBfromDatabase(New BLOBFileRequest With {.DbName = "NBlob", .BlobFileAttributes = CType(cell, List(Of BLOBType)).Single})
        Assert.Equal("ROM invoice", New StreamReader(f.Stream).ReadToEnd)
    End Sub

    ' Block function 6 shows each store's latest period. On an attachment cube the cell shows the
    ' attachment of that period, read back like a plain cell's.
    <Fact>
    Public Sub LatestPeriodOfAnAttachmentCubeShowsTheAttachment()
        WriteAttachment("NBlobLast")
        Dim l = RevLay("NBlobLast", "V002")
        CType(l.Blocks.Values.First(), InfocubeBlock).Function = 6
        Dim cell = Net_Interface.NET_LayoutToSpread(RevReq("NBlobLast", "NCache2"), l, Guid.NewGuid).Values(2, 2)
        Dim f = Net_Interface.NET_GetBLOBfromDatabase(New BLOBFileRequest With {.DbName = "NBlobLast", .BlobFileAttributes = CType(cell, List(Of BLOBType)).Single})
        Assert.Equal("ROM invoice", New StreamReader(f.Stream).ReadToEnd)
    End Sub

    ' Block function 6 shows each store's latest period. On a date cube ROM, with dates in January
    ' and February 2021, shows the February date.
    <Fact>
    Public Sub LatestPeriodOfADateCubeShowsTheLatestDate()
        TestEngine.RevenueDatabase("NDateLast")
        Dim cube As New Cube With {.Idx = -1, .Name = "Due", .Extended = "Due", .DataType = DataTypeEnum.Date}
        cube.Version.Add(New CubeVersion With {.VersionNumber = 1})
        cube.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = TimeEnts.Month})
        cube.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = 11})
        Net_Database.DTB_CubeDefine(TestEngine.Request("NDateLast"), cube, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        For Each m In {Tuple.Create(13, #2021-01-20#), Tuple.Create(14, #2021-02-20#)}
            Dim axis As New GenericSerializableHashtable(Of Integer, Integer) From {{TimeEnts.Month, m.Item1}, {11, 1}}
            Dim vals As New GenericSerializableHashtable(Of String, Object) From {{"V002", m.Item2}}
            Assert.True(Net_Interface.NET_InsertRows(RevReq("NDateLast", "NCache"), axis, vals, False))
        Next
        Dim l = RevLay("NDateLast", "V002")
        CType(l.Blocks.Values.First(), InfocubeBlock).Function = 6
        Assert.Equal(#2021-02-20#, Net_Interface.NET_LayoutToSpread(RevReq("NDateLast", "NCache2"), l, Guid.NewGuid).Values(2, 2))
    End Sub

    ' An unknown cube answers N.A.; a read function that names nothing is refused, a write ignores it.
    <Fact>
    Public Sub BCubeNamesAndFunctions()
        TestEngine.SalesDatabase("NBCubeFn")
        Dim r = Net_Interface.XLS_BCube(Req("NBCubeFn"), "Nope", {"C2"}, "", 7.0)
        Assert.Equal("N.A.", r.ObjectResponse)
        Assert.Equal("Cube <Nope> Not Found", r.MessageResponse)
        Assert.Throws(Of ArgumentException)(Function() Net_Interface.XLS_BCube(Req("NBCubeFn"), "Sales", {"C2"}, "zz"))
        Assert.Equal("Saved <Sales>=", Net_Interface.XLS_BCube(Req("NBCubeFn"), "Sales", {"C2"}, "zz", 7.0).ObjectResponse)
    End Sub

#End Region

End Class
