' Manages server-side user sessions. Each request authenticates either against a cached session in
' oUsrList, by machine cookie and password hash, or afresh against the master authentication
' objects, which covers anonymous, stored, LDAP and Windows-group users. The full PreStreamIN
' calls BoardAuthorize, which ends in SetUserAsActive. That call resolves the security profile and
' license code, rotates the machine cookie, stores the session and registers the request's task in
' BoardTaskList. PreStreamOUT must follow to close the database session and remove that task, and
' FreeInactiveUsers drops idle sessions that have no running task. The module also holds file and
' folder helpers and loads and watches the database list.
Option Compare Text
Option Explicit On
Imports BEng.NetInterface
Imports BEng.BEngFilters
Imports BoardSharedStructures
Imports BoardSharedStructures.Security
Imports System.Runtime.Serialization.Formatters.Binary
Imports COMMON_TYPES_NET
Imports BoardUtilities
Imports BEng.NetTask


''' <summary>
''' Module members are shared process-wide, so the lock objects, the watcher and the Static locals
''' below are single instances for every request thread.
''' </summary>
Module Z_Users

#Region "Declarations"

    Public SLK_AllDBs As New Object
    ''' <summary>
    ''' Serves only as a SyncLock target; in this module it wraps each change-and-save of the master
    ''' authentication objects, so concurrent logins persist one at a time.
    ''' </summary>
    Public SLK_SECURITY_SAVING As New Object
    Public SLK_FOLDER_PROFILE_SAVING As New Object
    ''' <summary>
    ''' Created in DtbListLoad and declared WithEvents, so assigning a new instance there rebinds
    ''' the Created handler below to it.
    ''' </summary>
    Private WithEvents m_FileSystemWatcher As IO.FileSystemWatcher

#End Region

#Region "Directory monitoring"

    ''' <summary>
    ''' Any new entry matching the watcher's filter rebuilds the whole list through DtbListGet
    ''' rather than inserting one name, so the list stays sorted and mirrors the folder.
    ''' </summary>
    Private Sub m_FileSystemWatcher_Created(sender As Object, e As IO.FileSystemEventArgs) Handles m_FileSystemWatcher.Created
        DtbList = DtbListGet()
    End Sub

#End Region

#Region "Server robots"

    ''' <summary>
    ''' Does nothing on a local engine. Otherwise it sets a threshold once per process, compares it
    ''' with today's OLE Automation day number and, past it, scans process names at most once per
    ''' clock hour. Once blocked, the Static flag stays set for the life of the process, so every
    ''' later call throws.
    ''' </summary>
    Sub CheckIfB6running()
        ' Holds the hour of the last scan; because it starts at 0, a first call made during hour 0
        ' waits for the next hour before scanning.
        Static ElapsedTime As Integer
        ' -1 means not yet computed; after the first call it is never -1 again, so the file below
        ' is read at most once per process.
        Static RefreshTime As Integer = -1
        Static serverBlocked As Boolean

        If Not LocalEngine Then
            Try
                If RefreshTime = -1 Then
                    Dim B6B7compat As String = Windows.Forms.Application.ExecutablePath
                    B6B7compat = IO.Path.GetDirectoryName(B6B7compat) & "\B6B7compat.bin"
                    If FileExists(B6B7compat) Then
                        B6B7compat = IO.File.ReadAllText(B6B7compat)
                        ' Mid is 1-based, so this keeps only the 20th character of the file's
                        ' text.
                        B6B7compat = Mid(B6B7compat, 20, 1)
                        ' Each step of the character code moves the threshold by 30. For example,
                        ' code 66 gives (66 - 64) * 30 + 40544 + 20 = 40624, and code 64 gives
                        ' exactly the fallback value used below.
                        RefreshTime = (Asc(B6B7compat) - 64) * 30 + 40544 + 20
                    End If
                End If
            Catch ex As Exception
                RefreshTime = -1
            End Try

            ' Covers both a missing file and a failed read, since the Catch resets the value to -1
            ' just before this line.
            If RefreshTime < 0 Then RefreshTime = 40564

            If Not serverBlocked Then
                ' ToOADate counts whole days here because Today has no time part; CInt keeps that
                ' integer day number.
                Dim DtNow As Integer = CInt(Today().ToOADate)
                If DtNow < RefreshTime Then
                    If IO.Directory.Exists(pathBASE) Then
                        ' Before the threshold, the later of today and the last access time of
                        ' pathBASE is used, so a recent access on that folder can push the value
                        ' past the threshold early.
                        DtNow = CInt(Math.Max(CDbl(DtNow), IO.Directory.GetLastAccessTime(pathBASE).ToOADate))
                    End If
                End If

                ' The comparison is strict, so the day equal to the threshold does not trigger a
                ' scan.
                If DtNow > RefreshTime Then
                    If Now.Hour <> ElapsedTime Then
                        ElapsedTime = Now.Hour
                        For Each PrivAgent As Process In Process.GetProcesses
                            ' Names are lowercased before comparing, and the loop stops at the
                            ' first of the two names found.
                            If (PrivAgent.ProcessName.ToLower = "boardmaster") Then
                                serverBlocked = True
                            ElseIf (PrivAgent.ProcessName.ToLower = "boardserverweb") Then
                                serverBlocked = True
                            End If
                            If serverBlocked Then Exit For
                        Next
                    End If
                End If
            End If
            ' Also runs on calls that skipped the scan, because serverBlocked persists.
            If serverBlocked Then Throw New BoardSecurityException(BoardErrorCodes.CapsuleManagerLicenceUndefined)
        End If

    End Sub

    ''' <summary>
    ''' Copies the session's current cookie into the response so the client can send it back. The
    ''' crawler status is set even when ret or oUsr is Nothing, because the second call sits outside
    ''' the check.
    ''' </summary>
    Public Sub ServerResponseFinalize(ByRef ret As ServerResponse, oUsr As COMMON_TYPES_NET.oUsrType)
        If Not IsNothing(ret) And Not IsNothing(oUsr) Then
            ret.MachineCookie = oUsr.MachineCookie
        End If
        SetServerResponseCrawlerStatus(ret)
    End Sub

    ''' <summary>
    ''' The states are checked in order: a running scan reports StartingUp, any crawled databases
    ''' report Ready, and otherwise, including when CRW is Nothing, the status is Disabled.
    ''' </summary>
    Public Sub SetServerResponseCrawlerStatus(ByRef ret As ServerResponse)
        If Not IsNothing(ret) Then
            If CRWscanning Then
                ret.CrawlerStatus = CrawlerStatusEnum.StartingUp
            ElseIf Not IsNothing(CRW) AndAlso Not IsNothing(CRW.DTBsCRW) AndAlso CRW.DTBsCRW.Count > 0 Then
                ret.CrawlerStatus = CrawlerStatusEnum.Ready
            Else
                ret.CrawlerStatus = CrawlerStatusEnum.Disabled
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works in two passes so that oUsrList is not changed while it is enumerated: the first
    ''' collects user names, the second removes them. Idle time is the OLE Automation date
    ''' difference, in days, compared with SessionDuration. For example, a last activity at 09:00
    ''' checked at 15:00 gives 0.25, which exceeds a SessionDuration of 0.2.
    ''' </summary>
    Public Sub FreeInactiveUsers(ByVal AnyCMSlicence As Boolean)
        Dim tskRunning As Boolean
        Dim l_IdsToRemove As New List(Of String)
        For Each uType As KeyValuePair(Of String, COMMON_TYPES_NET.oUsrType) In oUsrList
            If IsNothing(uType) Then Exit For
            With uType.Value
                tskRunning = False
                ' With a CMS license or CapsuleManager mode, an inactive session is collected
                ' without checking its idle time; the second pass checks that time before removing
                ' it.
                If Not .IsActive And (AnyCMSlicence OrElse KeyCtr.LicenseMode = KeyFileController.LicenseModeEnum.CapsuleManager) Then
                    'safe to delete right away
                    l_IdsToRemove.Add(.UserName)

                Else
                    'no cms licence or user active
                    If (Now.ToOADate - .LastActivityTime.ToOADate) > .SessionDuration Then
                        ' One task in BoardTaskList under this user name is enough to keep the
                        ' session.
                        For Each TskInfo As BoardTaskInfo In BoardTaskList.Values
                            If TskInfo.UserName = .UserName Then
                                tskRunning = True
                                Exit For
                            End If
                        Next
                        If Not tskRunning Then
                            ' Marked inactive before removal so that any other holder of this
                            ' object sees it as released.
                            .IsActive = False
                            l_IdsToRemove.Add(.UserName)
                        End If
                    End If
                End If
            End With
        Next
        ' Entries are keyed by UserName, the same key SetUserAsActive uses with TryAdd, so each
        ' collected name indexes its own entry.
        For Each toRemove In l_IdsToRemove
            With oUsrList(toRemove)
                If AnyCMSlicence OrElse KeyCtr.LicenseMode = KeyFileController.LicenseModeEnum.CapsuleManager Then
                    ' For the licensed case, an inactive session is removed only once its idle
                    ' time exceeds SessionDuration and no tasks remain. A recently active but
                    ' inactive session therefore survives this call.
                    If Now.ToOADate - .LastActivityTime.ToOADate > .SessionDuration AndAlso Not UserHasTasksRunning(toRemove) Then
                        UserRemove(toRemove)
                    End If
                Else
                    ' Without that license, the first pass already checked idle time and tasks, so
                    ' removal is unconditional.
                    UserRemove(toRemove)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' The whole profile resolution runs only while oUsr.SecProfile is Nothing, which is a first
    ''' login. A cached session goes straight to cookie rotation and task registration, so AuthObj
    ''' is not read for it. The steps run in order: license precondition, per-user maps, profile
    ''' choice, folder profiles, language, group registration, then ChiaveHL. Any step may throw a
    ''' security exception before the session is stored.
    ''' </summary>
    Sub SetUserAsActive(ByRef oUsr As COMMON_TYPES_NET.oUsrType, Request As ClientRequest, AuthObj As BoardUser,
                        InstallingBoard As Boolean, FromGroup As Boolean, SecRunning As Boolean)

        If IsNothing(oUsr.SecProfile) Then
            ' A bad key file admits only requests that carry a client license. With a good key
            ' file, a non-local server that has no authentication objects also requires one.
            If Not KeyCtr.KeyMasterFileOK Then
                If Request.ClientLicense = KeyFileController.LicenseEnum.None Then
                    Throw New BoardSecurityException(KeyCtr.GetKeyErrorMessage)
                End If
            Else
                If (IsNothing(MasterAuthenticationObjects) OrElse MasterAuthenticationObjects.Count = 0) AndAlso
                    Request.ClientLicense = KeyFileController.LicenseEnum.None AndAlso
                    Not LocalEngine Then

                    Throw New BoardSecurityException(BoardErrorCodes.CapsuleManagerLicenceUndefined)
                End If
            End If

            ' All per-user maps below are keyed by the name without its domain.
            Dim UsrNoDomain As String = Utils.RemoveDomain(oUsr.UserName)
            Dim UsrFoundByLanguageOrSecurityOrFolders As Boolean = False
            ' Marks the user as personalised when listed in the security, language or folder maps,
            ' so the profile is cloned rather than shared. A listing in DTBsDisabled rejects the
            ' login at once.
            If Not IsNothing(MasterProfiles) AndAlso DTBsSecurityActive Then

                If Not IsNothing(DTBsSecurity) AndAlso DTBsSecurity.ContainsKey(UsrNoDomain) Then _
                    UsrFoundByLanguageOrSecurityOrFolders = True

                If Not IsNothing(DTBsLanguage) AndAlso DTBsLanguage.ContainsKey(UsrNoDomain) Then _
                    UsrFoundByLanguageOrSecurityOrFolders = True

                If Not IsNothing(DTBsDisabled) AndAlso DTBsDisabled.ContainsKey(UsrNoDomain) Then _
                    Throw New BoardSecurityException(BoardErrorCodes.LoginNotAuthorized)

                If Not IsNothing(DTBsFolderProfiles) AndAlso DTBsFolderProfiles.ContainsKey(UsrNoDomain) Then _
                    UsrFoundByLanguageOrSecurityOrFolders = True
            End If
            'Utente
            Dim ProfileFoundByUserMap As Boolean = False
            If Not IsNothing(MasterProfiles) Then
                ' A per-user security entry wins over AuthObj.CommonProfile, and the master
                ' profile is cloned so later additions of folders or language do not alter the
                ' shared instance.
                If DTBsSecurityActive AndAlso Not IsNothing(DTBsSecurity) AndAlso DTBsSecurity.ContainsKey(UsrNoDomain) Then
                    'User with particolar profile was already clonend Later for Folder profile feed
                    oUsr.SecProfile = Cloner.Clone(Of BoardSecurityProfile)(MasterProfiles(DTBsSecurity(UsrNoDomain)))
                    ProfileFoundByUserMap = True
                Else
                    If Not String.IsNullOrEmpty(AuthObj.CommonProfile) AndAlso MasterProfiles.ContainsKey(AuthObj.CommonProfile) Then
                        If UsrFoundByLanguageOrSecurityOrFolders Then
                            ' A personalised user gets a private copy of the common profile
                            ' because language or folder data will be written into it below.
                            oUsr.SecProfile = Cloner.Clone(Of BoardSecurityProfile)(MasterProfiles(AuthObj.CommonProfile))
                            ProfileFoundByUserMap = True
                        Else
                            ' Not cloned: every non-personalised user of this profile shares the
                            ' master object, so later code must not modify this SecProfile in
                            ' place.
                            oUsr.SecProfile = MasterProfiles(AuthObj.CommonProfile)
                        End If
                    End If
                End If
                If DTBsSecurityActive Then
                    If Not IsNothing(DTBsFolderProfiles) AndAlso DTBsFolderProfiles.ContainsKey(UsrNoDomain) Then
                        ' Clones first unless a private copy was already made above, so AddRange
                        ' never extends a master profile.
                        If Not ProfileFoundByUserMap Then oUsr.SecProfile = Cloner.Clone(Of BoardSecurityProfile)(oUsr.SecProfile)
                        oUsr.SecProfile.FolderProfiles.AddRange(DTBsFolderProfiles(UsrNoDomain))
                    End If
                End If
            Else
                'if InstallingNewCapsuleManager imposta Admin
                If InstallingBoard Then
                    ' Without MasterProfiles, installation gets an administrator profile, a local
                    ' machine gets a default one, and anyone else keeps Nothing and is rejected as
                    ' UserNotFound below.
                    oUsr.SecProfile = New BoardSecurityProfile
                    oUsr.SecProfile.IsAdmin = True
                    'Anonimo start
                ElseIf IsMyComputer Then
                    oUsr.SecProfile = New BoardSecurityProfile
                    'Anonimo end
                End If
            End If

            ' The language is written only when the user was personalised above, which is the case
            ' where the profile is a private clone.
            If UsrFoundByLanguageOrSecurityOrFolders AndAlso Not IsNothing(oUsr.SecProfile) Then
                If Not IsNothing(DTBsLanguage) AndAlso DTBsLanguage.ContainsKey(UsrNoDomain) Then oUsr.SecProfile.CapsuleLanguage = DTBsLanguage(UsrNoDomain)
            End If

            ' Covers installation when MasterProfiles exists but no profile matched, so an
            ' installing user still ends up as administrator.
            If IsNothing(oUsr.SecProfile) AndAlso InstallingBoard Then
                oUsr.SecProfile = New BoardSecurityProfile
                oUsr.SecProfile.IsAdmin = True
            End If

            ' A Windows-group login is persisted as its own authentication object, under the
            ' saving lock, only when IsLicAvailable_Group still finds a free seat for the profile;
            ' otherwise it fails as licence exhausted.
            If FromGroup Then
                If Not IsNothing(oUsr.SecProfile) AndAlso IsLicAvailable_Group(oUsr.SecProfile) Then
                    SyncLock (SLK_SECURITY_SAVING)
                        MasterAuthenticationObjects.Add(UsrNoDomain, AuthObj)
                        SECAuthenticationObjectsSave()
                    End SyncLock
                Else
                    Throw New BoardSecurityException(BoardErrorCodes.CapsuleManagerLicenceExhausted)
                End If
            End If
            If IsNothing(oUsr.SecProfile) Then Throw New BoardSecurityException(BoardErrorCodes.UserNotFound)
            ' The code from ChiaveHLfromUsrProfile is what IsLicAvailable_CUser groups sessions
            ' by.
            oUsr.ChiaveHL = ChiaveHLfromUsrProfile(oUsr)
            oUsr.FirstLogin = Now
        End If
        ' Cookie rotation: with no cookie from the client, a new GUID is issued. With a different
        ' cookie, the request's cookie is adopted. In both cases the previous cookie goes into
        ' ExpiredCookies, so BoardAuthorize can recognise it later.
        If String.IsNullOrEmpty(Request.MachineCookie) Then
            'not received a cookie???
            If Not String.IsNullOrEmpty(oUsr.MachineCookie) Then
                oUsr.ExpiredCookies.TryAdd(oUsr.MachineCookie, True)
            End If
            oUsr.MachineCookie = CreateMachineCookie()
        Else
            If Not String.IsNullOrEmpty(oUsr.MachineCookie) And oUsr.MachineCookie <> Request.MachineCookie Then
                oUsr.ExpiredCookies.TryAdd(oUsr.MachineCookie, True)
            End If
            oUsr.MachineCookie = Request.MachineCookie
        End If
        ' TryAdd leaves an existing entry under this name in place and does not replace it.
        oUsrList.TryAdd(oUsr.UserName, oUsr)

        With oUsr
            .IsActive = True
            .LastActivityTime = Now
            .SecRunning = SecRunning
            .LastOperation = Request.TaskDescription
        End With
        ' Registers this request's task. FreeInactiveUsers reads it to keep the session alive, and
        ' TaskRemove with the same TaskID takes it out in PreStreamOUT or on a failed PreStreamIN.
        Dim TskInfo As BoardTaskInfo = New BoardTaskInfo
        TskInfo.TaskGuid = Request.TaskID
        TskInfo.StartTime = Now
        TskInfo.UserName = oUsr.UserName
        TskInfo.TaskDescription = Request.TaskDescription
        TskInfo.FullMethodName = Request.FullMethodName
        TskInfo.RunningThread = Threading.Thread.CurrentThread
        ' Records the guid of the task being served.
        CurrentTaskGuid = TskInfo.TaskGuid
        BoardTaskList.TryAdd(TskInfo.TaskGuid, TskInfo)

    End Sub

    ''' <summary>
    ''' Reads the name from the current thread's principal; any exception, including a missing
    ''' principal, yields Nothing.
    ''' </summary>
    Private Function GetAuthenticatedUserName() As String

        Try
            If IsNothing(Threading.Thread.CurrentPrincipal.Identity) Then Return Nothing
            Return GetAuthenticatedUserName(Threading.Thread.CurrentPrincipal.Identity.Name)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decides which name to use as a key into MasterAuthenticationObjects. An empty input gives
    ''' Nothing. With no authentication objects, with a BoardIdentity, or when the name is already a
    ''' key, the name is returned unchanged. Otherwise the result of RemoveDomain is returned, and
    ''' any exception gives Nothing.
    ''' </summary>
    Public Function GetAuthenticatedUserName(ThisUserName As String) As String

        Try
            'Nothing into BoardAuthorize
            If String.IsNullOrEmpty(ThisUserName) Then Return Nothing
            'Capsule maste not acquiring server side guys
            If MasterAuthenticationObjects.Count = 0 Then Return ThisUserName

            'Windows Auth possible micro search
            If TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is BoardIdentity Then Return ThisUserName

            'Serverside User Found
            If MasterAuthenticationObjects.ContainsKey(ThisUserName) Then Return ThisUserName

            'Windows Auth
            Return Utils.RemoveDomain(ThisUserName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "User management"

    ''' <summary>
    ''' Returns the active session for the request. A cached session is reused when its cookie and
    ''' credentials check out. Otherwise a fresh session is built and authenticated as anonymous, as
    ''' a stored user through Windows, SAML, password or LDAP, or as a member of a Windows group.
    ''' Request is ByRef because a cookie may be written back into it. Exceptions that are not
    ''' BoardServerException come out wrapped in one.
    ''' </summary>
    Public Function BoardAuthorize(ByRef Request As ClientRequest, ProcedureRunning As Boolean,
                                   Optional ServerSideProcedureUserName As String = "", Optional SecRunning As Boolean = False,
                                   Optional TransportCalling As Boolean = False,
                                   Optional ValetCalling As Boolean = False, Optional ForceUserReset As Boolean = False) As oUsrType
        Dim SearchOk As Boolean
        Dim ErrorFound As BoardSecurityException
        Dim CurrentBoardUser As BoardUser = Nothing


        Dim FoundInGroup As Boolean = False
        Dim UtenteSelectionLoaded As Boolean = False
        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing
        Try
            If Not IsNothing(Threading.Thread.CurrentPrincipal) AndAlso Not IsNothing(Threading.Thread.CurrentPrincipal.Identity) Then
                ' Only BoardIdentity and WindowsIdentity are accepted; any other identity is
                ' rejected with its type, authentication type and authenticated flag in the
                ' message.
                If Not TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is BoardIdentity _
                And Not TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is System.Security.Principal.WindowsIdentity Then
                    ErrorFound = New BoardSecurityException(BoardErrorCodes.InvalidIdentityType)
                    ErrorFound.Username = Threading.Thread.CurrentPrincipal.Identity.Name
                    ErrorFound.ExtraMessage = "Identity Type: " & Threading.Thread.CurrentPrincipal.Identity.GetType.FullName & vbCrLf & "Authentication Type: " &
                    Threading.Thread.CurrentPrincipal.Identity.AuthenticationType & vbCrLf & "IsAuthenticated: " &
                    Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated
                    Throw ErrorFound
                End If
            End If
            CurrentBoardUser = Nothing
            SearchOk = False
            Dim UserName As String
            Dim UserNameWithoutDomain As String


            ' A server-side procedure name overrides the thread principal, but that user must
            ' already have a session.
            If String.IsNullOrEmpty(ServerSideProcedureUserName) AndAlso
                    Not IsNothing(Threading.Thread.CurrentPrincipal.Identity) Then
                UserName = Threading.Thread.CurrentPrincipal.Identity.Name

            Else

                UserName = ServerSideProcedureUserName
                If Not oUsrList.ContainsKey(UserName) Then
                    'perform expensive caseinsensitive Dictionary Search
                    Dim found As Boolean = False
                    For Each su_node As KeyValuePair(Of String, COMMON_TYPES_NET.oUsrType) In oUsrList
                        If IsNothing(su_node) Then Exit For
                        ' Option Compare Text makes this comparison case-insensitive. A match only
                        ' confirms that a session exists; the TryGetValue below still looks up the
                        ' exact name.
                        If su_node.Value.UserNameWithoutDomain = Utils.RemoveDomain(UserName) Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then Throw New BoardSecurityException(BoardErrorCodes.ServerSideUserNotFound)
                End If
            End If

            UserNameWithoutDomain = Utils.RemoveDomain(UserName)

            ' This block only sets SearchOk; whether the cached session is reused is decided after
            ' it.
            If oUsrList.TryGetValue(UserName, oUsr) Then
                If ValetCalling Then oUsr.IsActive = True

                ' A server-side procedure whose user already has a session is accepted without any
                ' credential check.
                If Not String.IsNullOrEmpty(ServerSideProcedureUserName) Then
                    SearchOk = True  'Server user already logged
                ElseIf String.IsNullOrEmpty(Request.MachineCookie) Then
                    'User okay setting new cookie
                    If TransportCalling Then
                        Request.MachineCookie = oUsr.MachineCookie
                        oUsr.IsActive = True
                        SearchOk = True
                    Else
                        If Not String.IsNullOrEmpty(oUsr.MachineCookie) Then
                            oUsr.ExpiredCookies.TryAdd(oUsr.MachineCookie, True)
                        End If
                        oUsr.MachineCookie = CreateMachineCookie()
                    End If
                ElseIf Request.MachineCookie = oUsr.MachineCookie Then
                    If TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is System.Security.Principal.WindowsIdentity Then
                        SearchOk = True
                    Else
                        SearchOk = String.IsNullOrEmpty(oUsr.PasswordHash) OrElse
                            oUsr.PasswordHash = BoardAuthenticationObject.ComputePasswordHash(Request.Password)
                    End If
                ElseIf KeyCtr.WebServices Then
                    'user okay but IIS has reset its cookie, refresing
                    If TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is System.Security.Principal.WindowsIdentity Then
                        SearchOk = True
                    Else
                        SearchOk = String.IsNullOrEmpty(oUsr.PasswordHash) OrElse
                         oUsr.PasswordHash = BoardAuthenticationObject.ComputePasswordHash(Request.Password)
                    End If
                    If SearchOk AndAlso oUsr.ExpiredCookies.ContainsKey(Request.MachineCookie) Then
                    End If
                    If SearchOk Then
                        oUsr.ExpiredCookies.TryAdd(oUsr.MachineCookie, True)
                        oUsr.MachineCookie = Request.MachineCookie
                    End If
                Else
                    'it's the correct user but old cook
                    If oUsr.ExpiredCookies.ContainsKey(Request.MachineCookie) Then
                        'user okay but cookie has been expired
                        If Not oUsr.IsActive Then
                            Try
                                oUsr.ExpiredCookies.TryAdd(oUsr.MachineCookie, True)
                                oUsr.ExpiredCookies.TryRemove(Request.MachineCookie, Nothing)
                                oUsr.MachineCookie = Request.MachineCookie
                                SearchOk = True
                            Catch ex As Exception
                                SearchOk = False
                            End Try
                        Else
                            Throw New BoardSecurityException(BoardErrorCodes.MachineCookieMultiUser)
                        End If
                    Else
                        'unexpected situation
                        If TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is System.Security.Principal.WindowsIdentity Then
                            SearchOk = True
                        Else
                            SearchOk = String.IsNullOrEmpty(oUsr.PasswordHash) OrElse
                                oUsr.PasswordHash = BoardAuthenticationObject.ComputePasswordHash(Request.Password)
                        End If
                        If SearchOk Then
                            If Not String.IsNullOrEmpty(oUsr.MachineCookie) Then oUsr.ExpiredCookies.TryAdd(oUsr.MachineCookie, True)
                            oUsr.MachineCookie = Request.MachineCookie
                        End If
                    End If
                End If
            End If

            ' Procedures that arrived without a cookie get the session's cookie in Request, which
            ' the caller sees because Request is ByRef.
            If ProcedureRunning AndAlso String.IsNullOrEmpty(Request.MachineCookie) AndAlso Not IsNothing(oUsr) Then Request.MachineCookie = oUsr.MachineCookie

            ' Reuse requires passed credentials, an active session (or a server-side call), and no
            ' forced reset. Such a session was stored by SetUserAsActive with a profile, so the
            ' Nothing user object passed here is not read there.
            If SearchOk AndAlso (oUsr.IsActive Or Not String.IsNullOrEmpty(ServerSideProcedureUserName)) AndAlso Not ForceUserReset Then

                'User Activation from Cache
                SetUserAsActive(oUsr, Request, CurrentBoardUser, InstallingBoard:=UtenteSelectionLoaded, FromGroup:=FoundInGroup, SecRunning:=SecRunning)

                BoardAuthorize = oUsr

                ' At Medium or High license checking, every cached authorization also frees idle
                ' sessions.
                If DB10params.LicenseLevelCheck = DB10paramsType.LicenseLevelCheckEnum.Medium OrElse DB10params.LicenseLevelCheck = DB10paramsType.LicenseLevelCheckEnum.High Then
                    FreeInactiveUsers(False)
                End If

            Else

                ' Fresh login. Idle sessions are freed first so their license seats can be counted
                ' as available again.
                If ForceUserReset Then UserRemove(UserName)
                FreeInactiveUsers(False)

                Dim LastExpiredCookies As Object = New Concurrent.ConcurrentDictionary(Of String, Boolean)
                Dim LastCookie As String = String.Empty
                If Not IsNothing(oUsr) Then
                    ' The old session's retired cookies and last cookie are carried into the new
                    ' one, so earlier cookies still count as expired and the last cookie can be
                    ' retired when the client sends another.
                    LastExpiredCookies = oUsr.ExpiredCookies
                    LastCookie = oUsr.MachineCookie
                End If

                oUsr = New oUsrType
                oUsr.ExpiredCookies = LastExpiredCookies
                oUsr.UserName = UserName
                oUsr.UserNameAuthenticated = GetAuthenticatedUserName()
                oUsr.SecProfile = Nothing
                oUsr.MachineCookie = LastCookie

                ' And binds tighter than Or, so this reads: (no authentication objects And local
                ' engine) Or IsMyComputer.
                If MasterAuthenticationObjects.Count = 0 And LocalEngine Or IsMyComputer Then

                    'Anonymous start
                    UtenteSelectionLoaded = True

                    CurrentBoardUser = New BoardUser
                    CurrentBoardUser.Name = "Anonymous"
                    CurrentBoardUser.CommonProfile = String.Empty
                    SetUserAsActive(oUsr, Request, CurrentBoardUser, InstallingBoard:=UtenteSelectionLoaded, FromGroup:=FoundInGroup, SecRunning:=SecRunning)
                    BoardAuthorize = oUsr
                    ' Anonymous end

                ElseIf MasterAuthenticationObjects.ContainsKey(oUsr.UserNameAuthenticated) AndAlso TypeOf (MasterAuthenticationObjects(oUsr.UserNameAuthenticated)) Is BoardUser Then

                    CurrentBoardUser = DirectCast(MasterAuthenticationObjects(oUsr.UserNameAuthenticated), BoardUser)

                    oUsr.SecPassRangeSelUser = CurrentBoardUser.UserSelections
                    ' Windows and SAML identities were authenticated before reaching here, so no
                    ' password is checked.
                    If (TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is System.Security.Principal.WindowsIdentity) OrElse TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is BoardSAMLIdentity Then
                        'Has been Authenticated by Windows or SAML
                        SetUserAsActive(oUsr, Request, CurrentBoardUser, UtenteSelectionLoaded, FoundInGroup, SecRunning:=SecRunning)
                        BoardAuthorize = oUsr
                    Else

                        If CurrentBoardUser.PasswordEnabled Then
                            'Utente locale
                            Dim passwdRes As CheckPasswordResult = CurrentBoardUser.CheckPassword(Request.Password)
                            If passwdRes = CheckPasswordResult.WrongPassword Then
                                CurrentBoardUser.LoginFailed()
                                CurrentBoardUser.CheckConditionsAndThrowIfNecessary()
                                Throw New BoardSecurityException(BoardErrorCodes.WrongPassword)
                            End If

                            ' This result writes the user object back into the master set and
                            ' saves it under the security lock.
                            If passwdRes = CheckPasswordResult.OldPassword Then
                                MasterAuthenticationObjects(oUsr.UserNameAuthenticated) = CurrentBoardUser
                                SyncLock (SLK_SECURITY_SAVING)
                                    SECAuthenticationObjectsSave()
                                End SyncLock
                            End If

                            CurrentBoardUser.CheckConditionsAndThrowIfNecessary()
                            ' Storing the hash lets the cached path verify later requests without
                            ' the user object.
                            oUsr.PasswordHash = CurrentBoardUser.PasswordHash
                            SetUserAsActive(oUsr, Request, CurrentBoardUser, UtenteSelectionLoaded, FoundInGroup, SecRunning:=SecRunning)
                            BoardAuthorize = oUsr
                            ' Success is recorded only after SetUserAsActive returns, so a license
                            ' or profile failure there is not counted as a login.
                            CurrentBoardUser.LoginSucceeded()
                        Else

                            'Utente di dominio Workgroup
                            Dim UserProfile As BoardSecurityProfile
                            ' A user without password checking must carry a CommonProfile that
                            ' exists in MasterProfiles, because its CustomBaseDN is passed to the
                            ' LDAP check.
                            If Not IsNothing(MasterProfiles) AndAlso Not String.IsNullOrEmpty(CurrentBoardUser.CommonProfile) AndAlso MasterProfiles.ContainsKey(CurrentBoardUser.CommonProfile) Then
                                UserProfile = MasterProfiles(CurrentBoardUser.CommonProfile)
                            Else
                                ErrorFound = New BoardSecurityException(BoardErrorCodes.UserNotFound)
                                Throw ErrorFound
                            End If

                            LDAPAuthenticator.LDAPAuthenticate(UserNameWithoutDomain, Request.Password, UserProfile.CustomBaseDN)

                            ' When the security map has an entry under the full user name,
                            ' SecProfile is Nothing going into SetUserAsActive, so that method
                            ' resolves it from the maps.
                            If DTBsSecurityActive AndAlso Not IsNothing(DTBsSecurity) AndAlso DTBsSecurity.ContainsKey(oUsr.UserName) Then oUsr.SecProfile = Nothing

                            SetUserAsActive(oUsr, Request, CurrentBoardUser, UtenteSelectionLoaded, FoundInGroup, SecRunning)
                            If IsNothing(oUsr.SecProfile) Then oUsr.SecProfile = UserProfile
                            BoardAuthorize = oUsr
                        End If
                    End If

                Else
                    If TypeOf (Threading.Thread.CurrentPrincipal.Identity) Is System.Security.Principal.WindowsIdentity Then
                        'Utente di dominio Dominio
                        For Each obj As BoardAuthenticationObject In MasterAuthenticationObjects.Values
                            If TypeOf obj Is WinGroup Then
                                If Threading.Thread.CurrentPrincipal.IsInRole(obj.Name) Then
                                    CurrentBoardUser = New BoardUser(UserNameWithoutDomain)
                                    CurrentBoardUser.CommonProfile = obj.CommonProfile
                                    CurrentBoardUser.WindowsGroup = obj.Name
                                    CurrentBoardUser.UserSelections = obj.UserSelections
                                    FoundInGroup = True
                                    Exit For
                                End If
                            End If
                        Next
                        If IsNothing(CurrentBoardUser) Then Throw New BoardSecurityException(BoardErrorCodes.WindowsGroupNotFound)
                        ' FoundInGroup is True here, so SetUserAsActive persists this user as a
                        ' new authentication object after the license check.
                        SetUserAsActive(oUsr, Request, CurrentBoardUser, UtenteSelectionLoaded, FoundInGroup, SecRunning)
                        BoardAuthorize = oUsr
                    Else
                        ' A non-Windows identity with no stored user record has no other way in.
                        ErrorFound = New BoardSecurityException(BoardErrorCodes.SystemPrincipalNotFound)
                        Throw ErrorFound
                    End If
                End If

            End If
        Catch ex As BoardServerException

            ' Server exceptions pass through unchanged; every other exception is wrapped once
            ' below.
            Throw ex
        Catch ex As Exception
            Throw New BoardServerException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Every public instance property typed exactly as String that can be both read and written is
    ''' passed through XMLdecode and written back; other property types are left untouched.
    ''' </summary>
    Public Sub XMLdecodeObj(ByRef prot As Object)
        Dim PropsDecode As Reflection.PropertyInfo() = prot.GetType().GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)

        For Each PropDecode As Reflection.PropertyInfo In PropsDecode
            If PropDecode.PropertyType.Equals("".GetType()) And PropDecode.CanRead And PropDecode.CanWrite Then
                PropDecode.SetValue(prot, XMLdecode(CStr(PropDecode.GetValue(prot, Nothing))), Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reverses four single-character substitutions, for example "«b»" becomes "&lt;b&gt;". Chr
    ''' with codes from 128 to 255 maps through the system ANSI code page, so the matched characters
    ''' follow that page.
    ''' </summary>
    Public Function XMLdecode(ByVal wStr As String) As String
        wStr = Replace(wStr, Chr(171), "<") '«
        wStr = Replace(wStr, Chr(187), ">") '»
        wStr = Replace(wStr, Chr(248), "&") 'ø
        wStr = Replace(wStr, Chr(165), "€") '¥

        XMLdecode = wStr
    End Function
    ''' <summary>
    ''' Each call returns a new GUID in its default 36-character hyphenated form.
    ''' </summary>
    Public Function CreateMachineCookie() As String
        Return System.Guid.NewGuid.ToString
    End Function

    ''' <summary>
    ''' Expects exactly three dot-separated parts. "A.B.C" looks up type "A.B" in the executing
    ''' assembly and its public static method "C". Any other part count, or a method that is not
    ''' found, counts as soft kill. Otherwise the result is whether the method carries
    ''' SoftKillAttribute.
    ''' </summary>
    Public Function IsSoftKill(ByVal MethodName As String) As Boolean
        Dim word() As String
        word = MethodName.Split(CChar("."))
        If word.Length <> 3 Then Return True

        Dim method As System.Reflection.MethodInfo = System.Reflection.Assembly.GetExecutingAssembly.GetType(word(0) & "." & word(1)).GetMethod(word(2), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
        If IsNothing(method) Then Return True
        Dim attributes() As Object = method.GetCustomAttributes(GetType(SoftKillAttribute), False)
        Return IsNothing(attributes) = False And attributes.Length > 0
    End Function

    ''' <summary>
    ''' Maps the session's ChiaveHL to a seat count from the key file. It subtracts one for each
    ''' session with the same code and a mode other than Disabled that is either active or is this
    ''' user. The name match is case-insensitive, so the user is counted even before being marked
    ''' active. For example, 3 seats with this user as the third counted session leaves 0, which is
    ''' available; a fourth leaves -1.
    ''' </summary>
    Public Function IsLicAvailable_CUser(oUsr As COMMON_TYPES_NET.oUsrType) As Boolean
        Dim LicNr, ChiaveHLnow As Integer
        If Not KeyCtr.KeyMasterFileOK Then Throw New BoardSecurityException(KeyCtr.GetKeyErrorMessage)

        If IsNothing(oUsr.SecProfile) Then Throw New BoardSecurityException(BoardErrorCodes.UserNotFound)

        ' Sessions whose profile has license assignment disabled never consume a seat.
        If oUsr.SecProfile.LicenseAssignMode = LicenseMode.Disabled Then
            Return True
        End If

        ChiaveHLnow = oUsr.ChiaveHL
        ' A code outside the listed cases, such as -7 from ChiaveHLfromUsrProfile, leaves LicNr at
        ' 0, so one counted session is enough to refuse it.
        Select Case ChiaveHLnow
            Case 0
                LicNr = KeyCtr.CMSfullNr
            Case 100
                LicNr = KeyCtr.CMSuserNr
            Case 210
                LicNr = KeyCtr.CMSlitpNr
            Case 200
                LicNr = KeyCtr.CMSliteNr
            Case 300
                LicNr = KeyCtr.CMSofficeNr
            Case 310
                ' For 310, a successful TryBuyLicense grants access without counting sessions.
                If KeyCtr.TryBuyLicense Then
                    Return True
                End If
                LicNr = KeyCtr.MobileUsersNr
        End Select

        For Each uType As KeyValuePair(Of String, COMMON_TYPES_NET.oUsrType) In oUsrList
            If IsNothing(uType) Then Exit For

            With uType.Value
                If .IsActive OrElse .UserName.ToLower = oUsr.UserName.ToLower Then
                    If .ChiaveHL = ChiaveHLnow Then
                        If .SecProfile.LicenseAssignMode = LicenseMode.Disabled Then
                        Else
                            LicNr -= 1
                        End If
                    End If
                End If
            End With
        Next

        Return LicNr >= 0
    End Function

    ''' <summary>
    ''' Counts persisted user objects rather than sessions. Windows groups and users without a known
    ''' profile are skipped, and only ReadWrite profiles with the same License type are counted. The
    ''' new group user is added only after this check, so one seat must remain: 5 seats with 4
    ''' stored users leaves 1, which is allowed, and 5 stored leaves 0, which is refused.
    ''' </summary>
    Public Function IsLicAvailable_Group(SecProfile As BoardSecurityProfile) As Boolean
        Dim LicNr As Integer
        If Not KeyCtr.KeyMasterFileOK Then Throw New BoardSecurityException(KeyCtr.GetKeyErrorMessage)

        If IsNothing(SecProfile) Then Throw New BoardSecurityException(BoardErrorCodes.UserNotFound)

        ' CapsuleManager mode and disabled assignment bypass counting entirely.
        If KeyCtr.LicenseMode = KeyFileController.LicenseModeEnum.CapsuleManager OrElse
            SecProfile.LicenseAssignMode = LicenseMode.Disabled Then
            Return True
        End If

        Dim LicenseSearch As LicenseType = SecProfile.License

        Select Case LicenseSearch
            Case LicenseType.Full
                LicNr = KeyCtr.CMSfullNr
            Case LicenseType.User
                LicNr = KeyCtr.CMSuserNr
            Case LicenseType.Litp
                LicNr = KeyCtr.CMSlitpNr
            Case LicenseType.Lite
                LicNr = KeyCtr.CMSliteNr
            Case LicenseType.Office
                If KeyCtr.TryBuyLicense Then
                    Return True
                End If
                LicNr = KeyCtr.MobileUsersNr
        End Select

        For Each obj As BoardAuthenticationObject In MasterAuthenticationObjects.Values
            If TypeOf obj Is WinGroup Then Continue For
            If IsNothing(MasterProfiles) OrElse IsNothing(obj.CommonProfile) OrElse Not MasterProfiles.ContainsKey(obj.CommonProfile) Then Continue For

            If MasterProfiles(obj.CommonProfile).LicenseAssignMode = LicenseMode.ReadWrite And
            MasterProfiles(obj.CommonProfile).License = LicenseSearch Then

                LicNr -= 1
            End If

        Next
        Return LicNr > 0
    End Function

    ''' <summary>
    ''' The returned codes are the Case values IsLicAvailable_CUser matches on. Any other License
    ''' value gives -7. SecProfile must not be Nothing.
    ''' </summary>
    Public Function ChiaveHLfromUsrProfile(oUsr As COMMON_TYPES_NET.oUsrType) As Short
        Select Case oUsr.SecProfile.License
            Case LicenseType.Full
                Return 0
            Case LicenseType.User
                Return 100
            Case LicenseType.Litp
                Return 210
            Case LicenseType.Lite
                Return 200
            Case LicenseType.Office
                Return 310
            Case Else
                Return -7
        End Select
    End Function


    ''' <summary>
    ''' At Medium or High, the activity time is not refreshed, and the call is refused when the last
    ''' activity is more than one hour (1/24 of a day) old. At other levels, the activity time is
    ''' refreshed as usual.
    ''' </summary>
    Public Function PreStreamINNoUserActive(ByRef oUsr As COMMON_TYPES_NET.oUsrType) As InnedModeEnum
        If DB10params.LicenseLevelCheck = DB10paramsType.LicenseLevelCheckEnum.Medium OrElse DB10params.LicenseLevelCheck = DB10paramsType.LicenseLevelCheckEnum.High Then
            Dim ReturnValue As InnedModeEnum = CType(PreStreamIN(oUsr, True), InnedModeEnum)
            If Now.ToOADate - oUsr.LastActivityTime.ToOADate > 1 / 24 Then Throw New BoardSecurityException(BoardErrorCodes.UserLicenseInvalidation)
            Return ReturnValue
        Else
            Return CType(PreStreamIN(oUsr, False), InnedModeEnum)
        End If

    End Function

    Public Function PreStreamIN(ByRef oUsr As COMMON_TYPES_NET.oUsrType) As InnedModeEnum
        Return PreStreamIN(oUsr, False)
    End Function
    ''' <summary>
    ''' Light check for streaming without a database session. It stops the idle timer and finds the
    ''' session by the principal's name. A missing session is allowed only when security is active
    ''' and no sessions exist at all; in that case the failed TryGetValue leaves oUsr as Nothing.
    ''' Every path either throws or returns Authorized.
    ''' </summary>
    Public Function PreStreamIN(ByRef oUsr As COMMON_TYPES_NET.oUsrType, skipLastActivity As Boolean) As InnedModeEnum
        Dim ReturnValue As InnedModeEnum = InnedModeEnum.Failed
        If Not IsNothing(TimerBoardIdle) Then TimerBoardIdle.Stop()

        Dim usernameAuthenticated As String = Threading.Thread.CurrentPrincipal.Identity.Name
        ' VB string equality treats Nothing as equal to String.Empty, so a principal with a null
        ' name is rejected here as well.
        If usernameAuthenticated = String.Empty Then Throw New BoardSecurityException(BoardErrorCodes.InvalidAuthenticationPoco)

        If Not oUsrList.TryGetValue(usernameAuthenticated, oUsr) Then
            If Not DTBsSecurityActive OrElse oUsrList.Count <> 0 Then Throw New BoardSecurityException(BoardErrorCodes.SystemPrincipalNotFound)
        End If

        If Not IsNothing(oUsr) AndAlso Not skipLastActivity Then
            oUsr.IsActive = True
            oUsr.LastActivityTime = Now
        End If

        ReturnValue = InnedModeEnum.Authorized
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Authorizes the caller and builds a new oStm around the session. When a database is named and
    ''' not avoided, it opens the session, waits for pending data-entry work, applies selections,
    ''' locks and switches to read-write. The caller must pass the result to PreStreamOUT, which
    ''' closes the session and removes the task. oStm is ByRef because it is created here.
    ''' </summary>
    Public Function PreStreamIN(ByRef oStm As COMMON_TYPES_NET.oStmType,
                                ByRef Request As ClientRequest, Optional HereDbMode As DbModeEnum = 0, Optional IsCapsuling As Boolean = True,
                                Optional AvoidDbOpen As Boolean = False, Optional SecRunning As Boolean = False,
                                Optional ServerSideProcedureUserName As String = "", Optional ProcedureName As String = "",
                                Optional IsATO As Boolean = False, Optional cliLay As CoreLayout = Nothing, Optional oLaysAvoidSavingDone As Boolean = False,
                                Optional AvoidSelect As Boolean = False,
                                Optional CheckRunAdAdmin As Boolean = False,
                                Optional TransportCalling As Boolean = False,
                                Optional ValetCalling As Boolean = False, Optional ForceUserReset As Boolean = False,
                                Optional cliLayGuid As System.Guid = Nothing) As InnedModeEnum

        Dim ReturnValue As InnedModeEnum = InnedModeEnum.Failed


        Dim oUsr As COMMON_TYPES_NET.oUsrType = Nothing

        ' T0 is the base for each Elapsed field written on the session below.
        Dim T0 As Integer = GetTickCount

        If Not IsNothing(TimerBoardIdle) Then TimerBoardIdle.Stop()

        ' A non-empty ProcedureName marks the call as a running procedure, which lets
        ' BoardAuthorize write the session cookie into a cookie-less request. Failures here happen
        ' before the Try below, so its cleanup does not apply to them.
        oUsr = BoardAuthorize(Request, Not String.IsNullOrEmpty(ProcedureName),
                              ServerSideProcedureUserName:=ServerSideProcedureUserName, SecRunning:=SecRunning,
                              TransportCalling:=TransportCalling,
                              ValetCalling:=ValetCalling, ForceUserReset:=ForceUserReset)
        oUsr.ElapsedStart = T0
        oUsr.ElapsedAuthorize = GetTickCount - T0

        If oUsr.JOBselAsAdmin Then AvoidSelect = True

        ' The admin selection flag survives only when JOBnameUnlimited equals DbName followed by
        ' ProcedureName, trimmed and lowercased. For example, "Sales" and "Close" must match
        ' "salesclose"; any mismatch clears both flag and name.
        If CheckRunAdAdmin Then

            If oUsr.JOBnameUnlimited.ToLower.Trim = (Request.DbName & ProcedureName).ToLower.Trim Then
                oUsr.JOBselAsAdmin = True
            Else
                oUsr.JOBselAsAdmin = False
                oUsr.JOBnameUnlimited = String.Empty
            End If
            If oUsr.JOBselAsAdmin Then AvoidSelect = True
        End If

        Try

            oStm = New COMMON_TYPES_NET.oStmType
            oStm.oUsr = oUsr
            oStm.oUsr.oLaysAvoidSavingDone = oLaysAvoidSavingDone
            oStm.TimerBegin = Timer
            oStm.ProcedureName = ProcedureName
            oStm.IsDesignMode = Request.IsDesignMode

            ' Outside procedures the unlimited job name is always cleared.
            If Not oStm.ProcedureRunning Then oStm.oUsr.JOBnameUnlimited = String.Empty
            oStm.IsATO = IsATO

            ' A request with filters but none attached gets empty Pages and Selections tables,
            ' each holding an empty list under the request's DbName.
            If TypeOf Request Is ClientRequestWithFilters Then
                Dim iCliFil As ClientRequestWithFilters = DirectCast(Request, ClientRequestWithFilters)
                If IsNothing(iCliFil.ClientFilters) Then
                    iCliFil.ClientFilters = New ClientFilters()
                    Dim pagesDicI As New GenericSerializableHashtable(Of String, List(Of UserSelection))
                    iCliFil.ClientFilters.Pages = pagesDicI
                    Dim selectionsDicI As New GenericSerializableHashtable(Of String, List(Of UserSelection))
                    iCliFil.ClientFilters.Selections = selectionsDicI

                    Dim uSAll_I As New List(Of UserSelection)

                    pagesDicI.Add(iCliFil.DbName, uSAll_I)

                    Dim uSAllSel_I As New List(Of UserSelection)
                    selectionsDicI.Add(iCliFil.DbName, uSAllSel_I)

                End If
                oStm.Request = iCliFil
            End If

            Try
                ' The cached layout session is looked up by ServerCacheID and layout guid under
                ' the session's oLays lock. Any exception leaves oLaysSession as Nothing, so the
                ' request proceeds without it.
                If Not IsNothing(Request.ServerCacheID) AndAlso Not IsNothing(cliLayGuid) AndAlso
                    Not String.IsNullOrEmpty(Request.ServerCacheID) AndAlso
                    cliLayGuid <> Guid.Empty AndAlso Not IsNothing(oStm.oUsr.oLays) Then

                    SyncLock oStm.oUsr.SLK_oLays
                        If oStm.oUsr.oLays.ContainsKey(Request.ServerCacheID) AndAlso
                            oStm.oUsr.oLays(Request.ServerCacheID).ContainsKey(cliLayGuid) Then

                            oStm.oLaysSession = oStm.oUsr.oLays(Request.ServerCacheID).Item(cliLayGuid)
                        End If
                    End SyncLock
                End If

            Catch ex As Exception
                oStm.oLaysSession = Nothing
            End Try

            ' And evaluates both sides; the database opens only when a name is given and
            ' AvoidDbOpen is False.
            If Not String.IsNullOrEmpty(Request.DbName) And Not AvoidDbOpen Then

                oUsr.oDtbCur = Request.DbName
                BDB_SessionOpen_Init(oStm, Request.DbName, IsCapsuling, HereDbMode)
                oUsr.ElapsedSessionOpenInit = GetTickCount - T0

                If Not IsNothing(cliLay) Then

                    oStm.SessionDTB.oScr.Initialize()
                    oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
                    ConsolidationDRILL(oStm, CType(Request, ClientRequestWithFilters), cliLay)
                    TranslateLayout(oStm, cliLay)

                End If

                ' Pending asynchronous data-entry work is awaited when filters are present, in
                ' data-entry mode, or in fast read-write mode while concurrent data entry is
                ' disabled.
                If Not IsNothing(oStm.Request) OrElse HereDbMode = DbModeEnum.DATA_ENTRY OrElse
                        (Not DB10params.Concurrency.DataEntryEnabled AndAlso HereDbMode = DbModeEnum.READ_WRITE_FAST) Then

                    Dim T1 As Integer = GetTickCount
                    If oStm.oUsr.DEntryAsyncState.Count > 0 Then
                        Dim PrevAsyncResultsDone As Object = False
                        While Not PrevAsyncResultsDone
                            Try

                                ' WaitOne blocks until each event is signalled, and a failure on
                                ' one event is ignored so the rest are still awaited. The list is
                                ' then cleared so the next request does not wait on them again.
                                For Each asyncResult As Threading.ManualResetEvent In oStm.oUsr.DEntryAsyncState
                                    Try
                                        asyncResult.WaitOne()
                                    Catch ex As Exception
                                    End Try
                                Next
                            Catch ex As Exception
                                PrevAsyncResultsDone = False
                                Threading.Thread.Sleep(100)
                            End Try
                            PrevAsyncResultsDone = True
                        End While
                        oStm.oUsr.DEntryAsyncState.Clear()
                    End If
                    ElapsedSet(T1, 11, False)
                End If

                ' Selections are applied before the session lock is taken.
                If Not IsNothing(oStm.Request) AndAlso Not AvoidSelect Then
                    AnswerSel(oStm, oStm.Request, Nothing, Nothing, True, 0)
                End If

                BDB_SessionOpen_Lock(oStm, Request.DbName, IsCapsuling, HereDbMode)
                oUsr.ElapsedSessionOpenLock = GetTickCount - T0

                ' Every mode except READ_ONLY switches the session to read-write after locking.
                If Not HereDbMode = DbModeEnum.READ_ONLY Then
                    BDB_SwitchRW(oStm)

                End If
            End If
            ReturnValue = InnedModeEnum.Authorized
        Catch ex As BoardServerException

            Throw ex
        Catch ex As Exception

            Throw New BoardServerException(ex)
        Finally

            ' ReturnValue stays Failed only when an exception escaped the steps above. The task is
            ' then removed and the database and layout references dropped before the exception
            ' propagates.
            If ReturnValue = InnedModeEnum.Failed Then
                TaskRemove(Request.TaskID)
                If Not IsNothing(oStm) Then
                    If Not IsNothing(oStm.oDtb) Then oStm.oDtb = Nothing
                    If Not IsNothing(oStm.oLay) Then oStm.oLay = Nothing
                End If
            End If

            PreStreamIN = ReturnValue
            oUsr.ElapsedPreStreamIn = GetTickCount - T0
        End Try
    End Function

    ''' <summary>
    ''' Closes what PreStreamIN opened and removes the request's task. A transporter returns
    ''' immediately and skips all of it. The idle timer restarts from zero, the admin selection flag
    ''' is reset, and procedures are logged when ProceduresLogEvents is set.
    ''' </summary>
    Public Sub PreStreamOUT(Request As ClientRequest, oStm As oStmType, Inned As InnedModeEnum)
        If IsTransporter Then Exit Sub

        If Not IsNothing(TimerBoardIdle) Then
            TimerBoardIdle.Stop()
            TimerBoardIdle.Start()
        End If


        If Not IsNothing(oStm) AndAlso Not IsNothing(oStm.oUsr) Then
            oStm.oUsr.JOBselAsAdmin = False
            If oStm.ProcedureRunning Then
                If DB10params.ProceduresLogEvents Then CpsLogSet(Request, oStm, True)

            Else
                oStm.oUsr.JOBnameUnlimited = String.Empty
            End If
        End If

        ' Any nonzero Inned converts to True here.
        If Inned Then
            If Not String.IsNullOrEmpty(Request.DbName) Then
                If Not IsNothing(oStm.oDtb) Then BDB_SessionClose(oStm, True)
                ' The session's current database name is cleared when the stream ends with no
                ' database or one without a name.
                If (IsNothing(oStm.oDtb) OrElse String.IsNullOrEmpty(oStm.oDtb.DbNam)) And Not IsNothing(oStm.oUsr) Then oStm.oUsr.oDtbCur = ""
            End If
            If Not IsNothing(oStm.oLay) Then
                oStm.oLay = Nothing
            End If
        Else

            ' On the other path the session is closed with False and queued. A stream without a
            ' database is given the loaded one from DTBs so the queue step has it.
            If Not String.IsNullOrEmpty(Request.DbName) AndAlso Not IsNothing(oStm) Then
                If Not IsNothing(oStm.oDtb) Then
                    BDB_SessionClose(oStm, False)
                    BDB_SessionCloseQueue(oStm)
                ElseIf DTBs.ContainsKey(Request.DbName) Then
                    oStm.oDtb = DTBs(Request.DbName)
                    BDB_SessionCloseQueue(oStm)
                End If
            End If
        End If
        ' Runs on both paths, so the task registered in SetUserAsActive is removed whatever Inned
        ' was.
        TaskRemove(Request.TaskID)
        If Not IsNothing(oStm) Then
            If Not IsNothing(oStm.oUsr) Then oStm.oUsr.ElapsedPreStreamOut = GetTickCount - oStm.oUsr.ElapsedStart

            oStm = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Makes a deep copy through BinaryFormatter serialization into memory, so obj and every object
    ''' it reaches must be serializable. Nothing returns Nothing.
    ''' </summary>
    Public Function Clone(obj As Object) As Object
        If IsNothing(obj) Then Return Nothing
        Dim TempMemStream As New IO.MemoryStream()
        Dim TempBinFormatter As New BinaryFormatter()
        Try
            TempBinFormatter.Serialize(TempMemStream, obj)
            TempMemStream.Position = 0
            Dim CloneObj As Object = TempBinFormatter.Deserialize(TempMemStream)
            TempMemStream.Close()
            Return CloneObj
        Catch ex As BoardServerException
            TempMemStream.Close()
            Throw ex
        End Try
    End Function

#End Region

#Region "File management"

    ''' <summary>
    ''' Debug level of the folder-and-pattern file helpers below; their Debug.Assert requires 2 or
    ''' more.
    ''' </summary>
    Public Const PlevDEBUG As Short = 2

    ''' <summary>
    ''' An empty name or any exception gives False. A zero-length file counts as missing even when
    ''' its deletion fails.
    ''' </summary>
    Public Function FileExists(ByVal FName As String) As Boolean
        FileExists = False

        Try
            If FName = String.Empty Then Exit Function

            Dim FI As New IO.FileInfo(FName)

            If FI.Exists Then
                'se il file ha lunghezza nulla va cancellato (bug B6)
                If FI.Length = 0 Then
                    Try
                        FI.Delete()
                    Catch ex As Exception
                    End Try
                Else
                    FileExists = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' True as soon as one file in FPath matches FPattern; a missing folder gives False.
    ''' </summary>
    Public Function FileExists(ByVal FPath As String, ByVal FPattern As String) As Boolean
        Debug.Assert(PlevDEBUG >= 2)

        FileExists = False
        If IO.Directory.Exists(FPath) Then
            For Each Fsi As String In IO.Directory.GetFiles(FPath, FPattern)
                Return True
            Next
        End If
    End Function
    ''' <summary>
    ''' Without wildcards, returns the bare file name if the file exists. With them, splits at the
    ''' last backslash: "C:\data\*.txt" searches "C:\data\" for "*.txt" and returns the first
    ''' match's name. A pattern without a backslash gives an empty folder, which does not exist, so
    ''' the result is "". On Error turns any failure into "".
    ''' </summary>
    Public Function FileGetName(ByVal FName As String) As String
        On Error GoTo Bye
        Dim FPath As String

        FileGetName = ""
        ' InStr returns 0 when a character is absent, so a zero sum means neither wildcard
        ' appears.
        If InStr(FName, "*") + InStr(FName, "?") = 0 Then
            Dim FI As New IO.FileInfo(FName)
            If FI.Exists Then FileGetName = FI.Name
        Else
            Dim k As Integer
            k = InStrRev(FName, "\")
            FPath = Left(FName, k)
            FName = Mid(FName, k + 1)
            If IO.Directory.Exists(FPath) Then
                For Each Fsi As String In IO.Directory.GetFiles(FPath, FName)
                    FileGetName = New IO.FileInfo(Fsi).Name
                    Exit For
                Next
            End If
        End If
Bye:
        Err.Clear()
    End Function

    ''' <summary>
    ''' Unlike the one-argument version, this returns the full path of the first match.
    ''' </summary>
    Public Function FileGetName(ByVal FPath As String, ByVal FPattern As String) As String
        Debug.Assert(PlevDEBUG >= 2)

        FileGetName = ""
        If IO.Directory.Exists(FPath) Then
            For Each Fsi As String In IO.Directory.GetFiles(FPath, FPattern)
                Return Fsi
            Next
        End If
    End Function


    ''' <summary>
    ''' Splits wildcard names the same way FileGetName does. Any exception is swallowed, so the
    ''' first file that fails to delete stops the remaining deletions silently.
    ''' </summary>
    Public Sub FileKill(ByVal FName As String)
        Try
            If InStr(FName, "*") + InStr(FName, "?") = 0 Then
                If IO.File.Exists(FName) Then
                    IO.File.Delete(FName)
                End If
            Else
                Dim FPath, FPattern As String
                Dim k As Integer
                k = InStrRev(FName, "\")
                FPattern = Mid(FName, k + 1)
                FPath = Left(FName, k)
                If IO.Directory.Exists(FPath) Then
                    For Each FName In IO.Directory.GetFiles(FPath, FPattern)
                        IO.File.Delete(FName)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub FileKill(ByVal FPath As String, ByVal FPattern As String)
        Try
            If IO.Directory.Exists(FPath) Then
                For Each FName As String In IO.Directory.GetFiles(FPath, FPattern)
                    IO.File.Delete(FName)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' A missing file reports length 0.
    ''' </summary>
    Public Function FileLenght(ByVal FName As String) As Long
        Dim FI As New IO.FileInfo(FName)

        FileLenght = 0
        If FI.Exists Then FileLenght = FI.Length
    End Function

#End Region

#Region "Directory management"

    ''' <summary>
    ''' Copies Src into Dest recursively. When Src ends in ".hbmp", case-insensitively, it first
    ''' maps each cube data file name to its cube: the D and H files for every MAPS index when
    ''' tenMode is above 0, otherwise the BAR5 file. Copying a mapped file then holds that cube's
    ''' SLK_DDV lock. An exception while building the map, such as a duplicate name, stops the map
    ''' at that point without error.
    ''' </summary>
    Public Function DirectoryCopyDB(oDtb As oDtbType, ByVal Src As String, ByVal Dest As String, ByVal bQuiet As Boolean,
                                    ByVal ClearTargetFolder As Boolean) As Boolean

        Dim MIrec As String
        Dim DirSrvDBFullMapS As New Dictionary(Of String, DDvType)
        Dim DirSrvDBFullSEL As Boolean
        DirSrvDBFullSEL = Src.ToLower().EndsWith(".hbmp".ToLower())
        If DirSrvDBFullSEL Then
            Try
                For DV As Short = 1 To oDtb.DDvNr
                    If oDtb.DDv(DV).tenMode > 0 Then
                        For MP As Short = 0 To oDtb.MAPSnr0
                            DirSrvDBFullMapS.Add(oDtb.DDv(DV).MAPSfilenameD(MP), oDtb.DDv(DV))
                            DirSrvDBFullMapS.Add(oDtb.DDv(DV).MAPSfilenameH(MP), oDtb.DDv(DV))
                        Next
                    Else
                        DirSrvDBFullMapS.Add(oDtb.DDv(DV).BAR5filename, oDtb.DDv(DV))
                    End If
                Next
            Catch ex As Exception
            End Try
        End If

        ' Ensures a trailing separator so entry names can be appended directly.
        If Dest.Substring(Dest.Length - 1, 1) <> IO.Path.DirectorySeparatorChar Then Dest += IO.Path.DirectorySeparatorChar
        If System.IO.Directory.Exists(Dest) Then
            ' When clearing is requested and fails, Exit Function returns the default False
            ' without copying anything.
            If Not ClearTargetFolder OrElse DirectoryClear(Dest, True) Then
                'do nothing
            Else
                Exit Function
            End If
        Else
            System.IO.Directory.CreateDirectory(Dest)
        End If

        Dim files() As String = System.IO.Directory.GetFileSystemEntries(Src)  'questa è la lista completa dei file
        Dim OldFiles() As String = System.IO.Directory.GetFileSystemEntries(Src)

        For Each MIrec In files
            If System.IO.Directory.Exists(MIrec) Then
                ' Each recursive call recomputes the ".hbmp" test from its own path, so the lock
                ' map applies only at the level whose path ends that way. Subfolders are never
                ' cleared first.
                DirectoryCopyDB(oDtb, MIrec, Dest & IO.Path.GetFileName(MIrec), True, False)
            Else
                ' The lookup key is the full entry path returned by GetFileSystemEntries, so only
                ' map keys in that same form match.
                If DirSrvDBFullSEL AndAlso DirSrvDBFullMapS.ContainsKey(MIrec) Then
                    SyncLock DirSrvDBFullMapS(MIrec).SLK_DDV
                        IO.File.Copy(MIrec, Dest & IO.Path.GetFileName(MIrec), True)
                    End SyncLock
                Else
                    IO.File.Copy(MIrec, Dest & IO.Path.GetFileName(MIrec), True)
                End If

            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same traversal as DirectoryCopyDB without the cube locks. Existing files are overwritten,
    ''' and subfolders are copied without clearing.
    ''' </summary>
    Public Function DirectoryCopy(Src As String, Dest As String, bQuiet As Boolean,
                                    ClearTargetFolder As Boolean) As Boolean

        Dim MIrec As String
        If Dest.Substring(Dest.Length - 1, 1) <> IO.Path.DirectorySeparatorChar Then Dest += IO.Path.DirectorySeparatorChar
        If System.IO.Directory.Exists(Dest) Then
            If Not ClearTargetFolder OrElse DirectoryClear(Dest, True) Then
                'do nothing
            Else
                Exit Function
            End If
        Else
            System.IO.Directory.CreateDirectory(Dest)
        End If

        Dim files() As String = System.IO.Directory.GetFileSystemEntries(Src)

        For Each MIrec In files
            If System.IO.Directory.Exists(MIrec) Then
                DirectoryCopy(MIrec, Dest & IO.Path.GetFileName(MIrec), True, False)
            Else
                System.IO.File.Copy(MIrec, Dest & IO.Path.GetFileName(MIrec), True)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Deletes files and, when recursive, empties subfolders but leaves the folders themselves. A
    ''' missing folder returns True. FileKill swallows its own errors, so only a failure while
    ''' listing entries makes the result False.
    ''' </summary>
    Public Function DirectoryClear(ByVal sPath As String, ByVal bRecursive As Boolean) As Boolean
        Dim ok As Boolean = True

        Try
            Dim dInfo As New System.IO.DirectoryInfo(sPath)
            If Not dInfo.Exists Then Return ok

            Dim Fi As System.IO.FileInfo

            For Each Fi In dInfo.GetFiles()
                FileKill(Fi.FullName)
            Next
            If bRecursive Then
                Dim Di As IO.DirectoryInfo

                For Each Di In dInfo.GetDirectories()
                    DirectoryClear(Di.FullName, True)
                Next
            End If
            ok = True
        Catch ex As Exception
            ok = False
        End Try

        DirectoryClear = ok
    End Function
    ''' <summary>
    ''' Adds up file lengths, recursing when asked. Any exception returns 0 for the level where it
    ''' occurs, so a failing subfolder contributes 0 while a failure at the top gives 0 overall.
    ''' </summary>
    Public Function DirectorySize(ByVal sPath As String, ByVal bRecursive As Boolean) As Long
        Dim Length As Long = 0

        Try
            Dim dInfo As New System.IO.DirectoryInfo(sPath)
            If Not dInfo.Exists Then Return 0

            Dim Fi As System.IO.FileInfo

            For Each Fi In dInfo.GetFiles()
                Length += Fi.Length
            Next
            If bRecursive Then
                Dim Di As IO.DirectoryInfo

                For Each Di In dInfo.GetDirectories()
                    Length += DirectorySize(Di.FullName, True)
                Next
            End If
            Return Length
        Catch ex As System.IO.FileNotFoundException
            Return 0
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Folders already created in this process are answered from MkFolderListDone unless Force is
    ''' set. A slave that is not master never creates folders and returns False. A folder is
    ''' recorded only after creation succeeds.
    ''' </summary>
    Public Function MkFolder(ByVal DirName As String, Optional ByVal Force As Boolean = False) As Boolean
        If BEng_DB.MkFolderListDone.Contains(DirName) AndAlso Not Force Then

            Return True
        ElseIf IamSlaveAny AndAlso Not IamMaster Then
            Return False
        End If

        Try
            If Not IO.Directory.Exists(DirName) Then IO.Directory.CreateDirectory(DirName)

            BEng_DB.MkFolderListDone.Add(DirName)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every file and then the folder itself. Directory.Delete without recursion fails on a
    ''' folder that still has subfolders, and that error is swallowed.
    ''' </summary>
    Public Sub RmFolder(ByVal DirName As String)
        If IamSlaveAny AndAlso Not IamMaster Then Exit Sub

        If IO.Directory.Exists(DirName) Then
            Try
                FileKill(DirName, "*.*")
                IO.Directory.Delete(DirName)
            Catch
            End Try
        End If
    End Sub
#End Region

#Region "Load and get database functions"
    ''' <summary>
    ''' Loads the sorted database list and reads the security markers. Any name starting with "~"
    ''' turns on DTBsSecurityActive, and any name other than "~security" is also recorded in
    ''' DTBSecurityActive without its "~"; for example "~Sales" adds "Sales". On a server or slave,
    ''' clustered or preloaded databases are added at once. It then creates the watcher that
    ''' refreshes the list.
    ''' </summary>
    Public Sub DtbListLoad()
        Try
            DtbList = DtbListGet()
            For Each dtb As String In DtbList
                If Trim(dtb).ToLower = "~security" Then
                    DTBsSecurityActive = True
                ElseIf Left(Trim(dtb), 1) = "~" Then
                    DTBSecurityActive.Add(Trim(dtb).Remove(0, 1))
                End If
                If Left(Trim(dtb), 1) = "~" Then
                    DTBsSecurityActive = True
                End If
                If Not LocalEngine OrElse IamSlaveAny Then
                    Dim isClustered As Boolean = False
                    Dim DBcluster As WCF_ServiceObjectTypes.ClusteredDBtype
                    ' Membership in the cluster map is read when this node is master or slave. A
                    ' name in DBToPreload, compared case-insensitively, also counts, but leaves
                    ' DBcluster unset.
                    If IamMaster AndAlso Not IsNothing(SlaveParams.ClusteredDBs) AndAlso SlaveParams.ClusteredDBs.ContainsKey(dtb) Then
                        DBcluster = SlaveParams.ClusteredDBs(dtb)
                        isClustered = True
                    ElseIf IamSlaveAny AndAlso Not IsNothing(SlaveParams.ClusteredDBs) AndAlso SlaveParams.ClusteredDBs.ContainsKey(dtb) Then
                        DBcluster = SlaveParams.ClusteredDBs(dtb)
                        isClustered = True
                    ElseIf Not IsNothing(BoardSharedStructures.ServerSettings.Default.DBToPreload.FirstOrDefault(Function(db) (Not IsNothing(db) And db.Equals(dtb, StringComparison.OrdinalIgnoreCase)))) Then
                        isClustered = True
                    End If
                    If isClustered Then
                        BDB_Add(dtb, True)
                        With DTBs(dtb)
                            .KLSisClustered = True
                            Try
                                If IamSlaveAny AndAlso Not String.IsNullOrEmpty(DBcluster.LocalTemporaryCubes) Then
                                    For nCB As Short = 1 To .DDvNr
                                        ' A cube is marked local-temporary when its upper-cased
                                        ' name occurs anywhere in the upper-cased
                                        ' LocalTemporaryCubes text. For example, cube "Costs" with
                                        ' the text "SALES;COSTS" gives True.
                                        .DDv(nCB).tmpLocalCube = DBcluster.LocalTemporaryCubes.ToUpper().Contains(.DDv(nCB).nam.ToUpper)
                                    Next
                                End If
                            Catch ex As Exception
                            End Try

                            ' On a slave without shared storage, the saved deltas are replayed in
                            ' order: cubes are expanded, then entities, arrays and cubes are
                            ' updated, then the version counters are set.
                            If IamSlaveAny AndAlso Not .KLSsharedStorage AndAlso Not IsNothing(KLS_TmpClusteredDBsHistory) _
                              AndAlso SlaveParams.ClusteredDBs.ContainsKey(dtb) AndAlso KLS_TmpClusteredDBsHistory.ContainsKey(dtb) Then
                                'recover temporary KLMdeltas (in useCache, plus load for Persistent KLMs)
                                KLMsetCubesExpand(DTBs(dtb), KLS_TmpClusteredDBsHistory(dtb).KLMdeltaCubes)
                                KLMupdateCubes(DTBs(dtb), KLS_TmpClusteredDBsHistory(dtb).KLMdeltaEnts, KLS_TmpClusteredDBsHistory(dtb).KLMdeltaJarrs,
                                               KLS_TmpClusteredDBsHistory(dtb).KLMdeltaCubes, True)
                                KLMverSetToDTB(DTBs(dtb), KLS_TmpClusteredDBsHistory(dtb).TodayNR, KLS_TmpClusteredDBsHistory(dtb).DLCounter)

                            End If
                        End With
                    End If
                End If
            Next
            ' The history is released after the loop so it is replayed only during this load.
            If Not IsNothing(KLS_TmpClusteredDBsHistory) Then
                'Release
                KLS_TmpClusteredDBsHistory = Nothing
            End If
            'file changed for db mask received
            m_FileSystemWatcher = New IO.FileSystemWatcher(pathBASE & "\Database", "*.hbmp")
            ' Zeroing the filter first leaves DirectoryName as the only change watched, so the
            ' watcher reports folders whose names match "*.hbmp".
            m_FileSystemWatcher.NotifyFilter = 0
            m_FileSystemWatcher.NotifyFilter = m_FileSystemWatcher.NotifyFilter Or IO.NotifyFilters.DirectoryName
            m_FileSystemWatcher.EnableRaisingEvents = True
        Catch ex As Exception
            ' Any failure, including a missing Database folder for the watcher, is reported as a
            ' load error wrapping the cause.
            Throw New BoardServerException(BoardErrorCodes.SystemLoadDatabasesListError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists subfolders of pathBASE\Database named "*.hbmp" and returns their names without
    ''' extension, sorted. Any failure returns the current BEng_DB.DtbList instead of an empty list.
    ''' </summary>
    Public Function DtbListGet() As List(Of String)
        Dim DtbList As List(Of String)
        Try
            DtbList = New List(Of String)
            Dim hbmp_Dir As New IO.DirectoryInfo(pathBASE & "\Database")
            For Each Fsi As IO.DirectoryInfo In hbmp_Dir.GetDirectories("*.hbmp")
                DtbList.Add(IO.Path.GetFileNameWithoutExtension(Fsi.Name))
            Next

            DtbList.Sort()
            Return DtbList
        Catch ex As Exception
            Return BEng_DB.DtbList
        End Try

    End Function

#End Region

#Region "Engine licences"
    ''' <summary>
    ''' Refuses a profile whose License value is greater than LicenseRequired. Procedures are
    ''' checked only at Medium or High; other calls are checked at any level.
    ''' </summary>
    Public Sub LicenseLevelCheck(oUsr As oUsrType, LicenseRequired As LicenseType,
                                 Optional ThisIsProcedure As Boolean = False)

        'this check has been deprecated for anything but web procedures
        If ThisIsProcedure Then
            ' The comparison uses the enum's numeric values, so the order of LicenseType decides
            ' which profiles count as above LicenseRequired.
            If (DB10params.LicenseLevelCheck = DB10paramsType.LicenseLevelCheckEnum.Medium OrElse
                DB10params.LicenseLevelCheck = DB10paramsType.LicenseLevelCheckEnum.High) AndAlso oUsr.SecProfile.License > LicenseRequired Then

                Throw New BoardSecurityException(BoardErrorCodes.LoginNotAuthorized)
            End If

        ElseIf oUsr.SecProfile.License > LicenseRequired Then

            Throw New BoardSecurityException(BoardErrorCodes.LoginNotAuthorized)
        End If

    End Sub

#End Region

End Module
