Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures
Imports BoardSharedStructures.Security
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the engine for the tests as far as the licence lets it: NET_ServerInitialize runs up to
''' the key check and is refused there; then the start-up steps that follow the check are run, the
''' key's two database flags are set as a key that licenses both databases leaves them, and a user
''' is left in the state that a passed sign-in leaves.
''' </summary>
Friend Module TestEngine

    Public Const TestUser As String = "tester"
    Public ReadOnly BaseFolder As String = Path.Combine(Path.GetTempPath(), "BEngTests_" & Guid.NewGuid.ToString("N"))
    Private started As Boolean
    ''' <summary>What the engine's own start (NET_ServerInitialize) threw.</summary>
    Public StartError As Exception
    Private cookie As String

    ''' <summary>pathBASE of the engine: the configured folder plus \Board.</summary>
    Public ReadOnly Property BoardFolder As String
        Get
            Return Path.Combine(BaseFolder, "Board")
        End Get
    End Property

    Public Function KeyFile() As String
        Dim file As String = Path.Combine(Path.GetTempPath(), "BEngTests.key")
        IO.File.WriteAllText(file, "not a licence")
        Return file
    End Function

    Public Sub UseTestPrincipal()
        Thread.CurrentPrincipal = New GenericPrincipal(New BoardIdentity(TestUser), New String() {})
    End Sub

    Public Sub Start()
        UseTestPrincipal()
        If started Then Return
        ServerSettings.Default.BoardPath = BaseFolder
        ' A database that impact analysis is configured to leave out (ImpactTests).
        ServerSettings.Default.AvoidIndexingDBs = "I11Avoid; Other"
        BoardContext.Current.IsServer = True
        Try
            Net_Interface.NET_ServerInitialize(KeyFile())
        Catch ex As Exception
            StartError = ex
        End Try
        ' MainEx after the key check.
        COMMON_GEN.K_DATE_FMT = "yyyy-MM-dd"
        COMMON_GEN.K_TIME_FMT = "yyyy-MM-dd HH:mm:ss"
        COMMON_GEN.MaxBufBase = COMMON_GEN.K_MAX_BUF_SIZE_DEFAULT
        COMMON_GEN.SetGenDirs()
        COMMON_GEN.MkDirectories()
        ' As a key that licenses both databases leaves them (the key stand-in itself still refuses).
        COMMON_GEN.MDBenabled = True
        COMMON_GEN.RDBenabled = True
        Z_Users.DtbListLoad()
        NetSecurity.SECAuthenticationObjectsLoad()
        NetSecurity.SECProfilesLoad()
        BEng_DB.killTMP()
        ' NET_ServerInitialize after MainEx.
        VISIBLE_CLASSES.ConnFilterType.TryLoad()
        Lay_Nexel.NexelCmdListSet()
        ImpactAnalysis.InitializeCpsIndexing()
        cookie = Guid.NewGuid.ToString("N")
        Dim oUsr As New COMMON_TYPES_NET.oUsrType
        oUsr.UserName = TestUser
        oUsr.MachineCookie = cookie
        oUsr.SecProfile = New BoardSecurityProfile
        oUsr.SecProfile.IsAdmin = True
        oUsr.SecProfile.License = LicenseType.Full
        oUsr.FirstLogin = Now
        oUsr.IsActive = True
        oUsr.LastActivityTime = Now
        NetTask.oUsrList(TestUser) = oUsr
        started = True
    End Sub

    ''' <summary>A request of the signed-in test user on the database DbName.</summary>
    Public Function Request(Optional DbName As String = Nothing) As ClientRequestWithFilters
        Start()
        Return New ClientRequestWithFilters With {.DbName = DbName, .MachineCookie = cookie, .ServerCacheID = "TestScreen", .TaskID = Guid.NewGuid, .ClientFilters = Nothing}
    End Function

    ''' <summary>Creates database Name (2020-2022) with an entity Customer of three members and a cube Sales by Month and Customer.</summary>
    Public Function SalesDatabase(Name As String) As DataDictionary
        Dim dd = Net_Database.DTB_TimeSet(TestEngine.Request(Name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True).DD
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        dd = Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(Name), Nothing, ents, -1, False).DD
        Dim cust = dd.Entities.Values.First(Function(e) e.CoreEntity.Description = "Customer").Idx
        Dim cube As New Cube With {.Idx = -1, .Extended = "Sales", .DataType = DataTypeEnum.Num}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = TimeEnts.Month})
        v.Dimensions.Add(New Dimension With {.EntityIdx = cust})
        cube.Version.Add(v)
        dd = Net_Database.DTB_CubeDefine(TestEngine.Request(Name), cube, CubeVersionsCreationMode.None, Nothing, False, False).DD
        Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
        For Each c In {"C1", "C2", "C3"}
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, c, "Cust " & c), DBActionEnum.Insert))
        Next
        Return Net_Database.DTB_EntityElementsSet(TestEngine.Request(Name), cust, els).DD
    End Function

    ''' <summary>
    ''' Creates database Name (2020-2022) with the entity Store (11: ROM, MIL, TUR, NAP) and the Floating
    ''' cube Revenue (1, V001) by Month x Store, filled by a CSV data read: ROM 120 (Jan 2021) and 30
    ''' (Feb 2021), MIL 45.5, TUR 8 (Jan 2021); NAP has no data.
    ''' </summary>
    Public Function RevenueDatabase(Name As String) As DataDictionary
        Net_Database.DTB_TimeSet(TestEngine.Request(Name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True)
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Store", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        Dim dd = Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(Name), New List(Of DB_Group), ents, -1, False).DD
        Dim store = dd.Entities.Values.First(Function(e) e.CoreEntity.Description = "Store").Idx
        Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
        For Each c In {"ROM", "MIL", "TUR", "NAP"}
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, c, "Store " & c), DBActionEnum.Insert))
        Next
        Net_Database.DTB_EntityElementsSet(TestEngine.Request(Name), store, els)
        Dim cube As New Cube With {.Idx = -1, .Name = "Revenue", .Extended = "Revenue", .DataType = DataTypeEnum.Floating}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = TimeEnts.Month})
        v.Dimensions.Add(New Dimension With {.EntityIdx = store})
        cube.Version.Add(v)
        Net_Database.DTB_CubeDefine(TestEngine.Request(Name), cube, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Dim dir = Path.Combine(BoardFolder, Name & "Files")
        Directory.CreateDirectory(dir)
        IO.File.WriteAllText(Path.Combine(dir, "revenue.csv"), "20210115;ROM;120" & vbCrLf & "20210215;ROM;30" & vbCrLf & "20210115;MIL;45.5" & vbCrLf & "20210115;TUR;8" & vbCrLf)
        Dim p As New AsciiDataReadProtocol With {.Title = "revenue", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
        p.Fields.Add(New AsciiDataReadField With {.Start = 1, .Width = 8, .Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = TimeEnts.Month})
        p.Fields.Add(New AsciiDataReadField With {.Start = 2, .Width = 6, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = store})
        p.Fields.Add(New AsciiDataReadField With {.Start = 3, .Width = 10, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(TestEngine.Request(Name), p, New List(Of DB_Group))
        Return Net_Procedure.FLW_DataRead(TestEngine.Request(Name), "", "", idx, DataReadProtocolType.Text, "all", False, True, False).DD
    End Function

End Module
