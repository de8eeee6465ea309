Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardSharedStructures.Security
Imports BoardUtilities

''' <summary>Area A job 4, data entry, and job 3's other renders (spread, sync, pivot, Excel check file).
''' With the stand-in key COMMON_GEN.MDBenabled is False: cube blocks compute nothing and get no column,
''' so entries go to algorithm-block cells, and a cube write ends at that gate.</summary>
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

#Region "Job 3: renders"

    ' The spread has a row per customer and a column for the algorithm block (row 0 tags it "b");
    ' the cube block gets no column behind the closed cube gate.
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

#Region "Job 4: data entry"

    ' An entry on the layout cached under the request's cache ID and layout GUID answers the grid;
    ' the algorithm cell written is computed again.
    <Fact>
    Public Sub DataEntryOnACachedLayoutAnswersTheGrid()
        TestEngine.SalesDatabase("NEntry")
        Dim id = Guid.NewGuid
        Dim before = Grid(Spread("NEntry", id))
        Dim r = Net_Interface.NET_DataEntry(Req("NEntry"), Lay("NEntry"), id, Cell(2, 5.0), False, False, False)
        Assert.Equal(before, Grid(r))
    End Sub

    ' Changes kept with AvoidSaving wait for the commit; with none kept the commit is refused.
    <Fact>
    Public Sub CommitWritesTheKeptChangesAndNeedsSome()
        TestEngine.SalesDatabase("NCommit")
        Dim id = Guid.NewGuid
        Spread("NCommit", id)
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_DataEntryCommitChanges(Req("NCommit"), Lay("NCommit"), id, Nothing, False))
        Assert.Equal(BoardErrorCodes.CubeWriteDENY, ex.ErrorCode)
        Net_Interface.NET_DataEntry(Req("NCommit"), Lay("NCommit"), id, Cell(2, 5.0), False, False, True)
        Assert.Contains("2;Cust C2;3", Grid(Net_Interface.NET_DataEntryCommitChanges(Req("NCommit"), Lay("NCommit"), id, Nothing, False)))
    End Sub

    ' The straight entry finds the layout by cache ID and GUID: another cache ID, or another GUID, finds none.
    <Fact>
    Public Sub StraightEntryNeedsTheCachedLayout()
        TestEngine.SalesDatabase("NStraight")
        Dim id = Guid.NewGuid
        Spread("NStraight", id, "NCacheA")
        Assert.False(Net_Interface.NET_DataEntryStraight(Req("NStraight", "NCacheB"), id, Cell(2, 5.0), False))
        Assert.False(Net_Interface.NET_DataEntryStraight(Req("NStraight", "NCacheA"), Guid.NewGuid, Cell(2, 5.0), False))
        Assert.True(Net_Interface.NET_DataEntryStraight(Req("NStraight", "NCacheA"), id, Cell(2, 5.0), False))
    End Sub

    ' Without a cached layout the entry builds it from the client's layout.
    <Fact>
    Public Sub DataEntryWithoutACachedLayoutBuildsIt()
        TestEngine.SalesDatabase("NFresh")
        Dim r = Net_Interface.NET_DataEntry(Req("NFresh", "NFreshCache"), Lay("NFresh"), Guid.NewGuid, Cell(2, 5.0), False, False, False)
        Assert.Contains("2;Cust C2;3", Grid(r))
    End Sub

    ' Inserting a row writes the cube values at the given members; the call answers False.
    <Fact>
    Public Sub InsertRowsRuns()
        TestEngine.SalesDatabase("NInsert")
        Dim rq = Req("NInsert")
        rq.ClientFilters = New ClientFilters
        Dim axis As New GenericSerializableHashtable(Of Integer, Integer) From {{11, 2}}
        Dim values As New GenericSerializableHashtable(Of String, Object) From {{"V001", 4.0}}
        Assert.False(Net_Interface.NET_InsertRows(rq, axis, values, False))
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

    ' XLS_BCube with a new value writes one cell of a cube; behind the closed cube gate the value read back is empty.
    <Fact>
    Public Sub BCubeNewValueEndsAtTheCubeGate()
        TestEngine.SalesDatabase("NBCube")
        Dim r = Net_Interface.XLS_BCube(Req("NBCube"), "Sales", {"C2"}, "", 7.0)
        Assert.Equal("Saved <Sales>=", r.ObjectResponse)
        Assert.Contains("Customer=C2", r.MessageResponse)
        Assert.Null(Net_Interface.XLS_BCube(Req("NBCube"), "sales", {"C2"}, "ycv").ObjectResponse)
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
