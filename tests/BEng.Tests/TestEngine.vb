Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures
Imports BoardSharedStructures.Security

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

End Module
