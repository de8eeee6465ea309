Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities
Imports BEng.WCF_ServiceObjectTypes
Imports CLST = BEng.CLST_VISIBLE_CommonTypes

''' <summary>
''' Cluster master and slave over the net.tcp contract. The engine serves it (KLX_ServiceHostOpen, as
''' NET_ServerInitialize does after the key check) at BasePort + 5 on this machine, with BasePort set
''' to a free port less 5; slaves reach it at their MasterAddress, here localhost. One process plays
''' both sides: the receiver works on the same engine state as the caller.
''' </summary>
Public Class ClusterTests

    ''' <summary>
    ''' Runs Body with the engine serving the cluster contract (unless Serve is False), and puts the
    ''' cluster settings and state back afterwards.
    ''' </summary>
    Private Shared Sub InCluster(body As Action, Optional serve As Boolean = True)
        TestEngine.Start()
        Dim basePort = ServerSettings.Default.BasePort
        Dim master = CLST.MasterParams, slave = CLST.SlaveParams, iData = CLST.iSlaveData
        Dim klm = ClusterModule.KLMslavesStatus, kle = ClusterModule.KLEslavesStatus
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        ServerSettings.Default.BasePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port - 5
        l.Stop()
        Try
            CLST.MasterParams = New CLST.MasterParamsType With {.IamMaster = True}
            ClusterModule.KLMslavesStatus = New Dictionary(Of String, SlaveDataType)
            ClusterModule.KLEslavesStatus = New Dictionary(Of String, SlaveDataType)
            If serve Then ClusterModule.KLX_ServiceHostOpen()
            body()
        Finally
            If serve Then ClusterModule.KLX_ServiceHost.Close()
            If ClusterModule.KLE_DownLoader IsNot Nothing Then ClusterModule.KLE_DownLoader.Stop()
            ClusterModule.KLE_DownLoader = Nothing
            For Each f In {"AdulaParamsMaster.xml", "AdulaParamsSlave.xml"}
                IO.File.Delete(Path.Combine(Path.GetDirectoryName(GetType(Net_Interface).Assembly.Location), f))
            Next
            CLST.IamMaster = False
            CLST.IamSlaveAny = False
            CLST.MasterParams = master : CLST.SlaveParams = slave : CLST.iSlaveData = iData
            ClusterModule.KLMslavesStatus = klm : ClusterModule.KLEslavesStatus = kle
            ServerSettings.Default.BasePort = basePort
        End Try
    End Sub

    ''' <summary>The sender a slave builds: the master at localhost, on this server's BasePort + 5.</summary>
    Private Shared Function Master() As WCF_ImplementsSender.RemoteClusterService
        Return New WCF_ImplementsSender.RemoteClusterService(CLST.MasterAddressLocalhost, ServerSettings.Default.BasePort + 5)
    End Function

    Private Shared Function Slave(name As String, Optional performance As Integer = 100, Optional profile As String = "") As SlaveDataType
        Return New SlaveDataType(name, "slave-" & name, 9700, CLST.MasterAddressLocalhost, "", profile, performance, 0, 0, False)
    End Function

    ''' <summary>
    ''' Writes the settings files a slave start reads: this server a slave of the master at
    ''' localhost (no address of its own, so on the private network), for the databases named.
    ''' </summary>
    Private Shared Sub SlaveSettings(name As String, ParamArray dbs As String())
        Dim s As New CLST.SlaveParamsType With {.IamSlave = True, .SlavesData = New List(Of SlaveDataType) From {Slave(name)},
            .ClusteredDBs = New GenericSerializableHashtable(Of String, ClusteredDBtype)(False)}
        s.SlavesData(0).SlaveAddress = String.Empty
        For Each db In dbs
            s.ClusteredDBs.Add(db, New ClusteredDBtype(""))
        Next
        s.Save()
        Call New CLST.MasterParamsType().Save()
        CLST.SlaveParams = Nothing
    End Sub

    ''' <summary>Database Name: entity Customer (11) with C1..C3.</summary>
    Private Shared Function MakeDb(name As String) As COMMON_TYPES_D.oDtbType
        Net_Database.DTB_TimeSet(TestEngine.Request(name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(name), Nothing, ents, -1, False)
        Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
        For Each c In {"C1", "C2", "C3"}
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, c, "Cust " & c), DBActionEnum.Insert))
        Next
        Net_Database.DTB_EntityElementsSet(TestEngine.Request(name), 11, els)
        Return BEng_DB.DTBs(name)
    End Function

    Private Shared Function NewSidx(db As COMMON_TYPES_D.oDtbType, code As String, Optional slaveName As String = "K3a", Optional reader As Boolean = False) As Integer
        Return Master.KLS_GetNewEntitySidx(New KLS_GetNewEntitySidxRequest With {.DbNam = db.DbNam, .iDDe = db.EntTbl(11), .Code = code, .Desc = "New " & code, .IsDataReader = reader, .SlaveName = slaveName}).sIdx
    End Function

    ' ---- Slave start ----

    <Fact>
    Public Sub SlaveStartRegistersWithTheMasterOverNetTcp()
        Dim pathDb = MakeDb("K1Sales").pathDbNam
        TypesMaster.KLMverSetToThisPath(pathDb, 45000, 7)
        InCluster(Sub()
                      SlaveSettings("K1slave", "K1Sales")
                      ' The start goes on to the key check, which the stand-in refuses.
                      Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_ServerInitialize(TestEngine.KeyFile()))
                      Assert.True(CLST.IamSlaveAny)
                      Assert.False(CLST.IamMaster)
                      ' With no address of its own the slave is on the private network: the master
                      ' keeps it among the slaves that pull (KLE), not those it pushes to.
                      Assert.True(CLST.iSlaveData.PrivateNetwork)
                      Assert.Equal(CLST.MasterAddressLocalhost, ClusterModule.KLEslavesStatus("K1slave").MasterAddress)
                      Assert.Empty(ClusterModule.KLMslavesStatus)
                      ' The slave pulls on the master's next download time.
                      Assert.True(ClusterModule.KLE_DownLoader.Enabled)
                      ' The version stamp of the slave's own database copy goes with the request.
                      Assert.Equal(45000, CLST.SlaveParams.ClusteredDBs("K1Sales").TodayNr)
                      Assert.Equal(7L, CLST.SlaveParams.ClusteredDBs("K1Sales").DLCounter)
                  End Sub)
    End Sub

    <Fact>
    Public Sub SlaveStartWithNoMasterListeningRunsAlone()
        InCluster(Sub()
                      SlaveSettings("K2slave", "K2Sales")
                      Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_ServerInitialize(TestEngine.KeyFile()))
                      Assert.False(CLST.IamSlaveAny)
                      Assert.Null(ClusterModule.KLE_DownLoader)
                  End Sub, serve:=False)
    End Sub

    ' ---- Master: registration and load balancing ----

    <Fact>
    Public Sub MasterSendsEachUserToTheLeastLoadedConnectedSlave()
        InCluster(Sub()
                      Dim r = Master.KLS_HereIam(New KLS_HereIamRequest With {.SlaveData = Slave("K5slow", 100)})
                      Assert.True(r.Success)
                      Assert.Equal(60 * 60000, r.DownloadInterval_ms)
                      ' No history is kept (DailyHistoryLenght 0): none is sent.
                      Assert.Null(r.ClusteredDBsHistory)
                      Master.KLS_HereIam(New KLS_HereIamRequest With {.SlaveData = Slave("K5fast", 300)})
                      Dim ask = Function() Master.GetServerAddress(New GetServerAddressRequest With {.UserName = TestEngine.TestUser})
                      ' Load is (users + 1) * 100 / performance: 0.33 and 0.67 on the fast one are
                      ' below 1 on the slow one.
                      Dim first = ask()
                      Assert.Equal("K5fast", first.SlaveName)
                      Assert.Equal("slave-K5fast", first.Address)
                      Assert.Equal(9700, first.Port)
                      Assert.Equal("K5fast", ask().SlaveName)
                      Assert.Equal(2, ClusterModule.KLMslavesStatus("K5fast").UsersNr)
                      ClusterModule.KLMslavesStatus("K5fast").Disconnected = True
                      Assert.Equal("K5slow", ask().SlaveName)
                      ' A slave that says it is here again is connected again.
                      Master.KLS_HereIam(New KLS_HereIamRequest With {.SlaveData = Slave("K5fast", 300)})
                      Assert.False(ClusterModule.KLMslavesStatus("K5fast").Disconnected)
                      ClusterModule.KLMslavesStatus("K5slow").Disconnected = True
                      ClusterModule.KLMslavesStatus("K5fast").Disconnected = True
                      Assert.Null(ask())
                      ' A server that is no master answers no address.
                      CLST.MasterParams.IamMaster = False
                      ClusterModule.KLMslavesStatus("K5fast").Disconnected = False
                      Assert.Null(ask())
                  End Sub)
    End Sub

    ' ---- Master: central index allocation ----

    <Fact>
    Public Sub MasterGivesEachNewMemberTheNextIndexOnce()
        Dim db = MakeDb("K3Sales")
        InCluster(Sub()
                      Assert.Equal(4, NewSidx(db, "C9"))
                      ' The same code asked again keeps its index; a known one answers its own.
                      Assert.Equal(4, NewSidx(db, "C9", "K3b"))
                      Assert.Equal(2, NewSidx(db, "C2"))
                      Assert.Equal(5, NewSidx(db, "C10"))
                      Assert.True(db.ENT(db.EntTbl(11)).XCDR.dicCX_ContainsKey("C9"))
                      Assert.True(db.KLMsomethingUploadedMeanwhile)
                      ' The master's error comes back to the slave with its message.
                      Dim ex = Assert.ThrowsAny(Of Exception)(Function() Master.KLS_GetNewEntitySidx(New KLS_GetNewEntitySidxRequest With {.DbNam = "K3none", .Code = "X"}))
                      Assert.Contains("K3none", ex.Message)
                  End Sub)
    End Sub

    <Fact>
    Public Sub MasterBooksAnEntityForTheReadingSlaveAlone()
        InCluster(Sub()
                      ' A master that is a slave of its own cluster: its clustered databases take bookings.
                      CLST.IamMaster = True : CLST.IamSlaveAny = True
                      CLST.SlaveParams = New CLST.SlaveParamsType With {.ClusteredDBs = New GenericSerializableHashtable(Of String, ClusteredDBtype)(False)}
                      CLST.SlaveParams.ClusteredDBs.Add("K4Sales", New ClusteredDBtype(""))
                      Dim db = MakeDb("K4Sales")
                      Try
                          Assert.True(db.iSlave)
                          Master.KLS_HereIam(New KLS_HereIamRequest With {.SlaveData = Slave("K4a")})
                          Master.KLS_HereIam(New KLS_HereIamRequest With {.SlaveData = Slave("K4b")})
                          ' A data reader's new member books the entity for its slave, which goes on.
                          Assert.Equal(4, NewSidx(db, "R1", "K4a", True))
                          Assert.Equal(5, NewSidx(db, "R2", "K4a", True))
                          Assert.Equal("K4a", db.ENT(db.EntTbl(11)).KLM_BookedBySlaveName)
                          ' Another slave's new member waits out the booking, then is refused.
                          Assert.Equal(-1, NewSidx(db, "E1", "K4b"))
                          Assert.False(db.ENT(db.EntTbl(11)).XCDR.dicCX_ContainsKey("E1"))
                          ' A known member needs no booking.
                          Assert.Equal(4, NewSidx(db, "R1", "K4b"))
                          ' The booking of a slave that dropped out is released; a writer books nothing.
                          ClusterModule.KLMslavesStatus("K4a").Disconnected = True
                          Assert.Equal(6, NewSidx(db, "E1", "K4b"))
                          Assert.False(db.ENT(db.EntTbl(11)).KLM_Booked)
                      Finally
                          db.iSlave = False
                      End Try
                  End Sub)
    End Sub

    <Fact>
    Public Sub MasterBooksTheSparsityForOneSlaveUntilItSendsItsCombinations()
        InCluster(Sub()
                      ' The master opens its databases with the deltas it sends on.
                      CLST.IamMaster = True
                      MakeDb("K6Sales")
                      Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
                      ents.Add(New CoreEntity With {.Idx = -1, .Description = "Product", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
                      Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request("K6Sales"), Nothing, ents, -1, False)
                      Dim c As New Cube With {.Idx = -1, .Name = "Sold", .Extended = "Sold", .DataType = DataTypeEnum.Floating}
                      c.Version.Add(New CubeVersion With {.VersionNumber = 1})
                      For Each e In {1, 11, 12}
                          c.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = e, .IsSparse = e > 1})
                      Next
                      Net_Database.DTB_CubeDefine(TestEngine.Request("K6Sales"), c, CubeVersionsCreationMode.None, Nothing, False, False)
                      Dim db = BEng_DB.DTBs("K6Sales")
                      Dim j = db.DDj(db.DDv(1).CNJ)
                      Dim ask = Function(h As ULong) Master.KLS_GetNewJarrIdx(New KLS_GetNewJarrIdxRequest With {.DbNam = "K6Sales", .iDDj = j.iDDj, .HshJ_ULong = h}).IdxMax
                      ' A new combination gets the next index and books the sparsity for its slave.
                      Assert.Equal(1, ask(77))
                      Assert.True(j.KLS_Booked)
                      ' A known one answers its index; a new one is refused while the booking holds.
                      ' (The sender asks again on the same channel while refused, which Mono's
                      ' net.tcp cannot carry: the master's answer is read here.)
                      Assert.Equal(1, ask(77))
                      Assert.Equal(-1, WCF_ImplementsReceiver.BoardClusterServiceImplementation.KLS_GetNewJarrIdx(New KLS_GetNewJarrIdxRequest With {.DbNam = "K6Sales", .iDDj = j.iDDj, .HshJ_ULong = 78}).IdxMax)
                      ' The slave sends the combinations it numbered and its count: the booking ends,
                      ' and they go on to the other slaves.
                      Dim sent = Master.KLS_SetNewJarrIdx(New KLS_SetNewJarrIdxRequest With {.DbNam = "K6Sales", .SlaveName = "K6a", .iDDj = j.iDDj, .IdxMax = 2,
                          .Jarr064 = New Dictionary(Of Double, Integer) From {{79, 2}}, .JarrTEN = New Dictionary(Of ULong, Integer)(db.MAPSnr0) {}})
                      Assert.True(sent.Succeded)
                      Assert.False(j.KLS_Booked)
                      Assert.Equal(2, db.KLMdeltaJarrs.Jarr064(j.iDDj)(79))
                      Assert.Equal(2, ask(79))
                      Assert.Equal(3, ask(78))
                  End Sub)
    End Sub

End Class
