Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

Public Class LayoutBlockTests

    ''' <summary>A layout by Customer (idx 11) showing every row, with the blocks in this order.</summary>
    Private Shared Function Lay(Db As String, ParamArray blocks As Block()) As CoreLayout
        Dim l As New CoreLayout With {.Title = "L title", .DatabaseName = Db, .RowShowAll = True}
        For i = 0 To blocks.Length - 1
            blocks(i).Position = i
            l.Blocks.Add(blocks(i).ID, blocks(i))
        Next
        l.ByRowIdx.Add(11)
        Return l
    End Function

    Private Shared Function Cube(Optional Name As String = "V001") As InfocubeBlock
        Return New InfocubeBlock With {.CubeName = Name}
    End Function

    Private Shared Function Ent(Optional Idx As Integer = 11, Optional Mode As Short = 1) As EntityBlock
        Return New EntityBlock With {.BlockType = T_DIMENSION, .EntityIdx = Idx, .DispMode = Mode}
    End Function

    Private Shared Function Alg(Formula As String) As AlgorithmBlock
        Return New AlgorithmBlock With {.BlockType = T_ALGO, .Algorithm = Formula}
    End Function

    Private Shared Function Render(Db As String, l As CoreLayout, Optional CacheID As String = "TestScreen") As LayoutResponse
        Dim id = Guid.NewGuid
        Dim args As New GenericSerializableHashtable(Of Guid, ExecuteLayoutArgument)
        args.Add(id, New ExecuteLayoutArgument With {.DBName = Db, .Layout = l})
        Dim rq = TestEngine.Request(Db)
        rq.ServerCacheID = CacheID
        Return Net_Interface.NET_LayoutToScreen(rq, args, id)(id)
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

    Private Const Rows As String = "1;Cust C1;Cust C1;25" & vbLf & "2;Cust C2;Cust C2;25" & vbLf & "3;Cust C3;Cust C3;25" & vbLf

    ' ---- Job 3: render layouts, through each entry point ----

    ' A layout by customer with a cube, an entity and a formula block. The stand-in key leaves
    ' MDBenabled False, so the cube block computes nothing: its empty column is dropped, and stands
    ' empty when every column is shown. The formula column stays beside the entity block's.
    <Fact>
    Public Sub LayoutToScreenShowsEntityAndFormulaColumns()
        TestEngine.SalesDatabase("LScreen")
        Dim r = Render("LScreen", Lay("LScreen", Cube(), Ent(), Alg("5*5")))
        Assert.Equal(BoardErrorCodes.NoError, r.ErrorCode)
        Assert.Equal(";;b;c" & vbLf & ";L title;Customer;5*5" & vbLf & Rows, Grid(r))
        Dim l = Lay("LScreen", Cube(), Ent(), Alg("5*5"))
        l.ColShowAll = True
        Assert.Contains(";L title;Sales;Customer;5*5" & vbLf & "1;Cust C1;;Cust C1;25", Grid(Render("LScreen", l)))
    End Sub

    ' The query page builds the same blocks from its rows; a share of the formula block, worked out
    ' when the rows are laid out, sees the formula's values.
    <Fact>
    Public Sub QueryPageShowsEntityFormulaAndShareColumns()
        TestEngine.SalesDatabase("LQuery")
        Dim r = Net_WebServerPages.NET_GetLayoutResponse(TestEngine.Request("LQuery"),
            "DATABASE ""LQuery""|BYROW ""Customer""|SHOW ""Sales""|SHOW ""Customer""|SHOW ""5*5""|SHOW ""Vert%""", False)
        Assert.Equal(";;b;c;d" & vbLf & ";;Customer;5*5;Vertical %" & vbLf & "1;Cust C1;Cust C1;25;33.3333333333333" & vbLf &
                     "2;Cust C2;Cust C2;25;33.3333333333333" & vbLf & "3;Cust C3;Cust C3;25;33.3333333333333" & vbLf & ";TOTAL;;75;100" & vbLf, Grid(r))
    End Sub

    ' The sync screen, the spread and the in-place write run the same layout to the same grid.
    <Fact>
    Public Sub SyncSpreadAndInplaceGiveTheSameGrid()
        TestEngine.SalesDatabase("LPaths")
        Dim id = Guid.NewGuid
        Dim expected = ";;b;c" & vbLf & ";L title;Customer;5*5" & vbLf & Rows
        Dim sync = Net_Interface.NET_LayoutToScreenSync(TestEngine.Request("LPaths"), New GenericSerializableHashtable(Of Guid, CoreLayout) From {{id, Lay("LPaths", Cube(), Ent(), Alg("5*5"))}}, id)
        Assert.Equal(expected, Grid(sync(id)))
        Assert.Equal(expected, Grid(Net_Interface.NET_LayoutToSpread(TestEngine.Request("LPaths"), Lay("LPaths", Cube(), Ent(), Alg("5*5")), id)))
        Assert.Equal(expected, Grid(Net_Interface.NXL_NexelWriteInplace(TestEngine.Request("LPaths"), Lay("LPaths", Cube(), Ent(), Alg("5*5")), id)))
    End Sub

    ' A pivot table repeats the row entity as a last column; a layout without one is refused.
    <Fact>
    Public Sub PivotTableNeedsARowEntity()
        TestEngine.SalesDatabase("LPivot")
        Dim r = Net_Interface.NET_LayoutToPivotTable(TestEngine.Request("LPivot"), Lay("LPivot", Cube(), Ent(), Alg("5*5")), Guid.NewGuid)
        Assert.Contains(";L title;Customer;5*5;Customer" & vbLf & "1;Cust C1;Cust C1;25;Cust C1", Grid(r))
        Dim l = Lay("LPivot", Cube(), Alg("5*5"))
        l.Entities.Clear()
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_LayoutToPivotTable(TestEngine.Request("LPivot"), l, Guid.NewGuid))
        Assert.Equal(BoardErrorCodes.PvtLayoutNoVertItems, ex.ErrorCode)
    End Sub

    ' A layout with a writable block is kept for data entry under its screen's cache ID until the
    ' screen is closed.
    <Fact>
    Public Sub WritableLayoutIsKeptUntilTheScreenCloses()
        TestEngine.SalesDatabase("LCache")
        Dim l = Lay("LCache", Cube(), Ent(), Alg("5*5"))
        l.GetBlockByPos(0).AllowChanges = True
        Render("LCache", l, "LCacheScreen")
        Dim cache = NetTask.oUsrList(TestEngine.TestUser).oLays
        Assert.Equal(1, cache("LCacheScreen").Count)
        Dim rq = TestEngine.Request("LCache")
        rq.ServerCacheID = "LCacheScreen"
        Net_Interface.NET_ScreenClosed(rq, Guid.Empty)
        Assert.Empty(cache("LCacheScreen"))
    End Sub

    ' Several layouts in one request: each is answered under its ID, a layout without a cube block
    ' fails alone with 3001, and one on another database brings that database's dictionary.
    <Fact>
    Public Sub SeveralLayoutsAreAnsweredEach()
        TestEngine.SalesDatabase("LMultiA")
        TestEngine.SalesDatabase("LMultiB")
        Dim args As New GenericSerializableHashtable(Of Guid, ExecuteLayoutArgument)
        Dim a = Guid.NewGuid, b = Guid.NewGuid, c = Guid.NewGuid
        args.Add(c, New ExecuteLayoutArgument With {.DBName = "LMultiB", .Layout = Lay("LMultiB", Cube(), Alg("3*3"))})
        args.Add(b, New ExecuteLayoutArgument With {.DBName = "LMultiA", .Layout = Lay("LMultiA", Ent(), Alg("2*2"))})
        args.Add(a, New ExecuteLayoutArgument With {.DBName = "LMultiA", .Layout = Lay("LMultiA", Cube(), Alg("1*1"))})
        Dim res = Net_Interface.NET_LayoutToScreen(TestEngine.Request("LMultiA"), args, a)
        Assert.Contains("1;Cust C1;1", Grid(res(a)))
        Assert.Null(res(a).DD)
        Assert.Equal(CType(3001, BoardErrorCodes), res(b).ErrorCode)
        Assert.Contains("1;Cust C1;9", Grid(res(c)))
        Assert.NotNull(res(c).DD)
    End Sub

    ' ---- Rules the rendering rests on ----

    ' Entity blocks show code (2), description (3) or both (4); an entity off the axes shows the
    ' count of its selected members.
    <Fact>
    Public Sub EntityBlocksShowCodeOrDescription()
        TestEngine.SalesDatabase("LShow")
        Dim l = Lay("LShow", Cube(), Ent(11, 2), Ent(11, 3), Ent(11, 4), Ent(6), Alg("5*5"))
        Assert.Contains("1;Cust C1;C1;Cust C1;C1 Cust C1;3;25" & vbLf, Grid(Render("LShow", l)))
    End Sub

    ' Row headers follow the layout's code/description setting, in the engine's display codes.
    <Fact>
    Public Sub RowHeadersFollowTheCodeDescriptionSetting()
        TestEngine.SalesDatabase("LRowShow")
        Dim l = Lay("LRowShow", Cube(), Alg("5*5"))
        Assert.Contains("1;Cust C1;25", Grid(Render("LRowShow", l)))
        l.RowShowCodeDesc = BoardUtilities.CodeDesc.Code
        Assert.Contains("1;C1;25", Grid(Render("LRowShow", l)))
        l.RowShowCodeDesc = BoardUtilities.CodeDesc.Both
        Assert.Contains("1;C1 Cust C1;25", Grid(Render("LRowShow", l)))
    End Sub

    ' A formula names blocks by letter, across an entity block; a hidden block's column is left out
    ' even when every column is shown; the total row sums formulas and counts the entity's members.
    <Fact>
    Public Sub FormulasReferToBlocksHideAndTotal()
        TestEngine.SalesDatabase("LFormula")
        Dim l = Lay("LFormula", Cube(), Alg("5*5"), Ent(), Alg("b*2"), Alg("7"))
        l.GetBlockByPos(4).Hidden = True
        l.ColShowAll = True
        l.DownTotal = True
        Assert.Equal(";;a;b;c;d" & vbLf & ";L title;Sales;5*5;Customer;b*2" & vbLf & "1;Cust C1;;25;Cust C1;50" & vbLf &
                     "2;Cust C2;;25;Cust C2;50" & vbLf & "3;Cust C3;;25;Cust C3;50" & vbLf & ";TOTAL;;75;3;150" & vbLf, Grid(Render("LFormula", l)))
    End Sub

    ' A filter on a formula block keeps the rows whose value lies within its bounds.
    <Fact>
    Public Sub FilterOnAFormulaKeepsRowsWithinBounds()
        TestEngine.SalesDatabase("LFilter")
        For Each bounds In {New Double() {20, 25}, New Double() {26, 40}}
            Dim l = Lay("LFilter", Cube(), Ent(), Alg("5*5"))
            l.Filters.Add(New LayoutFilter With {.ChosenBlock = l.GetBlockByPos(2).ID, .MinValue = bounds(0), .MaxValue = bounds(1)})
            Dim g = Grid(Render("LFilter", l))
            Assert.Equal(bounds(0) = 20, g.Contains("3;Cust C3;Cust C3;25"))
        Next
    End Sub

End Class
