' Holds the server's user authentication objects and security profiles in memory and saves and
' loads them through SecureSerializer as .dat files under pathBASE\Users. It converts per-database
' profile records between their stored form (SctDtbProfileType, with access coded in the letter
' case of cube names and selections kept as flat entity/element pairs) and the client form
' BoardDbProfile. It rebuilds the security lookup tables by running layouts on the hidden
' "~Security" database and on each "~<name>" companion database. It then merges the current users,
' profiles, entities and cubes into those databases' entity lists and prefixes any item no longer
' present with "(*) ". The master tables must be loaded before the coordinate loaders run, because
' the merges read their keys.
Imports System.IO
Imports BoardSharedStructures
Imports BoardSharedStructures.Extensions
Imports BoardUtilities
Imports BEng.NetTask

Public Module NetSecurity

  ''' <summary>
  ''' Authentication objects keyed by user name; SECResetProfilesInRAM looks users up by
  ''' oUsr.UserName, and the coordinate loaders merge these keys into the Users entity.
  ''' </summary>
  Public MasterAuthenticationObjects As New GenericSerializableHashtable(Of String, Security.BoardAuthenticationObject)(False)
  ''' <summary>
  ''' Security profiles keyed by profile name; SECResetProfilesInRAM looks them up by an
  ''' authentication object's CommonProfile.
  ''' </summary>
  Public MasterProfiles As New GenericSerializableHashtable(Of String, Security.BoardSecurityProfile)(False)

  Public SecuritySaving As Boolean = False
  ''' <summary>
  ''' Taken for writing while the authentication file is saved and for reading while it is loaded;
  ''' the profiles file is not guarded by it.
  ''' </summary>
  Public UserCommitLock As New System.Threading.ReaderWriterLockSlim

  ''' <summary>
  ''' Logs the enum name of the error code as the message text.
  ''' </summary>
  Public Sub SecurityLogging(ByVal ErrorCode As BoardErrorCodes, ByVal Request As ClientRequest, ByVal UserName As String)
    SecurityLogging(ErrorCode.ToString, Request, UserName)
  End Sub

  Public Sub SecurityLogging(ByVal Message As String, ByVal Request As ClientRequest, ByVal UserName As String)
    ' Any failure while logging is swallowed, so a logging problem never reaches the caller.
    Try
      ' A null machine name or user name is written as an empty field, so every record has the
      ' same number of fields.
      Dim machineName As String = String.Empty
      If Request.MachineName IsNot Nothing Then
        machineName = Request.MachineName
      End If
      Dim userLog As String = String.Empty
      If UserName IsNot Nothing Then
        userLog = UserName
      End If
      ' Each record holds the message, machine, user, a local timestamp formatted to the second
      ' and the literal "1", appended to Dataset\Log\Users\Login.log.
      BoardAsyncLogger.Log(BEng_DB.pathBASE & "\Dataset\Log\Users\Login.log", New String() {Message, machineName, userLog, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), "1"})
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Copies password hashes and profiles from the master tables onto the logged-in users in
  ''' oUsrList.
  ''' </summary>
  Public Sub SECResetProfilesInRAM()

    Dim BoardObject As Security.BoardUser

    For Each oUsr As COMMON_TYPES_NET.oUsrType In oUsrList.Values
      ' The hash is cleared first, so a user who fails the condition below or has no master entry
      ' ends up with an empty hash.
      oUsr.PasswordHash = String.Empty
      ' The hash and profile are refilled only when database security is off or the user is
      ' inactive; active users under security keep the empty hash.
      If BEng_DB.DTBsSecurityActive = False OrElse oUsr.IsActive = False Then
        If MasterAuthenticationObjects.ContainsKey(oUsr.UserName) = True Then
          BoardObject = MasterAuthenticationObjects(oUsr.UserName)
          oUsr.PasswordHash = BoardObject.PasswordHash
          ' SecProfile is replaced only when CommonProfile is non-empty and names a known profile;
          ' otherwise the user keeps the profile already assigned.
          If Not IsNothing(MasterProfiles) AndAlso Not String.IsNullOrEmpty(BoardObject.CommonProfile) AndAlso MasterProfiles.ContainsKey(BoardObject.CommonProfile) = True Then
            oUsr.SecProfile = MasterProfiles(BoardObject.CommonProfile)
          End If
        End If
      End If
    Next
  End Sub


  '''''''''''''''''''''''''''''''''''''
  'SECURITY: User and profile manager
  '''''''''''''''''''''''''''''''''''''

  ''' <summary>
  ''' Update file containing user informations
  ''' </summary>
  Public Sub SECAuthenticationObjectsSave()
    ' The write lock keeps SECAuthenticationObjectsLoad from reading the file while it is being
    ' rewritten; the Finally block releases it on both success and failure.
    Try
      UserCommitLock.EnterWriteLock()
      Dim masterAuthFile As String = pathBASE & "\Users\BoardAuthenticationObjects.dat"
      SecureSerializer.WriteSecureFile(MasterAuthenticationObjects, masterAuthFile)
    Catch ex As Exception
      ' Any failure is rethrown as a BoardServerException with code 1026, keeping the original
      ' exception as its inner exception.
      Throw New BoardServerException(CType(1026, BoardErrorCodes), ex)
    Finally
      UserCommitLock.ExitWriteLock()
    End Try
  End Sub

  ''' <summary>
  ''' Load file containing user informations
  ''' </summary>
  ''' <returns></returns>
  Public Function SECAuthenticationObjectsLoad() As GenericSerializableHashtable(Of String, Security.BoardAuthenticationObject)
    ' The file is read only when the table is missing or empty, so a populated table is returned
    ' as it is and later changes on disk are not reread.
    If IsNothing(MasterAuthenticationObjects) OrElse MasterAuthenticationObjects.Count = 0 Then
      Dim masterAuthFile As String = pathBASE & "\Users\BoardAuthenticationObjects.dat"
      ' The existence test uses the wildcard pattern "BoardAuthenticationObjects.dat*", but the
      ' read below opens the exact file name.
      If FileExists(pathBASE & "\Users\", "BoardAuthenticationObjects.dat*") Then
        Try
          UserCommitLock.EnterReadLock()
          MasterAuthenticationObjects = SecureSerializer.ReadSecureFile(Of GenericSerializableHashtable(Of String, Security.BoardAuthenticationObject))(masterAuthFile)
        Catch ex As Exception
          ' The original exception is not kept; callers see only code 1005.
          Throw New BoardSecurityException(CType(1005, BoardErrorCodes))
        Finally
          UserCommitLock.ExitReadLock()
        End Try
      End If
    End If
    ' Guarantees a non-null result: when there is no file, an empty table is created and returned.
    If IsNothing(MasterAuthenticationObjects) Then
      MasterAuthenticationObjects = New GenericSerializableHashtable(Of String, Security.BoardAuthenticationObject)(False)
    End If
    Return MasterAuthenticationObjects
  End Function

  ''' <summary>
  ''' Update file containing profile informations
  ''' </summary>
  Public Sub SECProfilesSave()
    ' Unlike the authentication save, this takes no lock; a failure is rethrown as a
    ' BoardServerException with code 1027 and the inner exception.
    Try
      Dim masterProfilesFile As String = pathBASE & "\Users\BoardProfiles.dat"
      SecureSerializer.WriteSecureFile(MasterProfiles, masterProfilesFile)
    Catch ex As Exception
      Throw New BoardServerException(CType(1027, BoardErrorCodes), ex)
    End Try
  End Sub

  ''' <summary>
  ''' Load file containing profile informations
  ''' </summary>
  ''' <returns></returns>
  Public Function SECProfilesLoad() As GenericSerializableHashtable(Of String, Security.BoardSecurityProfile)
    ' Uses the same lazy load as SECAuthenticationObjectsLoad, but without the fallback: if
    ' MasterProfiles is Nothing and no file exists, Nothing is returned.
    If IsNothing(MasterProfiles) OrElse MasterProfiles.Count = 0 Then
      Dim masterProfilesFile As String = pathBASE & "\Users\BoardProfiles.dat"
      If FileExists(pathBASE & "\Users\", "BoardProfiles.dat*") Then
        Try
          MasterProfiles = SecureSerializer.ReadSecureFile(Of GenericSerializableHashtable(Of String, Security.BoardSecurityProfile))(masterProfilesFile)
        Catch ex As Exception
          ' Only code 1016 reaches the caller; the underlying exception is not attached.
          Throw New BoardSecurityException(CType(1016, BoardErrorCodes))
        End Try
      End If
    End If
    Return MasterProfiles
  End Function


  '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
  'SECURITY: Database class management for each cube
  '''''''''''''''''''''''''''''''''''''''''''''''''''''''''

  Public Function DTBSecurityLoad(ByVal oDtb As COMMON_TYPES_D.oDtbType) As GenericSerializableHashtable(Of String, Security.BoardDbProfile)

    ' DTBSecurityLoad turns each stored SctDtbProfileType of the database into a BoardDbProfile
    ' keyed by profile name; DTBSecuritySave performs the reverse mapping.
    Dim mydNam As String
    Dim dc As Integer
    Dim dd As Integer
    Dim ocDbProfiles As New GenericSerializableHashtable(Of String, Security.BoardDbProfile)
    Dim ProfilesList As New GenericSerializableHashtable(Of String, SctDtbProfileType)(False)

    'Load Cube Profiles
    ProfilesList = SctDtbProfileDeserialize(oDtb)

    ' If deserialization yields Nothing, an empty table is returned.
    If Not IsNothing(ProfilesList) Then
      For Each profileName As String In ProfilesList.Keys
        Dim UsrDbObject As New Security.BoardDbProfile
        UsrDbObject.DbAccessMode = ProfilesList(profileName).DtbAccessMode
        UsrDbObject.IsProfileManager = ProfilesList(profileName).ProfileManager
        UsrDbObject.CustomSelectionScript = ProfilesList(profileName).SelScript
        UsrDbObject.ProfileName = profileName
        UsrDbObject.CubesProfiles = New GenericSerializableHashtable(Of String, Security.CubeAccessMode)
        UsrDbObject.UserSelection = New List(Of BoardSharedStructures.UserSelection)
        'Load rights informations
        If Not IsNothing(ProfilesList(profileName).Info) Then
          ' Info holds cube names whose letter case carries the access right, the coding written
          ' by DTBSecuritySave. Empty entries are skipped.
          For dc = 0 To UBound(ProfilesList(profileName).Info)
            If ProfilesList(profileName).Info(dc) = String.Empty Then Continue For
            mydNam = UCase(ProfilesList(profileName).Info(dc))
            ' An all-lowercase name means Read and any other means Write; the key is always stored
            ' uppercase. For example, "sales" gives SALES→Read and "Sales" gives SALES→Write.
            If ProfilesList(profileName).Info(dc) = LCase(ProfilesList(profileName).Info(dc)) Then
              UsrDbObject.CubesProfiles.Add(mydNam, Security.CubeAccessMode.Read)
            Else
              UsrDbObject.CubesProfiles.Add(mydNam, Security.CubeAccessMode.Write)
            End If
          Next
        End If

        'Load select informations
        If Not IsNothing(ProfilesList(profileName).Sel) Then
          ' Sel is a flat array of (EntityIdx, ElementIdx) pairs. Each run of consecutive pairs
          ' with the same EntityIdx becomes one Strict UserSelection. dd records the last index an
          ' inner scan has already consumed.
          Dim mye As Integer = 0
          Dim myc As Integer = 0
          dd = -1
          For dc = 0 To UBound(ProfilesList(profileName).Sel)
            ' Starts a new selection only past the consumed range and when the entity changes.
            ' Because mye starts at 0, a leading run with EntityIdx 0 starts no selection.
            If dc > dd AndAlso mye <> ProfilesList(profileName).Sel(dc).EntityIdx Then
              mye = ProfilesList(profileName).Sel(dc).EntityIdx
              Dim UsrSelObject As New BoardSharedStructures.UserSelection(ProfilesList(profileName).Sel(dc).EntityIdx, UserSelectionMode.Strict)
              ' Example: [(5,1),(5,2),(7,3)]. At dc=0 elements 1 and 2 are collected; at myc=2 the
              ' entity changes, so dd=1. dc=1 is skipped, and dc=2 starts entity 7 with element 3.
              ' Non-adjacent repeats such as 5,7,5 produce three selections.
              For myc = dc To UBound(ProfilesList(profileName).Sel)
                If mye = ProfilesList(profileName).Sel(myc).EntityIdx Then
                  Dim SelE As New UserSelectionElement(ProfilesList(profileName).Sel(myc).ElementIdx)
                  UsrSelObject.ElementsList.Add(SelE)
                Else
                  ' If the scan reaches the end of the array, dd is not updated; the remaining
                  ' outer iterations skip because mye still equals their entity.
                  dd = myc - 1
                  Exit For
                End If
              Next
              UsrDbObject.UserSelection.Add(UsrSelObject)
            End If
          Next
        End If
        ocDbProfiles.Add(profileName, UsrDbObject)
      Next
    End If

    Return ocDbProfiles

  End Function

  ''' <summary>
  ''' Converts client profiles back into SctDtbProfileType records and writes them to bm1Sct.dat, or
  ''' deletes that file when an empty table is passed. It returns True only after a successful write
  ''' or delete, followed by a header update. A Nothing table leaves the list empty and is
  ''' serialized as such.
  ''' </summary>
  Public Function DTBSecuritySave(ByVal oDtb As COMMON_TYPES_D.oDtbType, ByVal cliDbProfiles As GenericSerializableHashtable(Of String, Security.BoardDbProfile)) As Boolean

    Dim Ok As Boolean = False
    Dim cleanProfile As Boolean = False

    Dim masterProfilesList As New GenericSerializableHashtable(Of String, SctDtbProfileType)(False)

    If Not IsNothing(cliDbProfiles) Then
      If cliDbProfiles.Keys.Count = 0 Then
        cleanProfile = True
      Else
        Dim myc As Integer
        Dim myd As Integer
        Dim myx As Integer
        For Each profileName As String In cliDbProfiles.Keys
          Dim profile = New SctDtbProfileType
          profile.DtbAccessMode = cliDbProfiles(profileName).DbAccessMode
          profile.ProfileManager = cliDbProfiles(profileName).IsProfileManager
          profile.SelScript = cliDbProfiles(profileName).CustomSelectionScript
          If Not IsNothing(cliDbProfiles(profileName).CubesProfiles) AndAlso cliDbProfiles(profileName).CubesProfiles.Count > 0 Then
            ' Info is sized for every cube, filled only for Read (lowercase name) and Write
            ' (uppercase name), then trimmed. Example: three cubes where one has another mode
            ' gives myc=2; UBound 2 > 1, so Info is shrunk to two entries. With no matches, Info
            ' becomes Nothing.
            profile.Info = New String(cliDbProfiles(profileName).CubesProfiles.Count - 1) {}
            myc = 0
            For Each dNam As String In cliDbProfiles(profileName).CubesProfiles.Keys
              If Not IsNothing(cliDbProfiles(profileName).CubesProfiles(dNam)) Then
                Select Case cliDbProfiles(profileName).CubesProfiles(dNam)
                  Case Security.CubeAccessMode.Read
                    'LCase
                    profile.Info(myc) = LCase(dNam)
                    myc += 1
                  Case Security.CubeAccessMode.Write
                    'UCase
                    profile.Info(myc) = UCase(dNam)
                    myc += 1
                End Select
              End If
            Next
            If myc = 0 Then
              profile.Info = Nothing
            ElseIf UBound(profile.Info) > myc - 1 Then
              ReDim Preserve profile.Info(myc - 1)
            End If
          End If
          If Not IsNothing(cliDbProfiles(profileName).UserSelection) AndAlso cliDbProfiles(profileName).UserSelection.Count > 0 Then
            ' A first pass counts all elements so Sel can be allocated once; selections without
            ' elements add no pairs and are therefore not stored.
            myx = 0
            For myc = 0 To cliDbProfiles(profileName).UserSelection.Count - 1
              myx += cliDbProfiles(profileName).UserSelection(myc).ElementsList.Count
            Next
            If myx > 0 Then
              ReDim profile.Sel(myx - 1)
              myx = 0
              ' Flattens the selections in order. Example: entity 5 with elements a and b, then
              ' entity 7 with c, gives Sel = (5,a),(5,b),(7,c), which DTBSecurityLoad regroups
              ' into two selections.
              For myc = 0 To cliDbProfiles(profileName).UserSelection.Count - 1
                For myd = 0 To cliDbProfiles(profileName).UserSelection(myc).ElementsList.Count - 1
                  ' ReDim leaves the slots empty, so each entry is created before its fields are
                  ' set.
                  If IsNothing(profile.Sel(myx)) Then profile.Sel(myx) = New BEngCpsType_Select
                  profile.Sel(myx).EntityIdx = cliDbProfiles(profileName).UserSelection(myc).EntityIdx
                  profile.Sel(myx).ElementIdx = cliDbProfiles(profileName).UserSelection(myc).ElementsList(myd).ElementIdx
                  myx += 1
                Next
              Next
            End If
          End If
          masterProfilesList.Add(profileName, profile)
        Next
      End If
    End If

    Try
      ' An empty client table clears the security date stamp and deletes the stored profile file.
      If cleanProfile Then
        oDtb.BeXmlHDR.SCTdate = String.Empty
        FileKill(oDtb.pathDbNam & "bm1Sct.dat")
        Ok = True
      Else
        If SctDtbProfileSerialize(oDtb, masterProfilesList) Then
          ' After a successful write, SCTdate holds the hash of the new file.
          oDtb.BeXmlHDR.SCTdate = BoardUtilities.Utils.GetFileHash(oDtb.pathDbNam & "bm1Sct.dat")
          Ok = True
        End If
      End If
      ' The header is reserialized and DtbVerSet(0, True) is called only after the file change
      ' succeeded.
      If Ok Then
        oDtb.BeDDheaderSerialize()
        oDtb.DtbVerSet(0, True)
      End If
    Finally
      ' The Try has no Catch, so an exception still propagates to the caller; the assignment here
      ' only supplies the result on a normal exit.
      DTBSecuritySave = Ok
    End Try

  End Function

  ''' <summary>
  ''' Acts only on streams whose database name starts with "~". "~SECURITY" (any case) rebuilds the
  ''' global tables, and "~X" reloads the coordinates of database X if it is loaded. All errors are
  ''' swallowed.
  ''' </summary>
  Public Sub SecurityReloadCoordinatesEX(ByVal oStm As COMMON_TYPES_NET.oStmType)

    If DTBsSecurityActive = False Then
      Exit Sub
    End If

    If oStm.oDtb.DbNam.StartsWith("~") Then

      Try 'Update cube list only

        If oStm.oDtb.DbNam.ToUpper = "~SECURITY" Then
          SecurityLoadCoordinatesFromSctDTBs()
        Else
          ' Substring(1) removes the leading "~" to get the real database name.
          If DTBs.ContainsKey(oStm.oDtb.DbNam.Substring(1)) Then
            SecurityLoadCoordinatesFromSctDTB(DTBs(oStm.oDtb.DbNam.Substring(1)))
          End If
        End If

      Catch ex As Exception

      End Try

    End If

  End Sub

  ''' <summary>
  ''' Given a real database, this reloads its coordinates only when DTBSecurityActive lists it.
  ''' Given "~SECURITY", it rebuilds the global tables; other "~" names do nothing.
  ''' </summary>
  Public Sub SecurityReloadCoordinates(ByVal oDtb As COMMON_TYPES_D.oDtbType)

    If DTBsSecurityActive = False Then
      Exit Sub
    End If

    If oDtb.DbNam.ToUpper = "~SECURITY" Then
      'Reload Security
      SecurityLoadCoordinatesFromSctDTBs()
    Else
      If Not oDtb.DbNam.StartsWith("~") AndAlso DTBSecurityActive.Contains(oDtb.DbNam) Then
        SecurityLoadCoordinatesFromSctDTB(oDtb)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Full rebuild: the global tables first, then every non-"~" loaded database listed in
  ''' DTBSecurityActive, then FreeInactiveUsers.
  ''' </summary>
  Public Sub SecurityReloadCoordinates()

    If DTBsSecurityActive = False Then
      Exit Sub
    End If

    Try
      SecurityLoadCoordinatesFromSctDTBs()

      For Each dbName As String In DTBs.Keys
        ' The single-line If uses Continue For for skipped names and the Else branch for loading.
        If dbName.StartsWith("~") OrElse Not DTBSecurityActive.Contains(dbName) Then Continue For Else SecurityLoadCoordinatesFromSctDTB(DTBs(dbName))
      Next

      Try
        ' A failure in FreeInactiveUsers is ignored on its own; a failure in the loaders above
        ' skips this call.
        FreeInactiveUsers(True)
      Catch ex As Exception
      End Try

    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Builds SctUsrEntsDic and SctUsrCubesDic for a real database from its "~&lt;name&gt;"
  ''' companion. It loads the companion if needed, finds its Users, Cubes and Entities definitions,
  ''' runs two layouts and reads their grids. It then merges current users, entities and cubes into
  ''' the companion and flags vanished items with "(*) ".
  ''' </summary>
  Public Sub SecurityLoadCoordinatesFromSctDTB(ByVal oDtbTrue As COMMON_TYPES_D.oDtbType)

    ' Companion databases are themselves sources and are never processed.
    If oDtbTrue.DbNam.StartsWith("~") Then Exit Sub

    Dim UName As String = String.Empty
    Dim oDtb As COMMON_TYPES_D.oDtbType
    Dim isLoaded As Boolean
    Dim oStm As COMMON_TYPES_NET.oStmType

    ' These are cleared up front, so any early exit or failure leaves no per-user entity or cube
    ' data from an earlier run.
    oDtbTrue.SctUsrEntsDic = Nothing
    oDtbTrue.SctUsrCubesDic = Nothing

    ' With no databases listed, the method returns with both maps left Nothing.
    If IsNothing(DtbList) OrElse DtbList.Count = 0 Then Exit Sub

    Dim dUsr As Short = 0
    Dim dEnt As Short = 0
    Dim dCube As Short = 0
    Dim c_de As Short
    Dim dc As Short
    Dim x As Short
    Dim h As Integer
    Dim k As Integer
    Dim SelScriptValue As String

    Try

      ' The companion is found by prefixing "~" to the real database name.
      UName = "~" & oDtbTrue.DbNam
      isLoaded = DTBs.ContainsKey(UName)

      oStm = New COMMON_TYPES_NET.oStmType
      oStm.oUsr = New COMMON_TYPES_NET.oUsrType

      Try

        'Preload complete dtb
        If isLoaded Then
          oDtb = DTBs(UName)
        Else
          oDtb = New COMMON_TYPES_D.oDtbType
          oStm.oDtb = oDtb
          oStm.SessionDTB = New TYPES_DB.clsSessionDTB
          oStm.SessionDTB.oSct.Profile = PITAGORA()
          ' BDB_Load fills the new oDtb; on success it is registered in DTBs. On failure the
          ' method exits, and the Finally block still runs.
          If BDB_Load(oStm, UName, False, "", False) Then
            DTBs.Add(UName, oDtb)
          Else
            Exit Sub
          End If
          ' Setting isLoaded here keeps the Finally block from unloading the companion, so once
          ' loaded it stays in DTBs for later calls.
          isLoaded = True 'register in RAM
        End If
        oStm.oDtb = oDtb

        'Looking for structure definitions
        For dc = 11 To oDtb.DDeNr
          If oDtb.DDe(dc).est.ToUpper = "USERS" Then
            dUsr = dc
          End If
          If oDtb.DDe(dc).est.ToUpper = "CUBES" Then
            dCube = dc
          End If
          If oDtb.DDe(dc).est.ToUpper = "ENTITIES" Then
            dEnt = dc
          End If
        Next

        ' All three definitions are required. An early exit leaves both maps Nothing and skips the
        ' merges and the version update.
        If dUsr = 0 OrElse dEnt = 0 OrElse dCube = 0 Then Exit Sub

        ' Opens a fresh session with all selections reset and pushed before any layout runs, in
        ' the same order as SecurityLoadCoordinatesFromSctDTBs.
        oStm.SessionDTB = New TYPES_DB.clsSessionDTB
        oStm.SessionDTB.oSct.Profile = PITAGORA()
        oStm.SessionDTB.oScr.Initialize()
        BDB_SessionOpenENT(oStm)
        ReDim oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.TreeNr)
        SelResetAll(oStm, True)
        SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
        oStm.SessionDTB.oSel.SelEnt = Nothing

        'MAIN CASE-----------------------------------------------------------------------------------------------------------------
        If oDtb.DDe(dUsr).ItemNr > 0 AndAlso oDtb.DDe(dEnt).ItemNr > 0 AndAlso oDtb.DDe(dCube).ItemNr > 0 Then

          'CREATE OBJECT
          oStm.oLay = GetMyLayout(oStm, 2400)

          'SECURITY 2.5 Users selection
          Dim oENTSelDD As TYPES_DB.DDvType = Nothing
          ' Picks the first cube whose trimmed est is "ENTITY MEMBERS" (any case).
          For x = 1 To oStm.oDtb.DDvNr
            If Trim(oStm.oDtb.DDv(x).est).ToUpper = "ENTITY MEMBERS" Then
              oENTSelDD = oStm.oDtb.DDv(x)
              Exit For
            End If
          Next
          ' The cube must exist and have exactly two dimensions, one Users and one Entities, in
          ' either order. Otherwise the method exits with the maps Nothing and no merges done.
          If IsNothing(oENTSelDD) Then Exit Sub
          If oENTSelDD.Dims.nrd <> 2 Then Exit Sub
          If Not (oENTSelDD.Dims.DDe(1) = dUsr Or oENTSelDD.Dims.DDe(2) = dUsr) Then Exit Sub
          If Not (oENTSelDD.Dims.DDe(1) = dEnt Or oENTSelDD.Dims.DDe(2) = dEnt) Then Exit Sub

          With oStm.oLay

            ' The layout has one block on that cube, with users down the rows (group 1) and
            ' entities across the columns (group 2).
            .BlockNr = 1
            ReDim .Block(1)
            .Block(1).Initialize()
            With .Block(1)
              .factor = 1
              .tipo = 1 '0 valori 1 somme 2 punto medio
              .pyear = 0
              .BlockFunction = 0
              .FiscalYear = 0
              .nam = oENTSelDD.nam
              .DDv = oENTSelDD.iDDv
              .UseIt = 1
              .RowTot = False
              .tot = 0
            End With

            .EntsNr = 2

            ReDim .Ents(32)

            .Ents(1).DDe = dUsr
            .Ents(1).idx = oDtb.DDe(dUsr).idx
            .Ents(1).Grp = 1

            .Ents(2).DDe = dEnt
            .Ents(2).idx = oDtb.DDe(dEnt).idx
            .Ents(2).Grp = 2

            .EntsDwnNr = 1
            .EntsAcrNr = 1
            .RowDisplay(1) = 1 ' 1 = Download 2 = Accross

            .DwnTot = 0
            .RowsShowAll = True
            .ColsShowAll = True

          End With

          oStm.SessionDTB.oScr.Initialize()
          NSetEntsG3(oStm)
          ' The layout runs here; the grid is then read from ValuesRN, ValuesCN, ValuesN,
          ' SpreadRatStr and ValuesCOL.
          Lancio(oStm, "none", 0, False, False, Nothing, True, False, False, False, False)

          ' Keyed by row label and matched case-insensitively.
          oDtbTrue.SctUsrEntsDic = New Dictionary(Of String, List(Of TypedPairFast(Of String, String)))(StringComparer.InvariantCultureIgnoreCase)

          ' Rows and columns are read from index 2 up to count minus 1. Each user gets one (column
          ' edes, cell text) pair per entity column, with "" where the cell is Nothing; for
          ' example U1 → [("Region","North"),("Product","")].
          For h = 2 To oStm.oLay.ValuesRN - 1
            oDtbTrue.SctUsrEntsDic(oStm.oLay.SpreadRatStr(h)) = New List(Of TypedPairFast(Of String, String))

            For k = 2 To oStm.oLay.ValuesCN - 1
              SelScriptValue = String.Empty
              If Not IsNothing(oStm.oLay.ValuesN(h, k)) Then
                SelScriptValue = oStm.oLay.ValuesN(h, k)
              End If
              oDtbTrue.SctUsrEntsDic(oStm.oLay.SpreadRatStr(h)).Add(New TypedPairFast(Of String, String)(oStm.oLay.ValuesCOL(k).edes, SelScriptValue))
            Next

          Next
          '-----------------------------------------------------------------------------------------------------------------

          'Assigned cubes to users
          oStm.oLay = GetMyLayout(oStm, 2400)

          'SECURITY 2.0 Cubes can see
          Dim oDD_CubesRO As TYPES_DB.DDvType = Nothing
          ' Looks up the "CUBES READONLY" and "CUBES EXCLUDE" cubes by trimmed est in any case; if
          ' a name repeats, the last match wins.
          Dim oDD_CubesEX As TYPES_DB.DDvType = Nothing
          For x = 1 To oStm.oDtb.DDvNr
            If Trim(oStm.oDtb.DDv(x).est).ToUpper = "CUBES READONLY" Then
              oDD_CubesRO = oStm.oDtb.DDv(x)
            End If
            If Trim(oStm.oDtb.DDv(x).est).ToUpper = "CUBES EXCLUDE" Then
              oDD_CubesEX = oStm.oDtb.DDv(x)
            End If
          Next
          ' Both cubes are required. Exiting here leaves SctUsrEntsDic built but SctUsrCubesDic
          ' Nothing, and the merges are skipped.
          If IsNothing(oDD_CubesRO) Then Exit Sub
          If IsNothing(oDD_CubesEX) Then Exit Sub

          ' Only the read-only cube's dimensions are checked: two dimensions, covering Users and
          ' Cubes.
          If oDD_CubesRO.Dims.nrd <> 2 Then Exit Sub
          If Not (oDD_CubesRO.Dims.DDe(1) = dUsr Or oDD_CubesRO.Dims.DDe(2) = dUsr) Then Exit Sub
          If Not (oDD_CubesRO.Dims.DDe(1) = dCube Or oDD_CubesRO.Dims.DDe(2) = dCube) Then Exit Sub

          With oStm.oLay

            ' Block 1 is the exclude cube and block 2 the read-only cube; the result loop below
            ' relies on this order through c_de.
            .BlockNr = 2
            ReDim .Block(2)
            .Block(1).Initialize()
            .Block(2).Initialize()

            With .Block(1)
              .factor = 1
              .tipo = 1 '0 valori 1 somme 2 punto medio
              .pyear = 0
              .BlockFunction = 0
              .FiscalYear = 0
              .nam = oDD_CubesEX.nam
              .DDv = oDD_CubesEX.iDDv
              .UseIt = 1
              .RowTot = False
              .tot = 0
            End With

            With .Block(2)
              .factor = 1
              .tipo = 1 '0 valori 1 somme 2 punto medio
              .pyear = 0
              .BlockFunction = 0
              .FiscalYear = 0
              .nam = oDD_CubesRO.nam
              .DDv = oDD_CubesRO.iDDv
              .UseIt = 1
              .RowTot = False
              .tot = 0
            End With

            .EntsNr = 2

            ReDim .Ents(32)

            .Ents(1).DDe = dUsr
            .Ents(1).idx = oDtb.DDe(dUsr).idx
            .Ents(1).Grp = 1

            .Ents(2).DDe = dCube
            .Ents(2).idx = oDtb.DDe(dCube).idx
            .Ents(2).Grp = 2

            .EntsDwnNr = 1
            .EntsAcrNr = 1
            .RowDisplay(1) = 3

            .DwnTot = 0
            .RowsShowAll = True
            .ColsShowAll = True

          End With

          oStm.SessionDTB.oScr.Initialize()
          NSetEntsG3(oStm)
          Lancio(oStm, "none", 0, False, False, Nothing, True, False, False, False, False)

          Dim cubesValue As String

          ' Each user maps to one string built from the first four characters of column
          ' descriptions; users with no non-zero cell map to "".
          oDtbTrue.SctUsrCubesDic = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)

          For h = 2 To oStm.oLay.ValuesRN - 1

            cubesValue = String.Empty
            For c_de = 1 To 2
              For k = oStm.oLay.Block(c_de).Bini + 1 To oStm.oLay.Block(c_de).Bend
                ' A non-zero exclude cell appends the prefix unchanged. A non-zero read-only cell
                ' appends it in lowercase unless the string already contains that exact prefix.
                ' Example: exclude on SALES01, read-only on SALES01 and STOCK gives "SALEstoc".
                If Not IsNothing(oStm.oLay.ValuesN(h, k)) AndAlso Val(oStm.oLay.ValuesN(h, k)) <> 0 Then
                  If c_de = 1 Then
                    cubesValue &= Microsoft.VisualBasic.Left(oStm.oLay.ValuesCOL(k).edes, 4)
                  Else
                    If Not cubesValue.Contains(Microsoft.VisualBasic.Left(oStm.oLay.ValuesCOL(k).edes, 4)) Then cubesValue &= Microsoft.VisualBasic.Left(oStm.oLay.ValuesCOL(k).edes, 4).ToLower
                  End If
                End If
              Next
            Next

            oDtbTrue.SctUsrCubesDic(oStm.oLay.SpreadRatStr(h)) = cubesValue
          Next


        End If
        '-----------------------------------------------------------------------------------------------------------------

        Dim oENT As clsENT
        Dim UsrList As List(Of String)
        Dim currentUserCodeList As HashSet(Of String)
        Dim s As String

        ' From here the companion's entity lists are brought in line with the current users,
        ' entities and cubes.
        If dUsr > 0 Then
          oENT = oDtb.ENT(dUsr)
          UsrList = New List(Of String)
          For Each s In MasterAuthenticationObjects.Keys
            UsrList.Add(s)
          Next
          ' Adds every authentication object user name to the Users entity.
          oENT.BCodMergeList(oStm, UsrList, True)

          'Renamed
          currentUserCodeList = New HashSet(Of String)(UsrList, StringComparer.OrdinalIgnoreCase) 'Exist on MasterAuthenticationObject
          For k = 1 To oENT.XCDR.lstDES_Count
            s = oENT.XCDR.lstDES_Get(k)
            If s.StartsWith("(*) ") = False AndAlso currentUserCodeList.Contains(s) = False Then
              ' The rename happens only when the seek finds the description; it uses the index the
              ' seek returned.
              oENT.BDesSeekIdx(oStm, s, 0)
              If Not oStm.SessionDTB.oEnt(dUsr).NoMatch Then
                'Renamed status
                oENT.BRenameDes(oStm, oStm.SessionDTB.oEnt(dUsr).Sidx, s, "(*) " & s)
              End If
            End If
          Next

          'ReSave
          Security_DD_ResetE1(oStm, oENT, True)
          '-----------------------------------------------------------------------------------------------------------------

        End If

        If dEnt > 0 Then
          ' Entities are merged as (nam, est) pairs taken from the real database's definitions
          ' from index 11. Stale detection compares each description with est ignoring case.
          oENT = oDtb.ENT(dEnt)
          Dim mergeEntList As List(Of TypedPairFast(Of String, String)) = New List(Of TypedPairFast(Of String, String))

          ' The list is built from oDtbTrue, the real database, not from the companion.
          For dc = 11 To oDtbTrue.DDeNr
            mergeEntList.Add(New TypedPairFast(Of String, String)(oDtbTrue.DDe(dc).nam, oDtbTrue.DDe(dc).est))
          Next

          oENT.BCodMergeList(oStm, mergeEntList, True, True, False)

          'Renamed
          For k = 1 To oENT.XCDR.lstDES_Count
            s = oENT.XCDR.lstDES_Get(k)
            If s.StartsWith("(*) ") = False Then
              Dim inListFlag As Boolean = False
              For Each pair As TypedPairFast(Of String, String) In mergeEntList
                If pair.Second.ToLower = s.ToLower Then
                  inListFlag = True
                End If
              Next
              If inListFlag = False Then
                oENT.BDesSeekIdx(oStm, s, 0)
                If Not oStm.SessionDTB.oEnt(dEnt).NoMatch Then
                  'Renamed status
                  oENT.BRenameDes(oStm, oStm.SessionDTB.oEnt(dEnt).Sidx, s, "(*) " & s)
                End If
              End If
            End If
          Next

          'ReSave
          Security_DD_ResetE1(oStm, oENT, True)
          '-----------------------------------------------------------------------------------------------------------------

        End If

        If dCube > 0 Then
          ' Cubes are merged as (nam, est) pairs from the real database's DDv list; a pair is
          ' skipped when the list already contains an equal one.
          oENT = oDtb.ENT(dCube)
          Dim mergeCubeList As List(Of TypedPairFast(Of String, String)) = New List(Of TypedPairFast(Of String, String))
          Dim currentValue As TypedPairFast(Of String, String)

          For dc = 1 To oDtbTrue.DDvNr
            currentValue = New TypedPairFast(Of String, String)(oDtbTrue.DDv(dc).nam, oDtbTrue.DDv(dc).est)
            If Not mergeCubeList.Contains(currentValue) Then mergeCubeList.Add(currentValue)
          Next

          oENT.BCodMergeList(oStm, mergeCubeList, True, True, False)

          'Renamed
          For k = 1 To oENT.XCDR.lstDES_Count
            s = oENT.XCDR.lstDES_Get(k)
            If s.StartsWith("(*) ") = False Then
              Dim inListFlag As Boolean = False
              For Each pair As TypedPairFast(Of String, String) In mergeCubeList
                If pair.Second.ToLower = s.ToLower Then
                  inListFlag = True
                End If
              Next
              If inListFlag = False Then
                oENT.BDesSeekIdx(oStm, s, 0)
                If Not oStm.SessionDTB.oEnt(dCube).NoMatch Then
                  'Renamed status
                  oENT.BRenameDes(oStm, oStm.SessionDTB.oEnt(dCube).Sidx, s, "(*) " & s)
                End If
              End If
            End If
          Next

          'ReSave
          Security_DD_ResetE1(oStm, oENT, True)

        End If

        ' Calls DtbVerSet(0, True) on the companion after all three merges.
        oStm.oDtb.DtbVerSet(0, True)

      Catch ex As Exception
        ' On failure the per-user entity and cube maps are dropped rather than left half built.
        oDtbTrue.SctUsrEntsDic = Nothing
        ' Also cleared by the existing reset above, so a failure part way leaves no partial map.
        oDtbTrue.SctUsrCubesDic = Nothing
      Finally
        ' Unloads only when the companion was never registered, which here happens only if
        ' BDB_Load failed.
        If Not isLoaded Then
          NetDatabase.DTBUnload(UName, True)
          oDtb = Nothing
        End If
        oStm = Nothing
      End Try

    Catch ex As Exception
      ' The outer handler clears only SctUsrEntsDic.
      oDtbTrue.SctUsrEntsDic = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Rebuilds the global per-user tables (profile, language, disabled flag and folder profile ids)
  ''' from the "~Security" database. It then merges current users, profiles, folder profiles and, on
  ''' first use, languages into that database.
  ''' </summary>
  Public Sub SecurityLoadCoordinatesFromSctDTBs()

    Dim UName As String = String.Empty
    Dim oDtb As COMMON_TYPES_D.oDtbType
    Dim isLoaded As Boolean
    Dim oStm As COMMON_TYPES_NET.oStmType

    ' All four tables are cleared up front, so any early exit or failure leaves them Nothing.
    DTBsSecurity = Nothing
    DTBsLanguage = Nothing
    DTBsDisabled = Nothing
    DTBsFolderProfiles = Nothing

    If IsNothing(DtbList) OrElse DtbList.Count = 0 Then Exit Sub

    Try

      UName = "~Security"
      ' Unlike the per-database loader, isLoaded is not set after loading, so a "~Security" opened
      ' here is unloaded again in the Finally block.
      isLoaded = DTBs.ContainsKey(UName)

      oStm = New COMMON_TYPES_NET.oStmType
      oStm.oUsr = New COMMON_TYPES_NET.oUsrType

      Try

        'Preload complete dtb
        If isLoaded Then
          oDtb = DTBs(UName)
        Else
          oDtb = New COMMON_TYPES_D.oDtbType
          oStm.oDtb = oDtb
          oStm.SessionDTB = New TYPES_DB.clsSessionDTB
          oStm.SessionDTB.oSct.Profile = PITAGORA()
          If BDB_Load(oStm, UName, False, "", False) Then
            DTBs.Add(UName, oDtb)
          Else
            Exit Sub
          End If
        End If
        oStm.oDtb = oDtb

        'Looking for structure definitions
        Dim entityUsersDefIdx As Short = 0
        Dim entityProfileDefIdx As Short = 0
        Dim entityLanguageDefIdx As Short = 0
        Dim folderProfileAssignedIdx As Short = 0 'Optional
        ' Finds the Users, Profiles and Languages definitions from index 11, case-insensitively;
        ' all three are required.
        For c_de As Short = 11 To oDtb.DDeNr
          If oDtb.DDe(c_de).est.ToUpper = "USERS" Then
            entityUsersDefIdx = c_de
          End If
          If oDtb.DDe(c_de).est.ToUpper = "PROFILES" Then
            entityProfileDefIdx = c_de
          End If
          If oDtb.DDe(c_de).est.ToUpper = "LANGUAGES" Then
            entityLanguageDefIdx = c_de
          End If
        Next

        If entityUsersDefIdx = 0 OrElse entityProfileDefIdx = 0 OrElse entityLanguageDefIdx = 0 Then Exit Sub 'Structure aligned

        '-----------------------------------------------------------------------------------------------------------------
        'Try to configure folder profile on crash
        Dim assignedFoldersProfiles As New Dictionary(Of String, Guid)
        ' Maps each folder profile's uppercased name to its Id. Two profiles whose names differ
        ' only in case make Add throw, which reaches the Catch with all four tables Nothing.
        For Each profile As Security.FolderProfile In Security.FolderProfileManager.Load.Values
          assignedFoldersProfiles.Add(profile.Name.ToUpper, profile.Id)
        Next
        For c_de As Short = 11 To oDtb.DDeNr
          If oDtb.DDe(c_de).est.ToUpper = "FOLDER PROFILE LIST" Then
            folderProfileAssignedIdx = c_de
          End If
        Next

        ' When the database has no "Folder Profile List" entity, this creates it in a new "Main
        ' Group", then defines a boolean Users × Folder Profile List cube in RAM named "Assigned
        ' Folders Profiles".
        If folderProfileAssignedIdx = 0 Then

          ' mainGroup is typed Object, so the Items.Add call below is late-bound.
          Dim mainGroup As Object = New BoardSharedStructures.DBManagement.DB_Group("Main Group")
          Dim allEntities As New BoardUtilities.GenericSerializableHashtable(Of CoreEntity, BoardUtilities.DBActionEnum)
          Dim groupsList As List(Of BoardSharedStructures.DBManagement.DB_Group) = New List(Of BoardSharedStructures.DBManagement.DB_Group)
          groupsList.Add(mainGroup)

          Dim currentEntity As CoreEntity = New CoreEntity
          currentEntity.Description = "Folder Profile List"
          currentEntity.CodeWidth = 0
          currentEntity.DescWidth = 0
          currentEntity.AllowUserView = True
          currentEntity.SortBy = BoardUtilities.SortByEnum.DefinitionASC
          currentEntity.MaxItemNumber = 100000
          currentEntity.Display = BoardUtilities.DisplayEnum.Both

          allEntities.Add(currentEntity, DBActionEnum.NoAction)
          mainGroup.Items.Add(currentEntity.Idx)

          Dim cRequest As ClientRequest = ClientRequest.CreateRequest(String.Empty)
          cRequest.FullMethodName = "~Security Initialization"
          cRequest.CacheVersion = String.Empty
          cRequest.DbName = "~Security"

          ' Security is off on this thread only while the definition call runs, so other requests
          ' keep their checks. Errors from the call are ignored; the rescan below decides whether
          ' to go on.
          SecurityOffOnThisThread = True
          Try
            ' Exceptions are swallowed so the flag below is always restored.
            Net_Database.DTB_EntitiesDefinitionSet(cRequest, groupsList, allEntities, oDtb.BeXmlHDR.EntCutOff, False)
          Catch ex As Exception
          End Try
          SecurityOffOnThisThread = False

          ' Rescans the definitions to see whether the call added the entity; if it is still
          ' missing, the method exits.
          For c_de As Short = 11 To oDtb.DDeNr
            If oDtb.DDe(c_de).est.ToUpper = "FOLDER PROFILE LIST" Then
              folderProfileAssignedIdx = c_de
            End If
          Next
          If folderProfileAssignedIdx = 0 Then Exit Sub

          'Create cubes
          Dim userHasProfileCube As Cube = New Cube
          userHasProfileCube.Idx = -1
          userHasProfileCube.Name = String.Empty
          userHasProfileCube.Extended = "Assigned Folders Profiles"
          userHasProfileCube.BigDataMode = 0
          userHasProfileCube.DataType = DataTypeEnum.BinaryBoolean

          Dim userHasProfile_Groups As New List(Of DBManagement.DB_Group)

          cRequest = ClientRequest.CreateRequest(String.Empty)
          cRequest.CacheVersion = String.Empty
          cRequest.DbName = "~Security"
          cRequest.FullMethodName = "~Security Initialization"

          ' The cube's dimensions are Users then Folder Profile List, both non-sparse.
          Dim dimensions As List(Of Dimension) = New List(Of Dimension)
          Dim useerEntityDim As Dimension = New Dimension
          useerEntityDim.IsSparse = False
          useerEntityDim.EntityIdx = oStm.oDtb.DDe(entityUsersDefIdx).idx
          dimensions.Add(useerEntityDim)
          Dim profileEntityDim As Dimension = New Dimension
          profileEntityDim.IsSparse = False
          profileEntityDim.EntityIdx = oStm.oDtb.DDe(folderProfileAssignedIdx).idx
          dimensions.Add(profileEntityDim)

          Dim newCubeVersion As CubeVersion = New CubeVersion
          newCubeVersion.Dimensions = dimensions
          newCubeVersion.InRAM = True
          newCubeVersion.VersionNumber = 1
          newCubeVersion.ProtocolIdx = 0
          userHasProfileCube.Version.Add(newCubeVersion)

          SecurityOffOnThisThread = True
          Try
            ' A failed cube definition is ignored; the later lookup of "ASSIGNED FOLDERS PROFILES"
            ' treats that cube as optional.
            Net_Database.DTB_CubeDefine(cRequest, userHasProfileCube, BoardSharedStructures.CubeVersionsCreationMode.FullCreation, userHasProfile_Groups, False, False)
          Catch ex As Exception
          End Try
          SecurityOffOnThisThread = False

        End If

        ' Opens a fresh session with all selections reset before the layout runs.
        oStm.SessionDTB = New TYPES_DB.clsSessionDTB
        oStm.SessionDTB.oSct.Profile = PITAGORA()
        oStm.SessionDTB.oScr.Initialize()
        BDB_SessionOpenENT(oStm)
        ReDim oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.TreeNr)
        SelResetAll(oStm, True)
        SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
        oStm.SessionDTB.oSel.SelEnt = Nothing

        '-----------------------------------------------------------------------------------------------------------------
        'MAIN CASE
        If oDtb.DDe(entityUsersDefIdx).ItemNr > 0 AndAlso oDtb.DDe(entityProfileDefIdx).ItemNr > 0 AndAlso oDtb.DDe(entityLanguageDefIdx).ItemNr > 0 Then

          'CREATE OBJECT
          oStm.oLay = GetMyLayout(oStm, 2400)

          'Find definitions needed by the engine
          Dim oENTUserDDv As TYPES_DB.DDvType = Nothing
          ' Looks up the cubes by trimmed est in any case, with the last match winning. "USERS
          ' PROFILE" and "USERS LANGUAGE" are required; "USERS DISABLED" and "ASSIGNED FOLDERS
          ' PROFILES" are optional.
          Dim oENTLanguagesDDv As TYPES_DB.DDvType = Nothing
          Dim oENTDisabledDDv As TYPES_DB.DDvType = Nothing
          Dim oENTFolderProfileAssignedDDv As TYPES_DB.DDvType = Nothing 'Optional
          For x As Short = 1 To oStm.oDtb.DDvNr
            If Trim(oStm.oDtb.DDv(x).est).ToUpper = "USERS PROFILE" Then
              oENTUserDDv = oStm.oDtb.DDv(x)
            End If
            If Trim(oStm.oDtb.DDv(x).est).ToUpper = "USERS LANGUAGE" Then
              oENTLanguagesDDv = oStm.oDtb.DDv(x)
            End If
            If Trim(oStm.oDtb.DDv(x).est).ToUpper = "USERS DISABLED" Then
              oENTDisabledDDv = oStm.oDtb.DDv(x)
            End If
            If Trim(oStm.oDtb.DDv(x).est).ToUpper = "ASSIGNED FOLDERS PROFILES" Then
              oENTFolderProfileAssignedDDv = oStm.oDtb.DDv(x)
            End If
          Next

          ' Exiting here leaves the four tables Nothing and skips every merge below.
          If IsNothing(oENTUserDDv) OrElse IsNothing(oENTLanguagesDDv) Then Exit Sub  'Definitions aligned

          ' Only the profile cube's shape is checked: one dimension, Users. The language cube is
          ' not checked.
          If oENTUserDDv.Dims.nrd <> 1 Then Exit Sub 'Structure aligned
          If Not (oENTUserDDv.Dims.DDe(1) = entityUsersDefIdx) Then Exit Sub 'Structure aligned

          With oStm.oLay

            ' Block order fixes the meaning of blockIdx in the result loop: 1 profile, 2
            ' language, 3 disabled, 4 folder profiles, or 3 folder profiles where the disabled
            ' cube is absent. The folder profile block spreads the folder profile list across
            ' columns.
            .BlockNr = 4
            ReDim .Block(4)
            .Block(1).Initialize()
            .Block(2).Initialize()
            .Block(3).Initialize()
            .Block(4).Initialize()

            With .Block(1)
              .hdn = "Profile"
              .factor = 1
              .tipo = 1 '0 valori 1 somme 2 punto medio
              .pyear = 0
              .BlockFunction = 0
              .FiscalYear = 0
              .nam = oENTUserDDv.nam
              .DDv = oENTUserDDv.iDDv
              .UseIt = 1
              .RowTot = False
              .tot = 0
            End With

            With .Block(2)
              .hdn = "Language"
              .factor = 1
              .tipo = 1 '0 valori 1 somme 2 punto medio
              .pyear = 0
              .BlockFunction = 0
              .FiscalYear = 0
              .nam = oENTLanguagesDDv.nam
              .DDv = oENTLanguagesDDv.iDDv
              .UseIt = 1
              .RowTot = False
              .tot = 0
            End With

            With .Block(3)
              .hdn = "Disabled"
              .factor = 1
              .tipo = 1 '0 valori 1 somme 2 punto medio
              .pyear = 0
              .BlockFunction = 0
              .FiscalYear = 0
              If Not IsNothing(oENTDisabledDDv) Then
                .nam = oENTDisabledDDv.nam
                .DDv = oENTDisabledDDv.iDDv
                .UseIt = 1
              End If
              .RowTot = False
              .tot = 0
            End With

            With .Block(4)
              .hdn = "Assigned Folders Profiles"
              .factor = 1
              .tipo = 1 '0 valori 1 somme 2 punto medio
              .pyear = 0
              .BlockFunction = 0
              .FiscalYear = 0
              If Not IsNothing(oENTFolderProfileAssignedDDv) Then
                .nam = oENTFolderProfileAssignedDDv.nam
                .DDv = oENTFolderProfileAssignedDDv.iDDv
                .UseIt = 1
              End If
              ' Spreads the folder profile list across columns so each profile gets its own column
              ' in this block.
              .AcrDDe = folderProfileAssignedIdx
              .RowTot = False
              .tot = 0
            End With

            ' The disabled and folder profile cubes are optional: an absent one leaves its block
            ' out, and the folder profile block then moves up to block 3.
            If IsNothing(oENTFolderProfileAssignedDDv) Then .BlockNr = 3
            ' Traces: disabled absent and folder present gives Block(3)=folder with BlockNr 3;
            ' folder absent and disabled present gives BlockNr 3 with block 3 disabled; both
            ' absent gives BlockNr 2.
            If IsNothing(oENTDisabledDDv) Then
              .Block(3) = .Block(4)
              .BlockNr -= 1S
            End If


            ' Only users run down the rows; nothing runs across except the folder block's own
            ' AcrDDe.
            .EntsNr = 1

            ReDim .Ents(32)

            .Ents(1).DDe = entityUsersDefIdx
            .Ents(1).idx = oDtb.DDe(entityUsersDefIdx).idx
            .Ents(1).Grp = 1 'Order by


            .EntsDwnNr = 1
            .EntsAcrNr = 0
            .DwnTot = 0
            .RowsShowAll = True

          End With

          oStm.SessionDTB.oScr.Initialize()
          NSetEntsG3(oStm)

          Lancio(oStm, "none", 0, False, False, Nothing, True, False, False, False, False)

          ' The tables are recreated only after the layout has run, so they stay Nothing when the
          ' main case is skipped, for example while the Languages entity is still empty.
          DTBsSecurity = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
          DTBsLanguage = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
          DTBsDisabled = New Dictionary(Of String, Boolean)(StringComparer.InvariantCultureIgnoreCase)
          DTBsFolderProfiles = New Dictionary(Of String, List(Of Guid))(StringComparer.InvariantCultureIgnoreCase)
          Dim profileName As String

          For rowNum As Integer = 2 To oStm.oLay.ValuesRN - 1
            For blockIdx As Short = 1 To oStm.oLay.BlockNr
              For colIdx = oStm.oLay.Block(blockIdx).Bini + 1 To oStm.oLay.Block(blockIdx).Bend
                If Not IsNothing(oStm.oLay.ValuesN(rowNum, colIdx)) Then
                  Dim blockKind As Short = blockIdx
                  ' Maps a block position back to its kind: when the disabled cube is absent,
                  ' positions from 3 on shift up by one, so the folder block at position 3 is read
                  ' as kind 4.
                  If blockIdx >= 3 AndAlso IsNothing(oENTDisabledDDv) Then blockKind += 1S
                  Select Case blockKind
                    Case 1
                      If String.IsNullOrEmpty(oStm.oLay.ValuesN(rowNum, colIdx).ToString) = False Then
                        ' Profile: the last non-empty cell on the row wins.
                        DTBsSecurity(oStm.oLay.SpreadRatStr(rowNum)) = oStm.oLay.ValuesN(rowNum, colIdx).ToString
                      End If
                    Case 2
                      If String.IsNullOrEmpty(oStm.oLay.ValuesN(rowNum, colIdx).ToString) = False Then
                        ' Language keeps the first three characters, right-trimmed; for example
                        ' "EN English" gives "EN".
                        DTBsLanguage(oStm.oLay.SpreadRatStr(rowNum)) = Microsoft.VisualBasic.RTrim(Microsoft.VisualBasic.Left(oStm.oLay.ValuesN(rowNum, colIdx).ToString, 3))
                      End If
                    Case 3
                      ' Only True is ever stored, so enabled users are missing from DTBsDisabled
                      ' rather than mapped to False.
                      If Val(oStm.oLay.ValuesN(rowNum, colIdx)) <> 0 Then
                        DTBsDisabled(oStm.oLay.SpreadRatStr(rowNum)) = True
                      End If
                    Case 4
                      If Val(oStm.oLay.ValuesN(rowNum, colIdx)) <> 0 Then
                        Console.WriteLine(oStm.oLay.ValuesCOL(colIdx))
                        ' Column descriptions are uppercased to match the keys of
                        ' assignedFoldersProfiles.
                        profileName = oStm.oLay.ValuesCOL(colIdx).edes.ToUpper
                        ' Any non-zero folder cell creates the user's list, even when the column
                        ' names no known profile, so a list can be empty.
                        If DTBsFolderProfiles.ContainsKey(oStm.oLay.SpreadRatStr(rowNum)) = False Then DTBsFolderProfiles.Add(oStm.oLay.SpreadRatStr(rowNum), New List(Of Guid))
                        If assignedFoldersProfiles.ContainsKey(profileName) Then
                          DTBsFolderProfiles(oStm.oLay.SpreadRatStr(rowNum)).Add(assignedFoldersProfiles(profileName))
                        End If
                      End If
                  End Select
                End If
              Next
            Next
          Next

        End If
        '-----------------------------------------------------------------------------------------------------------------

        If entityUsersDefIdx > 0 Then
          ' Merges the authentication user names into the Users entity and flags vanished users
          ' with "(*) ", as in the per-database loader.
          Dim UsrList As List(Of String) = New List(Of String)
          Dim oENT As clsENT
          Dim s As String

          oENT = oDtb.ENT(entityUsersDefIdx)
          For Each s In MasterAuthenticationObjects.Keys
            UsrList.Add(s)
          Next
          oENT.BCodMergeList(oStm, UsrList, True)

          'Renamed
          Dim currentUserCodeList As HashSet(Of String) = New HashSet(Of String)(UsrList, StringComparer.OrdinalIgnoreCase)

          For k = 1 To oENT.XCDR.lstDES_Count
            s = oENT.XCDR.lstDES_Get(k)
            If s.StartsWith("(*) ") = False AndAlso Not currentUserCodeList.Contains(s) Then
              oENT.BDesSeekIdx(oStm, s, 0)
              If Not oStm.SessionDTB.oEnt(entityUsersDefIdx).NoMatch Then
                'Renamed status
                oENT.BRenameDes(oStm, oStm.SessionDTB.oEnt(entityUsersDefIdx).Sidx, s, "(*) " & s)
              End If
            End If
          Next

          Security_DD_ResetE1(oStm, oENT, True)
        End If

        If entityProfileDefIdx > 0 Then
          ' Merges MasterProfiles keys into the Profiles entity; a description not in that list
          ' (ignoring case) is prefixed with "(*) ".
          Dim ProfList As List(Of String) = New List(Of String)
          Dim oENT As clsENT
          Dim s As String

          oENT = oDtb.ENT(entityProfileDefIdx)
          For Each s In MasterProfiles.Keys
            ProfList.Add(s)
          Next
          oENT.BCodMergeList(oStm, ProfList, True)


          'Renamed
          For k = 1 To oENT.XCDR.lstDES_Count

            s = oENT.XCDR.lstDES_Get(k)
            If s.StartsWith("(*) ") = False Then
              Dim inListFlag As Boolean = False
              For Each value As String In ProfList
                If value.ToLower = s.ToLower Then
                  inListFlag = True
                End If
              Next
              If inListFlag = False Then
                oENT.BDesSeekIdx(oStm, s, 0)
                If Not oStm.SessionDTB.oEnt(entityProfileDefIdx).NoMatch Then
                  'Renamed status
                  oENT.BRenameDes(oStm, oStm.SessionDTB.oEnt(entityProfileDefIdx).Sidx, s, "(*) " & s)
                End If
              End If
            End If

          Next

          Security_DD_ResetE1(oStm, oENT, True)
        End If


        If folderProfileAssignedIdx > 0 Then
          ' Merges the uppercased folder profile names into the Folder Profile List entity and
          ' flags names that no longer exist.
          Dim ProfList As List(Of String) = New List(Of String)
          Dim oENT As clsENT
          Dim s As String

          oENT = oDtb.ENT(folderProfileAssignedIdx)
          For Each s In assignedFoldersProfiles.Keys
            ProfList.Add(s)
          Next
          oENT.BCodMergeList(oStm, ProfList, True)


          'Renamed
          For k = 1 To oENT.XCDR.lstDES_Count

            s = oENT.XCDR.lstDES_Get(k)
            If s.StartsWith("(*) ") = False Then
              Dim inListFlag As Boolean = False
              For Each value As String In ProfList
                If value.ToLower = s.ToLower Then
                  inListFlag = True
                End If
              Next
              If inListFlag = False Then
                oENT.BDesSeekIdx(oStm, s, 0)
                If Not oStm.SessionDTB.oEnt(folderProfileAssignedIdx).NoMatch Then
                  'Renamed status
                  oENT.BRenameDes(oStm, oStm.SessionDTB.oEnt(folderProfileAssignedIdx).Sidx, s, "(*) " & s)
                End If
              End If
            End If

          Next

          Security_DD_ResetE1(oStm, oENT, True)
        End If

        If entityLanguageDefIdx > 0 Then
          ' Languages are seeded only while the entity is empty. That first run skips the main
          ' case, so the tables stay Nothing until a later rebuild.
          If oDtb.DDe(entityLanguageDefIdx).ItemNr = 0 Then
            'Added supported culture
            Dim lngFolder = New Security.BoardSecurityProfile
            Dim oEnt As clsENT = oDtb.ENT(entityLanguageDefIdx)
            Dim LngList As List(Of TypedPairFast(Of String, String)) = New List(Of TypedPairFast(Of String, String))
            ' For each specific culture, the two-letter code is assigned to CapsuleLanguage and
            ' the resulting CapsuleLanguageCulture supplies the pair (two-letter name, English
            ' name). Duplicate pairs are not added, and a culture that throws is skipped.
            For Each cult As System.Globalization.CultureInfo In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.SpecificCultures)
              Try
                lngFolder.CapsuleLanguage = cult.TwoLetterISOLanguageName
                Dim pair = New TypedPairFast(Of String, String)(lngFolder.CapsuleLanguageCulture.TwoLetterISOLanguageName, lngFolder.CapsuleLanguageCulture.EnglishName)
                If LngList.Contains(pair) = False Then
                  LngList.Add(pair)
                End If
              Catch ex As Exception
              End Try
            Next
            ' Languages are merged but never flagged with "(*) ", and no Security_DD_ResetE1 save
            ' follows.
            oEnt.BCodMergeList(oStm, LngList, True, True, False)
          End If
        End If

        ' Calls DtbVerSet(0, True) on "~Security" after the merges.
        oStm.oDtb.DtbVerSet(0, True)

      Catch ex As Exception
        DTBsSecurity = Nothing
        DTBsLanguage = Nothing
        DTBsDisabled = Nothing
        DTBsFolderProfiles = Nothing
      Finally
        ' Unloads "~Security" only if this call loaded it.
        If Not isLoaded Then
          NetDatabase.DTBUnload(UName, True)
          oDtb = Nothing
        End If
        oStm = Nothing
      End Try

    Catch ex As Exception
      ' Catches failures outside the inner block, such as creating the stream objects, and leaves
      ' all four tables Nothing.
      DTBsSecurity = Nothing
      DTBsLanguage = Nothing
      DTBsDisabled = Nothing
      DTBsFolderProfiles = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Saves one entity of the database under the data dictionary lock. It optionally reorders the
  ''' entity first, then writes the entity file, then removes the pending-change entry keyed by the
  ''' negated entity index.
  ''' </summary>
  Private Sub Security_DD_ResetE1(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal oENT As clsENT, ByVal ResetOrderBy As Boolean)

    ' Serializes with any other code that locks SLK_DataDictionary, so the reorder, save and
    ' pending-change removal happen together.
    SyncLock oStm.oDtb.SLK_DataDictionary

      If ResetOrderBy Then oENT.BOrderBy()
      oENT.FileEntSave(Nothing)
      oStm.oDtb.PendingChangesRemove(-oENT.eIdx)

    End SyncLock

  End Sub

End Module
