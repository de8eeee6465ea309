' Exercises the Valet import path (detect, renew, blend) and the Beam predictive and clustering
' runs against the in-process test engine. Each test builds its own database with NewDb, writes a
' source file into the shared Valet folder and lists that folder, then calls Net_Procedure or
' Net_Valet inside WithValet and inspects the result through BEng_DB.DTBs. The order matters: a
' file must be written and listed before it is managed or blended, and it must be managed before
' VLT_DtbBlend or VLT_DetectRenew is given its parameters. The tests share the test user's
' security profile and UserValet, the shared folder and the server saving policy, so each helper
' puts back what it changes.
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities
Imports ValetSharedStructures
Imports ValetSharedStructures.TYPES_VLT

''' <summary>Valet import and blend, predictive scenarios and clustering.</summary>
Public Class ValetBeamTests

    ''' <summary>
    ''' Entity index at which the first non-time entity of these fresh databases is expected. The
    ''' Customer column of the blended files and the Customer entity created by hand in the sparsity
    ''' test both land there, and the renew test reads the renamed column at index 11.
    ''' </summary>
    Private Const Cust As Integer = 11

    ''' <summary>
    ''' An empty database name is passed for calls not bound to one database, such as listing the
    ''' shared folder.
    ''' </summary>
    Private Shared Function Req(db As String) As ClientRequestWithFilters
        Return TestEngine.Request(db)
    End Function

    ''' <summary>
    ''' Every test's expected periods rest on this 2020–2022 calendar. For example, the day offset
    ''' 426 in the date test is counted from the start of 2020.
    ''' </summary>
    Private Shared Sub NewDb(db As String)
        Net_Database.DTB_TimeSet(Req(db), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True)
    End Sub

    ''' <summary>
    ''' Grants the Valet right only while f runs. The Finally puts it back even when f throws, so
    ''' tests that expect exceptions leave no right behind for later tests. Calls made outside this
    ''' wrapper run without the right, which is how the tests reach BoardSecurityException.
    ''' </summary>
    Private Shared Function WithValet(Of T)(f As Func(Of T)) As T
        Dim u = NetTask.oUsrList(TestEngine.TestUser)
        u.SecProfile.AllowValet = True
        Try
            Return f()
        Finally
            u.SecProfile.AllowValet = False
        End Try
    End Function

    Private Shared Function SharedFile(file As String) As String
        Return Path.Combine(TestEngine.BoardFolder, "Dataset", "FastTrack", file)
    End Function

    ''' <summary>Writes a file into the shared Valet folder and lists the folder as a client does at connect.</summary>
    Private Shared Sub Share(file As String, text As String)
        IO.File.WriteAllText(SharedFile(file), text)
        Net_Valet.VLT_GetValetFilesAtConnect(Req(""))
    End Sub

    ''' <summary>
    ''' Counts the entries of the cube's BAR5064 collection and gives 0 when it is Nothing, so a
    ''' cube that was never loaded reads as empty. In the first blend test, three rows spread over
    ''' two months give 2.
    ''' </summary>
    Private Shared Function Cells(db As String, cube As Integer) As Integer
        Dim dv = BEng_DB.DTBs(db).DDv(cube)
        Return If(dv.BAR5064 Is Nothing, 0, dv.BAR5064.Count)
    End Function

    ''' <summary>
    ''' The empty preset name takes the database defaults, as the test passing Nothing also shows.
    ''' </summary>
    Private Shared Function Blend(db As String, file As String) As ActionResponse
        Return WithValet(Function() Net_Procedure.FLW_ValetDetectAndBlend(Req(db), file, "", True, ""))
    End Function

    ' Valet import and blend

    <Fact>
    Public Sub DetectAndBlendOfASharedCsvBuildsEntitiesAndCubes()
        NewDb("V1Blend")
        Share("V1sales.csv", "Month;Customer;Sales" & vbLf & "202101;C1;10" & vbLf & "202102;C2;5" & vbLf & "202102;C1;2" & vbLf)
        Dim r = Blend("V1Blend", "V1sales.csv")
        ' Customers C1 and C2 repeat across three rows, so the new entity holds 2 members.
        Assert.Equal(2, r.DD.Entities(Cust).ItemNumber)
        Dim d = BEng_DB.DTBs("V1Blend")
        ' The numeric Sales column becomes cube 1, named after its header; est is padded, so it is
        ' trimmed before comparing.
        Assert.Equal("Sales", d.DDv(1).est.Trim)
        Assert.Equal(1, d.DDv(1).time) ' the month entity
        Assert.Equal(2, Cells("V1Blend", 1))
    End Sub

    <Fact>
    Public Sub AColumnNamedYearLandsOnTheYearEntity()
        NewDb("V1Year")
        Share("V1year.csv", "Year;Region;Units" & vbLf & "2021;North;1" & vbLf & "2022;South;2" & vbLf)
        Blend("V1Year", "V1year.csv")
        ' A header named Year sends the time column to entity 6, not to the month entity 1 used
        ' for yyyyMM values.
        Assert.Equal(6, BEng_DB.DTBs("V1Year").DDv(1).time)
        Assert.Equal(2, Cells("V1Year", 1))
    End Sub

    ' A column whose name gives no time kind is classed by its values: four-digit years land on
    ' the year entity.
    <Fact>
    Public Sub AColumnOfFourDigitYearsLandsOnTheYearEntity()
        NewDb("V1YearVal")
        Share("V1yearval.csv", "Stamp;Region;Units" & vbLf & "2021;North;1" & vbLf & "2022;South;2" & vbLf)
        Blend("V1YearVal", "V1yearval.csv")
        ' The header "Stamp" names no time kind, so only the values 2021 and 2022 can send the
        ' column to entity 6.
        Assert.Equal(6, BEng_DB.DTBs("V1YearVal").DDv(1).time)
        Assert.Equal(2, Cells("V1YearVal", 1))
    End Sub

    <Fact>
    Public Sub DetectAndBlendTakesNoPresetNameAsTheDatabaseDefaults()
        NewDb("V1NoName")
        Share("V1noname.csv", "Month;Customer;Sales" & vbLf & "202101;C1;10" & vbLf & "202102;C2;5" & vbLf)
        ' Passing Nothing as the preset behaves like the empty string passed by Blend.
        WithValet(Function() Net_Procedure.FLW_ValetDetectAndBlend(Req("V1NoName"), "V1noname.csv", Nothing, True, ""))
        Assert.Equal("Sales", BEng_DB.DTBs("V1NoName").DDv(1).est.Trim)
    End Sub

    <Fact>
    Public Sub DetectAndBlendStopsWithoutValetAnUnknownPresetOrAnUnlistedFile()
        NewDb("V1Stop")
        Share("V1stop.csv", "Month;Customer;Sales" & vbLf & "202101;C1;10" & vbLf & "202102;C2;5" & vbLf)
        ' Called without WithValet, so the security check throws before any import.
        Assert.Throws(Of BoardSecurityException)(Function() Net_Procedure.FLW_ValetDetectAndBlend(Req("V1Stop"), "V1stop.csv", "", True, ""))
        ' An unknown preset yields Nothing rather than an exception.
        Assert.Null(WithValet(Function() Net_Procedure.FLW_ValetDetectAndBlend(Req("V1Stop"), "V1stop.csv", "V1NoSuchPreset", True, "")))
        ' V1never.csv was never written or listed, so the blend throws with the ETL error code.
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Blend("V1Stop", "V1never.csv"))
        Assert.Equal(BoardErrorCodes.GeneralETLerror, ex.ErrorCode)
        ' None of the three refused calls may leave a cube behind.
        Assert.Equal(0, BEng_DB.DTBs("V1Stop").DDvNr)
    End Sub

    <Fact>
    Public Sub SqlToCsvWithoutADatabaseServerGivesNothing()
        ' The connection name V1NoConn is defined nowhere in this database setup, so the export
        ' has no server to reach.
        Dim p As New ODBCDataReadProtocol With {.Title = "q", .SqlSelect = "select 1"}
        p.ProtocolConnection.ConName = "V1NoConn"
        Dim policy = ServerSettings.Default.SavingPolicy
        ' The policy is set to Lazy first so that the later assert can see whether the export
        ' restored the value it found.
        ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Lazy
        Try
            Assert.Null(WithValet(Function() Net_Valet.VLT_SQLtoCSV(Req(""), p, "V1table", False, False)))
            ' The export puts the server's saving policy back.
            Assert.Equal(SavingPolicyEnum.Lazy, ServerSettings.Default.SavingPolicy)
        Finally
            ' Restores the policy the server had before the test, so later tests are unaffected.
            ServerSettings.Default.SavingPolicy = policy
        End Try
        ' No temporary "V1table.csv~" is left in the shared folder; the trailing ~ matches the
        ' FinalFileName given to managed files.
        Assert.False(File.Exists(SharedFile("V1table.csv~")))
    End Sub

    ' Predictive scenarios and clustering

    <Fact>
    Public Sub PredictiveRunWithoutATargetCubeDoesNothing()
        NewDb("V2NoTarget")
        ' TargetCubeIdx is left unset, so the run has no cube to forecast.
        Dim r = Net_Procedure.FLW_BeamPredictiveRun(Req("V2NoTarget"), True, New BeamScenarioModel With {.Name = "x", .ClientFilters = New ClientFilters}, False, "P", "")
        Assert.Null(r.DD)
        ' The run stops before creating the database's Beam folder.
        Assert.False(Directory.Exists(Path.Combine(TestEngine.BoardFolder, "Database", "V2NoTarget.hbmp", "Beam")))
    End Sub

    <Fact>
    Public Sub PredictiveRunRefusesASparseTargetCube()
        NewDb("V2Sparse")
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ' Idx -1 asks for a new entity; as the first non-time entity it takes index Cust.
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        Net_Database.DTB_EntitiesDefinitionSet(Req("V2Sparse"), New List(Of DB_Group), ents, -1, False)
        Dim c As New Cube With {.Idx = -1, .Name = "S", .Extended = "S", .DataType = DataTypeEnum.Floating}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = TimeEnts.Month})
        ' The customer dimension is marked sparse, which the predictive run refuses for its target
        ' cube.
        v.Dimensions.Add(New Dimension With {.EntityIdx = Cust, .IsSparse = True})
        c.Version.Add(v)
        Net_Database.DTB_CubeDefine(Req("V2Sparse"), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Dim s As New BeamScenarioModel With {.Name = "x", .ClientFilters = New ClientFilters, .TargetCubeIdx = 1}
        Dim ex = Assert.Throws(Of BoardServerException)(Function() Net_Procedure.FLW_BeamPredictiveRun(Req("V2Sparse"), True, s, False, "P", ""))
        Assert.Contains("Sparsity", ex.Message)
    End Sub

    <Fact>
    Public Sub ClusteringNeedsARelationFromTheSourceToTheTargetEntity()
        NewDb("V2Clu")
        ' A fresh database has no relation from Year to Month, so the run returns Nothing.
        Dim c As New BeamClusteringModel With {.Name = "k", .ClientFilters = New ClientFilters, .SourceEntityIdx = TimeEnts.Year, .TargetEntityIdx = TimeEnts.Month, .NumberOfClusters = 2}
        Assert.Null(Net_Procedure.FLW_BeamClusteringRun(Req("V2Clu"), True, c, "P", ""))
    End Sub

    ' Shared files, upload, renew and blend

    Private Shared Function Xlsx(file As String, ParamArray rows As Object()()) As String
        ' Strings become text cells, and every other value goes through CDbl into a numeric cell,
        ' so 202101 is stored as a number. The path is returned so that the caller can zip the
        ' workbook.
        Dim wb As New NPOI.XSSF.UserModel.XSSFWorkbook
        Dim sh = wb.CreateSheet("S")
        For r = 0 To rows.Length - 1
            Dim row = sh.CreateRow(r)
            For c = 0 To rows(r).Length - 1
                If TypeOf rows(r)(c) Is String Then row.CreateCell(c).SetCellValue(CStr(rows(r)(c))) Else row.CreateCell(c).SetCellValue(CDbl(rows(r)(c)))
            Next
        Next
        Using fs = IO.File.Create(file)
            wb.Write(fs)
        End Using
        Return file
    End Function

    Private Shared Function Manage(db As String, file As String) As ValetClass
        ' All four flags are False and no encoding is named. The flat-mode test sets the second
        ' Boolean to True instead.
        Return WithValet(Function() Net_Valet.VLT_ManageSharedFile(Req(db), file, False, False, False, False, ""))
    End Function

    <Fact>
    Public Sub AnXlsxSharedFileIsReadAndItsColumnsDetected()
        NewDb("WXlsx")
        Xlsx(SharedFile("Wsales.xlsx"), {"Month", "Customer", "Sales"}, {202101, "C1", 10.5}, {202102, "C2", 5}, {202102, "C1", 2})
        Net_Valet.VLT_GetValetFilesAtConnect(Req(""))
        Dim v = Manage("WXlsx", "Wsales.xlsx")
        ' Three columns give a Cmax of 2, the last zero-based column index.
        Assert.Equal(2, v.Params.Cmax)
        Assert.Equal(ColTypeEnum.ColCube, v.Params.ColsParams(0).ColType)
        Assert.Equal(ColTypeEnum.ColEnt, v.Params.ColsParams(1).ColType)
        Assert.Equal(ColTypeEnum.ColSet, v.Params.ColsParams(2).ColType)
        ' The workbook is read into a CSV under the shared file's base name with a trailing ~.
        Assert.EndsWith("Wsales.csv~", v.FinalFileName)
    End Sub

    <Fact>
    Public Sub APackagedWorkbookIsReadThroughTheWorkbookItHolds()
        NewDb("WTwbx")
        ' The inner workbook is written outside the shared folder, so it can only be reached
        ' through the package.
        Dim inner = Xlsx(Path.Combine(TestEngine.BaseFolder, "Wdata.xlsx"), {"Month", "Region", "Units"}, {202101, "N", 1}, {202102, "S", 2})
        Dim pkg = SharedFile("Wbook.twbx")
        Using z = IO.Compression.ZipFile.Open(pkg, IO.Compression.ZipArchiveMode.Create)
            ' The inner workbook is stored under Data/Extracts inside the .twbx zip, where the
            ' reader finds it.
            IO.Compression.ZipFileExtensions.CreateEntryFromFile(z, inner, "Data/Extracts/Wdata.xlsx")
        End Using
        Net_Valet.VLT_GetValetFilesAtConnect(Req(""))
        Dim v = Manage("WTwbx", "Wbook.twbx")
        Assert.Equal("Region", v.Params.ColsParams(1).BoardName)
        Assert.Equal(ColTypeEnum.ColSet, v.Params.ColsParams(2).ColType)
        ' Wnothing.twbx was never written, so managing it yields Nothing.
        Assert.Null(Manage("WTwbx", "Wnothing.twbx"))
    End Sub

    <Fact>
    Public Sub BlendOfTheManagedFileLoadsItIntoNewCubes()
        NewDb("WBlend")
        Share("Wblend.csv", "Month;Customer;Sales" & vbLf & "202101;C1;10" & vbLf & "202102;C2;5" & vbLf & "202102;C1;2" & vbLf)
        Dim v = Manage("WBlend", "Wblend.csv")
        ' Blends with the parameters detected by Manage, with no preset involved.
        Dim r = WithValet(Function() Net_Valet.VLT_DtbBlend(Req("WBlend"), v.Params, True))
        Assert.Equal(2, r.DD.Entities(Cust).ItemNumber)
        Assert.Equal("Sales", BEng_DB.DTBs("WBlend").DDv(1).est.Trim)
        Assert.Equal(2, Cells("WBlend", 1))
    End Sub

    <Fact>
    Public Sub AnUploadedValetIsDetectedWithoutAFile()
        NewDb("WUpload")
        ' Two columns give a Cmax of 1, and three values per column give an Rmax of 2.
        Dim p As New ValetParamsClass("", "Wup", "", False) With {.Cmax = 1, .Rmax = 2}
        p.ColsParams(0) = New ValetColsParamsClass("Customer")
        p.ColsParams(1) = New ValetColsParamsClass("Sales") With {.ColSeemsNumeric = True}
        Dim v As New ValetClass("", "Wup", "", True) With {.Params = p}
        ' Values are keyed by column index, and each entry holds the column's cells without a
        ' header.
        v.Values = New Dictionary(Of Integer, String()) From {{0, {"C1", "C2", "C3"}}, {1, {"1", "2", "3"}}}
        ' Without the Valet right, the upload is refused before detection.
        Assert.Throws(Of BoardSecurityException)(Function() Net_Valet.VLT_UploadAndDetect(Req("WUpload"), v))
        Dim r = WithValet(Function() Net_Valet.VLT_UploadAndDetect(Req("WUpload"), v))
        Assert.Equal(ColTypeEnum.ColEnt, r.ColsParams(0).ColType)
        Assert.Equal(ColTypeEnum.ColSet, r.ColsParams(1).ColType)
        ' Data that came from an upload, not from the shared folder, is not marked as a shared
        ' source.
        Assert.False(NetTask.oUsrList(TestEngine.TestUser).UserValet.IsSharedSource)
    End Sub

    <Fact>
    Public Sub RenewWithTwoTimeColumnsHandsBackWarningsAndBlendRefusesThem()
        NewDb("WWarn")
        ' Month and Period both hold yyyyMM values, so retyping Period gives the file two time
        ' columns.
        Share("Wwarn.csv", "Month;Period;Customer;Sales" & vbLf & "202101;202101;C1;10" & vbLf & "202102;202103;C2;5" & vbLf)
        Dim v = Manage("WWarn", "Wwarn.csv")
        ' The edit is made on a clone so that the detected parameters kept for the user stay
        ' untouched.
        Dim edit = Cloner.Clone(v.Params)
        edit.ColsParams(1).ColType = ColTypeEnum.ColCube
        Dim r = WithValet(Function() Net_Valet.VLT_DetectRenew(Req("WWarn"), edit))
        ' Renew returns the very object it was given, now carrying warnings, rather than a copy.
        Assert.Same(edit, r)
        Assert.Contains(r.Warnings, Function(w) w.Contains("multiple time dimensions"))
        ' A renew that ends with warnings does not store the edit as the user's current Valet
        ' parameters.
        Assert.NotEqual(ColTypeEnum.ColCube, NetTask.oUsrList(TestEngine.TestUser).UserValet.Params.ColsParams(1).ColType)
        ' Blending the parameters that carry the warning throws GenericError and creates no cube.
        Dim ex = Assert.Throws(Of BoardServerException)(Function() WithValet(Function() Net_Valet.VLT_DtbBlend(Req("WWarn"), edit, True)))
        Assert.Equal(BoardErrorCodes.GenericError, ex.ErrorCode)
        Assert.Equal(0, BEng_DB.DTBs("WWarn").DDvNr)
    End Sub

    <Fact>
    Public Sub DateCellsOfAWorkbookLandOnTheDayEntity()
        ' The database is not made through NewDb, because the day entity must be switched on with
        ' ActiveDay.
        Net_Database.DTB_TimeSet(Req("WDate"), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022, .ActiveDay = True}, True)
        Dim wb As New NPOI.XSSF.UserModel.XSSFWorkbook
        Dim sh = wb.CreateSheet("S")
        Dim st = wb.CreateCellStyle()
        ' The date style makes the cells read as dates; without it they would carry only their
        ' serial numbers.
        st.DataFormat = wb.CreateDataFormat().GetFormat("dd/mm/yyyy")
        Dim h = sh.CreateRow(0)
        h.CreateCell(0).SetCellValue("Date") : h.CreateCell(1).SetCellValue("Customer") : h.CreateCell(2).SetCellValue("Sales")
        For r = 1 To 3
            Dim row = sh.CreateRow(r)
            row.CreateCell(0).SetCellValue(New Date(2021, 3, r))
            row.GetCell(0).CellStyle = st
            row.CreateCell(1).SetCellValue("C" & r) : row.CreateCell(2).SetCellValue(r)
        Next
        Using fs = IO.File.Create(SharedFile("Wdate.xlsx"))
            wb.Write(fs)
        End Using
        Net_Valet.VLT_GetValetFilesAtConnect(Req(""))
        Blend("WDate", "Wdate.xlsx")
        Dim d = BEng_DB.DTBs("WDate")
        ' Date cells send the time column to entity 7, the day entity.
        Assert.Equal(7, d.DDv(1).time)
        Assert.Equal(3, Cells("WDate", 1))
        ' 2020 is a leap year, so 366 + 31 + 28 = 425 days come before 1 March 2021, which makes
        ' it day 426.
        Assert.Equal(426, d.HDDVLoadedPeriods(1).FirstLoadedPeriod) ' 2021-03-01 on a calendar from 2020
    End Sub

    <Fact>
    Public Sub AFlatModeFileGetsARecordIdAndKeepsItsConstantCounter()
        NewDb("WFlat")
        ' Comma-separated, unlike the semicolon files above; both rows share one customer.
        Share("Wflat.csv", "Customer,Sales" & vbLf & "C1,1" & vbLf & "C1,2" & vbLf)
        ' The second Boolean set to True selects flat mode.
        Dim v = WithValet(Function() Net_Valet.VLT_ManageSharedFile(Req("WFlat"), "Wflat.csv", False, True, False, False, ""))
        ' Flat mode puts REC_ID before the file's columns and ID_Counter after them.
        Assert.Equal({"REC_ID", "Customer", "Sales", "ID_Counter"}, v.Params.ColsParams.Values.Select(Function(c) c.BoardName))
        Assert.False(v.Params.ColsParams(3).ColIgnore) ' constant, but flat mode keeps it
    End Sub

    <Fact>
    Public Sub ASharedFileIsReadInTheEncodingNamed()
        NewDb("WEnc")
        ' Umlauts and ß are written as single bytes of code page 1252, so the file only reads back
        ' as written when that encoding is named.
        IO.File.WriteAllText(SharedFile("Wenc.txt"), "Kunde;Umsatz" & vbLf & "Müller;1" & vbLf & "Weiß;2" & vbLf, Text.Encoding.GetEncoding(1252))
        Net_Valet.VLT_GetValetFilesAtConnect(Req(""))
        Dim v = WithValet(Function() Net_Valet.VLT_ManageSharedFile(Req("WEnc"), "Wenc.txt", False, False, False, False, "1252"))
        ' Values(0) holds the first column's cells without its header.
        Assert.Equal({"Müller", "Weiß"}, v.Values(0))
    End Sub

    <Fact>
    Public Sub RenewKeepsARenamedAndRetypedColumnAndTheBlendUsesIt()
        NewDb("WRenew")
        Share("Wrenew.csv", "Month;Customer;Code;Sales" & vbLf & "202101;C1;7;10" & vbLf & "202102;C2;8;5" & vbLf)
        Dim v = Manage("WRenew", "Wrenew.csv")
        ' Code holds the numbers 7 and 8, so detection types it like Sales, not as an entity.
        Assert.Equal(ColTypeEnum.ColSet, v.Params.ColsParams(2).ColType)
        Dim edit = Cloner.Clone(v.Params)
        edit.ColsParams(1).BoardName = "Client"
        edit.ColsParams(2).ColType = ColTypeEnum.ColEnt
        ' A rename and a retype that keep a single time column give no warnings.
        Dim r = WithValet(Function() Net_Valet.VLT_DetectRenew(Req("WRenew"), edit))
        Assert.Empty(r.Warnings)
        Assert.Equal("Client", r.ColsParams(1).BoardName)
        Assert.Equal(ColTypeEnum.ColEnt, r.ColsParams(2).ColType)
        WithValet(Function() Net_Valet.VLT_DtbBlend(Req("WRenew"), r, True))
        Dim d = BEng_DB.DTBs("WRenew")
        ' Client and Code become entities 11 and 12, in file column order.
        Assert.Equal({"Client", "Code"}, {d.DDe(11).est.Trim, d.DDe(12).est.Trim})
        Assert.Equal(2, CInt(d.DDv(1).Dims.nrd)) ' a numeric entity with no link is no dimension
    End Sub

    ' Predictive scenarios and clustering on a time cube filled by a data read

    ''' <summary>A database whose cube V001 (Customer x Month) is read from a shared file of lines "yyyyMM;customer;sales".</summary>
    Private Shared Function SalesDb(db As String, rows As IEnumerable(Of String)) As CoreLayout
        ' The blend makes V001 the database's first cube, with Month and Customer taken from the
        ' file.
        NewDb(db)
        Share(db & ".csv", "Month;Customer;Sales" & vbLf & String.Join(vbLf, rows) & vbLf)
        Blend(db, db & ".csv")
        Dim lay As New CoreLayout With {.Title = db, .DatabaseName = db}
        ' The layout holds a single infocube block at position 0, with Customer on the rows.
        Dim b As New InfocubeBlock With {.BlockType = T_INFOCUBE, .Position = 0, .CubeName = "V001"}
        lay.Blocks.Add(b.ID, b)
        lay.Entities.Add(New LayoutEntity With {.EntityIdx = Cust, .Group = EntityGroup.Row})
        lay.ByRowIdx.Add(Cust)
        Return lay
    End Function

    Private Shared Function Role(lay As CoreLayout, type As BeamBlockType) As BeamBlock
        ' Single throws unless the layout has exactly one block, which SalesDb guarantees.
        Return New BeamBlock With {.BlockId = lay.Blocks.Keys.Single, .BlockType = type}
    End Function

    ' The run also writes its results beside the text, from the embedded template: the workbook
    ' (the scenario summary, then a sheet per node) and its chart, and serves both.
    <Fact>
    Public Sub PredictiveRunForecastsTwoLinearSeriesAndWritesItsResults()
        ' 2020-01 .. 2021-12: C1 = 100 + 10m, C2 = 400 - 5m (m = 1 .. 24)
        Dim lay = SalesDb("WBeam", Enumerable.Range(1, 24).SelectMany(Function(m) {New Date(2019, 12, 1).AddMonths(m).ToString("yyyyMM;") & "C1;" & (100 + 10 * m), New Date(2019, 12, 1).AddMonths(m).ToString("yyyyMM;") & "C2;" & (400 - 5 * m)}))
        ' WFcst becomes cube 2, because V001 already holds index 1.
        Dim c As New Cube With {.Idx = -1, .Name = "WFcst", .Extended = "WFcst", .DataType = DataTypeEnum.Floating}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = Cust})
        v.Dimensions.Add(New Dimension With {.EntityIdx = TimeEnts.Month})
        c.Version.Add(v)
        Net_Database.DTB_CubeDefine(Req("WBeam"), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        ' Horizon 3 asks for the three months after the last loaded month, 2021-12.
        Dim s As New BeamScenarioModel With {.Name = "Wf", .ClientFilters = New ClientFilters, .TargetCubeIdx = 2, .Horizon = 3, .CoreLayout = lay}
        s.Blocks.Add(Role(lay, BeamBlockType.Response))
        Assert.NotNull(Net_Procedure.FLW_BeamPredictiveRun(Req("WBeam"), True, s, False, "P", "").DD)
        Dim f = Function(cu As String, m As String) CDbl(Net_Interface.XLS_BCube(Req("WBeam"), "WFcst", {cu, "Month=" & m}, "").ObjectResponse)
        ' The forecast months 2022-01..03 are m = 25..27. For C1 that gives 100 + 10·25 = 350,
        ' then 360 and 370; for C2 it gives 400 − 5·25 = 275, then 270 and 265.
        Assert.Equal({350.0, 360, 370, 275, 270, 265}, {f("C1", "202201"), f("C1", "202202"), f("C1", "202203"), f("C2", "202201"), f("C2", "202202"), f("C2", "202203")})
        ' The text results are written under the database folder, in Beam/Predictive, named after
        ' the scenario.
        Assert.Contains("Scenario Name:", File.ReadAllText(Path.Combine(BEng_DB.DTBs("WBeam").pathDTB, "Beam", "Predictive", "Wf.results")))
        Dim xls = Net_Database.BEAM_PredictiveGetFile(New BeamFileRequest With {.DbName = "WBeam", .ScenarioName = "Wf", .FileType = BeamFileType.Spreadsheet}).Stream
        ' The spreadsheet is read with HSSF, as a legacy .xls workbook.
        Dim book As New NPOI.HSSF.UserModel.HSSFWorkbook(xls)
        ' Each sheet is reduced to "name|A1|B1", so the assert checks the sheet order and the
        ' headers together.
        Dim sheets = Enumerable.Range(0, book.NumberOfSheets).Select(Function(n) book.GetSheetName(n) & "|" & book.GetSheetAt(n).GetRow(0).GetCell(0).ToString & "|" & book.GetSheetAt(n).GetRow(0).GetCell(1).ToString)
        Assert.Equal({"Sheet1|Scenario|Wf", "Customer|Node Name|Customer"}, sheets)
        Dim bmp As New System.Drawing.Bitmap(Net_Database.BEAM_PredictiveGetFile(New BeamFileRequest With {.DbName = "WBeam", .ScenarioName = "Wf", .FileType = BeamFileType.Chart}).Stream)
        Assert.Equal(New System.Drawing.Size(621, 446), bmp.Size)
    End Sub

    ''' <summary>
    ''' Returns the number of members of the group entity, followed by the group assigned to S1..S6
    ''' in order.
    ''' </summary>
    Private Shared Function Clustering(db As String, filters As ClientFilters) As Integer()
        ' S1..S3 near 1000, S4..S6 near 10, over two months
        Dim lay = SalesDb(db, {"202101;S1;1000", "202102;S2;1010", "202101;S3;990", "202102;S4;10", "202101;S5;12", "202102;S6;8"})
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "WGroup", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        ' The new entity's index is found by its description, because Idx -1 leaves the choice to
        ' the server.
        Dim grp = Net_Database.DTB_EntitiesDefinitionSet(Req(db), Nothing, ents, -1, False).DD.Entities.Values.First(Function(e) e.CoreEntity.Description.Trim = "WGroup").Idx
        ' Clustering needs this relation from Customer to the group entity, as the Year-to-Month
        ' test shows.
        Net_Database.DTB_RelationDefine(Req(db), Cust, New List(Of Integer) From {grp})
        Dim k As New BeamClusteringModel With {.Name = "Wk", .GroupName = "G#", .ClientFilters = filters, .CoreLayout = lay, .SourceEntityIdx = Cust, .TargetEntityIdx = grp, .NumberOfClusters = 2}
        k.Blocks.Add(Role(lay, BeamBlockType.Labeling))
        Assert.NotNull(Net_Procedure.FLW_BeamClusteringRun(Req(db), True, k, "P", "").DD)
        Dim d = BEng_DB.DTBs(db)
        Dim groups = d.DDe(d.EntTbl(grp)).ItemNr
        ' Skip(1) drops the leading entry, so the remaining six line up with S1..S6 as the asserts
        ' read them.
        Return {groups}.Concat(Net_Database.DTB_RelationElementsGetIdx(Req(db), Cust, grp).Skip(1)).ToArray()
    End Function

    <Fact>
    Public Sub ClusteringPutsTheStoresNear1000AndTheStoresNear10InTwoGroups()
        ' S1..S3 go to group 1 and S4..S6 to group 2.
        Assert.Equal({2, 1, 1, 1, 2, 2, 2}, Clustering("WClu", New ClientFilters)) ' 2 groups; the higher one first
    End Sub

    <Fact>
    Public Sub ClusteringOfASelectionLinksTheUnselectedMembersToAnExtraGroup()
        Dim f As New ClientFilters
        ' A Keep selection holding only element 1, S1, is stored under the database's name.
        Dim sel As New UserSelection(Cust, UserSelectionMode.Keep)
        sel.ElementsList.Add(New UserSelectionElement With {.ElementIdx = 1})
        f.Selections("WCluNA") = New List(Of UserSelection) From {sel}
        ' The selection leaves one store for clustering. The two clusters plus the NA group give 3
        ' members, and every unselected store is linked to group 3.
        Assert.Equal({3, 1, 3, 3, 3, 3, 3}, Clustering("WCluNA", f)) ' S2..S6 are not selected: the NA group
    End Sub

End Class
