' Wraps the server's named procedures as shared functions that all follow one bracket. Each picks
' a DbModeEnum, calls Z_Users.PreStreamIN to build the per-call state oStm from the request, does
' its work through NetProcedure, BEng_DB, ClusterModule and similar helpers, and calls
' Z_Users.PreStreamOUT in a Finally with the mode PreStreamIN returned. Many structure-changing
' calls check the user's NewDbTool license right after startup. On a cluster slave, the
' data-loading calls collect cube deltas on oStm and merge them under the database's SLK_KLS lock
' before closing. Backup and restore share TimeStampFormat naming, and the valet calls share a
' saved saving policy.
Imports BoardSharedStructures
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.IO
Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.Model
Imports FarPoint.Win
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Collections.Concurrent
Imports TYPES_DB.Z_TypesFlux
Imports BEng.WCF_ServiceObjectTypes

Public NotInheritable Class Net_Procedure

    ''' <summary>
    ''' Prefix put in front of timestamped backup folder names. Each specifier yields as many digits
    ''' as it has letters and "@@" is copied as is, so the formatted prefix is exactly as long as
    ''' this pattern, 25 characters. FLW_DbRestore relies on that to cut the prefix off with
    ''' Remove(0, TimeStampFormat.Length), and FLW_DbBackup finds expired backups by the "@@" that
    ''' sits before the database name.
    ''' </summary>
    Private Const TimeStampFormat As String = "yyyy-MM-dd HH-mm-ss-fff@@"

    ''' <summary>
    ''' Opens a read-only session only to bracket the call, then starts the slave-to-master upload
    ''' when this server has any cluster slave role; on a server that is not a slave nothing is
    ''' uploaded. Either way the caller gets an empty ActionResponse.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_ClusterSlaveUploadToMaster(ByVal Request As BoardSharedStructures.ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        ' Starts as NoValue so that, if PreStreamIN throws before returning, PreStreamOUT in the
        ' Finally receives NoValue; every method in this class begins with the same value.
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Dim OutputResponse As New BoardSharedStructures.ActionResponse

            If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                ClusterModule.KLS_UpLoader_FromProcedure()
            End If

            Response = OutputResponse

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Returns the DDe indexes of every entity that shares a tree with EntityIdx. EntTbl maps the
    ''' entity index to a DDe slot, that slot's Tree number groups entities, and the loop keeps each
    ''' DDe whose Tree matches, so the starting entity is in the result too. For example, if
    ''' EntTbl(12) is 5 and DDe(5).Tree is 3, the list holds the idx of every DDe whose Tree is 3.
    ''' The session is read-only and nothing is changed.
    ''' </summary>
    Public Shared Function FLW_GetEntitiesByTree(ByVal Request As BoardSharedStructures.ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, ByVal EntityIdx As Integer) As List(Of Integer)

        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim oStm As COMMON_TYPES_NET.oStmType
        ' Created before the Try so that an entity with no tree yields an empty list rather than
        ' Nothing.
        Dim ReturnedList As New List(Of Integer)

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)


            Dim TreeRadiceIdx As Short = oStm.oDtb.EntTbl(EntityIdx)
            Dim TreeNumber As Short = oStm.oDtb.DDe(TreeRadiceIdx).Tree
            ' A zero slot or a zero tree number means there is no tree to follow, and the list
            ' stays empty. Without this check a tree number of 0 would match every DDe whose Tree
            ' is 0.
            If TreeRadiceIdx > 0 AndAlso TreeNumber > 0 Then
                'Construct the list 
                For Each SearchedINDEX As TYPES_DB.DDeType In oStm.oDtb.DDe
                    If SearchedINDEX.Tree = TreeNumber Then
                        ReturnedList.Add(SearchedINDEX.idx)
                    End If
                Next

            End If

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return ReturnedList


    End Function

    ''' <summary>
    ''' Runs a client layout through NetInterface.ExecLayoutAnteLancio in a READ_WRITE_SLOW session
    ''' and attaches a data dictionary computed against the client's cache version, so the pivot
    ''' data and the dictionary come back in one response.
    ''' </summary>
    Public Shared Function FLW_LayoutToPivotTable(ByVal Request As ClientRequestWithFilters, cliLay As BoardSharedStructures.CoreLayout, ProcedureName As String, ServerSideProcedureUserName As String) As BoardSharedStructures.LayoutResponse

        Dim Rsp2 As BoardSharedStructures.LayoutResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_WRITE_SLOW, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            ' The job flag is cleared before the layout runs and again in the Finally, so this
            ' call leaves the session unmarked as a running job whether the layout succeeds or
            ' throws.
            oStm.SessionDTB.oJob.JOBrunning = False

            Rsp2 = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLay, Nothing, True, New TYPES_DB.clsSelPark, False, True, True, False, True)


            ' Computed after the layout has run, from Request.CacheVersion, so the dictionary
            ' reflects the database as the layout left it.
            Rsp2.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)

        Finally

            oStm.SessionDTB.oJob.JOBrunning = False

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try


        Return Rsp2

    End Function

    ''' <summary>
    ''' Clears a list of cubes by name through NetProcedure.FLWClearCubes, passing UseFilters on.
    ''' The session mode is DATA_FLOW when the concurrency setting CubeClearEnabled is on and
    ''' DD_RESETTABLE when it is off.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_ClearCubes(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, CubeNames As List(Of String), UseFilters As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyDbMode As DbModeEnum
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            MyDbMode = DbModeEnum.DATA_FLOW
            ' The mode has to be settled before PreStreamIN, because it is the mode the session is
            ' opened with and cannot be changed afterwards within this method.
            If TYPES_DB.DB10params.Concurrency.CubeClearEnabled = False Then
                MyDbMode = DbModeEnum.DD_RESETTABLE
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, MyDbMode, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)


            ' Checks the session user's license level against NewDbTool; it must follow
            ' PreStreamIN because the user comes from oStm, and anything it throws still reaches
            ' PreStreamOUT through the Finally.
            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            Response = NetProcedure.FLWClearCubes(oStm, Request, CubeNames, UseFilters, True)


        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Single-cube counterpart of FLW_ClearCubes: same mode choice from CubeClearEnabled, same
    ''' license check, delegating to NetProcedure.FLWClearCube.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_ClearCube(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, CubeName As String, UseFilters As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyDbMode As DbModeEnum

        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try
            MyDbMode = DbModeEnum.DATA_FLOW
            If TYPES_DB.DB10params.Concurrency.CubeClearEnabled = False Then
                MyDbMode = DbModeEnum.DD_RESETTABLE
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, MyDbMode, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)


            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            Response = NetProcedure.FLWClearCube(oStm, Request, CubeName, UseFilters, True)


        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Clears several entities one after another inside one DD_RESETTABLE session, so the whole
    ''' list shares a single startup, license check and shutdown. The returned response is the one
    ''' from the last entity cleared; earlier responses are dropped. An empty list returns Nothing
    ''' because Response is never assigned, and a null list throws inside the Try, so PreStreamOUT
    ''' still runs.
    ''' </summary>
    Public Shared Function FLW_ClearEntities(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdxs As List(Of Integer)) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As BoardSharedStructures.ActionResponse

        Try
            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)
            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            For Each EntityIdx As Integer In EntityIdxs
                ' On a database with replication, EntityOriginalSet is called with 0 for the
                ' entity before it is cleared, the same step that precedes FLWClearEntity in
                ' FLW_ClearEntity.
                If oStm.oDtb.HasReplication Then
                    BEng_DD.EntityOriginalSet(oStm.oDtb, EntityIdx, 0)
                End If
                ' An exception for one entity stops the loop; entities earlier in the list have
                ' already been cleared and stay cleared.
                Response = NetProcedure.FLWClearEntity(oStm, Request, EntityIdx)
            Next

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' One-entity form of FLW_ClearEntities: DD_RESETTABLE session, NewDbTool license check, the
    ''' replication step, then NetProcedure.FLWClearEntity.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_ClearEntity(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As BoardSharedStructures.ActionResponse

        Try
            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)
            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)


            If oStm.oDtb.HasReplication Then
                BEng_DD.EntityOriginalSet(oStm.oDtb, EntityIdx, 0)
            End If

            Response = NetProcedure.FLWClearEntity(oStm, Request, EntityIdx)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Delegates to NetProcedure.FLWNormalize for EntityIdx in a READ_WRITE_SLOW session; no
    ''' license check is made here, unlike the clear procedures.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_Normalize(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As BoardSharedStructures.ActionResponse

        Try
            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_WRITE_SLOW, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Response = NetProcedure.FLWNormalize(oStm, Request, EntityIdx)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Adjusts relations top-down for EntityIdx and then returns a fresh data dictionary.
    ''' BDB_RelationsTopDown reports through DBhasBeenVerified, and only when that flag comes back
    ''' True is the version stamp updated with DtbVerSet(0, True). The response copies just DD,
    ''' DbSecuritySettings and MachineCookie out of the full ServerResponse from BDB_GetDD.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_RelationsTopDownAdjust(ByVal Request As ClientRequest, ImplictRelsRequired As Boolean, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer) As BoardSharedStructures.ActionResponse


        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As BoardSharedStructures.ServerResponse
        Dim OutputResponse As BoardSharedStructures.ActionResponse

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            ' Starts False so that DtbVerSet runs only when the adjust call sets the flag.
            Dim DBhasBeenVerified As Boolean = False
            BEng_DB.BDB_RelationsTopDown(oStm, True, ImplictRelsRequired, DBhasBeenVerified, EntityIdx)
            If DBhasBeenVerified Then
                oStm.oDtb.DtbVerSet(0, True)
            End If

            ' Read after the adjustment, so the dictionary is taken from the database as the
            ' adjustment left it.
            Response = BEng_DB.BDB_GetDD(oStm, Request)

            OutputResponse = New BoardSharedStructures.ActionResponse With {.DD = Response.DD, .DbSecuritySettings = Response.DbSecuritySettings, .MachineCookie = Response.MachineCookie}

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return OutputResponse

    End Function

    ''' <summary>
    ''' Mirror of FLW_RelationsTopDownAdjust that calls BDB_RelationsBottomUp; the verification
    ''' flag, the version stamp and the trimmed response are handled the same way.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_RelationsBottomUpAdjust(ByVal Request As ClientRequest, ImplictRelsRequired As Boolean, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer) As BoardSharedStructures.ActionResponse


        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As BoardSharedStructures.ServerResponse
        Dim OutputResponse As BoardSharedStructures.ActionResponse

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Dim DBhasBeenVerified As Boolean = False
            BEng_DB.BDB_RelationsBottomUp(oStm, True, ImplictRelsRequired, DBhasBeenVerified, EntityIdx)
            If DBhasBeenVerified Then
                oStm.oDtb.DtbVerSet(0, True)
            End If

            Response = BEng_DB.BDB_GetDD(oStm, Request)

            OutputResponse = New BoardSharedStructures.ActionResponse With {.DD = Response.DD, .DbSecuritySettings = Response.DbSecuritySettings, .MachineCookie = Response.MachineCookie}

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return OutputResponse

    End Function


#If Not LightVersion Then

    ''' <summary>
    ''' Loads data with a data-read protocol chosen on the client side. The protocol type is checked
    ''' against the SAPconnector license first, then the session mode is picked, the session is
    ''' opened, alignment pages are reset and, on a slave database, a delta-cube collector is
    ''' attached to oStm so the Finally can merge what FLWDataRead changed into the cluster state.
    ''' UseFilters, OnErrorStop and LogFileDo go straight through to NetProcedure.FLWDataRead.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_DataRead(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, ProtocolIdxClientSide As Integer, ProtocolTypeClientSide As BoardUtilities.DataReadProtocolType, FileSpecs As String, OnErrorStop As Boolean, LogFileDo As Boolean, UseFilters As Boolean) As BoardSharedStructures.ActionResponse

        ' Checked before the Try, so a missing SAPconnector license throws without a session ever
        ' being opened and without PreStreamOUT being called.
        If ProtocolTypeClientSide = BoardUtilities.DataReadProtocolType.SAPconnector AndAlso Not KeyCtr.SAPconnector Then
            Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.DataReadSAPLicense, "SAPconnector license required")
        End If

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType

        Dim MyDbMode As DbModeEnum
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            ' DD_RESETTABLE is the default; DATA_FLOW is used only when all three hold: concurrent
            ' data reads are enabled, the database is already loaded in DTBs, and the server-side
            ' protocol index is in that database's DataReadProtocolsWithoutAppend.
            MyDbMode = DbModeEnum.DD_RESETTABLE

            ' ContainsKey guards the DTBs(Request.DbName) lookup below, since a database that is
            ' not loaded has no entry.
            If TYPES_DB.DB10params.Concurrency.DataReadEnabled AndAlso DTBs.ContainsKey(Request.DbName) Then

                Dim ProtocolIdxServerSide As Integer
                ' Any failure while resolving the server-side protocol falls back to DD_RESETTABLE
                ' instead of aborting the read.
                Try
                    ProtocolIdxServerSide = DReadProtocols.GetProtocolIdxServerSide(ProtocolTypeClientSide, ProtocolIdxClientSide)
                    If DTBs(Request.DbName).DataReadProtocolsWithoutAppend.Contains(ProtocolIdxServerSide) Then
                        MyDbMode = DbModeEnum.DATA_FLOW
                    End If
                Catch exc As Exception
                    MyDbMode = DbModeEnum.DD_RESETTABLE
                End Try

            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, MyDbMode, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            'Pulizia pages prevista senz'altro
            oStm.SessionDTB.InitializeTenPagesToAlign(oStm.oDtb.MAPSnr0)

            ' With SaveBinaryQueries on and IsMyComputer False, the call's inputs are written to
            ' Dataset\LastDataRead.dat, replacing the previous call's file; any error while
            ' writing is swallowed, so the dump never stops the read.
            If TYPES_DB.DB10params.SaveBinaryQueries AndAlso COMMON_GEN.IsMyComputer = False Then
                Try

                    ' Only Request, the two protocol values and FileSpecs are stored; OnErrorStop,
                    ' LogFileDo and UseFilters are not part of the dump.
                    Dim InputRequest As New FLW_DataRead_Dat_Class

                    InputRequest.Request = Request
                    InputRequest.ProtocolIdxClientSide = ProtocolIdxClientSide
                    InputRequest.ProtocolTypeClientSide = ProtocolTypeClientSide
                    InputRequest.FileSpecs = FileSpecs

                    BoardUtilities.SerializationHelper.SerializeToBinaryFile(InputRequest, BEng_DB.pathBASE & "\Dataset\LastDataRead.dat")

                Catch exc As Exception
                End Try
            End If

            ' Cluster preparation needs both the server-wide slave role and this database being a
            ' slave. AntiCamera tells the Finally to merge, KLSdeltaCubes is sized from MAPSnr0,
            ' and KLSdatareadingCubeIdxs gets a fresh set that the Finally sets back to Nothing.
            If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                If oStm.oDtb.iSlave Then
                    oStm.AntiCamera = True
                    oStm.KLSdeltaCubes = New WCF_ServiceObjectTypes.KLSdeltaCubesType(oStm.oDtb.MAPSnr0)
                    oStm.oDtb.KLSdatareadingCubeIdxs = New HashSet(Of Integer)
                End If
            End If

            Response = NetProcedure.FLWDataRead(oStm, Request, ProtocolIdxClientSide, ProtocolTypeClientSide, FileSpecs, OnErrorStop, LogFileDo, UseFilters)


        Finally
            ' The cluster cleanup sits in its own Try so that PreStreamOUT in the inner Finally
            ' still runs if merging or freeing sparsities throws.
            Try

                'BRIDGE CODE
                'Non viene lanciata l'eccezione perche' il return della function viene messa dentro la sessione, 
                'ma l'eccezione non c'e' perche' e' stata compensata dentro le scritture 


                If MyPreStream <> InnedModeEnum.NoValue AndAlso Not IsNothing(oStm) Then

                    ' AntiCamera is only set after PreStreamIN succeeded, so merging happens only
                    ' when this call collected deltas. Merge and reset of KLSdatareadingCubeIdxs
                    ' both run under SLK_KLS, so no other holder of that lock can run between
                    ' them.
                    If oStm.AntiCamera Then
                        'CLUSTER CODE
                        SyncLock oStm.oDtb.SLK_KLS
                            'CLUSTER VISIBLE
                            ClusterModule.KLMmergeDeltas(oStm.oDtb, BoardSharedStructures.KeyLightMonster.KLS_DLA, Nothing, Nothing, oStm.KLSdeltaCubes, Nothing)
                            oStm.oDtb.KLSdatareadingCubeIdxs = Nothing
                            'CLUSTER VISIBLE
                        End SyncLock
                        'CLUSTER CODE
                    End If

                    ' Sparsities are freed for every slave database, whether or not deltas were
                    ' merged.
                    If Not IsNothing(oStm.oDtb) AndAlso oStm.oDtb.iSlave Then
                        'CLUSTER
                        TypesSlave.KLS_FreeSparsities(oStm.oDtb)
                    End If

                End If

            Finally

                'PROCEDURE STOP LOGIC
                Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

            End Try

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Aligns one version of a cube through NetProcedure.FLWAlignCube. The session mode is
    ''' DATA_FLOW when concurrent cube alignment is enabled and READ_WRITE_SLOW when it is not.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_AlignCube(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, CubeName As String, CubeVersion As Short, BoosterLevel As BoardUtilities.RamBoosterLevel, UseFilters As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim MyDbMode As DbModeEnum


        Try

            MyDbMode = DbModeEnum.DATA_FLOW

            If TYPES_DB.DB10params.Concurrency.CubeAlignEnabled = False Then
                MyDbMode = DbModeEnum.READ_WRITE_SLOW
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, MyDbMode, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            ' The job flag stays True for the whole alignment and is cleared in the Finally before
            ' PreStreamOUT.
            oStm.SessionDTB.oJob.JOBrunning = True

            Response = NetProcedure.FLWAlignCube(oStm, Request, CubeName, CubeVersion, UseFilters)


        Finally

            oStm.SessionDTB.oJob.JOBrunning = False

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Runs a dataflow layout through NetProcedure.FLWDataFlow in the same shape as FLW_DataRead:
    ''' mode chosen from DataFlowEnabled, alignment pages reset, optional binary dump of the inputs,
    ''' slave delta collection, and a nested Finally that merges deltas before PreStreamOUT. It also
    ''' keeps the session's job flag True during the flow and can log the event afterwards.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_DataFlow(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, CliLay As BoardSharedStructures.CoreLayout, LoopOverAllSparsityMembers As Boolean, TryForceHBMPmode As Boolean, BackCompatible As Boolean) As ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyDbMode As DbModeEnum
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            MyDbMode = DbModeEnum.DATA_FLOW
            If TYPES_DB.DB10params.Concurrency.DataFlowEnabled = False Then
                MyDbMode = DbModeEnum.READ_WRITE_SLOW
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, MyDbMode, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            'DbMode DbMode.READ_ONLY non es applicable poiche nella secuenza dei deflussi c'e' anche l'output corrente

            'Pulizia pages prevista senz'altro
            oStm.SessionDTB.InitializeTenPagesToAlign(oStm.oDtb.MAPSnr0)

            ' Request and layout go to two separate files, LastDataFlowSel.dat and
            ' LastDataFlowQry.dat, each replacing the previous call's copy; write errors are
            ' ignored.
            If TYPES_DB.DB10params.SaveBinaryQueries AndAlso COMMON_GEN.IsMyComputer = False Then

                Try
                    BoardUtilities.SerializationHelper.SerializeToBinaryFile(Request, BEng_DB.pathBASE & "\Dataset\LastDataFlowSel.dat")
                    BoardUtilities.SerializationHelper.SerializeToBinaryFile(CliLay, BEng_DB.pathBASE & "\Dataset\LastDataFlowQry.dat")
                Catch exc As Exception
                End Try

            End If

            oStm.SessionDTB.oJob.JOBrunning = True

            ' Unlike FLW_DataRead, no KLSdatareadingCubeIdxs set is created here, and the Finally
            ' has none to reset.
            If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                If oStm.oDtb.iSlave Then
                    oStm.AntiCamera = True
                    oStm.KLSdeltaCubes = New WCF_ServiceObjectTypes.KLSdeltaCubesType(oStm.oDtb.MAPSnr0)
                End If
            End If

            Response = NetProcedure.FLWDataFlow(oStm, Request, CliLay, LoopOverAllSparsityMembers, TryForceHBMPmode, BackCompatible)

            ' Logging runs only after a successful flow, because an exception from FLWDataFlow
            ' skips straight to the Finally.
            If TYPES_DB.DB10params.DataFlowLogEvents Then
                NetInterface.CpsLogSet(Request, oStm, True)
            End If

        Finally

            Try

                'BRIDGE CODE
                'Non viene lanciata l'eccezione perche' il return della function viene messa dentro la sessione, 
                'ma l'eccezione non c'e' perche' e' stata compensata dentro le scritture 


                If MyPreStream <> InnedModeEnum.NoValue AndAlso Not IsNothing(oStm) Then

                    If oStm.AntiCamera Then
                        'CLUSTER CODE
                        SyncLock oStm.oDtb.SLK_KLS
                            'CLUSTER VISIBLE
                            ClusterModule.KLMmergeDeltas(oStm.oDtb, BoardSharedStructures.KeyLightMonster.KLS_DLA, Nothing, Nothing, oStm.KLSdeltaCubes, Nothing)
                            'CLUSTER VISIBLE
                        End SyncLock
                        'CLUSTER CODE
                    End If

                    If Not IsNothing(oStm.oDtb) AndAlso oStm.oDtb.iSlave Then
                        'CLUSTER
                        TypesSlave.KLS_FreeSparsities(oStm.oDtb)
                    End If

                    ' The job flag is reset only inside the guard, so when PreStreamIN failed it
                    ' is left as it was.
                    If Not IsNothing(oStm.SessionDTB) Then
                        oStm.SessionDTB.oJob.JOBrunning = False
                    End If
                End If


            Finally


                'PROCEDURE STOP LOGIC
                Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

            End Try

        End Try


        Return Response

    End Function

#End If


    ''' <summary>
    ''' Starts a crawler scan over a list of databases, either in this call or on a new thread.
    ''' BEng_DB.CRWscanning serves as a one-scan-at-a-time flag: a call while it is set throws
    ''' AlreadyScanningCRW. Building the crawler runs under SLK_AllDBs. The response carries the
    ''' crawler status as SetServerResponseCrawlerStatus reads it right after the scan has started
    ''' or, in synchronous mode, finished.
    ''' </summary>
    Public Shared Function FLW_CrawlerScan(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, DTBsListCRW As List(Of String), WaitForJoin As Boolean) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As New ActionResponse

        Try
            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, True, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)


            If BEng_DB.CRWscanning Then

                Throw New BoardServerException(BoardErrorCodes.AlreadyScanningCRW)

            Else


                ' IsMyComputer forces the synchronous path whatever the caller asked for.
                If IsMyComputer Then
                    WaitForJoin = True
                End If

                'OCCORRE BLOCCARE IL CRW DURANTE LO SCAN QUINDI VA PREVISA UNA COMPONENTE CHE 
                'PREDISPONGA UN CONTROLLO DI SEMAFORO BLOCCANDO IL VOCE DI CREAZIONE E ALTRE IN 
                'DURANZA DEL PROCESSO

                SyncLock SLK_AllDBs

                    Try

                        ' Set inside the lock before the crawler is built, so a failure anywhere
                        ' below still reaches the Finally, which clears it only in synchronous
                        ' mode.
                        BEng_DB.CRWscanning = True

                        ' A null or empty list means all databases: each top-level folder under
                        ' Database whose name ends in .hbmp is added by its name without
                        ' extension, so Database\Demo.hbmp contributes Demo. A folder whose name
                        ' cannot be parsed is skipped silently.
                        If IsNothing(DTBsListCRW) OrElse DTBsListCRW.Count = 0 Then

                            If IsNothing(DTBsListCRW) Then
                                DTBsListCRW = New List(Of String)
                            End If

                            For Each myDb As String In Directory.GetDirectories(BEng_DB.pathBASE & "\Database\", "*.hbmp", SearchOption.TopDirectoryOnly)
                                Try
                                    Dim DBname As String = Path.GetFileNameWithoutExtension(myDb)
                                    DTBsListCRW.Add(DBname)
                                Catch myexc As Exception
                                End Try
                            Next

                        End If

                        BEng_DB.CRW = New CRW_01.CrwType(DTBsListCRW)

                        If WaitForJoin Then
                            BEng_DB.CRW.Scan()
                        Else
                            ' In background mode the new thread runs Scan on the crawler just
                            ' stored in BEng_DB.CRW, and this method returns without waiting for
                            ' it.
                            Dim CRWscanTHREAD As New System.Threading.Thread(AddressOf BEng_DB.CRW.Scan)
                            CRWscanTHREAD.Start()
                            If WaitForJoin Then
                                CRWscanTHREAD.Join()
                            End If
                        End If

                        Z_Users.SetServerResponseCrawlerStatus(Response)

                        ' Returning from inside the Try still runs the Finally, leaves the
                        ' SyncLock and the outer Try, so PreStreamOUT happens before the caller
                        ' gets the response.
                        Return Response

                    Catch exc As BoardSharedStructures.BoardServerException

                        ' BoardServerExceptions pass through unchanged; any other exception is
                        ' replaced by one with the SetCrawlerScanStatus code, without its original
                        ' message.
                        Throw exc

                    Catch exc As System.Exception

                        Throw New BoardSharedStructures.BoardServerException(BoardErrorCodes.SetCrawlerScanStatus)

                    Finally

                        ' Only the synchronous path clears the flag here; after a background start
                        ' the flag is still set when this method returns, and this method does not
                        ' clear it later.
                        If WaitForJoin Then
                            BEng_DB.CRWscanning = False
                        End If

                    End Try

                End SyncLock

            End If


        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Esegue il backup di un database
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <param name="ProcedureName"></param>
    ''' <param name="ServerSideProcedureUserName"></param>
    ''' <param name="BkupFolderName">Il folder dove creare il Backup. In questo folder sara' creata una cartella con lo stesso nome del database comprensivo di estensione .hbmp (es.: test.hbmp). In questa cartella saranno copiate tutte le componenti fisiche del database. Se il BkupFolderName e' nullo o non viene specificato o il percorso non esiste, la sua valorizzazione verra' fatta automaticamente sotto il folder database di board ( es.: \\board\database\_Backup\nomedbs.hbmp) </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill>
    Public Shared Function FLW_DbBackup(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, BkupFolderName As String, BackupExpirationDays As Short) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        ' Created up front because a database that is not loaded still gets a finalized response,
        ' only without DD.
        Dim Response As New BoardSharedStructures.ActionResponse

        ' Copies the database folder to a backup folder and, when an expiration applies, deletes
        ' older timestamped backups of the same database. All paths are worked out before the
        ' session opens; the copy itself runs in an EXCLUSIVE session.
        Try
            Dim RQdbName As String = Request.DbName
            Dim DbFullPath As String = BEng_DB.pathBASE & "\Database\" & RQdbName & ".hbmp"

            ' A database that is not in DTBs is backed up as plain files: PreStreamIN is told so
            ' through DisconnectIT, pending changes are not saved, and neither a log entry nor DD
            ' is produced.
            Dim DisconnectIT As Boolean = Not BEng_DB.DTBs.ContainsKey(RQdbName)

            Dim DestDbName As String

            ' A nonzero expiration from either the argument or the server settings switches to
            ' timestamped folder names, so each backup gets its own folder named by the
            ' TimeStampFormat prefix followed by Demo.hbmp; with both zero the folder name is
            ' always Demo.hbmp.
            If BackupExpirationDays <> 0 OrElse ServerSettings.Default.BackupExpirationDays <> 0 Then
                DestDbName = DateTime.Now.ToString(TimeStampFormat) & RQdbName & ".hbmp"
            Else
                DestDbName = RQdbName & ".hbmp"
            End If

            Dim BackupRoot As String
            ' ParseFilePath is applied to the configured backup directory; an empty result counts
            ' as no directory configured.
            Dim GlobalLoadedBackupDir As String = BoardUtilities.Utils.ParseFilePath(ServerSettings.Default.BackupDirectory, Nothing)

            ' Three cases: no folder and no configured directory puts the backup under
            ' Database\_Backup; no folder but a configured directory uses that directory, creating
            ' it if needed; an explicit folder is created if needed and becomes the root. In every
            ' case BackupRoot is the parent searched later for expired backups, and BkupFolderName
            ' ends up as that root plus DestDbName.
            If String.IsNullOrEmpty(BkupFolderName) Then
                If String.IsNullOrEmpty(GlobalLoadedBackupDir) Then
                    BkupFolderName = BEng_DB.pathBASE & "\Database\_Backup\" & DestDbName
                    BackupRoot = BEng_DB.pathBASE & "\Database\_Backup"

                Else

                    If Not Directory.Exists(GlobalLoadedBackupDir) Then
                        Directory.CreateDirectory(GlobalLoadedBackupDir)
                    End If

                    BkupFolderName = Path.Combine(GlobalLoadedBackupDir, DestDbName)
                    BackupRoot = GlobalLoadedBackupDir

                End If
            Else
                If Not Directory.Exists(BkupFolderName) Then
                    Directory.CreateDirectory(BkupFolderName)
                End If

                BackupRoot = BkupFolderName

                BkupFolderName = Path.Combine(BkupFolderName, DestDbName)

            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, True, DisconnectIT, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            ' Pending changes of a loaded database are saved first, so the copied files include
            ' them.
            If Not DisconnectIT Then
                NetProcedure.FLWSavePendingChanges(oStm, Request, False)
            End If

            ' The existence check after MkFolder stops the backup with BackupDirectoryError before
            ' anything is copied if the folder still does not exist.
            Z_Users.MkFolder(BkupFolderName, True)
            If Not Directory.Exists(BkupFolderName) Then
                Throw New BoardServerException(BoardErrorCodes.BackupDirectoryError)
            End If


            ' A loaded database is copied through DirectoryCopyDB, which also receives the open
            ' oDtb; an unloaded one is copied as an ordinary directory.
            If Not DisconnectIT Then
                Z_Users.DirectoryCopyDB(oStm.oDtb, DbFullPath, BkupFolderName, True, True)
            Else
                Z_Users.DirectoryCopy(DbFullPath, BkupFolderName, True, True)
            End If

            If Not DisconnectIT Then
                BEng_Utils.DtbLogSet(oStm, "DB", "Backup", False, Trim(BkupFolderName), "", 0, 0, 0, 0, "", "")

                Response.ServerFilters = Nothing

                'PROVVISORIOOOO VA RISOLTO IL PROBLEMA DELLA SET DD O ALTRE PER REGOLAMENTARE IL SILVERLIGHT
                Response.DD = BEng_DB.DTBs(Request.DbName).NetDataDictionaryUser(oStm)
            End If

            ServerResponseFinalize(Response, oStm.oUsr)

            ' The argument wins when nonzero, otherwise the server setting is used, and either is
            ' taken as an absolute value. For example, an argument of -7 gives 7, and backups in
            ' BackupRoot created more than 7 days ago are deleted.
            If ServerSettings.Default.BackupExpirationDays <> 0 OrElse BackupExpirationDays <> 0 Then
                Dim BackupExpirationDaysNumber As Integer = Math.Abs(BackupExpirationDays)
                If BackupExpirationDaysNumber = 0 Then
                    BackupExpirationDaysNumber = Math.Abs(ServerSettings.Default.BackupExpirationDays)
                End If
                Dim BackupDirs() As String = IO.Directory.GetDirectories(BackupRoot)
                For Each bdir As String In BackupDirs
                    Dim bInfo As New IO.FileInfo(bdir)
                    ' Only folders whose names end in "@@" plus this database's name and .hbmp are
                    ' candidates, so untimestamped backups and backups of other databases are left
                    ' alone; the comparison is case-sensitive.
                    If bInfo.Name.EndsWith("@@" & RQdbName & ".hbmp") Then

                        ' Age is measured from the folder's creation time against the current time
                        ' minus the expiration days.
                        If bInfo.CreationTime < Date.Now.AddDays(BackupExpirationDaysNumber * -1) Then
                            IO.Directory.Delete(bdir, True)
                        End If

                    End If
                Next

            End If


        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Esegue il ripristino di un database
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <param name="ProcedureName"></param>
    ''' <param name="ServerSideProcedureUserName"></param>
    ''' <param name="BkupFolderName"> Il folder da cui prendere la copia del database. Il folder avra' lo stesso nome del database comprensivo 
    ''' di estensione .hbmp (es.: test.hbmp). Se il BkupFolderName e' nullo o non viene specificato o il percorso non esiste, la sua valorizzazione verra
    ''' ' fatta automaticamente sotto il folder database di board ( es.: \\board\database\_Backup\nomedbs.hbmp)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill>
    Public Shared Function FLW_DbRestore(ByVal Request As BoardSharedStructures.ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, BkupFolderName As String) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As New BoardSharedStructures.ActionResponse

        ' Replaces a database's folder with a backup copy and reopens it. The backup folder is
        ' resolved first, the database is unloaded if it is loaded, the copy runs in an EXCLUSIVE
        ' session, and only when the copy succeeds is the session reopened, logged and, on a
        ' fault-tolerant cluster master, brought up to date from the cluster history.
        Try

            Dim RQdbName As String = Request.DbName
            Dim currentDatabaseName As String
            ' A DbName containing "@@" is taken as a timestamped backup name: the
            ' TimeStampFormat-long prefix is cut off to get the real database name, and
            ' Request.DbName is overwritten with it so PreStreamIN opens the real database.
            ' RQdbName keeps the original, so DestDbName still names the timestamped backup
            ' folder.
            If Request.DbName.Contains("@@") Then
                currentDatabaseName = Request.DbName.Remove(0, TimeStampFormat.Length)
                Request.DbName = currentDatabaseName
            Else
                currentDatabaseName = Request.DbName
            End If
            Dim DbFullPath As String = BEng_DB.pathBASE & "\Database\" & currentDatabaseName & ".hbmp"

            Dim DestDbName As String = RQdbName & ".hbmp"


            ' True when the database is not loaded; then no unload is needed before the copy.
            Dim UnloadAndLoadIT As Boolean = Not BEng_DB.DTBs.ContainsKey(currentDatabaseName)

            ' Resolution: empty picks RQdbName.hbmp under Database\_Backup or under the configured
            ' directory; a value without ":\" is a backup name that gets .hbmp appended under the
            ' same root; a value with ":\" is a folder to which DestDbName is appended.
            If String.IsNullOrEmpty(BkupFolderName) Then
                If String.IsNullOrEmpty(ServerSettings.Default.BackupDirectory) Then
                    BkupFolderName = BEng_DB.pathBASE & "\Database\_Backup\" & DestDbName
                Else
                    BkupFolderName = Path.Combine(ServerSettings.Default.BackupDirectory, RQdbName & ".hbmp")
                End If
            Else
                'Check if is an identifier and not a path
                If Not BkupFolderName.Contains(":\") Then
                    If String.IsNullOrEmpty(ServerSettings.Default.BackupDirectory) Then
                        BkupFolderName = BEng_DB.pathBASE & "\Database\_Backup\" & BkupFolderName & ".hbmp"
                    Else
                        BkupFolderName = Path.Combine(ServerSettings.Default.BackupDirectory, BkupFolderName & ".hbmp")
                    End If
                Else
                    BkupFolderName = Path.Combine(BkupFolderName, DestDbName)
                End If
            End If
            ' If the resolved folder does not exist, the newest folder in its parent, by last
            ' write time, whose name ends in the database name plus .hbmp is used instead. No
            ' match makes First throw, and that, like a path with no parent, surfaces as
            ' BackupDirectoryError.
            If Not Directory.Exists(BkupFolderName) Then
                Try
                    Dim BackupDir As New DirectoryInfo(Path.GetDirectoryName(BkupFolderName))
                    Dim BackupDirs() As DirectoryInfo = BackupDir.GetDirectories("*" & currentDatabaseName & ".hbmp")
                    BkupFolderName = (From f As DirectoryInfo In BackupDirs Order By f.LastWriteTime Descending).First().FullName
                Catch ex2 As Exception
                    Throw New BoardSharedStructures.BoardServerException(BoardErrorCodes.BackupDirectoryError)
                End Try
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, True, UnloadAndLoadIT, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            ' A loaded database is unloaded before its files are overwritten.
            If Not UnloadAndLoadIT Then
                NetDatabase.DTBUnload(currentDatabaseName, True)
            End If


            'SE NON RIUSCE LA COPIA SI ANNULLA IL RIPIRSTINO INQUANTO PER SICUREZZA VIENE CONSERVATO IL DB
            If Z_Users.DirectoryCopy(BkupFolderName, DbFullPath, True, True) Then

                ' The session is pointed at the restored database and reopened read-only through
                ' BDB_SessionOpen_Reset before the log entry and the DD are produced from it.
                oStm.oUsr.oDtbCur = currentDatabaseName
                BEng_DB.BDB_SessionOpen_Reset(oStm, currentDatabaseName, True, DbModeEnum.READ_ONLY, False)

                BEng_Utils.DtbLogSet(oStm, "DB", "Restore", False, Trim(BkupFolderName), "", 0, 0, 0, 0, "", "")

                Response.ServerFilters = Nothing

                'PROVVISORIOOOO VA RISOLTO IL PROBLEMA DELLA SET DD O ALTRE PER REGO;ARE SILVERLIGHT
                Response.DD = BEng_DB.DTBs(currentDatabaseName).NetDataDictionaryUser(oStm)

                'DataMartName may Contains Only the Begin ANSI Data --> IsDataMart Check
                If CLST_VISIBLE_CommonTypes.IamMaster AndAlso CLST_VISIBLE_CommonTypes.MasterParams.FaultTolerance AndAlso CLST_VISIBLE_CommonTypes.MasterParams.DailyHistoryLenght > 0 AndAlso CLST_VISIBLE_CommonTypes.SlaveParams.ClusteredDBs.ContainsKey(currentDatabaseName) Then

                    ' On a fault-tolerant master with history, a one-entry request holding the
                    ' database's current KLMTodayNr and KLMDLCounter goes to
                    ' KLMClusteredDBsHistoryGet; if an entry for the database comes back, its
                    ' KLMdeltaCubes, KLMdeltaEnts and KLMdeltaJarrs are applied and the version
                    ' counters are set from its TodayNR and DLCounter.
                    Dim DataMartName As String = currentDatabaseName
                    Dim DbSrc = DTBs(DataMartName)
                    Dim TmpClusteredDBsHistory As New BoardUtilities.GenericSerializableHashtable(Of String, WCF_ServiceObjectTypes.ClusteredDBtype)
                    Dim ClusteredDBc = New ClusteredDBtype() With {.DataMartProfile = String.Empty, .TodayNr = DbSrc.KLMTodayNr, .DLCounter = DbSrc.KLMDLCounter}
                    TmpClusteredDBsHistory.Add(DataMartName, ClusteredDBc)

                    ' KLS_TmpClusteredDBsHistory is shared ClusterModule state; it is filled here
                    ' and set back to Nothing right after use.
                    ClusterModule.KLS_TmpClusteredDBsHistory = ClusterModule.KLMClusteredDBsHistoryGet(TmpClusteredDBsHistory)

                    If Not IsNothing(ClusterModule.KLS_TmpClusteredDBsHistory) AndAlso ClusterModule.KLS_TmpClusteredDBsHistory.ContainsKey(DataMartName) Then
                        ClusterModule.KLMsetCubesExpand(DbSrc, ClusterModule.KLS_TmpClusteredDBsHistory(DataMartName).KLMdeltaCubes)
                        ClusterModule.KLMupdateCubes(DbSrc, ClusterModule.KLS_TmpClusteredDBsHistory(DataMartName).KLMdeltaEnts, ClusterModule.KLS_TmpClusteredDBsHistory(DataMartName).KLMdeltaJarrs, ClusterModule.KLS_TmpClusteredDBsHistory(DataMartName).KLMdeltaCubes, True)
                        TypesMaster.KLMverSetToDTB(DbSrc, ClusterModule.KLS_TmpClusteredDBsHistory(DataMartName).TodayNR, ClusterModule.KLS_TmpClusteredDBsHistory(DataMartName).DLCounter)
                    End If
                    ClusterModule.KLS_TmpClusteredDBsHistory = Nothing

                End If

                ' Finalizing sits in the success branch, so a failed copy returns a bare
                ' ActionResponse with nothing set.
                ServerResponseFinalize(Response, oStm.oUsr)

            End If


        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    <SoftKill>
    Public Shared Function FLW_Federator(ByVal Request As BoardSharedStructures.ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, ConnectionName As String, CubeName As String, EntitiesDefsMerge As Boolean, EntitiesMembersMerge As Boolean, CubesDefsMerge As Boolean, ForcedBaseEntities As List(Of String), ForcedMeasures As List(Of String), CutOffMembers As Integer, IncludedDimensions As Dictionary(Of String, List(Of String)), IsBW As Boolean, UseMembersCount As Boolean, JoinHierarchies As Boolean, CodeDescWidth As Short, CodeDescIncrement As Short, RollUpHierarchies As Boolean, CheckConsistency As Boolean, MembersToSample As Integer) As BoardSharedStructures.ActionResponse


        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As New BoardSharedStructures.ActionResponse


        ' Imports definitions through SKE_Main.MdxSCHEMA, using the options gathered into an
        ' ASRparamsClass, in an EXCLUSIVE session, then returns the dictionary changes since the
        ' client's cache version. Any exception, including startup and license failures, is
        ' rethrown as a FederatorLoad error carrying the original message.
        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            ' Passes False as the last argument, unlike most license checks in this class.
            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, False)


            Dim UniqueAnteTag As String
            ' The tag depends on IsBW; its stored length is the tag length plus one, so ".[" gives
            ' 3 and ".&[" gives 4.
            If IsBW Then
                UniqueAnteTag = ".["
            Else
                UniqueAnteTag = ".&["
            End If

            oStm.oDtb.BUniqueAnteTag = UniqueAnteTag
            oStm.oDtb.BUniqueAnteTagLen = Len(oStm.oDtb.BUniqueAnteTag) + 1

            'RECORDHDR
            oStm.oDtb.BeXmlHDR.BUniqueAnteTag = UniqueAnteTag
            ' The header gets the same tag and is re-serialized before MdxSCHEMA runs.
            oStm.oDtb.BeDDheaderSerialize()

            Dim ASRparams As New ASRparamsClass
            With ASRparams

                .ConnectionName = ConnectionName
                .CubeName = CubeName
                .EntitiesDefsMerge = EntitiesDefsMerge
                .EntitiesMembersMerge = EntitiesMembersMerge
                .CubesDefsMerge = CubesDefsMerge

                ' Null lists are skipped; names are stored upper-cased.
                If Not IsNothing(ForcedBaseEntities) Then
                    For Each iSelection As String In ForcedBaseEntities
                        .ForcedBaseEntities.Add(iSelection.ToUpper)
                    Next
                End If

                If Not IsNothing(ForcedMeasures) Then
                    For Each iSelection As String In ForcedMeasures
                        .ForcedMeasures.Add(iSelection.ToUpper)
                    Next
                End If

                .CutOffMembers = CutOffMembers

                ' The caller's dictionary object itself is stored, not a copy.
                .IncludedDimensions = IncludedDimensions

                .IsBW = IsBW
                .UseMembersCount = UseMembersCount
                .JoinHierarchies = JoinHierarchies
                .CodeDescWidth = CodeDescWidth
                .CodeDescIncrement = CodeDescIncrement
                .RollUpHierarchies = RollUpHierarchies
                .CheckConsistency = CheckConsistency
                .MembersToSample = MembersToSample

            End With
            SKE_Main.MdxSCHEMA(oStm, ASRparams)


            Response.ServerFilters = Nothing

            Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)


            ServerResponseFinalize(Response, oStm.oUsr)

        Catch exc As Exception
            Throw New BoardSharedStructures.BoardServerException(exc.Message, BoardErrorCodes.FederatorLoad)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    Public Shared Function FLW_DataMartCreate(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, DataMartName As String, DataMartEntityIdx As Integer, DataMartUsersList As List(Of String), DataMartPath As String, FromYear As Short, ToYear As Short, DbReplace As Boolean, UseDatamartPath As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        ' Creates a data mart from the current database through NetProcedure.FLWdataMartCreate in
        ' a read-only session. When both years are positive, the request's selections for this
        ' database are first rewritten to a year range on entity index 6 and
        ' oStm.RequestForceAnswerSel is set.
        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            If FromYear > 0 AndAlso ToYear > 0 Then
                ' Any failure while building the year selection is swallowed, and the data mart is
                ' still created with whatever the request holds at that point.
                Try

                    Dim YearSelection As UserSelection

                    ' A missing selection list for this database is created; otherwise every
                    ' selection on an entity index of 10 or less is removed, so the year selection
                    ' on entity 6 stands in place of those.
                    If IsNothing(Request.ClientFilters.Selections(oStm.oDtb.DbNam)) Then
                        Request.ClientFilters.Selections(oStm.oDtb.DbNam) = New List(Of UserSelection)
                    Else
                        ' Removals are collected first and applied after the loop, because
                        ' removing from a list while For Each walks it would throw.
                        Dim SelectionsToRemove As New List(Of UserSelection)
                        For Each iSelection As UserSelection In Request.ClientFilters.Selections(oStm.oDtb.DbNam)
                            If iSelection.EntityIdx <= 10 Then
                                SelectionsToRemove.Add(iSelection)
                            End If
                        Next
                        For Each iSelection As UserSelection In SelectionsToRemove
                            Request.ClientFilters.Selections(oStm.oDtb.DbNam).Remove(iSelection)
                        Next
                    End If

                    YearSelection = New UserSelection(6, UserSelectionMode.Include)
                    ' The range is inclusive; each year is looked up by its code and added only
                    ' when found, so missing years are skipped. If ToYear is below FromYear the
                    ' loop does not run and an empty include selection is added.
                    For iYear As Integer = FromYear To ToYear
                        oStm.oDtb.ENT(6).BCodSeekIdx(oStm, iYear.ToString, 0)
                        If Not oStm.SessionDTB.oEnt(6).NoMatch Then
                            YearSelection.ElementsList.Add(New UserSelectionElement(oStm.SessionDTB.oEnt(6).Sidx))
                        End If
                    Next
                    Request.ClientFilters.Selections(oStm.oDtb.DbNam).Add(YearSelection)

                    oStm.RequestForceAnswerSel = True

                Catch exc As Exception
                End Try
            End If

            Response = NetProcedure.FLWdataMartCreate(oStm, Request, ProcedureName, ServerSideProcedureUserName, DataMartName, DataMartEntityIdx, DataMartUsersList, DataMartPath, FromYear, ToYear, DbReplace, UseDatamartPath)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Builds a selection with NetProcedure.GetRequestCutIronOnEntity and runs it through
    ''' FLWSelection in a read-only session. RunAsAdmin marks the user's selection job as admin and
    ''' names it by database name followed by ProcedureName, so database Demo with procedure P1
    ''' gives DemoP1; without it the name is emptied.
    ''' </summary>
    Public Shared Function FLW_SelectCutIronOnEntity(ByVal Request As ClientRequestWithFilters, RunAsAdmin As Boolean, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer, OnDescription As Boolean, Word As String, Distance As Integer, CrossSparsity As Boolean, KeepMode As Boolean) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Response As BoardSharedStructures.ActionResponse
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, False, False, False, False, Nothing)


            'SE DEFINITA COME ADMIN INIETTA UN SELTIME PER SISALVARE DURANTE L'ESECUZIONE
            'UTILIZZATO ANCHE DA MARTE PER MARCARE IL LEVEL NELLA PAGE COMML
            oStm.SessionDTB.oJob.JOBrunning = True

            oStm.oUsr.JOBselAsAdmin = RunAsAdmin
            If RunAsAdmin Then
                oStm.oUsr.JOBnameUnlimited = oStm.oDtb.DbNam & ProcedureName
            Else
                oStm.oUsr.JOBnameUnlimited = String.Empty
            End If


            NetProcedure.GetRequestCutIronOnEntity(oStm, Request, EntityIdx, OnDescription, Word, Distance, CrossSparsity, KeepMode)

            Response = NetProcedure.FLWSelection(oStm, Request)

            ' If the result has no list for this database, the request's list is put in its place,
            ' so the client gets back the list it sent.
            If IsNothing(Response.ClientFilters.Selections(oStm.oDtb.DbNam)) Then
                Response.ClientFilters.Selections(oStm.oDtb.DbNam) = Request.ClientFilters.Selections(oStm.oDtb.DbNam)
            End If

        Finally

            ' Job and admin flags are reset in the Finally; JOBnameUnlimited keeps the value set
            ' above.
            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.oUsr.JOBselAsAdmin = False

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try


        Return Response

    End Function

    ''' <summary>
    ''' Same shape as FLW_SelectCutIronOnEntity, with the selection built by GetRequestCutIronOnCube
    ''' from EntityIdx, CubeName, Word, Distance and KeepMode.
    ''' </summary>
    Public Shared Function FLW_SelectCutIronOnCube(ByVal Request As ClientRequestWithFilters, RunAsAdmin As Boolean, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer, CubeName As String, Word As String, Distance As Integer, KeepMode As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, False, False, False, False, Nothing)

            'SE DEFINITA COME ADMIN INIETTA UN SELTIME PER SISALVARE DURANTE L'ESECUZIONE
            'UTILIZZATO ANCHE DA MARTE PER MARCARE IL LEVEL NELLA PAGE COMML
            oStm.SessionDTB.oJob.JOBrunning = True

            oStm.oUsr.JOBselAsAdmin = RunAsAdmin
            If RunAsAdmin Then
                oStm.oUsr.JOBnameUnlimited = oStm.oDtb.DbNam & ProcedureName
            Else
                oStm.oUsr.JOBnameUnlimited = String.Empty
            End If

            NetProcedure.GetRequestCutIronOnCube(oStm, Request, EntityIdx, CubeName, Word, Distance, KeepMode)

            Response = NetProcedure.FLWSelection(oStm, Request)

            If IsNothing(Response.ClientFilters.Selections(oStm.oDtb.DbNam)) Then
                Response.ClientFilters.Selections(oStm.oDtb.DbNam) = Request.ClientFilters.Selections(oStm.oDtb.DbNam)
            End If


        Finally

            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.oUsr.JOBselAsAdmin = False

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Same shape again, with the selection built by GetRequestBasedOn from EntityIdx, CubeName and
    ''' KeepMode.
    ''' </summary>
    Public Shared Function FLW_SelectBasedOnCube(ByVal Request As ClientRequestWithFilters, RunAsAdmin As Boolean, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer, CubeName As String, KeepMode As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, False, False, False, False, Nothing)

            'SE DEFINITA COME ADMIN INIETTA UN SELTIME PER SISALVARE DURANTE L'ESECUZIONE
            'UTILIZZATO ANCHE DA MARTE PER MARCARE IL LEVEL NELLA PAGE COMML
            oStm.SessionDTB.oJob.JOBrunning = True

            oStm.oUsr.JOBselAsAdmin = RunAsAdmin
            If RunAsAdmin Then
                oStm.oUsr.JOBnameUnlimited = oStm.oDtb.DbNam & ProcedureName
            Else
                oStm.oUsr.JOBnameUnlimited = String.Empty
            End If

            NetProcedure.GetRequestBasedOn(oStm, Request, EntityIdx, CubeName, KeepMode)

            Response = NetProcedure.FLWSelection(oStm, Request)

            If IsNothing(Response.ClientFilters.Selections(oStm.oDtb.DbNam)) Then
                Response.ClientFilters.Selections(oStm.oDtb.DbNam) = Request.ClientFilters.Selections(oStm.oDtb.DbNam)
            End If


        Finally

            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.oUsr.JOBselAsAdmin = False

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Saves pending changes through NetProcedure.FLWSavePendingChanges in a READ_ONLY session;
    ''' SaveAllDBs is passed through unchanged.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_SavePendingChanges(ByVal Request As BoardSharedStructures.ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, SaveAllDBs As Boolean) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Response As BoardSharedStructures.ActionResponse
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)


            Response = NetProcedure.FLWSavePendingChanges(oStm, Request, SaveAllDBs)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Writes an entity to OutputFileName through NetProcedure.FLWExtractEntity in a read-only
    ''' session, with the final flag fixed to False.
    ''' </summary>
    Public Shared Function FLW_ExtractEntity(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer, OutputFileName As String, TabDelimited As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)


            Response = NetProcedure.FLWExtractEntity(oStm, Request, EntityIdx, OutputFileName, TabDelimited, False)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function
    ''' <summary>
    ''' Writes the tree of an entity through NetProcedure.FLWExtractTree in a read-only session;
    ''' FLW_AllTreesExtract reaches the same helper with a negative entity index.
    ''' </summary>
    Public Shared Function FLW_ExtractTree(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, EntityIdx As Integer, OutputFileName As String, TabDelimited As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)


            Response = NetProcedure.FLWExtractTree(oStm, Request, EntityIdx, OutputFileName, TabDelimited, False, False)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Extracts one cube version through FLWExtractCube with its AllCubeVersions flag fixed to
    ''' False; FLW_AllCubesExtract uses the same helper with an empty cube name and version 0.
    ''' </summary>
    Public Shared Function FLW_ExtractCube(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, CubeName As String, CubeVersion As Integer, OutputFileName As String, FloatingPoint As Boolean, TabDelimited As Boolean, VirtualDimsIdxList As List(Of Integer)) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Response = NetProcedure.FLWExtractCube(oStm, Request, CubeName, CubeVersion, False, OutputFileName, FloatingPoint, TabDelimited, False, False)


        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Extracts every tree by calling FLWExtractTree with a negative entity index instead of a real
    ''' one, -2 when ReplaceAllFiles is set and -1 otherwise, after a license check. Tab-delimited
    ''' output is forced on.
    ''' </summary>
    Public Shared Function FLW_AllTreesExtract(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, OutputFileName As String, ReplaceAllFiles As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            Dim EntityIdx As Integer

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            If ReplaceAllFiles Then
                EntityIdx = -2
            Else
                EntityIdx = -1
            End If

            Response = NetProcedure.FLWExtractTree(oStm, Request, EntityIdx, OutputFileName, True, False, False)


        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Reloads all trees through NetProcedure.FLWallTreesReload in a DD_RESETTABLE session after
    ''' the license check; the helper receives the database name and procedure names, not the
    ''' request.
    ''' </summary>
    Public Shared Function FLW_AllTreesReload(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, OutputFileName As String, EachClearedBefore As Boolean, DeleteASCIIfiles As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            Response = NetProcedure.FLWallTreesReload(oStm, Request.DbName, ProcedureName, ServerSideProcedureUserName, OutputFileName, EachClearedBefore, DeleteASCIIfiles)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Same as FLW_AllTreesReload for cubes, except that alignment pages are reset before the
    ''' license check and two extra False flags are passed to FLWallCubesReload.
    ''' </summary>
    Public Shared Function FLW_AllCubesReload(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, OutputFileName As String, EachClearedBefore As Boolean, DeleteASCIIfiles As Boolean) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)


            oStm.SessionDTB.InitializeTenPagesToAlign(oStm.oDtb.MAPSnr0)
            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)


            Response = NetProcedure.FLWallCubesReload(oStm, Request.DbName, ProcedureName, ServerSideProcedureUserName, OutputFileName, EachClearedBefore, DeleteASCIIfiles, False, False)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function

    ''' <summary>
    ''' Extracts all cubes by calling FLWExtractCube with an empty cube name and version 0, passing
    ''' AllCubeVersions on and forcing tab-delimited output, after a license check.
    ''' </summary>
    Public Shared Function FLW_AllCubesExtract(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, OutputFileName As String, FloatingPoint As Boolean, AllCubeVersions As Boolean) As BoardSharedStructures.ActionResponse


        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            Response = NetProcedure.FLWExtractCube(oStm, Request, String.Empty, 0, AllCubeVersions, OutputFileName, FloatingPoint, True, False, False)

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


#If Not LightVersion Then

    ' Valet blends and variation resets that run at once share one saved saving policy: the first
    ' to start keeps it and the last to end puts it back.
    Private Shared ReadOnly TmpValetLock As New Object
    ''' <summary>
    ''' Number of valet or variation-reset calls currently between their increment and decrement; it
    ''' is changed only under TmpValetLock.
    ''' </summary>
    Private Shared TmpValetUsers As Integer
    ''' <summary>
    ''' SavingPolicy as it was when the count went from 0 to 1, written back when the count returns
    ''' to 0.
    ''' </summary>
    Private Shared TmpValet As BoardUtilities.SavingPolicyEnum

    ''' <summary>
    ''' Blends a shared valet file into the database: filters are chosen, the file is prepared, its
    ''' parameters are detected and the result is blended, with SavingPolicy forced to DetachFacts
    ''' meanwhile. The session opens DD_RESETTABLE with empty user and procedure names. An empty
    ''' filter name with no default, or an unknown name, ends the call early and returns Nothing
    ''' after the Finally has restored the policy and closed the session.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_ValetDetectAndBlend(ByVal Request As BoardSharedStructures.ClientRequest, ShortFileNameWithExtension As String, ValetFilterName As String, CubesModeReplace As Boolean, Encoding As String) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            SyncLock TmpValetLock
                ' With two overlapping calls, the first saves the current policy and raises the
                ' count to 1; the second raises it to 2 without saving, since the live value is
                ' already DetachFacts; the first to end lowers it to 1 and leaves DetachFacts; the
                ' last lowers it to 0 and restores the saved policy.
                If TmpValetUsers = 0 Then TmpValet = ServerSettings.Default.SavingPolicy
                TmpValetUsers += 1
                ServerSettings.Default.SavingPolicy = BoardUtilities.SavingPolicyEnum.DetachFacts
            End SyncLock

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, False, False, False, "", "", False, Nothing, False, False, False, False, True, False, Nothing)


            ' A user without a security profile is not checked here; only a profile with
            ' AllowValet off is refused.
            If Not IsNothing(oStm.oUsr.SecProfile) Then

                If Not oStm.oUsr.SecProfile.AllowValet Then
                    Throw New BoardSecurityException(BoardErrorCodes.UserNotAuthorizedForValet)
                End If

            End If

            'ValetFilterName ends with .qry means that the procedure is in "eject" mode.
            'In that case, we don't apply any ValetFilterName.
            If String.IsNullOrEmpty(ValetFilterName) OrElse Not ValetFilterName.ToLower.EndsWith(".qry") Then
                If String.IsNullOrEmpty(ValetFilterName) Then
                    NetValetActions.ValetDtbFiltersLoad(oStm)

                    If Not IsNothing(oStm.oDtb.ValetFiltersDefault) Then
                        oStm.oUsr.UserValetFilters = oStm.oDtb.ValetFiltersDefault
                    Else
                        Exit Function
                    End If
                Else
                    ' The shared filter collection is loaded on first use; if it is still Nothing
                    ' or lacks the name afterwards, the call ends.
                    If IsNothing(NetValet.ValetFiltersSharedCollection) Then
                        NetValet.ValetFiltersCollectionLoad()
                    End If
                    If Not IsNothing(NetValet.ValetFiltersSharedCollection) AndAlso NetValet.ValetFiltersSharedCollection.ContainsKey(ValetFilterName) Then
                        oStm.oUsr.UserValetFilters = NetValet.ValetFiltersSharedCollection(ValetFilterName)
                    Else
                        Exit Function
                    End If

                    oStm.oUsr.UserValetFilters = NetValet.ValetFiltersSharedCollection(ValetFilterName)
                End If
            End If

            ' In eject mode the filters are whatever oStm.oUsr.UserValetFilters already held;
            ' their standard parameters drive the file preparation and are then copied onto the
            ' file's params.
            Dim VLTfile = NetValet.VLTManageSharedFile(oStm, ShortFileNameWithExtension, False, oStm.oUsr.UserValetFilters.ValetDtbStandardParams.FlatMode, oStm.oUsr.UserValetFilters.ValetDtbStandardParams.CodeDescMode, oStm.oUsr.UserValetFilters.ValetDtbStandardParams.BigData, Encoding)
            If IsNothing(VLTfile) Then
                Throw New BoardServerException(BoardErrorCodes.GeneralETLerror)
            End If

            VLTfile.Params.ValetDtbStandardParams = oStm.oUsr.UserValetFilters.ValetDtbStandardParams

            ' VLTfile.Params is then replaced by the parameters Detect left on the user's
            ' UserValet, and those are what the blend receives.
            NetValetActions.Detect(oStm, oStm.oUsr.UserValet)
            VLTfile.Params = oStm.oUsr.UserValet.Params
            oStm.SessionDTB.InitializeTenPagesToAlign(oStm.oDtb.MAPSnr0)

            ' A False result from the blend becomes GeneralETLerror; on success the response
            ' carries the dictionary changes since the client's cache version.
            If NetValet.VLTDtbBlend(oStm, VLTfile.Params, CubesModeReplace) = True Then
                Dim resp = New BoardSharedStructures.ActionResponse With {.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)}
                ServerResponseFinalize(resp, oStm.oUsr)
                Response = resp
            Else
                Throw New BoardServerException(BoardErrorCodes.GeneralETLerror)
            End If

        Finally

            SyncLock TmpValetLock
                TmpValetUsers -= 1
                If TmpValetUsers = 0 Then ServerSettings.Default.SavingPolicy = TmpValet
            End SyncLock

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Resets cube variations with SavingPolicy forced to DetachFacts through the same shared
    ''' counter as the valet blend. An empty CubeName resets through TimerVariances_ZeratorForced;
    ''' otherwise the version with ver = 1 of the cube whose name matches, ignoring case and
    ''' surrounding spaces, is reset with VarZerator. It always returns Nothing.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_VariationsReset(ByVal Request As ClientRequest, CubeName As String, ThisVarMode As VarianceModeEnum) As BoardSharedStructures.ActionResponse


        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            SyncLock TmpValetLock
                If TmpValetUsers = 0 Then TmpValet = ServerSettings.Default.SavingPolicy
                TmpValetUsers += 1
                ServerSettings.Default.SavingPolicy = BoardUtilities.SavingPolicyEnum.DetachFacts
            End SyncLock

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)


            If String.IsNullOrEmpty(CubeName) Then
                oStm.oDtb.TimerVariances_ZeratorForced(ThisVarMode)
                Exit Function
            Else
                ' Cube slots run from 1 to DDvNr. A matching cube with an empty tenVarianceList
                ' stops the search without resetting anything, and a name that matches no cube
                ' resets nothing.
                For IDc As Short = 1 To oStm.oDtb.DDvNr
                    If Trim(UCase(oStm.oDtb.DDv(IDc).nam)) = Trim(UCase(CubeName)) And oStm.oDtb.DDv(IDc).ver = 1 Then
                        With oStm.oDtb.DDv(IDc)

                            'Exit with legacy default (first var 0)
                            If .tenVarianceList.Count <= 0 Then
                                Exit For
                            End If

                            'Caso particolare senza parametri sempre associato al primo timer
                            If ThisVarMode = VarianceModeEnum.Variations_First Then
                                ' With Variations_First, VarZerator is called once per entry of
                                ' tenVarianceList with the same mode, so three timer variances
                                ' give three calls; any other mode calls it once.
                                For Each myTimerVariance In .tenVarianceList
                                    oStm.oDtb.DDv(IDc).BAR5TEN.VarZerator(ThisVarMode)
                                Next
                                Exit Function
                            End If

                            oStm.oDtb.DDv(IDc).BAR5TEN.VarZerator(ThisVarMode)
                            Exit Function

                        End With
                    End If
                Next
            End If

        Finally

            ' Runs on every Exit Function above as well, so the shared count stays balanced.
            SyncLock TmpValetLock
                TmpValetUsers -= 1
                If TmpValetUsers = 0 Then ServerSettings.Default.SavingPolicy = TmpValet
            End SyncLock

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Nothing

    End Function

#End If


    ''' <summary>
    ''' Runs a FastTrack configuration through SKE_FastTrack.FastTrackExec in an EXCLUSIVE session,
    ''' with a license check whose last argument is False. oStm.oLay is loaded first with
    ''' GetMyLayout for h_FLD_NR, so a layout is on oStm before the run starts.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_FastTrackEXEC(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, FTKparams As BoardSharedStructures.FastTrack.FastTrackConfiguration, FtkFileName As String) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, False)


            oStm.oLay = NetInterface.GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)

            Response = SKE_FastTrack.FastTrackExec(oStm, FTKparams, FtkFileName)


        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Plain selection: opens a read-only session with RunAsAdmin also passed to PreStreamIN, marks
    ''' the job as running and as admin when asked, and returns FLWSelection's response unchanged;
    ''' unlike the cut-iron forms, no selection list is copied back from the request.
    ''' </summary>
    Public Shared Function FLW_Selection(ByVal Request As ClientRequestWithFilters, RunAsAdmin As Boolean, ProcedureName As String, ServerSideProcedureUserName As String) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue


        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, RunAsAdmin, False, False, False, False, Nothing)


            'SE DEFINITA COME ADMIN INIETTA UN SELTIME PER SISALVARE DURANTE L'ESECUZIONE
            'UTILIZZATO ANCHE DA MARTE PER MARCARE IL LEVEL NELLA PAGE COMML
            oStm.SessionDTB.oJob.JOBrunning = True

            oStm.oUsr.JOBselAsAdmin = RunAsAdmin
            If RunAsAdmin Then
                oStm.oUsr.JOBnameUnlimited = oStm.oDtb.DbNam & ProcedureName
            Else
                oStm.oUsr.JOBnameUnlimited = String.Empty
            End If

            Response = NetProcedure.FLWSelection(oStm, Request)

        Finally


            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.oUsr.JOBselAsAdmin = False

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Takes or releases exclusive use of the database for the calling user. LockIt opens the
    ''' session EXCLUSIVE, otherwise READ_ONLY. Only when LK_ExclusiveUser is this very user object
    ''' does anything change: LockIt makes the exclusivity persistent, and not LockIt clears both
    ''' the user and the persistence.
    ''' </summary>
    <SoftKill> Public Shared Sub FLW_DbExclusive(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, LockIt As Boolean)

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            Dim MyDbMode As DbModeEnum
            If LockIt Then
                MyDbMode = DbModeEnum.EXCLUSIVE
            Else
                MyDbMode = DbModeEnum.READ_ONLY
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, MyDbMode, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            'This works only if the user is qlready the ExclusiveUser (and return to Share and Persistency=false if LockIt.isnot true; no error condition)
            If Not IsNothing(oStm.oDtb.LK_ExclusiveUser) AndAlso oStm.oDtb.LK_ExclusiveUser Is oStm.oUsr Then
                'Se al pre stream della funzfione e' stata attribuita l'esclusivita al db ecco che va mantenuta come da parametro
                If LockIt Then
                    oStm.oDtb.LK_ExclusivePersistency = True
                Else
                    oStm.oDtb.LK_ExclusiveUser = Nothing
                    oStm.oDtb.LK_ExclusivePersistency = False
                End If
            End If


            'Le altre casistiche vengono trattate a livello di preStream in due modi
            'Per le funzioni con allowSharedDb allora viene lanciata un'eccezione a causa della sola lettura (comportamento standard della PreStreamIN)
            'Per tutte le altre funzioni viene respinta senza lanciare un'eccezione, cosi come in realta sarebbe giusto che fosse

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

    End Sub


    <SoftKill>
    Public Shared Function FLW_DTBVerify(ByVal Request As ClientRequest, ProcedureName As String, ServerSideProcedureUserName As String, Optimize As Boolean) As BoardSharedStructures.DbVerifyActionResponse

        Dim Response As BoardSharedStructures.DbVerifyActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_WRITE_SLOW, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Response = New BoardSharedStructures.DbVerifyActionResponse With {.VerifyMessage = "Not Yet Implemented"}

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Returns a cube value for the request's selection, either from the JOB_02 data picker or from
    ''' NetProcedure.FLWGetCubeValue. The picker is used only when no version of the cube is
    ''' protected and the type of its first version is between 1 and 4; every other case goes to
    ''' FLWGetCubeValue. Both Returns sit inside the Try, so PreStreamOUT still runs.
    ''' </summary>
    Public Shared Function FLW_GetCubeValue(ByVal Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, CubeName As String) As Object

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            Dim AllVersionsUnprotected As Boolean = True
            Dim CubeIdx As Integer = Z_Common.GetCubeIdxFromName(oStm.oDtb, CubeName)
            Dim CubeType As Short = -1

            ' CubeType is fixed from the first version seen, and the loop stops at the first
            ' version with nonzero prot; versions with prot 0, 0 and 2 give AllVersionsUnprotected
            ' False.
            For Each CubeVersion As TYPES_DB.DDvType In oStm.oDtb.HDDv(CubeIdx)
                If CubeType = -1 Then
                    CubeType = CubeVersion.typ
                End If
                If CubeVersion.prot <> 0 Then
                    AllVersionsUnprotected = False
                    Exit For
                End If
            Next

            If AllVersionsUnprotected Then
                Select Case CubeType
                    Case 1 To 4
                        ' The picker gets an empty dimension map; oScr is initialized and
                        ' AnswerSel applied to the request first, so the picker reads the current
                        ' selection.
                        Dim PickerDims As New Dictionary(Of Short, Integer)
                        oStm.SessionDTB.oScr.Initialize()
                        SelectModule.AnswerSel(oStm, Request, Nothing, Nothing, True, 0)
                        Return JOB_02.JOB02DataPicker(oStm, CubeName, PickerDims, False)
                    Case Else
                        Return NetProcedure.FLWGetCubeValue(oStm, Request, CubeName)
                End Select
            Else
                Return NetProcedure.FLWGetCubeValue(oStm, Request, CubeName)
            End If

        Finally

            'PROCEDURE STOP LOGIC
            Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

        End Try

    End Function


    ''' <summary>
    ''' Runs a saved Nexel configuration as a write-back flow: the configuration file is read, its
    ''' selections and pages can replace the request's, the session is opened, and FLWNexelFlow runs
    ''' the configuration's layout with the same slave delta handling and nested Finally as
    ''' FLW_DataFlow.
    ''' </summary>
    <SoftKill>
    Public Shared Function FLW_NexelWriteBack(Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, ConfigurationName As String, UseConfigurationPages As Boolean, UseConfigurationSelections As Boolean) As BoardSharedStructures.ActionResponse

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue
        Dim Response As BoardSharedStructures.ActionResponse

        Dim MyCurrentLayout As CoreLayout
        Dim DtbAccesMode As DbModeEnum

        Try

            ' Read before the session opens, from the database's Nexel folder;
            ' DTBs(Request.DbName) needs the database already loaded, and any exception here
            ' reaches the Finally with MyPreStream still NoValue.
            Dim bnx_object = BoardSharedStructures.NexelConfiguration.LoadFromFile(BEng_DB.DTBs(Request.DbName).pathDTB & "\Nexel\" & ConfigurationName & ".nxl")
            MyCurrentLayout = bnx_object.CoreLayout

            If Not IsNothing(bnx_object.ClientFilters) Then
                If UseConfigurationSelections Then
                    Request.ClientFilters.Selections = bnx_object.ClientFilters.Selections
                End If
                If UseConfigurationPages Then
                    ' Configuration pages keep their structure but are emptied: each page for this
                    ' database loses its members and gets PagerNoAll False. The whole pages
                    ' dictionary then replaces the request's, including entries for other
                    ' databases.
                    If Not IsNothing(bnx_object.ClientFilters.Pages) AndAlso bnx_object.ClientFilters.Pages.ContainsKey(Request.DbName) AndAlso Not IsNothing(bnx_object.ClientFilters.Pages(Request.DbName)) Then
                        Dim pgs As List(Of UserSelection) = BoardUtilities.Cloner.Clone(bnx_object.ClientFilters.Pages(Request.DbName))
                        For Each up As UserSelection In pgs
                            up.ElementsList.Clear()
                            up.PagerNoAll = False
                        Next
                        bnx_object.ClientFilters.Pages(Request.DbName) = pgs
                    End If
                    Request.ClientFilters.Pages = bnx_object.ClientFilters.Pages
                End If
            End If


            DtbAccesMode = DbModeEnum.DATA_FLOW

            If TYPES_DB.DB10params.Concurrency.DataFlowEnabled = False Then
                DtbAccesMode = DbModeEnum.READ_WRITE_SLOW
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DtbAccesMode, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, False, True, False, False, False, Nothing)

            ' The layout title is swapped for ConfigurationName only while the dump is written and
            ' put back in the Finally, so the run keeps the layout's own title. Unlike the other
            ' dumps, write errors are not caught here and end the call.
            If TYPES_DB.DB10params.SaveBinaryQueries AndAlso COMMON_GEN.IsMyComputer = False AndAlso Not IsNothing(MyCurrentLayout) Then
                Dim cnftitle = MyCurrentLayout.Title
                Try
                    BoardUtilities.SerializationHelper.SerializeToBinaryFile(Request, BEng_DB.pathBASE & "\Dataset\LastNexelFlowSel.dat")
                    MyCurrentLayout.Title = ConfigurationName
                    BoardUtilities.SerializationHelper.SerializeToBinaryFile(MyCurrentLayout, BEng_DB.pathBASE & "\Dataset\LastNexelFlowQry.dat")
                Finally
                    MyCurrentLayout.Title = cnftitle
                End Try
            End If

            oStm.SessionDTB.oJob.JOBrunning = True

            If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                If oStm.oDtb.iSlave Then
                    oStm.AntiCamera = True
                    oStm.KLSdeltaCubes = New WCF_ServiceObjectTypes.KLSdeltaCubesType(oStm.oDtb.MAPSnr0)
                End If
            End If

            Response = NetProcedure.FLWNexelFlow(oStm, Request, MyCurrentLayout, UseConfigurationPages)

            If TYPES_DB.DB10params.DataFlowLogEvents Then
                NetInterface.CpsLogSet(Request, oStm, True)
            End If

        Finally

            Try

                'BRIDGE CODE
                'Non viene lanciata l'eccezione perche' il print di tutti output e' in una sessione di lavoro, ma senza eccezione poiche' compensata con scritture sul SQL

                If MyPreStream <> InnedModeEnum.NoValue AndAlso Not IsNothing(oStm) Then

                    If oStm.AntiCamera Then
                        'CLUSTER CODE
                        SyncLock oStm.oDtb.SLK_KLS
                            'CLUSTER VISIBLE
                            ClusterModule.KLMmergeDeltas(oStm.oDtb, BoardSharedStructures.KeyLightMonster.KLS_DLA, Nothing, Nothing, oStm.KLSdeltaCubes, Nothing)
                            'CLUSTER VISIBLE
                        End SyncLock
                        'CLUSTER CODE
                    End If

                    If Not IsNothing(oStm.oDtb) AndAlso oStm.oDtb.iSlave Then
                        'CLUSTER
                        TypesSlave.KLS_FreeSparsities(oStm.oDtb)
                    End If

                    If Not IsNothing(oStm.SessionDTB) Then
                        oStm.SessionDTB.oJob.JOBrunning = False
                    End If
                End If

            Finally

                'PROCEDURE STOP LOGIC
                Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

            End Try

        End Try

        Return Response

    End Function


    ''' <summary>
    ''' Loads a predictive scenario from the database's Beam\Predictive folder and runs it with
    ''' FLW_BeamPredictiveRun. A missing file, an unloaded database or any exception from loading or
    ''' running gives an empty ActionResponse instead of an error.
    ''' </summary>
    Public Shared Function FLW_BeamPredictiveRunByScenarioName(Request As ClientRequestWithFilters, UseScenarioFilters As Boolean, BeamScenarioName As String, BeamForecastOnly As Boolean, ProcedureName As String, ServerSideProcedureUserName As String) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Try
            Dim scenarioFile As String = BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive\" & BeamScenarioName & ".beam"
            If Not Z_Users.FileExists(scenarioFile) Then
                Return New ActionResponse
            End If
            Dim scenario As BeamScenarioModel = BeamScenarioModel.LoadFromFile(scenarioFile)
            Response = FLW_BeamPredictiveRun(Request, UseScenarioFilters, scenario, BeamForecastOnly, ProcedureName, ServerSideProcedureUserName)
        Catch ex As Exception
            Return New ActionResponse
        End Try
        Return Response

    End Function

    ''' <summary>
    ''' Runs a predictive scenario through NetBeam.ExecLayoutToBeam in a DD_RESETTABLE session after
    ''' the license check. When UseScenarioFilters is set, the request's filters are replaced by the
    ''' scenario's before PreStreamIN, so the session opens with them.
    ''' </summary>
    Public Shared Function FLW_BeamPredictiveRun(Request As ClientRequestWithFilters, UseScenarioFilters As Boolean, BeamScenario As BeamScenarioModel, BeamForecastOnly As Boolean, ProcedureName As String, ServerSideProcedureUserName As String) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            If UseScenarioFilters Then
                Request.ClientFilters = BeamScenario.ClientFilters
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, True, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            ' BeamRunning is cleared in the Finally together with the job flag, guarded for a
            ' session that never opened.
            oStm.BeamRunning = True
            Response = NetBeam.ExecLayoutToBeam(oStm, Request, BeamScenario, BeamForecastOnly)

        Finally

            Try
                If Not IsNothing(oStm) AndAlso Not IsNothing(oStm.SessionDTB) Then
                    oStm.BeamRunning = False
                    oStm.SessionDTB.oJob.JOBrunning = False
                End If

            Finally

                'PROCEDURE STOP LOGIC
                Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

            End Try

        End Try


        Return Response

    End Function

    ''' <summary>
    ''' Clustering counterpart of FLW_BeamPredictiveRunByScenarioName, reading a .clst file from
    ''' Beam\Clustering; failures likewise become an empty ActionResponse.
    ''' </summary>
    Public Shared Function FLW_BeamClusteringRunByClusteringName(Request As ClientRequestWithFilters, UseClusteringFilters As Boolean, BeamClusteringName As String, ProcedureName As String, ServerSideProcedureUserName As String) As BoardSharedStructures.ActionResponse

        Try
            Dim ClusteringFile As String = BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Clustering\" & BeamClusteringName & ".clst"
            If Not Z_Users.FileExists(ClusteringFile) Then
                Return New ActionResponse
            End If
            Dim Clustering As BeamClusteringModel = BeamClusteringModel.LoadFromFile(ClusteringFile)
            Return FLW_BeamClusteringRun(Request, UseClusteringFilters, Clustering, ProcedureName, ServerSideProcedureUserName)
        Catch ex As Exception
            Return New ActionResponse
        End Try

    End Function

    ''' <summary>
    ''' Clustering counterpart of FLW_BeamPredictiveRun, delegating to NetBeam.ExecLayoutToCluster
    ''' with the same filter replacement, flags and cleanup.
    ''' </summary>
    Public Shared Function FLW_BeamClusteringRun(Request As ClientRequestWithFilters, UseClusteringFilters As Boolean, BeamClustering As BeamClusteringModel, ProcedureName As String, ServerSideProcedureUserName As String) As BoardSharedStructures.ActionResponse

        Dim Response As BoardSharedStructures.ActionResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim MyPreStream As InnedModeEnum = InnedModeEnum.NoValue

        Try

            If UseClusteringFilters Then
                Request.ClientFilters = BeamClustering.ClientFilters
            End If

            'PROCEDURE STARTUP LOGIC
            MyPreStream = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.DD_RESETTABLE, True, False, False, ServerSideProcedureUserName, ProcedureName, False, Nothing, False, True, True, False, False, False, Nothing)

            Z_Users.LicenseLevelCheck(oStm.oUsr, BoardSharedStructures.Security.LicenseType.NewDbTool, True)

            oStm.BeamRunning = True
            Response = NetBeam.ExecLayoutToCluster(oStm, Request, BeamClustering)

        Finally

            Try
                If Not IsNothing(oStm) AndAlso Not IsNothing(oStm.SessionDTB) Then
                    oStm.BeamRunning = False
                    oStm.SessionDTB.oJob.JOBrunning = False
                End If

            Finally

                'PROCEDURE STOP LOGIC
                Z_Users.PreStreamOUT(Request, oStm, MyPreStream)

            End Try

        End Try

        Return Response

    End Function


End Class
