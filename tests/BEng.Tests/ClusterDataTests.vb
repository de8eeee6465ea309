Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities
Imports BEng.WCF_ServiceObjectTypes
Imports CLST = BEng.CLST_VISIBLE_CommonTypes

''' <summary>
''' Cluster data transfer: a slave's deltas up to the master (KLS_UL), the master's cycle (daily
''' file, its own database, the push to each slave, KLM_DL) and the slaves' pull (KLE_DL). One
''' process plays both sides: this server is the master, serving the contract at BasePort + 5 on
''' this machine, and the slave K2a of its own cluster for the databases named.
''' </summary>
Public Class ClusterDataTests

    Private Const Customer As Integer = 11

    Private Shared Function Slave(name As String, Optional privateNet As Boolean = False) As SlaveDataType
        Return New SlaveDataType(name, CLST.MasterAddressLocalhost, ServerSettings.Default.BasePort, CLST.MasterAddressLocalhost, "", "", 100, 0, 0, privateNet)
    End Function

    ''' <summary>Runs Body in the cluster, then puts the settings and the cluster state back.</summary>
    Private Shared Sub InCluster(db As String, body As Action(Of COMMON_TYPES_D.oDtbType), Optional privateNet As Boolean = False)
        TestEngine.Start()
        Dim basePort = ServerSettings.Default.BasePort
        Dim master = CLST.MasterParams, slaves = CLST.SlaveParams, iData = CLST.iSlaveData, iMaster = CLST.IamMaster, iSlave = CLST.IamSlaveAny
        Dim klm = ClusterModule.KLMslavesStatus, kle = ClusterModule.KLEslavesStatus, errLog = ClusterModule.KLS_ErrLog
        Dim made As COMMON_TYPES_D.oDtbType = Nothing
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        ServerSettings.Default.BasePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port - 5
        l.Stop()
        Try
            ' The master and slave settings and what the start makes of them.
            CLST.MasterParams = New CLST.MasterParamsType With {.IamMaster = True, .DailyHistoryLenght = 7, .FaultTolerance = True, .DownloadInterval_min = 0.002F}
            CLST.SlaveParams = New CLST.SlaveParamsType With {.IamSlave = True, .SlavesData = New List(Of SlaveDataType) From {Slave("K2a", privateNet)},
                .ClusteredDBs = New GenericSerializableHashtable(Of String, ClusteredDBtype)(False)}
            CLST.SlaveParams.ClusteredDBs.Add(db, New ClusteredDBtype(""))
            CLST.iSlaveData = CLST.SlaveParams.SlavesData(0)
            CLST.IamMaster = True : CLST.IamSlaveAny = True
            ClusterModule.KLMslavesStatus = New Dictionary(Of String, SlaveDataType)
            ClusterModule.KLEslavesStatus = New Dictionary(Of String, SlaveDataType)
            ClusterModule.KLM_DownLoader = New Timers.Timer(CLST.MasterParams.DownloadInterval_min * 1000 * 60) With {.AutoReset = True}
            ClusterModule.KLS_ErrLog = New ClusterModule.KLS_ErrLogType
            ClusterModule.KLX_ServiceHostOpen()
            made = MakeDb(db)
            body(made)
        Finally
            If made IsNot Nothing Then made.iSlave = False
            ClusterModule.KLX_ServiceHost.Close()
            ClusterModule.KLM_DownLoader.Stop()
            If ClusterModule.KLE_DownLoader IsNot Nothing Then ClusterModule.KLE_DownLoader.Stop()
            ClusterModule.KLE_DownLoader = Nothing
            ClusterModule.KLM_DownLoader = Nothing
            CLST.IamMaster = iMaster : CLST.IamSlaveAny = iSlave
            CLST.MasterParams = master : CLST.SlaveParams = slaves : CLST.iSlaveData = iData
            ClusterModule.KLMslavesStatus = klm : ClusterModule.KLEslavesStatus = kle : ClusterModule.KLS_ErrLog = errLog
            ServerSettings.Default.BasePort = basePort
        End Try
    End Sub

    ''' <summary>Database Name: Customer (11) with C1..C3; cube V001 Month x Customer.</summary>
    Private Shared Function MakeDb(name As String) As COMMON_TYPES_D.oDtbType
        Net_Database.DTB_TimeSet(TestEngine.Request(name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True)
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(name), Nothing, ents, -1, False)
        Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
        For Each c In {"C1", "C2", "C3"}
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, c, "Cust " & c), DBActionEnum.Insert))
        Next
        Net_Database.DTB_EntityElementsSet(TestEngine.Request(name), Customer, els)
        Dim cube As New Cube With {.Idx = -1, .Name = "Amount", .Extended = "Amount", .DataType = DataTypeEnum.Floating}
        cube.Version.Add(New CubeVersion With {.VersionNumber = 1, .Dimensions = {TimeEnts.Month, Customer}.Select(Function(d) New Dimension With {.EntityIdx = d}).ToList})
        Net_Database.DTB_CubeDefine(TestEngine.Request(name), cube, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Return BEng_DB.DTBs(name)
    End Function

    ''' <summary>Reads the CSV rows (month date;customer;amount) into V001, as a data reader.</summary>
    Private Shared Sub ReadRows(db As String, rows As String)
        Dim dir = Path.Combine(TestEngine.BoardFolder, db & "Files")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "s.csv"), rows)
        Dim p As New AsciiDataReadProtocol With {.Title = "s", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
        p.Fields.Add(New AsciiDataReadField With {.Start = 1, .Width = 8, .Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = TimeEnts.Month})
        p.Fields.Add(New AsciiDataReadField With {.Start = 2, .Width = 6, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = Customer})
        p.Fields.Add(New AsciiDataReadField With {.Start = 3, .Width = 10, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(TestEngine.Request(db), p, New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(TestEngine.Request(db), "", "", idx, DataReadProtocolType.Text, "all", False, True, False)
    End Sub

    Private Shared Function Total(db As String) As Double
        Return Net_Interface.NET_GetValue(TestEngine.Request(db), "V001", False)
    End Function

    ''' <summary>The copy on the other side lacks the values: the cube is cleared with no cluster delta.</summary>
    Private Shared Sub ClearCopy(db As COMMON_TYPES_D.oDtbType)
        Dim slave = CLST.IamSlaveAny
        CLST.IamSlaveAny = False : db.iSlave = False
        Net_Procedure.FLW_ClearCube(TestEngine.Request(db.DbNam), "", "", "V001", False)
        CLST.IamSlaveAny = slave : db.iSlave = slave
        Assert.Equal(0.0, Total(db.DbNam))
    End Sub

    ''' <summary>The master at localhost, on this server's BasePort + 5, as a slave reaches it.</summary>
    Private Shared Function Master() As WCF_ImplementsSender.RemoteClusterService
        Return New WCF_ImplementsSender.RemoteClusterService(CLST.MasterAddressLocalhost, ServerSettings.Default.BasePort + 5)
    End Function

    ''' <summary>Slave Name says it is here, at Address:Port - 5, with the version it has of Db.</summary>
    Private Shared Function HereIam(name As String, db As String, Optional dayNr As Integer = -1, Optional counter As Long = -1,
                                    Optional address As String = CLST.MasterAddressLocalhost, Optional port As Integer = 0) As KLS_HereIamRequest
        Dim s = Slave(name)
        s.SlaveAddress = address
        If port > 0 Then s.BasePort = port - 5
        Dim r As New KLS_HereIamRequest With {.SlaveData = s, .ClusteredDBs = New GenericSerializableHashtable(Of String, ClusteredDBtype)(False)}
        r.ClusteredDBs.Add(db, New ClusteredDBtype("") With {.TodayNr = dayNr, .DLCounter = counter})
        Return r
    End Function

    ''' <summary>The sum of the values a cube delta carries for V001.</summary>
    Private Shared Function Sum(d As KLSdeltaCubesType) As Double
        Return d.iDDv064(1).Values.SelectMany(Function(v) v.wrecX).Where(Function(x) x IsNot Nothing).Sum(Function(x) CDbl(x))
    End Function

    Private Shared Sub WaitFor(done As Func(Of Boolean))
        Dim t = Now.AddSeconds(20)
        Do Until done() OrElse Now > t
            Threading.Thread.Sleep(50)
        Loop
        Assert.True(done())
    End Sub

    <Fact>
    Public Sub SlaveDataReadUploadedReachesTheMastersDailyFileAndDatabase()
        InCluster("K2Up", Sub(db)
                              ' A data read on the slave fills the cube and the slave's pending delta.
                              ReadRows("K2Up", "20210115;C1;10" & vbCrLf & "20210220;C2;5" & vbCrLf)
                              Assert.Equal(15.0, Total("K2Up"))
                              Assert.Equal(15.0, Sum(db.KLSdeltaCubes))
                              ' The slave registers and uploads over net.tcp, as a slave that is not the master.
                              Assert.True(ClusterModule.KLS_HereIam().Success)
                              CLST.IamMaster = False
                              Net_Procedure.FLW_ClusterSlaveUploadToMaster(TestEngine.Request("K2Up"), "", "")
                              CLST.IamMaster = True
                              Assert.True(db.KLSdeltaCubes.IsEmpty(db.MAPSnr0))
                              Assert.Equal(0L, ClusterModule.KLS_ErrLog.ErrorsNr)
                              Assert.True(db.KLMsomethingUploadedMeanwhile)
                              Assert.Equal(0, db.KLMdeltaCubesReceivesCount("K2a")(1))
                              ' The master's copy lacks the values until its cycle, which the upload started.
                              ClearCopy(db)
                              Assert.True(ClusterModule.KLM_DownLoader.Enabled)
                              Dim daily = Path.Combine(db.KLMdailyFilePath, CInt(Today.ToOADate) & ".dat")
                              WaitFor(Function() File.Exists(daily) AndAlso Total("K2Up") = 15.0)
                              ClusterModule.KLM_DownLoader.Stop()
                              Dim h As KLM_DLRequest = SerializationHelper.DeserializeFromBinaryFile(daily)
                              Assert.Equal(CInt(Today.ToOADate), h.TodayNR)
                              Assert.Equal(db.KLMDLCounter, h.DLCounter)
                              Assert.Equal(15.0, Sum(h.KLMdeltaCubes))
                              ' Bdb.klm in the daily folder holds the same version as the database.
                              Dim dayNr As Integer, counter As Long
                              Assert.True(TypesMaster.KLMverGetFromThisPath(db.KLMdailyFilePath & "\", dayNr, counter))
                              Assert.Equal(CInt(Today.ToOADate), dayNr)
                              Assert.Equal(db.KLMDLCounter, counter)
                              ' A slave that comes back behind that version gets the day's changes; one up to date, none.
                              ' (The master's answer is read here: over net.tcp the slave's version does not travel.)
                              Dim history = Function(d As Integer, n As Long) WCF_ImplementsReceiver.BoardClusterServiceImplementation.KLS_HereIam(HereIam("K2a", "K2Up", d, n)).ClusteredDBsHistory
                              Assert.Equal(15.0, Sum(history(CInt(Today.ToOADate) - 1, 0)("K2Up").KLMdeltaCubes))
                              Assert.Empty(history(CInt(Today.ToOADate), db.KLMDLCounter))
                          End Sub)
    End Sub

    <Fact>
    Public Sub MasterPushesItsChangesToEachConsumingSlave()
        InCluster("K2Push", Sub(db)
                                ' The master, a slave of its own cluster, reads data; its cycle sends them on.
                                ReadRows("K2Push", "20210115;C1;10" & vbCrLf & "20210220;C2;5" & vbCrLf)
                                Assert.True(Master.KLS_HereIam(HereIam("K2b", "K2Push")).Success)
                                ' K2d is at a port where nothing answers.
                                Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                                l.Start() : Dim deadPort = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
                                Master.KLS_HereIam(HereIam("K2d", "K2Push", address:=Environment.MachineName, port:=deadPort))
                                ' K2b (this server) lacks the values until the push (KLM_DL) brings them.
                                ClearCopy(db)
                                ClusterModule.KLM_DownLoader.Start()
                                WaitFor(Function() Total("K2Push") = 15.0)
                                ClusterModule.KLM_DownLoader.Stop()
                                Assert.Equal(15.0, Sum(db.KLMdeltaCubesPrevious))
                                Assert.False(ClusterModule.KLMslavesStatus("K2b").Disconnected)
                                ' The slave that does not answer is marked disconnected, its error logged.
                                WaitFor(Function() ClusterModule.KLMslavesStatus("K2d").Disconnected)
                                Assert.Equal(ClusterModule.KLS_ErrLogType.EventType.MasterDownload, ClusterModule.KLS_ErrLog.LastErrEvent)
                                BoardAsyncLogger.FlushLog("")
                                Assert.Contains("SlaveName:" & vbTab & "K2d", File.ReadAllText(Path.Combine(TestEngine.BoardFolder, "Dataset", "Log", "ClusterError_" & Format(Now, "yyyyMM") & "_K2d.log")))
                            End Sub)
    End Sub

    <Fact>
    Public Sub SlavesOwnUnsentEditsWinOverTheMastersPush()
        InCluster("K2Local", Sub(db)
                                 ReadRows("K2Local", "20210115;C1;10" & vbCrLf)
                                 ' The master pushes C1: January 99, which the slave changed and has not sent, and February 7.
                                 Dim mine = db.KLSdeltaCubes.iDDv064(1).First(Function(p) p.Key.First <> -1)
                                 Dim jan = Enumerable.Range(0, mine.Value.Bits.Count).First(Function(i) mine.Value.Bits(i))
                                 Dim page As New DeltaCubeBitsAndValuesType(db.DDv(1).h_FLD_UB, True)
                                 page.Bits(jan) = True : page.wrecX(jan) = 99.0
                                 page.Bits(jan + 1) = True : page.wrecX(jan + 1) = 7.0
                                 Dim push As New KLSdeltaCubesType(db.MAPSnr0)
                                 push.iDDv064.Add(1, New Dictionary(Of TypedPairFast(Of Integer, Double), DeltaCubeBitsAndValuesType) From {{mine.Key, page}})
                                 CLST.IamMaster = False
                                 Master.KLM_DL(New KLM_DLRequest With {.DbNam = "K2Local", .TodayNR = 45000, .DLCounter = 3, .KLMdeltaCubes = ClusterModule.KLMgetCubesCompact(db, push),
                                               .KLMdeltaEnts = New KLSdeltaEntsType, .KLMdeltaJarrs = New KLSdeltaJarrsType(db.MAPSnr0)}, CLST.MasterAddressLocalhost)
                                 Assert.Equal(17.0, Total("K2Local"))
                                 Assert.Equal(45000, db.KLMTodayNr)
                                 Assert.Equal(3L, db.KLMDLCounter)
                             End Sub)
    End Sub

    <Fact>
    Public Sub SlaveOnThePrivateNetworkPullsTheMastersLastCycle()
        InCluster("K2Pull", Sub(db)
                                ReadRows("K2Pull", "20210115;C1;10" & vbCrLf & "20210220;C2;5" & vbCrLf)
                                ' With no address of its own the slave is among those that pull (KLE).
                                Assert.True(ClusterModule.KLS_HereIam().Success)
                                Assert.True(ClusterModule.KLEslavesStatus.ContainsKey("K2a"))
                                CLST.IamMaster = False
                                Net_Procedure.FLW_ClusterSlaveUploadToMaster(TestEngine.Request("K2Pull"), "", "")
                                CLST.IamMaster = True
                                WaitFor(Function() db.KLMTodayNr <> 0)
                                ClusterModule.KLM_DownLoader.Stop()
                                ' The slave's copy lacks the values until it pulls the master's last cycle (KLE_DL).
                                ClearCopy(db)
                                ClusterModule.KLE_DownLoadInterval_ms = 50
                                ClusterModule.KLE_DownLoader = New Timers.Timer(50) With {.AutoReset = True}
                                ClusterModule.KLE_DownLoader.Start()
                                WaitFor(Function() Total("K2Pull") = 15.0)
                                ClusterModule.KLE_DownLoader.Stop()
                                Assert.Equal(Today, ClusterModule.KLEslavesStatus("K2a").LastDownloadTime.Date)
                                ' The next pull waits for the master's next cycle.
                                Assert.NotEqual(50.0, ClusterModule.KLE_DownLoader.Interval)
                            End Sub, privateNet:=True)
    End Sub

    <Fact>
    Public Sub UploadAndPullOfASlaveTheMasterDoesNotKnowAreRefusedAndLogged()
        InCluster("K2Stray", Sub(db)
                                 ReadRows("K2Stray", "20210115;C1;10" & vbCrLf)
                                 CLST.IamMaster = False
                                 Net_Procedure.FLW_ClusterSlaveUploadToMaster(TestEngine.Request("K2Stray"), "", "")
                                 Assert.Equal(ClusterModule.KLS_ErrLogType.EventType.SlaveUpload, ClusterModule.KLS_ErrLog.LastErrEvent)
                                 Assert.True(db.KLMdeltaCubes.IsEmpty(db.MAPSnr0))
                                 Assert.Null(Master.KLE_DL(New KLE_DLRequest With {.DbNam = "K2Stray", .SlaveName = "K2a"}))
                                 Assert.Equal(ClusterModule.KLS_ErrLogType.EventType.AntDownload, ClusterModule.KLS_ErrLog.LastErrEvent)
                                 Assert.Equal(2L, ClusterModule.KLS_ErrLog.ErrorsNr)
                                 BoardAsyncLogger.FlushLog("")
                                 Dim log = File.ReadAllText(Path.Combine(TestEngine.BoardFolder, "Dataset", "Log", "ClusterError_" & Format(Now, "yyyyMM") & "_K2a.log"))
                                 Assert.Contains("SlaveUpload", log)
                                 Assert.Contains("AntDownload", log)
                             End Sub)
    End Sub

End Class
