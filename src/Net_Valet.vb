' These functions are server-side entry points for the valet feature. Each one opens a session
' stream with Z_Users.PreStreamIN, rejects users whose security profile disallows valet, works on
' per-user state in STM.oUsr or on the shared NetValet filter collection, and closes the stream
' with PreStreamOUT in its Finally block. Shared filters are loaded lazily into
' NetValet.ValetFiltersSharedCollection. The current valet lives in STM.oUsr.UserValet, so
' detect-renew and blend calls act on what an earlier upload or shared-file call left there. Seven
' functions turn failures into an empty, False or Nothing result, VLT_DtbBlend turns every failure
' into a generic BoardServerException, and three functions let exceptions pass to the caller. When
' LocalEngine is set, objects crossing the client boundary are cloned.
Imports BoardSharedStructures
Imports BoardUtilities
Imports COMMON_LAYOUT
Imports COMMON_TYPES_NET
Imports COMMON_VALUES_NET
Imports Genidoc = BoardSharedStructures.GeneralDocument
Imports BoardSharedStructures.ServerGlobals
Imports ValetSharedStructures

Public NotInheritable Class Net_Valet

#Region "Valet Shared Filters"

    ''' <summary>
    ''' Returns the keys of the shared filter collection, loading the collection first if needed.
    ''' Any exception yields an empty list, including the security exception, so the caller cannot
    ''' tell a refused user apart from a server with no shared filters.
    ''' </summary>
    Public Shared Function VLT_SharedFiltersGetProtocolNames(ByVal Request As ClientRequest) As List(Of String)

        Dim STM As oStmType
        ' InnedMode starts as NoValue so the Finally block hands PreStreamOUT a defined value even
        ' when PreStreamIN throws before assigning it.
        Dim InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Dim FilterProtocolNames As List(Of String)
        Try
            '                                                                                               ' INITIALIZATION
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.READ_ONLY, False, True, False, "", "", False)
            ' The check refuses the user only when a profile exists and has AllowValet False; a
            ' user with no SecProfile passes.
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            '                                                                                               ' INITIALIZATION for SharedFilters Collection
            If IsNothing(NetValet.ValetFiltersSharedCollection) Then NetValet.ValetFiltersCollectionLoad()
            If Not IsNothing(NetValet.ValetFiltersSharedCollection) Then
                Dim AllDefaultFiltersNames As New List(Of String)
                ' The keys are copied into a new list, so the caller does not receive a view tied
                ' to the shared dictionary.
                AllDefaultFiltersNames.AddRange(NetValet.ValetFiltersSharedCollection.Keys)
                FilterProtocolNames = AllDefaultFiltersNames
            Else
                FilterProtocolNames = New List(Of String)
            End If

        Catch

            FilterProtocolNames = New List(Of String)

        Finally

            Z_Users.PreStreamOUT(Request, STM, InnedMode)

        End Try
        '                                                                                               ' RESULT
        Return FilterProtocolNames

    End Function

    ''' <summary>
    ''' Stores the caller's current UserValetFilters as a shared filter under ValetFilterName
    ''' through NetValet.ValetFiltersSpecialSave. It returns False for an empty name, for a user
    ''' with no filters, or when any exception occurs.
    ''' </summary>
    Public Shared Function VLT_SharedFilterSave(ByVal Request As ClientRequest, ByVal ValetFilterName As String) As Boolean

        Dim STM As oStmType
        Dim InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Dim Result As Boolean
        Try
            '                                                                                                   ' VALIDATE
            If String.IsNullOrEmpty(ValetFilterName) Then Return False
            '                                                                                                   ' INITIALIZATION
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.READ_ONLY, False, True, False, "", "", False)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            ' Returning here still runs the Finally block, which closes the stream opened just
            ' above.
            If IsNothing(STM.oUsr.UserValetFilters) Then Return False
            NetValet.ValetFiltersSpecialSave(ValetFilterName, STM.oUsr.UserValetFilters)
            Result = True

        Catch
            Result = False
        Finally

            Z_Users.PreStreamOUT(Request, STM, InnedMode)

        End Try
        '                                                                                       ' RESULT
        Return Result

    End Function

    ''' <summary>
    ''' Replaces the session's UserValetFilters with the shared entry stored under ValetFilterName.
    ''' The dictionary's object itself is assigned and no clone is made here. An unknown or empty
    ''' name returns False and leaves the user's filters unchanged.
    ''' </summary>
    Public Shared Function VLT_SharedFilterLoad(ByVal Request As ClientRequest, ByVal ValetFilterName As String) As Boolean

        Dim STM As oStmType
        Dim InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Dim Result As Boolean
        Try
            '                                                                                                       ' VALIDATE
            If String.IsNullOrEmpty(ValetFilterName) Then Return False
            '                                                                                                       ' INITIALIZATION
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.READ_ONLY, False, True, False, "", "", False)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            If IsNothing(NetValet.ValetFiltersSharedCollection) Then NetValet.ValetFiltersCollectionLoad()
            ' ContainsKey is tested before indexing, so a missing name takes the False branch
            ' instead of raising KeyNotFoundException.
            If Not IsNothing(NetValet.ValetFiltersSharedCollection) AndAlso NetValet.ValetFiltersSharedCollection.ContainsKey(ValetFilterName) Then
                STM.oUsr.UserValetFilters = NetValet.ValetFiltersSharedCollection(ValetFilterName)
                Result = True
            Else
                Result = False
            End If

        Catch
            Result = False
        Finally

            Z_Users.PreStreamOUT(Request, STM, InnedMode)

        End Try
        '                                                                                       ' RESULT
        Return Result

    End Function

    ''' <summary>
    ''' Removes a named shared filter and then persists the change. It returns True even when the
    ''' name was not in the collection; False only means an empty name or an exception.
    ''' </summary>
    Public Shared Function VLT_SharedFilterDelete(ByVal Request As ClientRequest, ByVal ValetFilterName As String) As Boolean

        Dim STM As oStmType, InnedMode As InnedModeEnum = InnedModeEnum.NoValue, Result As Boolean
        Try

            '                                                                                                   ' VALIDATE
            If String.IsNullOrEmpty(ValetFilterName) Then Return False
            '                                                                                                   ' INITIALIZATION
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.READ_ONLY, False, True, False, "", "", False)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            If IsNothing(NetValet.ValetFiltersSharedCollection) Then NetValet.ValetFiltersCollectionLoad()
            If Not IsNothing(NetValet.ValetFiltersSharedCollection) AndAlso NetValet.ValetFiltersSharedCollection.ContainsKey(ValetFilterName) Then
                NetValet.ValetFiltersSharedCollection.Remove(ValetFilterName)
                ' The removal is written out through the same ValetFiltersSpecialSave routine that
                ' the save path uses, called here with no name and no filters.
                NetValet.ValetFiltersSpecialSave("", Nothing)
            End If
            Result = True

        Catch

            Result = False

        Finally

            Z_Users.PreStreamOUT(Request, STM, InnedMode)

        End Try
        '                                                                                       ' RESULT
        Return Result

    End Function

    ''' <summary>
    ''' Loads the database valet filters into the session and returns the default filter set's
    ''' ValetDtbStandardParams. Unlike the filter functions, this one also requires a Work license
    ''' level.
    ''' </summary>
    Public Shared Function VLT_GetDtbStandardParams(ByVal Request As ClientRequest) As TYPES_VLT.ValetDtbStandardParamsClass

        Dim STM As oStmType
        Dim InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.READ_ONLY, False, False, False, , , False, Nothing, False, False, False, False, True)
            Z_Users.LicenseLevelCheck(STM.oUsr, Security.LicenseType.Work)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            Try
                NetValetActions.ValetDtbFiltersLoad(STM)
                Return STM.oDtb.ValetFiltersDefault.ValetDtbStandardParams
            Catch oEX As Exception

            End Try

            Return Nothing

        Catch

            Return Nothing

        Finally

            Z_Users.PreStreamOUT(Request, STM, InnedMode)

        End Try

    End Function

    ''' <summary>
    ''' Runs the SQL in Protocol and exports the resulting table as CSV text through VLTSQLtoCSV. It
    ''' opens the stream in EXCLUSIVE mode and returns Nothing on any failure. FlatMode and
    ''' CodeDescMode are passed to the export unchanged.
    ''' </summary>
    Public Shared Function VLT_SQLtoCSV(ByVal Request As ClientRequest,
                                        ByVal Protocol As ODBCDataReadProtocol,
                                        ByVal TableName As String,
                                        ByVal FlatMode As Boolean,
                                        ByVal CodeDescMode As Boolean) As String

        Dim STM As oStmType
        Dim InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        ' The saving policy is read before the Try so the Finally block can restore it whether the
        ' call succeeds, fails, or fails inside PreStreamIN.
        Dim SavingPolicyBackup As SavingPolicyEnum = ServerSettings.Default.SavingPolicy
        Try

            '
            ' ============================================================================ 
            ' INITIALIZATION
            ' ============================================================================ 
            '
            ServerSettings.Default.SavingPolicy = SavingPolicyEnum.FaultTolerant
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.EXCLUSIVE, False, False, False, , , False, Nothing, False, False, False, False, True)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            ' The query (connection name, SQL and table name) is recorded on the user before the
            ' data is read, so it stays stored even if the read then fails.
            STM.oUsr.UserValetCurrentQuerySQL = New TYPES_VLT.ValetCurrentQuerySQLClass(Protocol.ProtocolConnection.ConName,
                                                                                        Protocol.SqlSelect, TableName)
            ' The ODBC protocol is wrapped into the DReadProtocol form that BDB_DrlChk expects,
            ' and BDB_DrlChk produces the DataTable that gets exported.
            Dim DReadProtocolSQL As DReadProtocol = DataReadParams.WrapOdbcProtocol(STM, Protocol)
            Dim Data As DataTable = BDB_DrlChk(STM, DReadProtocolSQL)
            '
            ' ============================================================================ 
            ' Export SQL -> VLTSQLtoCSV
            ' ============================================================================ 
            '
            Return VLTSQLtoCSV(STM, TableName, Data, FlatMode, CodeDescMode)

        Catch

            Return Nothing

        Finally

            ServerSettings.Default.SavingPolicy = SavingPolicyBackup
            Z_Users.PreStreamOUT(Request, STM, InnedMode)

        End Try

    End Function


#End Region

    ''' <summary>
    ''' Validates and applies new valet parameters, prepares the session pages, and blends the valet
    ''' data into the database. It returns the resulting DD on success. Every failure, including a
    ''' security or license refusal, reaches the client as the same generic BoardServerException.
    ''' </summary>
    Public Shared Function VLT_DtbBlend(ByVal Request As ClientRequest, ByVal _
    NewUsrParams As TYPES_VLT.ValetParamsClass, ByVal CubesModeReplace As Boolean) As ServerResponse

        Dim STM As oStmType, InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Dim SavingPolicyBackup As SavingPolicyEnum = ServerSettings.Default.SavingPolicy
        Try
            ' FaultTolerant saving stays in effect for the whole blend and is restored in Finally
            ' from the backup taken one line earlier.
            ServerSettings.Default.SavingPolicy = SavingPolicyEnum.FaultTolerant
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.EXCLUSIVE, False, False, False, "", "", False, Nothing, False, False, False, False, True)
            Z_Users.LicenseLevelCheck(STM.oUsr, Security.LicenseType.Work)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            ' Any parameter warning aborts the blend. VLT_DetectRenew reports the same warnings
            ' back to the client instead.
            If NetValetActions.WrapNewParamsWarnings(STM, NewUsrParams).Count > 0 Then _
                          Throw New BoardServerException(BoardErrorCodes.GenericError)
            ' The parameters are wrapped first (with True here, False in VLT_DetectRenew), then
            ' the pages are initialized from MAPSnr0, and only then does VLTDtbBlend run. A False
            ' from either wrap or blend becomes an exception.
            If NetValetActions.WrapNewParams(STM, NewUsrParams, True) Then
                STM.SessionDTB.InitializeTenPagesToAlign(STM.oDtb.MAPSnr0)
                If NetValet.VLTDtbBlend(STM, NewUsrParams, CubesModeReplace) Then _
                              Return New ServerResponse With {.DD = STM.oDtb.DD}
                Throw New BoardServerException(BoardErrorCodes.GenericError)
            Else : Throw New BoardServerException(BoardErrorCodes.GenericError)
            End If

        Catch
            Throw New BoardServerException(BoardErrorCodes.GenericError)
        Finally
            ServerSettings.Default.SavingPolicy = SavingPolicyBackup
            Z_Users.PreStreamOUT(Request, STM, InnedMode)
        End Try

    End Function

    ''' <summary>
    ''' Lists the files in pathBASE\Dataset\FastTrack by short name and records each short name's
    ''' full path in the shared ServerSharedFilesFullPathName map. There is no security or license
    ''' check here. Any failure, such as a missing directory, returns an empty list.
    ''' </summary>
    Public Shared Function VLT_GetValetFilesAtConnect(ByVal Request As ClientRequest) As List(Of String)

        Dim STM As oStmType, InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.READ_ONLY, False, False, False, , , False, , False, False, False, False, True)

            ' The map is created on first use and is only added to or overwritten afterwards, so
            ' an entry for a file that has since been removed stays in it.
            If IsNothing(ValetSharedStructures.ValetMethods.ServerSharedFilesFullPathName) Then _
                ValetSharedStructures.ValetMethods.ServerSharedFilesFullPathName = New Dictionary(Of String, String)
            ' For example, a pathBASE of C:\B gives the folder C:\B\Dataset\FastTrack.
            Dim DatasetPathBase As String = IO.Path.Combine(BEng_DB.pathBASE, "Dataset", "FastTrack")
            Dim SearchFiles As List(Of String) = New List(Of String)
            Dim FileExtensionForMSOffice As New List(Of String)
            FileExtensionForMSOffice.Add(".xls")
            FileExtensionForMSOffice.Add(".xlsx")
            FileExtensionForMSOffice.Add(".csv")
            FileExtensionForMSOffice.Add(".tsv")
            FileExtensionForMSOffice.Add(".txt")
            FileExtensionForMSOffice.Add(".qry")
            Dim DTBs As New IO.DirectoryInfo(DatasetPathBase)
            Dim Files() As IO.FileInfo = DTBs.GetFiles
            Dim X As Integer
            For X = 0 To Files.Length - 1
                Dim CurFile As IO.FileInfo = Files(X)
                ' The extension is lowercased before the lookup, so a file such as REPORT.XLSX
                ' matches .xlsx.
                If FileExtensionForMSOffice.Contains(IO.Path.GetExtension(CurFile.FullName).ToLower) Then
                    ' Removing the base length plus one also drops the separator. With the
                    ' 22-character base C:\B\Dataset\FastTrack, the path
                    ' C:\B\Dataset\FastTrack\sales.csv loses 23 characters and becomes sales.csv.
                    Dim ShortFileNameWithExtension As String = CurFile.FullName.Remove(0, DatasetPathBase.Length + 1).Trim
                    SearchFiles.Add(ShortFileNameWithExtension)
                    ValetSharedStructures.ValetMethods.ServerSharedFilesFullPathName(ShortFileNameWithExtension) = CurFile.FullName
                End If
            Next
            ' The second pass appends every other file, so recognized spreadsheet and text files
            ' come first in the result. Names ending in ~ are skipped, and such a name never
            ' matches a listed extension in the first pass either.
            For Each CurFile As IO.FileInfo In Files
                If Not (FileExtensionForMSOffice.Contains(IO.Path.GetExtension(CurFile.FullName).ToLower) OrElse
                CurFile.FullName.EndsWith("~")) Then
                    Dim ShortFileNameWithExtension As String = CurFile.FullName.Remove(0, DatasetPathBase.Length + 1).Trim
                    SearchFiles.Add(ShortFileNameWithExtension)
                    ValetSharedStructures.ValetMethods.ServerSharedFilesFullPathName(ShortFileNameWithExtension) = CurFile.FullName
                End If
            Next
            Return SearchFiles
        Catch ex As Exception
            Return New List(Of String)
        Finally
            Z_Users.PreStreamOUT(Request, STM, InnedMode)
        End Try

    End Function
    ''' <summary>
    ''' Opens a shared FastTrack file as the session valet through NetValet.VLTManageSharedFile,
    ''' runs detection, and returns the valet. There is no Catch, so security, license and
    ''' processing exceptions reach the caller after the stream is closed.
    ''' </summary>
    Public Shared Function VLT_ManageSharedFile(ByVal Request As ClientRequest,
                                                ByVal ShortFileNameWithExtension As String,
                                                ByVal RowsShowAll As Boolean,
                                                ByVal FlatMode As Boolean,
                                                ByVal CodeDescMode As Boolean,
                                                ByVal BigData As Boolean,
                                                ByVal Encoding As String) As TYPES_VLT.ValetClass

        Dim STM As oStmType, InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.EXCLUSIVE, False, False, False, , , False, , False, False, False, False, True)
            Z_Users.LicenseLevelCheck(STM.oUsr, Security.LicenseType.Work)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            NetValetActions.ValetDtbFiltersLoad(STM)
            Dim Newpath As TYPES_VLT.ValetClass = NetValet.VLTManageSharedFile(STM, ShortFileNameWithExtension, RowsShowAll, FlatMode, CodeDescMode, BigData, Encoding)

            ' A Nothing result from VLTManageSharedFile is passed straight through without running
            ' detection.
            If IsNothing(Newpath) Then Return Nothing
            NetValetActions.Detect(STM, STM.oUsr.UserValet)

            Newpath.Params = STM.oUsr.UserValet.Params

            ' With LocalEngine, a clone is returned so the client's copy and the session's objects
            ' are not the same instances.
            If LocalEngine Then
                Return Cloner.Clone(Of TYPES_VLT.ValetClass)(Newpath)
            Else : Return Newpath
            End If
        Finally
            Z_Users.PreStreamOUT(Request, STM, InnedMode)
        End Try

    End Function


    ''' <summary>
    ''' Re-runs detection with client-edited parameters. If the parameters raise warnings, the
    ''' caller's own object comes back with Warnings filled in and the session is not changed.
    ''' Otherwise the session valet's parameters are returned after wrapping and detection.
    ''' </summary>
    Public Shared Function VLT_DetectRenew(ByVal Request As ClientRequest, ByVal NewUsrParams As TYPES_VLT.ValetParamsClass) As TYPES_VLT.ValetParamsClass

        Dim STM As oStmType, InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            '
            ' ============================================================================
            ' INITIALIZATION
            ' ============================================================================
            '
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.EXCLUSIVE, False, False, False, , , False, Nothing, False, False, False, False, True)
            Z_Users.LicenseLevelCheck(STM.oUsr, Security.LicenseType.Work)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            '
            ' ============================================================================
            ' Loading - NOLOCK
            ' ============================================================================
            '
            If Not IsNothing(STM.oUsr.UserValet) AndAlso Not IsNothing(STM.oUsr.UserValet.Params) Then

                ' A shared-source valet may arrive here without Values. In that case they are read
                ' from FinalFileName using the current Cmax, Rmax, separator, text-qualifier and
                ' encoding settings before wrapping.
                If STM.oUsr.UserValet.IsSharedSource AndAlso IsNothing(STM.oUsr.UserValet.Values) Then 'We switched directly from Shared file(Not Excelware)
                    STM.oUsr.UserValet.Values = ValetSharedStructures.ValetMethods.VLTSetValetValues(STM.oUsr.UserValet.FinalFileName,
                                STM.oUsr.UserValet.Params.Cmax, STM.oUsr.UserValet.Params.Rmax, STM.oUsr.UserValet.ColsSeparator, STM.oUsr.UserValet.HasTextQualifier, False, STM.oUsr.UserValet.Encoding)
                End If

                '
                ' ============================================================================
                ' WRAPPING
                ' ============================================================================
                '
                Dim NewParamsWarnings As List(Of String) = NetValetActions.WrapNewParamsWarnings(STM, NewUsrParams)
                If NewParamsWarnings.Count > 0 Then
                    NewUsrParams.Warnings = NewParamsWarnings
                    Return NewUsrParams
                ElseIf NetValetActions.WrapNewParams(STM, NewUsrParams, False) Then
                    NetValetActions.Detect(STM, STM.oUsr.UserValet)
                End If

            End If

            ' The result is always read from the session valet, not from NewUsrParams, and it is
            ' cloned when LocalEngine is set.
            If LocalEngine Then
                Return Cloner.Clone(Of TYPES_VLT.ValetParamsClass)(STM.oUsr.UserValet.Params)
            Else : Return STM.oUsr.UserValet.Params
            End If

        Finally

            Z_Users.PreStreamOUT(Request, STM, InnedMode)

        End Try

    End Function

    ''' <summary>
    ''' Makes the client-sent valet the session's current valet, runs detection on it, and returns
    ''' the detected parameters. This sets the UserValet that later VLT_DetectRenew and VLT_DtbBlend
    ''' calls work on.
    ''' </summary>
    Public Shared Function VLT_UploadAndDetect(ByVal Request As ClientRequest, ByVal ClientValet As TYPES_VLT.ValetClass) As TYPES_VLT.ValetParamsClass

        Dim STM As oStmType, InnedMode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            InnedMode = Z_Users.PreStreamIN(STM, Request, DbModeEnum.EXCLUSIVE, False, False, False, , , False, Nothing, False, False, False, False, True)
            Z_Users.LicenseLevelCheck(STM.oUsr, Security.LicenseType.Work)
            If Not IsNothing(STM.oUsr.SecProfile) AndAlso Not STM.oUsr.SecProfile.AllowValet Then
                Throw New BoardSecurityException(BoardErrorCodes.StealthKeepers)
            End If
            NetValetActions.ValetDtbFiltersLoad(STM)

            'The client side cannot touch Dates Values
            If LocalEngine Then
                ' Cloning under LocalEngine keeps server-side changes from reaching the object the
                ' client still holds.
                STM.oUsr.UserValet = Cloner.Clone(Of TYPES_VLT.ValetClass)(ClientValet)
            Else : STM.oUsr.UserValet = ClientValet
            End If
            ' Clearing IsSharedSource means VLT_DetectRenew will not reload Values from a shared
            ' file for an uploaded valet.
            STM.oUsr.UserValet.IsSharedSource = False
            NetValetActions.Detect(STM, STM.oUsr.UserValet)
            If LocalEngine Then
                Return Cloner.Clone(Of TYPES_VLT.ValetParamsClass)(STM.oUsr.UserValet.Params)
            Else : Return STM.oUsr.UserValet.Params
            End If

        Finally

            Z_Users.PreStreamOUT(Request, STM, InnedMode)

        End Try

    End Function

End Class
