Imports System.Text
Imports TYPES_DB
Imports System.IO
Imports TYPES_DREAD
Imports BoardUtilities
Imports System.Runtime.CompilerServices
Imports BoardSharedStructures
Imports System.Collections.Concurrent
Imports BoardSharedStructures.Security
Imports System.Runtime.InteropServices

''' <summary>
''' Holds only shared functions and keeps no fields of its own. All state lives on the oStm passed
''' in and in the shared objects it reaches, such as BEng_DB.DTBs and the NetSecurity master tables.
''' </summary>
Public NotInheritable Class NetProcedure

#Region "Mgt Saving Db / InMemory"

    ''' <summary>
    ''' Saves the pending entity and cube changes either for every loaded database or only for the
    ''' one named in the request. The response carries no filters and no DD; it only goes through
    ''' the usual finalize step.
    ''' </summary>
    Public Shared Function FLWSavePendingChanges(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequest, SaveAllDBs As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        If SaveAllDBs Then
            For Each oDtb In BEng_DB.DTBs.Values
                ' The lock is taken per database and held across both saves, so anything else that
                ' locks the same SLK_PENDING_CHANGES object sees either both saves or neither.
                SyncLock oDtb.SLK_PENDING_CHANGES
                    oDtb.ENT5bookedSaveDTB(True)
                    oDtb.BAR5bookedSaveDTB(True)
                End SyncLock
            Next
        Else
            ' A database name that is not loaded is skipped without an error, and the caller still
            ' gets a normal finalized response.
            If BEng_DB.DTBs.ContainsKey(Request.DbName) Then
                Dim oDtb As COMMON_TYPES_D.oDtbType
                oDtb = BEng_DB.DTBs(Request.DbName)
                SyncLock oDtb.SLK_PENDING_CHANGES
                    oDtb.ENT5bookedSaveDTB(True)
                    oDtb.BAR5bookedSaveDTB(True)
                End SyncLock
            End If
        End If
        ' This handler returns no filters and no DD, so both are cleared before finalizing. The
        ' handlers below repeat this pattern.
        Response.ServerFilters = Nothing
        Response.DD = Nothing
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
        Return Response
    End Function
#End Region


#Region "DataMart"
    ''' <summary>
    ''' Chooses one of three modes. If DataMartEntityIdx &gt; 0, it builds one datamart per selected
    ''' member of that entity. Otherwise, if DataMartUsersList is non-empty, it builds one datamart
    ''' per listed user under that user's database profile. Otherwise it builds a single datamart
    ''' named DataMartName. Each datamart gets a Dataset folder filled by FLWExtractCube and a
    ''' `.hbmp` database folder filled with the source `.dat` files and the selected entity members.
    ''' FLWdataMartCreateDo then loads that folder and reloads the extracted cubes.
    ''' </summary>
    Public Shared Function FLWdataMartCreate(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, ProcedureName As String, ServerSideProcedureUserName As String, DataMartName As String, DataMartEntityIdx As Integer, DataMartUsersList As List(Of String), DataMartPath As String, FromYear As Short, ToYear As Short, DbReplace As Boolean, UseDatamartPath As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Dim oDtbBackUp As COMMON_TYPES_D.oDtbType
        Dim oSctBackUp As oSctType = New oSctType()
        Try
            ' FLWdataMartCreateDo replaces oStm.oDtb and oStm.SessionDTB. The source database and
            ' a Z_Users.Clone of the security object are therefore captured here so that the
            ' Finally block can put them back.
            oDtbBackUp = oStm.oDtb
            oSctBackUp = CType(Z_Users.Clone(oStm.SessionDTB.oSct), oSctType)
            Dim DataMartsList As New List(Of String)
            Dim DtbTimeProperties As New DtbTimePropertiesClass()
            ' The source database's time properties are captured before any switch happens. They
            ' are passed unchanged to every FLWdataMartCreateDo call.
            DtbTimeProperties = CType(Z_Users.Clone(oStm.oDtb.BeXmlHDR.TimeProperties), DtbTimePropertiesClass)

            ' The request's selection is applied once and pushed. In the per-member and per-user
            ' loops, each iteration's Finally block calls SelPush "Pop".
            AnswerSel(oStm, Request, Response)
            Call SelPush(oStm, "Push")

            If DataMartEntityIdx > 0 Then

                ' The set compares names case-insensitively. If a sanitized name repeats, the row
                ' index is appended. For example, "North/East" becomes "North_East" because '/' is
                ' an invalid file name character. A second member at row 57 that also sanitizes to
                ' "North_East" becomes "North_East57".
                Dim DataMartNames As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
                Dim iEnt As Short = oStm.oDtb.EntTbl(DataMartEntityIdx)
                ' Walks every row of the entity from IdxMin to IdxMax, but only rows that pass
                ' SelStatusQuery, the current selection, become datamarts.
                For iRowEnt As Integer = oStm.oDtb.ENT(iEnt).IdxMin To oStm.oDtb.ENT(iEnt).IdxMax
                    If SelStatusQuery(oStm, iEnt, iRowEnt) Then

                        ' BIdxSeek positions the entity on this row, so the B_DescGet and
                        ' B_CodeGet calls below read this member.
                        oStm.oDtb.ENT(iEnt).BIdxSeek(oStm, iRowEnt)
                        DataMartName = String.Empty
                        ' The description is used only when the entity has a description width
                        ' (wde > 0) and a non-empty description list. Otherwise the code is used.
                        ' A member whose trimmed name is empty is skipped entirely.
                        If oStm.oDtb.DDe(iEnt).wde > 0 AndAlso Not IsNothing(oStm.oDtb.ENT(iEnt).XCDR.lstDES) AndAlso oStm.oDtb.ENT(iEnt).XCDR.lstDES_Count > 0 Then
                            DataMartName = Trim(oStm.oDtb.ENT(iEnt).B_DescGet(oStm, False))
                        Else
                            DataMartName = Trim(oStm.oDtb.ENT(iEnt).B_CodeGet(oStm))
                        End If
                        If Not String.IsNullOrEmpty(DataMartName) Then
                            Try


                                For Each s As Char In (Path.GetInvalidFileNameChars())
                                    DataMartName = DataMartName.Replace(s.ToString(), "_")
                                Next
                                If DataMartNames.Contains(DataMartName) Then DataMartName += iRowEnt.ToString()
                                DataMartNames.Add(DataMartName)
                                ' SelKeep narrows the selection to this one member.
                                ' FileEntSaveSelect and FLWExtractCube, which run later in this
                                ' iteration, therefore see only that member's data.
                                Call SelKeep(oStm, iEnt, iRowEnt)

                                ' With UseDatamartPath, the database goes to
                                ' `Datamart\<name>\<DbName>`. Otherwise the name is prefixed with
                                ' the database name and the database goes to `Database\<DbName>
                                ' <name>`. For example, DbName "Sales" and member "North" give
                                ' `Datamart\North\Sales` or `Database\Sales North`. The Dataset
                                ' folder uses the same DataMartName, so it is `Dataset\North` or
                                ' `Dataset\Sales North`.
                                If UseDatamartPath Then
                                    DataMartPath = pathBASE & "\Datamart\" & DataMartName & "\" & Request.DbName
                                Else
                                    DataMartName = Request.DbName & " " & DataMartName
                                    DataMartPath = pathBASE & "\Database\" & DataMartName
                                End If
                                Dim destPathFiles As String
                                destPathFiles = pathBASE & "\Dataset\" & DataMartName
                                ' MkFolder is followed by an existence check, so a folder that
                                ' could not be created surfaces as Folder_does_not_exists instead
                                ' of failing later inside the extraction.
                                MkFolder(destPathFiles)

                                If Not Directory.Exists(destPathFiles) Then
                                    Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
                                End If

                                ' The `.hbmp` folder and its Vectors subfolder are emptied if they
                                ' already exist, and created otherwise. Nothing left over from an
                                ' earlier build of the same name stays in them.
                                Dim dbPathBase As String = DataMartPath & ".hbmp"
                                If Directory.Exists(dbPathBase) Then
                                    Call FileKill(dbPathBase & "\*.*")
                                Else
                                    Call MkFolder(dbPathBase)
                                End If
                                If Directory.Exists(dbPathBase & "\Vectors") Then
                                    Call FileKill(dbPathBase & "\Vectors\*.*")
                                Else
                                    Call MkFolder(dbPathBase & "\Vectors")
                                End If

                                ' File.Copy is called without overwrite, so it relies on the
                                ' FileKill above having emptied the target folder. A leftover file
                                ' with the same name would make the copy throw.
                                For Each fileName In Directory.GetFiles(oStm.oDtb.pathDbNam, "*.dat")
                                    File.Copy(fileName, dbPathBase & "\" & Path.GetFileName(fileName))
                                Next
                                ' Every entity from 1 to DDeNr writes its currently selected
                                ' members into the new database folder, so the datamart holds only
                                ' the members kept by the selection.
                                For t As Short = 1 To oStm.oDtb.DDeNr
                                    oStm.oDtb.ENT(t).FileEntSaveSelect(oStm, dbPathBase & "\")
                                Next

                                ' Extracts all cube versions under `destPathFiles\All\Cubes` as
                                ' tab-delimited floating-point files. AvoidSel is True, so the
                                ' member selection narrowed above is used instead of the
                                ' request's.
                                FLWExtractCube(oStm, Request, String.Empty, 0, False, destPathFiles, True, True, True)
                                ' Loading is deferred to the loop below. FLWdataMartCreateDo
                                ' replaces oStm.oDtb, and every extraction must still read from
                                ' the source database.
                                DataMartsList.Add(DataMartName)
                            Catch ex As Exception
                                ' The exception is rethrown unchanged here; the outer Catch wraps
                                ' it in a BoardServerException.
                                Throw

                            Finally
                                Call SelPush(oStm, "Pop")
                            End Try

                        End If

                    End If
                Next

                ' DataMartsList already holds the final names, including the database prefix in
                ' Database mode, so no prefix is added here. The Datamart parent folder is created
                ' before the load in that mode.
                For Each DataMartName In DataMartsList
                    If UseDatamartPath Then
                        MkFolder(pathBASE & "\Datamart\" & DataMartName)
                        DataMartPath = pathBASE & "\Datamart\" & DataMartName & "\" & Request.DbName
                    Else
                        DataMartPath = pathBASE & "\Database\" & DataMartName
                    End If

                    Dim DatasetPath As String
                    DatasetPath = pathBASE & "\Dataset\" & DataMartName
                    ' Each call loads the prepared `.hbmp` folder into oStm as a new database and
                    ' reloads the cube files from its Dataset folder.
                    Call FLWdataMartCreateDo(oStm, ProcedureName, ServerSideProcedureUserName, DataMartName, 0, Nothing, DatasetPath, DataMartPath, DtbTimeProperties, FromYear, ToYear, DbReplace)
                Next
            Else
                ' Per-user mode. Each listed user is looked up in the master authentication
                ' objects. A user is kept only when their CommonProfile names a known master
                ' profile. DtbProfile stays empty when that profile has no entry for the current
                ' database.
                If Not IsNothing(DataMartUsersList) AndAlso DataMartUsersList.Count > 0 Then
                    Dim SctsList As New List(Of BoardUtilities.TypedPairFast(Of String, String))
                    If Not IsNothing(NetSecurity.MasterAuthenticationObjects) AndAlso NetSecurity.MasterAuthenticationObjects.Count > 0 Then

                        For Each AO In DataMartUsersList
                            Dim Procces As BoardSharedStructures.Security.BoardUser = CType(NetSecurity.MasterAuthenticationObjects(AO), BoardSharedStructures.Security.BoardUser)
                            If Not IsNothing(NetSecurity.MasterProfiles) AndAlso Not String.IsNullOrEmpty(Procces.CommonProfile) Then
                                If NetSecurity.MasterProfiles.ContainsKey(Procces.CommonProfile) Then
                                    Dim prfl As New BoardSharedStructures.Security.BoardSecurityProfile
                                    prfl = NetSecurity.MasterProfiles(Procces.CommonProfile)
                                    Dim DtbProfile As String = String.Empty
                                    ' DatabaseProfiles.Contains is checked first. The pair list is
                                    ' then scanned for the first pair whose First equals the
                                    ' database name, and that pair's Second is taken as the
                                    ' profile name.
                                    If prfl.DatabaseProfiles.Contains(oStm.oDtb.DbNam) Then
                                        For Each dtb In prfl.DatabaseProfilesList
                                            If dtb.First = oStm.oDtb.DbNam Then
                                                DtbProfile = dtb.Second
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    Dim newItem As New BoardUtilities.TypedPairFast(Of String, String)(AO, DtbProfile)
                                    SctsList.Add(newItem)
                                End If
                            End If
                        Next


                    End If
                    ' Raised when no user qualified. This includes the case where the master
                    ' authentication table is empty or missing.
                    If SctsList.Count = 0 Then Throw New BoardServerException(BoardErrorCodes.Classes_oSct_No_table_defined_for_this_group)

                    For Each Scti In SctsList
                        Try
                            ' The datamart is named after the user. The user's database profile is
                            ' applied only when the current database defines it: SecurityCheckUser
                            ' and then SctSelKeepAll restrict the selection under that profile.
                            ' Otherwise no profile-based restriction is applied for that user.
                            DataMartName = Scti.First
                            If Not String.IsNullOrEmpty(Scti.Second) Then
                                If oStm.oDtb.SctDtbProfiles.ContainsKey(Scti.Second) Then
                                    ' Changing Profile alters oStm.SessionDTB.oSct. The outer
                                    ' Finally block restores it from the backup taken at the
                                    ' start.
                                    oStm.SessionDTB.oSct.Profile = Scti.Second
                                    Call BEng_Security.SecurityCheckUser(oStm, "")
                                    Call BEng_Security.SctSelKeepAll(oStm)
                                End If
                            End If
                            ' In per-user mode the database prefix is always added, even with
                            ' UseDatamartPath. For example, user "u1" on "Sales" gives
                            ' `Datamart\Sales u1\Sales`.
                            DataMartName = Request.DbName & " " & DataMartName


                            If UseDatamartPath Then
                                DataMartPath = pathBASE & "\Datamart\" & DataMartName & "\" & Request.DbName
                            Else
                                DataMartPath = pathBASE & "\Database\" & DataMartName
                            End If
                            Dim destPathFiles As String
                            destPathFiles = pathBASE & "\Dataset\" & DataMartName
                            MkFolder(destPathFiles)

                            If Not Directory.Exists(destPathFiles) Then
                                Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
                            End If

                            Dim dbPathBase As String = DataMartPath & ".hbmp"
                            If Directory.Exists(dbPathBase) Then
                                Call FileKill(dbPathBase & "\*.*")
                            Else
                                Call MkFolder(dbPathBase)
                            End If
                            If Directory.Exists(dbPathBase & "\Vectors") Then
                                Call FileKill(dbPathBase & "\Vectors\*.*")
                            Else
                                Call MkFolder(dbPathBase & "\Vectors")
                            End If

                            For Each fileName In Directory.GetFiles(oStm.oDtb.pathDbNam, "*.dat")
                                File.Copy(fileName, dbPathBase & "\" & Path.GetFileName(fileName))
                            Next
                            For t As Short = 1 To oStm.oDtb.DDeNr
                                oStm.oDtb.ENT(t).FileEntSaveSelect(oStm, dbPathBase & "\")
                            Next

                            FLWExtractCube(oStm, Request, String.Empty, 0, False, destPathFiles, True, True, True)
                            ' As in entity mode, only the name is recorded here. All loads happen
                            ' after every user's extraction has finished.
                            DataMartsList.Add(DataMartName)
                        Catch ex As Exception
                            Throw


                        Finally
                            Call SelPush(oStm, "Pop")
                        End Try

                    Next


                    ' The second pass loads each prepared datamart, mirroring the path rules used
                    ' when the datamart was prepared.
                    For Each DataMartName In DataMartsList
                        If UseDatamartPath Then

                            MkFolder(pathBASE & "\Datamart\" & DataMartName)
                            DataMartPath = pathBASE & "\Datamart\" & DataMartName & "\" & Request.DbName
                        Else
                            DataMartPath = pathBASE & "\Database\" & DataMartName
                        End If

                        Dim DatasetPath As String
                        DatasetPath = pathBASE & "\Dataset\" & DataMartName
                        Call FLWdataMartCreateDo(oStm, ProcedureName, ServerSideProcedureUserName, DataMartName, 0, Nothing, DatasetPath, DataMartPath, DtbTimeProperties, FromYear, ToYear, DbReplace)
                    Next


                Else
                    ' Single-datamart mode requires a name; an empty one raises
                    ' SelectID_VALUE_BINDING_MISSING_DATASETDBNAME. As in entity mode, the prefix
                    ' is added only outside Datamart mode. With a single datamart there is no
                    ' later extraction to protect, so the load follows the extraction immediately.
                    If Not String.IsNullOrEmpty(DataMartName) Then
                        If UseDatamartPath Then
                            MkFolder(pathBASE & "\Datamart\" & DataMartName)
                            DataMartPath = pathBASE & "\Datamart\" & DataMartName & "\" & Request.DbName
                        Else
                            DataMartName = Request.DbName & " " & DataMartName
                            DataMartPath = pathBASE & "\Database\" & DataMartName
                        End If
                        Dim destPathFiles As String
                        destPathFiles = pathBASE & "\Dataset\" & DataMartName
                        MkFolder(destPathFiles)

                        If Not Directory.Exists(destPathFiles) Then
                            Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
                        End If

                        Dim dbPathBase As String = DataMartPath & ".hbmp"
                        If Directory.Exists(dbPathBase) Then
                            Call FileKill(dbPathBase & "\*.*")
                        Else
                            Call MkFolder(dbPathBase)
                        End If
                        If Directory.Exists(dbPathBase & "\Vectors") Then
                            Call FileKill(dbPathBase & "\Vectors\*.*")
                        Else
                            Call MkFolder(dbPathBase & "\Vectors")
                        End If

                        For Each fileName In Directory.GetFiles(oStm.oDtb.pathDbNam, "*.dat")
                            File.Copy(fileName, dbPathBase & "\" & Path.GetFileName(fileName))
                        Next
                        For t As Short = 1 To oStm.oDtb.DDeNr
                            oStm.oDtb.ENT(t).FileEntSaveSelect(oStm, dbPathBase & "\")
                        Next

                        FLWExtractCube(oStm, Request, String.Empty, 0, False, destPathFiles, True, True, True)
                        Call FLWdataMartCreateDo(oStm, ProcedureName, ServerSideProcedureUserName, DataMartName, 0, Nothing, destPathFiles, DataMartPath, DtbTimeProperties, FromYear, ToYear, DbReplace)
                    Else
                        Throw New BoardServerException(BoardErrorCodes.SelectID_VALUE_BINDING_MISSING_DATASETDBNAME)

                    End If
                End If
            End If


        Catch ex As Exception
            ' Any failure, including failures from the nested loops, is wrapped in a new
            ' BoardServerException.
            Throw New BoardServerException(ex)
        Finally
            ' Runs on success and on failure, so oStm always points back at the source database
            ' and its security object after this call.
            oStm.oDtb = oDtbBackUp
            oStm.SessionDTB.oSct = oSctBackUp

            Response.ServerFilters = Nothing
            Response.DD = Nothing
            Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
        End Try
        Return Response
    End Function
    ''' <summary>
    ''' Opens the datamart built at `DataMartPath.hbmp` as oStm's current database. It clears the
    ''' database with a day page size matching the loaded header. It then reloads the cube files
    ''' from DatasetPath, clearing each cube first only when DbReplace is True. The reload deletes
    ''' the ASCII files and the Cubes folder as it goes.
    ''' </summary>
    Public Shared Function FLWdataMartCreateDo(oStm As COMMON_TYPES_NET.oStmType, ProcedureName As String, ServerSideProcedureUserName As String, DataMartName As String, DataMartEntityIdx As Integer, DataMartUsersList As List(Of String), DatasetPath As String, DataMartPath As String, OriginalTime As DtbTimePropertiesClass, FromYear As Short, ToYear As Short, DbReplace As Boolean) As BoardSharedStructures.ActionResponse
        Dim DbPathBase As String = DataMartPath & ".hbmp"
        ' A new database object and a new session replace the current ones. Callers that need the
        ' previous database must save and restore them, as FLWdataMartCreate does.
        oStm.oDtb = New COMMON_TYPES_D.oDtbType
        oStm.SessionDTB = New TYPES_DB.clsSessionDTB
        oStm.SessionDTB.oSct.Profile = PITAGORA()

        ' BDB_Load returning False is reported as Base_folder_does_not_exists.
        If Not BEng_DB.BDB_Load(oStm, DataMartName, False, DbPathBase, False) Then
            Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Base_folder_does_not_exists)
        End If
        Dim DayPage As BoardUtilities.PageSize
        Dim SavingModality As BoardUtilities.SavingPolicyEnum
        ' Maps the database's h_FLD_NR_DAY to the page size used by NetDtbClearAll. Any value
        ' other than the three known constants falls back to Small.
        Select Case oStm.oDtb.h_FLD_NR_DAY
            Case h_FLD_NR_DAY_SMALL
                DayPage = BoardUtilities.PageSize.Small
            Case h_FLD_NR_DAY_MEDIUM
                DayPage = BoardUtilities.PageSize.Medium
            Case h_FLD_NR_DAY_LARGE
                DayPage = BoardUtilities.PageSize.Large
            Case Else
                DayPage = BoardUtilities.PageSize.Small
        End Select
        Call NetDatabase.NetDtbClearAll(oStm, True, DayPage, False, False)


        ' The saving policy is switched to FullInMemory for the length of the reload. The Finally
        ' block puts the previous value back even if the reload throws.
        SavingModality = BoardSharedStructures.ServerSettings.Default.SavingPolicy
        BoardSharedStructures.ServerSettings.Default.SavingPolicy = BoardUtilities.SavingPolicyEnum.FullInMemory
        Try
            FLWallCubesReload(oStm, DataMartName, ProcedureName, ServerSideProcedureUserName, DatasetPath, DbReplace, True, False)
        Finally
            BoardSharedStructures.ServerSettings.Default.SavingPolicy = SavingModality
        End Try
        ' Removes whatever is left in the dataset's `All\Cubes` folder after the reload.
        Call FileKill(DatasetPath & "\All\Cubes", "*.*")


    End Function

#End Region

#Region "Mgt FLW"

    ''' <summary>
    ''' Reloads entity trees from the ASCII files in `&lt;OutputFileName&gt;\All\Trees`, or in
    ''' `Dataset\&lt;DbName&gt;\All\Trees` when no path is given. It works in two passes. The first
    ''' pass parses each non-empty file's descriptor and, with EachClearedBefore, clears the
    ''' entities the file loads. The second pass builds a read protocol from each parsed descriptor
    ''' and loads the file. Clearing everything before any load means an entity loaded by two files
    ''' is not wiped by the second file's clear.
    ''' </summary>
    Public Shared Function FLWallTreesReload(oStm As COMMON_TYPES_NET.oStmType, RequestDbName As String, ProcedureName As String, ServerSideProcedureUserName As String, OutputFileName As String, EachClearedBefore As Boolean, DeleteASCIIfiles As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Dim basesPathWorking As String
        Try
            If Not String.IsNullOrEmpty(OutputFileName) Then
                OutputFileName = Trim(OutputFileName)
                ' Drops one trailing backslash so the suffix joins cleanly. For example, `C:\out\`
                ' becomes `C:\out`, giving `C:\out\All\Trees`.
                If Microsoft.VisualBasic.Right(OutputFileName, 1) = "\" Then OutputFileName = Microsoft.VisualBasic.Left(OutputFileName, Len(OutputFileName) - 1)
                basesPathWorking = OutputFileName & "\All\Trees"
            Else
                basesPathWorking = pathBASE & "\Dataset\" & RequestDbName & "\All\Trees"
            End If
            If Not Directory.Exists(basesPathWorking) Then
                Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
            End If

            Dim tmp As String
            Dim ParseFileResponse As ParseFileResponse
            Dim FilesDoneList As New List(Of String)

            ' A single extension, `.txt` or `.csv`, is picked for the whole folder and used for
            ' every file below.
            Dim fileExtension As String = GetFLWallFileExtension(basesPathWorking)


            For Each fs In Directory.GetFiles(basesPathWorking, "*" & fileExtension)
                ' Zero-length files are ignored. Files whose descriptor does not parse are also
                ' left out of FilesDoneList, so the second pass never reads them.
                If FileLenght(fs) > 0 Then
                    tmp = Path.GetFileName(fs)
                    ParseFileResponse = BEng_DB.BDB_FileParse_ASC(oStm, basesPathWorking, tmp, 1)
                    If Not IsNothing(ParseFileResponse) Then
                        FilesDoneList.Add(fs)
                        If EachClearedBefore Then
                            Dim DReadFields = ParseFileResponse.PreconfiguredFields
                            For Each field In DReadFields
                                ' Only code fields trigger clearing. The time entities, load
                                ' groups, versions, scenarios and users listed below are never
                                ' cleared here.
                                Select Case field.FieldType
                                    Case DBManagerDataReaderFieldTypeEnum.CodeEntity
                                        Select Case field.Idx
                                            Case EntityIdentifier.Days
                                                Continue For
                                            Case EntityIdentifier.Months
                                                Continue For
                                            Case EntityIdentifier.Trimesters
                                                Continue For
                                            Case EntityIdentifier.Semesters
                                                Continue For
                                            Case EntityIdentifier.Years
                                                Continue For
                                            Case EntityIdentifier.LoadGroups
                                                Continue For
                                            Case EntityIdentifier.Versions
                                                Continue For
                                            Case EntityIdentifier.Scenarios
                                                Continue For
                                            Case EntityIdentifier.Users
                                                Continue For
                                        End Select
                                        Dim idx As Integer = field.Idx
                                        Dim ObjIdx As Short = oStm.oDtb.EntTbl(idx)
                                        ' When BMaintainClearEnt throws, the entity's vector files
                                        ' are deleted directly instead. For idx 42, the patterns
                                        ' are `Vectors\E_000042.*` and `Vectors\E_000042_*.*`.
                                        ' Errors from these deletions are swallowed.
                                        Try
                                            Call oStm.oDtb.ENT(ObjIdx).BMaintainClearEnt(oStm)
                                        Catch ex As Exception
                                            Try
                                                System.Windows.Forms.Application.DoEvents()
                                                fs = oStm.oDtb.pathDbNam & "Vectors\" & "E_" & Format(idx, "000000") & ".*"
                                                Call FileKill(fs)
                                                System.Windows.Forms.Application.DoEvents()
                                                fs = oStm.oDtb.pathDbNam & "Vectors\" & "E_" & Format(idx, "000000") & "_*.*"
                                                Call FileKill(fs)
                                            Catch exerr As Exception
                                            End Try

                                        End Try
                                End Select
                            Next

                        End If

                    End If

                End If
            Next
            ' The second pass parses each descriptor again and turns its preconfigured fields into
            ' a DReadProtocol for ReadGo.
            For Each fileName In FilesDoneList
                tmp = Path.GetFileName(fileName)
                ParseFileResponse = BEng_DB.BDB_FileParse_ASC(oStm, basesPathWorking, tmp, 1)
                If Not IsNothing(ParseFileResponse) Then

                    Dim DReadProtocol As New DReadProtocol
                    ' The protocol starts as tab-separated CSV with a header row. A single field
                    ' with Width > 0 switches the whole protocol to fixed-width mode.
                    With DReadProtocol
                        .CSVmode = True
                        .CSVchar = Microsoft.VisualBasic.vbTab
                        .HasHeaders = True
                        ReDim .Field(ParseFileResponse.PreconfiguredFields.Count - 1)
                        For j As Short = 0 To CShort(ParseFileResponse.PreconfiguredFields.Count - 1)
                            .Field(j) = New DReadField
                            Dim fld As PreconfiguredField = ParseFileResponse.PreconfiguredFields(j)

                            If fld.Width > 0 Then .CSVmode = False
                            With .Field(j)
                                .start = CShort(fld.Start)
                                .width = CShort(fld.Width)
                                .ope = 1
                                Select Case fld.FieldType
                                    Case DBManagerDataReaderFieldTypeEnum.CodeEntity
                                        Dim idx As Integer = fld.Idx
                                        .tipo = "Code"
                                        Select Case fld.Idx
                                            ' Code fields of the time and system entities are read
                                            ' with an empty mode, and all other code fields with
                                            ' "Append". Description fields use "Replace". Cube
                                            ' fields carry the cube index in nidx and its name
                                            ' from GetCubeNameFromIdx.
                                            Case EntityIdentifier.Days, EntityIdentifier.Months, EntityIdentifier.Trimesters, EntityIdentifier.Semesters, EntityIdentifier.Years, EntityIdentifier.LoadGroups, EntityIdentifier.Versions, EntityIdentifier.Scenarios, EntityIdentifier.Users
                                                .mode = ""
                                            Case Else
                                                .mode = "Append"
                                        End Select
                                        .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(fld.Idx)).nam
                                        .nidx = 0

                                    Case DBManagerDataReaderFieldTypeEnum.DescEntity
                                        .tipo = "Desc"
                                        .mode = "Replace"
                                        .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(fld.Idx)).nam
                                        .nidx = 0
                                    Case DBManagerDataReaderFieldTypeEnum.DateEntity
                                        .tipo = "Date"
                                        .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(fld.Idx)).nam
                                        .nidx = 0
                                    Case DBManagerDataReaderFieldTypeEnum.CubeEntity
                                        .tipo = String.Empty
                                        .mode = ""
                                        .name = GetCubeNameFromIdx(oStm.oDtb, fld.Idx)
                                        .nidx = CInt(fld.Idx)

                                    Case Else
                                        .tipo = String.Empty
                                        .name = String.Empty
                                        .nidx = 0
                                End Select
                            End With
                        Next
                    End With
                    Call ReadGo(oStm, fileName, -1, False, False, True, False, DReadProtocol, False, False, 0, False)

                    ' The data file and its `.Cfg` are deleted one pair at a time after each read.
                    ' The Finally block also removes the Trees folder.
                    If DeleteASCIIfiles Then
                        Call FileKill(fileName)
                        Call FileKill(Replace(fileName, fileExtension, ".Cfg"))

                    End If
                End If
            Next

        Catch ex As Exception
            Throw New BoardServerException(ex)
        Finally
            Response.ServerFilters = Nothing
            Response.DD = Nothing
            Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
            ' Runs even when an exception is on its way out. With DeleteASCIIfiles, the Trees
            ' folder is removed whether or not every file was read.
            If DeleteASCIIfiles Then Call RmFolder(basesPathWorking)

        End Try
        Return Response
    End Function

    ''' <summary>
    ''' L'estensione puo" essere TXT,CSV; se Cubo ha versione maggiore di 1e" necessario avere caricato il DD con anni da 2(solo se da flussi)
    ''' </summary>
    Public Shared Function FLWallCubesReload(oStm As COMMON_TYPES_NET.oStmType, DbName As String, ProcedureName As String, ServerSideProcedureUserName As String, OutputFileName As String, EachClearedBefore As Boolean, DeleteASCIIfiles As Boolean, ConvertingDB As Boolean, Optional MigratingToTEN As Boolean = False) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Dim basesPathWorking As String
        Dim iCub As Short
        Try

            If Not String.IsNullOrEmpty(OutputFileName) Then
                OutputFileName = Trim(OutputFileName)
                If Microsoft.VisualBasic.Right(OutputFileName, 1) = "\" Then OutputFileName = Microsoft.VisualBasic.Left(OutputFileName, Len(OutputFileName) - 1)
                basesPathWorking = OutputFileName & "\All\Cubes"
            Else
                basesPathWorking = pathBASE & "\Dataset\" & DbName & "\All\Cubes"
            End If
            If Not Directory.Exists(basesPathWorking) Then
                Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
            End If

            Dim FilesDoneList As New List(Of BoardUtilities.TypedPairFast(Of String, Short))

            Dim CubeLastVersionRead As New Dictionary(Of Integer, Short)

            Dim fileExtension As String = GetFLWallFileExtension(basesPathWorking)
            Dim ParseFileResponse As ParseFileResponse
            For Each filepath In Directory.GetFiles(basesPathWorking, "*.Cfg")
                If FileLenght(filepath) > 0 Then
                    For iCub = 1 To oStm.oDtb.DDvNr
                        ' During a migration, only DDv entries with tenMode non-zero and ver at
                        ' most 1 are considered as matches.
                        If MigratingToTEN Then
                            If oStm.oDtb.DDv(iCub).tenMode = 0 Then
                                Continue For
                            ElseIf oStm.oDtb.DDv(iCub).ver > 1 Then
                                Continue For
                            End If
                        End If

                        ' Matching is by substring of the upper-cased path. The first DDv in index
                        ' order whose tbl plus `.CFG` appears in the path wins, and the search
                        ' stops there. Each file maps to at most one DDv.
                        If InStr(filepath.ToUpper, oStm.oDtb.DDv(iCub).tbl & ".CFG") > 0 Then
                            ' Each entry pairs the data file path, derived from the `.Cfg` name
                            ' and the folder's extension, with the matched DDv's version.
                            Dim item As New BoardUtilities.TypedPairFast(Of String, Short)(Replace(filepath, ".Cfg", fileExtension), oStm.oDtb.DDv(iCub).ver)
                            FilesDoneList.Add(item)
                            If EachClearedBefore Then
                                ' The clear happens in this first pass, before any file is read.
                                ' Two files for the same cube therefore cannot clear each other's
                                ' data.
                                Call JOB_00.VRBclearEntirely(oStm, oStm.oDtb.DDv(iCub).nam, False, False)
                            End If

                            ' Counts files per cube index. If the folder holds two files mapped to
                            ' the same cube index, for example Sales0001 and Sales0002, the count
                            ' reaches 2. Every cube field that references that index then gets
                            ' isVersionsExcessive True for its read.
                            If Not CubeLastVersionRead.ContainsKey(oStm.oDtb.DDv(iCub).idx) Then
                                CubeLastVersionRead.Add(oStm.oDtb.DDv(iCub).idx, 1)
                            Else
                                CubeLastVersionRead.Item(oStm.oDtb.DDv(iCub).idx) += 1
                            End If


                            Exit For
                        End If
                    Next
                End If
            Next

            For Each item As BoardUtilities.TypedPairFast(Of String, Short) In FilesDoneList

                Dim tmp As String
                tmp = Path.GetFileName(item.First)
                Dim isVersionsExcessive As Boolean = False
                ParseFileResponse = BEng_DB.BDB_FileParse_ASC(oStm, basesPathWorking, tmp, 1)
                If Not IsNothing(ParseFileResponse) Then

                    Dim DReadProtocol As New DReadProtocol
                    With DReadProtocol
                        .CSVmode = True
                        .CSVchar = Microsoft.VisualBasic.vbTab
                        .HasHeaders = True
                        ReDim .Field(ParseFileResponse.PreconfiguredFields.Count - 1)
                        For j As Short = 0 To CShort(ParseFileResponse.PreconfiguredFields.Count - 1)
                            .Field(j) = New DReadField
                            Dim fld As PreconfiguredField = ParseFileResponse.PreconfiguredFields(j)

                            If fld.Width > 0 Then .CSVmode = False
                            With .Field(j)
                                .start = CShort(fld.Start)
                                .width = CShort(fld.Width)
                                .ope = 1
                                Select Case fld.FieldType
                                    Case DBManagerDataReaderFieldTypeEnum.CodeEntity
                                        .tipo = "Code"
                                        .mode = ""
                                        .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(fld.Idx)).nam
                                        .nidx = 0

                                    Case DBManagerDataReaderFieldTypeEnum.DescEntity
                                        .tipo = "Desc"
                                        .mode = ""
                                        .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(fld.Idx)).nam
                                        .nidx = 0
                                    Case DBManagerDataReaderFieldTypeEnum.DateEntity
                                        .tipo = "Date"
                                        .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(fld.Idx)).nam
                                        .nidx = 0
                                    Case DBManagerDataReaderFieldTypeEnum.CubeEntity
                                        .tipo = String.Empty
                                        .mode = ""
                                        .name = GetCubeNameFromIdx(oStm.oDtb, fld.Idx)
                                        ' A cube field whose index was never counted in the first
                                        ' pass makes this dictionary lookup throw
                                        ' KeyNotFoundException, which the outer Catch wraps.
                                        If CubeLastVersionRead(fld.Idx) > 1 Then
                                            isVersionsExcessive = True
                                        End If
                                        .nidx = CInt(fld.Idx)
                                    Case Else
                                        .tipo = String.Empty
                                        .name = String.Empty
                                        .nidx = 0
                                End Select
                            End With
                        Next
                    End With
                    ' The version from the first pass is passed to ReadGo negated.
                    Call ReadGo(oStm, item.First, -item.Second, False, False, True, False, DReadProtocol, False, False, 0, isVersionsExcessive)

                    If DeleteASCIIfiles Then
                        Call FileKill(item.First)
                        Call FileKill(Replace(item.First, fileExtension, ".Cfg"))
                    End If
                    If ConvertingDB Then
                        ' After each read, ConvertingDB walks oStm.oFrx.RVars from index 1 to
                        ' Count - 1 and unloads BAR5 for each referenced DDv. oFrx is then set to
                        ' Nothing, so the next file starts without it.
                        Dim iMaxCubeVer As Short = CShort(oStm.oFrx.RVars.Count - 1)
                        For iVer As Short = 1 To iMaxCubeVer
                            Call oStm.oDtb.DDv(oStm.oFrx.RVars(iVer).DDv).BAR5Unload(oStm)

                        Next
                        oStm.oFrx = Nothing
                    ElseIf MigratingToTEN Then
                        Dim iMaxCubeVer As Short = CShort(oStm.oFrx.RVars.Count - 1)
                        For iVer As Short = 1 To iMaxCubeVer
                            Dim DDv As DDvType = oStm.oDtb.DDv(oStm.oFrx.RVars(iVer).DDv)
                            Z_Test.tenAlignHDDv(oStm, DDv.idx, True)
                        Next

                        oStm.oFrx = Nothing

                    End If

                End If

            Next

        Catch ex As Exception
            Throw New BoardServerException(ex)
        Finally
            Response.ServerFilters = Nothing
            Response.DD = Nothing
            Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
            ' As in the tree reload, the Cubes folder is removed in the Finally block when
            ' DeleteASCIIfiles is set, whether or not every read succeeded.
            If DeleteASCIIfiles Then Call RmFolder(basesPathWorking)
        End Try
        Return Response
    End Function


#End Region

#Region "Mgt Extractions"

    ''' <summary>
    ''' Scrive in <basePathWorking> 
    ''' Se OutputFileName è vuoto scrive in SCHEDULE_REPORT _Base ovvero _Base in working
    ''' Se OutputFileName è vuoto allora bisogna verificare che non ci sia il "\" se no va sotto work
    ''' </summary>
    Public Shared Function FLWExtractCube(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, CubeName As String, ThisCubeVersionOnly As Integer, AllCubeVersions As Boolean, OutputFileName As String, FloatingPoint As Boolean, TabDelimited As Boolean, AvoidSel As Boolean, Optional MigratingToTEN As Boolean = False) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Dim iCub As Integer
        Dim useBasePathWorking As String
        Dim basePathWorkingCubes As String
        Dim fileExtension As String
        ' The extension follows the delimiter: `.csv` for tab-delimited output, `.txt` for
        ' fixed-width output.
        If TabDelimited Then fileExtension = ".csv" Else fileExtension = ".txt"

        Try
            ' The request's selection is applied only when AvoidSel is False and a request is
            ' present. FLWdataMartCreate passes AvoidSel True so that its own member-narrowed
            ' selection stays in force.
            If Not AvoidSel AndAlso Not IsNothing(Request) Then
                AnswerSel(oStm, Request, Response)
                Call SelPush(oStm, "Push")
            End If

            If ThisCubeVersionOnly = 0 Then
                'cartella utente
                If Not String.IsNullOrEmpty(OutputFileName) Then
                    MkFolder(OutputFileName)
                    ' A trailing backslash is ensured before "All\" is appended. For example,
                    ' `D:\x` gives `D:\x\All\Cubes\`.
                    If Microsoft.VisualBasic.Right(OutputFileName, 1) <> "\" Then
                        OutputFileName = OutputFileName & "\"
                    End If
                    useBasePathWorking = Trim(OutputFileName) & "All\"
                Else
                    MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                    useBasePathWorking = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\All\"
                End If
                MkFolder(useBasePathWorking, True)

                basePathWorkingCubes = useBasePathWorking & "Cubes\"
                MkFolder(basePathWorkingCubes, True)
                If Not Directory.Exists(basePathWorkingCubes) Then
                    Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
                End If

                ' Every file already in the Cubes folder is deleted. A later reload of this folder
                ' therefore sees only this extraction's files.
                Call FileKill(basePathWorkingCubes & "*.*")

                Dim DDvList As New List(Of Short)
                ' With AllCubeVersions, every DDv from 1 to DDvNr is listed. Otherwise, for each
                ' entry in DDvBiggestByIdx, either just its First DDv is listed (when Second is
                ' True) or every DDv of its HDDv group. During a migration, group members with
                ' non-zero tenMode or typ above 7 are left out.
                If AllCubeVersions Then
                    For iCubVer = 1 To oStm.oDtb.DDvNr
                        DDvList.Add(CShort(iCubVer))
                    Next
                Else
                    For Each ddvMapPair In oStm.oDtb.DDvBiggestByIdx.Values
                        If ddvMapPair.Second = True Then
                            DDvList.Add(ddvMapPair.First)
                        Else
                            Dim DDvX As DDvType = oStm.oDtb.DDv(ddvMapPair.First)
                            For Each DDv In oStm.oDtb.HDDv(DDvX.idx)
                                If MigratingToTEN AndAlso DDv.tenMode <> 0 Then Continue For
                                If MigratingToTEN AndAlso DDv.typ > 7 Then Continue For
                                DDvList.Add(DDv.iDDv)
                            Next
                        End If
                    Next
                End If

                For Each iCubVer In DDvList
                    Dim DirPos As Boolean = True
                    ' When PassOn > 0 and PassInfos is not blank, a cube whose upper-cased name
                    ' occurs anywhere in PassInfos is skipped. For example, a PassInfos containing
                    ' "SALES" skips the cube named "Sales".
                    If oStm.SessionDTB.oSct.PassOn > 0 And Trim(oStm.SessionDTB.oSct.PassInfos) <> "" Then
                        If InStr(oStm.SessionDTB.oSct.PassInfos, oStm.oDtb.DDv(iCubVer).nam.ToUpper) > 0 Then
                            DirPos = False
                        End If
                    End If
                    If DirPos Then
                        ' A cube is written only if its `.bm5` file exists and is longer than 100
                        ' bytes. The file name is the cube name plus a 4-digit version, for
                        ' example `Sales0003.csv` for version 3. CubeName is overwritten on each
                        ' pass.
                        If FileExists(oStm.oDtb.pathDbNam & oStm.oDtb.DDv(iCubVer).tbl & ".bm5") Then
                            If FileLenght(oStm.oDtb.pathDbNam & oStm.oDtb.DDv(iCubVer).tbl & ".bm5") > 100 Then
                                CubeName = oStm.oDtb.DDv(iCubVer).nam
                                If oStm.oDtb.DDv(iCubVer).tenMode = 0 Then
                                    Call RGA_01.aaAsciiVrbStd(oStm, oStm.oDtb.DDv(iCubVer), basePathWorkingCubes & CubeName & Format(oStm.oDtb.DDv(iCubVer).ver, "0000") & fileExtension, FloatingPoint, TabDelimited)
                                Else
                                    Call RGA_01.aaAsciiVrbTen(oStm, oStm.oDtb.DDv(iCubVer), basePathWorkingCubes & CubeName & Format(oStm.oDtb.DDv(iCubVer).ver, "0000") & fileExtension, FloatingPoint, TabDelimited)
                                End If
                            End If

                        End If
                    End If
                Next


            Else
                'Or, under BOARD/DATA/<USER NAME >only the specified version of the cube, format "<Cube Name><Version Number 4 positions/digits>", e. g.:
                '	INVENTORY0012.txt: version 12 of the cube INVENTORY; 

                If String.IsNullOrEmpty(OutputFileName) Then
                    MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                    ' A bare file name, with no backslash, is placed under `Dataset\<DbName>`. A
                    ' path with a backslash must point into an existing directory, or
                    ' Folder_does_not_exists is raised.
                    OutputFileName = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\" & CubeName & Format(ThisCubeVersionOnly, "0000") & fileExtension
                Else
                    If InStr(OutputFileName, "\", CompareMethod.Binary) = 0 Then
                        MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                        OutputFileName = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\" & OutputFileName
                    Else
                        OutputFileName = Trim(OutputFileName)
                        Dim dir As String = Path.GetDirectoryName(OutputFileName)
                        If String.IsNullOrEmpty(dir) Then
                            MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                            OutputFileName = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\" & OutputFileName
                        Else
                            If Not Directory.Exists(dir) Then Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)

                        End If
                    End If
                End If

                For iCub = 1 To oStm.oDtb.DDvNr
                    ' The name must match exactly, with no trimming or case folding, and the
                    ' version must match too. Only the first match is considered, and an empty
                    ' cube writes no file at all.
                    If CubeName = oStm.oDtb.DDv(iCub).nam And ThisCubeVersionOnly = oStm.oDtb.DDv(iCub).ver Then
                        If oStm.oDtb.DDv(iCub).IsEmpty(False) = True Then

                        Else
                            If oStm.oDtb.DDv(iCub).tenMode = 0 Then
                                Call RGA_01.aaAsciiVrbStd(oStm, oStm.oDtb.DDv(iCub), Trim(OutputFileName), FloatingPoint, TabDelimited)
                            Else
                                Call RGA_01.aaAsciiVrbTen(oStm, oStm.oDtb.DDv(iCub), Trim(OutputFileName), FloatingPoint, TabDelimited)
                            End If
                        End If
                        Exit For
                    End If
                Next

            End If

        Catch ex As BoardServerException
            ' BoardServerException is rethrown as it is; any other exception is wrapped.
            Throw ex
        Catch ex As Exception
            Throw New BoardServerException(ex)
        Finally
            Response.ServerFilters = Nothing
            Response.DD = Nothing
            Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
        End Try
        Return Response

    End Function

    ''' <summary>
    ''' With a negative EntityIdx, it writes every tree (with hierarchy columns) and every
    ''' non-system entity (member list only) under an `All\Trees\` folder, together with copies of
    ''' the `.dat` files. In that mode, -1 and -2 differ only in that -2 also empties the Trees
    ''' folder first. With an EntityIdx of 0 or more, it writes one tree file for that entity.
    ''' </summary>
    Public Shared Function FLWExtractTree(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, EntityIdx As Integer, OutputFileName As String, TabDelimited As Boolean, CopyDat As Boolean, AvoidSel As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        'EntityIdx = -1 means Tree & members
        'EntityIdx = -2 means only members
        Dim base_path_working As String
        Dim ENT As Short
        Dim fileExtension As String
        If TabDelimited Then fileExtension = ".csv" Else fileExtension = ".txt"
        Try
            If Not AvoidSel Then
                AnswerSel(oStm, Request, Response)
                Call SelPush(oStm, "Push")
            End If
            If EntityIdx < 0 Then
                Dim isTreeOnly As Boolean
                If EntityIdx = -2 Then ' Tree only (senza hierarchies)
                    isTreeOnly = True
                Else
                    isTreeOnly = False
                End If
                'cartella utente
                If Not String.IsNullOrEmpty(OutputFileName) Then
                    MkFolder(OutputFileName)
                    If Microsoft.VisualBasic.Right(OutputFileName, 1) <> "\" Then
                        OutputFileName = OutputFileName & "\"
                    End If
                    base_path_working = Trim(OutputFileName) & "All\"
                Else
                    MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                    base_path_working = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\All\"
                End If
                MkFolder(base_path_working)

                Dim treePathWorking As String = base_path_working & "Trees\"
                MkFolder(treePathWorking)
                If Not Directory.Exists(treePathWorking) Then Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
                ' Only the files directly in the `All\` folder are deleted here. The Trees folder
                ' is emptied only for -2.
                Call FileKill(base_path_working & "*.*")
                If isTreeOnly Then Call FileKill(treePathWorking & "*.*")
                ' The `.dat` files are copied into `All\` so that the extracted folder carries
                ' them next to the tree files.
                If Directory.Exists(oStm.oDtb.pathDbNam) Then

                    For Each fileName In Directory.GetFiles(oStm.oDtb.pathDbNam, "*.dat")
                        File.Copy(fileName, base_path_working & Path.GetFileName(fileName))
                    Next

                End If
                ' Each tree with a positive entbase is written as `Tree<entity name><ext>` with
                ' its hierarchy columns. The loop below then writes a plain member list `<entity
                ' name><ext>` for every entity except the time, system and layout entities.
                For Each Tree In oStm.oDtb.Tree
                    If Tree.entbase > 0 Then
                        FLWExtractTreeDo(oStm, Tree.entbase, treePathWorking & "Tree" & oStm.oDtb.DDe(Tree.entbase).nam & fileExtension, True, TabDelimited)
                    End If
                Next
                For t As Short = 1 To oStm.oDtb.DDeNr
                    Select Case t
                        Case EntityIdentifier.Days
                        Case EntityIdentifier.Months
                        Case EntityIdentifier.Trimesters
                        Case EntityIdentifier.Semesters
                        Case EntityIdentifier.Years
                        Case EntityIdentifier.LoadGroups
                        Case EntityIdentifier.Versions
                        Case EntityIdentifier.Scenarios
                        Case EntityIdentifier.Layouts
                        Case EntityIdentifier.Users
                        Case Else
                            FLWExtractTreeDo(oStm, t, treePathWorking & oStm.oDtb.DDe(t).nam & fileExtension, False, TabDelimited)
                    End Select
                Next
            Else
                ' Single-entity mode. The default output is `Dataset\<DbName>\Tree<entity
                ' name><ext>`, and the bare-name and full-path rules are the same as for a single
                ' cube.
                ENT = oStm.oDtb.EntTbl(EntityIdx)

                MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                If String.IsNullOrEmpty(OutputFileName) Then

                    base_path_working = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\Tree" & oStm.oDtb.DDe(ENT).nam & fileExtension
                Else
                    If InStr(OutputFileName, "\", CompareMethod.Binary) = 0 Then
                        base_path_working = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\" & OutputFileName
                    Else
                        base_path_working = Trim(OutputFileName)
                        Dim dir As String = Path.GetDirectoryName(base_path_working)
                        If String.IsNullOrEmpty(dir) Then
                            base_path_working = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\" & base_path_working
                        Else
                            If Not Directory.Exists(dir) Then Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
                        End If
                    End If
                End If
                FLWExtractTreeDo(oStm, ENT, Trim(base_path_working), True, TabDelimited)
            End If

        Catch ex As Exception
            Throw New BoardServerException(ex)
        Finally
            Response.ServerFilters = Nothing
            Response.DD = Nothing
            Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
        End Try
        Return Response

    End Function
    ''' <summary>
    ''' Writes the selected members of entity lessnr, optionally followed by each parent entity's
    ''' code and description, into wFile. Unless a Beam call is in progress, a `.Cfg` descriptor is
    ''' also written next to it. It returns True only when a file was written. When there are no
    ''' members, it exits early and returns False, leaving any existing file in place because the
    ''' delete comes later. The Finally block runs ENTindex on every entity because this routine
    ''' changes the session's entity index settings.
    ''' </summary>
    Private Shared Function FLWExtractTreeDo(oStm As COMMON_TYPES_NET.oStmType, lessnr As Short, ByRef wFile As String, ByRef AsTree As Boolean, TabDelimited As Boolean) As Boolean
        ' le gerarchie sono da estrarre nell’ordine con cui le corrispondenti colonne appaiono 
        ' in <EntityName>.txt, nello stesso ordine con cui cioè l’utente è mette un nuovo valore in gerarchia.
        If IsNothing(NetBeamToCSVfiles.BeamParams) Then NetBeamToCSVfiles.BeamParams = New NetBeamToCSVfiles.BeamParamsType
        Try
            Dim wHier(0) As Short
            Dim wOffs() As Short
            Dim wDesc As String
            Dim wRiga As Integer
            Dim wCodi As String
            Dim wLine As String
            Dim Fo As Short

            ' su questa scrivo l'extraction
            If IsNothing(wFile) Then Exit Try

            ' The entity is indexed before its item count is read. A zero count ends the routine
            ' before anything is deleted or written.
            Call BEng_DD.ENTindex(oStm, lessnr)
            If oStm.oDtb.ENT(lessnr).GetItemNr = 0 Then Exit Try
            Call FileKill(wFile)
            oStm.oDtb.ENT(lessnr).MoveFirst(oStm)


            ' Collects the parent columns. Every DDr relation whose idxl equals this entity's idx
            ' adds its parent entity to wHier and its relation offset to wOffs, at positions 1 to
            ' Fo. Position 0 of both arrays is never used.
            If AsTree Then
                Fo = 0
                For jr As Short = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(jr).idxl = oStm.oDtb.DDe(lessnr).idx Then
                        If NetBeamToCSVfiles.BeamParams.BeamCalling Then
                            Dim hiEnt As Short = oStm.oDtb.EntTbl(oStm.oDtb.DDr(jr).idxm)
                            If oStm.oDtb.DDe(hiEnt).ItemNr = 0 Then Continue For
                            oStm.SessionDTB.oEnt(hiEnt).Index = ENTindexEnum.idx

                            'beamparams optimization: optimization for beamparams query, asking for only tree (no members)
                            Dim SidxMax As Integer = oStm.oDtb.ENT(lessnr).IdxMax
                            Dim FoundMoreThanOne As Boolean = False
                            ' Beam optimisation. The routine scans members until it finds one with
                            ' a non-zero relation at this offset. If none exists, the parent
                            ' column is left out. The cursor is returned to the first member
                            ' afterwards for the next relation.
                            While oStm.SessionDTB.oEnt(lessnr).Sidx <> 0
                                If oStm.oDtb.ENT(lessnr).B_RelMoreGet(oStm, oStm.oDtb.DDr(jr).offs) > 0 Then
                                    FoundMoreThanOne = True
                                    Exit While
                                End If
                                oStm.oDtb.ENT(lessnr).MoveNext(oStm)
                            End While
                            oStm.oDtb.ENT(lessnr).MoveFirst(oStm)
                            If Not FoundMoreThanOne Then Continue For
                            'end beamparams optimization
                        End If

                        Fo = Fo + 1
                        ReDim Preserve wHier(Fo)
                        ReDim Preserve wOffs(Fo)
                        wHier(Fo) = oStm.oDtb.EntTbl(oStm.oDtb.DDr(jr).idxm)
                        wOffs(Fo) = oStm.oDtb.DDr(jr).offs
                    End If
                Next jr
                For i As Short = 1 To Fo
                    ' Each parent's session index is set to ENTindexEnum.idx before the row seeks
                    ' below. The Finally block later calls ENTindex for every entity.
                    oStm.SessionDTB.oEnt(wHier(i)).Index = ENTindexEnum.idx
                Next
            End If

            Dim oEnt As Integer = 0

            Dim par_code As String = String.Empty
            Dim lTyp As String = "Code"
            ' Entities with a number up to 10 get the header type "Date" instead of "Code".
            If lessnr <= 10 Then
                lTyp = "Date"
            End If

            Dim tmp(1) As String
            Dim piva As Integer = 0
            Dim pos1 As Integer = 0

            ' Each descriptor line is the type, a 5-digit start, a 5-digit width, the entity nam
            ' and est. In tab mode, the start is the column ordinal and the width is 00000.
            ' par_code becomes the CSV header row and repeats est for the description column.
            If TabDelimited Then
                par_code = Trim(oStm.oDtb.DDe(lessnr).est)
                tmp(piva) = lTyp & Format(piva + 1, "00000") & "00000" & oStm.oDtb.DDe(lessnr).nam & oStm.oDtb.DDe(lessnr).est
                ' In tab mode the description column is left out when MembersByIdx is set, because
                ' rows then carry indexes only. The fixed-width header below does not check this
                ' flag.
                If oStm.oDtb.DDe(lessnr).wde > 0 And Not NetBeamToCSVfiles.BeamParams.MembersByIdx Then
                    par_code += vbTab & Trim(oStm.oDtb.DDe(lessnr).est)
                    piva += 1
                    tmp(piva) = "Desc" & Format(piva + 1, "00000") & "00000" & oStm.oDtb.DDe(lessnr).nam & oStm.oDtb.DDe(lessnr).est
                End If

            Else
                'headers
                tmp(piva) = lTyp & Format(pos1 + 1, "00000") & Format(oStm.oDtb.DDe(lessnr).wco, "00000")
                tmp(piva) += oStm.oDtb.DDe(lessnr).nam & oStm.oDtb.DDe(lessnr).est

                ' In fixed-width mode, pos1 tracks the next free column. For example, with wco 8
                ' and wde 30 the code header reads "Code0000100008", the description header reads
                ' "Desc0000900030", and pos1 ends at 38.
                pos1 = oStm.oDtb.DDe(lessnr).wco

                If oStm.oDtb.DDe(lessnr).wde > 0 Then
                    piva += 1
                    tmp(piva) = "Desc" & Format(pos1 + 1, "00000") & Format(oStm.oDtb.DDe(lessnr).wde, "00000")

                    tmp(piva) += oStm.oDtb.DDe(lessnr).nam & oStm.oDtb.DDe(lessnr).est
                    pos1 += oStm.oDtb.DDe(lessnr).wde
                End If
            End If


            If AsTree Then
                If TabDelimited Then
                    For iFo As Short = 1 To CShort(UBound(wHier))
                        par_code += vbTab & Trim(oStm.oDtb.DDe(wHier(iFo)).est)
                        ' tmp is grown two slots ahead, room for a code and a description header,
                        ' before piva advances. The descriptor loop later writes only entries 0 to
                        ' piva.
                        ReDim Preserve tmp(piva + 2)
                        piva += 1
                        tmp(piva) = lTyp & Format(piva + 1, "00000") & "00000" & oStm.oDtb.DDe(wHier(iFo)).nam & oStm.oDtb.DDe(wHier(iFo)).est
                        If oStm.oDtb.DDe(wHier(iFo)).wde > 0 And Not NetBeamToCSVfiles.BeamParams.MembersByIdx Then
                            par_code += vbTab & Trim(oStm.oDtb.DDe(wHier(iFo)).est)
                            piva += 1
                            tmp(piva) = "Desc" & Format(piva + 1, "00000") & "00000" & oStm.oDtb.DDe(wHier(iFo)).nam & oStm.oDtb.DDe(wHier(iFo)).est
                        End If
                    Next iFo
                Else
                    'headers
                    For iFo As Short = 1 To CShort(UBound(wHier))

                        ReDim Preserve tmp(piva + 2)
                        piva += 1
                        tmp(piva) = lTyp & Format(pos1 + 1, "00000") & Format(oStm.oDtb.DDe(wHier(iFo)).wco, "00000")

                        tmp(piva) += oStm.oDtb.DDe(wHier(iFo)).nam & oStm.oDtb.DDe(wHier(iFo)).est

                        pos1 += oStm.oDtb.DDe(wHier(iFo)).wco

                        If oStm.oDtb.DDe(wHier(iFo)).wde > 0 Then
                            piva += 1
                            tmp(piva) = "Desc" & Format(pos1 + 1, "00000") & Format(oStm.oDtb.DDe(wHier(iFo)).wde, "00000")

                            tmp(piva) += oStm.oDtb.DDe(wHier(iFo)).nam & oStm.oDtb.DDe(wHier(iFo)).est
                            pos1 += oStm.oDtb.DDe(wHier(iFo)).wde
                        End If

                    Next iFo

                End If

            End If

            ' Creating .Cfg file 
            If InStr(wFile, ".", CompareMethod.Binary) > 0 And Not NetBeamToCSVfiles.BeamParams.BeamCalling Then
                ' The `.Cfg` path keeps everything up to and including the last dot. For example,
                ' `C:\a\TreeSales.csv` gives `C:\a\TreeSales.Cfg`.
                Dim fileCfg As String = Microsoft.VisualBasic.Left(wFile, InStrRev(wFile, ".", -1, CompareMethod.Binary)) & "Cfg"
                ' The old descriptor is deleted first because File.OpenWrite does not truncate an
                ' existing file. A longer old file would otherwise leave trailing lines.
                Call FileKill(fileCfg)
                Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(System.IO.File.OpenWrite(fileCfg), New UTF8Encoding(False))

                    For jr2 As Short = 0 To piva
                        sw.WriteLine(tmp(jr2))
                    Next

                End Using
            End If
            Dim encUTF8 As New UTF8Encoding(False)
            ' The output file is overwritten (append is False) and encoded as UTF-8 without a byte
            ' order mark.
            Using outputFile As New StreamWriter(wFile, False, encUTF8, Z_Common.GetBufferSize(wFile))
                If TabDelimited Then outputFile.WriteLine(par_code)

                oStm.oDtb.ENT(lessnr).MoveFirst(oStm)


                ' Walks the entity's cursor until Sidx becomes 0. Only members that pass
                ' SelStatusQuery are written, so the file reflects the current selection.
                While oStm.SessionDTB.oEnt(lessnr).Sidx <> 0
                    oEnt = oStm.oDtb.ENT(lessnr).B_SidxGet(oStm)

                    If SelStatusQuery(oStm, lessnr, oEnt) Then

                        wLine = String.Empty
                        If NetBeamToCSVfiles.BeamParams.MembersByIdx Then
                            ' With MembersByIdx, each row holds only row indexes, here and in the
                            ' parent columns, instead of codes and descriptions.
                            wLine = oEnt.ToString()
                        Else
                            wCodi = Microsoft.VisualBasic.RTrim(oStm.oDtb.ENT(lessnr).B_CodeGet(oStm))
                            If lessnr = EntityIdentifier.Days Then
                                ' For the Days entity, the description holds an OLE Automation
                                ' date number. It is converted with Date.FromOADate and formatted
                                ' with the "Short Date" pattern of the current culture.
                                wDesc = Format(Date.FromOADate(CDbl(oStm.oDtb.ENT(lessnr).B_DescGet(oStm, True))), "Short Date")
                            Else
                                wDesc = Microsoft.VisualBasic.RTrim(oStm.oDtb.ENT(lessnr).B_DescGet(oStm, True))
                            End If
                            If TabDelimited Then
                                If oStm.oDtb.DDe(lessnr).wde = 0 Then
                                    wLine = wCodi
                                Else
                                    wLine = wCodi & vbTab & wDesc
                                End If
                            Else
                                ' In fixed-width mode, code and description are fitted to the
                                ' entity's wco and wde widths. The columns then line up with the
                                ' start and width values in the descriptor.
                                wCodi = Z_Common.FixedLenString(wCodi, oStm.oDtb.DDe(lessnr).wco)
                                wDesc = Z_Common.FixedLenString(wDesc, oStm.oDtb.DDe(lessnr).wde)
                                wLine = wCodi & wDesc
                            End If
                        End If
                        If AsTree Then


                            For iFo As Short = 1 To CShort(UBound(wHier))
                                ' The relation value at this parent's offset is the parent's row,
                                ' and 0 means the member has no parent on this relation.
                                wRiga = oStm.oDtb.ENT(lessnr).B_RelMoreGet(oStm, wOffs(iFo))


                                If wRiga > 0 Then
                                    oStm.oDtb.ENT(wHier(iFo)).BIdxSeek(oStm, wRiga)
                                    wCodi = String.Empty
                                    wDesc = String.Empty
                                    If TabDelimited Then
                                        ' If the seek finds no parent row, the parent's columns
                                        ' are written empty (one tab, or two when the parent has a
                                        ' description) so the columns stay aligned.
                                        If oStm.SessionDTB.oEnt(wHier(iFo)).NoMatch Then
                                            If oStm.oDtb.DDe(wHier(iFo)).wde = 0 Then
                                                wLine += vbTab
                                            Else
                                                wLine += vbTab & vbTab
                                            End If
                                        Else
                                            If NetBeamToCSVfiles.BeamParams.MembersByIdx Then
                                                wLine += vbTab & wRiga.ToString()
                                            Else
                                                wCodi = Microsoft.VisualBasic.RTrim(oStm.oDtb.ENT(wHier(iFo)).B_CodeGet(oStm))
                                                wDesc = Microsoft.VisualBasic.RTrim(oStm.oDtb.ENT(wHier(iFo)).B_DescGet(oStm, False))
                                                If oStm.oDtb.DDe(wHier(iFo)).wde = 0 Then
                                                    wLine += vbTab & wCodi
                                                Else
                                                    wLine += vbTab & wCodi & vbTab & wDesc
                                                End If
                                            End If
                                        End If
                                    Else
                                        If oStm.SessionDTB.oEnt(wHier(iFo)).NoMatch Then
                                            wLine += New String(" "c, oStm.oDtb.DDe(wHier(iFo)).wco) + New String(" "c, oStm.oDtb.DDe(wHier(iFo)).wde)
                                        Else
                                            wCodi = Z_Common.FixedLenString(Microsoft.VisualBasic.RTrim(oStm.oDtb.ENT(wHier(iFo)).B_CodeGet(oStm)), oStm.oDtb.DDe(wHier(iFo)).wco)
                                            wDesc = Z_Common.FixedLenString(Microsoft.VisualBasic.RTrim(oStm.oDtb.ENT(wHier(iFo)).B_DescGet(oStm, False)), oStm.oDtb.DDe(wHier(iFo)).wde)
                                            wLine += wCodi + wDesc
                                        End If
                                    End If
                                Else

                                    ' A member with no parent gets "N.A." and "Not Available" (or
                                    ' 0 with MembersByIdx) for Beam calls. Otherwise it gets empty
                                    ' tab columns, or blanks of width wco plus wde in fixed-width
                                    ' mode.
                                    If TabDelimited Then
                                        If NetBeamToCSVfiles.BeamParams.BeamCalling Then
                                            If NetBeamToCSVfiles.BeamParams.MembersByIdx Then
                                                wLine += vbTab & 0.ToString()
                                            Else
                                                If oStm.oDtb.DDe(wHier(iFo)).wde = 0 Then
                                                    wLine += vbTab & "N.A."
                                                Else
                                                    wLine += vbTab & "N.A." & vbTab & "Not Available"
                                                End If
                                            End If
                                        Else
                                            If oStm.oDtb.DDe(wHier(iFo)).wde = 0 Then
                                                wLine += vbTab
                                            Else
                                                wLine += vbTab & vbTab
                                            End If
                                        End If
                                    Else
                                        wLine += New String(" "c, oStm.oDtb.DDe(wHier(iFo)).wco) + New String(" "c, oStm.oDtb.DDe(wHier(iFo)).wde)
                                    End If
                                End If

                            Next

                        End If

                        outputFile.WriteLine(wLine)
                    End If
                    oStm.oDtb.ENT(lessnr).MoveNext(oStm)

                    If oStm.SessionDTB.oEnt(lessnr).Sidx = 0 Then Exit While

                End While

            End Using
            FLWExtractTreeDo = True

            Exit Try

        Catch
            ' The result is set to False before the rethrow, and the caller still receives the
            ' exception.
            FLWExtractTreeDo = False
            Throw
        Finally
            ' Runs whether or not the write succeeded. ENTindex is called for every entity from 1
            ' to DDeNr after the index settings above were changed.
            For iDDe As Short = 1 To oStm.oDtb.DDeNr
                Call BEng_DD.ENTindex(oStm, iDDe)
            Next
        End Try
    End Function

    ''' <summary>
    ''' Writes one entity's selected members, without hierarchy columns, to a file. By default the
    ''' file is `Dataset\&lt;DbName&gt;\&lt;entity name&gt;&lt;ext&gt;`, with no "Tree" prefix. The
    ''' bare-name and full-path rules are the same as in FLWExtractTree. FLWExtractTreeDo's result
    ''' is not checked, so an entity with no members returns normally without writing a file.
    ''' </summary>
    Public Shared Function FLWExtractEntity(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, EntityIdx As Integer, OutputFileName As String, TabDelimited As Boolean, AvoidSel As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Dim ENT As Short
        Dim base_path_working As String
        Dim fileExtension As String
        If TabDelimited Then fileExtension = ".csv" Else fileExtension = ".txt"
        Try
            If Not AvoidSel Then
                AnswerSel(oStm, Request, Response)
                Call SelPush(oStm, "Push")
            End If
            ENT = oStm.oDtb.EntTbl(EntityIdx)
            If String.IsNullOrEmpty(OutputFileName) Then
                MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                base_path_working = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\" & oStm.oDtb.DDe(ENT).nam & fileExtension
            Else
                If InStr(OutputFileName, "\", CompareMethod.Binary) = 0 Then
                    MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                    base_path_working = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\" & OutputFileName
                Else
                    base_path_working = Trim(OutputFileName)
                    Dim dir As String = Path.GetDirectoryName(base_path_working)
                    If String.IsNullOrEmpty(dir) Then
                        MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam)
                        base_path_working = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\" & base_path_working
                    Else
                        If Not Directory.Exists(dir) Then Throw New BoardServerException(BoardErrorCodes.Class_oStmType_Folder_does_not_exists)
                    End If
                End If
            End If
            FLWExtractTreeDo(oStm, ENT, Trim(base_path_working), False, TabDelimited)

        Catch ex As Exception
            Throw New BoardServerException(ex)

        Finally
            Response.ServerFilters = Nothing
            Response.DD = Nothing
            Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
        End Try

        Return Response
    End Function

#End Region

#Region "Misc"


    ''' <summary>
    ''' Builds a one-block layout holding the request's screen entities and the named cube, runs it
    ''' with BLK_00.Lancio, and returns the Data value of the block-value row. It returns Nothing
    ''' when no DDv has that trimmed name or when Semaforo stays at 1 or below.
    ''' </summary>
    Public Shared Function FLWGetCubeValue(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, CubeName As String) As Object
        FLWGetCubeValue = Nothing
        oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)


        AnswerSel(oStm, Request)
        ' The layout's entities are copied from the screen entities that AnswerSel just filled.
        ' The cube value is therefore computed over the request's selection.
        For iEnt As Integer = 1 To oStm.SessionDTB.oScr.EntsNr
            oStm.oLay.Ents(iEnt) = oStm.SessionDTB.oScr.Ents(iEnt)
        Next
        oStm.oLay.EntsNr = oStm.SessionDTB.oScr.EntsNr
        oStm.oLay.BlockNr = 1
        ReDim oStm.oLay.Block(1)
        oStm.oLay.Block(1).Initialize()

        For iver As Integer = 1 To oStm.oDtb.DDvNr
            If Trim(oStm.oDtb.DDv(iver).nam) = Trim(CubeName) Then
                oStm.oLay.Block(1).nam = oStm.oDtb.DDv(iver).nam
                Exit For
            End If
        Next
        oStm.oLay.Block(1).factor = 1
        oStm.oLay.Block(1).tipo = BlockTypeEnum.Cube

        If Trim(oStm.oLay.Block(1).nam) <> String.Empty Then

            Call BLK_00.Lancio(oStm, "none", 0, False)
            If oStm.oLay.Semaforo > 1 Then
                Dim iRow As Integer = oStm.oLay.ValuesROW(BlkRowEnum.BlockValue).Vrow
                FLWGetCubeValue = oStm.oLay.ValuesN(iRow, LayValuesEnum.Data)

            End If
        End If

        Call SelPush(oStm, "Pop")

    End Function

    ''' <summary>
    ''' Searches a TEN cube for Word within Distance and turns the matches into selections. When
    ''' EntityIdx &lt;= 0 it builds one selection per dimension; otherwise only for that entity. The
    ''' selections are appended to Request, which is passed ByRef, and are also returned. Both the
    ''' search and the selections built from it use a clone of the cleaned request.
    ''' </summary>
    Public Shared Function GetRequestCutIronOnCube(oStm As COMMON_TYPES_NET.oStmType, ByRef Request As ClientRequestWithFilters, EntityIdx As Integer, CubeName As String, Word As String, Distance As Integer, KeepMode As Boolean) As List(Of UserSelection)

        Dim SelctionsList As New List(Of UserSelection)
        Try


            ' Unless KeepMode is set, earlier selections on the target entity are removed. They
            ' are collected in a separate list first, so the list is not changed while it is
            ' enumerated.
            If Not IsNothing(Request.ClientFilters.Selections(Request.DbName)) AndAlso Not KeepMode Then
                Dim choosenSelectionList As New List(Of UserSelection)
                For Each esm In Request.ClientFilters.Selections(Request.DbName)
                    If esm.EntityIdx = EntityIdx Then
                        choosenSelectionList.Add(esm)
                    End If
                Next
                If choosenSelectionList.Count > 0 Then
                    For Each esm In choosenSelectionList
                        Call Request.ClientFilters.Selections(Request.DbName).Remove(esm)
                    Next
                End If
            End If

            ' Page elements on the target entity are always cleared, even in KeepMode.
            If Not IsNothing(Request.ClientFilters.Pages(Request.DbName)) Then
                For Each esm In Request.ClientFilters.Pages(Request.DbName)
                    If esm.EntityIdx = EntityIdx Then esm.ElementsList.Clear()
                Next
            End If

            ' Unless KeepMode is set and there is more than one page, the search is widened. A
            ' page is cleared when it is not clicked, holds exactly one element, shares its tree
            ' with another page and is a dimension of the cube. For example, an unclicked Month
            ' page with one element, next to a Year page from the same tree, is cleared.
            If Not KeepMode AndAlso Not IsNothing(Request.ClientFilters.Pages(Request.DbName)) AndAlso Request.ClientFilters.Pages(Request.DbName).Count > 1 Then
                For Each pg In Request.ClientFilters.Pages(Request.DbName)
                    If oStm.oDtb.DDe(oStm.oDtb.EntTbl(pg.EntityIdx)).Tree > 0 Then
                        Dim find As Boolean = False
                        For Each pg2 In Request.ClientFilters.Pages(Request.DbName)
                            If pg.EntityIdx <> pg2.EntityIdx AndAlso oStm.oDtb.DDe(oStm.oDtb.EntTbl(pg.EntityIdx)).Tree = oStm.oDtb.DDe(oStm.oDtb.EntTbl(pg2.EntityIdx)).Tree Then
                                find = True
                                Exit For
                            End If
                        Next
                        If find AndAlso pg.Clicked = PagerActionEnum.None And pg.ElementsList.Count = 1 Then
                            For iVer As Short = 1 To oStm.oDtb.DDvNr
                                If Trim(oStm.oDtb.DDv(iVer).nam) = Trim(CubeName) Then
                                    For iEnt As Short = 1 To oStm.oDtb.DDv(iVer).Dims.nrd
                                        If pg.EntityIdx = oStm.oDtb.DDv(iVer).Dims.dmh(iEnt) Then
                                            pg.ElementsList.Clear()
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next

                        End If
                    End If
                Next
            End If
            'end of selezioni pulite
            Dim RequestCopy As ClientRequestWithFilters = CType(Z_Users.Clone(Request), ClientRequestWithFilters)
            'Clear all selections(pages and instat) and keep entities
            Call SelResetAll(oStm, True)

            Call SelPush(oStm, "Push")
            oStm.SessionDTB.oJob.JOBrunning = False

            oStm.SessionDTB.oScr.Initialize()
            oStm.SessionDTB.oScr.Initialize()
            AnswerSel(oStm, RequestCopy)
            If IsNothing(RequestCopy.ClientFilters.Selections(RequestCopy.DbName)) Then
                RequestCopy.ClientFilters.Selections(RequestCopy.DbName) = New List(Of UserSelection)
            End If

            oStm.SessionDTB.oJob.JOBrunning = False
            Dim CtrlIron As New Dictionary(Of Integer, ConcurrentDictionary(Of Integer, Byte))
            Dim ItemIsCorrectlySelected As Boolean = False
            Dim DDv As DDvType = Nothing

            For iVer As Short = 1 To oStm.oDtb.DDvNr
                ' Only the version-1 DDv with this name is used. The loop stops at the first match
                ' even when that DDv is not a TEN cube or is empty, and in that case the search
                ' does not run.
                If CubeName = oStm.oDtb.DDv(iVer).nam AndAlso oStm.oDtb.DDv(iVer).ver = 1 Then

                    DDv = oStm.oDtb.DDv(iVer)

                    If DDv.tenMode > 0 AndAlso Not DDv.IsEmpty(False) Then
                        For iDim As Short = 1 To DDv.Dims.nrd
                            ' CtrlIron gets one empty set per cube dimension, keyed by entity
                            ' index. SelectCutIron fills each set with the matching element
                            ' indexes.
                            CtrlIron.Add(DDv.Dims.dmh(iDim), New ConcurrentDictionary(Of Integer, Byte))
                        Next
                        ItemIsCorrectlySelected = DDv.BAR5TEN.SelectCutIron(oStm, EntityIdx, Word, Distance, CtrlIron)
                    End If

                    Exit For
                End If
            Next
            ' ItemIsCorrectlySelected can be True only after DDv was assigned. Passing this check
            ' therefore means DDv is set for the dimension loop below.
            If Not ItemIsCorrectlySelected Then Throw New BoardServerException(BoardErrorCodes.TEN_INVALID_SELECTION_ON_ELEMENTS)

            For iDim As Short = 1 To DDv.Dims.nrd
                Dim ENTidx As Integer = DDv.Dims.dmh(iDim)
                If EntityIdx <= 0 OrElse EntityIdx = ENTidx Then

                    Dim getUS As New UserSelection
                    'Entity is NOT selected If dimension has no selections
                    If CtrlIron(ENTidx).Count = 0 Then
                        If Not oStm.SessionDTB.BasedOnInstatZeroDDe.Contains(oStm.oDtb.EntTbl(ENTidx)) Then oStm.SessionDTB.BasedOnInstatZeroDDe.Add(oStm.oDtb.EntTbl(ENTidx))

                        getUS.EntityIdx = ENTidx
                        getUS.Mode = UserSelectionMode.All
                        Dim astElems As New UserSelectionElement
                        astElems.ElementIdx = 0
                        getUS.ElementsList.Add(astElems)
                    Else
                        getUS.EntityIdx = ENTidx
                        getUS.Mode = UserSelectionMode.Partial
                        For Each selInt In CtrlIron(ENTidx).Keys
                            Dim elm As New UserSelectionElement
                            elm.ElementIdx = selInt
                            getUS.ElementsList.Add(elm)
                        Next


                    End If
                    If IsNothing(Request.ClientFilters.Selections(Request.DbName)) Then
                        Request.ClientFilters.Selections(Request.DbName) = New List(Of UserSelection)
                    End If
                    Request.ClientFilters.Selections(Request.DbName).Add(getUS)
                    SelctionsList.Add(getUS)

                End If
            Next

            Return SelctionsList
        Catch ex As Exception
            ' BoardServerException passes through unchanged, and any other failure is wrapped as
            ' SELECTION_BUILDER_EXCEPTION.
            If TypeOf ex Is BoardServerException Then Throw ex
            Throw New BoardServerException(BoardErrorCodes.SelectID_SELECTION_BUILDER_EXCEPTION, ex)
        Finally
            ' Runs on every exit, including exits by exception. It resets the selections, pushes
            ' the reset state and reinitializes the screen.
            oStm.SessionDTB.oJob.JOBrunning = False
            Call SelResetAll(oStm, True)
            Call SelPush(oStm, "Push")
            oStm.SessionDTB.oScr.Initialize()
        End Try


    End Function

    ''' <summary>
    ''' Searches one entity's codes, or its descriptions when OnDescription is set, for Word within
    ''' Distance. It returns that entity's selection. With CrossSparsity, it also returns the
    ''' selections CnjSelection derives for other entities. Every returned selection is also
    ''' appended to Request. Page cleanup is limited to the target entity here, unlike the cube
    ''' variant.
    ''' </summary>
    Public Shared Function GetRequestCutIronOnEntity(oStm As COMMON_TYPES_NET.oStmType, ByRef Request As ClientRequestWithFilters, EntityIdx As Integer, OnDescription As Boolean, Word As String, Distance As Integer, CrossSparsity As Boolean, KeepMode As Boolean) As List(Of UserSelection)

        Dim SelctionsList As New List(Of UserSelection)
        Try


            If Not IsNothing(Request.ClientFilters.Selections(Request.DbName)) AndAlso Not KeepMode Then
                Dim choosenSelectionList As New List(Of UserSelection)
                For Each esm In Request.ClientFilters.Selections(Request.DbName)
                    If esm.EntityIdx = EntityIdx Then
                        choosenSelectionList.Add(esm)
                    End If
                Next
                If choosenSelectionList.Count > 0 Then
                    For Each esm In choosenSelectionList
                        Call Request.ClientFilters.Selections(Request.DbName).Remove(esm)
                    Next
                End If
            End If


            If Not IsNothing(Request.ClientFilters.Pages(Request.DbName)) Then
                For Each esm In Request.ClientFilters.Pages(Request.DbName)
                    If esm.EntityIdx = EntityIdx Then esm.ElementsList.Clear()
                Next
            End If

            Dim RequestCopy As ClientRequestWithFilters = CType(Z_Users.Clone(Request), ClientRequestWithFilters)
            'Clear all selections(pages and instat) and keep entities
            Call SelResetAll(oStm, True)
            Call SelPush(oStm, "Push")
            oStm.SessionDTB.oJob.JOBrunning = False
            oStm.SessionDTB.oScr.Initialize()
            oStm.SessionDTB.oScr.Initialize()
            AnswerSel(oStm, RequestCopy)

            If IsNothing(RequestCopy.ClientFilters.Selections(RequestCopy.DbName)) Then
                RequestCopy.ClientFilters.Selections(RequestCopy.DbName) = New List(Of UserSelection)
            End If


            oStm.SessionDTB.oJob.JOBrunning = False
            Dim myEntity As clsENT = oStm.oDtb.ENT(oStm.oDtb.EntTbl(EntityIdx))
            Dim CtrlIron As New HashSet(Of Integer)
            Dim ItemIsCorrectlySelected As Boolean = False
            ' The search runs only when the entity has members and its Instat is non-zero after
            ' the cloned request was applied. Otherwise the invalid-selection error below is
            ' raised.
            If myEntity.IdxMax > 0 AndAlso oStm.SessionDTB.oEnt(myEntity.iDDe).Instat <> 0 Then
                ItemIsCorrectlySelected = myEntity.SelectCutIron(oStm, OnDescription, Word, Distance, CtrlIron)
            End If
            If Not ItemIsCorrectlySelected Then Throw New BoardServerException(BoardErrorCodes.TEN_INVALID_SELECTION_ON_ELEMENTS)
            Dim getUS As New UserSelection
            'Entity is NOT selected if the list has no items (the list have different selected items managed in different threads ) 
            If CtrlIron.Count = 0 Then
                ' No matches gives an "All" selection holding element 0, and the entity is
                ' recorded in BasedOnInstatZeroDDe. Otherwise a "Partial" selection lists every
                ' matched row index.
                If Not oStm.SessionDTB.BasedOnInstatZeroDDe.Contains(myEntity.iDDe) Then oStm.SessionDTB.BasedOnInstatZeroDDe.Add(oStm.oDtb.EntTbl(EntityIdx))

                getUS.EntityIdx = EntityIdx
                getUS.Mode = UserSelectionMode.All
                Dim astElems As New UserSelectionElement
                astElems.ElementIdx = 0
                getUS.ElementsList.Add(astElems)
            Else
                getUS.EntityIdx = EntityIdx
                getUS.Mode = UserSelectionMode.Partial
                For Each selInt In CtrlIron
                    Dim elm As New UserSelectionElement
                    elm.ElementIdx = selInt
                    getUS.ElementsList.Add(elm)
                Next

            End If
            If IsNothing(Request.ClientFilters.Selections(Request.DbName)) Then
                Request.ClientFilters.Selections(Request.DbName) = New List(Of UserSelection)
            End If
            Request.ClientFilters.Selections(Request.DbName).Add(getUS)
            SelctionsList.Add(getUS)

            ' For CrossSparsity, the new selection is kept in the session first. CnjSelection is
            ' then asked for the selections it implies on other entities, and those are appended
            ' to both lists. Any selection it returns for the target entity itself is skipped.
            If CrossSparsity Then
                Call SelKeepList(oStm, getUS, UserSelectionMode.Partial)
                For Each es In SelectModule.CnjSelection(oStm, EntityIdx)
                    If es.EntityIdx <> EntityIdx Then
                        Request.ClientFilters.Selections(RequestCopy.DbName).Add(es)
                        SelctionsList.Add(es)
                    End If
                Next
            End If
            Return SelctionsList
        Catch ex As Exception
            If TypeOf ex Is BoardServerException Then Throw ex
            Throw New BoardServerException(BoardErrorCodes.SelectID_SELECTION_BUILDER_EXCEPTION, ex)
        Finally
            oStm.SessionDTB.oJob.JOBrunning = False
            Call SelResetAll(oStm, True)
            Call SelPush(oStm, "Push")
            oStm.SessionDTB.oScr.Initialize()
        End Try

    End Function

    ''' <summary>
    ''' Selects the members of EntityIdx that have data in the named cube under the request's other
    ''' selections. It builds a one-entity, one-block layout, runs it with BLK_00.Lancio, and reads
    ''' the member rows back from SpreadRatLng. The resulting selection is appended to Request and
    ''' returned. It throws TEN_INVALID_SELECTION_ON_ELEMENTS when EntityIdx is 0, when the cube
    ''' name is unknown, or when the run leaves Semaforo at 1 or below. The page cleanup steps match
    ''' GetRequestCutIronOnCube.
    ''' </summary>
    Public Shared Function GetRequestBasedOn(oStm As COMMON_TYPES_NET.oStmType, ByRef Request As ClientRequestWithFilters, EntityIdx As Integer, CubeName As String, KeepMode As Boolean) As UserSelection
        Try
            If Not IsNothing(Request.ClientFilters.Selections(Request.DbName)) AndAlso Not KeepMode Then
                Dim choosenSelectionList As New List(Of UserSelection)
                For Each esm In Request.ClientFilters.Selections(Request.DbName)
                    If esm.EntityIdx = EntityIdx Then
                        choosenSelectionList.Add(esm)
                    End If
                Next
                If choosenSelectionList.Count > 0 Then
                    For Each esm In choosenSelectionList
                        Call Request.ClientFilters.Selections(Request.DbName).Remove(esm)
                    Next
                End If
            End If

            If Not IsNothing(Request.ClientFilters.Pages(Request.DbName)) Then
                For Each esm In Request.ClientFilters.Pages(Request.DbName)
                    If esm.EntityIdx = EntityIdx Then esm.ElementsList.Clear()
                Next
            End If

            If Not KeepMode AndAlso Not IsNothing(Request.ClientFilters.Pages(Request.DbName)) AndAlso Request.ClientFilters.Pages(Request.DbName).Count > 1 Then
                For Each pg In Request.ClientFilters.Pages(Request.DbName)
                    If oStm.oDtb.DDe(oStm.oDtb.EntTbl(pg.EntityIdx)).Tree > 0 Then
                        Dim find As Boolean = False
                        For Each pg2 In Request.ClientFilters.Pages(Request.DbName)
                            If pg.EntityIdx <> pg2.EntityIdx AndAlso oStm.oDtb.DDe(oStm.oDtb.EntTbl(pg.EntityIdx)).Tree = oStm.oDtb.DDe(oStm.oDtb.EntTbl(pg2.EntityIdx)).Tree Then
                                find = True
                                Exit For
                            End If
                        Next
                        If find AndAlso pg.Clicked = PagerActionEnum.None And pg.ElementsList.Count = 1 Then
                            For iVer As Integer = 1 To oStm.oDtb.DDvNr
                                If Trim(oStm.oDtb.DDv(iVer).nam) = Trim(CubeName) Then
                                    For iEnt As Short = 1 To oStm.oDtb.DDv(iVer).Dims.nrd
                                        If pg.EntityIdx = oStm.oDtb.DDv(iVer).Dims.dmh(iEnt) Then
                                            pg.ElementsList.Clear()
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            'end of selezioni pulite
            Dim RequestCopy As ClientRequestWithFilters = CType(Z_Users.Clone(Request), ClientRequestWithFilters)
            'Clear all selections(pages and instat) and keep entities
            Call SelResetAll(oStm, True)

            Call SelPush(oStm, "Push")
            oStm.SessionDTB.oJob.JOBrunning = False

            oStm.SessionDTB.oScr.Initialize()


            Dim getUS As New UserSelection
            oStm.oLay = GetMyLayout(oStm, 2400)

            If EntityIdx = 0 Then
                Throw New BoardServerException(BoardErrorCodes.TEN_INVALID_SELECTION_ON_ELEMENTS)
            Else
                ' Finds the DDe whose idx equals EntityIdx and puts it as the layout's only
                ' entity.
                For Ide2 As Integer = 1 To oStm.oDtb.DDeNr
                    If oStm.oDtb.DDe(Ide2).idx = EntityIdx Then
                        oStm.oLay.Ents(1).DDe = CShort(Ide2)
                        oStm.oLay.Ents(1).Grp = 1
                        oStm.oLay.Ents(1).idx = oStm.oDtb.DDe(Ide2).idx
                        Exit For
                    End If
                Next
                oStm.oLay.EntsNr = 1
                oStm.oLay.BlockNr = 1
                ReDim oStm.oLay.Block(1)
                oStm.oLay.Block(1).Initialize()

                For iver As Integer = 1 To oStm.oDtb.DDvNr
                    If Trim(oStm.oDtb.DDv(iver).nam) = Trim(CubeName) Then
                        oStm.oLay.Block(1).nam = oStm.oDtb.DDv(iver).nam
                        Exit For
                    End If
                Next
                oStm.oLay.Block(1).factor = 1
                oStm.oLay.Block(1).tipo = BlockTypeEnum.Cube


                If Trim(oStm.oLay.Block(1).nam) = String.Empty Then
                    Throw New BoardServerException(BoardErrorCodes.TEN_INVALID_SELECTION_ON_ELEMENTS)
                Else

                    oStm.SessionDTB.oScr.Initialize()
                    AnswerSel(oStm, RequestCopy)
                    If IsNothing(RequestCopy.ClientFilters.Selections(RequestCopy.DbName)) Then
                        RequestCopy.ClientFilters.Selections(RequestCopy.DbName) = New List(Of UserSelection)
                    End If

                    oStm.SessionDTB.oJob.JOBrunning = False

                    Call BLK_00.Lancio(oStm, "none", -7, False)
                    If oStm.oLay.Semaforo <= 1 Then
                        Throw New BoardServerException(BoardErrorCodes.TEN_INVALID_SELECTION_ON_ELEMENTS)

                    Else


                        ' Rows 2 to SpreadRN are copied into positions 1 to SpreadRN - 1, and
                        ' position 0 is never used. For example, SpreadRN 4 fills positions 1, 2
                        ' and 3. A row whose third column is not 2 leaves its position at 0, and
                        ' that 0 is still added below.
                        Dim ListaSelElem(oStm.oLay.SpreadRN - 1) As Integer
                        For iSp As Integer = 2 To oStm.oLay.SpreadRN
                            If oStm.oLay.SpreadRatLng(3, iSp) = 2 Then
                                ListaSelElem(iSp - 1) = oStm.oLay.SpreadRatLng(1, iSp)
                            End If
                        Next

                        ' When SpreadRN is 1, no member row came back. The result is an "All"
                        ' selection holding element 0, and the entity is recorded in
                        ' BasedOnInstatZeroDDe.
                        If oStm.oLay.SpreadRN = 1 Then

                            If Not oStm.SessionDTB.BasedOnInstatZeroDDe.Contains(oStm.oDtb.EntTbl(EntityIdx)) Then oStm.SessionDTB.BasedOnInstatZeroDDe.Add(oStm.oDtb.EntTbl(EntityIdx))

                            getUS.EntityIdx = EntityIdx
                            getUS.Mode = UserSelectionMode.All
                            Dim astElems As New UserSelectionElement
                            astElems.ElementIdx = 0
                            getUS.ElementsList.Add(astElems)
                        Else

                            getUS.EntityIdx = EntityIdx
                            getUS.Mode = UserSelectionMode.Partial
                            For iSpElem As Integer = 1 To UBound(ListaSelElem)
                                Dim elm As New UserSelectionElement
                                elm.ElementIdx = ListaSelElem(iSpElem)
                                getUS.ElementsList.Add(elm)
                            Next
                        End If

                        If IsNothing(Request.ClientFilters.Selections(Request.DbName)) Then
                            Request.ClientFilters.Selections(Request.DbName) = New List(Of UserSelection)
                        End If
                        Request.ClientFilters.Selections(Request.DbName).Add(getUS)

                        If getUS.EntityIdx = EntityIdx Then
                            GetRequestBasedOn = getUS
                        End If
                    End If
                End If

            End If

            Return GetRequestBasedOn
        Catch ex As Exception
            If TypeOf ex Is BoardServerException Then Throw ex
            Throw New BoardServerException(BoardErrorCodes.SelectID_SELECTION_BUILDER_EXCEPTION, ex)
        Finally
            oStm.SessionDTB.oJob.JOBrunning = False
            Call SelResetAll(oStm, True)
            Call SelPush(oStm, "Push")
            ' The layout taken from GetMyLayout is released in the Finally block, after the
            ' selection reset and push.
            Call FreeMyLayout(oStm.oLay, False)
            oStm.SessionDTB.oScr.Initialize()
        End Try
    End Function

#End Region

#Region "Mgt Job"

    ''' <summary>
    ''' With EntityIdx &gt; 0, it normalizes only the tree of the matching entity, and an entity
    ''' with no tree (Tree &lt;= 0) leaves everything unchanged. With EntityIdx &lt;= 0, it
    ''' normalizes the whole database. Either way, if the selection or security cache is enabled,
    ''' the user's cached selections are dropped under SLK_SelB.
    ''' </summary>
    Public Shared Function FLWNormalize(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequest, EntityIdx As Integer) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Dim iDDe As Short
        If EntityIdx > 0 Then
            For iDDe = 1 To oStm.oDtb.DDeNr
                If oStm.oDtb.DDe(iDDe).idx = EntityIdx Then
                    If oStm.oDtb.DDe(iDDe).Tree <= 0 Then
                        Exit For
                    Else
                        Call BEng_DB.RELNor_EseguiImplicit(oStm, oStm.oDtb.DDe(iDDe).Tree)
                        Exit For
                    End If
                End If
            Next iDDe
        Else
            Call BEng_DB.BDB_RelNor(oStm)
        End If

        If DB10params.UserSelectCache OrElse DB10params.UserSecurityCache Then
            SyncLock oStm.oUsr.SLK_SelB
                oStm.oUsr.SelLast = New Dictionary(Of String, clsSelPark)
                oStm.oUsr.SelB = Nothing
            End SyncLock
        End If
        Response.ServerFilters = Nothing
        Response.DD = Nothing
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)

        Return Response

    End Function

    ''' <summary>
    ''' Runs a data-reader protocol over the files named by FileSpecs, over a URL, or with no input
    ''' file, depending on the protocol. Response.DD reports the database changes after the last
    ''' successful read.
    ''' </summary>
    Public Shared Function FLWDataRead(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, ProtocolIdxClientSide As Integer, ProtocolTypeClientSide As BoardUtilities.DataReadProtocolType, FileSpecs As String, OnErrorStop As Boolean, LogFileDo As Boolean, UseFilters As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Dim iDRP As Integer = DReadProtocols.GetProtocolIdxServerSide(ProtocolTypeClientSide, ProtocolIdxClientSide)

        Dim iPos As Integer
        Dim wLog As String = ""
        ' wLog is a three-character flag string. The first character is "0" when stopping on
        ' error, else "1". The second is "1" when a log file is wanted. The third is always "0".
        ' For example, OnErrorStop True with LogFileDo True gives "010".
        If OnErrorStop Then wLog += "0" Else wLog += "1"
        If LogFileDo Then wLog += "1" Else wLog += "0"
        wLog += "0" ' DeleteFile

        FileSpecs = Trim(FileSpecs)

        Dim DReadProtocol As DReadProtocol = DReadProtocols.LoadProtocol(oStm, iDRP)
        Dim basePathProtocols As String
        Dim nFilePro As String
        If Not DReadProtocol.HTTPmode Then
            ' "all" or "*.*" uses the protocol's own path and pattern. Any other spec is split at
            ' the last backslash before the first wildcard ('?' is looked for first, then '*').
            ' For example, `C:\in\d*.txt` gives folder `C:\in\` and pattern `d*.txt`. Without a
            ' wildcard, `C:\in\data.txt` gives `C:\in\` and `data.txt`.
            If FileSpecs.ToLower = "all" Or FileSpecs = "*.*" Then
                basePathProtocols = DReadProtocol.path
                nFilePro = DReadProtocol.pattern
            Else
                iPos = InStr(FileSpecs, "?", CompareMethod.Binary)
                If iPos = 0 Then iPos = InStr(FileSpecs, "*", CompareMethod.Binary)
                If iPos = 0 Then
                    iPos = InStrRev(FileSpecs, "\", , CompareMethod.Binary)


                    basePathProtocols = Microsoft.VisualBasic.Left(FileSpecs, iPos)
                    nFilePro = Microsoft.VisualBasic.Mid(FileSpecs, iPos + 1)
                Else
                    basePathProtocols = Microsoft.VisualBasic.Left(FileSpecs, iPos - 1)
                    iPos = InStrRev(basePathProtocols, "\", , CompareMethod.Binary)

                    basePathProtocols = Microsoft.VisualBasic.Left(FileSpecs, iPos)
                    nFilePro = Microsoft.VisualBasic.Mid(FileSpecs, iPos + 1)
                End If

            End If
        Else
            ' For HTTP-mode Beam, DataImport and Services protocols, an empty spec falls back to
            ' the protocol path. For Theobald protocols, the protocol path is prefixed to a
            ' non-empty spec, and a decimalseparator parameter taken from the current culture's
            ' currency separator is appended unless one is already present.
            If ProtocolTypeClientSide = BoardUtilities.DataReadProtocolType.Beam Or ProtocolTypeClientSide = BoardUtilities.DataReadProtocolType.DataImport Or ProtocolTypeClientSide = BoardUtilities.DataReadProtocolType.Services Then
                If String.IsNullOrEmpty(FileSpecs) Then
                    FileSpecs = DReadProtocol.path
                Else
                    If DReadProtocol.Theobald Then
                        FileSpecs = DReadProtocol.path & FileSpecs
                    End If
                End If
                If DReadProtocol.Theobald Then
                    If Not FileSpecs.ToLower.Contains("&decimalseparator") Then
                        FileSpecs = FileSpecs & "&decimalseparator=" & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
                    End If
                End If
            End If
        End If
        basePathProtocols = KLS_WrapFilePath(oStm.oDtb, basePathProtocols)
        If UseFilters Then
            Call AnswerSel(oStm, Request, Response)
            Call SelPush(oStm, "Push")
        End If
        Dim ResultOnCommands As Boolean = False
        ' Protocol indexes from 1 to 9999 read input. Every matching file in an existing folder is
        ' read. Failing that, an HTTP address or a Services protocol is read once. Any other index
        ' runs ReadDo with no file.
        If iDRP > 0 And iDRP < 10000 Then

            If IO.Directory.Exists(basePathProtocols) Then
                For Each fil As String In Directory.GetFiles(basePathProtocols, nFilePro)
                    If ReadDo(oStm, iDRP, wLog, fil, False, UseFilters, 0) Then
                        ' DD is taken after each successful read. A later failure keeps the last
                        ' successful DD, and DD becomes Nothing only if no earlier file succeeded.
                        Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
                        ResultOnCommands = True
                    Else
                        'created for subfolderbatch when only first fail
                        If Not ResultOnCommands Then Response.DD = Nothing
                    End If
                Next
            ElseIf COMMON_GEN.IsHTTPaddress(FileSpecs) OrElse ProtocolTypeClientSide = BoardUtilities.DataReadProtocolType.Services Then
                If ReadDo(oStm, iDRP, wLog, FileSpecs, False, UseFilters, 0) Then
                    Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
                    ResultOnCommands = True
                Else
                    'created for subfolderbatch when only first fail
                    If Not ResultOnCommands Then Response.DD = Nothing
                End If
            End If
        Else
            If ReadDo(oStm, iDRP, wLog, "", False, UseFilters, 0) Then
                Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
                ResultOnCommands = True
            Else
                'created for subfolderbatch when only first fail
                If Not ResultOnCommands Then Response.DD = Nothing
            End If
        End If
        Response.ServerFilters = Nothing
        ' When security is active, a read into a database whose name starts with "~" is followed
        ' by a reload of the security coordinates.
        If BEng_DB.DTBsSecurityActive AndAlso oStm.oDtb.DbNam.StartsWith("~") Then
            Call NetSecurity.SecurityReloadCoordinatesEX(oStm)
        End If
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)

        Return Response
    End Function


    ''' <summary>
    ''' Re-aggregates a cube. Without UseFilters, the request's filters are replaced by an empty
    ''' set, so the align covers all data. Non-TEN cubes run JOBdoSum with the version found below,
    ''' or version 0 when CubeVersion is not positive or no DDv matches it. TEN cubes are aligned
    ''' with tenAlignHDDv only when they hold data.
    ''' </summary>
    Public Shared Function FLWAlignCube(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, CubeName As String, CubeVersion As Short, UseFilters As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Response.DD = Nothing
        Dim iCubeVersion As Short
        'Get the Summable Version of the cube
        Dim ddvIdx As Short = BEng_DD.GetBiggestDDvByNam(oStm.oDtb, CubeName)
        Dim Summable As DDvType = oStm.oDtb.DDv(ddvIdx)

        If Not UseFilters Then Request.ClientFilters = New ClientFilters
        AnswerSel(oStm, Request, Response)
        Call SelPush(oStm, "Push")

        If Summable.tenMode = 0 Then

            oStm.oLay = GetMyLayout(oStm, 2400)
            'Cerco quella che ha Version, naturalmente deve coincidere con idCubo

            iCubeVersion = 0
            If CubeVersion > 0 Then
                For ijj As Short = 1 To oStm.oDtb.DDvNr
                    ' The name match ignores case and surrounding spaces, and the version must
                    ' also match. The first hit supplies the DDv index passed to JOBdoSum.
                    If Trim(UCase(oStm.oDtb.DDv(ijj).nam)) = Trim(UCase(CubeName)) And oStm.oDtb.DDv(ijj).ver = CubeVersion Then
                        iCubeVersion = ijj
                        Exit For
                    End If

                Next
            End If
            ' This loop only confirms that some DDv has the cube name. JOBdoSum then runs once,
            ' with JobAcrDDe cleared both before and after the call.
            For ijj = 1 To oStm.oDtb.DDvNr
                If Trim(UCase(oStm.oDtb.DDv(ijj).nam)) = Trim(UCase(CubeName)) Then
                    'Non deve ricalcolare neppure le subtotal
                    oStm.SessionDTB.oScr.Initialize()

                    oStm.SessionDTB.oJob.JobAcrDDe = 0
                    Call JOB_00.JOBdoSum(oStm, 0, CubeName, iCubeVersion, UseFilters, False, True)
                    oStm.SessionDTB.oJob.JobAcrDDe = 0

                    Exit For
                End If

            Next

        Else
            If Not Summable.IsEmpty(False) Then

                If UseFilters Then
                    Call Z_Test.tenAlignHDDv(oStm, Summable.idx, True)
                Else
                    Call Z_Test.tenAlignHDDv(oStm, Summable.idx, True)
                End If
            End If
        End If
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
        ' Set after finalizing. An unfiltered align returns empty client and server filters
        ' instead of the finalized ones.
        If Not UseFilters Then

            Response.ClientFilters = New ClientFilters()
            Response.ServerFilters = New ServerFilters()
        End If

        Return Response
    End Function

    ''' <summary>
    ''' Runs a dataflow described by a client layout. The first cube block with an algorithm picks
    ''' the target, and its tenMode decides between the TEN launcher, the back-compatible launcher
    ''' and the regular launcher. When the launcher reports success, the database version is bumped
    ''' and a new response carrying the selection and DD replaces the first one. If no cube block
    ''' has an algorithm, the response is finalized and returned without running anything.
    ''' </summary>
    Public Shared Function FLWDataFlow(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, wLay As CoreLayout, LoopOverAllSparsityMembers As Boolean, TryForceHBMP As Boolean, DataFlowBackCompatibile As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Response.DD = Nothing
        oStm.oLay = GetMyLayout(oStm, 2400)
        Call TranslateLayout(oStm, wLay)

        Dim BuildNewDtb As Boolean

        Dim isJOINasFormulaDefinition As Boolean = False
        Dim jobalgo As String = String.Empty
        Try
            If oStm.oLay.BlockNr = 3 AndAlso Not String.IsNullOrEmpty(oStm.oLay.Block(3).alg) Then
                jobalgo = oStm.oLay.Block(3).alg

                ' A third block whose algorithm contains "join" (in any case) and "(" and ends
                ' with ")" switches on join mode and join clear. The algorithm is then cut to the
                ' text between the first "(" and the last ")", so "JOIN( a+b )" becomes "a+b".
                If oStm.oLay.Block(3).alg.ToLower.Contains("join") AndAlso oStm.oLay.Block(3).alg.Contains("(") AndAlso oStm.oLay.Block(3).alg.Trim.EndsWith(")") Then
                    oStm.SessionDTB.oJob.JoinMode = True
                    oStm.SessionDTB.oJob.JoinClear = True

                    Dim getAlg As String = oStm.oLay.Block(3).alg
                    getAlg = getAlg.Substring(getAlg.IndexOf("(") + 1)
                    getAlg = getAlg.Substring(0, getAlg.LastIndexOf(")"))
                    oStm.oLay.Block(3).alg = getAlg.Trim
                End If
            End If
        Catch ex As Exception
            ' If parsing throws, block 3 gets its unparsed algorithm back.
            oStm.oLay.Block(3).alg = jobalgo
        End Try

        Call AnswerSel(oStm, Request, Response)
        Call SelPush(oStm, "Push")


        oStm.SessionDTB.oJob.JobAcrDDe = 0
        Dim esito As Boolean = False
        Dim Summable As DDvType
        For iBlk As Short = 1 To oStm.oLay.BlockNr
            If oStm.oLay.Block(iBlk).tipo = BlockTypeEnum.Cube AndAlso Not String.IsNullOrEmpty(oStm.oLay.Block(iBlk).alg) Then
                Summable = oStm.oDtb.DDv(BEng_DD.GetBiggestDDvByNam(oStm.oDtb, oStm.oLay.Block(iBlk).nam))
                Exit For
            End If
        Next
        If Not IsNothing(Summable) Then
            If Summable.tenMode > 0 Then
                Call JOB_00.JOBlancioFLW_TEN(oStm, False, 0, BuildNewDtb, LoopOverAllSparsityMembers, esito, TryForceHBMP)
            Else
                If DataFlowBackCompatibile Then
                    Call JOB_00.JOBlancioFLW_BackCompatible(oStm, False, 0, BuildNewDtb, LoopOverAllSparsityMembers, esito)

                Else
                    Call JOB_00.JOBlancioFLW(oStm, False, 0, BuildNewDtb, LoopOverAllSparsityMembers, esito, TryForceHBMP)

                End If

            End If

            ' After the launcher finishes, the job arrays are released and the DD maps are
            ' rebuilt, whether or not it succeeded.
            Call NLiberaJarr(oStm)
            Call BEng_DD.DDramV5(oStm.oDtb, 0, True)
            Call BEng_DD.DDramV6ten(oStm.oDtb)
            If esito Then
                oStm.oDtb.DtbVerSet(0, True)
                Response = New BoardSharedStructures.ActionResponse
                AnswerSel(oStm, Request, Response)
                Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)


            End If
            oStm.SessionDTB.oJob.JobAcrDDe = 0
            If BEng_DB.DTBsSecurityActive AndAlso oStm.oDtb.DbNam.StartsWith("~") Then
                Call NetSecurity.SecurityReloadCoordinatesEX(oStm)
            End If
            Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)

            Return Response
        End If
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
        Return Response
    End Function


    ''' <summary>
    ''' Runs a Nexel job from a client layout. The request's selection is applied only for users
    ''' whose JOBselAsAdmin flag is set; the selection state is pushed in either case.
    ''' </summary>
    Public Shared Function FLWNexelFlow(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, CliLay As CoreLayout, UseConfigurationPages As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Response.DD = Nothing
        oStm.oLay = GetMyLayout(oStm, 2400)
        Call TranslateLayout(oStm, CliLay)
        If oStm.oUsr.JOBselAsAdmin Then
            'We must set selection only if we have stranslate if all previouso  choice , due to a confcusing rule behavious of admin when user seelct /insert a choice in a page.

            Call AnswerSel(oStm, Request, Response)
        End If
        Call SelPush(oStm, "Push")


        oStm.SessionDTB.oJob.JobAcrDDe = 0
        Dim dummy As Integer
        Call Lay_Nexel.NexelJOBlancio(oStm, UseConfigurationPages)


        Call NLiberaJarr(oStm)
        If dummy <> 0 Then
            oStm.oDtb.DtbVerSet(0, True)
            Response = New BoardSharedStructures.ActionResponse
            AnswerSel(oStm, Request, Response)
            Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
        End If
        oStm.SessionDTB.oJob.JobAcrDDe = 0
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)

        Return Response
    End Function


    ''' <summary>
    ''' Applies the request's selection and returns it in the finalized response, with no DD.
    ''' </summary>
    Public Shared Function FLWSelection(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Response.DD = Nothing
        AnswerSel(oStm, Request, Response)
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)

        Return Response

    End Function

    Public Shared Function FLWExecuteProcedure(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequest, ThisProcedure As String) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Return Response


    End Function

#End Region

#Region "Cancellazioni"

    ''' <summary>
    ''' Clears every member of one entity, after logging an "EC" entry. It clears nothing when the
    ''' entity is unknown (the index maps to 0 or below) or already empty. DD is returned in both
    ''' cases, so the client can compare it with its cache version.
    ''' </summary>
    Public Shared Function FLWClearEntity(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequest, EntityIdx As Integer) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Dim iDDe As Integer = oStm.oDtb.EntTbl(EntityIdx)
        If iDDe > 0 AndAlso oStm.oDtb.DDe(iDDe).ItemNr > 0 Then
            Call BEng_Utils.DtbLogSet(oStm, "EC", "Entity Cleared", False, Trim(oStm.oDtb.DDe(iDDe).est), String.Empty, 0, 0, 0, 0, String.Empty, String.Empty)
            Call BEng_DB.GENclrENT(oStm, iDDe, False)
            oStm.oDtb.DtbVerSet(0, True)
        End If
        Response.ServerFilters = Nothing
        Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)

        Return Response

    End Function

    ''' <summary>
    ''' Has two paths. The filtered path clears only the selected range of the cube's largest DDv
    ''' and can re-aggregate afterwards. The unfiltered path clears the whole cube by name, and only
    ''' when some version of it holds data. A TEN cube always takes the unfiltered path. It returns
    ''' Nothing when the target DDv is Nothing.
    ''' </summary>
    Public Shared Function FLWClearCube(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, CubeName As String, UseFilters As Boolean, DoSummarize As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Response.ServerFilters = Nothing
        Response.DD = Nothing
        Dim iCub As Integer
        Dim isClear As Boolean
        If UseFilters Then
            oStm.SessionDTB.oJob.JOBtargetDDv = oStm.oDtb.DDvBiggestByNam(Trim(UCase(CubeName)))
            Dim Summable As DDvType = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)
            If IsNothing(Summable) Then Return Nothing
            If Summable.tenMode > 0 Then UseFilters = False
        End If
        If UseFilters Then

            oStm.SessionDTB.oJob.JOBtargetDDv = oStm.oDtb.DDvBiggestByNam(Trim(UCase(CubeName)))
            oStm.SessionDTB.oJob.JOBcnj = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).CNJ
            Dim Summable As DDvType = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)
            If IsNothing(Summable) Then Return Nothing

            oStm.oLay = GetMyLayout(oStm, 2400)

            AnswerSel(oStm, Request, Response)

            Call SelPush(oStm, "Push")

            ' The range is cleared only when the DDv's prot is 0 and the cube has data. Otherwise
            ' the call just returns DD.
            If Summable.prot = 0 AndAlso Not Summable.IsEmpty(False) Then
                oStm.SessionDTB.oScr.Initialize()
                oStm.SessionDTB.oJob.JobAcrDDe = 0
                Call JOB_00.VRBclearSelectedRange(oStm, Summable, False)
                'Do summarize set to false nexel routines force totalr;, you can not call Summarize without select right

                If DoSummarize Then
                    oStm.SessionDTB.oJob.JobAcrDDe = 0
                    Call JOB_00.JOBdoSum(oStm, 0, CubeName, 0, UseFilters, False, True)
                    oStm.SessionDTB.oJob.JobAcrDDe = 0
                End If
            End If

            Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
        Else
            'if version of same cubebname is already cleared entiorely dont require clear cube  
            Dim AtLeastOneCubeAlreadyClearedEntirely As Boolean = False
            ' The flag becomes True as soon as any DDv with this name, compared without case or
            ' surrounding spaces, holds data. When every version is empty, nothing is cleared and
            ' DD stays Nothing.
            For iCub = 1 To oStm.oDtb.DDvNr
                If Trim(UCase(oStm.oDtb.DDv(iCub).nam)) = Trim(UCase(CubeName)) Then
                    If Not oStm.oDtb.DDv(iCub).IsEmpty(False) Then
                        AtLeastOneCubeAlreadyClearedEntirely = True
                        Exit For
                    End If

                End If
            Next
            If AtLeastOneCubeAlreadyClearedEntirely Then
                'Cerco la prima DDV relativa al cubo
                For iCub = 1 To oStm.oDtb.DDvNr
                    If Trim(UCase(oStm.oDtb.DDv(iCub).nam)) = Trim(UCase(CubeName)) Then
                        isClear = False
                        ' The clear is by cube name, starting from the first matching DDv. When it
                        ' reports success, the selection is popped and DD is read. If DD is then
                        ' not Nothing, the version bump below is skipped.
                        Call JOB_00.VRBclearEntirely(oStm, oStm.oDtb.DDv(iCub).nam, False, isClear)
                        If isClear Then
                            Call SelPush(oStm, "Pop")
                            Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
                        End If
                        If Not IsNothing(Response.DD) Then
                            Exit For
                        End If


                        oStm.oDtb.DtbVerSet(0, True)
                        Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)

                        Exit For
                    End If

                Next
            End If
        End If

        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)

        Return Response
    End Function

    ''' <summary>
    ''' Keeps, for each HDDv group, only the group's largest DDv. It must have a BAR5 file and at
    ''' least 4 dimensions. Every other DDv in the group is deleted, along with its record and its
    ''' protocol, and groups left with no items are removed. Afterwards the DD metadata is saved and
    ''' reset, and a full DD is returned.
    ''' </summary>
    Public Shared Function TENRemoveEmptyOrSimpleCubes(oStm As COMMON_TYPES_NET.oStmType) As BoardSharedStructures.ServerResponse
        Dim Response As New ActionResponse
        Response.ServerFilters = Nothing
        Response.DD = Nothing
        Dim oDtb = oStm.oDtb
        Dim l_i_ddv_FileKill As New List(Of Short)

        For Each grp As Integer In oDtb.HDDv.Keys
            Dim tenId As Short = 0
            Dim ddvId As Integer = 0
            ' The candidate is the largest DDv found by the name of the group's first entry. tenId
            ' stays 0 when that DDv has no BAR5 file or fewer than 4 dimensions, so every DDv in
            ' the group is queued for deletion.
            Dim ddv = oDtb.DDv(BEng_DD.GetBiggestDDvByNam(oDtb, oDtb.HDDv(grp)(0).nam))

            If FileExists(ddv.BAR5filename) AndAlso ddv.Dims.nrd >= 4 Then
                tenId = ddv.iDDv
                ddvId = grp
            End If

            For iddv As Short = 0 To CShort(oDtb.HDDv(grp).Count - 1)

                If oDtb.HDDv(grp)(iddv).iDDv <> tenId Then l_i_ddv_FileKill.Add(oDtb.HDDv(grp)(iddv).iDDv)

            Next
            For Each ddgr In oStm.oDtb.BeXmlDDv.Groups
                ' A group whose DDv is kept stays listed. Any other group index is removed from
                ' the first DD group that holds it.
                If ddgr.Items.Contains(grp) AndAlso grp <> ddvId Then
                    ddgr.Items.Remove(grp)
                    Exit For
                End If

            Next
            If tenId = 0 Then
                ' When nothing in a group is kept, every protocol that references the cube's name
                ' is removed too.
                Call DReadProtocols.RemoveProtocolsByDeletedNam(oStm, ddv.nam)
            End If

        Next grp
        ' Empty groups are collected first and removed afterwards, so Groups is not changed while
        ' it is enumerated.
        Dim oGruups As New List(Of DD_Group(Of Integer))
        For Each DDgrp In oStm.oDtb.BeXmlDDv.Groups
            If DDgrp.Items.Count = 0 Then oGruups.Add(DDgrp)
        Next
        For Each DDgrp In oGruups
            oStm.oDtb.BeXmlDDv.Groups.Remove(DDgrp)
        Next

        For Each iDDv In l_i_ddv_FileKill
            Dim nomeCubo As String
            nomeCubo = oDtb.DDv(iDDv).nam
            Dim NoCubo As String = nomeCubo & Format(oDtb.DDv(iDDv).ver, "0000")
            For Each BMDVER In oStm.oDtb.BeXmlDDv.Records
                If Trim(nomeCubo) = Trim(BMDVER.nam) And oDtb.DDv(iDDv).ver = BMDVER.ver Then
                    ' A record's protocol is removed only when prot is below 10000. The loop exits
                    ' right after Records.Remove, so the enumeration does not continue over the
                    ' changed list.
                    If BMDVER.prot < 10000 Then Call DReadProtocols.RemoveProtocol(oStm, CShort(BMDVER.prot))
                    oStm.oDtb.BeXmlDDv.Records.Remove(BMDVER)
                    Exit For
                End If
            Next
        Next
        Dim ListofNamVersion As New List(Of String)


        Dim ListOfFIodeletefromhmd As New List(Of String)
        For Each iDDv In l_i_ddv_FileKill
            ' All names are built from oDtb.DDv before any DTBdltVRB call runs. Each name is the
            ' cube name plus a 4-digit version, for example "Sales0002".
            Dim NamVersion As String = oDtb.DDv(iDDv).nam & Format(oDtb.DDv(iDDv).ver, "0000")
            ListofNamVersion.Add(NamVersion)
        Next

        For Each NamVersion In ListofNamVersion
            Call BEng_DB.DTBdltVRB(oStm, NamVersion)
        Next

        oStm.oDtb.BeXmlDDvSerialize()
        Call BEng_DD.DD_Reset(oStm, False, True, True, False, False)

        Response.DD = oStm.oDtb.DDChangedAsk(oStm, "")
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)
        Return Response

    End Function

    ''' <summary>
    ''' Like FLWClearCube, but for a list of cubes, and tenMode is never checked, so UseFilters is
    ''' used exactly as passed. The filtered path applies the selection once and clears each cube's
    ''' selected range. The unfiltered path clears each non-empty cube by name. The database version
    ''' is bumped once at the end if any clear succeeded. It returns Nothing as soon as a target DDv
    ''' is Nothing.
    ''' </summary>
    Public Shared Function FLWClearCubes(oStm As COMMON_TYPES_NET.oStmType, Request As ClientRequestWithFilters, CubeNames As List(Of String), UseFilters As Boolean, DoSummarize As Boolean) As BoardSharedStructures.ActionResponse
        Dim Response As New BoardSharedStructures.ActionResponse
        Response.ServerFilters = Nothing
        Response.DD = Nothing
        Dim iCub As Integer
        Dim isClear As Boolean
        If UseFilters Then

            AnswerSel(oStm, Request, Response)
            Call SelPush(oStm, "Push")
            For Each CubeName In CubeNames
                oStm.SessionDTB.oJob.JOBtargetDDv = oStm.oDtb.DDvBiggestByNam(Trim(UCase(CubeName)))
                oStm.SessionDTB.oJob.JOBcnj = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).CNJ
                Dim Summable As DDvType = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)
                If IsNothing(Summable) Then Return Nothing

                oStm.oLay = GetMyLayout(oStm, 2400)
                ' As in FLWClearCube, a cube is cleared only when its prot is 0 and it holds data,
                ' and summarizing is optional per call.
                If Summable.prot = 0 AndAlso Not Summable.IsEmpty(False) Then
                    oStm.SessionDTB.oScr.Initialize()
                    oStm.SessionDTB.oJob.JobAcrDDe = 0
                    Call JOB_00.VRBclearSelectedRange(oStm, Summable, False)
                    'Do summarize set to false nexel routines force totalr;, you can not call Summarize without select right

                    If DoSummarize Then
                        oStm.SessionDTB.oJob.JobAcrDDe = 0
                        Call JOB_00.JOBdoSum(oStm, 0, CubeName, 0, UseFilters, False, True)
                        oStm.SessionDTB.oJob.JobAcrDDe = 0
                    End If
                End If
            Next
            Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
        Else
            Dim AtLeastOneCubeClearedEntirely As Boolean = False
            For Each CubeName In CubeNames
                Dim AtLeastOneCubeAlreadyClearedEntirely As Boolean = False

                For iCub = 1 To oStm.oDtb.DDvNr
                    If Trim(UCase(oStm.oDtb.DDv(iCub).nam)) = Trim(UCase(CubeName)) Then
                        If Not oStm.oDtb.DDv(iCub).IsEmpty(False) Then
                            AtLeastOneCubeAlreadyClearedEntirely = True
                            Exit For
                        End If

                    End If
                Next
                If AtLeastOneCubeAlreadyClearedEntirely Then
                    'Cerco la prima DDV relativa al cubo
                    For iCub = 1 To oStm.oDtb.DDvNr
                        If Trim(UCase(oStm.oDtb.DDv(iCub).nam)) = Trim(UCase(CubeName)) Then
                            isClear = False
                            ' Only the first DDv with the cube's name is used for the clear, which
                            ' works by name. A failed clear just moves on to the next cube.
                            Call JOB_00.VRBclearEntirely(oStm, oStm.oDtb.DDv(iCub).nam, False, isClear)
                            If isClear Then
                                AtLeastOneCubeClearedEntirely = True
                            Else
                                Exit For
                            End If
                            Exit For
                        End If

                    Next
                End If
            Next
            If AtLeastOneCubeClearedEntirely Then oStm.oDtb.DtbVerSet(0, True)
            Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
        End If

        'If a cubes is updated in dtb, updates also dtb.
        Call Z_Users.ServerResponseFinalize(Response, oStm.oUsr)

        Return Response
    End Function
#End Region

#Region "Library"
    ''' <summary>
    ''' Decides the data extension for a whole folder from its first non-empty `.Cfg` that has a
    ''' sibling data file. `.txt` is checked before `.csv`, so Sales.Cfg with only Sales.csv gives
    ''' ".csv". It falls back to ".txt" when no pair is found or when listing the folder throws, for
    ''' example when the folder is missing.
    ''' </summary>
    Private Shared Function GetFLWallFileExtension(pathAll As String) As String
        Try
            Dim fileExtension As String = String.Empty
            For Each fcfg In Directory.GetFiles(pathAll, "*.Cfg")
                If FileLenght(fcfg) > 0 Then
                    If FileExists(Replace(fcfg, ".Cfg", ".txt")) Then
                        fileExtension = ".txt"
                        Exit For
                    ElseIf FileExists(Replace(fcfg, ".Cfg", ".csv")) Then
                        fileExtension = ".csv"
                        Exit For
                    End If
                End If
            Next
            If fileExtension = String.Empty Then fileExtension = ".txt"
            Return fileExtension
        Catch ex As Exception
            Return ".txt"
        End Try

    End Function


#End Region



End Class
