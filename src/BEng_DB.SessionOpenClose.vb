' Opens and closes a per-stream database session and keeps the shared per-database counters and
' user queue consistent, alongside helpers for entity names, sizing and period counts.
' BDB_SessionOpen_Reset clears stream state and then calls BDB_SessionOpen_Init, which registers
' the database if needed, waits out a pending append export, runs security checks and builds
' oStm.SessionDTB, and then calls BDB_SessionOpen_Lock. BDB_SessionClose disposes connections and
' saves or releases memory according to server mode. For inner sessions it then hands off to
' BDB_SessionCloseQueue, which undoes the queue entry and counter changes. Option Compare Text
' makes string = comparisons here, such as name matches, case-insensitive.
Option Compare Text

Imports TYPES_DB
Imports BoardSAMLUtils
Imports System.Threading

Imports BoardSharedStructures
Imports BoardUtilities
Imports BoardAdomdUtilities
Imports BoardSharedStructures.BoardLogManager
Imports COMMON_CONST
Imports COMMON_GEN
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET

Partial Public Module BEng_DB

#Region "Used also from ATO"

#Region "Streams Verbs"

#Region "DataBase Verbs"

#Region "Open and Close Session"

  ''' <param name="AvoidNullLayout">reset but maintain Layout if true</param>
  Public Function BDB_SessionOpen_Reset(ByVal oStm As oStmType, ByVal DbNam As String, ByVal IsCapsuling As Boolean, Optional ByVal HereDbMode As DbModeEnum = DbModeEnum.READ_ONLY, Optional ByVal AvoidNullLayout As Boolean = False) As Boolean

    oStm.Request = Nothing
    oStm.RequestForceAnswerSel = True
    If Not AvoidNullLayout Then
      oStm.oLay = Nothing
    End If

    ' The result is only Init's. Lock runs after Init whatever Init returned, but it does not run
    ' if Init throws.
    BDB_SessionOpen_Reset = BDB_SessionOpen_Init(oStm, DbNam, IsCapsuling, HereDbMode)
    BDB_SessionOpen_Lock(oStm, DbNam, IsCapsuling, HereDbMode)

  End Function

  Public Function BDB_SessionOpen_Init(ByVal oStm As oStmType, ByVal DbNam As String, ByVal IsCapsuling As Boolean, Optional ByVal HereDbMode As DbModeEnum = DbModeEnum.READ_ONLY) As Boolean

    Dim WriteTimeout = DirectCast(BoardSharedStructures.ServerSettings.Default.WriteTimeout, Integer)
    Dim Timeout As Boolean

    ' Checking for the database, adding it and checking again all happen under the global lock, so
    ' two streams cannot register the same name at once. If BDB_Add still leaves it absent, Exit
    ' Function returns the default False.
    SyncLock Z_Users.SLK_AllDBs

      If Not DTBs.ContainsKey(DbNam) Then
        BDB_Add(DbNam, False) 'mod 11.06.11

        If Not DTBs.ContainsKey(DbNam) Then
          Exit Function
        End If
      End If

    End SyncLock

#Region "Senza questo,in BCE è possibile il deadlock ENT e Book5callerSTM per il lock su smpEntDDeSerialize.Wait"

    ' Both counters are decremented by BDB_SessionCloseQueue and may drift below zero. Clamping
    ' them here before a new session counts on them keeps later comparisons from seeing negative
    ' totals.
    SyncLock DTBs(DbNam).SLK_RESETTABLE_NR
      If DTBs(DbNam).DDresettableNR < 0 Then
        DTBs(DbNam).DDresettableNR = 0
      End If
    End SyncLock

    SyncLock DTBs(DbNam).SLK_NOTQUEUEDUSER_NR
      If DTBs(DbNam).NotQueuedUsersNR < 0 Then
        DTBs(DbNam).NotQueuedUsersNR = 0
      End If
    End SyncLock

#End Region

    'START mod 30.03.13

#Region "Wait append file export terminates"

    If DB10params.DataReadAppendExclusive AndAlso
      Not IsNothing(oStm.oUsr) AndAlso Not String.IsNullOrEmpty(oStm.oUsr.UserName) AndAlso DTBs(DbNam).DataReadAppendingGet(oStm.oUsr.UserName) Then

      Timeout = True

      ' The loop polls every 250 ms for at most WriteTimeout rounds, so the wait is about
      ' WriteTimeout/4 seconds. For example, WriteTimeout 40 gives about 10 seconds before the
      ' timeout path.
      For n = 1 To WriteTimeout

        If Not DTBs(DbNam).DataReadAppendingGet(oStm.oUsr.UserName) Then
          Timeout = False
          Exit For
        End If

        Thread.Sleep(250)

      Next

      If Timeout Then

#Region "SyncLk"

        ' The user is taken out of the database queue before throwing, so a failed open does not
        ' leave the user queued. Every throw path below does the same.
        If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then
          DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
        End If
#End Region

        Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.ATO_APPENDDATA_EXPORT_TAKINGTOOLONG)
      End If
    End If

#End Region 'END mod 30.03.13

#Region "User Select && User Layout on different DataBase"

    ' This runs only when the stream moves to a different database than the user's previous one.
    ' It drops cached selections, security ranges and layouts that belong to the old database. Any
    ' error here is swallowed, so a missing user object does not stop the open.
    Try
      If DB10params.UserSelectCache OrElse DB10params.UserSecurityCache Then
        'mod 15.5.2011
        If oStm.oUsr.oDtbPre <> DbNam Then
          oStm.oUsr.oDtbPre = DbNam
          SyncLock oStm.oUsr.SLK_SelB
            oStm.oUsr.SecPassRangeOn = False
            oStm.oUsr.SecPassRangeSel = Nothing
            oStm.oUsr.SelLast = New Dictionary(Of String, clsSelPark)
            oStm.oUsr.SelB = Nothing
          End SyncLock

          SyncLock oStm.oUsr.SLK_oLays
            oStm.oUsr.oLays.Clear() 'mod del in memoria 05.02.2010
            oStm.oUsr.oLaysAvoidSavingDone = False
          End SyncLock

        End If
      End If
    Catch ex As Exception

    End Try

#End Region 'lock 14.01.2009

    oStm.oDtb = DTBs(DbNam)

    ' In transporter mode the stream is bound to the database, but no session object, security
    ' check or entity open is done. oStm.SessionDTB stays as it was.
    If COMMON_GEN.IsTransporter Then
      Return True
    End If

    oStm.oDtb.DDChangedChk()

    '''''''''''''''SERVE PER USERAMB e per LAY -------------------------------------------------------------------------------

    oStm.SessionDTB = New clsSessionDTB()

    oStm.SessionDTB.DbNam = DbNam
    oStm.SessionDTB.Capsuling = IsCapsuling

    'mod 27.2.2011
    oStm.SessionDTB.oCon.RDBMStype = oStm.oUsr.LastRDBMStype

    oStm.SessionDTB.oScr.Initialize()

    ' SelFlag is sized from TreeNr, so it has indices 0 to TreeNr.
    ReDim oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.TreeNr)
    oStm.SessionDTB.oSel.SelEnt = 0

    'inserito mod 5.6.08
    SecurityCheckUser(oStm, oStm.oDtb.BeXmlHDR.SCTdate)
    ' A negative PassOn always refuses the connection. A positive PassOn also refuses it when the
    ' session is not capsuling, PassDbLevel is below 2 and the stream is not ATO. In that case
    ' PassOn is first set to -1.
    If oStm.SessionDTB.oSct.PassOn < 0 Then
      'qui ci vuole il rollback 
      oStm.dummy = 9147
      If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then
        DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
      End If
      Throw New BoardSharedStructures.BoardSecurityException(BoardSharedStructures.BoardErrorCodes.SECURITY_USER_NOCONNECT)

    ElseIf oStm.SessionDTB.oSct.PassOn > 0 And Not oStm.SessionDTB.Capsuling And oStm.SessionDTB.oSct.PassDbLevel < 2 And Not (oStm.IsATO) Then
      oStm.dummy = 9148
      oStm.SessionDTB.oSct.PassOn = -1
      If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then
        DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
      End If

      Throw New BoardSharedStructures.BoardSecurityException(BoardSharedStructures.BoardErrorCodes.SECURITY_USER_NOCONNECT)

    End If
    '-------SECURITY-------------------------------------------------------------------------
    If (oStm.oDtb.DDresetting) Then
      SyncLock oStm.oDtb.SLK_DataDictionary
        BDB_SessionOpenENT(oStm)
      End SyncLock
    Else
      BDB_SessionOpenENT(oStm)
    End If


    ' LangIDX stays 0 unless the session is capsuling, the database has languages enabled and the
    ' user has a language that is known in LangIDdic. Any lookup error also leaves it at 0.
    oStm.SessionDTB.LangIDX = 0
    If IsCapsuling AndAlso oStm.oDtb.LangOn AndAlso Not String.IsNullOrEmpty(oStm.oUsr.LanguageElements) Then
      'METTEREI UN TRY ATTORNO AL LangIDdic poichè il campo SessionDTB.LangIDX non si dimensiona correttamente
      'tutte le volte che si fa un DDDtbReLink come ad esempio nella validazione a link del catelement
      Try
        If oStm.oDtb.LangIDdic.ContainsKey(oStm.oUsr.LanguageElements) Then
          oStm.SessionDTB.LangIDX = oStm.oDtb.LangIDdic(oStm.oUsr.LanguageElements)
        End If
      Catch ex As Exception
        oStm.SessionDTB.LangIDX = 0
      End Try
    End If

    Dim ErrDescri As String = String.Empty

    ' SecurityCoordinates fills ErrDescri on failure, and that text is carried into the thrown
    ' exception. On success the stored selection is retrieved only when security is on and a pass
    ' range applies.
    If SecurityCoordinates(oStm, ErrDescri) Then

      '      coordinate security al limite senza connessioni extra tratta il caso verticale          
      If oStm.SessionDTB.oSct.PassOn > 0 And oStm.SessionDTB.oSct.PassRangeOn Then
        SctSelRetrieve(oStm)
      End If

    Else

      If DTBs(DbNam).LK_UsersQueue.Contains(oStm.oUsr) Then
        DTBs(DbNam).LK_UsersQueue.Remove(oStm.oUsr)
      End If

      Throw New BoardSharedStructures.BoardSecurityException(ErrDescri, BoardSharedStructures.BoardErrorCodes.SECURITY_USER_NOCONNECT)

    End If

    Return True

  End Function

  Public Sub BDB_SessionClose(ByVal oStm As oStmType, ByVal Inned As Boolean)

    ' Each failing step is skipped and the next one runs, so a partly built session can still be
    ' closed.
    On Error Resume Next

#Region "Collection ADOmm ado,connect"

    'INIZIO mod 30.3.2006 per dba ado
    If Not IsNothing(oStm.SessionDTB.oCon) Then

      ' The catalog and connection are disposed only if they are not already closed.
      If Not IsNothing(oStm.SessionDTB.oCon.NCAT) Then
        If oStm.SessionDTB.oCon.NCAT.State <> ConnectionState.Closed Then
          oStm.SessionDTB.oCon.NCAT.Dispose()
        End If
      End If

      If Not IsNothing(oStm.SessionDTB.oCon.NCON) Then
        If oStm.SessionDTB.oCon.NCON.State <> ConnectionState.Closed Then
          oStm.SessionDTB.oCon.NCON.Dispose()
        End If
      End If

    End If
    'FINE mod 30.3.2006 per dba ado

#End Region

    ' Only inner sessions save their database type, and BDB_SessionOpen_Init reads it back on the
    ' next open.
    If Inned Then
      oStm.oUsr.LastRDBMStype = oStm.SessionDTB.oCon.RDBMStype
    End If

#Region "LOCK(MrWolf) ---MEM mode"

    ' Three modes are possible. With cubes-on-demand unloading, booked data is saved with True,
    ' and RAM is released either through the collector or directly. When the server is not
    ' in-memory, booked data is saved and RAM is released with False. When it is in-memory, booked
    ' data is saved with False only under the Immediate saving policy. Each branch acts only for
    ' inner sessions.
    If DB10params.CubesOnDemand.Unloading Then '13.04.2011
      If Inned Then
        oStm.ENT5bookedSaveSTM(oStm, True)
        oStm.BAR5bookedSaveSTM(True)
        If DB10params.CubesOnDemand.MemoryCollectorEnabled Then
          oStm.oDtb.RAMreleaseHDDvs(oStm)
        Else
          oStm.oDtb.RAMrelease(oStm, oStm.SessionDTB.TMPloaded, True)
        End If
      End If
    ElseIf Not BoardSharedStructures.ServerSettings.Default.InMemory Then
      If Inned Then
        oStm.ENT5bookedSaveSTM(oStm, True)
        oStm.BAR5bookedSaveSTM(True)
        oStm.oDtb.RAMrelease(oStm, oStm.SessionDTB.TMPloaded, False)
      End If
    Else

      If (BoardSharedStructures.ServerSettings.Default.SavingPolicy = BoardUtilities.SavingPolicyEnum.Immediate) Then
        If Inned Then
          oStm.ENT5bookedSaveSTM(oStm, False)
          oStm.BAR5bookedSaveSTM(False)
        End If
      End If

    End If

#End Region

#Region "SET NOTHING"

    'INIZIO mod 20.4.2006---------------------------------------
    '--------------------------------taroccato per terminate server da client
    If IsNothing(oStm.oUsr.DEntryAsyncState) Then
      ' The session object is kept while the user has a pending asynchronous data-entry state.
      oStm.SessionDTB.Dispose()
      oStm.SessionDTB = Nothing
    End If
    'FINE mod 20.4.2006------------------------------------------

#End Region

    If Inned Then
      BDB_SessionCloseQueue(oStm)
    End If

  End Sub

  ''' <summary>
  ''' Undoes what an inner session holds on the shared database: the exclusive lock, the queue entry
  ''' and the two counters. Counters are clamped at zero so repeated closes cannot drive them
  ''' negative.
  ''' </summary>
  Public Sub BDB_SessionCloseQueue(ByVal oStm As oStmType)

    If Not IsNothing(oStm.oUsr) Then
      'mod 29.1.07
      'INIZIO mod 26.4.06
      If Not IsNothing(oStm.oDtb.LK_ExclusiveUser) AndAlso oStm.oDtb.LK_ExclusiveUser Is oStm.oUsr AndAlso oStm.oDtb.LK_ExclusivePersistency = False Then
        oStm.oDtb.LK_ExclusiveUser = Nothing
      End If
      'FINE

      If oStm.ThreadQueued AndAlso oStm.oDtb.LK_UsersQueue.Contains(oStm.oUsr) Then
        oStm.oDtb.LK_UsersQueue.Remove(oStm.oUsr)
      End If
    End If

    ' Each decrement has a matching clamp in BDB_SessionOpen_Init.
    If oStm.DDresettable Then
      SyncLock oStm.oDtb.SLK_RESETTABLE_NR
        oStm.oDtb.DDresettableNR -= 1
        If oStm.oDtb.DDresettableNR < 0 Then
          oStm.oDtb.DDresettableNR = 0
        End If
      End SyncLock
    End If

    'lock 11.01.2009
    If Not oStm.ThreadQueued Then
      SyncLock oStm.oDtb.SLK_NOTQUEUEDUSER_NR
        oStm.oDtb.NotQueuedUsersNR -= 1
        If oStm.oDtb.NotQueuedUsersNR < 0 Then
          oStm.oDtb.NotQueuedUsersNR = 0
        End If
      End SyncLock
    End If
    'FINE lock 11.01.2009

  End Sub

#End Region 'Open and Close Session

#End Region 'DataBase Verbs

#Region "Entity Verbs"

  ''' <summary>
  ''' Linear search of the DDj records, comparing trimmed names case-insensitively. It returns
  ''' Nothing when no record matches.
  ''' </summary>
  Public Function BeMaintain_DDjRec(ByVal oStm As oStmType, ByRef wNam As String) As RecordDDj
    For Each oRec As RecordDDj In oStm.oDtb.BeXmlDDj.Records
      If Trim(oRec.nam) = Trim(wNam) Then
        Return oRec
      End If
    Next
  End Function

  ''' <summary>
  ''' rinomina le entità che condividono lo stesso nome su base numerica, quindi se vengono aggiunte entità
  ''' manualmete ad un dim.dat esistente o se viene rinominata una entità
  ''' </summary>
  ''' <param name="oDtb"></param>
  ''' <remarks></remarks>
  Private Sub CheckForDuplicatedNames(ByVal oDtb As oDtbType)

    ' Slots 0 to 999 are indexed by the numeric value of a name's last three characters. A suffix
    ' that Val reads as 0 marks slot 0, which GetFirstFreeEntityName never hands out.
    Dim ExistingEntityName(999) As Boolean
    Dim AreDuplicated As Boolean = False

    Dim wIdxNam As New List(Of Integer)

    ' The scan starts at index 11. The first entity with a given suffix keeps its name, and later
    ' ones are collected for renaming. For example, D001, D003, D001 in that order makes the third
    ' one a duplicate.
    For i As Integer = 11 To oDtb.BeXmlHDR.IdxDDe

      Dim we As Short = oDtb.EntTbl(i)

      If we > 0 Then

        If ExistingEntityName(Val(Right(oDtb.DDe(we).nam, 3))) Then
          AreDuplicated = True
          wIdxNam.Add(i)
        Else
          ExistingEntityName(Val(Right(oDtb.DDe(we).nam, 3))) = True
        End If

      End If

    Next

    If AreDuplicated Then

      For Each oDDe As RecordDDe In oDtb.BeXmlDDe.Records

        If wIdxNam.Contains(oDDe.idx) Then

          ' The overload marks each name it returns as used, so several duplicates get distinct
          ' names. In the example above, the third entity becomes D002. The XML record and the
          ' in-memory DDe entry are both updated before serializing.
          oDDe.nam = GetFirstFreeEntityName(oDtb, ExistingEntityName)
          Dim wDDe As Short = oDtb.EntTbl(oDDe.idx)
          oDtb.DDe(wDDe).nam = oDDe.nam

        End If

      Next

      oDtb.BeXmlDDeSerialize()

    End If

  End Sub

  ''' <summary>
  ''' trova il primo nome disponibile per una nuova entità
  ''' </summary>
  ''' <param name="oDtb"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function GetFirstFreeEntityName(ByVal oDtb As oDtbType) As String

    ' Suffixes from both the in-memory DDe array and the XML records are marked, so a name used in
    ' either place is not reused.
    Dim ExistingEntityName(999) As Boolean

    For i As Short = 1 To oDtb.DDeNr
      ExistingEntityName(Val(Right(oDtb.DDe(i).nam, 3))) = True
    Next

    For Each oRec As RecordDDe In oDtb.BeXmlDDe.Records
      ExistingEntityName(Val(Right(oRec.nam, 3))) = True
    Next

    Return GetFirstFreeEntityName(oDtb, ExistingEntityName)

  End Function

  ''' <summary>
  ''' trova il primo nome disponibile per una nuova entità
  ''' </summary>
  ''' <param name="oDtb"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function GetFirstFreeEntityName(ByVal oDtb As oDtbType, ByRef ExistingEntityName() As Boolean) As String

    ' Returns "D" plus the lowest unused suffix padded to three digits, such as D004, and marks it
    ' used. It returns Nothing when all of 1 to 999 are taken.
    For i As Short = 1 To 999

      If Not ExistingEntityName(i) Then

        GetFirstFreeEntityName = "D" & Format(i, "000")
        ExistingEntityName(i) = True
        Exit Function
      End If
    Next

  End Function

#End Region 'Entity Verbs

#End Region 'Streams Verbs

#End Region 'Used also from ATO

#Region "Atomic functions"

  Private Sub SetDeltaCNJ(ByVal oStm As oStmType, ByRef wCnj As Short, ByVal sizeJ As Decimal)

    On Error GoTo L0

    ' Thresholds on sizeJ: below 1e6 gives 200000, below 1e7 gives 500000, above 7e9 gives
    ' 5000000, and anything else gives 2000000. For example, 5e6 gives 500000. Any error also
    ' gives 500000.
    oStm.oDtb.DDj(wCnj).Delta = 200000

    If sizeJ < 1000000 Then
      oStm.oDtb.DDj(wCnj).Delta = 200000
    ElseIf sizeJ < 10000000 Then
      oStm.oDtb.DDj(wCnj).Delta = 500000
    ElseIf sizeJ > 7000000000.0 Then
      oStm.oDtb.DDj(wCnj).Delta = 5000000
    Else
      oStm.oDtb.DDj(wCnj).Delta = 2000000
    End If

    Exit Sub

L0:
    Err.Clear()
    oStm.oDtb.DDj(wCnj).Delta = 500000

  End Sub

  Private Function GetCNJsize(ByVal oStm As oStmType, ByRef wCnj As Short) As Decimal

    On Error Resume Next

    ' The estimate starts at 0.1 and is multiplied by dmx/5 for each dimension. For example,
    ' dimensions with dmx 100 and 50 give 0.1*20*10 = 20. Under Resume Next, a dimension whose
    ' lookup fails leaves the product unchanged.
    GetCNJsize = 0.1D

    Dim wEnt As Short

    For i As Short = 1 To oStm.oDtb.DDj(wCnj).Dims.nrd
      wEnt = oStm.oDtb.EntTbl(oStm.oDtb.DDj(wCnj).Dims.dmh(i))
      GetCNJsize = GetCNJsize * oStm.oDtb.DDe(wEnt).dmx / 5
    Next

  End Function

  Public Function BeDD_LoadPeriods(ByVal went As Short) As Short

    On Error Resume Next

    ' The mapping is 1 to 12, 2 to 6, 3 to 4, 6 to 1, 7 to 365 and 8 to 52. Any other value gives
    ' 1.
    Select Case went
      Case 1
        BeDD_LoadPeriods = 12
      Case 2
        BeDD_LoadPeriods = 6
      Case 3
        BeDD_LoadPeriods = 4
      Case 6
        BeDD_LoadPeriods = 1
      Case 7
        BeDD_LoadPeriods = 365
      Case Else
        If went = 8 Then
          BeDD_LoadPeriods = 52
        Else
          BeDD_LoadPeriods = 1
        End If
    End Select

  End Function

  Public Function BeDD_LoadPeriodsDmx(ByVal went As Short) As Integer

    On Error Resume Next

    Dim wPeriods As Short

    Select Case went
      Case 1
        wPeriods = 12
      Case 2
        wPeriods = 6
      Case 3
        wPeriods = 4
      Case 6
        wPeriods = 1
      Case 7
        wPeriods = 365
      Case 8
        wPeriods = 52
      Case Else
        ' Unlike BeDD_LoadPeriods, an unlisted value gives 365 here.
        wPeriods = 365
    End Select

    ' The period count is scaled by the configured year range. For example, went 8 with a range of
    ' 3 gives 52*3 = 156.
    Return wPeriods * BoardSharedStructures.ServerSettings.Default.MaxItemNrYearsRange

  End Function

#End Region 'Atomic functions

End Module
