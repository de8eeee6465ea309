' Server-side request handlers that read and change the security setup: authentication objects
' (users and groups), security profiles, per-database profiles and folder profiles, plus license
' counts and session statistics. Most handlers follow the same shape. PreStreamIN resolves the
' request into ocPath, and LicenseLevelCheck gates the caller. The work then runs under
' Z_Users.SLK_SECURITY_SAVING (or SLK_FOLDER_PROFILE_SAVING for folder profiles), and PreStreamOUT
' in the Finally hands back the mode PreStreamIN returned. The shared state is
' MasterAuthenticationObjects and MasterProfiles. After changing them, handlers persist them with
' SECAuthenticationObjectsSave or SECProfilesSave, refresh with SECResetProfilesInRAM, and call
' SecurityReloadCoordinates when DTBsSecurityActive. Most user and profile changes also append a
' tab-separated line (timestamp, object name, acting user, "1") to a per-kind log under pathBASE.
Imports BoardAdapters
Imports BoardSharedStructures
Imports BoardSharedStructures.ServerSettings
Imports BoardSharedStructures.Security
Imports BoardUtilities
Imports KeyFileController
Imports TYPES_DB = BoardAdapters.DbTypes
Imports COMMON_TYPES_NET = BoardAdapters.ServerTypes


Imports TYPES_NET = BeamTypes.NetTypes


''' <summary>
''' Has only Shared members and cannot be inherited, so it acts as a static set of entry points with
''' no per-instance state; every piece of state it touches lives in shared collections and settings
''' outside the class.
''' </summary>
Public NotInheritable Class Net_Security

    ''' <summary>
    ''' Changes the password of the account the request itself resolves to: the user is taken from
    ''' ocPath.oUsr after PreStreamIN, never from a parameter. Both values arrive already hashed and
    ''' are compared as plain strings. On success the hash is written to the master authentication
    ''' object and to the session user, and the security file is saved.
    ''' </summary>
    Public Shared Sub SEC_ChangePassword(ByVal Request As ClientRequest, ByVal oldPasswordHash As String, ByVal newPasswordHash As String)
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            ' The mode PreStreamIN returns is kept in rvModSav so the Finally can pass it back to
            ' PreStreamOUT; if PreStreamIN itself throws, rvModSav stays NoValue.
            rvModSav = Z_Users.PreStreamIN(ocPath, Request, DbModeEnum.READ_ONLY, False, False, True)

            'workaround
            If IsNothing(MasterAuthenticationObjects) OrElse MasterAuthenticationObjects.Count = 0 Then
                ' With no authentication objects loaded no user can match, so this case reports
                ' the same 1002 code as an unknown user name.
                Throw New BoardSecurityException(1002) 'invalid username

            ElseIf IsNothing(ocPath.oUsr) OrElse Not MasterAuthenticationObjects.ContainsKey(ocPath.oUsr.UserName) Then
                ' OrElse short-circuits, so UserName is never read when the session user is
                ' Nothing.
                Throw New BoardSecurityException(1002) 'invalid username

            ElseIf Not TypeOf MasterAuthenticationObjects(ocPath.oUsr.UserName) Is BoardUser Then
                ' Only BoardUser entries carry a password hash; any other kind of authentication
                ' object (a WinGroup, for example) is refused with 1022.
                Throw New BoardSecurityException(1022) 'not allowed to change password 
            End If

            ' The TypeOf test above guarantees this CType succeeds for the looked-up entry.
            Dim userAO = CType(MasterAuthenticationObjects(ocPath.oUsr.UserName), BoardUser)

            'check that the loging is made using password and that password is enabled
            If Not userAO.PasswordEnabled Then
                ' An account with passwords disabled gets the same 1022 code as a non-user object,
                ' so clients cannot tell the two apart.
                Throw New BoardSecurityException(1022) 'not allowed to change password
            End If

            'check that the old password is right
            If userAO.PasswordHash <> oldPasswordHash Then
                ' The check happens before any assignment, so a wrong old hash leaves both the
                ' master object and the session user unchanged.
                Throw New BoardSecurityException(1017) 'invalid old password
            End If

            'set the new password
            userAO.PasswordHash = newPasswordHash

            'update database
            ocPath.oUsr.PasswordHash = newPasswordHash

            'save security on disk
            SECAuthenticationObjectsSave()

        Finally
            ' Runs whether the change succeeded or one of the security exceptions above was
            ' thrown, so the session state PreStreamIN set up is released in every case.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the key file properties as name/value pairs, but only when PreStreamIN reports
    ''' Authorized; LicenseLevelCheck then requires FullPack before anything is read.
    ''' </summary>
    Public Shared Function SEC_GetServerKeyParams(ByVal Request As ClientRequest) As List(Of TypedPair(Of String, String))
        Dim myUsr As COMMON_TYPES_NET.oUsrType
        ' This overload fills myUsr by reference from the current context instead of taking the
        ' Request.
        If Z_Users.PreStreamIN(myUsr) = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(myUsr, LicenseType.FullPack)

            Dim res As New List(Of TypedPair(Of String, String))

            ' Each entry of the properties dictionary becomes one TypedPair in enumeration order;
            ' three properties yield a three-item list.
            Dim keyProps = COMMON_GEN.KeyCtr.GetKeyProperties()
            For Each key In keyProps.Keys
                res.Add(New TypedPair(Of String, String)(key, keyProps(key)))
            Next

            Return res
        End If
        ' An unauthorized caller gets Nothing rather than an exception, so clients must handle a
        ' null list.
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the names of BoardUser entries only; groups and other authentication object kinds in
    ''' the master dictionary are skipped.
    ''' </summary>
    Public Shared Function SEC_GetUsersList(ByVal Request As ClientRequest) As List(Of String)

        Dim myUsr As COMMON_TYPES_NET.oUsrType 'create empty user (will be filled within PreStreamIn)

        If Z_Users.PreStreamIN(myUsr) = InnedModeEnum.Authorized Then

            Z_Users.LicenseLevelCheck(myUsr, LicenseType.FullPack)

            ' A missing or empty master dictionary falls through to the final Return Nothing, so
            ' the client gets Nothing rather than an empty list.
            If Not IsNothing(MasterAuthenticationObjects) AndAlso MasterAuthenticationObjects.Count > 0 Then
                Dim usersList As New List(Of String)

                ' Each object's Name property is returned, not its dictionary key.
                For Each AutObj As BoardAuthenticationObject In MasterAuthenticationObjects.Values
                    If TypeOf AutObj Is BoardUser Then
                        usersList.Add(AutObj.Name)
                    End If
                Next

                Return usersList
            End If
        End If

        ' Reached when the caller is not Authorized or no authentication objects are loaded.
        Return Nothing

    End Function
    ''' <summary>
    ''' Builds one UserStat per session in NetTask.oUsrList, keyed by UserName. It reads the session
    ''' list directly and does not go through PreStreamIN.
    ''' </summary>
    Public Shared Function SEC_UsersStats(ByVal Request As ClientRequest) As GenericSerializableHashtable(Of String, UserStat)

        Dim res As New GenericSerializableHashtable(Of String, UserStat)

        For Each myUsr In NetTask.oUsrList.Values
            Dim st As New UserStat
            With st
                .Username = myUsr.UserName
                .IsLoggedIn = myUsr.IsActive
                ' LastLoginTime is filled from the session's FirstLogin value.
                .LastLoginTime = myUsr.FirstLogin
                .LastOperationTime = myUsr.LastActivityTime
                .LastOperation = myUsr.LastOperation
                ' A session with no current database reports String.Empty, so clients never
                ' receive Nothing in CurrentDatabase.
                If Not IsNothing(myUsr.oDtbCur) Then .CurrentDatabase = myUsr.oDtbCur Else .CurrentDatabase = String.Empty
                .LastLogoutTime = myUsr.LastLogoutTime
            End With
            res.Add(myUsr.UserName, st)
        Next

        Return res

    End Function

    ''' <summary>
    ''' Reports how many licenses of each type remain, plus the MSOffice count. A value of -1 marks
    ''' a type as unlimited, and SEC_CreateUsers relies on that to skip counting. Unauthorized
    ''' callers get Nothing, and any LicenseMode other than Master, MasterGrace or KeyPerCore throws
    ''' 2001.
    ''' </summary>
    Public Shared Function SEC_LicensesAvailable(ByVal Request As ClientRequest) As GetAvailableLicensesResponse
        'request user license level must be full pack
        Dim myUsr As COMMON_TYPES_NET.oUsrType = Nothing
        ' Returning Nothing here means callers such as SEC_CreateUsers receive no counters at all
        ' for an unauthorized request.
        If Z_Users.PreStreamIN(myUsr) <> InnedModeEnum.Authorized Then Return Nothing

        'request license Level for requested user 
        Z_Users.LicenseLevelCheck(myUsr, LicenseType.FullPack)


        'check licences available
        If COMMON_GEN.LocalEngine AndAlso (Not COMMON_GEN.KeyCtr.KeyMasterFileOK And COMMON_GEN.KeyCtr.LicenseMode <> LicenseModeEnum.Master) Then Throw New BoardSecurityException(2001)

        ' LicenseCounter starts empty; each branch of the Select adds exactly one entry per
        ' license type, including Mobile.
        Dim res As New GetAvailableLicensesResponse

        'gives user license available for each type of license that the server can provide 
        'plus gives MS office license available for the user


        Select Case COMMON_GEN.KeyCtr.LicenseMode
            ' Master and MasterGrace modes report the real remaining counts from the key
            ' controller, converted to Integer.
            Case LicenseModeEnum.Master, LicenseModeEnum.MasterGrace

                res.LicenseCounter.Add(LicenseType.FullPack, CInt(COMMON_GEN.KeyCtr.CMSfullNr))
                res.LicenseCounter.Add(LicenseType.User, CInt(COMMON_GEN.KeyCtr.CMSuserNr))
                res.LicenseCounter.Add(LicenseType.LitePlan, CInt(COMMON_GEN.KeyCtr.CMSlitpNr))
                res.LicenseCounter.Add(LicenseType.LimitedEdition, CInt(COMMON_GEN.KeyCtr.CMSliteNr))

                If COMMON_GEN.KeyCtr.MSOfficeForAll Then
                    ' -1 means every user may use MSOffice; SEC_CreateUsers then sets
                    ' checkVBAForAll to False and stops counting it.
                    res.MSOfficeCounter = -1
                Else
                    res.MSOfficeCounter = CInt(COMMON_GEN.KeyCtr.CMSofficeNr)
                End If

                If COMMON_GEN.KeyCtr.MobileForAll Then
                    ' Same -1 convention for mobile access when MobileForAll is set.
                    res.LicenseCounter.Add(LicenseType.Mobile, -1)
                Else
                    res.LicenseCounter.Add(LicenseType.Mobile, CInt(COMMON_GEN.KeyCtr.MobileUsersNr))
                End If

            ' KeyPerCore collapses each count to 0 (not licensed) or -1 (unlimited). For example,
            ' CMSfullNr = 25 gives -1 and CMSfullNr = 0 gives 0.
            Case LicenseModeEnum.KeyPerCore
                res.LicenseCounter.Add(LicenseType.FullPack, If(COMMON_GEN.KeyCtr.CMSfullNr = 0, 0, -1))
                res.LicenseCounter.Add(LicenseType.User, If(COMMON_GEN.KeyCtr.CMSuserNr = 0, 0, -1))
                res.LicenseCounter.Add(LicenseType.LitePlan, If(COMMON_GEN.KeyCtr.CMSlitpNr = 0, 0, -1))
                res.LicenseCounter.Add(LicenseType.LimitedEdition, If(COMMON_GEN.KeyCtr.CMSliteNr = 0, 0, -1))

                If COMMON_GEN.KeyCtr.MSOfficeForAll Then
                    res.MSOfficeCounter = -1
                Else
                    ' Unlike the other types in this mode, the MSOffice counter keeps its real
                    ' count rather than collapsing to 0 or -1.
                    res.MSOfficeCounter = CInt(COMMON_GEN.KeyCtr.CMSofficeNr)
                End If

                If COMMON_GEN.KeyCtr.MobileForAll Then
                    res.LicenseCounter.Add(LicenseType.Mobile, -1)
                Else
                    ' Mobile follows the KeyPerCore 0 / -1 collapse unless MobileForAll already
                    ' made it unlimited.
                    res.LicenseCounter.Add(LicenseType.Mobile, If(COMMON_GEN.KeyCtr.MobileUsersNr = 0, 0, -1))
                End If
            Case Else
                ' Uses the same 2001 code as the key-file check above, so clients see one error
                ' for an unusable license state.
                Throw New BoardSecurityException(2001)
        End Select

        Return res

    End Function

    ''' <summary>
    ''' Replaces the whole security setup in one call: all authentication objects, all profiles, and
    ''' the profiles of every database listed in cliListDbProfiles. Changes are logged by diffing
    ''' the incoming collections against the master ones. The master collections are then swapped
    ''' in, profiles reset, both files saved, and each listed database finalized. The flag and lock
    ''' keep two saves from overlapping.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_SecuritySave(ByVal Request As ClientRequest, ByVal cliAuthenticationObjects As GenericSerializableHashtable(Of String, BoardAuthenticationObject), ByVal cliProfiles As GenericSerializableHashtable(Of String, BoardSecurityProfile), ByVal cliListDbProfiles As GenericSerializableHashtable(Of String, GenericSerializableHashtable(Of String, BoardDbProfile)))

        ' In _GenUserList You use changes in modules to recognise what change id done in radar 
        Dim ocPath As COMMON_TYPES_NET.oStmType
        ' NoValue is the starting value, so PreStreamOUT in the Finally still gets a defined mode
        ' if PreStreamIN throws.
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        ' A save already in progress makes a second request fail at once with 4008 instead of
        ' queuing on the lock. The throw sits outside the Try, so the Finally below does not clear
        ' the flag owned by the running save.
        If SecuritySaving Then Throw New BoardSecurityException(4008) 'System_WSSecuritySaving

        Try
            ' The same lock guards the single-item create, delete and modify handlers, so they
            ' wait for a full save to finish and cannot interleave with it.
            SyncLock Z_Users.SLK_SECURITY_SAVING

                'New 08062011
                SecuritySaving = True

                ' Called inside the lock, so the session is only acquired once this save owns the
                ' security state.
                rvModSav = Z_Users.PreStreamIN(ocPath, Request, DbModeEnum.READ_ONLY, False, False, True)

                'Verify user's credentials
                Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack) 'Only admin can modify the security file

                'Before Save log changes in files
                Dim LogRemoved As String = pathBASE & "\Dataset\Log\Users\UsersRemoved.log"
                ' Log paths are plain concatenations on pathBASE; the variables are reused below
                ' for other log files.
                Dim LogModified As String = pathBASE & "\Dataset\Log\Users\UsersModified.log"

                ' An entry counts as modified whenever the client object is not the same instance
                ' as the master one (Is compares references). Any entry the client sends as a
                ' distinct object is therefore logged as modified, whether or not its contents
                ' differ.
                For Each AutObjName As String In MasterAuthenticationObjects.Keys

                    If Not cliAuthenticationObjects.ContainsKey(AutObjName) Then
                        'AutObjName is removed
                        BoardAsyncLogger.Log(LogRemoved, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & AutObjName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                    Else
                        If Not cliAuthenticationObjects(AutObjName) Is MasterAuthenticationObjects(AutObjName) Then
                            'AutObjName is modified
                            BoardAsyncLogger.Log(LogModified, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & AutObjName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                        End If
                    End If
                Next

                ' LogRemoved is reused here to hold the UsersCreated path.
                LogRemoved = pathBASE & "\Dataset\Log\Users\UsersCreated.log"
                ' Keys present only on the client side are logged as newly created users.
                For Each AutObjName As String In cliAuthenticationObjects.Keys
                    If Not MasterAuthenticationObjects.ContainsKey(AutObjName) Then
                        'AutObjName is created
                        BoardAsyncLogger.Log(LogRemoved, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & AutObjName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                    End If
                Next

                ' The profile pass repeats the user pass: removed, modified by reference, then
                ' created.
                LogRemoved = pathBASE & "\Dataset\Log\Users\ProfilesRemoved.log"
                LogModified = pathBASE & "\Dataset\Log\Users\ProfilesModified.log"

                For Each UserProfileName As String In MasterProfiles.Keys
                    If Not cliProfiles.ContainsKey(UserProfileName) Then
                        'profile is removed
                        BoardAsyncLogger.Log(LogRemoved, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & UserProfileName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                    Else
                        ' The same reference comparison as for users applies, so a profile sent as
                        ' a new instance is logged as modified.
                        If Not cliProfiles(UserProfileName) Is MasterProfiles(UserProfileName) Then
                            'profile is modified
                            BoardAsyncLogger.Log(LogModified, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & UserProfileName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                        End If
                    End If
                Next

                ' LogRemoved now points at the ProfilesCreated log.
                LogRemoved = pathBASE & "\Dataset\Log\Users\ProfilesCreated.log"
                For Each UserProfileName As String In cliProfiles.Keys
                    If Not MasterProfiles.ContainsKey(UserProfileName) Then
                        'profile is added 
                        BoardAsyncLogger.Log(LogRemoved, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & UserProfileName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                    End If
                Next

                'Set new files
                MasterAuthenticationObjects = cliAuthenticationObjects
                ' The client collections become the master ones before SECResetProfilesInRAM and
                ' the two saves run, so those calls happen after the new collections are in place.
                MasterProfiles = cliProfiles

                'Update all objects in RAM
                SECResetProfilesInRAM()

                'Save file
                SECAuthenticationObjectsSave()
                ' Both files are written on every call, even when no difference was logged above.
                SECProfilesSave()

                'Save files every database 
                If cliListDbProfiles.Count > 0 Then
                    ' The session gets a fresh oSctType whose Profile comes from PITAGORA(), and
                    ' it is set up before any database is finalized. This is only done when at
                    ' least one database profile set was sent.
                    If IsNothing(ocPath.SessionDTB) Then ocPath.SessionDTB = New TYPES_DB.clsSessionDTB
                    ocPath.SessionDTB.oSct = New oSctType
                    ocPath.SessionDTB.oSct.Profile = PITAGORA()
                End If

                ' Each key is a database name; FinalizeDtbSecurity loads, saves and unloads that
                ' database in turn, so databases are processed one at a time.
                For Each wDB As String In cliListDbProfiles.Keys
                    FinalizeDtbSecurity(cliListDbProfiles(wDB), ocPath, wDB)
                Next

                'Generate temp token for unlock id non-admin
                '//***************************************************************
                If cliListDbProfiles.Count > 0 Then
                    ' Uses the same Count > 0 condition as the setup above, so the temporary
                    ' security context is cleared only when it was created. If FinalizeDtbSecurity
                    ' throws, this block is not reached; the Finally only resets the flag and
                    ' releases the session.
                    ocPath.SessionDTB.oSct.Profile = String.Empty
                    ocPath.SessionDTB.oSct = Nothing
                    ocPath.oDtb = Nothing
                End If
                '//***************************************************************

                'reload the security map in RAM
                If DTBsSecurityActive Then Call SecurityReloadCoordinates()

            End SyncLock

        Finally
            'New 08062011
            SecuritySaving = False

            ' Runs after the lock is released, on success or on any exception inside the Try, so
            ' the saving flag never stays set after this call.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one database's profile set. It loads the database into oStm, saves the profiles while
    ''' holding that database's own lock, then closes and unloads it. When the user security cache
    ''' is on, it also drops every session's cached selections. Its callers hold SLK_SECURITY_SAVING
    ''' while calling it.
    ''' </summary>
    Private Shared Sub FinalizeDtbSecurity(ByVal cliListDbProfiles As GenericSerializableHashtable(Of String, BoardDbProfile), ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wDb As String)
        '*************************************************
        'WARNING!!!!!!!!!!!!!!!!!!!!!!!!!!
        'before saving, new pitagora versione !!!
        '*************************************************

        BDB_Load(oStm, wDb, True, "", False)
        ' oStm.oDtb is replaced with the instance BDB_Load placed in DTBs, so later steps use the
        ' freshly loaded database.
        oStm.oDtb = DTBs(wDb)

        'Salva sulla database corrente
        SyncLock oStm.oDtb.SLK_DB
            ' Holding SLK_DB keeps the profile write from overlapping other work that locks the
            ' same database object.
            DTBSecuritySave(oStm.oDtb, cliListDbProfiles)
        End SyncLock

        'BDBRemoveUnusedTemp - Close And Unload
        BDB_Close(oStm)

        ' DTBUnload runs only if the name is still registered after BDB_Close, so an
        ' already-removed entry is not unloaded twice.
        If DTBs.ContainsKey(wDb) Then Call DTBUnload(wDb, True)

        'Remove all User selection
        If TYPES_DB.DB10params.UserSecurityCache Then
            'Clear Selections
            Dim VDch As IEnumerator(Of KeyValuePair(Of String, COMMON_TYPES_NET.oUsrType)) = NetTask.oUsrList.GetEnumerator
            ' KeyValuePair is a structure, so IsNothing on Current is never true and the loop
            ' visits every session until MoveNext returns False.
            Do While VDch.MoveNext AndAlso Not IsNothing(VDch.Current)
                With VDch.Current.Value
                    ' Each session's SLK_SelB lock is taken while its selection fields are reset.
                    ' This keeps the reset from overlapping other code that locks the same object,
                    ' and no selection computed under the old profiles survives the save.
                    SyncLock .SLK_SelB
                        .SecPassRangeOn = False
                        .SelLast = New Dictionary(Of String, TYPES_DB.clsSelPark)
                        .SelB = Nothing
                    End SyncLock
                End With
            Loop

        End If
    End Sub
    ''' <summary>
    ''' Returns the stored profiles to a FullPack caller; the Return inside the Try still passes
    ''' through the Finally, so the session is released before the result reaches the client.
    ''' </summary>
    Public Shared Function SEC_ProfilesLoad(ByVal Request As ClientRequest) As GenericSerializableHashtable(Of String, BoardSecurityProfile)
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue
        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            Return SECProfilesLoad()
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function

    ''' <summary>
    ''' Replaces MasterProfiles wholesale and saves it, with no diff logging and no lock. Here the
    ''' file is saved before SECResetProfilesInRAM, while SEC_SecuritySave resets first. The True
    ''' result only signals that nothing threw.
    ''' </summary>
    <SoftKill>
    Public Shared Function SEC_ProfilesSave(ByVal Request As ClientRequest, ByVal cliProfiles As GenericSerializableHashtable(Of String, BoardSecurityProfile)) As Boolean
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue
        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            'Set new object profile
            MasterProfiles = cliProfiles

            'Save file
            SECProfilesSave()

            'Update all objects in RAM
            SECResetProfilesInRAM()
            ' Reached only if every step above succeeded; any exception propagates instead of
            ' yielding False.
            Return True

        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored authentication objects to a FullPack caller. Several handlers below call
    ''' it only to fill MasterAuthenticationObjects when it is Nothing; they ignore the returned
    ''' dictionary and read the master one afterwards.
    ''' </summary>
    Public Shared Function SEC_AuthenticationObjectsLoad(ByVal Request As ClientRequest) As GenericSerializableHashtable(Of String, BoardAuthenticationObject)
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            Return SECAuthenticationObjectsLoad()
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function

    ''' <summary>
    ''' Replaces MasterAuthenticationObjects wholesale and saves the file; profiles are not reset
    ''' and nothing is logged.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_AuthenticationObjectsSave(ByVal Request As ClientRequest, ByVal cliAuthenticationObjects As GenericSerializableHashtable(Of String, BoardAuthenticationObject))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            'Set new object profile
            MasterAuthenticationObjects = cliAuthenticationObjects

            'Save file
            SECAuthenticationObjectsSave()

        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Needs only LimitedEdition rather than FullPack, and returns the folder rights of the
    ''' caller's own security profile, not those of another user.
    ''' </summary>
    Public Shared Function SEC_GetFolderRights(ByVal Request As ClientRequest) As Dictionary(Of String, TSECURITYACCESS)
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.LimitedEdition)

            Return ocPath.oUsr.SecProfile.GetFolderRights()
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function
    ''' <summary>
    ''' Switches folder-profile security on or off server-wide and persists the setting at once
    ''' through ServerSettings.Default.Save.
    ''' </summary>
    Public Shared Sub SEC_FolderProfileStatusSave(ByVal Request As ClientRequest, ByVal IsEnabled As Boolean)
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            ServerSettings.Default.IsSecurityFolderProfileEnabled = IsEnabled
            ServerSettings.Default.Save(False)
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces all folder profiles with the given set through FolderProfileManager.Save; no lock
    ''' is taken and nothing is logged.
    ''' </summary>
    Public Shared Sub SEC_FolderProfilesSave(ByVal Request As ClientRequest, ByVal FolderProfiles As GenericSerializableHashtableFast(Of String, FolderProfile))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            FolderProfileManager.Save(FolderProfiles)

        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the full folder-profile set. Other handlers call it inside their own locks, so it runs
    ''' its own PreStreamIN/PreStreamOUT and license check nested within theirs.
    ''' </summary>
    Public Shared Function SEC_FolderProfilesLoad(ByVal Request As ClientRequest) As GenericSerializableHashtableFast(Of String, FolderProfile)
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            Return FolderProfileManager.Load()
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function

    ''' <summary>
    ''' Sets up the very first users and profiles. It takes no Request and does no session or
    ''' license check, and it only proceeds when the stored authentication objects are absent or
    ''' empty.
    ''' </summary>
    <BoardMasterIgnoreMethod>
    Public Shared Sub SEC_CreateFirstUser(ByVal cliAuthenticationObjects As GenericSerializableHashtable(Of String, BoardAuthenticationObject), ByVal cliProfiles As GenericSerializableHashtable(Of String, BoardSecurityProfile))

        ' Reads the stored file through SECAuthenticationObjectsLoad rather than the in-memory
        ' dictionary, so the emptiness test reflects what is on disk.
        Dim masterObj = SECAuthenticationObjectsLoad()
        If IsNothing(masterObj) OrElse masterObj.Count = 0 Then
            'Set new files
            MasterAuthenticationObjects = cliAuthenticationObjects
            MasterProfiles = cliProfiles

            'Save file
            SECAuthenticationObjectsSave()
            SECProfilesSave()
        Else
            ' Any existing authentication object blocks the call with 1021, so this cannot
            ' overwrite a configured system.
            Throw New BoardSecurityException(1021)
        End If

    End Sub

    ''' <summary>
    ''' Looks up one authentication object by name and returns the instance held in
    ''' MasterAuthenticationObjects, or Nothing when the name is unknown.
    ''' </summary>
    <SoftKill>
    Public Shared Function SEC_GetUser(ByVal Request As ClientRequest, ByVal userName As String) As BoardAuthenticationObject
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING
                If IsNothing(MasterAuthenticationObjects) Then
                    ' This nested call runs PreStreamIN/PreStreamOUT again for the same Request
                    ' while the lock is held; SyncLock is re-entrant on the same thread, so it
                    ' does not block itself.
                    SEC_AuthenticationObjectsLoad(Request)
                End If

                ' Lookup is by dictionary key, so the name must match the key the object was
                ' stored under.
                If MasterAuthenticationObjects.ContainsKey(userName) Then
                    Return MasterAuthenticationObjects(userName)
                Else
                    Return Nothing
                End If
            End SyncLock

        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function

    ''' <summary>
    ''' Adds new authentication objects after checking license limits, then saves the file. It
    ''' starts from SEC_LicensesAvailable and subtracts uses from each counter that is not -1,
    ''' throwing as soon as a counter drops below zero. Users added earlier in the same batch stay
    ''' in MasterAuthenticationObjects when a later one throws, but the file save below is not
    ''' reached.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateUsers(ByVal Request As ClientRequest, ByVal users As List(Of BoardAuthenticationObject))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING
                ' Both master collections are lazily loaded because the license check needs each
                ' user's profile.
                If IsNothing(MasterAuthenticationObjects) Then
                    Call SEC_AuthenticationObjectsLoad(Request)
                End If
                ' MasterProfiles must be present, since the inner loop looks up every user's
                ' CommonProfile in it.
                If IsNothing(MasterProfiles) Then
                    Call SEC_ProfilesLoad(Request)
                End If
                'Before Save log changes in files
                Dim LogCreated As String = pathBASE & "\Dataset\Log\Users\UsersCreated.log"

                'license limits
                Dim licensesAvail = Net_Security.SEC_LicensesAvailable(Request)
                ' True when the MSOffice count is finite (not -1), meaning MSOffice uses must be
                ' counted.
                Dim checkVBAForAll As Boolean = licensesAvail.MSOfficeCounter <> -1
                ' Maps each license type to whether its counter is finite and must be decremented;
                ' types reported as -1 map to False.
                Dim checkLicenses As New GenericSerializableHashtableFast(Of LicenseType, Boolean)

                For Each licType As LicenseType In licensesAvail.LicenseCounter.Keys
                    checkLicenses.Add(licType, licensesAvail.LicenseCounter(licType) <> -1)
                Next

                'gets master objects and masterProfiles
                'so that we can check for license availability
                'maybe in a futture we should move this checks to client side, at least for the minimum check that only requires to send "OnChange" event of adduser form
                For Each userObj In users
                    ' The inner loop walks the objects currently in the master dictionary, which
                    ' includes users added by earlier iterations of the outer loop.
                    For Each userAO In MasterAuthenticationObjects.Values
                        ' Group entries consume no license and are skipped.
                        If TypeOf userAO Is WinGroup Then Continue For
                        ' Only profiles that assign licenses automatically consume a counter;
                        ' manually assigned profiles are not counted here.
                        If MasterProfiles(userAO.CommonProfile).LicenseAssignMode = LicenseMode.Automatic Then
                            If checkLicenses(MasterProfiles(userAO.CommonProfile).License) Then
                                ' For example, with a FullPack counter of 2 and three automatic
                                ' FullPack users, the counter goes 1, 0, -1 and the third triggers
                                ' the exception below.
                                licensesAvail.LicenseCounter(MasterProfiles(userAO.CommonProfile).License) = licensesAvail.LicenseCounter(MasterProfiles(userAO.CommonProfile).License) - 1
                                If licensesAvail.LicenseCounter(MasterProfiles(userAO.CommonProfile).License) < 0 Then
                                    Throw New BoardServerException("You do not have sufficient licenses available")
                                End If
                            End If

                            ' The MSOffice counter is decremented only when it is finite and the
                            ' profile enables MSOffice, independent of the license-type check
                            ' above.
                            If checkVBAForAll AndAlso MasterProfiles(userAO.CommonProfile).IsMSOfficeEnabled Then
                                licensesAvail.MSOfficeCounter -= 1
                                If licensesAvail.MSOfficeCounter < 0 Then
                                    Throw New BoardServerException("You do not have sufficient licenses available")
                                End If
                            End If
                        End If
                    Next
                    ' The object is keyed by its Name and is added only after the license loop
                    ' finished without throwing.
                    MasterAuthenticationObjects.Add(userObj.Name, userObj)

                    BoardAsyncLogger.Log(LogCreated, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & userObj.Name & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                Next

                'Save file
                SECAuthenticationObjectsSave()
            End SyncLock

            'Refresh security map in RAM
            If DTBsSecurityActive Then Call SecurityReloadCoordinates()
        Finally
            ' Runs even if a license exception was thrown inside the lock.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the single user in a one-item list so it goes through the same license checks and
    ''' logging as a batch.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateUser(ByVal Request As ClientRequest, ByVal user As BoardAuthenticationObject)
        Dim users As New List(Of BoardAuthenticationObject)
        users.Add(user)
        SEC_CreateUsers(Request, users)
    End Sub

    ''' <summary>
    ''' Removes authentication objects by name and saves the file. Names not present are skipped
    ''' without a log line, and profile assignments are not checked here.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteUsers(ByVal Request As ClientRequest, ByVal users As List(Of String))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING

                'Before Save log changes in files
                Dim LogRemoved As String = pathBASE & "\Dataset\Log\Users\UsersRemoved.log"

                ' The lazy load happens inside the lock, so no other security edit can replace the
                ' master dictionary in between.
                If IsNothing(MasterAuthenticationObjects) Then
                    Call SEC_AuthenticationObjectsLoad(Request)
                End If

                For Each userName In users
                    ' The log line is written only for names actually removed, so the log records
                    ' real deletions.
                    If MasterAuthenticationObjects.ContainsKey(userName) Then
                        MasterAuthenticationObjects.Remove(userName)
                        'AutObjName is removed 
                        BoardAsyncLogger.Log(LogRemoved, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & userName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                    End If
                Next

                'Save file
                SECAuthenticationObjectsSave()

            End SyncLock

            'Refresh security map in RAM
            If DTBsSecurityActive Then Call SecurityReloadCoordinates()
        Finally
            ' Releases the session after the lock and the security reload, including on failure.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates with a one-item list.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteUser(ByVal Request As ClientRequest, ByVal user As String)

        Dim users As New List(Of String)
        users.Add(user)
        SEC_DeleteUsers(Request, users)

    End Sub

    ''' <summary>
    ''' Stores each incoming object under its own Name, replacing the entry with that key, and logs
    ''' it as modified before saving the file once for the whole batch. No license counting is done
    ''' here.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyUsers(ByVal Request As ClientRequest, ByVal users As List(Of BoardAuthenticationObject))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue
        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING

                ' The lazy load keeps the indexer assignment below from running against a Nothing
                ' dictionary.
                If IsNothing(MasterAuthenticationObjects) Then SEC_AuthenticationObjectsLoad(Request)

                'Before Save log changes in files
                Dim LogModified As String = pathBASE & "\Dataset\Log\Users\UsersModified.log"

                For Each userAO In users
                    ' The key comes from the incoming object's Name, so the object is matched to
                    ' an existing entry by name only.
                    MasterAuthenticationObjects(userAO.Name) = userAO
                    'Authentication Object is modified
                    BoardAsyncLogger.Log(LogModified, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & userAO.Name & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                Next

                'Save file
                SECAuthenticationObjectsSave()

            End SyncLock
        Finally
            ' Runs whether or not the save succeeded.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates with a one-item list.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyUser(ByVal Request As ClientRequest, ByVal user As BoardAuthenticationObject)
        Dim users As New List(Of BoardAuthenticationObject)
        users.Add(user)
        SEC_ModifyUsers(Request, users)

    End Sub
    ''' <summary>
    ''' Returns the profile instance held in MasterProfiles for the given name, or Nothing when none
    ''' matches; the master collection is lazily loaded under the lock.
    ''' </summary>
    <SoftKill>
    Public Shared Function SEC_GetUserProfile(ByVal Request As ClientRequest, ByVal userProfileName As String) As BoardSecurityProfile
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING
                If IsNothing(MasterProfiles) Then
                    ' SEC_ProfilesLoad is called for its effect; its return value is discarded and
                    ' MasterProfiles is read next.
                    SEC_ProfilesLoad(Request)
                End If

                ' Lookup is by dictionary key, which SEC_CreateUserProfiles sets from ProfileName.
                If MasterProfiles.ContainsKey(userProfileName) Then
                    Return MasterProfiles(userProfileName)
                Else
                    Return Nothing
                End If
            End SyncLock

        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function
    ''' <summary>
    ''' Adds each profile to MasterProfiles keyed by ProfileName, logs it, saves the file once, then
    ''' resets profiles in RAM. The security map reload follows after the lock is released.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateUserProfiles(ByVal Request As ClientRequest, ByVal profiles As List(Of BoardSecurityProfile))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING
                ' The lazy load fills MasterProfiles before any Add is attempted.
                If IsNothing(MasterProfiles) Then SEC_ProfilesLoad(Request)

                'Before Save log changes in files
                Dim LogCreated As String = pathBASE & "\Dataset\Log\Users\ProfilesCreated.log"

                For Each profileObj In profiles
                    ' The key is ProfileName, the same key SEC_GetUserProfile and
                    ' SEC_ModifyUserProfiles look up.
                    MasterProfiles.Add(profileObj.ProfileName, profileObj)

                    BoardAsyncLogger.Log(LogCreated, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & profileObj.ProfileName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                Next

                'Save file
                SECProfilesSave()

                'Reload all objects in RAM
                SECResetProfilesInRAM()

            End SyncLock

            'Refresh security map in RAM
            If DTBsSecurityActive Then Call SecurityReloadCoordinates()
        Finally
            ' Releases the session after the reload, including on failure.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates with a one-item list.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateUserProfile(ByVal Request As ClientRequest, ByVal profile As BoardSecurityProfile)
        Dim profiles As New List(Of BoardSecurityProfile)
        profiles.Add(profile)
        SEC_CreateUserProfiles(Request, profiles)
    End Sub

    ''' <summary>
    ''' Deletes profiles by name, refusing with 1027 if any authentication object still uses one of
    ''' them. The check runs over all objects before anything is removed, so the call is
    ''' all-or-nothing. For example, deleting A and B while one user is on B removes neither.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteUserProfiles(ByVal Request As ClientRequest, ByVal profiles As List(Of String))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING
                If IsNothing(MasterProfiles) Then
                    SEC_ProfilesLoad(Request)
                End If
                If IsNothing(MasterAuthenticationObjects) Then
                    SEC_AuthenticationObjectsLoad(Request)
                End If

                'check for assigned profiles

                For Each userObj As BoardAuthenticationObject In MasterAuthenticationObjects.Values
                    ' Compares CommonProfile against the list with List.Contains, which is an
                    ' exact, case-sensitive string match.
                    If profiles.Contains(userObj.CommonProfile) Then Throw New BoardServerException(1027)
                Next

                'Before Save log changes in files
                Dim LogRemoved As String = pathBASE & "\Dataset\Log\Users\ProfilesRemoved.log"


                'remove profiles from masterList
                For Each profile In profiles
                    ' The log line below is written for every requested name, whether or not a
                    ' profile with that name existed.
                    MasterProfiles.Remove(profile)
                    'profile is removed
                    BoardAsyncLogger.Log(LogRemoved, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & profile & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                Next
                'Save file
                SECProfilesSave()

                'Reload all objects in RAM
                SECResetProfilesInRAM()

            End SyncLock

            'Refresh security map in RAM
            If DTBsSecurityActive Then Call SecurityReloadCoordinates()
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates with a one-item list.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteUserProfile(ByVal Request As ClientRequest, ByVal profile As String)
        Dim profiles As New List(Of String)
        profiles.Add(profile)
        SEC_DeleteUserProfiles(Request, profiles)

    End Sub

    ''' <summary>
    ''' Each pair holds the new profile and the name it had before. A rename rewrites CommonProfile
    ''' on every user of the old name and moves the dictionary entry; an unchanged name just
    ''' replaces the entry. The authentication file is saved only when some user was rewritten, and
    ''' the profiles file is always saved.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyUserProfiles(ByVal Request As ClientRequest, ByVal profiles As List(Of TypedPair(Of BoardSecurityProfile, String)))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING

                ' Lazily loads MasterProfiles before any Remove, Add or indexer use below.
                If IsNothing(MasterProfiles) Then SEC_ProfilesLoad(Request)

                Dim newProfile As BoardSecurityProfile
                Dim oldProfileName As String

                'Before Save log changes in files
                Dim LogModified As String = pathBASE & "\Dataset\Log\Users\ProfilesModified.log"
                ' Set only when a rename actually touched a user, so an unaffected authentication
                ' file is not rewritten.
                Dim updatedUsers As Boolean = False

                For Each profileKV In profiles

                    ' First is the updated profile and Second the name it is currently stored
                    ' under.
                    newProfile = profileKV.First
                    oldProfileName = profileKV.Second
                    'check for profile name changed
                    If newProfile.ProfileName <> oldProfileName Then
                        'set the user profile name
                        Dim LogModifiedUser As String = pathBASE & "\Dataset\Log\Users\UsersModified.log"
                        ' Authentication objects are loaded only when a rename needs to rewrite
                        ' them.
                        If IsNothing(MasterAuthenticationObjects) Then Call SEC_AuthenticationObjectsLoad(Request)
                        For Each user As BoardAuthenticationObject In MasterAuthenticationObjects.Values
                            ' The master objects are changed in place, so the new CommonProfile is
                            ' visible at once to anything holding them.
                            If user.CommonProfile = oldProfileName Then
                                'Authentication Object is modified
                                updatedUsers = True
                                user.CommonProfile = newProfile.ProfileName
                                BoardAsyncLogger.Log(LogModifiedUser, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & user.Name & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                            End If
                        Next

                        ' Remove then Add moves the entry under the new key. Renaming Sales to
                        ' Sales EU points every Sales user at Sales EU, drops the Sales key and
                        ' adds Sales EU.
                        MasterProfiles.Remove(oldProfileName)
                        MasterProfiles.Add(newProfile.ProfileName, newProfile)
                    Else
                        ' Same name: the indexer replaces the stored profile under its existing
                        ' key.
                        MasterProfiles(newProfile.ProfileName) = newProfile
                    End If
                    BoardAsyncLogger.Log(LogModified, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & newProfile.ProfileName & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                Next
                ' Saved before the profiles file, so users never reference the new name on disk
                ' for longer than the profiles file lacks it.
                If updatedUsers Then SECAuthenticationObjectsSave()

                'Save file
                SECProfilesSave()

                'Reload all objects in RAM
                SECResetProfilesInRAM()

            End SyncLock

            'Refresh security map in RAM
            If DTBsSecurityActive Then Call SecurityReloadCoordinates()
        Finally
            ' Releases the session after the reload, including on failure.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Wraps the profile and its current name into the pair form the batch method expects.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyUserProfile(ByVal Request As ClientRequest, ByVal profile As BoardSecurityProfile, ByVal originalProfileName As String)
        Dim profiles As New List(Of TypedPair(Of BoardSecurityProfile, String))
        profiles.Add(New TypedPair(Of BoardSecurityProfile, String)(profile, originalProfileName))
        SEC_ModifyUserProfiles(Request, profiles)
    End Sub
    ''' <summary>
    ''' Returns one profile of the request's database, read fresh from that database by
    ''' DTBSecurityLoad rather than from a cached master. It relies on PreStreamIN having set
    ''' ocPath.oDtb.
    ''' </summary>
    <SoftKill>
    Public Shared Function SEC_GetDbProfile(ByVal Request As ClientRequest, ByVal dbProfileName As String) As BoardDbProfile
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request, DbModeEnum.READ_ONLY, False, False)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING
                ' Loaded inside SLK_SECURITY_SAVING, so the read cannot interleave with a profile
                ' write done by the handlers that hold the same lock.
                Dim dbProfiles = DTBSecurityLoad(ocPath.oDtb)
                If dbProfiles.ContainsKey(dbProfileName) Then
                    Return dbProfiles(dbProfileName)
                Else
                    Return Nothing
                End If
            End SyncLock

        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function
    ''' <summary>
    ''' Loads the database's current profiles, adds the new ones by key and writes the result back
    ''' through FinalizeDtbSecurity, which also unloads the database and clears cached selections.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateDbProfiles(ByVal Request As ClientRequest, ByVal profiles As GenericSerializableHashtable(Of String, BoardDbProfile))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request, DbModeEnum.READ_ONLY, False, False)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING

                Dim DbProfiles = DTBSecurityLoad(ocPath.oDtb)

                For Each profile In profiles.Keys
                    ' Keys come from the incoming hashtable, not from each profile's ProfileName.
                    DbProfiles.Add(profile, profiles(profile))
                Next
                ' DbNam is read before FinalizeDtbSecurity replaces ocPath.oDtb with the freshly
                ' loaded instance.
                FinalizeDtbSecurity(DbProfiles, ocPath, ocPath.oDtb.DbNam)
            End SyncLock
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a one-entry hashtable keyed by ProfileName and delegates.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateDbProfile(ByVal Request As ClientRequest, ByVal profile As BoardDbProfile)
        Dim profiles As New GenericSerializableHashtable(Of String, BoardDbProfile)
        profiles.Add(profile.ProfileName, profile)
        SEC_CreateDbProfiles(Request, profiles)
    End Sub
    ''' <summary>
    ''' Removes the named profiles from the request's database and writes the remainder back; names
    ''' not present are ignored.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteDbProfiles(ByVal Request As ClientRequest, ByVal profiles As List(Of String))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request, DbModeEnum.READ_ONLY, False, False)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING
                Dim DbProfiles = DTBSecurityLoad(ocPath.oDtb)

                'remove profiles from masterList
                For Each profile In profiles
                    ' The ContainsKey test keeps Remove from running on names that are not
                    ' present.
                    If DbProfiles.ContainsKey(profile) Then DbProfiles.Remove(profile)
                Next
                ' The remaining set is written even if nothing was removed.
                FinalizeDtbSecurity(DbProfiles, ocPath, ocPath.oDtb.DbNam)
            End SyncLock
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates with a one-item list.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteDbProfile(ByVal Request As ClientRequest, ByVal profile As String)
        Dim profiles As New List(Of String)
        profiles.Add(profile)
        SEC_DeleteDbProfiles(Request, profiles)

    End Sub

    ''' <summary>
    ''' Each pair holds a new profile and the name it replaces. The old key is removed and the
    ''' profile is added under its current ProfileName, which handles renames and same-name updates
    ''' the same way.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyDbProfiles(ByVal Request As ClientRequest, ByVal profiles As List(Of TypedPair(Of BoardDbProfile, String)))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request, DbModeEnum.READ_ONLY, False, False)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING

                Dim DbProfiles = DTBSecurityLoad(ocPath.oDtb)

                'remove and then to add to handle profileName Change
                For Each profile In profiles
                    Dim newProfile = profile.First
                    Dim oldProfileName = profile.Second
                    ' Old name first, then new: modifying X renamed to Y leaves only Y, and an
                    ' unchanged name X is removed and re-added as X.
                    DbProfiles.Remove(oldProfileName)
                    DbProfiles.Add(newProfile.ProfileName, newProfile)
                Next

                ' One write covers the whole batch after every pair is applied.
                FinalizeDtbSecurity(DbProfiles, ocPath, ocPath.oDtb.DbNam)

            End SyncLock
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub

    ''' <summary>
    ''' The name argument is the profile's stored name, used as the Second element of the pair.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyDbProfile(ByVal Request As ClientRequest, ByVal profile As BoardDbProfile, ByVal name As String)
        Dim profiles As New List(Of TypedPair(Of BoardDbProfile, String))
        profiles.Add(New TypedPair(Of BoardDbProfile, String)(profile, name))
        SEC_ModifyDbProfiles(Request, profiles)
    End Sub
    ''' <summary>
    ''' Looks up one folder profile by its key, which SEC_CreateFolderProfiles sets to the profile
    ''' Id as a string. It holds SLK_SECURITY_SAVING while loading the full set.
    ''' </summary>
    <SoftKill>
    Public Shared Function SEC_GetFolderProfile(ByVal Request As ClientRequest, ByVal dbProfileName As String) As FolderProfile
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_SECURITY_SAVING
                ' The nested load runs its own session handling and FullPack check inside this
                ' one.
                Dim folderProfiles = SEC_FolderProfilesLoad(Request)
                If folderProfiles.ContainsKey(dbProfileName) Then
                    Return folderProfiles(dbProfileName)
                Else
                    Return Nothing
                End If
            End SyncLock

        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Function
    ''' <summary>
    ''' Adds folder profiles keyed by Id.ToString, logs each by its Name, and saves the whole set
    ''' once under the folder-profile lock.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateFolderProfiles(ByVal Request As ClientRequest, ByVal profiles As List(Of FolderProfile))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue
        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request, DbModeEnum.READ_ONLY, False, True)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            ' A lock separate from the user and profile lock, so folder-profile edits are
            ' serialized with each other.
            SyncLock Z_Users.SLK_FOLDER_PROFILE_SAVING
                Dim folderProfiles = SEC_FolderProfilesLoad(Request)

                Dim LogCreated As String = pathBASE & "\Dataset\Log\Users\FolderProfileCreated.log"

                For Each p In profiles
                    ' The Id string is the key; the log line below records the Name instead.
                    folderProfiles.Add(p.Id.ToString, p)
                    BoardAsyncLogger.Log(LogCreated, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & p.Name & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                Next
                ' The whole dictionary is written back, including the entries that were loaded
                ' unchanged.
                FolderProfileManager.Save(folderProfiles)
            End SyncLock
            'Refresh security map in RAM
            If DTBsSecurityActive Then Call SecurityReloadCoordinates()
        Finally
            ' Releases the session after the reload, including on failure.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates with a one-item list.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateFolderProfile(ByVal Request As ClientRequest, ByVal profile As FolderProfile)
        Dim profiles As New List(Of FolderProfile)
        profiles.Add(profile)
        SEC_CreateFolderProfiles(Request, profiles)
    End Sub
    ''' <summary>
    ''' Removes folder profiles by their Id keys; ids not present are ignored and not logged.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteFolderProfiles(ByVal Request As ClientRequest, ByVal profiles As List(Of String))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue

        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_FOLDER_PROFILE_SAVING
                Dim LogRemoved As String = pathBASE & "\Dataset\Log\Users\FolderProfileRemoved.log"
                Dim folderProfiles = SEC_FolderProfilesLoad(Request)
                'remove profiles from masterList
                For Each id In profiles
                    If folderProfiles.ContainsKey(id) Then
                        ' The log line comes before Remove because it reads the Name from the
                        ' entry being deleted.
                        BoardAsyncLogger.Log(LogRemoved, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & folderProfiles(id).Name & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                        folderProfiles.Remove(id)
                    End If
                Next
                ' The remaining set is saved even when none of the ids matched.
                FolderProfileManager.Save(folderProfiles)
            End SyncLock
            'Refresh security map in RAM
            If DTBsSecurityActive Then Call SecurityReloadCoordinates()
        Finally
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates with a one-item list.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteFolderProfile(ByVal Request As ClientRequest, ByVal profile As String)
        Dim profiles As New List(Of String)
        profiles.Add(profile)
        SEC_DeleteFolderProfiles(Request, profiles)
    End Sub
    ''' <summary>
    ''' Stores each incoming folder profile under its Id string, matching the key used on creation,
    ''' and saves the whole set once under the folder-profile lock.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyFolderProfiles(ByVal Request As ClientRequest, ByVal profiles As List(Of FolderProfile))
        Dim ocPath As COMMON_TYPES_NET.oStmType
        Dim rvModSav As InnedModeEnum = InnedModeEnum.NoValue
        Try
            rvModSav = Z_Users.PreStreamIN(ocPath, Request, DbModeEnum.READ_ONLY, False, True)

            'Verify user's credentials
            Z_Users.LicenseLevelCheck(ocPath.oUsr, LicenseType.FullPack)

            SyncLock Z_Users.SLK_FOLDER_PROFILE_SAVING
                Dim folderProfiles = SEC_FolderProfilesLoad(Request)

                ' Despite its name, LogCreated here holds the FolderProfileModified path.
                Dim LogCreated As String = pathBASE & "\Dataset\Log\Users\FolderProfileModified.log"

                For Each p In profiles
                    ' The Id, not the Name, selects the entry, so a renamed profile keeps its key.
                    folderProfiles(p.Id.ToString) = p
                    BoardAsyncLogger.Log(LogCreated, (Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & p.Name & vbTab & ocPath.oUsr.UserName) & vbTab & "1", False)
                Next
                FolderProfileManager.Save(folderProfiles)
            End SyncLock
            'Refresh security map in RAM
            If DTBsSecurityActive Then Call SecurityReloadCoordinates()
        Finally
            ' Releases the session after the reload, including on failure.
            Z_Users.PreStreamOUT(Request, ocPath, rvModSav)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates with a one-item list.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyFolderProfile(ByVal Request As ClientRequest, ByVal profile As FolderProfile)
        Dim profiles As New List(Of FolderProfile)
        profiles.Add(profile)
        SEC_ModifyFolderProfiles(Request, profiles)
    End Sub

    ''' <summary>
    ''' Throws "Obsolete" on every call; its parameters are not read.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_CreateCloudUser(ByVal Request As ClientRequest, ByVal user As String, ByVal profile As String)
        Throw New BoardServerException("Obsolete")
    End Sub

    ''' <summary>
    ''' Throws "Obsolete" on every call; its parameters are not read.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_DeleteCloudUser(ByVal Request As ClientRequest, ByVal user As String)
        Throw New BoardServerException("Obsolete")
    End Sub

    ''' <summary>
    ''' Throws "Obsolete" on every call; its parameters are not read.
    ''' </summary>
    <SoftKill>
    Public Shared Sub SEC_ModifyCloudUser(ByVal Request As ClientRequest, ByVal user As String, ByVal profile As String)
        Throw New BoardServerException("Obsolete")
    End Sub

End Class
