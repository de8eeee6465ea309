' Works out database-level and per-user security for a session. The profile table is loaded from a
' per-database file, and a legacy XML copy is converted to the secure format on first read.
' SecurityCheckMain runs once per database and records a pass level on the database object.
' SecurityCheckUser then builds the session's allowed cubes, element ranges and coordinate script
' from the user's profile. SecurityCoordinates resolves that script into more ranges. The SctSel
' routines turn the collected ranges into the session's selection sets, optionally cached per user
' under the user's selection lock.
#Region "Imports"

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports BEng.BEng_DB
Imports BoardUtilities

#End Region

''' <summary>
''' Shared helpers for the security profile file, the fixed profile-name mapping and the session
''' pass state stored in oSct.
''' </summary>
Public Module BEng_Security

#Region "Database Security Profile"

    ''' <summary>
    ''' Builds the security file path from pathBASE and the database name rather than from the
    ''' database object. Because of On Error Resume Next, a failing file check returns the
    ''' function's default of False instead of throwing.
    ''' </summary>
    Public Function DtbHasSecurityFile(HereDbNam As String) As Boolean
        On Error Resume Next
        Return Z_Users.FileExists(pathBASE & "\Database\" & HereDbNam & ".hbmp\" & "bm1Sct.dat")
    End Function

    Public Function SctDtbProfileSerialize(oDtb As COMMON_TYPES_D.oDtbType, HereDtbProfiles As GenericSerializableHashtable(Of String, SctDtbProfileType)) As Boolean
        ' pathDbNam is joined without a separator, so it must already end with one; the
        ' deserializer and SecurityCheckMain build the same path the same way.
        Dim WholeSctPath As String = oDtb.pathDbNam & "bm1Sct.dat"
        Try
            SecureSerializer.WriteSecureFile(HereDtbProfiles, WholeSctPath)
        Catch ex As Exception
            ' Any write failure is rethrown as a server exception carrying the serialize error
            ' code, so the True return is only reached when the write succeeded.
            Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.DatabaseSecurityProfileSerializeError, ex)
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Returns the profile table keyed by profile name, or Nothing when no .dat file matches. A
    ''' legacy bm1Sct.xml, if present, is converted first, so the .dat read below finds the freshly
    ''' written file.
    ''' </summary>
    Public Function SctDtbProfileDeserialize(oDtb As COMMON_TYPES_D.oDtbType) As GenericSerializableHashtable(Of String, SctDtbProfileType)
        Dim WholeSctPathOLD As String = oDtb.pathDbNam & "bm1Sct.xml"
        Dim WholeSctPathNEW As String = oDtb.pathDbNam & "bm1Sct.dat"
        Dim DbNamPath As String = oDtb.pathDbNam
        Dim FilePattern As String = "bm1Sct.dat*"
        Dim SctDtbProfilesOld As GenericSerializableHashtable(Of String, SctDtbProfileType)
        If FileExists(WholeSctPathOLD) Then
            ' old way
            Dim ReaderXML As New XmlSerializer(GetType(GenericSerializableHashtable(Of String, SctDtbProfileType)))
            Using streamXML As New FileStream(WholeSctPathOLD, FileMode.Open)
                ' DTD processing is prohibited and no resolver is set, so a DOCTYPE in the legacy
                ' file makes the read fail instead of being processed.
                Dim readerSettings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
                Using xmlRdr As XmlReader = XmlReader.Create(streamXML, readerSettings)
                    SctDtbProfilesOld = CType(ReaderXML.Deserialize(xmlRdr), GenericSerializableHashtable(Of String, SctDtbProfileType))
                End Using
            End Using
            ' save file in new format
            Try
                ' The new file is written before its hash is stored in the header SCTdate and the
                ' header is saved. SecurityCheckMain later compares a caller-supplied SCTdate with
                ' this same hash.
                SecureSerializer.WriteSecureFile(SctDtbProfilesOld, WholeSctPathNEW)
                oDtb.BeXmlHDR.SCTdate = Utils.GetFileHash(oDtb.pathDbNam & "bm1Sct.dat")
                oDtb.BeDDheaderSerialize()
            Catch ex As Exception
                ' Conversion failures surface as their own error code, and the legacy file is
                ' deleted only after the new file and header were written without error.
                Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.DatabaseSecurityProfileConversionError, ex)
            End Try
            ' remove old file
            FileKill(WholeSctPathOLD)
        End If
        ' New way
        If FileExists(DbNamPath, FilePattern) Then
            Try
                ' The existence test uses the wildcard pattern bm1Sct.dat*, but the read always
                ' targets the exact bm1Sct.dat path.
                Return SecureSerializer.ReadSecureFile(Of GenericSerializableHashtable(Of String, SctDtbProfileType))(WholeSctPathNEW)
            Catch ex As Exception
                Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.DatabaseSecurityProfileDeserializeError, ex)
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' True only when the process runs as a transporter and the database name contains "IMAGE" in
    ''' any letter case. SecurityCheckUser then forces the special full-access profile name.
    ''' </summary>
    Public Function IsTransporterDbImage(DbNam As String) As Boolean
        If Not IsTransporter Then Return False
        If Not DbNam.ToUpper.Contains("IMAGE") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Decodes a fixed constant on every call. The result is the profile name that callers compare
    ''' against to grant or clear full access.
    ''' </summary>
    Public Function PITAGORA() As String
        Dim PITA As String
        PITA = PW_Decrypt("${~}-X}$_$")
        Return PITA
    End Function

    ''' <summary>
    ''' Maps each character found in the symbol alphabet to the character at the same position in
    ''' the letter alphabet; other characters pass through unchanged. InStr returns the first match,
    ''' so a character listed twice maps by its first position. When that position is beyond the
    ''' other alphabet's length, Mid$ yields an empty string and the character is dropped.
    ''' </summary>
    Public Function PW_Decrypt(ByRef wPW As String) As String
        Dim i As Short
        Dim wStr As String = ""
        For i = 1 To Len(wPW)
            If InStr("~!@#$%r^&*u()z_-+={[}]|\:;'<,>.?/t£vwƒaghibcdklmnopq‚sefjh‘’""˜", Mid$(wPW, i, 1)) > 0 Then
                wStr = wStr & Mid$("ABCDEFGHIJHKLMNOPQRSTUVWZabcdefghijhklmnopqrstuvwz_+-=*", InStr("~!@#$%r^&*u()z_-+={[}]|\:;'<,>.?/t£vwƒaghibcdklmnopq‚sefjh‘’""˜", Mid$(wPW, i, 1)), 1)
            Else
                wStr = wStr & Mid$(wPW, i, 1)
            End If
        Next i
        PW_Decrypt = wStr
    End Function

    ''' <summary>
    ''' Reverse of PW_Decrypt: letters and the listed symbols map by position into the symbol
    ''' alphabet. Because wPW is ByRef, the trim on the next line also changes the caller's
    ''' variable.
    ''' </summary>
    Public Function PW_Crypt(ByRef wPW As String) As String
        Dim i As Short
        Dim wStr As String = ""
        wPW = Trim$(wPW)
        For i = 1 To Len(wPW)
            If InStr("ABCDEFGHIJHKLMNOPQRSTUVWZabcdefghijhklmnopqrstuvwz_+-=*", Mid$(wPW, i, 1)) > 0 Then
                wStr = wStr & Mid$("~!@#$%r^&*u()z_-+={[}]|\:;'<,>.?/t£vwƒaghibcdklmnopq‚sefjh‘’""˜", InStr("ABCDEFGHIJHKLMNOPQRSTUVWZabcdefghijhklmnopqrstuvwz_+-=*", Mid$(wPW, i, 1)), 1)
            Else
                wStr = wStr & Mid$(wPW, i, 1)
            End If
        Next i
        PW_Crypt = wStr
    End Function

    ''' <summary>
    ''' Chooses the session profile name. The local machine always gets the special name. Otherwise
    ''' the user's per-database entry is used, falling back to the user's default profile. The
    ''' special name is then stored as an empty string.
    ''' </summary>
    Public Sub SetUsrDtbProfile(oStm As COMMON_TYPES_NET.oStmType)
        oStm.SessionDTB.oSct.Profile = String.Empty
        Dim theProfileName As String
        If COMMON_GEN.IsMyComputer Then
            theProfileName = PITAGORA()
        Else
            If oStm.oUsr.SecProfile.DatabaseProfiles.ContainsKey(oStm.oDtb.DbNam) Then
                theProfileName = oStm.oUsr.SecProfile.DatabaseProfiles(oStm.oDtb.DbNam)
            Else
                theProfileName = oStm.oUsr.SecProfile.DatabaseDefaultProfile
            End If
        End If
        ' The special name ends up empty here, so SecurityCheckUser, which calls this only when
        ' Profile is empty, will leave PassOn at -1 for that case.
        If theProfileName = PITAGORA() Then
            theProfileName = String.Empty
        End If
        oStm.SessionDTB.oSct.Profile = theProfileName
    End Sub

    ''' <summary>
    ''' Loads the database profile table and sets oSct.PassOn: 0 when there is no name or no
    ''' security file, 2 after a successful load, -1 on any failure. The Finally block copies that
    ''' value to oDtb.SctPassOn, which SecurityCheckUser reads.
    ''' </summary>
    Public Sub SecurityCheckMain(ByVal oDtb As COMMON_TYPES_D.oDtbType, ByRef oSct As oSctType, Optional HereSCTdate As String = "")
        ' Profile is set to the special name before anything can fail, so even the early exits
        ' leave it in place.
        oSct.Profile = PITAGORA()
        Try
            oSct.PassOn = 0
            oSct.PassRangeOn = False
            oSct.PassInfos = ""
            oSct.PassDbLevel = 2
            oSct.PassRangeSel = Nothing
            ' Exit Sub inside Try still runs Finally, so SctPassOn becomes 0 for an unnamed
            ' database.
            If Trim$(oDtb.DbNam) = "" Then Exit Sub
            Dim WholeSctPath As String = oDtb.pathDbNam & "bm1Sct.dat"
            If Not FileExists(WholeSctPath) Then WholeSctPath = oDtb.pathDbNam & "bm1Sct.xml"
            ' When a caller passes an expected SCTdate but no file exists, the mismatch exception
            ' is caught below and yields PassOn -1 rather than 0.
            If Not FileExists(WholeSctPath) Then
                If Not String.IsNullOrEmpty(HereSCTdate) Then
                    Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.DatabaseSecurityProfilesDateMismatch)
                Else
                    Exit Sub
                End If
            End If
            ' The path is reset to .dat because SctDtbProfileDeserialize converts a legacy .xml to
            ' .dat before the hash is taken.
            WholeSctPath = oDtb.pathDbNam & "bm1Sct.dat"
            oDtb.SctDtbProfiles = SctDtbProfileDeserialize(oDtb)
            ' The hash check runs only when an expected value is given and RowsLimit is not
            ' 717171. For example, a stored hash that differs from the current file hash throws,
            ' and the Catch turns that into PassOn -1.
            If Not String.IsNullOrEmpty(HereSCTdate) And RowsLimit <> 717171 _
                    AndAlso HereSCTdate <> Utils.GetFileHash(WholeSctPath) Then
                Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.DatabaseSecurityProfilesDateMismatch)
            End If
            oSct.PassOn = 2
        Catch ex As Exception
            Err.Clear()
            ' All failures, including deserialize and conversion exceptions, are swallowed here
            ' and recorded only as PassOn -1.
            oSct.PassOn = -1
        Finally
            oDtb.SctPassOn = oSct.PassOn
        End Try
    End Sub

    ''' <summary>
    ''' Builds the session's security state from the database pass level, the user's profile and
    ''' user-specific overrides. PassOn ends as 0 (no database security), -1 (no usable profile), 1
    ''' (profile found) or 2 (full access or profile manager). On Error Resume Next lets a failing
    ''' lookup skip ahead, so later steps must tolerate missing data.
    ''' </summary>
    Public Sub SecurityCheckUser(ByVal oStm As COMMON_TYPES_NET.oStmType, Optional HereSCTdate As String = "")
        ' Here we develop per-session database security 
        On Error Resume Next
        Dim theUserName As String = String.Empty
        ' theUserName is only filled when the database has per-user entity rules. It stays empty
        ' otherwise, and then the cube and entity dictionaries below are looked up with an empty
        ' key.
        If Not IsNothing(oStm.oDtb.SctUsrEntsDic) Then
            If BEng_DB.DTBsLanguage.ContainsKey(oStm.oUsr.UserName) Then
                theUserName = oStm.oUsr.UserName
            Else
                theUserName = CStr(oStm.oUsr.UserNameWithoutDomain)
            End If
        End If
        If Not IsNothing(BEng_DB.DTBsLanguage) Then
            If BEng_DB.DTBsLanguage.ContainsKey(theUserName) Then
                If Not String.IsNullOrEmpty(BEng_DB.DTBsLanguage(theUserName)) Then
                    oStm.oUsr.LanguageElements = BEng_DB.DTBsLanguage(theUserName)
                End If
            End If
        End If
        ' A database without a security file (SctPassOn 0) gives every session unrestricted
        ' defaults and skips profile handling.
        If oStm.oDtb.SctPassOn = 0 Then
            oStm.SessionDTB.oSct.PassOn = 0
            oStm.SessionDTB.oSct.PassRangeOn = False
            oStm.SessionDTB.oSct.PassInfos = ""
            oStm.SessionDTB.oSct.PassDbLevel = 2
            oStm.SessionDTB.oSct.PassRangeSel = Nothing
            Exit Sub
        End If
        ' The profile name is computed once per session; a name already set by an earlier call is
        ' kept.
        If String.IsNullOrEmpty(oStm.SessionDTB.oSct.Profile) Then SetUsrDtbProfile(oStm)
        Dim i As Integer
        Dim WholeScp As String
        Dim profile As New SctDtbProfileType
        oStm.SessionDTB.oSct.PassOn = 0
        oStm.SessionDTB.oSct.PassRangeOn = False
        oStm.SessionDTB.oSct.PassInfos = ""
        oStm.SessionDTB.oSct.PassDbLevel = 2
        oStm.SessionDTB.oSct.PassRangeSel = Nothing
        If Trim$(oStm.oDtb.DbNam) = "" Then Exit Sub
        If IsTransporterDbImage(oStm.oDtb.DbNam) Then oStm.SessionDTB.oSct.Profile = PITAGORA()
        ' From here on, any early exit leaves PassOn at -1, so an empty or unknown profile ends up
        ' with no access level.
        oStm.SessionDTB.oSct.PassOn = -1
        If oStm.SessionDTB.oSct.Profile = String.Empty Then Exit Sub
        ' The comparison upper-cases and trims the session profile, so only a special name written
        ' in that case form matches and gets full access (PassOn 2).
        If Trim(UCase(oStm.SessionDTB.oSct.Profile)) = PITAGORA() Then
            oStm.SessionDTB.oSct.PassDbLevel = 2
            oStm.SessionDTB.oSct.PassRangeOn = False
            oStm.SessionDTB.oSct.PassInfos = ""
            oStm.SessionDTB.oSct.PassOn = 2
            Exit Sub
        End If
        '   Select Profile           
        Err.Clear()
        ' Err.Clear before and the Err.Number test after mean that a failed lookup, for instance a
        ' missing profile table under Resume Next, exits with PassOn still -1 instead of
        ' continuing with an empty profile.
        If oStm.oDtb.SctDtbProfiles.ContainsKey(oStm.SessionDTB.oSct.Profile) Then
            profile = oStm.oDtb.SctDtbProfiles(oStm.SessionDTB.oSct.Profile)
        Else
            Exit Sub
        End If
        If Err.Number <> 0 Then Exit Sub
        '   Store Profile identifier           
        oStm.SessionDTB.oSct.PassOn = 1
        '   Store Profile Role
        oStm.SessionDTB.oSct.PassDbLevel = profile.DtbAccessMode
        '   Database Administrator
        If profile.ProfileManager = True Then
            '       Profile Manager           
            oStm.SessionDTB.oSct.PassOn = 2
        End If
        '   Store Profile Allowed Cubes
        Dim SctCubeForUser As String = String.Empty
        ' A non-empty per-user cube string replaces the profile's Info list entirely; the two are
        ' never combined.
        If Not IsNothing(oStm.oDtb.SctUsrCubesDic) AndAlso oStm.oDtb.SctUsrCubesDic.ContainsKey(theUserName) _
            AndAlso Not String.IsNullOrEmpty(oStm.oDtb.SctUsrCubesDic(theUserName)) Then
            SctCubeForUser = oStm.oDtb.SctUsrCubesDic(theUserName)
        End If
        If Not String.IsNullOrEmpty(SctCubeForUser) Then
            oStm.SessionDTB.oSct.PassInfos = SctCubeForUser
        Else
            ' Info entries are concatenated in array order with no separator, and Nothing entries
            ' are skipped.
            If Not IsNothing(profile.Info) AndAlso profile.Info.Count > 0 Then
                For i = 0 To UBound(profile.Info)
                    If Not IsNothing(profile.Info(i)) Then oStm.SessionDTB.oSct.PassInfos &= profile.Info(i)
                Next i
            End If
        End If

        '   Store Profile Select Range
        Dim PassRangeSelectionList As New List(Of TypedPairFast(Of Integer, Integer))
        If Not IsNothing(profile.Sel) AndAlso profile.Sel.Count > 0 Then
            ' This sizes PassRangeSel from the profile alone. The array is resized again below to
            ' the combined count of profile and per-user pairs.
            ReDim Preserve oStm.SessionDTB.oSct.PassRangeSel(UBound(profile.Sel))
            For i = 0 To UBound(profile.Sel)
                PassRangeSelectionList.Add(New TypedPairFast(Of Integer, Integer)(profile.Sel(i).EntityIdx, profile.Sel(i).ElementIdx))
            Next i
        End If
        '   Assign individual user range selection [if any]           
        If Not IsNothing(oStm.oUsr.SecPassRangeSelUser) AndAlso oStm.oUsr.SecPassRangeSelUser.ContainsKey(oStm.oDtb.DbNam) AndAlso oStm.oUsr.SecPassRangeSelUser(oStm.oDtb.DbNam).Count > 0 Then
            ' Per-user range selections for this database are appended after the profile's, as one
            ' entity/element pair per listed element.
            For Each cSelGrp In oStm.oUsr.SecPassRangeSelUser(oStm.oDtb.DbNam)
                For Each cSelEle In cSelGrp.ElementsList
                    PassRangeSelectionList.Add(New TypedPairFast(Of Integer, Integer)(cSelGrp.EntityIdx, cSelEle.ElementIdx))
                Next
            Next
        End If

        If Not IsNothing(PassRangeSelectionList) AndAlso PassRangeSelectionList.Count > 0 Then
            ReDim Preserve oStm.SessionDTB.oSct.PassRangeSel(PassRangeSelectionList.Count - 1)
            oStm.SessionDTB.oSct.PassRangeOn = True
            Dim i2 As Integer = 0
            For Each pair In PassRangeSelectionList
                ' ReDim Preserve keeps existing objects, so a slot is only allocated when empty
                ' and reused entries are overwritten in place.
                If IsNothing(oStm.SessionDTB.oSct.PassRangeSel(i2)) Then oStm.SessionDTB.oSct.PassRangeSel(i2) = New BEngCpsType_Select
                oStm.SessionDTB.oSct.PassRangeSel(i2).EntityIdx = pair.First
                oStm.SessionDTB.oSct.PassRangeSel(i2).ElementIdx = pair.Second
                i2 += 1
            Next
        End If

        ' Coordinates are cleared so that a session without a select script leaves
        ' SecurityCoordinates nothing to resolve.
        oStm.SessionDTB.oSct.Coordinates = Nothing
        '   Merge Db Profile selections..
        Dim wsDb As String = String.Empty
        If Not IsNothing(oStm.oDtb.SctUsrEntsDic) AndAlso oStm.oDtb.SctUsrEntsDic.ContainsKey(theUserName) Then
            For Each ent In oStm.oDtb.SctUsrEntsDic(theUserName)
                If Not String.IsNullOrEmpty(ent.Second) Then
                    ' Each per-user entity rule with a value becomes one script line. For example,
                    ' the pairs (Region, North) and (Year, empty) produce only "Select
                    ' Region=North" plus CRLF.
                    wsDb &= "Select " & ent.First & "=" & ent.Second & vbCrLf
                End If
            Next
        End If
        ' A non-empty per-user script replaces the profile's SelScript for this call only; profile
        ' is a copy taken from the table.
        If Not String.IsNullOrEmpty(wsDb) Then profile.SelScript = wsDb

        '   Store Profile Coordinate Selection
        If Not IsNothing(profile.SelScript) _
                AndAlso InStr(LCase(profile.SelScript), "select ") > 0 Then
            'Service Function-01 (Only here to solve an historical "CRLF vs VBLF" issue)
            WholeScp = Trim(profile.SelScript)
            ' Every CRLF, LF and CR becomes "|" and then every "|" becomes CRLF. So "A\nB\r\nC"
            ' becomes "A\r\nB\r\nC", and any literal "|" in the script also becomes a line break.
            If InStr(WholeScp, vbCrLf.ToString) <> 0 Then WholeScp = Replace(WholeScp, vbCrLf.ToString, "|")
            If InStr(WholeScp, vbLf.ToString) <> 0 Then WholeScp = Replace(WholeScp, vbLf.ToString, "|")
            If InStr(WholeScp, vbCr.ToString) <> 0 Then WholeScp = Replace(WholeScp, vbCr.ToString, "|")
            If InStr(WholeScp, "|") <> 0 Then WholeScp = Replace(WholeScp, "|", vbCrLf.ToString)
            WholeScp = Trim$(WholeScp)
            If Not String.IsNullOrEmpty(WholeScp) Then
                ' Trim$ removes only spaces, so a trailing CRLF survives normalization. One is
                ' appended only when missing, and the parser always sees the script ending with
                ' CRLF.
                If Right$(WholeScp, 2) <> vbCrLf Then WholeScp &= vbCrLf
                ParseCommandsZeroBase(oStm.SessionDTB.oSct.Coordinates, WholeScp, False, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resolves each "select " line of the session Coordinates through DDSearch and appends the
    ''' resulting entity/element pairs to PassRangeSel. It returns False if any query fails or an
    ''' exception occurs. ErrMessage keeps only the first failing query or message, because it is
    ''' set only while still empty.
    ''' </summary>
    Public Function SecurityCoordinates(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef ErrMessage As String) As Boolean
        Dim Y As Integer
        Dim Yr As Integer
        Dim RangeNr As Integer
        Dim QueryCoo As String
        Dim pEnt As Integer
        Dim ColoNr As Integer
        Dim oCel As oCelType
        Dim SelOpen As Boolean
        SecurityCoordinates = True
        Try
            If Trim$(oStm.oDtb.DbNam) = "" Then Exit Function

            '   Shortcut for user level security (when available)
            If DB10params.UserSecurityCache AndAlso oStm.oUsr.SecPassRangeOn AndAlso Not IsNothing(oStm.oUsr.SecPassRangeSel) AndAlso oStm.oUsr.SecPassRangeSel.Count > 0 Then
                ' With the user cache enabled, a range list already resolved for this user is
                ' reused as-is, and no coordinate line is searched.
                oStm.SessionDTB.oSct.PassRangeOn = True
                oStm.SessionDTB.oSct.PassRangeSel = oStm.oUsr.SecPassRangeSel
                Exit Function
            End If

            '   Database-level security check..
            If Not IsNothing(oStm.SessionDTB.oSct.Coordinates) Then
                ' Having coordinates at all lifts a session from PassOn 0 to 1; higher levels are
                ' left unchanged.
                If oStm.SessionDTB.oSct.PassOn = 0 Then oStm.SessionDTB.oSct.PassOn = 1
                For Y = 0 To UBound(oStm.SessionDTB.oSct.Coordinates)
                    ' The prefix check is case-insensitive. Mid$ from position 8 takes the text
                    ' after the seven characters of "select ".
                    If Left$(LCase(oStm.SessionDTB.oSct.Coordinates(Y)), 7) = "select " Then
                        '   Get Query String           
                        QueryCoo = Trim$(Mid$(oStm.SessionDTB.oSct.Coordinates(Y), 8))
                        '   Is D.Macro?           
                        If InStr(QueryCoo, "@") > 0 Then QueryCoo = ParseTitle(oStm, QueryCoo, False, False)
                        '   Get Ent/Ele number from Query           
                        pEnt = 0
                        ColoNr = 0
                        oCel = New oCelType
                        ' SecurityRunning stays True across DDSearch and is reset after the loop
                        ' or in the Catch.
                        oStm.SecurityRunning = True
                        If Not DDSearch(oStm, QueryCoo, pEnt, ColoNr, SelOpen, oCel) Then
                            SecurityCoordinates = False
                            If String.IsNullOrEmpty(ErrMessage) Then ErrMessage = QueryCoo
                        ElseIf oCel.CellSelSetNr > 0 Then
                            ' A multi-element result appends CellSelSetNr pairs. For example, with
                            ' three existing entries (UBound 2), RangeNr is 3 and two results fill
                            ' slots 3 and 4 from CellSelSet(1) and CellSelSet(2), which is read
                            ' 1-based.
                            oStm.SessionDTB.oSct.PassRangeOn = True
                            If IsNothing(oStm.SessionDTB.oSct.PassRangeSel) Then
                                RangeNr = 0
                            Else
                                RangeNr = UBound(oStm.SessionDTB.oSct.PassRangeSel) + 1
                            End If
                            ReDim Preserve oStm.SessionDTB.oSct.PassRangeSel(RangeNr + oCel.CellSelSetNr - 1)
                            For Yr = RangeNr To RangeNr + oCel.CellSelSetNr - 1
                                If IsNothing(oStm.SessionDTB.oSct.PassRangeSel(Yr)) Then oStm.SessionDTB.oSct.PassRangeSel(Yr) = New BEngCpsType_Select
                                ' CellSelSet stores entity slot numbers, so DDe(...).idx converts
                                ' them to the entity index kept in PassRangeSel.
                                oStm.SessionDTB.oSct.PassRangeSel(Yr).EntityIdx = oStm.oDtb.DDe(oCel.CellSelSet(Yr - RangeNr + 1).ENT).idx
                                oStm.SessionDTB.oSct.PassRangeSel(Yr).ElementIdx = oCel.CellSelSet(Yr - RangeNr + 1).idx
                            Next Yr
                        ElseIf (pEnt > 0 And ColoNr <> 0) Then
                            oStm.SessionDTB.oSct.PassRangeOn = True
                            If IsNothing(oStm.SessionDTB.oSct.PassRangeSel) Then
                                RangeNr = 0
                            Else
                                RangeNr = UBound(oStm.SessionDTB.oSct.PassRangeSel) + 1
                            End If
                            ' A single entity/element hit appends exactly one slot at the end of
                            ' the existing array.
                            ReDim Preserve oStm.SessionDTB.oSct.PassRangeSel(RangeNr)
                            If IsNothing(oStm.SessionDTB.oSct.PassRangeSel(RangeNr)) Then oStm.SessionDTB.oSct.PassRangeSel(RangeNr) = New BEngCpsType_Select
                            oStm.SessionDTB.oSct.PassRangeSel(RangeNr).EntityIdx = oStm.oDtb.DDe(pEnt).idx
                            oStm.SessionDTB.oSct.PassRangeSel(RangeNr).ElementIdx = ColoNr
                        End If
                    End If
                Next Y
                ' The resolved ranges are stored on the user so the shortcut above can skip this
                ' work in later sessions.
                If DB10params.UserSecurityCache AndAlso Not IsNothing(oStm.SessionDTB.oSct.PassRangeSel) AndAlso oStm.SessionDTB.oSct.PassRangeSel.Count > 0 Then
                    oStm.oUsr.SecPassRangeSel = oStm.SessionDTB.oSct.PassRangeSel
                    oStm.oUsr.SecPassRangeOn = True
                End If
            End If
            oStm.SecurityRunning = False
        Catch ex As Exception
            SecurityCoordinates = False
            If String.IsNullOrEmpty(ErrMessage) Then ErrMessage = ex.Message
            If Not IsNothing(oStm) Then oStm.SecurityRunning = False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the session selection from the security ranges. An admin-run job skips it, and each
    ''' entry resets all selections first. The work runs under the user's SelB lock because SelB is
    ''' a per-user cache shared across sessions.
    ''' </summary>
    Public Sub SctSelRetrieve(oStm As COMMON_TYPES_NET.oStmType)
        If oStm.ProcedureRunning AndAlso oStm.oUsr.JOBselAsAdmin Then Exit Sub
        SelectModule.SelResetAll(oStm, True)
        oStm.SessionDTB.oSel.SelMode = 1
        SyncLock oStm.oUsr.SLK_SelB
            ' The cached path is taken only when SelB has the same upper bound as the current
            ' SelA, so a selection array resized since caching forces a full rebuild.
            If DB10params.UserSecurityCache _
                AndAlso Not IsNothing(oStm.oUsr.SelB) _
                AndAlso UBound(oStm.SessionDTB.oSel.SelA) = UBound(oStm.oUsr.SelB) Then
                SctSelKeepAll(oStm)
                Exit Sub
            End If
            ' A full rebuild fills SelSet from PassRangeSel, then SelEntDoneDo completes the
            ' selection before SelB is recalculated from SelA.
            SctSelRetrieveDo(oStm)
            SelectModule.SelEntDoneDo(oStm)

            If DB10params.UserSecurityCache Then
                'T46
                Dim HereYmax As Integer = UBound(oStm.SessionDTB.oSel.SelA)
                ReDim oStm.oUsr.SelB(HereYmax)
                ' Only entities from index 11 to DDeNr that belong to a tree are scanned; the
                ' others never set a SelB mark.
                For ie As Short = 11 To oStm.oDtb.DDeNr
                    If oStm.oDtb.DDe(ie).Tree = CShort(0) Then Continue For
                    For iv As Integer = oStm.oDtb.DDe(ie).xMin To oStm.oDtb.DDe(ie).xMax
                        Dim wTree As Short = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(ie).Tree)
                        ' Position in SelA is SelIni - xMin + 1 + iv. For example, SelIni 100,
                        ' xMin 5 and iv 5 give 101, and iv equal to xMax gives SelIni + 1 + (xMax
                        ' - xMin).
                        Dim HereY As Integer = oStm.oDtb.DDe(ie).SelIni - CType(oStm.oDtb.DDe(ie).xMin, Integer) + 1 + iv
                        If oStm.SessionDTB.oSel.SelA(HereY) = wTree Then oStm.oUsr.SelB(HereY) = 1
                    Next iv
                Next ie
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Appends one SelSet entry per range pair whose entity maps to a slot and whose element
    ''' exists. Groups are numbered by k, and any exception ends the routine silently with whatever
    ''' was built so far.
    ''' </summary>
    Private Sub SctSelRetrieveDo(oStm As COMMON_TYPES_NET.oStmType)
        ' Without an active range list there is nothing to select, and the reset done by the
        ' caller stands.
        If Not oStm.SessionDTB.oSct.PassRangeOn OrElse IsNothing(oStm.SessionDTB.oSct.PassRangeSel) Then Exit Sub
        Dim y As Integer
        Dim SelGrp As Short
        Dim SelEle As Integer
        Dim SelSetSel As Short = 0
        Dim k As Short = 1
        Try
            For y = 0 To UBound(oStm.SessionDTB.oSct.PassRangeSel)
                SelGrp = oStm.SessionDTB.oSct.PassRangeSel(y).EntityIdx
                SelEle = oStm.SessionDTB.oSct.PassRangeSel(y).ElementIdx
                ' EntTbl maps the stored entity index to an entity slot; 0 means the entity is
                ' absent in this database and the pair is skipped.
                If oStm.oDtb.EntTbl(SelGrp) > 0 _
                            AndAlso ExistsThisItem(oStm, SelGrp, SelEle) Then
                    SelSetSel = SelSetSel + 1
                    ' When the entity changes from the previous entry, the previous group is
                    ' closed with SelSetArrays and the group number advances. Pairs of one entity
                    ' must therefore be adjacent to share a group.
                    If SelSetSel > 1 AndAlso oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(SelSetSel - 1).ENT).idx <> SelGrp Then
                        oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oSel.SelSet(SelSetSel - 1).ENT
                        SelectModule.SelSetArrays(oStm, False)
                        k = k + 1
                    End If
                    ' SelSet is filled from index 1 because SelSetSel is incremented before the
                    ' resize.
                    ReDim Preserve oStm.SessionDTB.oSel.SelSet(SelSetSel)
                    oStm.SessionDTB.oSel.SelSet(SelSetSel).SelNr = k
                    oStm.SessionDTB.oSel.SelSet(SelSetSel).ENT = oStm.oDtb.EntTbl(SelGrp)
                    oStm.SessionDTB.oSel.SelSet(SelSetSel).idx = SelEle
                    oStm.SessionDTB.oSel.SelSet(SelSetSel).mode = 1
                    oStm.SessionDTB.oSel.SelSetNr = SelSetSel
                    oStm.SessionDTB.oSel.SelSetCur = k
                End If
            Next y
            ' The last open group is closed here, after the loop, since the loop only closes a
            ' group when the next entity differs.
            oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oSel.SelSet(SelSetSel).ENT
            SelectModule.SelSetArrays(oStm, False)
            Exit Sub
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Re-applies the security ranges to the current selection, keeping only pairs that
    ''' SelStatusQuery accepts. It sets PassSelError when some entity had ranges but none of its
    ''' elements was kept. SelEntDoneDo runs in Finally even if an exception is swallowed.
    ''' </summary>
    Public Sub SctSelKeepAll(oStm As COMMON_TYPES_NET.oStmType)
        If Not oStm.SessionDTB.oSct.PassRangeOn OrElse IsNothing(oStm.SessionDTB.oSct.PassRangeSel) Then Exit Sub
        If oStm.ProcedureRunning AndAlso oStm.oUsr.JOBselAsAdmin Then Exit Sub
        Dim f, c, d, iEnt As Short
        Dim i As Integer
        Dim k As Integer
        ' Per entity slot: 0 means no ranges, 1 means ranges exist but nothing was kept yet, 2
        ' means at least one element was kept.
        Dim HadToBeSelected(oStm.oDtb.DDeNr) As Short
        oStm.SessionDTB.oSct.PassSelError = False
        Try
            ' c and d start from the current set count and group cursor, so new entries are
            ' appended after the existing sets.
            f = 0 : c = oStm.SessionDTB.oSel.SelSetNr : d = oStm.SessionDTB.oSel.SelSetCur
            oStm.SessionDTB.oSel.SelMode = 1
            For i = 0 To UBound(oStm.SessionDTB.oSct.PassRangeSel)
                iEnt = oStm.SessionDTB.oSct.PassRangeSel(i).EntityIdx
                If oStm.oDtb.EntTbl(iEnt) > 0 Then
                    k = oStm.SessionDTB.oSct.PassRangeSel(i).ElementIdx
                    Dim wEnt As Short = oStm.oDtb.EntTbl(iEnt)
                    If HadToBeSelected(wEnt) = 0 Then HadToBeSelected(wEnt) = 1
                    ' Only elements that pass SelStatusQuery are added; the rest leave their
                    ' entity marked 1.
                    If SelectModule.SelStatusQuery(oStm, wEnt, k) Then
                        HadToBeSelected(wEnt) = 2
                        ' Flat entities give each added entry group number d + 1 and close groups
                        ' with SelSetArrays(False). Tree entities use d and SelSetArrays(True).
                        If oStm.oDtb.DDe(wEnt).Tree = CShort(0) Then
                            If f <> True Then
                                oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(iEnt)
                                SelectModule.CheckSelSet(oStm, 1, 0)
                                c = oStm.SessionDTB.oSel.SelSetNr
                                d = oStm.SessionDTB.oSel.SelSetCur
                            End If
                            k = oStm.SessionDTB.oSct.PassRangeSel(i).ElementIdx
                            c = c + 1
                            ' As in SctSelRetrieveDo, a change of entity from the previous SelSet
                            ' entry closes that group and opens a new one through CheckSelSet,
                            ' resyncing c and d from the updated counters.
                            If f AndAlso oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(c - 1).ENT).idx <> iEnt Then
                                oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oSel.SelSet(c - 1).ENT
                                SelectModule.SelSetArrays(oStm, False)
                                d = d + 1
                                oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(iEnt)
                                SelectModule.CheckSelSet(oStm, 1, 0)
                                c = oStm.SessionDTB.oSel.SelSetNr + 1
                                d = oStm.SessionDTB.oSel.SelSetCur
                            End If
                            ReDim Preserve oStm.SessionDTB.oSel.SelSet(c)
                            oStm.SessionDTB.oSel.SelSet(c).SelNr = d + 1
                            oStm.SessionDTB.oSel.SelSet(c).ENT = oStm.oDtb.EntTbl(iEnt)
                            oStm.SessionDTB.oSel.SelSet(c).idx = k
                            oStm.SessionDTB.oSel.SelSet(c).mode = 1
                            oStm.SessionDTB.oSel.SelSetNr = c
                            oStm.SessionDTB.oSel.SelSetCur = d + 1
                            f = True
                        ElseIf oStm.oDtb.DDe(wEnt).Tree <> 0 Then
                            If f <> True Then
                                oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(iEnt)
                                SelectModule.CheckSelSet(oStm, 1, 0)
                                c = oStm.SessionDTB.oSel.SelSetNr
                                d = oStm.SessionDTB.oSel.SelSetCur
                            End If
                            k = oStm.SessionDTB.oSct.PassRangeSel(i).ElementIdx
                            c = c + 1
                            If f AndAlso oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(c - 1).ENT).idx <> iEnt Then
                                oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oSel.SelSet(c - 1).ENT
                                SelectModule.SelSetArrays(oStm, True)
                                d = d + 1
                                oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(iEnt)
                                SelectModule.CheckSelSet(oStm, 1, 0)
                                c = oStm.SessionDTB.oSel.SelSetNr + 1
                                d = oStm.SessionDTB.oSel.SelSetCur
                            End If
                            ReDim Preserve oStm.SessionDTB.oSel.SelSet(c)
                            oStm.SessionDTB.oSel.SelSet(c).SelNr = d
                            oStm.SessionDTB.oSel.SelSet(c).ENT = oStm.oDtb.EntTbl(iEnt)
                            oStm.SessionDTB.oSel.SelSet(c).idx = k
                            oStm.SessionDTB.oSel.SelSet(c).mode = 1
                            oStm.SessionDTB.oSel.SelSetNr = c
                            oStm.SessionDTB.oSel.SelSetCur = d
                            f = True
                        End If
                    End If
                End If
            Next i

            ' The final group is closed using the entity of the last written entry c.
            oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oSel.SelSet(c).ENT
            SelectModule.SelSetArrays(oStm, True)
            ' Any entity still at 1 had ranges but no accepted element, which is reported through
            ' PassSelError.
            For iEnt = 1 To oStm.oDtb.DDeNr
                If HadToBeSelected(iEnt) = 1 Then
                    oStm.SessionDTB.oSct.PassSelError = True
                End If
            Next iEnt

        Catch ex As Exception

        Finally
            SelectModule.SelEntDoneDo(oStm)
        End Try

        Exit Sub
    End Sub

    ''' <summary>
    ''' Re-applies only the range pairs relevant to entity slot went: for a flat entity, pairs with
    ''' its own index; for a tree entity, pairs whose mapped entity shares the same Tree. Entries
    ''' are appended after the current sets.
    ''' </summary>
    Public Sub SctSelKeepEnt(oStm As COMMON_TYPES_NET.oStmType, ByVal went As Short)
        If Not oStm.SessionDTB.oSct.PassRangeOn OrElse IsNothing(oStm.SessionDTB.oSct.PassRangeSel) Then Exit Sub
        Dim c, d, f, iEnt, SelPending As Short
        Dim y As Integer
        Dim k As Integer
        Try
            c = oStm.SessionDTB.oSel.SelSetNr : d = oStm.SessionDTB.oSel.SelSetCur : f = 0
            oStm.SessionDTB.oSel.SelMode = 1
            For y = 0 To UBound(oStm.SessionDTB.oSct.PassRangeSel)
                iEnt = oStm.SessionDTB.oSct.PassRangeSel(y).EntityIdx
                If oStm.oDtb.EntTbl(iEnt) > 0 Then
                    ' Both sides of And are evaluated, so DDe(went) is read twice regardless of
                    ' the first result.
                    If oStm.oDtb.DDe(went).Tree = CShort(0) And oStm.oDtb.DDe(went).idx = iEnt Then
                        If f <> True Then
                            oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(iEnt)
                            SelectModule.CheckSelSet(oStm, 1, 0)
                        End If
                        SelPending = True
                        k = oStm.SessionDTB.oSct.PassRangeSel(y).ElementIdx
                        c = c + 1
                        ReDim Preserve oStm.SessionDTB.oSel.SelSet(c)
                        oStm.SessionDTB.oSel.SelSet(c).SelNr = d + 1
                        oStm.SessionDTB.oSel.SelSet(c).ENT = oStm.oDtb.EntTbl(iEnt)
                        oStm.SessionDTB.oSel.SelSet(c).idx = k
                        oStm.SessionDTB.oSel.SelSet(c).mode = 1
                        oStm.SessionDTB.oSel.SelSetNr = c
                        oStm.SessionDTB.oSel.SelSetCur = d + 1
                        f = True
                    ElseIf oStm.oDtb.DDe(went).Tree <> CShort(0) And oStm.oDtb.DDe(went).Tree = oStm.oDtb.DDe(oStm.oDtb.EntTbl(iEnt)).Tree Then
                        If f <> True Then
                            oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(iEnt)
                            SelectModule.CheckSelSet(oStm, 1, 0)
                        End If
                        SelPending = True
                        k = oStm.SessionDTB.oSct.PassRangeSel(y).ElementIdx
                        c = c + 1
                        ' An entity change within the tree closes the previous group and clears
                        ' SelPending, so the final SelSetArrays below runs only if SelPending is
                        ' set again afterwards.
                        If f AndAlso oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(c - 1).ENT).idx <> iEnt Then
                            oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oSel.SelSet(c - 1).ENT
                            SelectModule.SelSetArrays(oStm, False)
                            d = d + 1
                            SelPending = False
                            oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(iEnt)
                            SelectModule.CheckSelSet(oStm, 1, 0)
                        End If
                        ReDim Preserve oStm.SessionDTB.oSel.SelSet(c)
                        oStm.SessionDTB.oSel.SelSet(c).SelNr = d
                        oStm.SessionDTB.oSel.SelSet(c).ENT = oStm.oDtb.EntTbl(iEnt)
                        oStm.SessionDTB.oSel.SelSet(c).idx = k
                        oStm.SessionDTB.oSel.SelSet(c).mode = 1
                        oStm.SessionDTB.oSel.SelSetNr = c
                        oStm.SessionDTB.oSel.SelSetCur = d
                        f = True
                    End If
                End If
            Next y
            ' The closing SelSetArrays uses the entity of the last written entry and only runs
            ' while a group is still pending.
            If SelPending Then
                oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oSel.SelSet(c).ENT
                SelectModule.SelSetArrays(oStm, False)
            End If
            Exit Sub
        Catch ex As Exception

        Finally
            SelectModule.SelEntDoneDo(oStm)
        End Try

        Exit Sub
    End Sub

#End Region

End Module
