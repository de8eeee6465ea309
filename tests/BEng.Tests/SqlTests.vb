' Drives the engine's SQL features against a live ODBC source: saving connections, listing tables
' and fields, creating and dropping cube tables, previewing queries, and reading rows into cubes
' through ODBC, drill-through and fast-track protocols. Each test seeds its own tables with
' parameterized statements through Sql and saves a named connection with Connect. Most also build
' a fresh database with NewDb, whose cube 1 spans a time entity and the Customer entity. The
' engine calls then reach the source only through the saved connection name. Results are read back
' either from the engine or from the source directly.
Imports System.Data.Odbc
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardSharedStructures.Z_Users.FOREIGN_QUERY
Imports BoardUtilities

''' <summary>
''' SQL connections, tables, query preview and ODBC data reads through a live source: the local
''' MariaDB that .ci/sql starts, reached through its ODBC data source BEngTest.
''' </summary>
Public Class SqlTests

    ''' <summary>
    ''' The DSN has to exist on the machine running the tests; credentials are added to it for the
    ''' direct connections Sql opens.
    ''' </summary>
    Private Const Source As String = "DSN=BEngTest"
    Private Const DbUser As String = "beng"
    Private Const DbPassword As String = "beng_test_pw"
    Private Const MySql As Byte = RDBMSType.MySql
    Private Const Month As Integer = TimeEnts.Month
    Private Const Day As Integer = TimeEnts.Day
    ''' <summary>
    ''' Index of the one entity NewDb adds after the time setup; cubes, protocols and drill-through
    ''' selections all address it by this number.
    ''' </summary>
    Private Const Customer As Integer = 11

    ''' <summary>Saves the connection Name to the test source.</summary>
    Private Shared Sub Connect(name As String)
        ' The connection is saved on a request with no database, yet later calls on any test
        ' database use it by name.
        Assert.True(Net_DataRead.RED_SqlSaveConnection(TestEngine.Request(""), New ProtocolConnection With {.ConName = name, .ConRDBMStype = MySql, .ConConnectionString = Source, .ConUserName = DbUser, .ConPassword = DbPassword}))
    End Sub

    ''' <summary>Runs SQL on the test source, values as parameters; gives the first value read.</summary>
    Private Shared Function Sql(text As String, ParamArray values As Object()) As Object
        ' Each call opens and closes its own connection, so seeding steps share no session state.
        Using c As New OdbcConnection(Source & ";UID=" & DbUser & ";PWD=" & DbPassword)
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = text
                For Each v In values
                    ' ODBC binds parameters by position to the ? markers; the names p0, p1 and so
                    ' on only have to differ.
                    cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count, v)
                Next
                ' ExecuteScalar gives the first column of the first row, which is Nothing for
                ' statements such as CREATE or DROP that return no rows.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A database with the entity Customer (11), or another name, and the cube V001 Amount (time x Customer).</summary>
    Private Shared Function NewDb(name As String, Optional time As Integer = Month, Optional entity As String = "Customer") As ClientRequestWithFilters
        ' ActiveDay is set only when the caller asks for days, so the day test gets a day entity
        ' to dimension the cube on.
        Net_Database.DTB_TimeSet(TestEngine.Request(name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022, .ActiveDay = (time = Day)}, True)
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ' Idx -1 with the Add action creates the entity; code width 6 fits codes such as C01, and
        ' MaxItemNumber caps it at 100 members.
        ents.Add(New CoreEntity With {.Idx = -1, .Description = entity, .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(name), New List(Of DB_Group), ents, -1, False)
        Dim c As New Cube With {.Idx = -1, .Name = "Amount", .Extended = "Amount", .DataType = DataTypeEnum.Floating}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = time})
        v.Dimensions.Add(New Dimension With {.EntityIdx = Customer})
        c.Version.Add(v)
        ' The cube is defined by its extended name Amount; AmountCube later addresses it by the
        ' code V001.
        Net_Database.DTB_CubeDefine(TestEngine.Request(name), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Return TestEngine.Request(name)
    End Function

    ''' <summary>The cube of NewDb as the client holds it: named by its code, version 1 first.</summary>
    Private Shared Function AmountCube(time As Integer) As Cube
        ' Idx 1 and code V001 must match the cube NewDb defined; the table created from it is
        ' named after the extended name and the version.
        Dim c As New Cube With {.Idx = 1, .Name = "V001", .Extended = "Amount", .DataType = DataTypeEnum.Floating}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = time})
        v.Dimensions.Add(New Dimension With {.EntityIdx = Customer})
        c.Version.Add(v)
        Return c
    End Function

    ''' <summary>The field names of lines "name|size size type typename value" after the table line.</summary>
    Private Shared Function FieldNames(lines As String()) As String()
        ' Skips the first line, which names the table, and keeps the text before the first bar of
        ' each field line.
        Return lines.Skip(1).Select(Function(l) l.Split("|"c)(0)).ToArray()
    End Function

    ''' <summary>An SQL protocol: date in the first column, customer code in the second, amount in the third.</summary>
    Private Shared Function ReadProtocol(con As String, query As String, time As Integer) As ODBCDataReadProtocol
        Dim p As New ODBCDataReadProtocol With {.Title = "sales", .SqlSelect = query}
        p.ProtocolConnection.ConName = con
        ' The fields follow the query columns: the date goes to the time entity, unknown customer
        ' codes are appended as new members, and the amount goes into cube 1.
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = time})
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = Customer, .Mode = DBManagerReadTypeEnum.APPEND})
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Return p
    End Function

    Private Shared Function CubeCells(db As String) As Integer
        ' DDv(1) holds the data of cube 1; when its cell store is Nothing the count is 0.
        Dim dv = BEng_DB.DTBs(db).DDv(1)
        Return If(dv.BAR5064 Is Nothing, 0, dv.BAR5064.Count)
    End Function

    ' SQL connections, tables, query preview

    <Fact>
    Public Sub TablesOfTheSourceAreListedByNamePrefixes()
        ' Dropping first makes the test repeatable on a source that keeps tables from earlier
        ' runs.
        Sql("DROP TABLE IF EXISTS s_list_a, s_list_b")
        Sql("CREATE TABLE s_list_a (x INT)")
        Sql("CREATE TABLE s_list_b (x INT)")
        Connect("SList")
        Dim r = Net_DataRead.RED_GetSqlTables(TestEngine.Request(""), "SList", "")
        Assert.Equal("SList", r.Connection.ConName)
        Assert.Contains("s_list_a", r.Tables)
        ' Prefixes are separated by commas and compared without case.
        Assert.Equal({"s_list_a", "s_list_b"}, Net_DataRead.RED_GetSqlTables(TestEngine.Request(""), "SList", "S_LIST_A,s_list_b").Tables.OrderBy(Function(t) t).ToArray())
        ' A prefix that matches nothing gives an empty list, not Nothing.
        Assert.Empty(Net_DataRead.RED_GetSqlTables(TestEngine.Request(""), "SList", "s_list_z").Tables)
    End Sub

    <Fact>
    Public Sub TableFieldsGiveNameTypeAndTheLastSampledValue()
        Sql("DROP TABLE IF EXISTS s_fields")
        Sql("CREATE TABLE s_fields (cust CHAR(6), amount DOUBLE)")
        Sql("INSERT INTO s_fields VALUES (?, ?)", "C01", 10.5)
        Connect("SFields")
        NewDb("SFields")
        Dim lines = Net_DataRead.RED_GetSqlTableFields(TestEngine.Request("SFields"), "SFields", {"s_fields"})
        ' The first line carries the table name after two bars.
        Assert.Equal("||s_fields", lines(0))
        Assert.Equal({"cust", "amount"}, FieldNames(lines))
        ' type number 2 text, 1 number; then the type name and the sampled value
        Assert.EndsWith("00002String              C01", lines(1))
        Assert.EndsWith("00001Double              10.5", lines(2))
    End Sub

    <Fact>
    Public Sub TableFieldsOfAMissingTableOrConnectionAreNone()
        Connect("SNoTable")
        NewDb("SNoTable")
        ' A missing table gives an empty list, while an unknown connection name gives Nothing.
        Assert.Empty(Net_DataRead.RED_GetSqlTableFields(TestEngine.Request("SNoTable"), "SNoTable", {"s_no_such_table"}))
        Assert.Null(Net_DataRead.RED_GetSqlTableFields(TestEngine.Request("SNoTable"), "SNoSuchConnection", {"s_fields"}))
    End Sub

    <Fact>
    Public Sub CubeTableIsCreatedAndMadeAgainOverTheOldOne()
        Connect("SCreate")
        NewDb("SCreate")
        ' With the three flags on, the table gets the audit columns User_ID, Date_Created and
        ' Date_Modified after the dimension and value columns.
        Dim lines = Net_DataRead.RED_SqlCreateTable(TestEngine.Request("SCreate"), AmountCube(Month), 1, "SCreate", True, True, True, False, "")
        ' The table name joins the connection name, the extended name and the version number
        ' padded to three digits.
        Assert.Equal("||SCreate_Amount_v001", lines(0))
        Assert.Equal({"bMonth", "Customer", "Amount", "User_ID", "Date_Created", "Date_Modified"}, FieldNames(lines))
        ' The key of the dimensions, and an index on each.
        Assert.Equal(4L, CLng(Sql("SELECT COUNT(*) FROM information_schema.statistics WHERE table_schema = DATABASE() AND table_name = ?", "SCreate_Amount_v001")))
        Sql("INSERT INTO SCreate_Amount_v001 (bMonth, Customer, Amount) VALUES (?, ?, ?)", "202101", "C01", 1.5)
        ' Run again with the flags off, the table comes back without audit columns and empty, so
        ' the old table and its row are replaced.
        lines = Net_DataRead.RED_SqlCreateTable(TestEngine.Request("SCreate"), AmountCube(Month), 1, "SCreate", False, False, False, False, "")
        Assert.Equal({"bMonth", "Customer", "Amount"}, FieldNames(lines))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM SCreate_Amount_v001")))
    End Sub

    <Fact>
    Public Sub CubeTableThatTheSourceRefusesEndsWithItsError()
        Connect("SRefused")
        NewDb("SRefused", Month, "Order") ' a reserved word, not quoted, as a column name
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_DataRead.RED_SqlCreateTable(TestEngine.Request("SRefused"), AmountCube(Month), 1, "SRefused", False, False, False, False, ""))
        ' The source's own error text reaches the exception message.
        Assert.Contains("SQL syntax", ex.Message)
    End Sub

    <Fact>
    Public Sub RemoveTableDropsItAndRefusesAMissingOne()
        Sql("DROP TABLE IF EXISTS s_drop")
        Sql("CREATE TABLE s_drop (x INT)")
        Connect("SDrop")
        NewDb("SDrop")
        ' The drop answers True and the table is gone from the source's catalog.
        Assert.True(Net_DataRead.RED_SqlRemoveTable(TestEngine.Request("SDrop"), "SDrop", "s_drop"))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name = ?", "s_drop")))
        ' Dropping the same table again answers False instead of throwing.
        Assert.False(Net_DataRead.RED_SqlRemoveTable(TestEngine.Request("SDrop"), "SDrop", "s_drop"))
    End Sub

    <Fact>
    Public Sub QueryPreviewGivesAtMost200RowsAndTheSourceError()
        Connect("SPreview")
        ' The sequence table yields 250 rows, more than the preview keeps.
        Dim p As New ODBCDataReadProtocol With {.SqlSelect = "SELECT seq, seq * 2 AS twice FROM seq_1_to_250"}
        p.ProtocolConnection.ConName = "SPreview"
        Dim t = Net_DataRead.RED_GetSqlDataTable(TestEngine.Request(""), p)
        Assert.Equal({"seq", "twice"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(200, t.Rows.Count)
        ' Row 6 holds seq 7, so its computed column reads 14.
        Assert.Equal(14L, CLng(t.Rows(6)(1)))
        p.SqlSelect = "select x from s_no_such_table"
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_DataRead.RED_GetSqlDataTable(TestEngine.Request(""), p))
        ' A failing query is raised with the RDBMS query code and the source's message, which
        ' names the missing table.
        Assert.Equal(BoardErrorCodes.RDBMSQueryException, ex.ErrorCode)
        Assert.Contains("s_no_such_table", ex.Message)
    End Sub

    ' A data read from the source into cubes

    <Fact>
    Public Sub OdbcDataReadAppendsMembersAndFillsTheCube()
        Sql("DROP TABLE IF EXISTS s_read")
        Sql("CREATE TABLE s_read (d CHAR(8), cust CHAR(6), amount DOUBLE)")
        ' Three rows over two customers; C01 appears twice, so APPEND adds two members.
        Sql("INSERT INTO s_read VALUES (?, ?, ?), (?, ?, ?), (?, ?, ?)", "20210115", "C01", 10.5, "20210220", "C02", 5, "20210220", "C01", 2)
        Connect("SRead")
        Dim idx = Net_DataRead.RED_SetOdbcProtocol(NewDb("SRead"), ReadProtocol("SRead", "select d, cust, amount from s_read", Month), New List(Of DB_Group))
        ' The read is run by the index RED_SetOdbcProtocol returned for the saved protocol, and
        ' its result carries the database definition with the new members.
        Dim r = Net_Procedure.FLW_DataRead(TestEngine.Request("SRead"), "", "", idx, DataReadProtocolType.ODBC, "", False, False, False)
        Assert.Equal(2, r.DD.Entities(Customer).ItemNumber)
        Assert.Equal(2, CubeCells("SRead"))
        Dim p = Net_DataRead.RED_GetProtocols(TestEngine.Request("SRead"), False).Protocols.Single()
        ' The saved protocol keeps the counts of its last run: all three rows valid, none
        ' discarded.
        Assert.Equal(3, p.ValidRec)
        Assert.Equal(0, p.DiscRec)
    End Sub

    ' The description of a member may stand in the first column of the query.
    <Fact>
    Public Sub OdbcDataReadTakesADescriptionFromTheFirstColumn()
        Sql("DROP TABLE IF EXISTS s_desc")
        Sql("CREATE TABLE s_desc (descr CHAR(20), d CHAR(8), cust CHAR(6), amount DOUBLE)")
        Sql("INSERT INTO s_desc VALUES (?, ?, ?, ?)", "Rossi", "20210115", "C01", 10.5)
        Connect("SDesc")
        Dim p As New ODBCDataReadProtocol With {.Title = "sales", .SqlSelect = "select descr, d, cust, amount from s_desc"}
        p.ProtocolConnection.ConName = "SDesc"
        ' A BRDDS field on Customer takes the member description from the first column, ahead of
        ' the code field of the same entity.
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDDS, .EntityIdx = Customer})
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = Month})
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = Customer, .Mode = DBManagerReadTypeEnum.APPEND})
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Dim idx = Net_DataRead.RED_SetOdbcProtocol(NewDb("SDesc"), p, New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(TestEngine.Request("SDesc"), "", "", idx, DataReadProtocolType.ODBC, "", False, False, False)
        ' Member 1 is the customer appended by the single row, and it carries that row's
        ' description.
        Assert.Equal("Rossi", Net_Interface.NET_ElementByIdx(TestEngine.Request("SDesc"), Customer, 1).Description.Trim)
    End Sub

    <Fact>
    Public Sub OdbcDataReadTakesDaysFromADateColumn()
        Sql("DROP TABLE IF EXISTS s_days")
        ' A real DATE column and a DECIMAL amount make the read convert typed values rather than
        ' text.
        Sql("CREATE TABLE s_days (d DATE, cust CHAR(6), amount DECIMAL(10,2))")
        Sql("INSERT INTO s_days VALUES (?, ?, ?), (?, ?, ?)", New Date(2021, 1, 15), "C01", 10.5, New Date(2021, 2, 20), "C02", 5)
        Connect("SDays")
        ' Passing Day to both NewDb and the protocol makes the cube and the date field both use
        ' days.
        Dim idx = Net_DataRead.RED_SetOdbcProtocol(NewDb("SDays", Day), ReadProtocol("SDays", "select d, cust, amount from s_days", Day), New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(TestEngine.Request("SDays"), "", "", idx, DataReadProtocolType.ODBC, "", False, False, False)
        Dim p = Net_DataRead.RED_GetProtocols(TestEngine.Request("SDays"), False).Protocols.Single()
        ' Both rows are valid and land on two cells, one per day and customer.
        Assert.Equal(2, p.ValidRec)
        Assert.Equal(0, p.DiscRec)
        Assert.Equal(2, CubeCells("SDays"))
    End Sub

    ' A drill-through adds the selected members to its protocol's SQL and gives those
    ' rows; without a protocol there is none to load, and the call ends on it.
    <Fact>
    Public Sub DrillThroughGivesTheRowsOfTheSelectedMembers()
        Sql("DROP TABLE IF EXISTS s_drill")
        Sql("CREATE TABLE s_drill (store CHAR(6), amount DOUBLE)")
        Sql("INSERT INTO s_drill VALUES (?, ?), (?, ?), (?, ?), (?, ?)", "ROM", 120, "MIL", 45.5, "TUR", 8, "ROM", 30)
        Connect("SDrill")
        TestEngine.RevenueDatabase("SDrill")
        Dim rq = TestEngine.Request("SDrill")
        rq.ClientFilters = New ClientFilters
        ' The selection holds Customer members 1 and 3, which the drill-through turns into a
        ' condition on its query.
        rq.ClientFilters.Selections("SDrill") = New List(Of UserSelection) From {New UserSelection With {.EntityIdx = Customer, .ElementsList = New List(Of UserSelectionElement) From {New UserSelectionElement(1), New UserSelectionElement(3)}}}
        Assert.Throws(Of NullReferenceException)(Function() Net_Interface.NET_DrillThrough(rq, 1, False))
        Dim p As New DrillThroughDataReadProtocol With {.Title = "drill", .SqlSelect = "select store, amount from s_drill"}
        p.ProtocolConnection.ConName = "SDrill"
        ' SqlexpB names the query column each field maps to; the condition added for the selection
        ' uses it.
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = Customer, .SqlexpB = "store"})
        p.Fields.Add(New ODBCDataReadField With {.Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1, .SqlexpB = "amount"})
        Dim idx = Net_DataRead.RED_SetDTProtocol(TestEngine.Request("SDrill"), p, New List(Of DB_Group))
        Dim t = Net_Interface.NET_DrillThrough(rq, idx, False)
        ' Both ROM rows and the TUR row come back while MIL is left out; sorting makes the check
        ' independent of row order.
        Assert.Equal({"ROM 120", "ROM 30", "TUR 8"}, t.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " " & r(1).ToString).OrderBy(Function(x) x))
    End Sub

    ' A fast track builds its entity and cube from the rows of its query. No query
    ' asks for hierarchies, so the cube takes its sparsity from a scan of its own.
    <Fact>
    Public Sub FastTrackBuildsTheEntityAndTheCubeFromTheQueryRows()
        Sql("DROP TABLE IF EXISTS dr_ftk")
        Sql("CREATE TABLE dr_ftk (d CHAR(8), vineyard CHAR(6), hl DOUBLE)")
        ' Four rows: three in 2022 and one in January 2023, over three vineyards with VY1 twice.
        Sql("INSERT INTO dr_ftk VALUES (?, ?, ?), (?, ?, ?), (?, ?, ?), (?, ?, ?)", "20220110", "VY1", 3.5, "20220211", "VY2", 8, "20220312", "VY1", 0.5, "20230101", "VY3", 12)
        Connect("SFtk")
        ' Time spans 2022 to 2023 so the 2023 row falls inside the database.
        Net_Database.DTB_TimeSet(TestEngine.Request("SFtk"), New DBManager_TimeProperties With {.YearFrom = 2022, .YearTo = 2023}, True)
        Dim q As New SqlQuery With {.QueryTitle = "wine", .SQLCommand = "select d, vineyard, hl from dr_ftk", .CubeDataType = DataTypeEnum.Floating, .VersionsCount = 1}
        q.Connection = New ProtocolConnection With {.ConName = "SFtk", .ConRDBMStype = MySql, .ConConnectionString = Source, .ConUserName = DbUser, .ConPassword = DbPassword}
        ' Each AsName names what the fast track builds from its column: the month from the date,
        ' the entity Vineyard and the cube Hectoliters.
        q.Fields.Add(New SQLField With {.FieldName = "d", .AsName = "Month", .FieldType = FieldType.Date})
        q.Fields.Add(New SQLField With {.FieldName = "vineyard", .AsName = "Vineyard", .FieldType = FieldType.Entity})
        q.Fields.Add(New SQLField With {.FieldName = "hl", .AsName = "Hectoliters", .FieldType = FieldType.Measure})
        Dim ftk As New FastTrack.FastTrackConfiguration
        ftk.Queries.Add(q)
        Dim dd = Net_Procedure.FLW_FastTrackEXEC(TestEngine.Request("SFtk"), "P", "", ftk, "SFtk").DD
        ' VY1, VY2 and VY3 become the three members of Vineyard.
        Assert.Equal(3, dd.Entities.Values.Single(Function(e) e.CoreEntity.Description = "Vineyard").ItemNumber)
        Dim cube = Net_Database.DTB_OpenByName(TestEngine.Request("SFtk")).DD.Cubes.Single(Function(c) c.Extended.Trim = "Hectoliters")
        ' Extracting the cube to a text file in the dataset folder lets its values be checked row
        ' by row.
        Net_Procedure.FLW_ExtractCube(TestEngine.Request("SFtk"), "P", "", cube.Name.Trim, 1, "SFtk.txt", True, True, Nothing)
        ' The first line is a header; fields split on tab, with the member code first and the
        ' value third.
        Dim rows = File.ReadAllLines(Path.Combine(TestEngine.BoardFolder, "Dataset", "SFtk", "SFtk.txt")).Skip(1).Select(Function(l) l.Split(vbTab(0)))
        ' 3.5 + 8 + 0.5 + 12 = 24, so every row reached the cube, and VY1 adds up to 3.5 + 0.5 =
        ' 4.
        Assert.Equal(24.0, rows.Sum(Function(r) CDbl(r(2))))
        Assert.Equal(4.0, rows.Where(Function(r) r(0) = "VY1").Sum(Function(r) CDbl(r(2))))
    End Sub

    ' A null, or a value of 256 characters or more, in the last sampled row gives no sampled value.
    <Fact>
    Public Sub TableFieldsGiveNoSampledValueForANullOrALongValue()
        Sql("DROP TABLE IF EXISTS s_nulls")
        Sql("CREATE TABLE s_nulls (note TEXT, amount DOUBLE)")
        ' The 300-character text is past the limit and the amount is NULL, so neither field gets a
        ' sampled value.
        Sql("INSERT INTO s_nulls VALUES (?, NULL)", New String("x"c, 300))
        Connect("SNulls")
        NewDb("SNulls")
        Dim lines = Net_DataRead.RED_GetSqlTableFields(TestEngine.Request("SNulls"), "SNulls", {"s_nulls"})
        ' TrimEnd drops the padding, so the line ends on the type name with nothing sampled after
        ' it.
        Assert.EndsWith("00002String", lines(1).TrimEnd())
        Assert.EndsWith("00001Double", lines(2).TrimEnd())
    End Sub

End Class
