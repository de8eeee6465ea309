Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

''' <summary>Tensor cubes (big-data cubes kept in maps): data read into them, unload and load back,
''' selections on their cells.</summary>
Public Class TensorTests

    Private Const Month As Integer = TimeEnts.Month
    Private Const Year As Integer = TimeEnts.Year
    Private Const Cust As Integer = 11

    Private Shared Function Req(db As String) As ClientRequestWithFilters
        Return TestEngine.Request(db)
    End Function

    ''' <summary>A database with the tensor cube V001 on the given entities (Customer is made when
    ''' named), filled from a CSV file of lines "code;code;value" read by FLW_DataRead.</summary>
    Private Shared Sub MakeDb(db As String, dims As Integer(), csv As String, Optional type As DataTypeEnum = DataTypeEnum.Floating)
        Net_Database.DTB_TimeSet(Req(db), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True)
        If dims.Contains(Cust) Then
            Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
            ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 4, .DescWidth = 10, .MaxItemNumber = 100}, DBActionEnum.Add)
            Net_Database.DTB_EntitiesDefinitionSet(Req(db), Nothing, ents, -1, False)
        End If
        Dim c As New Cube With {.Idx = -1, .Extended = "Tensor", .DataType = type, .BigDataMode = 1}
        c.Version.Add(New CubeVersion With {.VersionNumber = 1})
        For Each d In dims
            c.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = d})
        Next
        Net_Database.DTB_CubeDefine(Req(db), c, CubeVersionsCreationMode.None, Nothing, False, False)
        Dim dir = Path.Combine(TestEngine.BoardFolder, db & "Files")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "s.csv"), csv.Replace("|", vbCrLf) & vbCrLf)
        Dim p As New AsciiDataReadProtocol With {.Title = "s", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
        For i = 0 To 1
            Dim f As New AsciiDataReadField With {.Start = i + 1, .Width = 8, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = dims(i)}
            If dims(i) = Cust Then f.Mode = DBManagerReadTypeEnum.APPEND
            p.Fields.Add(f)
        Next
        p.Fields.Add(New AsciiDataReadField With {.Start = 3, .Width = 10, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(Req(db), p, New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(Req(db), "P", "", idx, DataReadProtocolType.Text, "all", False, False, False)
    End Sub

    ''' <summary>The cube's cells as FLW_ExtractCube writes them: "code code value", sorted.</summary>
    Private Shared Function Extract(db As String) As String()
        Dim file = Path.Combine(TestEngine.BoardFolder, "Dataset", db, db & ".txt")
        IO.File.Delete(file)
        Net_Procedure.FLW_ExtractCube(Req(db), "P", "", "V001", 1, db & ".txt", True, True, Nothing)
        Return IO.File.ReadAllLines(file).Skip(1).Select(Function(l) l.Replace(vbTab, " ")).OrderBy(Function(l) l).ToArray()
    End Function

    ' A data read fills the tensor cube; its cells are read back by the cube extract.
    <Fact>
    Public Sub DataReadFillsTheTensorCube()
        MakeDb("T4Read", {Month, Cust}, "202101;C001;10|202102;C002;5|202102;C001;2")
        Assert.Equal({"202101 C001 10", "202102 C001 2", "202102 C002 5"}, Extract("T4Read"))
    End Sub

    ' An extract into a folder whose name holds a dot: the layout file takes the data file's name
    ' and lies beside it, one line a dimension and one for the value.
    <Fact>
    Public Sub ExtractIntoAFolderWithADotWritesItsCfgBesideTheFile()
        MakeDb("T4Dot", {Month, Cust}, "202101;C001;10")
        Dim dir = Path.Combine(TestEngine.BoardFolder, "T4Dot.out")
        Directory.CreateDirectory(dir)
        Net_Procedure.FLW_ExtractCube(Req("T4Dot"), "P", "", "V001", 1, dir & "\cells.txt", True, False, Nothing)
        Assert.Equal("202101C001                  10", File.ReadAllLines(Path.Combine(dir, "cells.txt")).Single())
        Dim cfg = File.ReadAllLines(Path.Combine(dir, "cells.Cfg"))
        Assert.Equal(3, cfg.Length)
        Assert.EndsWith("Tensor", cfg(2))
    End Sub

    ' Rules of the tensor read: rows of one cell add up, wherever they stand in the file; a row whose
    ' period is no member of the time entity is dropped (the tensor read converts no dates).
    ' An Integer cube keeps its values in the Single pages.
    <Fact>
    Public Sub RowsOfOneCellAddUpAndRowsOfUnknownPeriodsAreDropped()
        MakeDb("T4Sum", {Month, Cust}, "202101;C001;10|202101;C002;5|202101;C001;2|20210115;C002;7", DataTypeEnum.Integer)
        Assert.Equal({"202101 C001 12", "202101 C002 5"}, Extract("T4Sum"))
    End Sub

    ' The database with a tensor cube unloads and loads back with its cells (maps and join).
    ' Year x Month: entity members are not written on save, so the cube's dimensions are time
    ' entities; Hourly saves a cube as soon as the read books it.
    <Fact>
    Public Sub TensorCubeUnloadsAndLoadsBackWithItsCells()
        Dim policy = ServerSettings.Default.SavingPolicy
        ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Hourly
        Try
            MakeDb("T7Load", {Year, Month}, "2021;202101;10|2021;202102;5|2022;202203;2")
        Finally
            ServerSettings.Default.SavingPolicy = policy
        End Try
        Assert.True(Net_Database.DTB_Unload(Req("T7Load"), True))
        Net_Database.DTB_OpenByName(Req("T7Load"))
        Assert.Equal({"202101 2021 10", "202102 2021 5", "202203 2022 2"}, Extract("T7Load"))
    End Sub

    ' A cut on a filled text tensor cube selects the members whose text holds the word.
    <Fact>
    Public Sub CutIronOnAFilledTensorCubeSelectsTheMembersWhoseTextHoldsTheWord()
        MakeDb("T7Cut", {Month, Cust}, "202101;C001;red apple|202102;C002;green pear|202102;C003;apple pie", DataTypeEnum.Text)
        Dim r = Net_Procedure.FLW_SelectCutIronOnCube(Req("T7Cut"), False, "P", "", Cust, "V001", "apple", 0, False)
        Dim s = r.ClientFilters.Selections("T7Cut").Single(Function(x) x.EntityIdx = Cust)
        Assert.Equal({1, 3}, s.ElementsList.Select(Function(e) e.ElementIdx).OrderBy(Function(x) x).ToArray())
    End Sub

    ' Merging a new variance delta into the stored variance sums every field that both hold, an
    ' equal value on both sides too: stored {2: 3} and delta {2: 3, 5: -1} give {2: 6, 5: -1}.
    <Fact>
    Public Sub VarianceMergeSumsAFieldThatHoldsTheSameValueOnBothSides()
        MakeDb("T9Var", {Month, Cust}, "202101;C001;10")
        Dim dv = BEng_DB.DTBs("T9Var").DDv(1)
        Dim storedS As New BAR5TENpageTypeS(dv.h_FLD_NR), deltaS As New BAR5TENpageTypeS(dv.h_FLD_NR)
        Dim storedD As New BAR5TENpageTypeD(dv.h_FLD_NR), deltaD As New BAR5TENpageTypeD(dv.h_FLD_NR)
        storedS.AddLast(2, 3, False) : deltaS.AddLast(2, 3, False) : deltaS.AddLast(5, -1, False)
        storedD.AddLast(2, 3, False) : deltaD.AddLast(2, 3, False) : deltaD.AddLast(5, -1, False)
        Assert.Equal({6.0F, -1.0F}, dv.BAR5TEN.MAPSlist(0).VarGetMerge_hbmp_S(storedS, deltaS).cptr(0).vals)
        Assert.Equal({6.0, -1.0}, dv.BAR5TEN.MAPSlist(0).VarGetMerge_hbmp_D(storedD, deltaD).cptr(0).vals)
    End Sub

    ''' <summary>The lines of an extract of db, a tensor cube of the given type with C001 to C009 in 202101,
    ''' under a selection of C009 alone: C001 and C009 lie in one page of the same map, C001 first.</summary>
    Private Shared Function ExtractOfC009Only(db As String, type As DataTypeEnum) As String()
        MakeDb(db, {Month, Cust}, String.Join("|", Enumerable.Range(1, 9).Select(Function(i) "202101;C00" & i & ";" & i)), type)
        Dim rq = Req(db)
        rq.ClientFilters = New ClientFilters
        rq.ClientFilters.Selections(db) = New List(Of UserSelection) From {New UserSelection With {.EntityIdx = Cust, .ElementsList = New List(Of UserSelectionElement) From {New UserSelectionElement(9)}}}
        Net_Procedure.FLW_ExtractCube(rq, "P", "", "V001", 1, db & ".txt", True, True, Nothing)
        Return File.ReadAllLines(Path.Combine(TestEngine.BoardFolder, "Dataset", db, db & ".txt")).Skip(1).ToArray()
    End Function

    ' A cell left out by the selection drops none of the selected cells after it in its page (an
    ' Alfanumeric cube keeps its cells in the Single pages).
    <Fact>
    Public Sub ExtractOfAnAlfanumericCubeUnderASelectionKeepsTheCellsAfterAnUnselectedOne()
        Assert.Equal({"202101" & vbTab & "C009" & vbTab & "9"}, ExtractOfC009Only("T7Sel", DataTypeEnum.Alfanumeric))
    End Sub

    ' The same in a Floating cube, whose cells lie in the Double pages.
    <Fact>
    Public Sub ExtractOfAFloatingCubeUnderASelectionKeepsTheCellsAfterAnUnselectedOne()
        Assert.Equal({"202101" & vbTab & "C009" & vbTab & "9"}, ExtractOfC009Only("T8Sel", DataTypeEnum.Floating))
    End Sub

End Class
