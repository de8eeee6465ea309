' Tests of database calls on cubes, entities, elements and expressions, each against its own
' freshly named database. MakeDb builds that database in one fixed order: time range, the Customer
' and Region entities, the Customer-to-Region relation, the cube, and then, unless the CSV text is
' empty, a text data read that fills the cube and appends customer codes. Cube() reopens the
' database by name to fetch the definition of V001, so tests can pass a current cube object to
' verify, align or variance calls. Several tests unload and reopen a database to prove that a
' change was written to disk and is read back.
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

''' <summary>Database calls on cubes, entities and elements: expressions, replication,
''' item-number saturation, cube align, verify, migrate, groups, variances, clear-all, sparsity,
''' relation scans, codes and the ATO element calls.</summary>
Public Class CubeTests

    Private Const Month As Integer = TimeEnts.Month
    ''' <summary>
    ''' Entity numbers of the two entities MakeDb adds, in the order it adds them.
    ''' </summary>
    Private Const Cust As Integer = 11
    Private Const Region As Integer = 12

    ''' <summary>
    ''' Every call in this class builds a fresh request through this helper, so no request object is
    ''' reused between calls.
    ''' </summary>
    Private Shared Function Req(db As String) As ClientRequestWithFilters
        Return TestEngine.Request(db)
    End Function

    ''' <summary>A database with Customer (11) under Region (12) and the cube V001 "Sales" (Month x
    ''' Customer), filled from a CSV file of lines "yyyyMMdd;customer;amount".</summary>
    Private Shared Sub MakeDb(db As String, Optional csv As String = "20210115;C001;10|20210220;C002;5|20210220;C001;2", Optional bigData As Short = 0, Optional dims As Integer() = Nothing)
        ' Only a cube of more than two dimensions marks a dimension sparse, and then only entities
        ' numbered above 10: with dims {Month, Cust, Region}, Customer (11) and Region (12) become
        ' sparse.
        If dims Is Nothing Then dims = {Month, Cust}
        Net_Database.DTB_TimeSet(Req(db), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True)
        For Each n In {"Customer", "Region"}
            Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
            ents.Add(New CoreEntity With {.Idx = -1, .Description = n, .CodeWidth = 4, .DescWidth = 10, .MaxItemNumber = 100}, DBActionEnum.Add)
            Net_Database.DTB_EntitiesDefinitionSet(Req(db), Nothing, ents, -1, False)
        Next
        ' Customer is linked to Region as its parent. The relation scan and ATO tests depend on
        ' this link.
        Net_Database.DTB_RelationDefine(Req(db), Cust, New List(Of Integer) From {Region})
        Dim c As New Cube With {.Idx = -1, .Extended = "Sales", .DataType = DataTypeEnum.Floating, .BigDataMode = bigData}
        c.Version.Add(New CubeVersion With {.VersionNumber = 1})
        For Each d In dims
            c.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = d, .IsSparse = dims.Length > 2 AndAlso d > 10})
        Next
        Net_Database.DTB_CubeDefine(Req(db), c, CubeVersionsCreationMode.None, Nothing, False, False)
        ' An empty CSV stops here, so the cube is defined but holds no data and Customer has no
        ' members.
        If csv = "" Then Return
        Dim dir = Path.Combine(TestEngine.BoardFolder, db & "Files")
        Directory.CreateDirectory(dir)
        ' Records are written separated by "|" in the argument, and each "|" becomes a line break.
        ' A final line break ends the last record.
        File.WriteAllText(Path.Combine(dir, "s.csv"), csv.Replace("|", vbCrLf) & vbCrLf)
        Dim p As New AsciiDataReadProtocol With {.Title = "s", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
        ' Column 1 is the yyyyMMdd date mapped to Month, and every other dimension takes one code
        ' column after it. For the default two dimensions the layout is date, customer, amount.
        p.Fields.Add(New AsciiDataReadField With {.Start = 1, .Width = 8, .Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = Month})
        For i = 1 To dims.Length - 1
            ' APPEND lets the read create unknown codes as new members. Without it the first load
            ' would find no customers to post to.
            p.Fields.Add(New AsciiDataReadField With {.Start = i + 1, .Width = 4, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = dims(i), .Mode = DBManagerReadTypeEnum.APPEND})
        Next
        ' The amount always sits in the column after the last code column and goes to cube number
        ' 1: column 3 for two dimensions, column 4 for three.
        p.Fields.Add(New AsciiDataReadField With {.Start = dims.Length + 1, .Width = 10, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(Req(db), p, New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(Req(db), "P", "", idx, DataReadProtocolType.Text, "all", False, False, False)
    End Sub

    Private Shared Function Cube(db As String) As Cube
        ' Single throws unless exactly one cube has the trimmed name V001, so the helper needs
        ' MakeDb to have run first.
        Return Net_Database.DTB_OpenByName(Req(db)).DD.Cubes.Single(Function(x) x.Name.Trim = "V001")
    End Function

    ' Expressions

    Private Shared Function ExpressionLayout(db As String, label As String, ByRef id As Guid) As CoreLayout
        ' The layout is an infocube block on V001 at position 0, followed by the algorithm block
        ' "a*2" at position 1 that carries the expression's label.
        Dim lay As New CoreLayout With {.DatabaseName = db}
        Dim b As New InfocubeBlock With {.BlockType = T_INFOCUBE, .Position = 0, .CubeName = "V001"}
        lay.Blocks.Add(b.ID, b)
        Dim a As New AlgorithmBlock With {.BlockType = T_ALGO, .Position = 1, .Algorithm = "a*2", .Label = label}
        lay.Blocks.Add(a.ID, a)
        ' The algorithm block's ID goes back through the ByRef argument, because
        ' DTB_ExpressionSave takes the layout and this ID as separate arguments.
        id = a.ID
        Return lay
    End Function

    <Fact>
    Public Sub ExpressionIsSavedInToolsAndReadBackOnOpen()
        MakeDb("UExp")
        Dim id As Guid
        Net_Database.DTB_ExpressionSave(Req("UExp"), ExpressionLayout("UExp", "Double", id), id)
        ' The expression is expected in Tools\Expressions.dat inside the database's .hbmp folder.
        Assert.True(File.Exists(Path.Combine(TestEngine.BoardFolder, "Database", "UExp.hbmp", "Tools", "Expressions.dat")))
        Assert.True(Net_Database.DTB_Unload(Req("UExp"), True))
        Net_Database.DTB_OpenByName(Req("UExp"))
        ' The first saved expression is read back under key E001. Its label is in est, and
        ' CubeRifIdx 1 points to V001.
        Dim e = BEng_DB.DTBs("UExp").ExpressionsList("E001")
        Assert.Equal("Double", e.est.Trim)
        Assert.Equal(1, e.CubeRifIdx)
    End Sub

    ' A label that names a cube is refused; the same label again replaces the expression.
    <Fact>
    Public Sub ExpressionNamedLikeACubeIsRefusedAndASecondSaveReplacesTheFirst()
        MakeDb("UExpR", "")
        Dim id As Guid
        ' " sales" differs from the cube name "Sales" only by a leading space and letter case, yet
        ' it is refused. The label check therefore ignores both.
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Database.DTB_ExpressionSave(Req("UExpR"), ExpressionLayout("UExpR", " sales", id), id))
        Assert.Equal(BoardErrorCodes.FORMULA_CUBE_EXISTS, ex.ErrorCode)
        Net_Database.DTB_ExpressionSave(Req("UExpR"), ExpressionLayout("UExpR", "Twice", id), id)
        ' "TWICE" matches "Twice" apart from letter case, so the list still holds a single
        ' expression, now labelled "TWICE".
        Net_Database.DTB_ExpressionSave(Req("UExpR"), ExpressionLayout("UExpR", "TWICE", id), id)
        Assert.Equal("TWICE", BEng_DB.DTBs("UExpR").ExpressionsList.Values.Single().est)
    End Sub

    ' Replication

    <Fact>
    Public Sub ReplicateCopiesTheEntityAndTheEntitiesAboveIt()
        MakeDb("URep", "")
        ' Replicating Customer also copies Region, the entity above it, and each copy's
        ' description gets the suffix " [R]".
        Dim r = Net_Database.DTB_Replicate(Req("URep"), Cust)
        Dim names = r.DD.Entities.Values.Select(Function(e) e.CoreEntity.Description.Trim).ToList
        Assert.Contains("Customer [R]", names)
        Assert.Contains("Region [R]", names)
    End Sub

    ' A batch that sets the cut-off and removes a replica while another replica stays keeps the
    ' new cut-off, read back after a reload.
    <Fact>
    Public Sub CutOffSetWithTheRemovalOfOneReplicaIsSaved()
        MakeDb("URepCut", "")
        Dim r = Net_Database.DTB_Replicate(Req("URepCut"), Cust)
        Dim replica = r.DD.Entities.Values.Single(Function(e) e.CoreEntity.Description.Trim = "Customer [R]").CoreEntity
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(replica, DBActionEnum.Remove)
        ' The same batch removes the replica and sets the cut-off to 500. Region [R] is still
        ' present.
        Net_Database.DTB_EntitiesDefinitionSet(Req("URepCut"), Nothing, ents, 500, False)
        Assert.True(Net_Database.DTB_Unload(Req("URepCut"), True))
        Net_Database.DTB_OpenByName(Req("URepCut"))
        Assert.Equal(500, BEng_DB.DTBs("URepCut").BeXmlHDR.EntCutOff)
    End Sub

    ' Time entities are never replicated, and an entity that has a replica gets no second one.
    <Fact>
    Public Sub MultipleReplicateSkipsTimeEntitiesAndEntitiesAlreadyReplicated()
        MakeDb("URepM", "")
        Dim r = Net_Database.DTB_MultipleReplicate(Req("URepM"), New List(Of Integer) From {Month, Region})
        ' Month is skipped and only Region is replicated. The replica takes index 13, the next
        ' after Region (12).
        Assert.Equal(13, r.DD.Entities.Count)
        Assert.Equal("Region [R]", r.DD.Entities(13).CoreEntity.Description.Trim)
        r = Net_Database.DTB_MultipleReplicate(Req("URepM"), New List(Of Integer) From {Region})
        ' The count is still 13 after asking again for Region, so no second replica was added.
        Assert.Equal(13, r.DD.Entities.Count)
    End Sub

    ' Saturation: the target is the items held times the multiplier, rounded up on the second digit.

    <Fact>
    Public Sub MaxItemNrMaximizeEnlargesTheEntitiesOfTheCube()
        MakeDb("UMax")
        Dim r = Net_Database.DTB_MaxItemNrMaximize(Req("UMax"), 100)
        ' With the default CSV, Customer holds two members, C001 and C002. With a multiplier of
        ' 100 the call raises its maximum from 100 to 210.
        Assert.Equal(210, r.DD.Entities(Cust).CoreEntity.MaxItemNumber)
    End Sub

    ' A multiplier out of 1..1000 becomes 1.2: two items times 1.2 stay under 100, nothing grows.
    <Fact>
    Public Sub MaxItemNrMaximizeWithAMultiplierOutOfRangeLeavesTheEntity()
        MakeDb("UMaxOut")
        Dim r = Net_Database.DTB_MaxItemNrMaximize(Req("UMaxOut"), 5000)
        Assert.Equal(100, r.DD.Entities(Cust).CoreEntity.MaxItemNumber)
    End Sub

    ' Cubes

    <Fact>
    Public Sub CubeVerifyGivesTheTotalOfEachVersion()
        MakeDb("UVer")
        Dim v = Net_Database.DTB_CubeVerify(Req("UVer"), Cube("UVer"))
        ' The result is keyed by version number. Version 1 totals the three loaded amounts: 10 + 5
        ' + 2 = 17.
        Assert.Equal(17.0, v(1))
    End Sub

    <Fact>
    Public Sub CubeAlignKeepsTheCubeTotal()
        MakeDb("UAlign")
        Assert.True(Net_Database.DTB_CubeAlign(Req("UAlign"), Cube("UAlign")))
        ' After the align, the total is still 17, the same as before.
        Assert.Equal(17.0, Net_Database.DTB_CubeVerify(Req("UAlign"), Cube("UAlign"))(1))
    End Sub

    ' The cubes are extracted, redefined as big-data cubes and read back from the extract.
    <Fact>
    Public Sub CubesMigrateTurnsPlainCubesIntoBigDataCubesWithTheirData()
        MakeDb("UMig")
        ' True asks the call to extract the data, redefine the cubes and read the data back. The
        ' test then checks that V001 is no longer a plain cube.
        Dim r = Net_Database.DTB_CubesMigrate(Req("UMig"), True)
        Assert.NotEqual(0, r.DD.Cubes.Single().BigDataMode)
        Net_Procedure.FLW_ExtractCube(Req("UMig"), "P", "", "V001", 1, "UMig.txt", True, True, Nothing)
        ' Skip(1) drops the extract's header row, and tabs become spaces so the rows can be
        ' compared as plain strings.
        Dim lines = File.ReadAllLines(Path.Combine(TestEngine.BoardFolder, "Dataset", "UMig", "UMig.txt")).Skip(1).Select(Function(l) l.Replace(vbTab, " "))
        ' Rows are sorted before comparing, so the order of the extract does not matter. Each row
        ' holds a month, a customer and the cell's amount, such as 2 for C001 in February.
        Assert.Equal({"202101 C001 10", "202102 C001 2", "202102 C002 5"}, lines.OrderBy(Function(l) l).ToArray())
    End Sub

    ' Without an extract there is nothing to read back: the folder error.
    <Fact>
    Public Sub CubesMigrateWithoutExtractEndsWithTheFolderError()
        MakeDb("UMigNo", "")
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Database.DTB_CubesMigrate(Req("UMigNo"), False))
        Assert.Equal(BoardErrorCodes.Class_oStmType_Folder_does_not_exists, ex.ErrorCode)
    End Sub

    ' A text cube has no total, and a migrate leaves it a plain cube.
    <Fact>
    Public Sub TextCubeIsNeitherTotalledNorMigrated()
        MakeDb("UTxt")
        ' A second cube of Text type is added, dimensioned by Customer alone.
        Dim c As New Cube With {.Idx = -1, .Extended = "Note", .DataType = DataTypeEnum.Text}
        c.Version.Add(New CubeVersion With {.VersionNumber = 1, .Dimensions = New List(Of Dimension) From {New Dimension With {.EntityIdx = Cust}}})
        Dim note = Net_Database.DTB_CubeDefine(Req("UTxt"), c, CubeVersionsCreationMode.None, Nothing, False, False).DD.Cubes.Single(Function(x) x.Extended.Trim = "Note")
        ' For a text cube, verify returns Nothing rather than totals.
        Assert.Null(Net_Database.DTB_CubeVerify(Req("UTxt"), note))
        Dim r = Net_Database.DTB_CubesMigrate(Req("UTxt"), True)
        Assert.Equal(0, r.DD.Cubes.Single(Function(x) x.Extended.Trim = "Note").BigDataMode)
        ' The same migrate call still converts the numeric cube V001.
        Assert.NotEqual(0, r.DD.Cubes.Single(Function(x) x.Name.Trim = "V001").BigDataMode)
    End Sub

    <Fact>
    Public Sub CubeGroupsAreDefinedAndReadBackOnOpen()
        MakeDb("UGrp", "")
        Dim g As New DB_Group("Finance")
        ' The group holds the single number 1. The reopened definition must return exactly {1}.
        g.Items.Add(1)
        Net_Database.DTB_CubeGroupsDefine(Req("UGrp"), New List(Of DB_Group) From {g})
        Assert.True(Net_Database.DTB_Unload(Req("UGrp"), True))
        Dim back = Net_Database.DTB_OpenByName(Req("UGrp")).DD.CubeGroups.Single(Function(x) x.Description = "Finance")
        Assert.Equal({1}, back.Items.ToArray())
    End Sub

    <Fact>
    Public Sub VariancesOfABigDataCubeAreSetThenRemoved()
        ' bigData:=1 creates V001 as a big-data cube, the only kind whose variances the call sets.
        MakeDb("UVar", bigData:=1)
        Dim c = Cube("UVar")
        c.VarianceModeList = New HashSet(Of VarianceModeEnum) From {VarianceModeEnum.Delta}
        Net_Database.DTB_CubeDefineVariances(Req("UVar"), c)
        Dim db = BEng_DB.DTBs("UVar")
        Assert.Contains(VarianceModeEnum.Delta, db.DDv(1).tenVarianceList)
        ' The Delta mode is stored twice: in the in-memory list of cube 1 and as "D" in the cube's
        ' tenVariances record field.
        Assert.Equal("D", db.BeXmlDDv.Records.Single(Function(x) x.nam.Trim = "V001").tenVariances)
        c.VarianceModeList.Clear()
        Net_Database.DTB_CubeDefineVariances(Req("UVar"), c)
        Assert.Empty(db.DDv(1).tenVarianceList)
        ' Clearing the set empties both the list and the stored text.
        Assert.Equal("", db.BeXmlDDv.Records.Single(Function(x) x.nam.Trim = "V001").tenVariances)
    End Sub

    <Fact>
    Public Sub VariancesOfAPlainCubeAreNotSet()
        MakeDb("UVarPl", "")
        Dim c = Cube("UVarPl")
        c.VarianceModeList = New HashSet(Of VarianceModeEnum) From {VarianceModeEnum.Delta}
        ' For a plain cube the call returns Nothing and leaves the variance list empty.
        Assert.Null(Net_Database.DTB_CubeDefineVariances(Req("UVarPl"), c))
        Assert.Empty(BEng_DB.DTBs("UVarPl").DDv(1).tenVarianceList)
    End Sub

    ' Clear-all empties the cubes (and the members, for entities) and keeps the definitions.
    <Fact>
    Public Sub CubesClearAllEmptiesTheCubesAndKeepsTheMembers()
        MakeDb("UClrC")
        Dim r = Net_Database.DTB_CubesClearAll(Req("UClrC"), PageSize.Small)
        Assert.Single(r.DD.Cubes)
        ' Verify totals must all be zero after the clear.
        Assert.Empty(Net_Database.DTB_CubeVerify(Req("UClrC"), Cube("UClrC")).Values.Where(Function(v) v <> 0))
        ' C001 still exists, so the clear leaves Customer's members in place.
        Assert.True(Net_Database.DTB_CodeExists(Req("UClrC"), Cust, 0, "C001"))
    End Sub

    <Fact>
    Public Sub EntitiesClearAllEmptiesMembersAndCubes()
        MakeDb("UClrE")
        Dim r = Net_Database.DTB_EntitiesClearAll(Req("UClrE"), PageSize.Small)
        Assert.Equal(0, r.DD.Entities(Cust).ItemNumber)
        ' The time entity Month keeps its members, while Customer drops to zero.
        Assert.True(r.DD.Entities(Month).ItemNumber > 0)
        Assert.Empty(Net_Database.DTB_CubeVerify(Req("UClrE"), Cube("UClrE")).Values.Where(Function(v) v <> 0))
    End Sub

    ' Sparsity and tensor cleaning

    ' Customer x Region holds 3 of its 3 x 2 combinations: 50 percent.
    <Fact>
    Public Sub SparsityLoadGivesTheFillOfTheSparsity()
        ' Three dimensions make Customer and Region sparse in MakeDb, so the CSV carries a region
        ' code before the amount.
        MakeDb("USpa", "20210115;C001;R1;1|20210115;C002;R1;1|20210115;C003;R2;1", dims:={Month, Cust, Region})
        ' Only one sparsity, built from Customer and Region, is expected in the database.
        Dim s = Net_Database.DTB_SparsityLoad(Req("USpa")).Single()
        Assert.Equal({"Customer", "Region"}, s.Entities.Select(Function(e) e.Description).OrderBy(Function(x) x).ToArray())
        Assert.Equal(3, s.ItemCount)
        Assert.Equal(50.0, s.FillPercent)
    End Sub

    ' A cube of fewer than four dimensions is removed, with its data reader.
    <Fact>
    Public Sub RemoveEmptyOrSimpleCubesDropsASmallCube()
        ' MakeDb's cube has only two dimensions, which falls under this call's limit.
        MakeDb("UTen")
        Net_Database.TEN_RemoveEmptyOrSimpleCubes(Req("UTen"), PageSize.Small)
        Assert.Empty(Net_Database.DTB_OpenByName(Req("UTen")).DD.Cubes)
    End Sub

    ' Relation scans: they list the relations whose members lack a parent.

    <Fact>
    Public Sub RelationScansListRelationsWithMembersWithoutParent()
        ' Only C001 is loaded, and Region has no members yet, so C001 has no parent.
        MakeDb("URelS", "20210115;C001;1")
        Assert.Contains(Net_Database.DTB_RelationsBottomUpScan(Req("URelS")), Function(p) p.First = Cust AndAlso p.Second = Region)
        Dim links As New GenericSerializableHashtable(Of Integer, Integer)
        ' R1 is created in Region, and its new index is kept to link to.
        Dim reg = Net_Database.ATO_ElementSave(Req("URelS"), New ATONewElement With {.EntityIdx = Region, .ThisElement = New Element(0, "R1", "North")}).NewElementIdx
        links.Add(1, reg)
        ' The map's key 1 is customer C001, the only member, and its value is R1's index. Once
        ' set, neither scan lists anything.
        Net_Database.DTB_RelationElementsSetIdx(Req("URelS"), Cust, Region, links)
        Assert.Empty(Net_Database.DTB_RelationsBottomUpScan(Req("URelS")))
        Assert.Empty(Net_Database.DTB_RelationsTopDownScan(Req("URelS")))
    End Sub

    ' Codes and ATO elements

    <Fact>
    Public Sub CodeOfTheElementItselfAndBlankCodesAreNotTaken()
        MakeDb("UCode", "20210115;C001;1")
        ' Index 1 is C001 itself, so the element's own code does not count as taken.
        Assert.False(Net_Database.DTB_CodeExists(Req("UCode"), Cust, 1, "C001"))
        ' Index 2 is another element, so "C001 " counts as taken. The trailing space does not stop
        ' the match.
        Assert.True(Net_Database.DTB_CodeExists(Req("UCode"), Cust, 2, "C001 "))
        ' A code made only of blanks is never reported as taken.
        Assert.False(Net_Database.DTB_CodeExists(Req("UCode"), Cust, 0, "  "))
    End Sub

    <Fact>
    Public Sub AtoElementSaveAddsTheMemberUnderItsParent()
        MakeDb("UAto", "")
        Dim p As New ATONewElement With {.EntityIdx = Cust, .ThisElement = New Element(0, "K1", "Ann")}
        ' The parent R1 is saved together with the new customer K1 and linked to it as its Region.
        p.MoreAggElements.Add(New ATONewElement With {.EntityIdx = Region, .ThisElement = New Element(0, "R1", "North")})
        Dim r = Net_Database.ATO_ElementSave(Req("UAto"), p)
        Assert.Equal(1, r.NewElementIdx)
        Assert.True(Net_Database.DTB_CodeExists(Req("UAto"), Region, 0, "R1"))
        Dim more = Net_Database.ATO_RelationsMoreAggregateGetIdxs(Req("UAto"), Cust, 1)
        ' The result maps each parent entity to the parent's index: K1's Region parent is member
        ' 1.
        Assert.Equal(1, more(Region))
        ' A customer index with no member (9) yields an empty map.
        Assert.Empty(Net_Database.ATO_RelationsMoreAggregateGetIdxs(Req("UAto"), Cust, 9))
    End Sub

    ' An incremental member takes the next number as its code; a new member with a code already
    ' held is refused and nothing is added.
    <Fact>
    Public Sub AtoElementSaveNumbersIncrementalMembersAndRefusesAHeldCode()
        MakeDb("UAtoN", "20210115;C001;1")
        Dim r = Net_Database.ATO_ElementSave(Req("UAtoN"), New ATONewElement With {.EntityIdx = Cust, .AutoIncremental = True, .ThisElement = New Element(0, "", "New")})
        ' C001 already holds index 1. The incremental member gets index 2, and its code is that
        ' number zero-padded to the code width of 4: "0002".
        Assert.Equal(2, r.NewElementIdx)
        Assert.True(Net_Database.DTB_CodeExists(Req("UAtoN"), Cust, 0, "0002"))
        r = Net_Database.ATO_ElementSave(Req("UAtoN"), New ATONewElement With {.EntityIdx = Cust, .ThisElement = New Element(0, "C001", "Again")})
        ' Index 0 signals the refusal, and the member count stays at 2.
        Assert.Equal(0, r.NewElementIdx)
        Assert.Equal(2, r.DD.Entities(Cust).ItemNumber)
    End Sub

    <Fact>
    Public Sub AtoElementDescriptionSaveRenamesTheMemberWithinItsWidth()
        MakeDb("UAtoD")
        Net_Database.ATO_ElementDescritionSave(Req("UAtoD"), Cust, 1, "Renamed member")
        ' Customer's description width is 10, so "Renamed member" is stored cut to "Renamed me".
        Assert.Equal("Renamed me", Net_Interface.NET_ElementByIdx(Req("UAtoD"), Cust, 1).Description.Trim)
        Net_Database.ATO_ElementDescritionSave(Req("UAtoD"), Cust, 1, "")
        ' An empty description leaves the stored one unchanged.
        Assert.Equal("Renamed me", Net_Interface.NET_ElementByIdx(Req("UAtoD"), Cust, 1).Description.Trim)
    End Sub

End Class
