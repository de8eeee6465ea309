Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures
Imports BoardSharedStructures.Security
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the engine for the tests as far as the licence lets it: NET_ServerInitialize runs up to
''' the key check and is refused there; then the start-up steps that follow the check are run, and
''' a user is left in the state that a passed sign-in leaves.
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
        v.Dimensions.Add(New Dimension With {.EntityIdx = 1})
        v.Dimensions.Add(New Dimension With {.EntityIdx = cust})
        cube.Version.Add(v)
        dd = Net_Database.DTB_CubeDefine(TestEngine.Request(Name), cube, CubeVersionsCreationMode.None, Nothing, False, False).DD
        Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
        For Each c In {"C1", "C2", "C3"}
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, c, "Cust " & c), DBActionEnum.Insert))
        Next
        Return Net_Database.DTB_EntityElementsSet(TestEngine.Request(Name), cust, els).DD
    End Function

End Module
