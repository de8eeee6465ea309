' Tests of data readers: saving, listing and removing the text, ODBC, ROLAP and drill-through
' protocols and their groups; server-level SQL connections; previews of source files; and reads
' that append members and fill cubes. NewDb builds a database with Customer and one Month x
' Customer cube, SourceFolder writes a source file, and CsvProtocol maps a "date;code;amount" file
' onto them. Tests then save the protocol, run FLW_DataRead with it, and check member counts, the
' number of cells of cube 1 (through CubeCells) or the log the read writes. SQL and SAP tests have
' no server to reach and check only how the calls fail.
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

''' <summary>Data readers: protocols, SQL connections, source preview, reads into cubes, SAP and connector sources, clears.</summary>
Public Class DataReadTests

    Private Const Customer As Integer = 11
    Private Const Month As Integer = TimeEnts.Month

    ''' <summary>A database with the entity Customer (11) and the cube V001 (Month x Customer).</summary>
    Private Shared Function NewDb(name As String) As ClientRequestWithFilters
        ' The database is built in a fixed order: time range first, then the entity, then the
        ' cube. Only then is a fresh request returned for the caller's next call.
        Net_Database.DTB_TimeSet(TestEngine.Request(name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True)
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(name), New List(Of DB_Group), ents, -1, False)
        ' The cube is Month x Customer, the first cube of the database, which the CSV protocol
        ' addresses as cube 1.
        Dim c As New Cube With {.Idx = -1, .Name = "Amount", .Extended = "Amount", .DataType = DataTypeEnum.Floating}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = Month})
        v.Dimensions.Add(New Dimension With {.EntityIdx = Customer})
        c.Version.Add(v)
        Net_Database.DTB_CubeDefine(TestEngine.Request(name), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Return TestEngine.Request(name)
    End Function

    ''' <summary>A folder of the test's own with one file.</summary>
    Private Shared Function SourceFolder(name As String, file As String, text As String) As String
        ' Each test passes its own folder name, so the source files of different tests never share
        ' a folder.
        Dim dir = Path.Combine(TestEngine.BoardFolder, name)
        Directory.CreateDirectory(dir)
        IO.File.WriteAllText(Path.Combine(dir, file), text)
        Return dir
    End Function

    ''' <summary>A CSV protocol: month date in column 1, customer code in 2 (appended or not), amount in 3.</summary>
    Private Shared Function CsvProtocol(dir As String, appendCodes As Boolean) As AsciiDataReadProtocol
        Dim p As New AsciiDataReadProtocol With {.Title = "sales", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
        p.Fields.Add(New AsciiDataReadField With {.Start = 1, .Width = 8, .Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = Month})
        ' With appendCodes False, a code not already in Customer cannot be added, and the record
        ' is discarded.
        p.Fields.Add(New AsciiDataReadField With {.Start = 2, .Width = 6, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = Customer,
                     .Mode = If(appendCodes, DBManagerReadTypeEnum.APPEND, DBManagerReadTypeEnum.NONE)})
        p.Fields.Add(New AsciiDataReadField With {.Start = 3, .Width = 10, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Return p
    End Function

    Private Shared Function Group(ParamArray items As Integer()) As List(Of DB_Group)
        ' The result is one group named "G" holding the given protocol numbers.
        Dim g As New DB_Group With {.Description = "G"}
        g.Items.AddRange(items)
        Return New List(Of DB_Group) From {g}
    End Function

    Private Shared Function CubeCells(db As String) As Integer
        Dim dv = BEng_DB.DTBs(db).DDv(1)
        ' The count is taken from cube 1's BAR5064 collection. A cube that has never been filled
        ' has none, which counts as 0.
        Return If(dv.BAR5064 Is Nothing, 0, dv.BAR5064.Count)
    End Function

    ' Data-reader protocols and groups

    <Fact>
    Public Sub AsciiProtocolIsStoredListedAndReadBack()
        Dim rq = NewDb("C1Prot")
        Dim dir = SourceFolder("C1ProtFiles", "a.csv", "x")
        ' The group passes 0, and the stored group is later read back as {1}, the number given to
        ' this new protocol.
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(rq, CsvProtocol(dir, True), Group(0))
        Assert.Equal(1, idx)
        Dim p = Net_DataRead.RED_GetAsciiProtocol(TestEngine.Request("C1Prot"), idx)
        Assert.Equal(dir, p.Path)
        ' Fields is zero-based, so Fields(1) is the customer column and Fields(2) the amount
        ' column.
        Assert.Equal(Customer, p.Fields(1).EntityIdx)
        Assert.Equal(DBManagerReadTypeEnum.APPEND, p.Fields(1).Mode)
        Assert.Equal(1, p.Fields(2).HyperCubeIdx)
        ' a.csv, the only file in the folder, matches the pattern "*.csv".
        Assert.Single(p.Files)
        Dim all = Net_DataRead.RED_GetProtocols(TestEngine.Request("C1Prot"), False)
        Assert.Equal({1}, all.ASCIIGroups(0).Items.ToArray())
        Assert.Equal("sales", all.Protocols.Single().Title)
        ' Saving a protocol also writes a change log under the database's Common folder.
        Assert.True(File.Exists(Path.Combine(TestEngine.BoardFolder, "Database", "C1Prot.hbmp", "Common", "DbChanges.log")))
    End Sub

    <Fact>
    Public Sub EachKindNumbersItsNewProtocolsInItsOwnRange()
        Dim rq = NewDb("C1Numbers")
        Dim dir = SourceFolder("C1NumbersFiles", "a.csv", "x")
        Assert.Equal(1, Net_DataRead.RED_SetAsciiProtocol(rq, CsvProtocol(dir, True), New List(Of DB_Group)))
        ' The second text protocol gets 2, while the first protocol of each other kind still
        ' starts at 1.
        Assert.Equal(2, Net_DataRead.RED_SetAsciiProtocol(TestEngine.Request("C1Numbers"), CsvProtocol(dir, True), New List(Of DB_Group)))
        Assert.Equal(1, Net_DataRead.RED_SetOdbcProtocol(TestEngine.Request("C1Numbers"), New ODBCDataReadProtocol With {.Title = "odbc"}, Group(0)))
        Assert.Equal(1, Net_DataRead.RED_SetRolapProtocol(TestEngine.Request("C1Numbers"), New ROLAPDataReadProtocol With {.Title = "rolap", .SqlBuffer = 7}))
        Assert.Equal(1, Net_DataRead.RED_SetDTProtocol(TestEngine.Request("C1Numbers"), New DrillThroughDataReadProtocol With {.Title = "dt"}, Group(0)))
        Assert.Equal("odbc", Net_DataRead.RED_GetOdbcProtocol(TestEngine.Request("C1Numbers"), 1).Title)
        Dim rolap = Net_DataRead.RED_GetRolapProtocol(TestEngine.Request("C1Numbers"), 1)
        Assert.Equal(7, rolap.SqlBuffer)
        Assert.Equal("dt", Net_DataRead.RED_GetDTProtocol(TestEngine.Request("C1Numbers"), 1).Title)
        ' The list leaves ROLAP out; drill-through only lists that range alone.
        Dim all = Net_DataRead.RED_GetProtocols(TestEngine.Request("C1Numbers"), False)
        Assert.Equal({"sales", "sales", "odbc", "dt"}, all.Protocols.Select(Function(x) x.Title).ToArray())
        Assert.Equal({1}, all.ODBCGroups(0).Items.ToArray())
        Assert.Equal("dt", Net_DataRead.RED_GetProtocols(TestEngine.Request("C1Numbers"), True).Protocols.Single().Title)
        ' Removing the ODBC protocol 1 leaves the text protocol 1.
        Assert.True(Net_DataRead.RED_RemoveProtocol(TestEngine.Request("C1Numbers"), New ODBCDataReadProtocol With {.Idx = 1}))
        ' The ODBC protocol is gone, but the text protocol with the same number 1 is untouched.
        Assert.Null(Net_DataRead.RED_GetOdbcProtocol(TestEngine.Request("C1Numbers"), 1))
        Assert.NotNull(Net_DataRead.RED_GetAsciiProtocol(TestEngine.Request("C1Numbers"), 1))
    End Sub

    <Fact>
    Public Sub DrillThroughProtocolLoadsAFieldOfNoTypeAsSaved()
        Dim rq = NewDb("C1DtNone")
        Dim p As New DrillThroughDataReadProtocol With {.Title = "dt"}
        ' BRDNN is the field type tested here, and it must round-trip unchanged with its SQL field
        ' name.
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDNN, .Sqlfield = "note"})
        Dim idx = Net_DataRead.RED_SetDTProtocol(rq, p, Group(0))
        Dim f = Net_DataRead.RED_GetDTProtocol(TestEngine.Request("C1DtNone"), idx).Fields.Single()
        Assert.Equal(DBManagerDataReaderFieldTypeEnum.BRDNN, f.Type)
        Assert.Equal("note", f.Sqlfield)
    End Sub

    <Fact>
    Public Sub SettingOneKindOfGroupsKeepsTheOthers()
        Dim rq = NewDb("C1Groups")
        Net_DataRead.RED_SetAsciiGroups(rq, Group(1, 2))
        Net_DataRead.RED_SetOdbcGroups(TestEngine.Request("C1Groups"), Group(3))
        Net_DataRead.RED_SetDTGroups(TestEngine.Request("C1Groups"), Group(4))
        Dim all = Net_DataRead.RED_GetProtocols(TestEngine.Request("C1Groups"), False)
        ' Each setter replaces only its own kind of groups, so after the three calls every kind
        ' keeps what was set for it.
        Assert.Equal({1, 2}, all.ASCIIGroups(0).Items.ToArray())
        Assert.Equal({3}, all.ODBCGroups(0).Items.ToArray())
        Assert.Equal({4}, all.DrillThroughGroups(0).Items.ToArray())
    End Sub

    ' SQL connections, tables, preview (no database server here: the calls end at the connection)

    <Fact>
    Public Sub SqlConnectionIsSavedListedAndRemoved()
        Dim con As New ProtocolConnection With {.ConName = "C1Conn", .ConRDBMStype = 1, .ConConnectionString = "DSN=C1NoSuchDsn", .ConUserName = "u", .ConPassword = "pw"}
        ' TestEngine.Request("") gives a request not bound to a database, which these server-level
        ' connection calls take.
        Assert.True(Net_DataRead.RED_SqlSaveConnection(TestEngine.Request(""), con))
        ' The lookup by "c1conn" finds the connection saved as "C1Conn", so names are matched
        ' ignoring case. The password comes back as saved.
        Dim back = Net_DataRead.RED_SqlGetConnection(TestEngine.Request(""), "c1conn")
        Assert.Equal("DSN=C1NoSuchDsn", back.ConConnectionString)
        Assert.Equal("pw", back.ConPassword)
        ' The list shows each connection under its name prefixed with "@".
        Assert.Contains("@C1Conn", Net_DataRead.RED_GetConnectionsList(TestEngine.Request("")))
        ' The name passed to removal has blanks and different case, and still removes the
        ' connection. The returned list of remaining connections may be Nothing.
        Dim left = Net_DataRead.RED_SqlRemoveConnection(TestEngine.Request(""), " C1CONN ")
        Assert.True(left Is Nothing OrElse Not left.Contains("@C1Conn"))
        ' After removal, the lookup still returns an object, but one with no name.
        Assert.Null(Net_DataRead.RED_SqlGetConnection(TestEngine.Request(""), "C1Conn").ConName)
    End Sub

    <Fact>
    Public Sub SqlCallsOnAnUnreachableSourceEndWithTheConnectionError()
        Net_DataRead.RED_SqlSaveConnection(TestEngine.Request(""), New ProtocolConnection With {.ConName = "C1Down", .ConRDBMStype = 1, .ConConnectionString = "DSN=C1NoSuchDsn"})
        Dim tables = Net_DataRead.RED_GetSqlTables(TestEngine.Request(""), "C1Down", "")
        ' The table list echoes the connection. With no reachable source, the table list itself is
        ' Nothing.
        Assert.Equal("C1Down", tables.Connection.ConName)
        Assert.Null(tables.Tables)
        Dim p As New ODBCDataReadProtocol With {.Title = "q", .SqlSelect = "select 1"}
        p.ProtocolConnection.ConName = "C1Down"
        ' Fetching data through the same connection throws instead of returning an empty table.
        Assert.Throws(Of BoardServerException)(Sub() Net_DataRead.RED_GetSqlDataTable(TestEngine.Request(""), p))
    End Sub

    ' Source-file preview

    <Fact>
    Public Sub CsvPreviewSkipsTheHeaderAndStartsAtTheRow()
        Dim dir = SourceFolder("C1Preview", "p.csv", "D;C;V" & vbCrLf & "1;a;10" & vbCrLf & "2;b;20" & vbCrLf & "3;c;30;x" & vbCrLf)
        ' The header flag is True, so row 1 supplies the column names and data rows are counted
        ' after it. The preview starts at data row 2, and only two rows remain of the five asked
        ' for.
        Dim r = Net_DataRead.RED_GetCSVparseFile(TestEngine.Request(""), dir, "p.csv", 2, 5, ";"c, True)
        Assert.Equal(2, r.DataTable.Rows.Count)
        Assert.Equal("b", CStr(r.DataTable.Rows(0)(1)))
        Assert.Equal("C", r.DataTable.Columns(1).ColumnName)
        ' a row with more fields than the header adds a column for them
        Assert.Equal("x", CStr(r.DataTable.Rows(1)("Field#4")))
    End Sub

    <Fact>
    Public Sub FixedWidthPreviewGivesTheRowAndTheCfgLayout()
        Dim rq = NewDb("C1Fixed")
        Dim dir = SourceFolder("C1FixedFiles", "f.txt", "202101C01   10" & vbCrLf & "202102C02   20" & vbCrLf)
        ' type[4] start[5] width[5] code[4] label
        File.WriteAllText(Path.Combine(dir, "f.Cfg"), "Date    1    6    Month" & vbCrLf & "Code    7    3    Customer" & vbCrLf & "Valu   10    5    Amount" & vbCrLf)
        Dim r = Net_DataRead.RED_GetAsciiParseFile(rq, dir, "f.txt", 2)
        Assert.Equal("202102C02   20", r.RowText)
        ' The labels resolve to Month, Customer and cube number 1 ("Amount"), each with its start
        ' column from the .Cfg.
        Assert.Equal({Month, Customer, 1}, r.PreconfiguredFields.Select(Function(f) f.Idx).ToArray())
        Assert.Equal({1, 7, 10}, r.PreconfiguredFields.Select(Function(f) f.Start).ToArray())
    End Sub

    <Fact>
    Public Sub FixedWidthPreviewFindsTheCfgLayoutInAFolderWithADot()
        Dim rq = NewDb("C1FixDot")
        ' The folder name contains a dot, yet the .Cfg beside f.txt is still found.
        Dim dir = SourceFolder("C1FixDot.v2", "f.txt", "202101C01   10" & vbCrLf)
        File.WriteAllText(Path.Combine(dir, "f.Cfg"), "Date    1    6    Month" & vbCrLf & "Code    7    3    Customer" & vbCrLf)
        Dim r = Net_DataRead.RED_GetAsciiParseFile(rq, dir, "f.txt", 1)
        Assert.Equal({Month, Customer}, r.PreconfiguredFields.Select(Function(f) f.Idx).ToArray())
    End Sub

    <Fact>
    Public Sub FileListWithNoPathListsTheDatasetFolder()
        File.WriteAllText(Path.Combine(TestEngine.BoardFolder, "Dataset", "C1List.csv"), "x;y")
        ' An empty path makes the list and the preview use the Dataset folder under the Board
        ' folder.
        Dim files = Net_DataRead.RED_GetAsciiProtocolFileList(TestEngine.Request(""), "", "C1*.csv")
        Assert.Equal("C1List.csv", Path.GetFileName(files.Single().Path))
        ' With the header flag False, the first line "x;y" is read as data, so its first field is
        ' "x".
        Dim r = Net_DataRead.RED_GetCSVparseFile(TestEngine.Request(""), "", "C1List.csv", 1, 1, ";"c, False)
        Assert.Equal("x", CStr(r.DataTable.Rows(0)(0)))
    End Sub

    ' A data read into cubes and entities

    <Fact>
    Public Sub DataReadOfACsvFileAppendsMembersAndFillsTheCube()
        Dim rq = NewDb("C1Read")
        Dim dir = SourceFolder("C1ReadFiles", "sales.csv", "20210115;C01;10" & vbCrLf & "20210220;C02;5" & vbCrLf & "20210220;C01;2" & vbCrLf)
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(rq, CsvProtocol(dir, True), New List(Of DB_Group))
        ' The file "all" reads every file in the protocol's folder.
        Dim r = Net_Procedure.FLW_DataRead(TestEngine.Request("C1Read"), "", "", idx, DataReadProtocolType.Text, "all", False, True, False)
        Assert.Equal(2, r.DD.Entities(Customer).ItemNumber)
        Assert.Equal(2, CubeCells("C1Read")) ' one cell a customer, the months in it
        Dim p = Net_DataRead.RED_GetProtocols(TestEngine.Request("C1Read"), False).Protocols.Single()
        ' The protocol's counters record all three records as valid and none as discarded.
        Assert.Equal(3, p.ValidRec)
        Assert.Equal(0, p.DiscRec)
    End Sub

    ' An ETL formula that can't be set fails the read, so no rows are loaded untransformed.
    <Fact>
    Public Sub DataReadWhoseEtlFormulaCannotBeSetLoadsNothing()
        Dim rq = NewDb("C1Etl")
        Dim dir = SourceFolder("C1EtlFiles", "sales.csv", "20210115;C01;10" & vbCrLf)
        Dim p = CsvProtocol(dir, True)
        ' (1,4) accepts each row and column 4 gives each field's value; the last formula is cut short.
        For Each f In {"1,1", "3,C3", "4,C4", "5,C5*"}
            p.ETLFormulas.Add(New ETLFormula With {.Row = CInt(f.Split(","c)(0)), .Col = 4, .Formula = f.Split(","c)(1)})
        Next
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(rq, p, New List(Of DB_Group))
        Dim r = Net_Procedure.FLW_DataRead(TestEngine.Request("C1Etl"), "", "", idx, DataReadProtocolType.Text, "all", False, True, False)
        ' The read fails before any row is loaded, so even with APPEND no customer member is
        ' added.
        Assert.Equal(0, r.DD.Entities(Customer).ItemNumber)
    End Sub

    ' A data picker names a cube by its display name, here one starting with V.
    <Fact>
    Public Sub DataPickerFindsACubeByADisplayNameStartingWithV()
        Dim rq = NewDb("C1Pick")
        ' The second cube is named "Volume", a name starting with V.
        Dim c As New Cube With {.Idx = -1, .Name = "Volume", .Extended = "Volume", .DataType = DataTypeEnum.Floating}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = Month})
        v.Dimensions.Add(New Dimension With {.EntityIdx = Customer})
        c.Version.Add(v)
        Net_Database.DTB_CubeDefine(rq, c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Dim dir = SourceFolder("C1PickFiles", "v.csv", "20210115;C01;10" & vbCrLf & "20210220;C02;5" & vbCrLf)
        Dim p = CsvProtocol(dir, True)
        ' The amount column now posts to cube 2, Volume, instead of cube 1.
        p.Fields(2).HyperCubeIdx = 2
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(TestEngine.Request("C1Pick"), p, New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(TestEngine.Request("C1Pick"), "", "", idx, DataReadProtocolType.Text, "all", False, True, False)
        ' The picker names the cube as database[display name], and returns the total of both
        ' records: 10 + 5 = 15.
        Assert.Equal(15.0, Net_Interface.NET_DataPickerGetValue(TestEngine.Request("C1Pick"), "C1Pick[Volume]", Nothing))
    End Sub

    <Fact>
    Public Sub DataReadDiscardsAndLogsCodesItMayNotAppend()
        Dim rq = NewDb("C1Discard")
        Dim dir = SourceFolder("C1DiscardFiles", "s.csv", "20210115;C09;10" & vbCrLf)
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(rq, CsvProtocol(dir, False), New List(Of DB_Group))
        ' Only the named file s.csv is read. C09 is not a Customer member, and appending is off,
        ' so the record is discarded.
        Net_Procedure.FLW_DataRead(TestEngine.Request("C1Discard"), "", "", idx, DataReadProtocolType.Text, dir & "\s.csv", False, True, False)
        Assert.Equal(0, CubeCells("C1Discard"))
        ' The discard is logged in s.LOG beside the source file, under the code RBT1825.
        Assert.Contains("RBT1825", File.ReadAllText(Path.Combine(dir, "s.LOG")))
    End Sub

    ' A source file without an extension logs its discards beside it, as name.LOG.
    <Fact>
    Public Sub DataReadOfAFileWithoutExtensionLogsItsDiscardsBesideIt()
        Dim rq = NewDb("C1NoExt")
        Dim dir = SourceFolder("C1NoExtFiles", "s", "20210115;C09;10" & vbCrLf)
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(rq, CsvProtocol(dir, False), New List(Of DB_Group))
        ' The source file "s" has no extension, so its log is "s" with .LOG added, in the same
        ' folder.
        Net_Procedure.FLW_DataRead(TestEngine.Request("C1NoExt"), "", "", idx, DataReadProtocolType.Text, dir & "\s", False, True, False)
        Assert.Contains("RBT1825", File.ReadAllText(Path.Combine(dir, "s.LOG")))
    End Sub

    ' A record limit of N loads the first N records of the file and no more.
    <Fact>
    Public Sub DataReadWithARecordLimitLoadsThatManyRecords()
        Dim rq = NewDb("C1Top")
        Dim dir = SourceFolder("C1TopFiles", "t.csv", "20210115;C01;10" & vbCrLf & "20210220;C02;5" & vbCrLf & "20210320;C03;7" & vbCrLf)
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(rq, CsvProtocol(dir, True), New List(Of DB_Group))
        ' ExitAfterRecord is shared state. The Finally block resets it to 0 even when the read
        ' throws, so later reads in the run are not cut short.
        TYPES_DB.DB10params.ExitAfterRecord = 2
        Try
            Net_Procedure.FLW_DataRead(TestEngine.Request("C1Top"), "", "", idx, DataReadProtocolType.Text, "all", False, False, False)
        Finally
            TYPES_DB.DB10params.ExitAfterRecord = 0
        End Try
        ' Only the first two records, C01 and C02, are loaded. That gives two cells, one for each
        ' customer.
        Assert.Equal(2, CubeCells("C1Top"))
    End Sub

    <Fact>
    Public Sub DataReadOfAnUnknownKindIsRefused()
        Dim rq = NewDb("C1Kind")
        ' The value 99 is cast to the protocol-type enum and is refused with UnknownDataProtocol.
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Procedure.FLW_DataRead(rq, "", "", 1, CType(99, DataReadProtocolType), "all", False, False, False))
        Assert.Equal(BoardErrorCodes.UnknownDataProtocol, ex.ErrorCode)
    End Sub

    ' SAP and connector sources: the SAP licence gate is closed, no connector server

    <Fact>
    Public Sub SapSourcesStopAtTheLicenceGate()
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_DataRead.RED_TheobaldGetConnections(TestEngine.Request("")))
        ' The SAP connection list fails with error code 5006.
        Assert.Equal(5006, CInt(ex.ErrorCode))
        ' A data read of the SAP connector kind also throws, before any protocol is looked up.
        Assert.Throws(Of BoardServerException)(Function() Net_Procedure.FLW_DataRead(TestEngine.Request(""), "", "", 1, DataReadProtocolType.SAPconnector, "", False, False, False))
    End Sub

    <Fact>
    Public Sub ConnectorCallsEndWithNoConnectorServer()
        ' With no connector server, asking for the connector's queries throws
        ' NotSupportedException.
        Assert.Throws(Of NotSupportedException)(Function() Net_DataRead.RED_BoardConnectorGetQueries(TestEngine.Request("")))
    End Sub

    ' Clear and maintain

    <Fact>
    Public Sub ClearCubeEmptiesItAndClearEntityDropsTheMembers()
        Dim rq = NewDb("C1Clear")
        Dim dir = SourceFolder("C1ClearFiles", "c.csv", "20210115;C01;10" & vbCrLf & "20210220;C02;5" & vbCrLf)
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(rq, CsvProtocol(dir, True), New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(TestEngine.Request("C1Clear"), "", "", idx, DataReadProtocolType.Text, "all", False, False, False)
        Assert.Equal(2, CubeCells("C1Clear"))
        ' The cube is cleared by its code V001, and its cell count drops from 2 to 0.
        Net_Procedure.FLW_ClearCube(TestEngine.Request("C1Clear"), "", "", "V001", False)
        Assert.Equal(0, CubeCells("C1Clear"))
        Dim r = Net_Procedure.FLW_ClearEntity(TestEngine.Request("C1Clear"), "", "", Customer)
        ' EntTbl turns the entity number into Customer's position in DDe, where the member count
        ' is read.
        Assert.Equal(0, BEng_DB.DTBs("C1Clear").DDe(BEng_DB.DTBs("C1Clear").EntTbl(Customer)).ItemNr)
    End Sub

    ' A new sparse structure has EngineBit 0, which SetDDvEngineCNJ must
    ' take as unset to give it the 64-bit engine; then the read finds its combinations.
    <Fact>
    Public Sub DataReadIntoASparseCubeFindsItsCombinations()
        Dim rq = NewDb("ESparse")
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ' Product is added after Customer and becomes entity 12, which the cube and the fourth CSV
        ' column refer to directly.
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Product", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        Net_Database.DTB_EntitiesDefinitionSet(rq, New List(Of DB_Group), ents, -1, False)
        Dim c As New Cube With {.Idx = -1, .Name = "Sold", .Extended = "Sold", .DataType = DataTypeEnum.Floating}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = Month})
        v.Dimensions.Add(New Dimension With {.EntityIdx = Customer, .IsSparse = True})
        ' Customer and Product are both sparse dimensions of this second cube.
        v.Dimensions.Add(New Dimension With {.EntityIdx = 12, .IsSparse = True})
        c.Version.Add(v)
        Net_Database.DTB_CubeDefine(TestEngine.Request("ESparse"), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Dim dir = SourceFolder("ESparseFiles", "s.csv", "20210115;C01;10;P1" & vbCrLf & "20210220;C02;5;P2" & vbCrLf)
        Dim p = CsvProtocol(dir, True)
        ' The amount goes to cube 2, Sold, and a fourth column carries the product code, appended
        ' like the customer code.
        p.Fields(2).HyperCubeIdx = 2
        p.Fields.Add(New AsciiDataReadField With {.Start = 4, .Width = 6, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = 12, .Mode = DBManagerReadTypeEnum.APPEND})
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(TestEngine.Request("ESparse"), p, New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(TestEngine.Request("ESparse"), "", "", idx, DataReadProtocolType.Text, "all", False, True, False)
        Dim db = BEng_DB.DTBs("ESparse")
        ' Cube 2's combination table (found through its CNJ) must hold two combinations, C01/P1
        ' and C02/P2, and no record may be discarded.
        Assert.Equal(2, db.DDj(db.DDv(2).CNJ).IdxMax)
        Assert.Equal(0, Net_DataRead.RED_GetProtocols(TestEngine.Request("ESparse"), False).Protocols.Single().DiscRec)
    End Sub

End Class
