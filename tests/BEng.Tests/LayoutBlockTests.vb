Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

Public Class LayoutBlockTests

    ''' <summary>A layout by Customer or Store (idx 11) showing every row, with the blocks in this order.</summary>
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

    ''' <summary>A layout by store on TestEngine.RevenueDatabase: the cube, the entity, a formula and a Nexel rule twice the cube, with totals.</summary>
    Private Shared Function RevenueLay(Db As String) As CoreLayout
        Dim n = Alg("5")
        n.PointAndClickMode = PointAndClickMode.RuleByLayoutRowColumn
        n.PointAndClickFormula = "=[1]*2"
        Dim l = Lay(Db, Cube(), Ent(), Alg("5*5"), n)
        l.DownTotal = True
        Return l
    End Function

    ''' <summary>The grid of RevenueLay: each store's sum over the months, 0 where it has none.</summary>
    Private Const Rows As String = ";;a;b;c;d" & vbLf & ";L title;Revenue;Store;5*5;5" & vbLf & "1;Store ROM;150;Store ROM;25;300" & vbLf & "2;Store MIL;45.5;Store MIL;25;91" & vbLf &
        "3;Store TUR;8;Store TUR;25;16" & vbLf & "4;Store NAP;0;Store NAP;25;0" & vbLf & ";TOTAL;203.5;4;100;407" & vbLf

    ' ---- Render layouts, through each entry point ----

    ' A layout by store with a cube, an entity, a formula and a Nexel rule column: the cube column
    ' holds each store's sum over the months, the rule doubles it, the total row sums them.
    <Fact>
    Public Sub LayoutToScreenShowsEntityAndFormulaColumns()
        TestEngine.RevenueDatabase("LScreen")
        Dim r = Render("LScreen", RevenueLay("LScreen"))
        Assert.Equal(BoardErrorCodes.NoError, r.ErrorCode)
        Assert.Equal(Rows, Grid(r))
    End Sub

    ' The query page builds the same blocks from its rows; a share of the formula block, worked out
    ' when the rows are laid out, sees the formula's values.
    <Fact>
    Public Sub QueryPageShowsEntityFormulaAndShareColumns()
        TestEngine.RevenueDatabase("LQuery")
        Dim r = Net_WebServerPages.NET_GetLayoutResponse(TestEngine.Request("LQuery"),
            "DATABASE ""LQuery""|BYROW ""Store""|SHOW ""Revenue""|SHOW ""Store""|SHOW ""5*5""|SHOW ""Vert%""", False)
        Assert.Equal(";;a;b;c;d" & vbLf & ";;Revenue;Store;5*5;Vertical %" & vbLf & "1;Store ROM;150;Store ROM;25;25" & vbLf & "2;Store MIL;45.5;Store MIL;25;25" & vbLf &
                     "3;Store TUR;8;Store TUR;25;25" & vbLf & "4;Store NAP;;Store NAP;25;25" & vbLf & ";TOTAL;203.5;;100;100" & vbLf, Grid(r))
    End Sub

    ' The sync screen, the spread and the in-place write run the same layout to the same grid; the
    ' designer's spread leaves the cube and rule columns in its Excel check file.
    <Fact>
    Public Sub SyncSpreadAndInplaceGiveTheSameGrid()
        TestEngine.RevenueDatabase("LPaths")
        Dim id = Guid.NewGuid
        Dim sync = Net_Interface.NET_LayoutToScreenSync(TestEngine.Request("LPaths"), New GenericSerializableHashtable(Of Guid, CoreLayout) From {{id, RevenueLay("LPaths")}}, id)
        Assert.Equal(Rows, Grid(sync(id)))
        Assert.Equal(Rows, Grid(Net_Interface.NXL_NexelWriteInplace(TestEngine.Request("LPaths"), RevenueLay("LPaths"), id)))
        Dim rq = TestEngine.Request("LPaths")
        rq.IsNexelDesigner = True
        Assert.Equal(Rows, Grid(Net_Interface.NET_LayoutToSpread(rq, RevenueLay("LPaths"), id)))
        Dim sheet = NPOI.SS.UserModel.WorkbookFactory.Create(Net_Interface.NXL_GetExcelCheckFile(New ExcelFileRequest).Stream).GetSheetAt(0)
        Assert.Equal({"150", "45.5", "8", "0", "203.5", "300", "91", "16", "0", "407"}, {2, 5}.SelectMany(Function(c) Enumerable.Range(2, 5).Select(Function(r) sheet.GetRow(r).GetCell(c).ToString)))
    End Sub

    ' A forecast block over months with less than a year of history keeps the months already known.
    <Fact>
    Public Sub ForecastOnShortHistoryKeepsTheKnownMonths()
        TestEngine.SalesDatabase("LFcst")
        Dim dir = Path.Combine(TestEngine.BoardFolder, "LFcstFiles")
        Directory.CreateDirectory(dir)
        IO.File.WriteAllText(Path.Combine(dir, "sales.csv"), "20200115;C1;120" & vbCrLf & "20200215;C1;30" & vbCrLf)
        Dim p As New AsciiDataReadProtocol With {.Title = "sales", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
        p.Fields.Add(New AsciiDataReadField With {.Start = 1, .Width = 8, .Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = TimeEnts.Month})
        p.Fields.Add(New AsciiDataReadField With {.Start = 2, .Width = 6, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = 11})
        p.Fields.Add(New AsciiDataReadField With {.Start = 3, .Width = 10, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Net_Procedure.FLW_DataRead(TestEngine.Request("LFcst"), "", "", Net_DataRead.RED_SetAsciiProtocol(TestEngine.Request("LFcst"), p, New List(Of DB_Group)), DataReadProtocolType.Text, "all", False, True, False)
        Dim c = Cube()
        c.Function = 8
        Dim l As New CoreLayout With {.Title = "L title", .DatabaseName = "LFcst", .RowShowAll = True}
        l.Blocks.Add(c.ID, c)
        l.ByRowIdx.Add(1)
        Dim rows = Grid(Render("LFcst", l)).Split(CChar(vbLf))
        Assert.Equal("1;Jan.20;120", rows(2))
        Assert.Equal("2;Feb.20;30", rows(3))
    End Sub

    ' A pivot table of the layout's selected rows repeats the row entity as a last column; a layout
    ' without one is refused.
    <Fact>
    Public Sub PivotTableNeedsARowEntity()
        TestEngine.RevenueDatabase("LPivot")
        Dim l = Lay("LPivot", Cube(), Alg("5*5"))
        l.DownTotal = True
        l.Selections = New List(Of UserSelection) From {New UserSelection With {.EntityIdx = 11, .ElementsList = New List(Of UserSelectionElement) From {New UserSelectionElement(1), New UserSelectionElement(3)}}}
        Assert.Equal(";;a;b;Store" & vbLf & ";L title;Revenue;5*5;Store" & vbLf & "1;Store ROM;150;25;Store ROM" & vbLf & "2;Store TUR;8;25;Store TUR" & vbLf & ";TOTAL;158;50;" & vbLf,
                     Grid(Net_Interface.NET_LayoutToPivotTable(TestEngine.Request("LPivot"), l, Guid.NewGuid)))
        l = Lay("LPivot", Cube(), Alg("5*5"))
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
        TestEngine.RevenueDatabase("LMultiA")
        TestEngine.RevenueDatabase("LMultiB")
        Dim args As New GenericSerializableHashtable(Of Guid, ExecuteLayoutArgument)
        Dim a = Guid.NewGuid, b = Guid.NewGuid, c = Guid.NewGuid
        args.Add(c, New ExecuteLayoutArgument With {.DBName = "LMultiB", .Layout = Lay("LMultiB", Cube(), Alg("3*3"))})
        args.Add(b, New ExecuteLayoutArgument With {.DBName = "LMultiA", .Layout = Lay("LMultiA", Ent(), Alg("2*2"))})
        args.Add(a, New ExecuteLayoutArgument With {.DBName = "LMultiA", .Layout = Lay("LMultiA", Cube(), Alg("1*1"))})
        Dim res = Net_Interface.NET_LayoutToScreen(TestEngine.Request("LMultiA"), args, a)
        Assert.Contains("1;Store ROM;150;1", Grid(res(a)))
        Assert.Null(res(a).DD)
        Assert.Equal(CType(3001, BoardErrorCodes), res(b).ErrorCode)
        Assert.Contains("1;Store ROM;150;9", Grid(res(c)))
        Assert.NotNull(res(c).DD)
    End Sub

    ' ---- Rules the rendering rests on ----

    ' Entity blocks show code (2), description (3) or both (4); an entity off the axes shows the
    ' count of its selected members.
    <Fact>
    Public Sub EntityBlocksShowCodeOrDescription()
        TestEngine.RevenueDatabase("LShow")
        Dim l = Lay("LShow", Cube(), Ent(11, 2), Ent(11, 3), Ent(11, 4), Ent(6), Alg("5*5"))
        Assert.Contains("1;Store ROM;150;ROM;Store ROM;ROM Store ROM;3;25" & vbLf, Grid(Render("LShow", l)))
    End Sub

    ' Row headers follow the layout's code/description setting, in the engine's display codes.
    <Fact>
    Public Sub RowHeadersFollowTheCodeDescriptionSetting()
        TestEngine.RevenueDatabase("LRowShow")
        Dim l = Lay("LRowShow", Cube(), Alg("5*5"))
        Assert.Contains("1;Store ROM;150;25", Grid(Render("LRowShow", l)))
        l.RowShowCodeDesc = BoardUtilities.CodeDesc.Code
        Assert.Contains("1;ROM;150;25", Grid(Render("LRowShow", l)))
        l.RowShowCodeDesc = BoardUtilities.CodeDesc.Both
        Assert.Contains("1;ROM Store ROM;150;25", Grid(Render("LRowShow", l)))
    End Sub

    ' A formula typed with blanks before its "=" loses the sign and the blanks: its column holds
    ' the formula's values under its text.
    <Fact>
    Public Sub FormulaWithBlanksBeforeItsEqualsSignIsComputed()
        TestEngine.RevenueDatabase("LEquals")
        Dim g = Grid(Render("LEquals", Lay("LEquals", Cube(), Alg("  =a*2"))))
        Assert.Contains(";L title;Revenue;a*2" & vbLf & "1;Store ROM;150;300" & vbLf, g)
    End Sub

    ' A formula names blocks by letter, across an entity block; a hidden block's column is left out
    ' even when every column is shown; the total row sums formulas and counts the entity's members.
    <Fact>
    Public Sub FormulasReferToBlocksHideAndTotal()
        TestEngine.RevenueDatabase("LFormula")
        Dim l = Lay("LFormula", Cube(), Alg("5*5"), Ent(), Alg("a+b"), Alg("7"))
        l.GetBlockByPos(4).Hidden = True
        l.ColShowAll = True
        l.DownTotal = True
        Assert.Equal(";;a;b;c;d" & vbLf & ";L title;Revenue;5*5;Store;a+b" & vbLf & "1;Store ROM;150;25;Store ROM;175" & vbLf & "2;Store MIL;45.5;25;Store MIL;70.5" & vbLf &
                     "3;Store TUR;8;25;Store TUR;33" & vbLf & "4;Store NAP;0;25;Store NAP;25" & vbLf & ";TOTAL;203.5;100;4;303.5" & vbLf, Grid(Render("LFormula", l)))
    End Sub

    ' A filter on a formula block keeps the rows whose value lies within its bounds.
    <Fact>
    Public Sub FilterOnAFormulaKeepsRowsWithinBounds()
        TestEngine.RevenueDatabase("LFilter")
        For Each bounds In {New Double() {20, 25}, New Double() {26, 40}}
            Dim l = Lay("LFilter", Cube(), Ent(), Alg("5*5"))
            l.Filters.Add(New LayoutFilter With {.ChosenBlock = l.GetBlockByPos(2).ID, .MinValue = bounds(0), .MaxValue = bounds(1)})
            Dim g = Grid(Render("LFilter", l))
            Assert.Equal(bounds(0) = 20, g.Contains("3;Store TUR;8;Store TUR;25"))
        Next
    End Sub

End Class
