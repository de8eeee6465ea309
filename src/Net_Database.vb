' Exposes the server-side entry points for database administration. Most methods follow the same
' cycle: open a session with Z_Users.PreStreamIN in a chosen DbModeEnum, run LicenseLevelCheck,
' hand the work to NetDatabase, NetTransport, NetSecurity or BEng_DB, and return BEng_DB.BDB_GetDD
' so the client receives the refreshed data dictionary. Z_Users.PreStreamOUT in a Finally block
' closes that session. A lighter variant calls PreStreamIN(oUsr) and acts only when it returns
' Authorized. File-based features (Beam scenarios and clusterings, Nexel configurations) build
' their paths under the database's pathDTB through CombineInFolder. Shared state lives in
' BEng_DB.DTBs, TYPES_DB.DB10params, ServerSettings and the timing counters that DTB_Log reports
' and resets.
Imports System.IO
Imports BoardUtilities
Imports BoardSharedStructures
Imports BoardSharedStructures.Security
Imports BoardSharedStructures.DBManagement
Imports BoardSharedStructures.BusinessLogic
Imports BoardSharedStructures.MemoryManagement
Imports BEng.BEng_LOD
Imports BEng.Z_Test
Imports BEng.COMMON_GEN
Imports BEng.COMMON_DB
Imports BEng.COMMON_TYPES_NET
Imports BEng.BEng_Utils
Imports BEng.BEng_DB
Imports BEng.BEng_Security
Imports BEng.BEng_DD
Imports BEng.BETypes
Imports BEng.Z_Users
Imports FarPoint.Win.Spread
Imports FarPoint.Win.XPTable
Imports BoardTime = BoardSharedStructures.DBManagement.DBManager_TimeProperties

''' <summary>
''' Has only Shared members and no fields of its own, so every call depends on the session that
''' PreStreamIN builds in oStm or oUsr and on module-level state such as BEng_DB.DTBs.
''' NotInheritable stops it from being subclassed.
''' </summary>
Public NotInheritable Class Net_Database
    ''' <summary>
    ''' Loads a DataBase from the client
    ''' </summary>
    ''' <param name="DbFile"></param>
    ''' <remarks></remarks>
    <BoardMasterIgnoreMethod()> Public Shared Sub TRP_DbImageSet(ByVal DbFile As DatabaseFileInfo)
        ' Receives a database image uploaded by the client. The request starts as
        ' ClientRequest.EmptyRequest and carries nothing from a client session except the password
        ' from the file's credentials. When GetCredentials returns Nothing, Request.Password keeps
        ' the empty request's default.
        Dim Request As ClientRequest = ClientRequest.EmptyRequest
        Dim Credentials As Credentials = DbFile.GetCredentials
        If Not IsNothing(Credentials) Then Request.Password = Credentials.Password


        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try

            ' IsTransporter is set to False here and again in the Finally block, so the flag is
            ' False on every exit path, including one where PreStreamIN or the license check
            ' throws.
            COMMON_GEN.IsTransporter = False

            'Controlla la password 
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, True, False, False, Nothing)
            ' The third argument is True here and in TRP_DbImageGet, and False in the other
            ' methods of this class. The license type is the value 0 cast to Security.LicenseType.
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), True)


            'If the Password Authorize Action
            'Load the DataBase using the DataBase File object
            NetTransport.TRPDbImageSet(oStm, DbFile)

        Finally
            ' Sits in Finally so the session is released even when an earlier step throws. If
            ' PreStreamIN itself failed, Result is still InnedModeEnum.NoValue when it reaches
            ' PreStreamOUT.
            Z_Users.PreStreamOUT(Request, oStm, Result)

            COMMON_GEN.IsTransporter = False

        End Try
    End Sub

    ''' <summary>
    ''' Returns the transport log text of the database named in Request, or String.Empty when no log
    ''' file exists. Unlike the other transport calls, it takes a real client request and passes
    ''' True as PreStreamIN's fifth argument.
    ''' </summary>
    Public Shared Function TRP_DbImageSetGetResult(Request As ClientRequest) As String
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Dim DebugOutput As String = String.Empty

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, True, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            ' The folder is made by concatenation and the last two parts are joined by
            ' Path.Combine. With pathBASE "D:\B" and DbName "Sales" the result is
            ' "D:\B\Database\Sales.hbmp\Common\DbTransport.log".
            Dim FileName As String = IO.Path.Combine(BEng_DB.pathBASE & "\Database\" + Request.DbName + ".hbmp", "Common", "DbTransport.log")

            ' When the file is missing, DebugOutput keeps its String.Empty start value, and that
            ' value is returned after PreStreamOUT.
            If Not String.IsNullOrEmpty(FileName) AndAlso Z_Users.FileExists(FileName) Then
                DebugOutput = NetTransport.DbTransportLogGet(FileName)
            End If

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

        Return DebugOutput
    End Function

    ''' <summary>
    ''' Serves a database image to the client, using the same password-only EmptyRequest as
    ''' TRP_DbImageSet. Any exception from TRPDbImageGet passes through to the caller once the
    ''' Finally block has run PreStreamOUT.
    ''' </summary>
    <BoardMasterIgnoreMethod()> Public Shared Function TRP_DbImageGet(ByVal DBRequest As DatabaseFileRequest) As DatabaseFileInfo
        Dim Request As ClientRequest = ClientRequest.EmptyRequest
        Dim Credentials As Credentials = DBRequest.GetCredentials
        If Not IsNothing(Credentials) Then Request.Password = Credentials.Password

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Dim DbFile As DatabaseFileInfo

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, True, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), True)

            ' Only DBRequest is passed on; the exclusive session opened above serves to
            ' authenticate and lock, and is not handed to TRPDbImageGet.
            DbFile = NetTransport.TRPDbImageGet(DBRequest)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

        Return DbFile
    End Function


    ''' <summary>
    ''' A direct pass-through: no PreStreamIN, license check or PreStreamOUT runs around the
    ''' NetTransport lookup.
    ''' </summary>
    <BoardMasterIgnoreMethod()> Public Shared Function TRP_GetDB(ByVal DbName As String) As COMMON_TYPES_D.oDtbType
        Return NetTransport.TransporterGetDB(DbName)
    End Function


    ''' <summary>
    ''' Used in Transporter.
    ''' Another methods provides the DB name
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function TRP_GetDbListOfFiles(Request As ClientRequest) As GenericSerializableHashtable(Of String, BoardUtilities.TypedPair(Of Integer, Date))
        ' Uses only Request.DbName and opens no session. The result maps each file name to a pair
        ' of an Integer and a Date, as built by NetTransport.
        Return NetTransport.TRPGetDbListOfFiles(Request.DbName)
    End Function

    ''' <summary>
    ''' Returns a text containing the list of actions undertaken by the Routine
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <param name="ActionOnEntitities"></param>
    ''' <param name="ActionOnNumericCubes"></param>
    ''' <param name="ActionOnTextCubes"></param>
    ''' <returns>A text containing the list of actions undertaken by the Routine</returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_RandomizerText(Request As ClientRequest, ByVal ActionOnEntitities As String, ByVal ActionOnNumericCubes As String, ByVal ActionOnTextCubes As String) As List(Of String)
        ' Returns the randomizer's list of planned actions as text lines without applying them;
        ' DTB_RandomizerExec applies the actions. The three action strings reach
        ' NetDatabase.RandomizerText unchanged, together with the session's database.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            ' The value is assigned to the function name, so an exception here leaves nothing to
            ' return and propagates after PreStreamOUT.
            DTB_RandomizerText = NetDatabase.RandomizerText(oStm.oDtb, ActionOnEntitities, ActionOnNumericCubes, ActionOnTextCubes)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Applies the Randomizer to the DB
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <param name="Actions">The Actions to be undertaken in the DB</param>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_RandomizerExec(Request As ClientRequest, ByVal Actions As String, ByVal ActionsNR As Integer) As ServerResponse
        ' Applies randomizer actions under an EXCLUSIVE session and then returns the refreshed
        ' data dictionary, so the client sees the changed database at once.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            ' Receives the whole session, not only oStm.oDtb as RandomizerText does, together with
            ' the action text and the count in ActionsNR.
            NetDatabase.RandomizerExec(oStm, Actions, ActionsNR)

            Return BEng_DB.BDB_GetDD(oStm, Request)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Executes Dimensions Saturation
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <param name="Multiplier">An arbitrary float positive parameter</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_MaxItemNrMaximize(Request As ClientRequest, Multiplier As Single) As ServerResponse
        ' Runs Mx_Dyn.MxDynGo over the database under an EXCLUSIVE session with a bounded
        ' multiplier, then returns the refreshed data dictionary.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            ' Out-of-range multipliers are replaced, not rejected. 0.5 becomes 1.2F, 1000 is kept,
            ' and 1000.5 becomes 1.2F.
            If Multiplier < 1 OrElse Multiplier > 1000 Then Multiplier = 1.2F
            Mx_Dyn.MxDynGo(oStm, Multiplier, Nothing, True, True, Nothing)

            Return BEng_DB.BDB_GetDD(oStm, Request)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Saves a FastTrack configuration under ProtocolName. Which path runs depends on whether the
    ''' database has a security file. With one, a full READ_WRITE_FAST session is opened and closed.
    ''' Without one, only the lightweight user check runs, and the save is skipped without error
    ''' when the user is not Authorized.
    ''' </summary>
    <SoftKill()>
    Public Shared Sub FTK_FastTrackSave(Request As ClientRequest, ByVal FTKparams As FastTrack.FastTrackConfiguration, ByVal ProtocolName As String)
        Dim oStm As COMMON_TYPES_NET.oStmType

        If BEng_Security.DtbHasSecurityFile(Request.DbName) Then
            Dim Result As InnedModeEnum = InnedModeEnum.NoValue
            Try
                ' Result is not compared with Authorized before the save runs; this branch relies
                ' on PreStreamIN and LicenseLevelCheck to stop the call by throwing.
                Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_WRITE_FAST, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
                LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
                NetDatabase.DTBFastTrackSave(ProtocolName, FTKparams)
            Finally
                Z_Users.PreStreamOUT(Request, oStm, Result)
            End Try
        Else
            Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
            ' This overload receives only oUsr and no Request, and no PreStreamOUT follows it, so
            ' this branch holds no session to release.
            If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
                LicenseLevelCheck(oUsr, CType(0, Security.LicenseType), False)
                NetDatabase.DTBFastTrackSave(ProtocolName, FTKparams)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing when the user is not Authorized, because the function name is never assigned
    ''' on that path.
    ''' </summary>
    Public Shared Function FTK_FastTrackLoad(Request As ClientRequest, ByVal ProtocolName As String) As FastTrack.FastTrackConfiguration
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oUsr, CType(0, Security.LicenseType), False)
            FTK_FastTrackLoad = NetDatabase.DTBFastTrackLoad(ProtocolName)
        End If
    End Function
    ''' <summary>
    ''' Returns the names of the stored FastTrack protocols, or Nothing when the user is not
    ''' Authorized. The Request parameter is not read.
    ''' </summary>
    Public Shared Function FTK_FastTrackLoadProtocols(Request As ClientRequest) As List(Of String)
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oUsr, CType(0, Security.LicenseType), False)
            FTK_FastTrackLoadProtocols = NetDatabase.DTBFastTrackLoadProtocols()
        End If
    End Function
    ''' <summary>
    ''' Returns the Boolean from DTBFastTrackRemove, or False, the Boolean default, when the user is
    ''' not Authorized.
    ''' </summary>
    Public Shared Function FTK_FastTrackRemove(Request As ClientRequest, ByVal ProtocolName As String) As Boolean
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oUsr, CType(0, Security.LicenseType), False)
            FTK_FastTrackRemove = NetDatabase.DTBFastTrackRemove(ProtocolName)
        End If
    End Function

    ''' <summary>
    ''' Loads every Beam predictive scenario stored under pathDTB\Beam\Predictive. Any exception,
    ''' including one from the BEng_DB.DTBs lookup by name, is caught and the method returns
    ''' Nothing, as it also does for a user who is not Authorized.
    ''' </summary>
    Public Shared Function BEAM_PredictiveScenariosLoad(Request As ClientRequest) As List(Of BeamScenarioModel)
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                BEAM_PredictiveScenariosLoad = BeamScenarioModel.LoadBeams(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive")
            Catch ex As Exception

            End Try
        End If
    End Function
    ''' <summary>
    ''' Writes a Beam scenario to "&lt;ScenarioName&gt;.beam" in the Predictive folder, creating the
    ''' folders if needed. With a security file, the work runs inside a READ_WRITE_FAST session and
    ''' its errors propagate. Without one, errors are caught and dropped.
    ''' </summary>
    <SoftKill()>
    Public Shared Sub BEAM_PredictiveScenarioSave(Request As ClientRequest, ByVal BeamScenario As BeamScenarioModel, ByVal ScenarioName As String)
        ' Built before any authorization, outside every Try. A name that resolves outside the
        ' Predictive folder, such as "..\x", makes CombineInFolder throw ArgumentException
        ' straight to the caller.
        Dim FileNameBeamFullPath As String = CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive\", ScenarioName + ".beam")
        If BEng_Security.DtbHasSecurityFile(Request.DbName) Then
            Dim Result As InnedModeEnum = InnedModeEnum.NoValue
            Dim oStm As COMMON_TYPES_NET.oStmType
            Try
                Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_WRITE_FAST, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
                ' The parent Beam folder is created before Predictive, so each MkFolder call
                ' targets a folder whose parent exists.
                Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam", False)
                Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive", False)
                BeamScenario.SaveToFile(FileNameBeamFullPath)
            Finally
                Z_Users.PreStreamOUT(Request, oStm, Result)
            End Try
        Else
            ' The lightweight branch mirrors the secured one but holds no session, and any failure
            ' while making folders or saving is swallowed.
            Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
            If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
                Try
                    Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam", False)
                    Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive", False)
                    BeamScenario.SaveToFile(FileNameBeamFullPath)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Deletes every companion file of a scenario and returns True when no step threw. It returns
    ''' False when the user is not Authorized or any step throws; deletions done before the failure
    ''' stay done.
    ''' </summary>
    <SoftKill()>
    Public Shared Function BEAM_PredictiveScenarioRemove(Request As ClientRequest, ByVal ScenarioName As String) As Boolean
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                ' The name is checked without an extension, and each extension is appended
                ' afterwards. "Q1" yields "...\Predictive\Q1", then "Q1.beam", "Q1.xml" and
                ' "Q1.xls".
                Dim FileName As String = CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive\", ScenarioName)
                Z_Users.FileKill(FileName + ".beam")
                Z_Users.FileKill(FileName + ".xml") ' Needed for backward compatibility
                ' The results file goes through BoardAsyncLogger rather than FileKill, because the
                ' logger decides the real file name for "<name>.results"; the rename methods ask
                ' it through DetermineFileName.
                BoardUtilities.BoardAsyncLogger.KillLogFile(FileName + ".results", False)
                Z_Users.FileKill(FileName + ".xls")
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Renames the scenario's .beam, .xml, .results and .xls files from the old name to the new
    ''' one. Each file moves only if it exists, so a scenario with only a .beam file still renames.
    ''' </summary>
    <SoftKill()>
    Public Shared Function BEAM_PredictiveScenarioRename(Request As ClientRequest, ByVal ScenarioNameOLD As String, ByVal ScenarioNameNEW As String) As Boolean
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                Dim FileNameOLD As String = CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive\", ScenarioNameOLD)
                Dim FileNameNEW As String = CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive\", ScenarioNameNEW)
                ' File.Move throws when the destination already exists. The Catch then returns
                ' False, and moves already done are not undone.
                If Z_Users.FileExists(FileNameOLD + ".beam") Then
                    System.IO.File.Move(FileNameOLD + ".beam", FileNameNEW + ".beam")
                End If
                If Z_Users.FileExists(FileNameOLD + ".xml") Then
                    System.IO.File.Move(FileNameOLD + ".xml", FileNameNEW + ".xml")
                End If
                ' Both sides are mapped through DetermineFileName, so the results file keeps
                ' whatever naming BoardAsyncLogger applies to its logs.
                If Z_Users.FileExists(BoardUtilities.BoardAsyncLogger.DetermineFileName(FileNameOLD + ".results", False)) Then
                    System.IO.File.Move(BoardUtilities.BoardAsyncLogger.DetermineFileName(FileNameOLD + ".results", False), BoardUtilities.BoardAsyncLogger.DetermineFileName(FileNameNEW + ".results", False))
                End If
                If Z_Users.FileExists(FileNameOLD + ".xls") Then
                    System.IO.File.Move(FileNameOLD + ".xls", FileNameNEW + ".xls")
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the results log text for a scenario. It returns String.Empty when reading throws,
    ''' and Nothing, the String default, when the user is not Authorized.
    ''' </summary>
    Public Shared Function BEAM_PredictiveScenariosLoadResults(Request As ClientRequest, ByVal ScenarioName As String) As String
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                Return BoardUtilities.BoardAsyncLogger.GetLogText(CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Predictive\", ScenarioName + ".results"))
            Catch ex As Exception
                Return String.Empty
            End Try
        End If
    End Function

    ''' <summary>
    ''' Streams a scenario's spreadsheet or chart to the client without any PreStreamIN check. The
    ''' database name comes from the request object itself.
    ''' </summary>
    <BoardMasterIgnoreMethod()> Public Shared Function BEAM_PredictiveGetFile(ByVal BeamFile As BeamFileRequest) As BLOBFileInfo
        Try
            Dim FileName As String = CombineInFolder(BEng_DB.DTBs(BeamFile.DbName).pathDTB & "\Beam\Predictive\", BeamFile.ScenarioName)

            ' Spreadsheet adds ".xls" and Chart adds ".bmp". Any other FileType leaves the bare
            ' scenario name with no extension.
            Select Case BeamFile.FileType
                Case BeamFileType.Spreadsheet
                    FileName = FileName & ".xls"
                Case BeamFileType.Chart
                    FileName = FileName & ".bmp"
            End Select

            ' The stream from GetThisBLOB is handed to BLOBFileInfo and is not closed in this
            ' method.
            Dim oBlob As Stream = COMMON_GEN.GetThisBLOB(FileName)
            Return New BLOBFileInfo(oBlob)

        Catch ex As Exception
            ' Every failure, including a rejected path or an unknown database name, reaches the
            ' client as FileDoesntExist with the original exception attached.
            Throw New BoardServerException(BoardErrorCodes.FileDoesntExist, ex)
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as BEAM_PredictiveScenariosLoad, reading from pathDTB\Beam\Clustering. It
    ''' returns Nothing on any exception or when the user is not Authorized.
    ''' </summary>
    Public Shared Function BEAM_ClusteringsLoad(Request As ClientRequest) As List(Of BeamClusteringModel)
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                BEAM_ClusteringsLoad = BeamClusteringModel.LoadBeams(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Clustering")
            Catch ex As Exception

            End Try
        End If
    End Function
    ''' <summary>
    ''' Saves a clustering model as "&lt;ClusteringName&gt;.clst" under Beam\Clustering, with the
    ''' same secured/unsecured split as BEAM_PredictiveScenarioSave.
    ''' </summary>
    <SoftKill()>
    Public Shared Sub BEAM_ClusteringSave(Request As ClientRequest, ByVal BeamClustering As BeamClusteringModel, ByVal ClusteringName As String)
        ' As in the predictive save, the path check runs before authorization, and a rejected name
        ' throws to the caller.
        Dim FileNameBeamFullPath As String = CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Clustering\", ClusteringName + ".clst")
        If BEng_Security.DtbHasSecurityFile(Request.DbName) Then
            Dim Result As InnedModeEnum = InnedModeEnum.NoValue
            Dim oStm As COMMON_TYPES_NET.oStmType
            Try
                Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_WRITE_FAST, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
                Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam", False)
                Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Clustering", False)
                BeamClustering.SaveToFile(FileNameBeamFullPath)
            Finally
                Z_Users.PreStreamOUT(Request, oStm, Result)
            End Try
        Else
            Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
            If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
                Try
                    Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam", False)
                    Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Clustering", False)
                    BeamClustering.SaveToFile(FileNameBeamFullPath)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Deletes the .clst file and the logger-managed .results file of a clustering. It returns
    ''' False when the user is not Authorized or a step throws.
    ''' </summary>
    <SoftKill()>
    Public Shared Function BEAM_ClusteringRemove(Request As ClientRequest, ByVal ClusteringName As String) As Boolean
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                Dim FileName As String = CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Clustering\", ClusteringName)
                Z_Users.FileKill(FileName + ".clst")
                BoardUtilities.BoardAsyncLogger.KillLogFile(FileName + ".results", False)
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Renames a clustering's .clst file and its .results log, each only if it exists.
    ''' </summary>
    <SoftKill()>
    Public Shared Function BEAM_ClusteringRename(Request As ClientRequest, ByVal ClusteringNameOLD As String, ByVal ClusteringNameNEW As String) As Boolean
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                ' Later paths are built by plain concatenation on rootPath, which already ends
                ' with a backslash.
                Dim rootPath As String = BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Clustering\"
                ' Called only for its check; the returned paths are discarded. A name that
                ' resolves outside the Clustering folder throws ArgumentException, and the Catch
                ' turns that into False.
                CombineInFolder(rootPath, ClusteringNameOLD)
                CombineInFolder(rootPath, ClusteringNameNEW)
                If Z_Users.FileExists(rootPath + ClusteringNameOLD + ".clst") Then
                    System.IO.File.Move(rootPath + ClusteringNameOLD + ".clst", rootPath + ClusteringNameNEW + ".clst")
                End If
                ' As in the scenario rename, both sides go through DetermineFileName, so the
                ' logger's naming applies to the moved results file.
                If Z_Users.FileExists(BoardUtilities.BoardAsyncLogger.DetermineFileName(rootPath + ClusteringNameOLD + ".results", False)) Then
                    System.IO.File.Move(BoardUtilities.BoardAsyncLogger.DetermineFileName(rootPath + ClusteringNameOLD + ".results", False), BoardUtilities.BoardAsyncLogger.DetermineFileName(rootPath + ClusteringNameNEW + ".results", False))
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns a clustering's results log text: String.Empty if reading throws, Nothing when the
    ''' user is not Authorized.
    ''' </summary>
    Public Shared Function BEAM_ClusteringsLoadResults(Request As ClientRequest, ByVal ClusteringName As String) As String
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                Return BoardUtilities.BoardAsyncLogger.GetLogText(CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Beam\Clustering\", ClusteringName + ".results"))
            Catch ex As Exception
                Return String.Empty
            End Try
        End If
    End Function

    ''' <summary>
    ''' Loads the Nexel configurations from pathDTB\Nexel. Any exception, or a user who is not
    ''' Authorized, yields Nothing.
    ''' </summary>
    Public Shared Function NXL_ConfigurationsLoad(ByVal Request As ClientRequest) As List(Of NexelConfiguration)
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                NXL_ConfigurationsLoad = NexelConfiguration.Load(BEng_DB.DTBs(Request.DbName).pathDTB & "\Nexel")
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Saves a Nexel configuration as "&lt;ConfigurationName&gt;.nxl", making the single Nexel
    ''' folder first. The secured/unsecured split follows BEAM_PredictiveScenarioSave: errors
    ''' propagate in the secured branch and are swallowed in the other.
    ''' </summary>
    <SoftKill()>
    Public Shared Sub NXL_ConfigurationSave(ByVal Request As ClientRequest, ByVal Configuration As NexelConfiguration, ByVal ConfigurationName As String)
        Dim FileNameFullPath As String = CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Nexel\", ConfigurationName + ".nxl")
        If BEng_Security.DtbHasSecurityFile(Request.DbName) Then
            Dim Result As InnedModeEnum = InnedModeEnum.NoValue
            Dim oStm As COMMON_TYPES_NET.oStmType
            Try
                Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_WRITE_FAST, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
                Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Nexel", False)
                Configuration.SaveToFile(FileNameFullPath)
            Finally
                Z_Users.PreStreamOUT(Request, oStm, Result)
            End Try
        Else
            Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
            If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
                Try
                    Z_Users.MkFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Nexel", False)
                    Configuration.SaveToFile(FileNameFullPath)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes one .nxl file. It returns False when the user is not Authorized or when the path
    ''' check or deletion throws.
    ''' </summary>
    <SoftKill()>
    Public Shared Function NXL_ConfigurationRemove(ByVal Request As ClientRequest, ByVal ConfigurationName As String) As Boolean
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing

        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Try
                Dim FileNameFullPath As String = CombineInFolder(BEng_DB.DTBs(Request.DbName).pathDTB & "\Nexel\", ConfigurationName + ".nxl")
                Z_Users.FileKill(FileNameFullPath)
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Saves a Federator Object only.
    ''' </summary>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Sub DTB_SaveDatabaseFederator(ByVal Request As ClientRequest, ByVal FederatorAsString As String)
        ' Stores the federator text of the database named in Request. The secured/unsecured split
        ' and the license checks in both branches follow FTK_FastTrackSave. An unauthorized user
        ' on the lightweight branch gets no save and no error.
        Dim oStm As COMMON_TYPES_NET.oStmType

        If BEng_Security.DtbHasSecurityFile(Request.DbName) Then
            Dim Result As InnedModeEnum = InnedModeEnum.NoValue
            Try
                Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_WRITE_FAST, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
                LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
                NetDatabase.DTBSaveDatabaseFederator(Request.DbName, FederatorAsString)
            Finally
                Z_Users.PreStreamOUT(Request, oStm, Result)
            End Try
        Else
            Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing

            If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
                LicenseLevelCheck(oUsr, CType(0, Security.LicenseType), False)
                NetDatabase.DTBSaveDatabaseFederator(Request.DbName, FederatorAsString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads a Federator Object only
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_LoadDatabaseFederator(ByVal Request As ClientRequest) As String
        ' Returns the stored federator text, or Nothing when the user is not Authorized. Unlike
        ' the save, no license check runs here.
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing

        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            DTB_LoadDatabaseFederator = NetDatabase.DTBLoadDatabaseFederator(Request.DbName)
        End If

    End Function

    ''' <summary>
    ''' Returns the "more"-side index map for one element of an entity. READ_ONLY mode is used, with
    ''' the ninth PreStreamIN argument set to True, as in the two ATO save methods.
    ''' </summary>
    Public Shared Function ATO_RelationsMoreAggregateGetIdxs(Request As ClientRequest, EntityIdx As Integer, ElementIdx As Integer) As GenericSerializableHashtable(Of Integer, Integer)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, String.Empty, String.Empty, True, Nothing, False, False, False, False, False, False, Nothing)
            ' Runs before BDB_RelMoreRet, on every call here; the ATO save methods call it only
            ' when the database HasReplication.
            BEng_DD.EntityOriginalSet(oStm.oDtb, EntityIdx, 0)
            ATO_RelationsMoreAggregateGetIdxs = BEng_DB.BDB_RelMoreRet(oStm, EntityIdx, ElementIdx)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Saves the description of one element. The session mode depends on the shared concurrency
    ''' setting: DATA_FLOW when ATO_Enabled is set, otherwise READ_WRITE_FAST.
    ''' </summary>
    <SoftKill()>
    Public Shared Function ATO_ElementDescritionSave(ByVal Request As ClientRequest, ByVal EntityIdx As Integer, ByVal ElementIdx As Integer, ByVal ElementDescription As String) As ServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Dim DbMode As DbModeEnum
            If TYPES_DB.DB10params.Concurrency.ATO_Enabled Then
                DbMode = DbModeEnum.DATA_FLOW
            Else
                DbMode = DbModeEnum.READ_WRITE_FAST
            End If
            Result = Z_Users.PreStreamIN(oStm, Request, DbMode, False, False, False, String.Empty, String.Empty, True, Nothing, False, False, False, False, False, False, Nothing)

            ' Runs only for databases with replication, before the save, so NetDatabase works
            ' against the entity state that EntityOriginalSet prepares.
            If oStm.oDtb.HasReplication Then BEng_DD.EntityOriginalSet(oStm.oDtb, EntityIdx, 0)

            Return NetDatabase.ATOElementDescriptionSave(oStm, Request, EntityIdx, ElementIdx, ElementDescription)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Adds or saves an element from ATONewElement and returns its index in a
    ''' NewElementIdxServerResponse. Without ATO concurrency the mode is DD_RESETTABLE, unlike the
    ''' READ_WRITE_FAST used for descriptions.
    ''' </summary>
    <SoftKill()>
    Public Shared Function ATO_ElementSave(ByVal Request As ClientRequest, ByVal ElementParams As ATONewElement) As NewElementIdxServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Dim DbMode As DbModeEnum
            If TYPES_DB.DB10params.Concurrency.ATO_Enabled Then
                DbMode = DbModeEnum.DATA_FLOW
            Else
                DbMode = DbModeEnum.DD_RESETTABLE
            End If
            Result = Z_Users.PreStreamIN(oStm, Request, DbMode, False, False, False, String.Empty, String.Empty, True, Nothing, False, False, False, False, False, False, Nothing)

            If oStm.oDtb.HasReplication Then BEng_DD.EntityOriginalSet(oStm.oDtb, ElementParams.EntityIdx, 0)

            Return NetDatabase.ATOElementSave(oStm, Request, ElementParams)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Replicates one entity under an EXCLUSIVE session. The order must stay DD_Close, then
    ''' ExecReplication, then DD_Reset, then BDB_GetDD, so the replication runs between closing and
    ''' rebuilding the data dictionary and the client gets the rebuilt one.
    ''' </summary>
    <SoftKill()>
    Public Shared Function DTB_Replicate(ByVal Request As ClientRequest, ByVal EntityIdx As Integer) As ServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            BEng_DD.DD_Close(oStm, False, True)
            BEng_DB.ExecReplication(oStm, EntityIdx)
            BEng_DD.DD_Reset(oStm, False, True, True, False, False, Nothing)
            Return BEng_DB.BDB_GetDD(oStm, Request)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Like DTB_Replicate, but one DD_Close/DD_Reset pair brackets the whole list, so the
    ''' dictionary is rebuilt once however many entities are replicated.
    ''' </summary>
    <SoftKill()>
    Public Shared Function DTB_MultipleReplicate(ByVal Request As ClientRequest, ByVal ListEntityIdx As List(Of Integer)) As ServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            BEng_DD.DD_Close(oStm, False, True)
            ' An empty list still closes and resets the data dictionary and returns it, with no
            ' replication run.
            For Each EntityIdx As Integer In ListEntityIdx
                BEng_DB.ExecReplication(oStm, EntityIdx)
            Next
            BEng_DD.DD_Reset(oStm, False, True, True, False, False, Nothing)
            Return BEng_DB.BDB_GetDD(oStm, Request)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function
    ''' <summary>
    ''' Saves an expression defined in the client layout. Only the layout's block table, keyed by
    ''' Guid, is passed on, together with the Guid of the block that holds the expression.
    ''' </summary>
    Public Shared Function DTB_ExpressionSave(Request As ClientRequest, CliLay As CoreLayout, ExpressionBlockID As Guid) As ServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            'Starts Transaction
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            Dim Entities As SortedList(Of System.Guid, Block) = CliLay.Blocks
            Return NetDatabase.ExpressionSave(oStm, Request, Entities, ExpressionBlockID)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function


    ''' <summary>
    ''' Opens a DataBase searching it by Name
    ''' </summary>
    ''' <param name="Request">Contains technical information</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_OpenByName(Request As ClientRequest) As ServerResponse
        ' Returns the data dictionary of the database named in Request. When the session has no
        ' database, or its DbNam is empty, execution leaves the Try without a Return and the
        ' function yields Nothing.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            If Not IsNothing(oStm.oDtb) AndAlso oStm.oDtb.DbNam <> String.Empty Then
                Return BEng_DB.BDB_GetDD(oStm, Request)
            End If

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Unloads one/all DataBases clearing oStm from ram
    ''' </summary>
    ''' <param name="Request">Contains the name of a certain DB. Can be empty if CurrentDbOnly = False</param>
    ''' <param name="CurrentDbOnly">If True only the Request.DbName DataBase is unloaded: otherwise all the DataBases are unloaded</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Based upon BDB_Unl.
    ''' It destroys all DataBases clearing from ram oStm otherwise.
    ''' If Request.DbName is valid (not empty) and CurrentDbOnly is True the method destroys only  Request.DbName clearing from oStm otherwise.
    ''' </remarks>
    <SoftKill()>
    Public Shared Function DTB_Unload(Request As ClientRequest, CurrentDbOnly As Boolean) As Boolean
        ' Returns False with no session opened when no database is loaded. For a single-database
        ' unload it also returns False when the name is empty or not in DTBs. With DTBs {"A","B"},
        ' DbName "C" and CurrentDbOnly True, the call returns False at once.
        If BEng_DB.DTBs.Count = 0 Then Return False

        If CurrentDbOnly AndAlso (String.IsNullOrEmpty(Request.DbName) OrElse BEng_DB.DTBs.ContainsKey(Request.DbName) = False) Then Return False

        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            'Starts Transaction
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, True, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            ' Runs after a READ_ONLY session with the fifth argument True; the unload itself is
            ' delegated, and its Boolean becomes the result.
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            Return NetDatabase.DTBUnload(Request.DbName, CurrentDbOnly)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function


    ''' <summary>
    ''' Loads the actual relationship between cubes and axes.
    ''' This value can change overtime calling methods that modify relationships between cubes and axes.
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_SparsityLoad(Request As ClientRequest) As List(Of Sparsity)
        ' Returns the cube/axis sparsity list computed from the session's database, with no
        ' license check.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            Return NetDatabase.DTBSparsityLoad(oStm.oDtb)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    <SoftKill()>
    Public Shared Function DTB_SparsitySave(Request As ClientRequest, SpOperation As List(Of SparsityOperation)) As ServerResponse

    End Function

    ''' <summary>
    ''' Returns the security profiles keyed by name. The sixth PreStreamIN argument is True, as in
    ''' DTB_SecuritySave.
    ''' </summary>
    Public Shared Function DTB_SecurityLoad(Request As ClientRequest) As GenericSerializableHashtable(Of String, Security.BoardDbProfile)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            'Starts Transaction
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, True, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            ' The session's PassOn value decides access. -1 and 1 are refused with
            ' SecurityServerAdmin; any other value goes on to the load. Or evaluates both
            ' comparisons, which has no side effect here.
            If oStm.SessionDTB.oSct.PassOn = -1 Or oStm.SessionDTB.oSct.PassOn = 1 Then Throw New BoardServerException(BoardErrorCodes.SecurityServerAdmin)

            Return NetSecurity.DTBSecurityLoad(oStm.oDtb)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the security profiles of the session's database under an EXCLUSIVE session and
    ''' returns NetSecurity's Boolean result.
    ''' </summary>
    <SoftKill()>
    Public Shared Function DTB_SecuritySave(Request As ClientRequest, cliDbProfiles As GenericSerializableHashtable(Of String, Security.BoardDbProfile)) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            'Starts Transaction
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, True, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            Return NetSecurity.DTBSecuritySave(oStm.oDtb, cliDbProfiles)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try


    End Function


    ''' <summary>
    ''' Gets the actual logging mode
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function DTB_LogModeGet(Request As ClientRequest) As List(Of BoardUtilities.TypedPair(Of String, Boolean))
        ' Reports the current logging switches as seven label/value pairs in a fixed order, or
        ' Nothing when the user is not Authorized. The labels are the exact keys DTB_LogModeSet
        ' matches, so renaming one here breaks the round trip.
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        Dim TP As List(Of BoardUtilities.TypedPair(Of String, Boolean)) = New List(Of BoardUtilities.TypedPair(Of String, Boolean))
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            TP.Add(New BoardUtilities.TypedPair(Of String, Boolean)("Database Log Events", TYPES_DB.DB10params.HBMPlogEvents))
            TP.Add(New BoardUtilities.TypedPair(Of String, Boolean)("Capsules Log Events", TYPES_DB.DB10params.CPSXlogEvents))
            TP.Add(New BoardUtilities.TypedPair(Of String, Boolean)("Layout Log Events", TYPES_DB.DB10params.LayoutLogEvents))
            TP.Add(New BoardUtilities.TypedPair(Of String, Boolean)("Procedures Log Events", TYPES_DB.DB10params.ProceduresLogEvents))
            TP.Add(New BoardUtilities.TypedPair(Of String, Boolean)("DataFlow Log Events", TYPES_DB.DB10params.DataFlowLogEvents))
            TP.Add(New BoardUtilities.TypedPair(Of String, Boolean)("Data Entry Log Events", TYPES_DB.DB10params.DataEntryLogEvents))
            TP.Add(New BoardUtilities.TypedPair(Of String, Boolean)("Enable Log Encryption", BoardSharedStructures.ServerSettings.Default.EnableLoggingEncryption))
            Return TP
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Sets the actual logging mode
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' The method can be called only by the Master when Clustered.
    ''' If this version of the method is called by the Slave NO ACTION is undertaken.
    ''' </remarks>
    Public Shared Function DTB_LogModeSet(Request As ClientRequest, LogEvents As List(Of BoardUtilities.TypedPair(Of String, Boolean))) As Boolean
        ' Applies logging switches sent back by the client. Labels that match no case are ignored.
        ' An empty list still saves DB10params and returns True. A user who is not Authorized gets
        ' False and nothing changes.
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing

        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oUsr, CType(0, Security.LicenseType), False)

            For Each ThisLogEvent In LogEvents
                Select Case ThisLogEvent.First
                    Case "Database Log Events"
                        ' Each DB10params switch is only set in memory inside the loop; the single
                        ' DB10params.Save after the loop persists them all.
                        TYPES_DB.DB10params.HBMPlogEvents = ThisLogEvent.Second
                    Case "Capsules Log Events"
                        TYPES_DB.DB10params.CPSXlogEvents = ThisLogEvent.Second
                    Case "Layout Log Events"
                        TYPES_DB.DB10params.LayoutLogEvents = ThisLogEvent.Second
                    Case "Procedures Log Events"
                        TYPES_DB.DB10params.ProceduresLogEvents = ThisLogEvent.Second
                    Case "Data Entry Log Events"
                        TYPES_DB.DB10params.DataEntryLogEvents = ThisLogEvent.Second
                    ' The encryption switch lives in ServerSettings, not DB10params, so it is
                    ' saved on its own, right away, each time this label appears.
                    Case "Enable Log Encryption"
                        BoardSharedStructures.ServerSettings.Default.EnableLoggingEncryption = ThisLogEvent.Second
                        BoardSharedStructures.ServerSettings.Default.Save(True)
                    Case "DataFlow Log Events"
                        TYPES_DB.DB10params.DataFlowLogEvents = ThisLogEvent.Second
                End Select
            Next
            TYPES_DB.DB10params.Save()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sets the Logging Password
    ''' </summary>
    ''' <remarks>
    ''' The method can be called only by the Master when Clustered.
    ''' If this version of the method is called by the Slave NO ACTION is undertaken.
    ''' </remarks>
    Public Shared Sub DTB_SetLogPassord(Request As ClientRequest, newpwd As String, oldpwd As String)
        ' Changes the log encryption password only when oldpwd equals the stored one. A mismatch
        ' throws BoardSecurityException. A user who is not Authorized gets no change and no
        ' exception.
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing

        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oUsr, CType(0, Security.LicenseType), False)

            If BoardSharedStructures.ServerSettings.Default.LogEncryptionPassword = oldpwd Then
                BoardSharedStructures.ServerSettings.Default.LogEncryptionPassword = newpwd
                BoardSharedStructures.ServerSettings.Default.Save(True)
            Else
                Throw New BoardSecurityException("The old password does not match")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the log events
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function DTB_Log(Request As ClientRequest, FederatorOnly As Boolean) As GenericSerializableHashtable(Of String, String)
        ' Builds the diagnostics report as a hashtable keyed "Operations", "Diagnostics",
        ' "Federator", "DB List" and, in cluster setups, "bi-Swarm". With Request = Nothing no
        ' session is opened and only "DB List", holding the server counters, is returned.
        ' FederatorOnly jumps to Step3 and skips the version text, the story file and the counter
        ' block, so "DB List" is then added with a Nothing value.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Dim ParSpec As String = String.Empty
            Dim Diagnostics As String = String.Empty
            Dim Federator As String = String.Empty
            Dim FileName As String = String.Empty
            Dim FileText As String = String.Empty
            Dim DtbLog As String = Nothing

            ' Every step that reads oStm sits behind this test or the one at Step3, because oStm
            ' is never filled when Request is Nothing.
            If Not IsNothing(Request) Then
                Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

                If FederatorOnly Then GoTo Step3

                Dim Warning As String
                ' DtbLastVer below 738 tags the release text as "beta "; 737 gives "beta ", 738
                ' gives nothing.
                If oStm.oDtb.BeXmlHDR.DtbLastVer < 738 Then
                    Warning = "beta "
                Else
                    Warning = String.Empty
                End If


                Try
                    ' A first version above 735 counts as created; anything else counts as
                    ' converted. With DtbFirstVer 200 and DtbLastVer 740 the text is "converted
                    ' using rel.[740] from rel.[5.x / 6.x - Format Code 200]".
                    If oStm.oDtb.BeXmlHDR.DtbFirstVer > 735 Then
                        ParSpec = "created using " & Warning & "rel.[" & oStm.oDtb.BeXmlHDR.DtbLastVer.ToString & "]"
                    Else
                        ParSpec = "converted using " & Warning & "rel.[" & oStm.oDtb.BeXmlHDR.DtbLastVer.ToString & "] from rel.["

                        ' This Select runs only for DtbFirstVer at most 735, so "702 To 799" in
                        ' practice covers 702–735. Values in no listed range, such as 0–105 or
                        ' 120–199, take Case Else.
                        Select Case oStm.oDtb.BeXmlHDR.DtbFirstVer
                            Case 106 To 119
                                ParSpec = ParSpec & "4.1 - Format Code " & oStm.oDtb.BeXmlHDR.DtbFirstVer.ToString & "]"
                            Case 200 To 202
                                ParSpec = ParSpec & "5.x / 6.x - Format Code " & oStm.oDtb.BeXmlHDR.DtbFirstVer.ToString & "]"
                            Case 300

                                ' Version 300 reads the numeric value of the last three characters
                                ' of the trimmed BoardLogo; a logo ending "042" yields "beta 42]".
                                ParSpec = ParSpec & "beta " & Val(Right(Trim(oStm.oDtb.BeXmlHDR.BoardLogo), 3)) & "]"
                            Case 700 To 701
                                ' For 700–701 and Case Else, the text after the first "/" in the
                                ' trimmed logo is used when a slash exists, otherwise the whole
                                ' trimmed logo. "R7/15" yields " beta 15]".
                                If InStr(Trim(oStm.oDtb.BeXmlHDR.BoardLogo), "/") > 0 Then
                                    ParSpec = ParSpec & " beta " & Trim(Mid(Trim(oStm.oDtb.BeXmlHDR.BoardLogo), InStr(Trim(oStm.oDtb.BeXmlHDR.BoardLogo), "/") + 1)) & "]"
                                Else
                                    ParSpec = ParSpec & " beta " & Trim(oStm.oDtb.BeXmlHDR.BoardLogo) & "]"
                                End If
                            Case 702 To 799
                                ParSpec = ParSpec & oStm.oDtb.BeXmlHDR.DtbFirstVer.ToString & "]"
                            Case Else
                                If InStr(Trim(oStm.oDtb.BeXmlHDR.BoardLogo), "/") > 0 Then
                                    ParSpec = ParSpec & " beta " & Trim(Mid(Trim(oStm.oDtb.BeXmlHDR.BoardLogo), InStr(Trim(oStm.oDtb.BeXmlHDR.BoardLogo), "/") + 1)) & "]"
                                Else
                                    ParSpec = ParSpec & " beta " & Trim(oStm.oDtb.BeXmlHDR.BoardLogo) & "]"
                                End If
                        End Select
                    End If

                Catch ex As Exception
                    ' Any error while building the version text falls back to this neutral
                    ' wording; Warning is already set, because it is computed before the Try.
                    ParSpec = "created or converted using " & Warning & "rel.[" & oStm.oDtb.BeXmlHDR.DtbLastVer.ToString & "]"
                End Try

                ' Added only when the database's locale differs from the server's WinLocale, after
                ' the version text so it is shown next to it.
                If oStm.oDtb.BeXmlHDR.DtbLocale <> WinLocale Then ParSpec = ParSpec & "  [WARNING ! : DBaseLCID=" & oStm.oDtb.BeXmlHDR.DtbLocale & " ServerLCID=" & WinLocale & "] "

                ' The operations log is monthly: the name carries the current year and month as
                ' six digits, so only the current month's file is appended.
                FileName = BEng_DB.pathBASE & "\Dataset\Log\HBMP_" & Trim(oStm.oDtb.DbNam) & "_" & Format(Now, "yyyyMM") & ".log"
                If BoardUtilities.BoardAsyncLogger.LogFileExists(FileName, False) Then
                    ParSpec = ParSpec & vbCrLf & BoardUtilities.BoardAsyncLogger.GetLogText(FileName)
                End If

                ' The story XML is read whole into Diagnostics through the legacy VB file API. A
                ' space-filled string the length of the file is filled by FileGet from the current
                ' position (-1).
                FileName = oStm.oDtb.pathDbNam + "bm1Story.xml"
                If Z_Users.FileExists(FileName) Then
                    Dim FileNumber As Integer
                    Dim iDimension As Integer
                    FileNumber = FreeFile()
                    FileOpen(FileNumber, FileName, OpenMode.Binary, OpenAccess.Read)
                    iDimension = CInt(LOF(FileNumber))
                    FileText = New String(Chr(32), iDimension)
                    FileGet(FileNumber, FileText, -1, False)
                    FileClose(FileNumber)
                    Diagnostics = FileText
                End If

                ' The database's pending-changes text becomes the tail of "DB List"; the
                ' active-database list and the counters are put in front of it below.
                DtbLog = oStm.oDtb.PendingChangesGet
            End If

            Try
                ' Lists the DbNam of each loaded database by position in DTBs.Values. With no
                ' database loaded the loop bound is -1 and only the header is written.
                Dim Jump As String = vbCrLf & ".................... Databases currently active" & vbCrLf
                For XreDb As Short = 0 To CShort(BEng_DB.DTBs.Count) - 1
                    Jump = Jump & System.Linq.Enumerable.ElementAtOrDefault(BEng_DB.DTBs.Values, XreDb).DbNam & vbCrLf
                Next XreDb
                Jump = Jump & vbCrLf & vbCrLf

                DtbLog = Jump & DtbLog

                Dim Full As String = String.Empty
                ' The counter block is put before the database list, so the final "DB List" text
                ' reads: counters, active databases, pending changes.
                Full = Full & "ConnectIN = " & ConnectIN.ToString("#,##0") & vbCrLf
                Full = Full & "ConnectOK = " & ConnectOK.ToString("#,##0") & vbCrLf
                Full = Full & "-------------------------------[sec.]" & vbCrLf
                Full = Full & "LayoutResponseNR = " & LayoutResponseNR.ToString("#,##0") & vbCrLf
                ' Times are stored in milliseconds and shown in seconds with three decimals; 2500
                ' prints as "2.500".
                Full = Full & "LayoutResponseTimeMAX = " & CDbl(LayoutResponseTimeMAX / 1000).ToString("#,##0.000") & vbCrLf
                ' The mean is the total divided by the count, then by 1000. A total of 6000 over 4
                ' responses prints "1.500".
                Full = Full & "LayoutResponseTimeMED = " & CDbl(LayoutResponseTimeTOT / LayoutResponseNR / 1000).ToString("#,##0.000") & vbCrLf
                Full = Full & "-------------------------------[sec.]" & vbCrLf
                Full = Full & "OverAllElapsed = " & CDbl(ElapsedPreStreamOut / 1000).ToString("#,##0.000") & vbCrLf
                Full = Full & vbCrLf
                Full = Full & "ElapsedLayoutRequestIntervalMIN = " & CDbl(ElapsedLayoutRequestIntervalMIN / 1000).ToString("#,##0.000") & vbCrLf
                Full = Full & "ElapsedLayoutRequestIntervalMAX = " & CDbl(ElapsedLayoutRequestIntervalMAX / 1000).ToString("#,##0.000") & vbCrLf
                Full = Full & "------------------------------------" & vbCrLf
                ' Counts the current entries of NetTask.oUsrList and NetTask.BoardTaskList by
                ' enumerating them.
                Full = Full & "Users = " & System.Linq.Enumerable.Count(System.Linq.Enumerable.Skip(NetTask.oUsrList, 0)).ToString("#,##0") & vbCrLf
                Full = Full & "Tasks = " & System.Linq.Enumerable.Count(System.Linq.Enumerable.Skip(NetTask.BoardTaskList, 0)).ToString("#,##0") & vbCrLf
                Full = Full & "BreakCount  = " & ElapsedCode(0, 4).ToString("#,##0") & vbCrLf
                Full = Full & "----------------------------- Wait Nr" & vbCrLf
                ' In ElapsedCode, row 0 holds counts and row 1 holds millisecond times. Wait IDs 5
                ' to 10 are listed only when their count is above zero.
                For XreWait As Short = 5 To 10
                    If ElapsedCode(0, XreWait) > 0 Then
                        Full = Full & "Wait ID " & XreWait.ToString & vbTab & "NR = " & ElapsedCode(0, XreWait).ToString("#,##0") & vbCrLf
                    End If
                Next XreWait
                Full = Full & "------------------------------------" & vbCrLf
                ' Slot 11 is printed as a count from row 0 and a time in seconds from row 1.
                Full = Full & "DataEntry WaitOne: " & ElapsedCode(0, 11).ToString("#,##0") & vbTab & (ElapsedCode(1, 11) / 1000).ToString("#,##0.000") & vbCrLf
                Full = Full & "------------------------------------" & vbCrLf
                DtbLog = Full & DtbLog

                ' Resets every counter after it is reported, so each DTB_Log call covers the
                ' period since the previous one. An exception before this point is swallowed by
                ' the empty Catch and leaves the counters as they were, as does the FederatorOnly
                ' path.
                ConnectIN = 0 : ConnectOK = 0 : ElapsedConnection = 0 : ElapsedAuthorize = 0 : ElapsedPreStreamIn = 0
                ElapsedPreStreamOut = 0 : ElapsedSessionOpenInit = 0 : ElapsedSessionOpenLock = 0
                LayoutResponseTimeMAX = 0 : LayoutResponseNR = 0 : LayoutResponseTimeTOT = 0
                ElapsedLayoutRequestStart = 0 : ElapsedLayoutRequestIntervalMIN = 0
                ElapsedLayoutRequestIntervalMAX = 0 : ElapsedLayoutRequestCount = 0
                Array.Clear(ElapsedCode, 0, ElapsedCode.Length)
            Catch
            End Try
' Reached in both the full and the FederatorOnly paths.
Step3:
            If Not IsNothing(Request) Then
                ' Picks federator logs for this database by name pattern in pathBASE\Dataset\Log.
                ' For DbNam "Sales" the pattern is "*_Sales_Federator_*".
                Dim MatchPattern As String = "*_" & Trim(oStm.oDtb.DbNam) & "_Federator_*"
                Dim FlFedPaths As New List(Of String)
                Dim LogFullPath As String = BEng_DB.pathBASE & "\Dataset\Log\"
                If (Directory.Exists(LogFullPath)) Then
                    Dim FlNams As String() = Directory.GetFiles(LogFullPath, MatchPattern)
                    For XreFl As Integer = 0 To FlNams.Length - 1
                        Dim Path As String = FlNams(XreFl)
                        FlFedPaths.Add(Path)
                    Next
                End If
                If FlFedPaths.Count > 0 Then
                    ' After sorting, the last name is taken as the one to show. With several
                    ' matches, only that one file is read.
                    FlFedPaths.Sort()
                    FileName = FlFedPaths(FlFedPaths.Count - 1)
                    If Z_Users.FileExists(FileName) Then
                        Dim fi As New System.IO.FileInfo(FileName)
                        Dim FileNumber As Integer = FreeFile()
                        Dim iDimension As Integer
                        FileOpen(FileNumber, FileName, OpenMode.Binary, OpenAccess.Read)
                        iDimension = CInt(LOF(FileNumber))
                        FileText = New String(Chr(32), iDimension)
                        FileGet(FileNumber, FileText, -1, False)
                        FileClose(FileNumber)
                        ' The file's last write time is put before its full text, read the same
                        ' way as the story file above.
                        Federator = "Log Creation Date: " & fi.LastWriteTime.ToString & vbCrLf & vbCrLf & FileText
                    End If
                End If
            End If
            Dim BoardSwarm As String = String.Empty

            Try
                ' The cluster section needs a session database and a cluster role, and appears
                ' only when this database is in ClusteredDBs. Any error while building it is
                ' dropped and the section is left partial or empty.
                If Not IsNothing(oStm) AndAlso Not IsNothing(Request) AndAlso Not IsNothing(oStm.oDtb) Then

                    If CLST_VISIBLE_CommonTypes.IamSlaveAny OrElse CLST_VISIBLE_CommonTypes.IamMaster Then
                        If CLST_VISIBLE_CommonTypes.SlaveParams.ClusteredDBs.ContainsKey(oStm.oDtb.DbNam) Then
                            If CLST_VISIBLE_CommonTypes.IamMaster Then
                                ' On a master, the header gives the number of known slave
                                ' statuses. If this server is also a slave, its own name is
                                ' numbered first and skipped in the loop below. With own name "S1"
                                ' and statuses for S1 and S2 (disconnected), the lines read "1)
                                ' S1" and "2) S2 [Disconnected]".
                                BoardSwarm &= "--------------------------(" & ClusterModule.KLMslavesStatus.Count.ToString & ") Slaves Currenly Active" & vbCrLf
                                Dim Xre As Short = 0
                                If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                                    Xre += 1S
                                    BoardSwarm &= Xre.ToString & ") " & CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName & vbCrLf
                                End If
                                For Each CurSlave In ClusterModule.KLMslavesStatus.Keys
                                    If CurSlave <> CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName Then
                                        Xre += 1S
                                        If ClusterModule.KLMslavesStatus(CurSlave).Disconnected Then
                                            BoardSwarm &= Xre.ToString & ") " & CurSlave & " [Disconnected]" & vbCrLf
                                        Else
                                            BoardSwarm &= Xre.ToString & ") " & CurSlave & vbCrLf
                                        End If
                                    End If
                                Next
                            End If

                            ' Slave-side details: own name, then the master address when a slave
                            ' name is set.
                            If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                                BoardSwarm &= "----------------------------- Slave Info" & vbCrLf
                                BoardSwarm &= "SlaveName : " & CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName & vbCrLf

                                BoardSwarm &= "----------------------------- Master Currenly Active" & vbCrLf
                                If Not String.IsNullOrEmpty(CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName) Then
                                    If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                                        BoardSwarm &= "MasterAddress : " & CLST_VISIBLE_CommonTypes.iSlaveData.MasterAddress & vbCrLf
                                    Else
                                        BoardSwarm &= "MasterAddress : " & CLST_VISIBLE_CommonTypes.iSlaveData.MasterAddress & " Not Responding" & vbCrLf
                                    End If

                                End If

                            End If

                            If CLST_VISIBLE_CommonTypes.IamSlaveAny OrElse CLST_VISIBLE_CommonTypes.IamMaster Then
                                BoardSwarm &= "----------------------------- Cluster Max Elapsed Time [sec.]" & vbCrLf
                                BoardSwarm &= "Upload    = " & (ElapsedCode(1, 1) / 1000).ToString("#,##0.000") & vbCrLf
                                BoardSwarm &= "Download  = " & (ElapsedCode(1, 2) / 1000).ToString("#,##0.000") & vbCrLf
                                BoardSwarm &= "Update Cubes  = " & (ElapsedCode(1, 3) / 1000).ToString("#,##0.000") & vbCrLf
                                ' The error block is written only when KLS_ErrLog exists. A zero
                                ' error count prints a fixed marker instead of the last-error
                                ' fields.
                                If Not IsNothing(ClusterModule.KLS_ErrLog) Then
                                    BoardSwarm &= "----------------------------- Errors Log" & vbCrLf
                                    If ClusterModule.KLS_ErrLog.ErrorsNr = 0 Then
                                        BoardSwarm &= "[NoErrorEncountered]" & vbCrLf
                                    Else
                                        With ClusterModule.KLS_ErrLog
                                            BoardSwarm &= "ErrorsNr    = " & .ErrorsNr.ToString & vbCrLf
                                            BoardSwarm &= "LastSlaveName    = " & .LastSlaveName & vbCrLf
                                            BoardSwarm &= "LastDbName    = " & .LastDbName & vbCrLf
                                            BoardSwarm &= "LastErrType    = " & .LastErrEvent.ToString & vbCrLf
                                            BoardSwarm &= "LastErrorMessage    = " & .LastErrorMessage & vbCrLf
                                            BoardSwarm &= "LastErrorDate    = " & .LastDate.ToString & vbCrLf
                                        End With
                                    End If
                                    BoardSwarm &= "----------------------------------------" & vbCrLf
                                End If


                            End If
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Keys other than "DB List" are added only when a Request was given, matching what was
            ' computed above.
            Dim Parameters As New GenericSerializableHashtable(Of String, String)

            If Not IsNothing(Request) Then
                Parameters.Add("Operations", ParSpec)
                Parameters.Add("Diagnostics", Diagnostics)
                Parameters.Add("Federator", Federator)
            End If
            Parameters.Add("DB List", DtbLog)

            ' "bi-Swarm" is left out entirely when no cluster text was produced, rather than sent
            ' empty.
            If Not IsNothing(Request) AndAlso Not String.IsNullOrEmpty(BoardSwarm) Then Parameters.Add("bi-Swarm", BoardSwarm)

            Return Parameters

        Finally
            ' PreStreamOUT runs only when PreStreamIN ran, that is, when Request is not Nothing.
            If Not IsNothing(Request) Then
                Z_Users.PreStreamOUT(Request, oStm, Result)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Executes the Normalization of the table (leave at the end only one "more" element for each "less" element), 
    ''' compacting the table itself.
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns>
    ''' True if normalizzation was successful, False if it has failed for any reason.
    ''' </returns>
    ''' <remarks>
    ''' It acts simultaneously calling back BEng_DB.BDB_RelNor.
    ''' </remarks>
    <SoftKill()>
    Public Shared Function DTB_NormalizeExec(Request As ClientRequest, NormalizeList As List(Of NormalizationPath)) As Boolean
        ' Runs relationship normalization under an EXCLUSIVE session. A NormalizeList of Nothing
        ' selects the BDB_RelNor overload without a path list; any list, even an empty one, goes
        ' to the list overload.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            If IsNothing(NormalizeList) Then
                Return BEng_DB.BDB_RelNor(oStm)
            Else
                Return BEng_DB.BDB_RelNor(oStm, NormalizeList)
            End If
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Loads all the possible couples of "implemented" relationships by evaluating transitivity rules
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns>A list of couples of entity name which have a transitive relationship</returns>
    ''' <remarks>
    ''' It mustn't be confused with the list built calling DTB_RelationsScan (that will detect all the DIRECT relationship).
    ''' </remarks>
    Public Shared Function DTB_NormalizeLoad(Request As ClientRequest) As List(Of NormalizationPath)
        ' Returns one NormalizationPath for each relationship record whose implicit entity index
        ' (impl) is above zero and matches the idx of an entity in DDe(1..DDeNr). Record less 3,
        ' more 7, impl 5 yields a path (3, 7, 5, exec) only if some DDe entry has idx 5.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            Dim NewList As New List(Of NormalizationPath)

            For Each ThisDDr In oStm.oDtb.BeXmlDDr.Records
                If ThisDDr.impl > 0 Then
                    ' DDe is used 1-based up to DDeNr. The inner loop stops at the first match, so
                    ' each qualifying record adds exactly one path.
                    For XreDDe = 1 To oStm.oDtb.DDeNr
                        If oStm.oDtb.DDe(XreDDe).idx = ThisDDr.impl Then
                            Dim Path As New NormalizationPath(ThisDDr.lessidx, ThisDDr.moreidx, ThisDDr.impl, ThisDDr.exec)
                            NewList.Add(Path)
                            Exit For
                        End If
                    Next
                End If
            Next
            Return NewList

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Sets the possible couples of "implemented" relationships by evaluating transitivity rules
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <param name="NormalizeList">The list of couples that certainly save a transitive relationship</param>
    ''' <returns>If the Relationships Table have been changed. If the action doesn't change any relationship return value is set to False</returns>
    ''' <remarks>
    ''' It mustn't be confused with the list returned by DTB_RelationsScan (that will detect all the DIRECT relationship).
    ''' </remarks>
    <SoftKill()>
    Public Shared Function DTB_NormalizeSave(Request As ClientRequest, NormalizeList As List(Of NormalizationPath)) As Boolean
        ' Rewrites the normalization marks on the relationship records and returns the Boolean
        ' from BeXmlDDrSerialize.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            'Mark all relationships as not normalizable
            For Each ThisDDr In oStm.oDtb.BeXmlDDr.Records
                ' Every record is cleared first, so a record left out of NormalizeList ends with
                ' impl 0 and exec False; an empty list clears them all.
                ThisDDr.impl = 0
                ThisDDr.exec = False
            Next

            'Mark only relationships marked as normalizable
            For Each NP In NormalizeList
                ' Each path updates only the first record with the same less/more pair. A path
                ' with no matching record is ignored.
                For Each ThisDDr In oStm.oDtb.BeXmlDDr.Records
                    If ThisDDr.lessidx = NP.LessEntityIdx And ThisDDr.moreidx = NP.MoreEntityIdx Then
                        ThisDDr.impl = NP.ImplicitIdx
                        ThisDDr.exec = NP.CanExec
                        Exit For
                    End If
                Next
            Next

            ' Persists the records changed above and passes the serializer's Boolean back as the
            ' result.
            Return oStm.oDtb.BeXmlDDrSerialize

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Loads the Rules
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_RulesLoad(Request As ClientRequest) As BoardSharedStructures.RulesXmlList
        ' Returns the database's rules converted to the client form by
        ' NetDatabase.WrapRulesToClient, under a READ_ONLY session.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            Return NetDatabase.WrapRulesToClient(oStm, oStm.oDtb.BeXmlRules)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Saves the Rules
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_RulesSave(Request As ClientRequest, RulesList As RulesXmlList) As ServerResponse
        ' Replaces the whole rule set with the client's list. On a successful save it raises the
        ' database version and returns the changed data dictionary; if the serializer returns
        ' False the function returns Nothing, though the new list is already in memory.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            Dim GotAnImplicitRule As Boolean = False

            Dim NewList As RulXmlList = NetDatabase.WrapRulesFromClient(RulesList)
            ' GotAnImplicitRule becomes True when any incoming RulIdx is missing from the current
            ' rules. With current {1,2}, incoming {1,2,3} sets it and {1} does not, so removing
            ' rules alone is never logged.
            For Each ThisRul In NewList.Records
                Dim Found As Boolean = False
                For Each ThisPrevRul In oStm.oDtb.BeXmlRules.Records
                    If ThisPrevRul.RulIdx = ThisRul.RulIdx Then
                        Found = True
                        Exit For
                    End If
                Next
                If Not Found Then
                    GotAnImplicitRule = True
                    Exit For
                End If
            Next

            ' The in-memory rules are replaced before the save is attempted, and RULinRam below
            ' reloads from them either way.
            oStm.oDtb.BeXmlRules = NewList
            If oStm.oDtb.BeXmlRulesSerialize(oStm.oDtb.BeXmlRules) Then
                oStm.oDtb.DtbVerSet(0, True)
                Dim ThisResp As New ServerResponse
                ' Passes Request.CacheVersion, so the data dictionary is compared with the
                ' client's cached version.
                ThisResp.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
                ' Only a change that adds a rule writes a Rules entry to the database manager log.
                If GotAnImplicitRule Then NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.Rules)
                Z_Users.ServerResponseFinalize(ThisResp, oStm.oUsr)
                DTB_RulesSave = ThisResp
            End If
            ' Runs whether or not the save succeeded, still inside the session and before
            ' PreStreamOUT.
            RULES_00.RULinRam(oStm, True, True)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Returns the row formats stored for one entity and style name. It returns Nothing when the
    ''' user is not Authorized or the pair is absent. The key is an (EntityIdx, StyleName)
    ''' TypedPair, the same key shape the save and delete use.
    ''' </summary>
    Public Shared Function DTB_EntityRowsFormatLoad(Request As ClientRequest, EntityIdx As Integer, ByVal StyleName As String) As GenericSerializableHashtable(Of Integer, RowFormat)
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        If Z_Users.PreStreamIN(oUsr) = InnedModeEnum.Authorized Then
            Dim KeyPair As New BoardUtilities.TypedPair(Of Integer, String)(EntityIdx, StyleName)
            If BEng_DB.DTBs(Request.DbName).EntitiesRowsFormat.ContainsKey(KeyPair) Then
                Return BEng_DB.DTBs(Request.DbName).EntitiesRowsFormat(KeyPair)
            End If
        End If
    End Function

    Public Shared Function DTB_EntityRowsFormatDelete(Request As ClientRequest, EntityIdx As Integer, ByVal StyleName As String) As ServerResponse
        ' Removes one style's row formats and persists the whole format table. When the pair is
        ' absent, nothing is written or reset, and the returned response carries no data
        ' dictionary but is still finalized.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            Dim toClientResp As New ServerResponse
            Dim KeyPair As New BoardUtilities.TypedPair(Of Integer, String)(EntityIdx, StyleName)
            If oStm.oDtb.EntitiesRowsFormat.ContainsKey(KeyPair) Then
                oStm.oDtb.EntitiesRowsFormat.Remove(KeyPair)
                ' The whole EntitiesRowsFormat table is rewritten to Tools\EntitiesFormat.dat
                ' after the removal, so the file mirrors the in-memory table.
                SerializationHelper.SerializeToBinaryFile(oStm.oDtb.EntitiesRowsFormat, oStm.oDtb.pathDTB & "\Tools\EntitiesFormat.dat")
                ' Runs after the file write so the reset data dictionary and the DD sent back
                ' reflect the removal.
                BEng_DD.DD_Reset(oStm, True, False, True, False, False, Nothing)
                toClientResp.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
            End If
            Z_Users.ServerResponseFinalize(toClientResp, oStm.oUsr)
            Return toClientResp
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Stores row formats for an entity and style, and can make that style the entity's default.
    ''' </summary>
    <SoftKill>
    Public Shared Function DTB_EntityRowsFormatSave(Request As ClientRequest, EntityIdx As Integer, ByVal StyleName As String, ByVal RowsFormat As GenericSerializableHashtable(Of Integer, RowFormat), ByVal IsDefault As Boolean) As ServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            Dim toClientResp As New ServerResponse
            Dim KeyPair As New BoardUtilities.TypedPair(Of Integer, String)(EntityIdx, StyleName)
            ' EntTbl maps the client's EntityIdx to the position used for DDe; defaultRowFormatter
            ' is read and written at that position.
            Dim DBentIdx As Short = oStm.oDtb.EntTbl(EntityIdx)
            ' Reset and logging are needed only for a new key or a new default. Replacing the rows
            ' of an existing style without a default change is saved to disk but skips DD_Reset
            ' and the log entry.
            Dim NewDefault As Boolean = False

            'Check default 
            If IsDefault AndAlso oStm.oDtb.DDe(DBentIdx).defaultRowFormatter <> StyleName Then
                ' Changes the default only when IsDefault is set and the name differs, and
                ' persists the entity record at once with an "edit" maintenance call.
                oStm.oDtb.DDe(DBentIdx).defaultRowFormatter = StyleName
                BEng_DB.BeMaintain_DDe(oStm, "edit", DBentIdx, 0)
                NewDefault = True
            End If
            'CheckDefault END

            Dim hasFormatChanged As Boolean = (Not oStm.oDtb.EntitiesRowsFormat.ContainsKey(KeyPair)) Or NewDefault
            If hasFormatChanged Then NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.EntitiesFormat)

            Dim NewOne As New GenericSerializableHashtable(Of String, GenericSerializableHashtable(Of Integer, RowFormat))
            NewOne.Add(StyleName, RowsFormat)
            ' AddOrReplace means saving an existing style overwrites its rows, not duplicates
            ' them.
            oStm.oDtb.EntitiesRowsFormat.AddOrReplace(KeyPair, RowsFormat)
            ' The Tools folder is ensured before the serialize call below writes
            ' EntitiesFormat.dat into it.
            Z_Users.MkFolder(oStm.oDtb.pathDTB + "\" + "Tools", False)
            SerializationHelper.SerializeToBinaryFile(oStm.oDtb.EntitiesRowsFormat, oStm.oDtb.pathDTB & "\Tools\EntitiesFormat.dat")

            If hasFormatChanged Then
                BEng_DD.DD_Reset(oStm, True, False, True, False, False, Nothing)
                toClientResp.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
            End If

            Z_Users.ServerResponseFinalize(toClientResp, oStm.oUsr)
            Return toClientResp
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Asks NetDatabase whether ElementCode is already used in the entity, under a READ_ONLY
    ''' session with no license check.
    ''' </summary>
    Public Shared Function DTB_CodeExists(Request As ClientRequest, EntityIdx As Integer, ElementIdx As Integer, ElementCode As String) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            Return NetDatabase.DtbCodeExists(oStm, EntityIdx, ElementIdx, ElementCode)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Deletes all Entities and Cubes
    ''' </summary>
    ''' <param name="Request">Contains technical information</param>
    ''' <param name="DbPageSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_EntitiesClearAll(ByVal Request As ClientRequest, ByVal DbPageSize As PageSize) As ServerResponse
        ' Clears entities and cubes under an EXCLUSIVE session, then returns the data dictionary.
        ' It differs from DTB_CubesClearAll only in passing False as the second NetDtbClearAll
        ' argument.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            NetDatabase.NetDtbClearAll(oStm, False, DbPageSize, False, False)

            Return BEng_DB.BDB_GetDD(oStm, Request)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Delete All Empty Or Simple cubes
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <param name="DbPageSize"></param>
    ''' <returns></returns>
    ''' <remarks>Used to clean DB from cubes which are not for Master DB, too small </remarks>
    <SoftKill()>
    Public Shared Function TEN_RemoveEmptyOrSimpleCubes(ByVal Request As ClientRequest, ByVal DbPageSize As PageSize) As ServerResponse
        ' Removes cubes that NetProcedure's TEN routine selects, under an EXCLUSIVE session, and
        ' returns the refreshed data dictionary.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            NetProcedure.TENRemoveEmptyOrSimpleCubes(oStm)
            Return BEng_DB.BDB_GetDD(oStm, Request)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    <SoftKill()>
    Public Shared Function TEN_DtbClean(ByVal Request As ClientRequest, ByVal KeepCubeNames As String) As ServerResponse

    End Function


    ''' <summary>
    ''' Deletes all Entities and Cubes
    ''' </summary>
    ''' <param name="Request">Contains technical information</param>
    ''' <param name="DbPageSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_CubesClearAll(ByVal Request As ClientRequest, ByVal DbPageSize As PageSize) As ServerResponse
        ' Same flow as DTB_EntitiesClearAll, with True as the second NetDtbClearAll argument.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            NetDatabase.NetDtbClearAll(oStm, True, DbPageSize, False, False)

            Return BEng_DB.BDB_GetDD(oStm, Request)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Verifies a Cube Content returning its overall value(s) as a Dictionary (InstantIdx,CubeValue)
    ''' and its a very useful method to compare cubes of Different DataBases reading them through HBMP
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns>The overall value(s) of the indicated Cube as a Dictionary (InstantIdx,CubeValue)</returns>
    ''' <remarks>
    ''' LIKE (Not exactly) BEng_DB.BEngFlwCubVerify
    ''' </remarks>
    Public Shared Function DTB_CubeVerify(ByVal Request As ClientRequest, ByVal ThisCube As Cube) As GenericSerializableHashtable(Of Integer, Double)
        ' Returns a map from instant index to the cube's overall value, computed by NetDatabase
        ' under a READ_ONLY session; no license check is made.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            Return NetDatabase.DTBCubeVerify(oStm, ThisCube)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Copies one Cube from a source to a destination DataBase
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <param name="FromCube"></param>
    ''' <param name="ToCube"></param>
    ''' <param name="DbGroups"></param>
    ''' <param name="BeamCalling"></param>
    ''' <param name="BeamAutoComplete"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_CubeCopy(ByVal Request As ClientRequest _
            , ByVal FromCube As Cube _
            , ByVal ToCube As Cube _
            , ByVal DbGroups As List(Of DB_Group) _
            , ByVal BeamCalling As Boolean _
            , ByVal BeamAutoComplete As Boolean _
            ) As ServerResponse
        ' Copies a cube by defining a new one from a clone of FromCube, then copying its .bm5 data
        ' files under the new name.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            Dim HERE As New Cube
            ' The clone takes name, Extended and Idx from ToCube; every other setting, including
            ' versions, comes from FromCube.
            HERE = Cloner.Clone(Of Cube)(FromCube)
            HERE.Name = ToCube.Name
            HERE.Extended = ToCube.Extended
            HERE.Idx = ToCube.Idx
            ' DTB_CubeDefine opens and closes its own PreStreamIN/PreStreamOUT session for the
            ' same Request, nested inside the session held here. The value 0 is passed as
            ' VersionsCreationMode.
            DTB_CubeDefine(Request, HERE, 0, DbGroups, BeamCalling, BeamAutoComplete)
            ' oStm.dummyStr holds the new cube name for the file loop below; an empty name skips
            ' the file copy.
            oStm.dummyStr = HERE.Name

            If oStm.dummyStr <> "" Then
                ' Scans DDv 1-based. Every entry whose idx equals FromCube.Idx has its data file
                ' copied.
                For XreDDv = 1 To oStm.oDtb.DDvNr
                    If oStm.oDtb.DDv(XreDDv).idx = FromCube.Idx Then
                        Dim offset = oStm.oDtb.DDv(XreDDv).tbl
                        ' The new file name keeps the last four characters of the source table
                        ' name. Source "Revenue0003" with target cube "Margin" becomes
                        ' "Margin0003", so each .bm5 file maps to one file of the new cube.
                        Dim newoff = oStm.dummyStr & Right(offset, 4)
                        ' A missing source file is skipped, not treated as an error.
                        If Z_Users.FileExists(oStm.oDtb.pathDbNam & offset & ".bm5") Then
                            FileCopy(oStm.oDtb.pathDbNam & offset & ".bm5", oStm.oDtb.pathDbNam & newoff & ".bm5")
                        End If
                    End If
                Next XreDDv
            End If

            Return BEng_DB.BDB_GetDD(oStm, Request)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Aligns for time periods a Cube after the CubeDefine (Full Align).
    ''' It brings a Cube from the Server to the Client using as the Request as input
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns>
    ''' Always True
    ''' </returns>
    <SoftKill()>
    Public Shared Function DTB_CubeAlign(ByVal Request As ClientRequest, ByVal ThisCube As Cube) As Boolean
        ' Sums a cube by building the session layout with GetMyLayout and then running JOBdoSum on
        ' the cube's name. It returns True whenever no exception escapes.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            ' The layout is stored in oStm.oLay before JOBdoSum, which reads it from the session.
            oStm.oLay = NetInterface.GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
            JOB_00.JOBdoSum(oStm, 0, ThisCube.Name, 0, False, False, True)
            Return True

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Loads the overall Size and Periods of each Cube (Ex-FACTEN).
    ''' It brings the mashed Cube-Sizing data to the Client to Pre-Adapt the Sizing info to the geom.mapping.
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns>
    ''' A Hashtable containing Key = CubeIdx ; Value = the pair of Cube Size and loaded Periods
    ''' </returns>
    ''' <remarks>Mainly used to calculate the FullSize and LoadedPeriods for the Small/Small+Big Cubes</remarks>
    Public Shared Function DTB_CubesSizeAndPeriods(ByVal Request As ClientRequest) As GenericSerializableHashtable(Of Integer, TypedPair(Of CubeSize, CubesLoadedPeriodsType))
        ' Returns each cube's full size together with its loaded periods, keyed by cube index.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)


            Dim AllCubesFullSize As New GenericSerializableHashtable(Of Integer, TypedPair(Of CubeSize, CubesLoadedPeriodsType))
            ' VrbSizing is computed once for the whole database, then read for each key of HDDv.
            Dim VarMap As GenericSerializableHashtable(Of Integer, CubeSize) = BEng_DB.VrbSizing(oStm)

            For Each Idx In oStm.oDtb.HDDv.Keys
                ' VarMap(Idx) expects VrbSizing to hold an entry for every key in HDDv.
                Dim FullSizeAndLoadedPeriods As New BoardUtilities.TypedPair(Of CubeSize, CubesLoadedPeriodsType)(VarMap(Idx), oStm.oDtb.HDDVLoadedPeriods(Idx))
                AllCubesFullSize.Add(Idx, FullSizeAndLoadedPeriods)
            Next
            Return AllCubesFullSize
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try


    End Function


    ''' <summary>
    ''' Defines the Entities Primary Groups
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <param name="DbGroups">A collection of Groups, Items Idxs (ONLY Entity)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_CubeGroupsDefine(ByVal Request As ClientRequest, ByVal DbGroups As List(Of DB_Group)) As ServerResponse
        ' Replaces the database's cube groups with the client's list, saves them to disk and
        ' raises the database version before returning the data dictionary.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            oStm.oDtb.BeXmlDDv.Groups = NetDatabase.WrapGroupsFromClient(DbGroups, Nothing)
            oStm.oDtb.BeXmlDDvSerialize()
            oStm.oDtb.DtbVerSet(0, True)

            Return BEng_DB.BDB_GetDD(oStm, Request)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Defines or redefines one cube under an EXCLUSIVE session. It first fills in versions from
    ''' the creation mode, then maps the cube's sparsity and versioning to a numeric level for
    ''' BDB_VrbDfn. Afterwards it reloads security coordinates when security is active, and returns
    ''' the data dictionary.
    ''' </summary>
    <SoftKill()>
    Public Shared Function DTB_CubeDefine(ByVal Request As ClientRequest _
            , ByVal ThisCube As Cube _
            , ByVal VersionsCreationMode As CubeVersionsCreationMode _
            , ByVal DbGroups As List(Of DB_Group) _
            , ByVal BeamCalling As Boolean _
            , ByVal BeamAutoComplete As Boolean _
            ) As ServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            Dim DBMId As Integer


            ' Auto-Dimensioning facility for Cubes from Versions Enumerator.
            NetDatabase.CubeVersionsAuto(oStm.oDtb, ThisCube, VersionsCreationMode, Nothing, False)

            'Setting VersioningLevel old values
            Dim VersioningLevel As Short = 0
            ' The big-data branch normalizes the cube before the level is computed; cubes with
            ' BigDataMode 0 keep VersioningLevel 0.
            If ThisCube.BigDataMode > 0 Then
                Dim ThisVersion As CubeVersion = ThisCube.Version(0)
                ' With four or fewer dimensions in version 0, SparsityLevel is capped at 1 through
                ' Math.Min; larger cubes keep the level they came with.
                If ThisVersion.Dimensions.Count <= 4 Then ThisCube.SparsityLevel = CType(Math.Min(1, ThisCube.SparsityLevel), CubeSparsityLevel)
                ' Date, Attachment and Text cubes always get VarOff, whatever the client asked
                ' for.
                Select Case ThisCube.DataType
                    Case DataTypeEnum.Date, DataTypeEnum.Attachment, DataTypeEnum.Text
                        ThisCube.VersioningLevel = CubeVersioningLevel.VarOff
                End Select

                ' Maps (sparsity, versioning) to a level: None gives 6 or 2, TopBottom 1 or 3,
                ' MegaSparse 4 or 5, for VarOff or VarOnD. Other pairs leave 0. A numeric cube
                ' with 5 dimensions, TopBottom and VarOnD gets 3.
                Select Case ThisCube.SparsityLevel
                    Case CubeSparsityLevel.None
                        Select Case ThisCube.VersioningLevel
                            Case CubeVersioningLevel.VarOff : VersioningLevel = 6
                            Case CubeVersioningLevel.VarOnD : VersioningLevel = 2
                        End Select
                    Case CubeSparsityLevel.TopBottom
                        Select Case ThisCube.VersioningLevel
                            Case CubeVersioningLevel.VarOff : VersioningLevel = 1
                            Case CubeVersioningLevel.VarOnD : VersioningLevel = 3
                        End Select
                    Case CubeSparsityLevel.MegaSparse
                        Select Case ThisCube.VersioningLevel
                            Case CubeVersioningLevel.VarOff : VersioningLevel = 4
                            Case CubeVersioningLevel.VarOnD : VersioningLevel = 5
                        End Select
                End Select
                ' One or two dimensions override the table above with level 1.
                Select Case ThisVersion.Dimensions.Count
                    Case 1 : VersioningLevel = 1 ' Force Farming...
                    Case 2 : VersioningLevel = 1 ' Force Farming...
                End Select
                ' Only version 0 survives, so a big-data cube reaches BDB_VrbDfn with a single
                ' version.
                If ThisCube.Version.Count > 1 Then
                    Dim KeptVersion = ThisCube.Version(0)
                    ThisCube.Version.Clear()
                    ThisCube.Version.Add(KeptVersion)
                End If

                ' Force Sparsing to FALSE: bigdata cubes are brought complete to the BEngine
                For XreDim As Short = 0 To ThisVersion.Dimensions.Count - 1
                    ' Every dimension of the kept version is marked non-sparse.
                    ThisVersion.Dimensions(XreDim).IsSparse = False
                Next

            End If

            ' The variance modes become a string of initials, one letter per mode other than none;
            ' modes named "Alpha" and "Beta" would give "AB".
            Dim variancesString As String = String.Empty

            'Set variancies string for the BEngine as voluntarily choosen from the BIadmin form
            If Not IsNothing(ThisCube.VarianceModeList) AndAlso ThisCube.VarianceModeList.Count > 0 Then
                For Each ThisVariancy In ThisCube.VarianceModeList
                    If ThisVariancy = VarianceModeEnum.none Then Continue For
                    variancesString &= ThisVariancy.ToString.Substring(0, 1)
                Next
            End If


            ' DBMId is passed uninitialized and is not read again in this method.
            BEng_DB.BDB_VrbDfn(oStm, ThisCube, DbGroups, ThisCube.IsRubberCube, ThisCube.IsRubberCubeWriteEnabled, "", "", False, VersioningLevel, variancesString, DBMId)

            ' Security coordinates are reloaded only when security is active, after the definition
            ' and before the data dictionary is built.
            If BEng_DB.DTBsSecurityActive Then NetSecurity.SecurityReloadCoordinates(oStm.oDtb)
            Return BEng_DB.BDB_GetDD(oStm, Request)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Deletes several cubes in one EXCLUSIVE session. The value returned comes from the last
    ''' CubeDeleteCore call; an empty list returns Nothing.
    ''' </summary>
    Public Shared Function DTB_MultipleCubeDelete(ByVal Request As ClientRequest, ByVal CubeNames As List(Of String), ByVal DbGroups As List(Of DB_Group)) As ServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            ' Use Only for Extraction

            For Each CubeName As String In CubeNames
                ' Each call overwrites the function result, so responses from earlier cubes are
                ' dropped.
                DTB_MultipleCubeDelete = NetDatabase.CubeDeleteCore(Request, CubeName, DbGroups, oStm)
            Next
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function
    ''' <summary>
    ''' Multiple cube define used ONLY in Extraction
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <param name="CubesList"></param>
    ''' <param name="VersionsCreationMode"></param>
    ''' <param name="DbGroups"></param>
    ''' <param name="BeamCalling"></param>
    ''' <param name="BeamAutoComplete"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_MultipleCubeDefine(ByVal Request As ClientRequest _
            , ByVal CubesList As List(Of Cube) _
            , ByVal VersionsCreationMode As CubeVersionsCreationMode _
            , ByVal DbGroups As List(Of DB_Group) _
            , ByVal BeamCalling As Boolean _
            , ByVal BeamAutoComplete As Boolean _
            ) As ServerResponse
        ' Defines several cubes in one EXCLUSIVE session through NetDatabase.CubeDefineCore, then
        ' reloads security coordinates once and returns the data dictionary once, not once per
        ' cube.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            ' Use Only for Extraction

            For Each ThisCube In CubesList
                ' Forces VarOff on every incoming cube before its definition, overriding the
                ' client's setting.
                ThisCube.VersioningLevel = CubeVersioningLevel.VarOff
                NetDatabase.CubeDefineCore(ThisCube, VersionsCreationMode, DbGroups, oStm)
            Next

            If BEng_DB.DTBsSecurityActive Then NetSecurity.SecurityReloadCoordinates(oStm.oDtb)
            Return BEng_DB.BDB_GetDD(oStm, Request)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function


    ''' <summary>
    ''' Converts every eligible small cube to big-data form under an EXCLUSIVE session, optionally
    ''' extracting cubes first, then rebuilds the data dictionary and reloads all cubes.
    ''' </summary>
    <SoftKill()>
    Public Shared Function DTB_CubesMigrate(ByVal Request As ClientRequest, ExtractCubes As Boolean) As ServerResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            ' Prepares the pages to align from MAPSnr0 right after the session opens, before the
            ' license check.
            oStm.SessionDTB.InitializeTenPagesToAlign(oStm.oDtb.MAPSnr0)

            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            If ExtractCubes Then NetProcedure.FLWExtractCube(oStm, New ClientRequestWithFilters(Request), String.Empty, flwMODEnum.PPG, False, "", True, True, False, True)

            'Try to Migrate Small -> Small+Big DataBase
            ' ADAPTED FROM DTB CubeDefine MODIFIED TO ONLY RE-DEFINE ALREADY DEFINED PAGES

            Dim myVersioningLevel As Short = 0 ' force to default: No Variance...user will formally define them

            ' Every migrated cube starts at MegaSparse; the cap below can lower it for small
            ' cubes.
            Dim mySparsityLevel As CubeSparsityLevel = CubeSparsityLevel.MegaSparse
            ' Marks the session as migrating while the cubes are redefined in the loop; the flag
            ' is cleared right after the loop.
            oStm.MigratingCubesToBigBEng = True
            For Each Cube As Cube In oStm.oDtb.DD.Cubes
                ' Cubes already in big-data mode, and Date, Attachment and Text cubes, are skipped
                ' and keep their definitions.
                If Cube.BigDataMode <> 0 Then Continue For ' Skips if its already a BigData
                Select Case Cube.DataType ' Do not convert especial DataTypes
                    Case DataTypeEnum.Date, DataTypeEnum.Attachment, DataTypeEnum.Text
                        Continue For
                End Select
                Dim ThisVersion As CubeVersion = Cube.Version(0)
                Cube.SparsityLevel = mySparsityLevel 'SmallBigInitialSparsityLevel
                ' The same four-dimension cap as DTB_CubeDefine.
                If ThisVersion.Dimensions.Count <= 4 Then Cube.SparsityLevel = CType(Math.Min(1, Cube.SparsityLevel), CubeSparsityLevel)
                Select Case Cube.DataType ' Do not convert especial DataTypes
                    Case DataTypeEnum.Date, DataTypeEnum.Attachment, DataTypeEnum.Text
                        Cube.VersioningLevel = CubeVersioningLevel.VarOff
                    Case Else
                        ' Up to 8 versions gives VarOff, more gives VarOnD. A cube with 10
                        ' versions and 6 dimensions ends MegaSparse/VarOnD, level 5, with only its
                        ' first version kept.
                        If Cube.Version.Count <= 8 Then ' We will adapt the number of Varirancies inside layout procedures
                            Cube.VersioningLevel = CubeVersioningLevel.VarOff
                        Else
                            Cube.VersioningLevel = CubeVersioningLevel.VarOnD
                        End If
                End Select


                Select Case Cube.SparsityLevel
                    Case CubeSparsityLevel.None
                        Select Case Cube.VersioningLevel
                            Case CubeVersioningLevel.VarOff : myVersioningLevel = 6
                            Case CubeVersioningLevel.VarOnD : myVersioningLevel = 2
                        End Select
                    Case CubeSparsityLevel.TopBottom
                        Select Case Cube.VersioningLevel
                            Case CubeVersioningLevel.VarOff : myVersioningLevel = 1
                            Case CubeVersioningLevel.VarOnD : myVersioningLevel = 3
                        End Select
                    Case CubeSparsityLevel.MegaSparse
                        Select Case Cube.VersioningLevel
                            Case CubeVersioningLevel.VarOff : myVersioningLevel = 4
                            Case CubeVersioningLevel.VarOnD : myVersioningLevel = 5
                        End Select
                End Select
                ' As in DTB_CubeDefine, cubes with one or two dimensions get level 1 whatever the
                ' table gave.
                Select Case ThisVersion.Dimensions.Count
                    Case 1 : myVersioningLevel = 1 ' Force Farming...
                    Case 2 : myVersioningLevel = 1 ' Force Farming...
                End Select
                If Cube.Version.Count > 1 Then
                    Dim KeptVersion = Cube.Version(0)
                    Cube.Version.Clear()
                    Cube.Version.Add(KeptVersion)
                End If

                ' The single kept version is marked InRAM before the cube is redefined.
                Cube.Version(0).InRAM = True
                ' No groups are passed and no variance string is given, so existing groups and
                ' variance choices are not changed here.
                BEng_DB.BDB_VrbDfn(oStm, Cube, Nothing, Cube.IsRubberCube, Cube.IsRubberCubeWriteEnabled, String.Empty, String.Empty, False, myVersioningLevel, "", 0)
            Next Cube
            oStm.MigratingCubesToBigBEng = False

            ' Maps each entity's idx to its ItemNr, so DD_Reset rebuilds with the current entity
            ' sizes.
            Dim NewSizes As New Dictionary(Of Integer, Integer)
            For XreE As Short = 1 To oStm.oDtb.DDeNr
                NewSizes.Add(oStm.oDtb.DDe(XreE).idx, oStm.oDtb.DDe(XreE).ItemNr)
            Next
            BEng_DD.DD_Reset(oStm, False, True, False, False, False, NewSizes)
            oStm.oDtb.DtbVerSet(0, True)

            ' The result is taken before the reload below. If FLWallCubesReload throws, the
            ' exception propagates and this value is not returned.
            DTB_CubesMigrate = BEng_DB.BDB_GetDD(oStm, Request)

            'Pages Sparse Align
            NetProcedure.FLWallCubesReload(oStm, Request.DbName, "", "", "", False, True, False, True)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Modifies the Variances of the Cube
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <returns></returns>
    ''' <remarks>
    '''
    '''</remarks>
    <SoftKill()>
    Public Shared Function DTB_CubeDefineVariances(ByVal Request As ClientRequest, ByVal ThisCube As Cube) As ServerResponse
        ' Updates the variance set of a big-data cube. It returns Nothing for a cube that is not
        ' big-data and when the requested set equals the stored one. Variances are matched by the
        ' initial letter of their enum name, as DTB_CubeDefine encodes them.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            If ThisCube.BigDataMode = 0 Then Return Nothing 'va cercato l'idx del biggest non necessariamente il primo DDv.idx = cube.idx
            ' The entry is chosen through GetBiggestDDvByNam, not as the first DDv with the cube's
            ' idx.
            Dim ThisDDv As TYPES_DB.DDvType = oStm.oDtb.DDv(BEng_DD.GetBiggestDDvByNam(oStm.oDtb, ThisCube.Name))
            Dim VariancesHaveChanged As Boolean = False

            ' The sets count as changed when their sizes differ or a requested mode is missing
            ' from the stored list. Stored {X,Y} with requested {Y,X} counts as unchanged.
            If ThisDDv.tenVarianceList.Count <> ThisCube.VarianceModeList.Count Then
                VariancesHaveChanged = True
            ElseIf Not IsNothing(ThisCube.VarianceModeList) AndAlso ThisCube.VarianceModeList.Count > 0 Then
                For Each ThisVar In ThisCube.VarianceModeList
                    If Not ThisDDv.tenVarianceList.Contains(ThisVar) Then
                        VariancesHaveChanged = True
                        Exit For
                    End If
                Next
            End If

            If Not VariancesHaveChanged Then Return Nothing

            Dim VariancesString As String = String.Empty
            If Not IsNothing(ThisCube.VarianceModeList) AndAlso ThisCube.VarianceModeList.Count > 0 Then
                For Each ThisVariancy In ThisCube.VarianceModeList
                    If ThisVariancy = VarianceModeEnum.none Then Continue For
                    VariancesString &= ThisVariancy.ToString.Substring(0, 1)
                Next
            End If


            ' Stores the initial-letter string on the first BeXmlDDv record whose trimmed name
            ' matches, then persists the records.
            For Each ThisDDvBrowse In oStm.oDtb.BeXmlDDv.Records
                If ThisDDvBrowse.nam.Trim = ThisCube.Name.Trim Then
                    ThisDDvBrowse.tenVariances = VariancesString
                    Exit For
                End If
            Next

            oStm.oDtb.BeXmlDDvSerialize()
            ' Adds to tenVarianceList each mode, other than none, whose initial is in the new
            ' string and that is not yet present.
            If Not String.IsNullOrEmpty(VariancesString) Then
                For Each ThisVariance In TYPES_DB.VarianceModeEnumList
                    Dim vv As VarianceModeEnum = ThisVariance

                    If vv <> VarianceModeEnum.none AndAlso VariancesString.Contains(vv.ToString.Substring(0, 1)) AndAlso Not ThisDDv.tenVarianceList.Contains(vv) Then
                        ThisDDv.tenVarianceList.Add(vv)
                    End If
                Next
            End If

            'Rimozione dei Variances vecchi e creazione delle matrici nuovi. Se l'utente ha selezionato Nessuno, allora anche li.
            If Not IsNothing(ThisDDv.tenVarianceList) AndAlso ThisDDv.tenVarianceList.Count > 0 Then
                For Each ThisVariance In TYPES_DB.VarianceModeEnumList
                    Dim vv As VarianceModeEnum = ThisVariance

                    ' A stored mode whose initial is no longer in the string is zeroed, dropped
                    ' from the list and removed from each page dictionary from 0 to MAPSnr0. Type
                    ' 1 cubes also lose it from the S table, types 2 and 4 from the D table.
                    ' Errors on single pages are ignored so the loop reaches every page.
                    If ThisDDv.tenVarianceList.Contains(vv) AndAlso Not VariancesString.Contains(vv.ToString.Substring(0, 1)) Then
                        ThisDDv.BAR5TEN.VarZerator(vv)
                        ThisDDv.tenVarianceList.Remove(vv)
                        For XrePgsnr2 As Short = 0 To CShort(oStm.oDtb.MAPSnr0)
                            Try
                                ThisDDv.BAR5TEN.tenDICS_VAR(XrePgsnr2)(vv) = Nothing : ThisDDv.BAR5TEN.tenDICS_VAR(XrePgsnr2).Remove(vv)
                                Select Case ThisDDv.typ
                                    Case 1 : ThisDDv.BAR5TEN.tenHBMP_S_VAR(XrePgsnr2)(vv) = Nothing : ThisDDv.BAR5TEN.tenHBMP_S_VAR(XrePgsnr2).Remove(vv)
                                    Case 2, 4 : ThisDDv.BAR5TEN.tenHBMP_D_VAR(XrePgsnr2)(vv) = Nothing : ThisDDv.BAR5TEN.tenHBMP_D_VAR(XrePgsnr2).Remove(vv)
                                End Select
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Next
            End If

            'Initializes the variances when at least one is left
            If ThisDDv.tenVarianceList.Count > 0 Then ThisDDv.BAR5TEN.InitializeVariances() : oStm.oDtb.TimerVariancesReset(ThisDDv)

            oStm.oDtb.DtbVerSet(0, True)
            Return BEng_DB.BDB_GetDD(oStm, Request)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try


    End Function


    ''' <summary>
    ''' Deletes a Cube
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <param name="CubeName">The name of the Cube to delete</param>
    ''' <param name="DbGroups"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_CubeDelete(ByVal Request As ClientRequest, CubeName As String, DbGroups As List(Of DB_Group)) As ServerResponse
        ' Deletes a cube, or an expression treated as a cube, together with every expression that
        ' depends on it, then removes the cube record, its protocols and its files, and rebuilds
        ' the data dictionary.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            ' The count before deletion tells Exit00 whether any expression was removed and the
            ' expression store needs saving.
            Dim ExpressionNr As Short = CShort(oStm.oDtb.ExpressionsList.Count)

            Dim ListOfEXPtobeDeletedByKilledCub As New List(Of String)
            ' A name starting with "E" is handled as an expression name. If it is not in
            ' ExpressionsList, the dependency pass is skipped but the cube deletion below still
            ' runs.
            If CubeName.StartsWith("E") Then
                ''Verifica è Un ExprName ( e va quindi visto come cube )
                If oStm.oDtb.ExpressionsList.ContainsKey(CubeName) Then
                    ListOfEXPtobeDeletedByKilledCub.Add(CubeName)
                Else
                    GoTo Exit00
                End If
            Else
                ' Otherwise, each expression with a block named like the cube is queued. With no
                ' expressions at all, the pass is skipped.
                If oStm.oDtb.ExpressionsList.Count > 0 Then
                    For Each exptyp As TYPES_DB.ExpType In oStm.oDtb.ExpressionsList.Values
                        For XreBlkExp As Short = 1 To exptyp.BlockNr
                            If Not IsNothing(exptyp.Block(XreBlkExp)) Then
                                If Not String.IsNullOrEmpty(exptyp.Block(XreBlkExp).nam) Then
                                    If exptyp.Block(XreBlkExp).nam = CubeName Then 'IsExpressionCube
                                        If Not ListOfEXPtobeDeletedByKilledCub.Contains(exptyp.nam) Then ListOfEXPtobeDeletedByKilledCub.Add(exptyp.nam)
                                        'the cube is used in some expression: the expression is added to the list of expressions to delete
                                    End If
                                End If
                            End If
                        Next
                    Next
                Else
                    GoTo Exit00
                End If
            End If
            'handling of PARENT DEPENDENCY from EXPRESSION
            Do
                ' Works on a snapshot so the pending list can grow while it is scanned. If E1 uses
                ' cube C and E2 has E1 as an expression block, the first pass removes E1 and
                ' queues E2, the second removes E2, and the loop ends when the list is empty.
                Dim Exps2DeleteByDeps As New List(Of String)(ListOfEXPtobeDeletedByKilledCub)
                For Each EXP In Exps2DeleteByDeps
                    ' A queued name no longer in ExpressionsList clears the whole pending list,
                    ' which ends the Do loop after this pass.
                    If Not oStm.oDtb.ExpressionsList.ContainsKey(EXP) Then ListOfEXPtobeDeletedByKilledCub.Clear() : Exit For
                    'verify if expressions are in some cubegroups 
                    For Each Group In oStm.oDtb.BeXmlDDv.Groups
                        ' The expression's idx is removed from the first cube group that holds it.
                        If Group.Items.Contains(oStm.oDtb.ExpressionsList(EXP).idx) Then Group.Items.Remove(oStm.oDtb.ExpressionsList(EXP).idx) : Exit For
                    Next
                    Dim exptyp As TYPES_DB.ExpType = oStm.oDtb.ExpressionsList(EXP)
                    'check for other exps which have the name of this expression which has to be deleted by depending expressions
                    For Each exptyp1 As TYPES_DB.ExpType In oStm.oDtb.ExpressionsList.Values
                        exptyp = exptyp1
                        For XreBlkExp As Short = 1 To exptyp.BlockNr
                            If Not IsNothing(exptyp.Block(XreBlkExp)) Then
                                If Not String.IsNullOrEmpty(exptyp.Block(XreBlkExp).nam) Then
                                    If exptyp.Block(XreBlkExp).IsExpression Then
                                        If exptyp.Block(XreBlkExp).nam = EXP AndAlso oStm.oDtb.ExpressionsList.ContainsKey(exptyp.nam) AndAlso Not ListOfEXPtobeDeletedByKilledCub.Contains(exptyp.nam) Then
                                            'parent expression to delete found
                                            ListOfEXPtobeDeletedByKilledCub.Add(exptyp.nam)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ' Each processed expression leaves both the dictionary and the pending list,
                    ' so the loop cannot pick it up again.
                    If oStm.oDtb.ExpressionsList.ContainsKey(EXP) Then oStm.oDtb.ExpressionsList.Remove(EXP)
                    If ListOfEXPtobeDeletedByKilledCub.Contains(EXP) Then ListOfEXPtobeDeletedByKilledCub.Remove(EXP)
                Next
            Loop While ListOfEXPtobeDeletedByKilledCub.Count > 0
Exit00:
            ' Only when some expression was removed: it rewrites Expressions.dat, saves the DD XML
            ' and refreshes the client copy of the cube groups.
            If ExpressionNr <> oStm.oDtb.ExpressionsList.Count Then
                SerializationHelper.SerializeToBinaryFile(oStm.oDtb.ExpressionsList, oStm.oDtb.pathDTB & "\Tools\Expressions.dat")
                oStm.oDtb.BeXmlDDSave(True)
                oStm.oDtb.DD.CubeGroups = NetDatabase.WrapGroupsToClient(oStm.oDtb.BeXmlDDv.Groups) 'needed for erasing protocol if expression is a cubgroup
            End If

            ' Delete Cube xDDv record
            Dim rPrj As New RecordDDv
            rPrj.nam = CubeName

            ' The cube deletion runs as DDv maintenance calls in a fixed order: "remove_nam"
            ' before DD_Close, then "kill_files", then "SecondaFase" with idx 0, then DD_Reset.
            BEng_DB.BeMaintain_DDv(oStm, "remove_nam", rPrj, False, False)
            ' The groups are replaced with the client's list right after the record removal,
            ' overriding the groups refreshed at Exit00.
            oStm.oDtb.BeXmlDDv.Groups = NetDatabase.WrapGroupsFromClient(DbGroups, Nothing)

            ' Protocols that refer to the deleted name are removed before the data dictionary is
            ' closed.
            DReadProtocols.RemoveProtocolsByDeletedNam(oStm, CubeName)

            BEng_DD.DD_Close(oStm, False, True)  'SavEnt

            ' Delete Cube files
            rPrj.nam = CubeName
            BEng_DB.BeMaintain_DDv(oStm, "kill_files", rPrj, False, False)

            'Deletes Cube step2.
            rPrj.nam = CubeName
            rPrj.idx = 0
            BEng_DB.BeMaintain_DDv(oStm, "SecondaFase", rPrj, False, False)

            BEng_DD.DD_Reset(oStm, False, True, True, False, False, Nothing)
            If BEng_DB.DTBsSecurityActive Then NetSecurity.SecurityReloadCoordinates(oStm.oDtb)
            Return BEng_DB.BDB_GetDD(oStm, Request)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Returns the overall Entity relationships
    ''' </summary>
    ''' <param name="Request">An empty request</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_RelationsScan(Request As ClientRequest) As List(Of TypedPair(Of Integer, Integer))
        ' Delegates to DTB_RelationsTopDownScan, which opens its own session; no session is opened
        ' here.
        DTB_RelationsScan = DTB_RelationsTopDownScan(Request)
    End Function

    ''' <summary>
    ''' Returns the overall Entity relationships
    ''' </summary>
    ''' <param name="Request">An empty request</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_RelationsBottomUpScan(Request As ClientRequest) As List(Of TypedPair(Of Integer, Integer))
        ' Returns relationship pairs found bottom-up by BEng_DB under a READ_ONLY session. The
        ' flags are False and the limit is -1, the same arguments as the top-down scan.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            DTB_RelationsBottomUpScan = BEng_DB.BDB_RelationsBottomUp(oStm, False, False, False, -1)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Returns the overall Entity relationships
    ''' </summary>
    ''' <param name="Request">An empty request</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_RelationsTopDownScan(Request As ClientRequest) As List(Of TypedPair(Of Integer, Integer))
        ' The top-down counterpart of DTB_RelationsBottomUpScan, with the same arguments.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            DTB_RelationsTopDownScan = BEng_DB.BDB_RelationsTopDown(oStm, False, False, False, -1)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Returns the IDXs for all the Elements of a certain Relation having the same LessEntityIdx attribute
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <param name="LessEntityIdx">The IDX Attribute of the less Entity</param>
    ''' <param name="MoreEntityIdx">The IDX Attribute of the more Entity</param>
    ''' <param name="Row"></param>
    ''' <param name="RowsNeeded"></param>
    ''' <param name="ResidualOnly"></param>
    ''' <returns></returns>
    ''' <remarks>An Implicit Relation will have no IDXs</remarks>
    Public Shared Function DTB_RelationElementsGetAll(ByVal Request As ClientRequest, LessEntityIdx As Integer, MoreEntityIdx As Integer, Row As Integer, RowsNeeded As Integer, ByVal ResidualOnly As Boolean) As GenericSerializableHashtable(Of Element, Element)
        ' Returns element pairs of one relation, paged by Row and RowsNeeded.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            Dim Res As String
            ' ResidualOnly selects mode "r"; otherwise "a" is passed.
            If ResidualOnly Then Res = "r" Else Res = "a"
            Return BEng_DB.BDB_RelEnt(oStm, LessEntityIdx, MoreEntityIdx, Row, RowsNeeded, Res)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Returns the IDXs for the Elements of a certain Relation having the given Code an Description
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <param name="LessEntityIdx">The IDX Attribute of the less Entity</param>
    ''' <param name="MoreEntityIdx">The IDX Attribute of the more Entity</param>
    ''' <returns></returns>
    ''' <remarks>An Implicit Relation will have no IDXs</remarks>
    Public Shared Function DTB_RelationElementsGetIdx(ByVal Request As ClientRequest, LessEntityIdx As Integer, MoreEntityIdx As Integer) As Integer()
        ' Returns element indexes of one relation using BDB_RelRet in mode "n", under a READ_ONLY
        ' session.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            Return BEng_DB.BDB_RelRet(oStm, LessEntityIdx, MoreEntityIdx, "n")

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function


    ''' <summary>
    ''' Defines the IDXs for a Relation having the given Code an Description
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <param name="LessEntityIdx">The IDX Attribute of the less Entity</param>
    ''' <param name="MoreEntityIdx">The IDX Attribute of the more Entity</param>
    ''' <returns></returns>
    ''' <remarks>An Implicit Relation will remain with no IDXs</remarks>
    <SoftKill()>
    Public Shared Function DTB_RelationElementsSetIdx(Request As ClientRequest, LessEntityIdx As Integer, MoreEntityIdx As Integer, RelatedElements As GenericSerializableHashtable(Of Integer, Integer)) As Boolean
        ' Saves element links of a relation under an EXCLUSIVE session and returns the Boolean
        ' from BDB_RelSav. No license check is made here.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            Return BEng_DB.BDB_RelSav(oStm, LessEntityIdx, MoreEntityIdx, RelatedElements)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Defines the relationship(s) between LessEntityIdx and MoreEntityIdx Entities
    ''' </summary>
    ''' <param name="Request">Technical information of the current user, session and query</param>
    ''' <param name="LessEntityIdx">The ldx of the less Entity having the relationship</param>
    ''' <param name="MoreEntityIdx">The ldx of the more Entity(ties) having the relationship</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_RelationDefine(Request As ClientRequest, LessEntityIdx As Integer, MoreEntityIdx As List(Of Integer)) As ServerResponse
        ' Makes the relationships of LessEntityIdx match the MoreEntityIdx list: links absent from
        ' the list are deleted, new ones are merged, and the in-memory DDr table is rebuilt from
        ' the XML records.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        ' Passed in PreStreamIN's mode position as the plain integer 4; the named locals after it
        ' fill the other positional arguments.
        Dim ThisRecType As Integer = 4
        Dim ClearWaitSem As Boolean = False
        Dim SaveDataToo As Boolean = False
        Dim ClearLastLinkedOperation As Boolean = False
        Dim LastLinkedOperationName As String = ""
        Dim LastLinkedOperationPar As String = ""
        Dim CanProvideDynamicSheetName As Boolean = False
        Dim ResetOperationsBeforeEachOperationCode As Boolean = False
        Dim GotAnImplicitRule As Boolean = False
        Dim NoMoreInCourseOfAction As Boolean = False
        Dim PartialProtocolLaunch As Boolean = False
        Dim SkipDefaultReset As Boolean = False
        Dim ExtraOption As Boolean = False
        Dim CliLay As CoreLayout = Nothing

        ' Runs before the Try, so an exception from PreStreamIN or the license check skips the
        ' Finally block: no DD_ResetE1, no BDB_GetDD and no PreStreamOUT for this call.
        Result = Z_Users.PreStreamIN(oStm, Request, ThisRecType, ClearWaitSem, SaveDataToo, ClearLastLinkedOperation, LastLinkedOperationName, LastLinkedOperationPar, CanProvideDynamicSheetName, CliLay, ResetOperationsBeforeEachOperationCode, GotAnImplicitRule, NoMoreInCourseOfAction, PartialProtocolLaunch, SkipDefaultReset, ExtraOption, Nothing)
        LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
        Dim ToClientResp As New ServerResponse

        Try 'Try SURROUNDING operations (needed to reset mem and lessidx)

            'Check for duplicates
            Dim Duplicate As Boolean = False
            Dim DuplicateRemove As Boolean = False

            'Check for non-warned Relations + Building LastWareness 
            If IsNothing(MoreEntityIdx) Then
                ' A list of Nothing becomes [0] and sets Duplicate, so no new link is defined, and
                ' every existing link of LessEntityIdx whose more index is not 0 is deleted.
                Duplicate = True
                MoreEntityIdx = New List(Of Integer)
                MoreEntityIdx.Add(0)
            End If

            ' Existing links of this less entity missing from the new list are deleted and logged
            ' "RR". With existing 3→5 and 3→6 and a new list [5, 8], 3→6 is removed, 3→8 is added
            ' below, and 3→5 stays.
            For XreRelat As Integer = 1 To oStm.oDtb.DDrNr ' Already Defined Disappeared Relationships
                If oStm.oDtb.DDr(XreRelat).idxl = LessEntityIdx Then
                    Dim Found As Boolean = False
                    For XreMof As Integer = 0 To MoreEntityIdx.Count - 1
                        If oStm.oDtb.DDr(XreRelat).idxm = MoreEntityIdx(XreMof) Then Found = True
                    Next
                    If Not Found Then ' Already Defined Disappeared Relationships
                        DuplicateRemove = True
                        BEng_DB.BeMaintain_DDr(oStm, "delete", oStm.oDtb.DDr(XreRelat).idxl, oStm.oDtb.DDr(XreRelat).idxm, 0, 0, False)
                        BEng_Utils.DtbLogSet(oStm, "RR", "Relation Removed", False, Trim(oStm.oDtb.DDe(oStm.oDtb.EntTbl(LessEntityIdx)).est) & " / " & Trim(oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(XreRelat).idxm)).est), "", 0, 0, 0, 0, "", "")
                    End If
                End If
            Next

            'Declares Relation NOT existed before
            If Not Duplicate Then
                ' Each more index with no XML record for the less/more pair is merged and logged
                ' "RD"; pairs already recorded are left alone.
                For XreRelation As Integer = 0 To MoreEntityIdx.Count - 1
                    'Exists? 
                    Dim found As Boolean = False
                    For Each ThisReln In oStm.oDtb.BeXmlDDr.Records
                        If ThisReln.lessidx = LessEntityIdx And ThisReln.moreidx = MoreEntityIdx(XreRelation) Then found = True : Exit For
                    Next
                    'If Not Exists then define it
                    If Not found Then
                        DuplicateRemove = True
                        BEng_DB.BeMaintain_DDr(oStm, "merge", LessEntityIdx, MoreEntityIdx(XreRelation), 0, 0, False)
                        BEng_Utils.DtbLogSet(oStm, "RD", "Relation Defined", False, Trim(oStm.oDtb.DDe(oStm.oDtb.EntTbl(LessEntityIdx)).est) & " / " & Trim(oStm.oDtb.DDe(oStm.oDtb.EntTbl(MoreEntityIdx(XreRelation))).est), "", 0, 0, 0, 0, "", "")
                    End If
                Next
            End If

            'Aligns between DDr and BEng.XML; If a relation exists in the XML only, nothing happens. 
            'If it happens in the .xml protocol only and it's an old relation is deleted (above). Just delete it
            'If it happens in the .xml protocol only and it's a new relation, it just is defined 
            ''Adapt the DDr asset to the BEng.Xml version (if needed)
            If DuplicateRemove Or Not oStm.oDtb.DDrNr = oStm.oDtb.BeXmlDDr.Records.Count Then
                ' The DDr array is rebuilt from BeXmlDDr when anything changed or the counts
                ' differ. It is 1-based, and ReDim to DDrNr gives DDrNr+1 slots with slot 0
                ' unused.
                oStm.oDtb.DDrNr = CShort(oStm.oDtb.BeXmlDDr.Records.Count)
                ReDim oStm.oDtb.DDr(oStm.oDtb.DDrNr)
                For XreDDR As Short = 1 To oStm.oDtb.DDrNr
                    With oStm.oDtb.BeXmlDDr.Records(XreDDR - 1)
                        oStm.oDtb.DDr(XreDDR).idxl = .lessidx
                        oStm.oDtb.DDr(XreDDR).idxm = .moreidx
                        oStm.oDtb.DDr(XreDDR).offs = .offs
                    End With
                Next
            End If


            'brings relations change to the layout tables, helps to find bugs
            SelectModule.DiagramCalc(oStm)
            ' Runs after the DDr rebuild, inside the Try, so the diagram and the special time
            ' functions see the new relation set.
            BEng_DD.DDTimeFunctionSpecial(oStm)
        Catch
            ' Any error in the steps above is cleared; the Finally block still runs the
            ' consistency reset and returns a data dictionary.
            Err.Clear() 'Nothing!
        Finally

            Try
                'to make db consistent even in case of logical crash
                BEng_DD.DDramR1(oStm.oDtb)
                ' Resets only the less entity, and errors from these two calls are ignored, so the
                ' response is built even if they fail.
                BEng_DD.DD_ResetE1(oStm, LessEntityIdx, False)
            Catch ex As Exception
            End Try

            ' WARNING: That procedure is necessary STILL and USED for Travel, Flowstep, Expargs, etc. MUST BE REVISED BEFORE USING IT FOR SOMETHING ELSE!!!!
            ToClientResp = BEng_DB.BDB_GetDD(oStm, Request)
            ' PreStreamOUT comes last in Finally, after the response has been built from the
            ' session.
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
        Return ToClientResp
    End Function
    ''' <summary>
    ''' Used by bdb_file.rec for compatibility. Its quite obsolete method since it is based upon the idx of entities three code which ARE RELATIVE!!! only to that ideografic position, not to the entities
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <param name="EntityIdx"></param>
    ''' <param name="ElementsLst"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_EntityElementsSet(ByVal Request As ClientRequest, ByVal EntityIdx As Integer, ByVal ElementsLst As List(Of TypedPair(Of Element, DBActionEnum))) As ServerResponse
        ' Inserts, updates or deletes elements of one entity under legacy On Error handling. Any
        ' runtime error jumps to Exit03, which marks DtbStr "KO". Success sets "OK", and an empty
        ' list sets "KK" and goes straight to the cleanup at Exit004.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue
        ' Session setup and license check run before the error handler is installed, so their
        ' exceptions propagate normally and no PreStreamOUT runs.
        Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
        LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

        Dim Resp As New ServerResponse
        Dim EntIdx As Short
        Dim ElementIdx As Integer
        Dim ElementCode As String
        Dim ElementDesc As String
        Dim oldcod As String
        Dim oldlong As String
        Dim newcod As String
        Dim newlong As String
        Dim CodChgs As Boolean = False
        Dim SortChgs As Boolean = False

        Dim Prev_wde As Integer
        Dim Prev_wco As Integer
        Dim IsTrue As Boolean
        Dim WriteAfter As Boolean

        '******************
        On Error GoTo Exit03  'This prevets the reuse in the original Ramdisk Element if this procedure could not execute ENTxxxWrite
        '******************

        If ElementsLst.Count = 0 Then BEng_DB.DtbStr = "KK" : GoTo Exit004

        ' Refreshes EntTbl before the lookup below maps EntityIdx to the entity position EntIdx.
        BEng_DD.EntTblSet(oStm)

        EntIdx = oStm.oDtb.EntTbl(EntityIdx)
        ' With replication, the entity is set up before any element is touched, here with the
        ' resolved EntIdx rather than 0.
        If oStm.oDtb.HasReplication Then BEng_DD.EntityOriginalSet(oStm.oDtb, EntityIdx, EntIdx)
        BEng_DD.ENTindex(oStm, EntIdx)  'controlla se bisogna ricaricare la trasposta locale

        ' The current widths seed the running maximums, so the widths can only grow in this call.
        Prev_wde = oStm.oDtb.ENT(EntIdx).wde
        Prev_wco = oStm.oDtb.ENT(EntIdx).wco

        For Each ElementsItem As TypedPair(Of Element, DBActionEnum) In ElementsLst
            ElementIdx = ElementsItem.First.Idx
            ElementCode = RTrim(ElementsItem.First.Code)
            ElementDesc = RTrim(ElementsItem.First.Description)

            ' Entries whose code is empty after RTrim are skipped entirely and do not count toward
            ' the widths.
            If ElementCode = "" Then Continue For

            Select Case ElementsItem.Second
                'Add the element to the Entity if not already existing ;
                'If yes, updates its internal code
                Case DBActionEnum.Insert
                    ' An insert always flags a sort change. BCodMerge adds the code, or updates it
                    ' when it already exists.
                    SortChgs = True
                    oStm.oDtb.ENT(EntIdx).BCodMerge(oStm, ElementCode, True, IsTrue, ElementDesc, True, True, True, CodChgs, WriteAfter, False, False, False, 0)
                Case DBActionEnum.Update
                    ' Updates and deletes look the element up by idx, so the code index must be
                    ' switched to idx before BIdxSeek.
                    oStm.SessionDTB.oEnt(EntIdx).Index = TYPES_DB.ENTindexEnum.idx
                    oStm.oDtb.ENT(EntIdx).BIdxSeek(oStm, ElementIdx)

                    If Not oStm.SessionDTB.oEnt(EntIdx).NoMatch Then
                        oldcod = RTrim(oStm.oDtb.ENT(EntIdx).B_CodeGet(oStm))
                        newcod = RTrim(ElementCode)
                        If oldcod <> newcod Then
                            ' A code rename flags a sort change only when the entity is sorted by
                            ' code (srt 1); a description rename only when it is sorted by
                            ' description (srt 2).
                            If oStm.oDtb.DDe(EntIdx).srt = 1 Then SortChgs = True
                            oStm.oDtb.ENT(EntIdx).BRenameCod(oStm, ElementIdx, oldcod, newcod)
                            oStm.oDtb.ENT(EntIdx).BIdxSeek(oStm, ElementIdx)
                        End If

                        ' A blank description in the request leaves the stored description
                        ' unchanged.
                        If Trim(ElementDesc) <> String.Empty Then
                            oldlong = RTrim(oStm.oDtb.ENT(EntIdx).B_DescGet(oStm, False))
                            newlong = RTrim(ElementDesc)
                            If oldlong <> newlong Then
                                If oStm.oDtb.DDe(EntIdx).srt = 2 Then SortChgs = True
                                oStm.oDtb.ENT(EntIdx).BRenameDes(oStm, ElementIdx, oldlong, newlong)
                                oStm.oDtb.ENT(EntIdx).BIdxSeek(oStm, ElementIdx)
                            End If
                        End If
                    End If
                    oStm.oDtb.ENT(EntIdx).BIdxSeek(oStm, ElementIdx)

                    'Remove the current element if maching the given code
                Case DBActionEnum.Delete
                    ''Note:  no check for address for Datailed Entities (reassignment)
                    SortChgs = True
                    oStm.SessionDTB.oEnt(EntIdx).Index = TYPES_DB.ENTindexEnum.idx
                    oStm.oDtb.ENT(EntIdx).BIdxSeek(oStm, ElementIdx)

                    If Not oStm.SessionDTB.oEnt(EntIdx).NoMatch Then
                        Dim EntIdx2 As Short = EntIdx

                        ' Deletes by idx through BEngIdxDelete and marks the entity record Dirty;
                        ' an idx with no match is skipped.
                        BEng_DB.BEngIdxDelete(oStm, EntIdx2, ElementIdx)        ' ... write idx = -1

                        oStm.oDtb.DDe(EntIdx).Dirty = True
                    End If

            End Select

            ' The widths grow to the longest code and description seen; width 6 and codes of
            ' length 4 and 9 end at 9.
            Prev_wde = Math.Max(Prev_wde, ElementDesc.Length)
            Prev_wco = Math.Max(Prev_wco, ElementCode.Length)

        Next

        If oStm.oDtb.ENT(EntIdx).wde < Prev_wde Then oStm.oDtb.ENT(EntIdx).wde = CShort(Prev_wde)
        If oStm.oDtb.ENT(EntIdx).wco < Prev_wco Then oStm.oDtb.ENT(EntIdx).wco = CShort(Prev_wco)

        ' After the loop, the entity is reset, its DDe record is saved with "edit" and the change
        ' is logged "EM", once for the whole list.
        BEng_DD.DD_ResetE2(oStm, EntIdx)
        BEng_DB.BeMaintain_DDe(oStm, "edit", EntIdx, 0)
        BEng_Utils.DtbLogSet(oStm, "EM", "Entity Modified", False, Trim(oStm.oDtb.DDe(EntIdx).est), "", 0, 0, 0, 0, "", "")

        BEng_DB.DtbStr = "OK"
        GoTo Exit004

' Reached on any runtime error after the handler was installed. From here on errors are ignored,
' and the cleanup below still runs.
Exit03:

        On Error Resume Next 'If there is an error we cannot do nothing

        Err.Clear()
        BEng_DB.DtbStr = "KO"

Exit004:
        On Error Resume Next 'If there is an error we cannot do nothing
        ' The shared cleanup for success, error and empty input: it recomputes the widths, resets
        ' the entity with the collected sort flag, builds the response and closes the session.
        oStm.oDtb.ENT(EntIdx).ResetCodeDescWidth(oStm.oDtb, False)
        BEng_DD.DD_ResetE1(oStm, EntityIdx, SortChgs)
        Resp = BEng_DB.BDB_GetDD(oStm, Request)
        Z_Users.PreStreamOUT(Request, oStm, Result)
        Return Resp

    End Function

    <SoftKill()>
    Public Shared Function DTB_EntitiesDefinitionSet(ByVal Request As ClientRequest, ByVal DbGroups As List(Of DB_Group), ByVal DbEntities As GenericSerializableHashtable(Of CoreEntity, DBActionEnum), ByVal CutOff As Integer, ByVal EntitiesBooster As Boolean) As ServerResponse
        ' Applies the client's entity definitions and groups through NetDatabase, then makes sure
        ' the time function tables exist and are saved when affected.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            NetDatabase.DTBEntitiesDefinitionSet(oStm, DbGroups, DbEntities, CutOff, EntitiesBooster)
            ' The special time functions are initialized only when the database has no custom time
            ' entity properties yet.
            If IsNothing(oStm.oDtb.CustomTimeEntityProperties) OrElse oStm.oDtb.CustomTimeEntityProperties.Count = 0 Then
                BEng_DD.DDTimeFunctionSpecialInitialize(oStm.oDtb, True)
            End If
            Try
                Dim NeedsSave As Boolean = False
                For Each Ent As CoreEntity In DbEntities.Keys
                    ' Any submitted entity with Idx 10 or lower triggers
                    ' DDTimeFunctionSpecialSave. Errors in this step are dropped so the
                    ' definitions above stay applied.
                    If Ent.Idx <= 10 Then
                        NeedsSave = True
                        Exit For
                    End If
                Next
                If NeedsSave Then
                    BEng_DD.DDTimeFunctionSpecialSave(oStm.oDtb, DbEntities)
                End If
            Catch ex As Exception

            End Try

            If BEng_DB.DTBsSecurityActive Then NetSecurity.SecurityReloadCoordinates(oStm.oDtb)

            Return BEng_DB.BDB_GetDD(oStm, Request)
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    <SoftKill()>
    Public Shared Function DTB_TimeSet(ByVal Request As ClientRequest, ByVal DbTime As DBManagement.DBManager_TimeProperties, ByVal DtbCreate As Boolean) As ServerResponse
        ' Creates a database, or changes the time settings of an existing one. DtbCreate is also
        ' passed as PreStreamIN's fifth argument.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            'Starts Transaction
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, DtbCreate, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)
            If DtbCreate Then
                ' After creating the files, the database is loaded into BEng_DB.oStmMain. Only
                ' when BDB_Load returns True does the session switch to it and register it in DTBs
                ' under Request.DbName.
                NetDatabase.DTBCreateNew(oStm, Request.DbName, DbTime)

                'When we add a new DB we must follow the same procedure of BP_Connection
                If BEng_DB.BDB_Load(BEng_DB.oStmMain, Request.DbName, True, "", False) Then
                    oStm.oDtb = BEng_DB.oStmMain.oDtb
                    BEng_DB.DTBs.Add(Request.DbName, BEng_DB.oStmMain.oDtb)
                End If
            Else
                'That code is intended to work only in Modify mode
                NetDatabase.DTBTimeSet(oStm, Request, DbTime)
            End If

            Dim ToClientResp As New ServerResponse

            Return BEng_DB.BDB_GetDD(oStm, Request)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Deleted a DB from disk.
    ''' Reassigns to the client the lists of available DBs.
    ''' </summary>
    ''' <param name="Request">Contains the name of a certain DB</param>
    ''' <returns>lists of DBs</returns>
    ''' <remarks></remarks>
    Public Shared Function DTB_DeleteDataBase(ByVal Request As ClientRequest) As DataBaseMaintenanceResponse
        ' Unloads the database, deletes its .hbmp folder recursively and returns the refreshed
        ' list of available databases.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, True, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            NetDatabase.DTBUnload(Request.DbName, True)

            ' Runs after DTBUnload, so the folder is removed only once the database is out of
            ' memory. Request.DbName is joined straight into the path.
            Directory.Delete(BEng_DB.pathBASE & "\Database\" & Request.DbName & ".hbmp", True)
            ' The list of folders already made is cleared, so later MkFolder calls do not skip
            ' folders that no longer exist.
            BEng_DB.MkFolderListDone.Clear()
            BEng_DB.DtbList = Z_Users.DtbListGet()

            Return New DataBaseMaintenanceResponse With {.AvailableDatabases = BEng_DB.DtbList}
        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    ''' <summary>
    ''' Rename a DB from disk.
    ''' Reassigns to the client the lists of available DBs.
    ''' </summary>
    ''' <param name="Request">Contains the name of currnet DB</param>
    ''' <param name="NewName">contains the name to use</param>
    ''' <returns>lists of DBs</returns>
    ''' <remarks></remarks>
    <SoftKill()>
    Public Shared Function DTB_RenameDataBase(ByVal Request As ClientRequest, ByVal NewName As String) As DataBaseMaintenanceResponse
        ' Unloads the database, moves its .hbmp folder to the new name and returns the refreshed
        ' database list.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.EXCLUSIVE, False, True, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)
            LicenseLevelCheck(oStm.oUsr, CType(0, Security.LicenseType), False)

            NetDatabase.DTBUnload(Request.DbName, True)

            ' The target goes through CombineInFolder, so a NewName that resolves outside the
            ' Database folder throws. Directory.Move also throws if the target folder already
            ' exists.
            Directory.Move(BEng_DB.pathBASE & "\Database\" & Request.DbName & ".hbmp", CombineInFolder(BEng_DB.pathBASE & "\Database\", NewName & ".hbmp"))
            BEng_DB.MkFolderListDone.Clear()
            BEng_DB.DtbList = Z_Users.DtbListGet()

            Return New DataBaseMaintenanceResponse With {.AvailableDatabases = BEng_DB.DtbList}

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try

    End Function

    Public Shared Function DTB_TimeGet(ByVal Request As ClientRequest) As DBManager_TimeProperties
        ' Returns the database header's time properties converted by NetDatabase.WrapTimeSC, under
        ' a READ_ONLY session.
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim Result As InnedModeEnum = InnedModeEnum.NoValue

        Try
            Result = Z_Users.PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, "", "", False, Nothing, False, False, False, False, False, False, Nothing)

            Dim MyTime As New BoardSharedStructures.DBManagement.DBManager_TimeProperties
            Dim myLocalTimeSc As New DtbTimePropertiesClass
            Return NetDatabase.WrapTimeSC(oStm.oDtb.BeXmlHDR.TimeProperties)

        Finally
            Z_Users.PreStreamOUT(Request, oStm, Result)
        End Try
    End Function

    ''' <summary>
    ''' Joins a base folder and a file name and rejects names that would resolve outside that
    ''' folder, such as "..\..\x.beam".
    ''' </summary>
    Private Shared Function CombineInFolder(ByVal BaseFolder As String, ByVal FileName As String) As String
        ' Plain concatenation with no separator added, so callers pass BaseFolder ending in a
        ' backslash. The unnormalized string is what is returned.
        Dim FullPath As String = BaseFolder & FileName
        ' The trailing separator is trimmed and added back once, so base "C:\D\Beam\Predictive"
        ' does not accept "C:\D\Beam\PredictiveX\f".
        Dim RootPath As String = IO.Path.GetFullPath(BaseFolder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        ' The check compares canonical full paths, ignoring case. "Q1.beam" under
        ' "C:\D\Beam\Predictive\" passes, while "..\..\x.beam" resolves to "C:\D\x.beam" and
        ' throws ArgumentException.
        If Not IO.Path.GetFullPath(FullPath).StartsWith(RootPath, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid file name: " & FileName)
        End If
        Return FullPath
    End Function

End Class
