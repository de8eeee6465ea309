' Exercises maintenance procedures through Net_Procedure and Net_Database on small databases built
' by MakeDb: Customer under Region, and a Sales cube by Month and Customer filled by a text read
' of a CSV file. Results are read from the procedure's answer, from FLW_GetCubeValue, or straight
' from the loaded state in BEng_DB.DTBs, where Cells counts entries of the first cube. Several
' tests save, unload, reopen or restore a database and then check what survived, so the order of
' steps inside each test matters.
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

''' <summary>Maintenance: normalize, relation adjust, align, variations, exclusive use;
''' selections on entities and cubes; extract, reload and data marts; restore.</summary>
Public Class MaintenanceTests

    Private Const Month As Integer = TimeEnts.Month
    ''' <summary>
    ''' MakeDb adds Customer and then Region with Idx -1, and the tests rely on these two receiving
    ''' 11 and 12. The restore test expects the next added entity to get 13.
    ''' </summary>
    Private Const Cust As Integer = 11
    Private Const Region As Integer = 12

    Private Shared Function Req(db As String) As ClientRequestWithFilters
        Return TestEngine.Request(db)
    End Function

    ''' <summary>A database with Customer (11) under Region (12) and the cube V001 "Sales" (Month x Customer),
    ''' filled from a CSV file of lines "yyyyMMdd;customer;amount".</summary>
    Private Shared Sub MakeDb(db As String, Optional csv As String = "20210115;C001;10|20210220;C002;5|20210220;C001;2", Optional tensor As Boolean = False)
        ' The years 2020 to 2022 cover the 2021 dates in the CSV and the year span later passed to
        ' FLW_DataMartCreate.
        Net_Database.DTB_TimeSet(Req(db), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True)
        For Each n In {"Customer", "Region"}
            Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
            ' Idx -1 together with DBActionEnum.Add asks for a new entity; each pass of the loop
            ' adds one.
            ents.Add(New CoreEntity With {.Idx = -1, .Description = n, .CodeWidth = 4, .DescWidth = 10, .MaxItemNumber = 100}, DBActionEnum.Add)
            Net_Database.DTB_EntitiesDefinitionSet(Req(db), Nothing, ents, -1, False)
        Next
        ' Makes Region a parent of Customer, which the relation adjusts and the restore test
        ' inspect.
        Net_Database.DTB_RelationDefine(Req(db), Cust, New List(Of Integer) From {Region})
        ' c is reused for V002 below. Only Idx, Extended and BigDataMode change there, so both
        ' cubes get the same Month and Customer dimensions.
        Dim c As New Cube With {.Idx = -1, .Extended = "Sales", .DataType = DataTypeEnum.Floating}
        c.Version.Add(New CubeVersion With {.VersionNumber = 1})
        c.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = Month})
        c.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = Cust})
        Net_Database.DTB_CubeDefine(Req(db), c, CubeVersionsCreationMode.None, Nothing, False, False)
        If tensor Then ' V002, a tensor cube
            c.Idx = -1 : c.Extended = "Tensor" : c.BigDataMode = 1
            Net_Database.DTB_CubeDefine(Req(db), c, CubeVersionsCreationMode.None, Nothing, False, False)
        End If
        ' An empty csv leaves the cubes defined but unread and Customer without members, which the
        ' exclusive, bare-selection and restore tests use.
        If csv = "" Then Return
        Dim dir = Path.Combine(TestEngine.BoardFolder, db & "Files")
        Directory.CreateDirectory(dir)
        ' Rows in csv are split at "|" and each one ends with CRLF. The default gives three
        ' records: C001 with 10 and 2, and C002 with 5, so C001 totals 12 and C002 totals 5.
        File.WriteAllText(Path.Combine(dir, "s.csv"), csv.Replace("|", vbCrLf) & vbCrLf)
        For cube = 1 To If(tensor, 2, 1) ' one read a cube: a read with a tensor cube in it takes the tensor path for all
            Dim p As New AsciiDataReadProtocol With {.Title = "s", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
            ' With CSVMode on, Start values 1, 2 and 3 line up with the three ";"-separated fields
            ' of each line.
            p.Fields.Add(New AsciiDataReadField With {.Start = 1, .Width = 8, .Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = Month})
            ' APPEND creates a Customer member for each code met while reading; no other step adds
            ' members to Customer in this helper.
            p.Fields.Add(New AsciiDataReadField With {.Start = 2, .Width = 4, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = Cust, .Mode = DBManagerReadTypeEnum.APPEND})
            ' The amount goes to cube number cube, so the second pass loads the same amounts into
            ' V002.
            p.Fields.Add(New AsciiDataReadField With {.Start = 3, .Width = 10, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = cube})
            ' The protocol is registered first, and the index it returns is what FLW_DataRead
            ' runs.
            Dim idx = Net_DataRead.RED_SetAsciiProtocol(Req(db), p, New List(Of DB_Group))
            Net_Procedure.FLW_DataRead(Req(db), "P", "", idx, DataReadProtocolType.Text, "all", False, False, False)
        Next
    End Sub

    ''' <summary>
    ''' Returns the number of entries in BAR5064 of the first cube's DDv, or 0 when none has been
    ''' built. Tests compare it with 2 for the default data to show an operation left the cube as it
    ''' was.
    ''' </summary>
    Private Shared Function Cells(db As String) As Integer
        Dim dv = BEng_DB.DTBs(db).DDv(1)
        Return If(dv.BAR5064 Is Nothing, 0, dv.BAR5064.Count)
    End Function

    ''' <summary>
    ''' Picks the Customer selection that a procedure placed in the response filters for db and
    ''' returns its element indices sorted, so tests compare against an ordered array. Single throws
    ''' unless there is exactly one Customer selection.
    ''' </summary>
    Private Shared Function SelectedIdx(r As ActionResponse, db As String) As Integer()
        Return r.ClientFilters.Selections(db).Single(Function(x) x.EntityIdx = Cust).ElementsList.Select(Function(e) e.ElementIdx).OrderBy(Function(x) x).ToArray()
    End Function

    ' Clear and maintain

    <Fact>
    Public Sub NormalizeAndRelationAdjustsRunOnTheDatabase()
        MakeDb("M6Adj")
        Assert.NotNull(Net_Procedure.FLW_Normalize(Req("M6Adj"), "P", "", 0))
        Assert.NotNull(Net_Procedure.FLW_Normalize(Req("M6Adj"), "P", "", Cust))
        Dim r = Net_Procedure.FLW_RelationsTopDownAdjust(Req("M6Adj"), False, "P", "", Cust)
        Assert.True(r.DD.Entities.ContainsKey(Region))
        r = Net_Procedure.FLW_RelationsBottomUpAdjust(Req("M6Adj"), True, "P", "", Region)
        ' Customer keeps its two members C001 and C002 and the cube keeps its 2 entries, so the
        ' adjusts change no data here.
        Assert.Equal(2, r.DD.Entities(Cust).ItemNumber)
        Assert.Equal(2, Cells("M6Adj"))
    End Sub

    <Fact>
    Public Sub AFilteredClearStaysClearedAfterSaveAndReopen()
        MakeDb("M6Clear")
        ' Only this request carries the Keep selection of Customer member 1, so the clear is
        ' limited to C001. The save, unload and reopen that follow use fresh requests without
        ' filters.
        Dim rq = Req("M6Clear")
        rq.ClientFilters = New ClientFilters
        Dim sel As New UserSelection(Cust, UserSelectionMode.Keep)
        sel.ElementsList.Add(New UserSelectionElement With {.ElementIdx = 1})
        rq.ClientFilters.Selections("M6Clear") = New List(Of UserSelection) From {sel}
        Net_Procedure.FLW_ClearCube(rq, "P", "", "V001", True)
        ' Saving, unloading and reopening before the read makes the checked value come from what
        ' was stored, not from memory.
        Net_Procedure.FLW_SavePendingChanges(Req("M6Clear"), "P", "", False)
        Net_Database.DTB_Unload(Req("M6Clear"), True)
        Net_Database.DTB_OpenByName(Req("M6Clear"))
        Assert.Equal(5.0, CDbl(Net_Procedure.FLW_GetCubeValue(Req("M6Clear"), "P", "", "V001"))) ' C001's 12 cleared, C002's 5 kept
    End Sub

    ' The database check keeps a sound cube whose records were saved out of key order.
    <Fact>
    Public Sub DatabaseCheckKeepsTheDataOfASoundCube()
        MakeDb("M6Check", "20210220;C002;5|20210115;C001;10")
        Dim rq = Req("M6Check")
        Dim oStm As COMMON_TYPES_NET.oStmType = Nothing
        ' PreStreamIN opens a stream on the database for the request. The matching PreStreamOUT in
        ' Finally gets rc back and runs even when DtbVerify throws.
        Dim rc = PreStreamIN(oStm, rq)
        ' The .bm5 path is built before the check, from the database folder and the first cube's
        ' tbl name, so its existence can be tested afterwards.
        Dim bm5 = oStm.oDtb.pathDbNam & oStm.oDtb.DDv(1).tbl & ".bm5"
        Dim report As String
        Try
            report = BEng_Verify.DtbVerify(oStm, False)
        Finally
            PreStreamOUT(rq, oStm, rc)
        End Try
        ' The report is searched for the words a repair would leave, and neither may appear.
        Assert.DoesNotContain("Cleared", report)
        Assert.DoesNotContain("Corrupted", report)
        Assert.True(File.Exists(bm5))
    End Sub

    <Fact>
    Public Sub AlignCubeKeepsItsCells()
        MakeDb("M6Align")
        Net_Procedure.FLW_AlignCube(Req("M6Align"), "P", "", "V001", 0, RamBoosterLevel.WithoutRamboosting, False)
        ' The second align passes 1 and True where the first passed 0 and False; the entry count
        ' must still be 2 after both.
        Net_Procedure.FLW_AlignCube(Req("M6Align"), "P", "", "V001", 1, RamBoosterLevel.WithoutRamboosting, True)
        Assert.Equal(2, Cells("M6Align"))
    End Sub

    <Fact>
    Public Sub VariationsResetOnACubeWithoutVariationsLeavesItsData()
        MakeDb("M6Var")
        ' A lower-case cube name and an empty name both return Nothing; Cells then shows the 2
        ' entries untouched.
        Assert.Null(Net_Procedure.FLW_VariationsReset(Req("M6Var"), "v001", VarianceModeEnum.Delta))
        Assert.Null(Net_Procedure.FLW_VariationsReset(Req("M6Var"), "", VarianceModeEnum.Delta))
        Assert.Equal(2, Cells("M6Var"))
    End Sub

    ' The request opens the database in the mode its caller asks for: locked, the database stays
    ' the user's after the request; released, it is shared again.
    <Fact>
    Public Sub DbExclusiveKeepsTheLockUntilReleased()
        MakeDb("M6Excl", "")
        Net_Procedure.FLW_DbExclusive(Req("M6Excl"), "P", "", True)
        Assert.NotNull(BEng_DB.DTBs("M6Excl").LK_ExclusiveUser)
        ' The persistency flag follows the True passed to FLW_DbExclusive.
        Assert.True(BEng_DB.DTBs("M6Excl").LK_ExclusivePersistency)
        Net_Procedure.FLW_DbExclusive(Req("M6Excl"), "P", "", False)
        Assert.Null(BEng_DB.DTBs("M6Excl").LK_ExclusiveUser)
        ' Once released, an ordinary procedure still runs on the database.
        Assert.NotNull(Net_Procedure.FLW_Normalize(Req("M6Excl"), "P", "", 0))
    End Sub

    ' Selections

    <Fact>
    Public Sub CutIronOnEntitySelectsTheCodeOrItsNeighbours()
        ' The three rows make three Customer members. Lower-case c001 with 0 selects index 1
        ' alone; C001 with 1 selects indices 1 and 2.
        MakeDb("M7Ent", "20210115;C001;1|20210115;C002;1|20210115;D003;1")
        Assert.Equal({1}, SelectedIdx(Net_Procedure.FLW_SelectCutIronOnEntity(Req("M7Ent"), False, "P", "", Cust, False, "c001", 0, False, False), "M7Ent"))
        Assert.Equal({1, 2}, SelectedIdx(Net_Procedure.FLW_SelectCutIronOnEntity(Req("M7Ent"), False, "P", "", Cust, False, "C001", 1, False, False), "M7Ent"))
        ' A code that no member has gives TEN_INVALID_SELECTION_ON_ELEMENTS instead of an empty
        ' selection.
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Procedure.FLW_SelectCutIronOnEntity(Req("M7Ent"), False, "P", "", Cust, False, "X999", 1, False, False))
        Assert.Equal(BoardErrorCodes.TEN_INVALID_SELECTION_ON_ELEMENTS, ex.ErrorCode)
    End Sub

    ' A word after a full stop and a space in a description is found as a word of its own.
    <Fact>
    Public Sub CutIronOnDescriptionFindsAWordAfterAFullStop()
        MakeDb("M7Desc")
        ' Member 2 gets the description. The search below passes True where the code searches pass
        ' False.
        Net_Database.ATO_ElementDescritionSave(Req("M7Desc"), Cust, 2, "Sud. Nord")
        Assert.Equal({2}, SelectedIdx(Net_Procedure.FLW_SelectCutIronOnEntity(Req("M7Desc"), False, "P", "", Cust, True, "nord", 0, False, False), "M7Desc"))
    End Sub

    ' Only a tensor cube with cells can be cut; an empty one or a plain cube gives the selection error.
    <Fact>
    Public Sub CutIronOnCubeWithoutTensorCellsGivesTheSelectionError()
        ' tensor:=True adds V002 and loads the same three rows into it, so V002 is not empty here.
        MakeDb("M7Cube", tensor:=True)
        For Each cube In {"V001", "V002"}
            Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Procedure.FLW_SelectCutIronOnCube(Req("M7Cube"), False, "P", "", Cust, cube, "C001", 0, False))
            Assert.Equal(BoardErrorCodes.TEN_INVALID_SELECTION_ON_ELEMENTS, ex.ErrorCode)
        Next
    End Sub

    ' The selection keeps the members with data in the cube; an entity without members has nothing to select.
    <Fact>
    Public Sub SelectBasedOnCubeKeepsTheMembersWithData()
        ' C002's amount is 0, so C001 (index 1) and C003 (index 3) are the members with data.
        MakeDb("M7Based", "20210115;C001;1|20210115;C002;0|20210115;C003;4")
        Assert.Equal({1, 3}, SelectedIdx(Net_Procedure.FLW_SelectBasedOnCube(Req("M7Based"), False, "P", "", Cust, "V001", False), "M7Based"))
        ' With no read, Customer has no members at all.
        MakeDb("M7Bare", "")
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Procedure.FLW_SelectBasedOnCube(Req("M7Bare"), False, "P", "", Cust, "V001", False))
        Assert.Equal(BoardErrorCodes.TEN_INVALID_SELECTION_ON_ELEMENTS, ex.ErrorCode)
    End Sub

    <Fact>
    Public Sub LayoutToPivotTableGivesARowPerCustomerAndNeedsRows()
        MakeDb("M7Pivot")
        Dim lay As New CoreLayout With {.DatabaseName = "M7Pivot"}
        Dim b As New InfocubeBlock With {.BlockType = T_INFOCUBE, .Position = 0, .CubeName = "V001"}
        lay.Blocks.Add(b.ID, b)
        Dim a As New AlgorithmBlock With {.BlockType = T_ALGO, .Position = 1, .Algorithm = "1+2"}
        lay.Blocks.Add(a.ID, a)
        ' With blocks but no row entity the pivot is refused. The same layout object then gets
        ' Customer by row and is run again.
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Procedure.FLW_LayoutToPivotTable(Req("M7Pivot"), lay, "P", ""))
        Assert.Equal(BoardErrorCodes.PvtLayoutNoVertItems, ex.ErrorCode)
        lay.Entities.Add(New LayoutEntity With {.EntityIdx = Cust, .Group = EntityGroup.Row})
        lay.ByRowIdx.Add(Cust)
        ' Showing rows by code puts C001 and C002 among the values, which the joined text is then
        ' searched for.
        lay.RowShowCodeDesc = BoardUtilities.CodeDesc.Code
        Dim r = Net_Procedure.FLW_LayoutToPivotTable(Req("M7Pivot"), lay, "P", "")
        Assert.Equal(BoardErrorCodes.NoError, r.ErrorCode)
        ' Each cell is turned into text and the cells are joined with ";", so Contains can find a
        ' code anywhere in the grid.
        Dim cells = String.Join(";", r.Values.Cast(Of Object).Select(Function(v) CStr(v)))
        Assert.Contains("C001", cells)
        Assert.Contains("C002", cells)
    End Sub

    ' Extract, reload, data mart

    ' The cells are read from the cube's file, which the save does not write: the header alone is checked.
    <Fact>
    Public Sub ExtractCubeWritesItsHeaderInTheDatabaseDatasetFolder()
        MakeDb("M8Ext")
        ' The file name is relative; the extract lands in Dataset\M8Ext under the board folder,
        ' where the next line reads it.
        Net_Procedure.FLW_ExtractCube(Req("M8Ext"), "P", "", "V001", 1, "M8cube.txt", True, True, Nothing)
        Dim lines = File.ReadAllLines(Path.Combine(TestEngine.BoardFolder, "Dataset", "M8Ext", "M8cube.txt"))
        ' The header lists Customer, then Month, then the cube's description, Sales.
        Assert.Equal("Customer" & vbTab & "Month" & vbTab & "Sales", lines(0))
    End Sub

    <Fact>
    Public Sub DataMartIsMadeForEachMemberOfTheEntityWithItsValues()
        MakeDb("M8Mart")
        ' Customer is the entity to split by, and the years 2020 to 2022 match MakeDb's time
        ' range. Each member's database is named by the source name, a space and the member code.
        Net_Procedure.FLW_DataMartCreate(Req("M8Mart"), "P", "", "", Cust, Nothing, "", 2020, 2022, True, False)
        ' From the default csv, C001 is 10 + 2 = 12 and C002 is 5.
        Assert.Equal(12.0, CDbl(Net_Procedure.FLW_GetCubeValue(Req("M8Mart C001"), "P", "", "V001")))
        Assert.Equal(5.0, CDbl(Net_Procedure.FLW_GetCubeValue(Req("M8Mart C002"), "P", "", "V001")))
    End Sub

    ' Restore

    <Fact>
    Public Sub RestoreTakesTheDatabaseBackToItsBackup()
        MakeDb("M9Rest", "")
        ' The backup goes under pathBASE\Database\_Backup, and the restore below takes it back by
        ' the database name.
        Net_Procedure.FLW_DbBackup(Req("M9Rest"), "P", "", BEng_DB.pathBASE & "\Database\_Backup", 0)
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Later", .CodeWidth = 4, .DescWidth = 10, .MaxItemNumber = 10}, DBActionEnum.Add)
        ' Added after the backup, Later gets index 13, one past Region.
        Assert.True(Net_Database.DTB_EntitiesDefinitionSet(Req("M9Rest"), Nothing, ents, -1, False).DD.Entities.ContainsKey(13))
        Dim r = Net_Procedure.FLW_DbRestore(Req("M9Rest"), "P", "", "M9Rest")
        ' The restored dictionary has lost 13 but still has Region, so the structure came from the
        ' backup.
        Assert.False(r.DD.Entities.ContainsKey(13))
        Assert.True(r.DD.Entities.ContainsKey(Region))
    End Sub

    ' A data mart copies Customer (sorted by index) with its pointer file, so its one member can be walked.
    <Fact>
    Public Sub DataMartEntityKeepsItsMemberForAWalk()
        MakeDb("M8Walk")
        Net_Procedure.FLW_DataMartCreate(Req("M8Walk"), "P", "", "", Cust, Nothing, "", 2020, 2022, True, False)
        Net_Procedure.FLW_ExtractEntity(Req("M8Walk C002"), "P", "", Cust, "w.txt", True)
        ' The mart holds only C002, which has no description, so its line ends with the tab.
        Assert.Equal({"Customer" & vbTab & "Customer", "C002" & vbTab}, File.ReadAllLines(Path.Combine(TestEngine.BoardFolder, "Dataset", "M8Walk C002", "w.txt")))
    End Sub

End Class
