' Moves a database folder between servers as a zip image, in both directions. TRPDbImageGet zips
' the requested files from the database folder and attaches the lines of Common\DbChanges.log.
' TRPDbImageSet takes an incoming image plus a list of command strings and runs them in phases:
' optional backup, destructive changes on the old database, unloading it, unzipping the image over
' its folder, then an optional reload for follow-up steps. Each step appends a Done/Failed line to
' the DbTransport.log that DbTransportLogInitialize recreates per run. The shared state is the
' BEng_DB.DTBs dictionary of loaded databases and the ServerSettings SavingPolicy/InMemory pair,
' which is forced for the run and restored in the Finally block.
Imports System.IO
Imports BoardUtilities
Imports BoardSharedStructures
Imports BEng.VISIBLE_UTILS
Imports BEng.NetProcedure

Public Module NetTransport

    ''' <summary>
    ''' The member names reach DbChanges.log through ToString in DbManagerLog, so renaming a member
    ''' changes what is written to the log.
    ''' </summary>
    Public Enum TRPDbChangesEnum
        Entities = 0
        EntitiesFormat = 1
        Cubes = 2
        Relation = 3
        Expressions = 4
        Rules = 5
        DataReader = 6
    End Enum

    ''' <summary>
    ''' Restores the received database image and applies the listed changes to the database
    ''' </summary>
    Public Sub TRPDbImageSet(ByVal oStm As oStmType, DbFile As DatabaseFileInfo)

        'Backup Part
        Dim ApplyChanges As String = String.Empty
        Dim ToBackUp As String = String.Empty
        ' GetTempFileName already creates an empty file on disk; the outer Finally deletes it on
        ' every exit path, including the Exit Sub below.
        Dim myZipFile As String = Path.GetTempFileName()
        Dim curDbName As String = DbFile.DatabaseName
        Dim Commands As List(Of String) = DbFile.MoreActions
        ' Captured before any load or unload, so the later steps can tell a database the server
        ' already held from one loaded only for this transport.
        Dim DBalreadyLoadedByServer As Boolean = BEng_DB.DTBs.ContainsKey(curDbName)
        Dim IsTempLoaded As Boolean
        Dim DbHasToBeReloaded As Boolean = False
        Dim ToLog As String = String.Empty
        DbHasToBeReloaded = False
        Dim OldSavingPolicy As SavingPolicyEnum
        Dim OldInMemory As Boolean
        ' Every command is a nine-character code followed by its argument, e.g. "ENTDELETE12"
        ' gives code ENTDELETE and argument "12"; a string shorter than nine characters makes
        ' Substring throw here, outside any Try.
        For Each cmd As String In Commands
            ' A membership test done as a substring search over a comma-joined list. Any of these
            ' codes means the pre-image database must be loaded so its data can be changed before
            ' the files are replaced.
            If "ENTCLR_ME,ENTDELETE,CUBCLRVRS,CUBCLR_ME,RELCLROFF".Contains(cmd.Substring(0, 9)) Then
                DbHasToBeReloaded = True
            End If
            ' These codes act on the database after the new image is unzipped, so they request a
            ' reload after extraction.
            If "CUBVALIGN,DREADEXEC,FILE__DLT,REL_RESET".Contains(cmd.Substring(0, 9)) Then
                IsTempLoaded = True
            End If
        Next
        ' Created before the backup loop, so the backup result is the first entry under the
        ' header.
        Dim LogFile As String = DbTransportLogInitialize(curDbName, oStm.oUsr.UserName)

        For Each cmd As String In Commands
            ' The backup runs before anything is touched. A failed or throwing backup is only
            ' logged and the remaining steps still run.
            If cmd.Substring(0, 9) = "DB_BACKUP" Then
                Try
                    ToLog = curDbName
                    If TrpBackup(oStm, curDbName) Then
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Else
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                    End If
                Catch ex As Exception
                    DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                End Try
            End If
        Next

        'OPEN DB

        Try
        ' Both settings are saved and then forced for the whole run: prevalent saving and no
        ' in-memory mode. The Finally block puts the saved values back.
        OldSavingPolicy = BoardSharedStructures.ServerSettings.Default.SavingPolicy
        BoardSharedStructures.ServerSettings.Default.SavingPolicy = SavingPolicyEnum.ePrevalent
        OldInMemory = BoardSharedStructures.ServerSettings.Default.InMemory
        BoardSharedStructures.ServerSettings.Default.InMemory = False
        ' The destructive phase acts on the old database before it is overwritten. If the server
        ' did not hold it, it is loaded here first.
        If DbHasToBeReloaded Then
            If Not DBalreadyLoadedByServer Then
                BEng_DB.BDB_Add(curDbName, False)
                If Not BEng_DB.DTBs.ContainsKey(curDbName) Then
                    ' Leaving through Exit Sub inside the Try still runs the Finally block, so the
                    ' settings are restored and the temp zip is deleted, but the image is not
                    ' applied.
                    Exit Sub
                End If
            End If
            oStm.oDtb = BEng_DB.DTBs(curDbName)


            'Cancellazione entita'
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "ENTDELETE" Then
                    Try
                        ToLog = String.Empty
                        ' The argument indexes EntTbl, and DDe(...).est supplies the label. The
                        ' label is read before the action, so a failure in the action is still
                        ' logged under the entity's name.
                        ToLog = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Integer.Parse(cmd.Substring(9)))).est
                        ' A fresh session carrying the database name is attached before GENdelENT
                        ' runs on it.
                        oStm.SessionDTB = New clsSessionDTB()
                        oStm.SessionDTB.DbNam = oStm.oDtb.DbNam
                        BEng_DB.GENdelENT(oStm, oStm.oDtb.EntTbl(Integer.Parse(cmd.Substring(9))))
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                    End Try
                End If
            Next

            'Pulizia entita'
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "ENTCLR_ME" Then
                    Try
                        ToLog = String.Empty
                        ToLog = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Integer.Parse(cmd.Substring(9)))).est
                        ' Passing False clears the entity itself. The CUBCLRVRS loop below makes
                        ' the same call with True, and its log text describes that as clearing all
                        ' cubes related to the entity.
                        BEng_DB.GENclrENT(oStm, oStm.oDtb.EntTbl(Integer.Parse(cmd.Substring(9))), False)
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                    End Try
                End If
            Next

            'Pulizia  tutti Cubi di una entita'
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "CUBCLRVRS" Then
                    Try
                        Dim ident As Short = oStm.oDtb.EntTbl(Integer.Parse(cmd.Substring(9)))
                        ToLog = String.Empty
                        ToLog = String.Concat("Clear all Cubes related to {", oStm.oDtb.DDe(ident).est, "}")
                        BEng_DB.GENclrENT(oStm, oStm.oDtb.EntTbl(Integer.Parse(cmd.Substring(9))), True)
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                    End Try
                End If
            Next

            'Pulizia singolo cubo
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "CUBCLR_ME" Then
                    ' The argument packs the entity index and the version, e.g. 12003 gives entity
                    ' 12 and version 3.
                    Dim HereIdx As Integer = Integer.Parse(cmd.Substring(9))
                    Dim HereEntIdx As Integer = HereIdx \ 1000
                    Dim HereVersion As Short = CShort(HereIdx Mod 1000)
                    ' This is a linear scan of DDv from 1 to DDvNr. Exit For stops after the first
                    ' matching version, whether it succeeds or fails. If no entry matches, nothing
                    ' is logged for the command.
                    For i As Short = 1 To oStm.oDtb.DDvNr
                        If oStm.oDtb.DDv(i).idx = HereEntIdx AndAlso oStm.oDtb.DDv(i).ver = HereVersion Then
                            Try
                                ToLog = String.Empty
                                ToLog = String.Concat(oStm.oDtb.DDv(i).est, " [Version:", HereVersion.ToString(), "]")
                                oStm.oDtb.DDv(i).InitializeBAR5(oStm, True, True, False, False, -1, False)
                                DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                                Exit For
                            Catch ex As Exception
                                DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                                Exit For
                            End Try
                        End If
                    Next
                End If
            Next

            'cancella relazioni
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "RELCLROFF" Then
                    Dim HereIdx As Integer = Integer.Parse(cmd.Substring(9))
                    ' Uses the same packing as CUBCLR_ME: 5007 gives EntTbl key 5 and relation
                    ' offset 7. If the key is absent, the command is skipped without a log line.
                    If oStm.oDtb.EntTbl.Contains(CShort(HereIdx \ 1000)) Then
                        Dim HereEnt As Short = oStm.oDtb.EntTbl(HereIdx \ 1000)
                        Dim HereOffs As Short = CShort(HereIdx Mod 1000)
                        ToLog = String.Empty
                        ToLog = oStm.oDtb.DDe(HereEnt).est
                        'trova relazione
                        For i As Short = 1 To oStm.oDtb.DDrNr
                            ' The matched relation only adds the other entity's name to the log
                            ' label, as "Entity/Other". When nothing matches, the label is just
                            ' the entity name.
                            If oStm.oDtb.DDr(i).idxl = HereIdx AndAlso oStm.oDtb.DDr(i).offs = HereIdx Then
                                ToLog = String.Format("{0}/{1}", ToLog,
                                                      oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(i).idxm)).est)
                                Exit For
                            End If
                        Next
                        ' The relation is cleared only when the ENT array and its entry exist and
                        ' the entity has items. Otherwise the command is logged as Failed without
                        ' any attempt.
                        If (Not IsNothing(oStm.oDtb.ENT)) AndAlso (Not IsNothing(oStm.oDtb.ENT(HereEnt))) AndAlso (oStm.oDtb.ENT(HereEnt).GetItemNr > 0) Then
                            Try
                                oStm.oDtb.ENT(HereEnt).BMaintainClearRel(oStm, HereOffs)
                                DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                            Catch ex As Exception
                                DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                            End Try
                        Else
                            DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                        End If
                    End If
                End If
            Next
        End If

        ' The database is unloaded whether or not it was loaded above, including a copy the server
        ' held itself. Removal sits in Finally so the key leaves DTBs even when teardown throws.
        If BEng_DB.DTBs.ContainsKey(curDbName) Then
            Try
                oStm.oDtb = Nothing
                BEng_DB.DTBs(curDbName).ENT = Nothing
                BEng_DB.DTBs(curDbName).DDv.Clear()
                BEng_DB.DTBs(curDbName).DDv = Nothing
                BEng_DB.DTBs(curDbName) = Nothing
            Catch ex As Exception

            Finally
                Try
                    BEng_DB.DTBs.Remove(curDbName)
                Catch ex As Exception

                End Try
            End Try
        End If


        ' The incoming stream is copied to the temp file in 1024-byte chunks until Read returns 0,
        ' which marks the end of the stream.
        Dim numBytesReceived As Integer
        Dim myClientData As Byte()

            Using myStream As New FileStream(myZipFile, FileMode.Create)
                ReDim myClientData(1023)
                Do
                    numBytesReceived = DbFile.Stream.Read(myClientData, 0, myClientData.Length)
                    If numBytesReceived = 0 Then
                        Exit Do
                    End If
                    myStream.Write(myClientData, 0, numBytesReceived)
                Loop
            End Using
            Dim curPath As String = BoardSharedStructures.ServerSettings.Default.BoardPath
            ' The target folder is BoardPath\Board\Database\<name>.hbmp, and the unzip below
            ' writes into it.
            curPath = Path.Combine(curPath, "Board\Database\" & curDbName & ".hbmp")
            ZipperBEngUtils.ZipperCapsuleUnzip(myZipFile, curPath)


            'Formato
            For Each cmd As String In Commands
                ' If the image carries EntitiesFormat.dat at the folder root, it is moved into
                ' Tools, replacing any copy there. Exit For makes the move happen once, however
                ' many format commands exist. TRPDbImageGet copies it back to the root before
                ' zipping.
                If cmd.Substring(0, 9) = "FMTCREATE" OrElse cmd.Substring(0, 9) = "FMTDELETE" Then
                    If File.Exists(String.Concat(curPath, "\EntitiesFormat.dat")) Then
                        MkFolder(String.Concat(curPath, "\Tools"), False)
                        File.Copy(String.Concat(curPath, "\EntitiesFormat.dat"),
                                  String.Concat(curPath, "\Tools\EntitiesFormat.dat"), True)
                        File.Delete(String.Concat(curPath, "\EntitiesFormat.dat"))
                    End If
                    Exit For
                End If
            Next

            'Espressioni
            For Each cmd As String In Commands
                ' Same move as above for Expressions.dat, triggered by the expression commands.
                If cmd.Substring(0, 9) = "EXPCREATE" OrElse cmd.Substring(0, 9) = "EXPDELETE" Then
                    If File.Exists(String.Concat(curPath, "\Expressions.dat")) Then
                        MkFolder(String.Concat(curPath, "\Tools"), False)
                        File.Copy(String.Concat(curPath, "\Expressions.dat"),
                                  String.Concat(curPath, "\Tools\Expressions.dat"), True)
                        File.Delete(String.Concat(curPath, "\Expressions.dat"))
                    End If
                    Exit For
                End If
            Next

            ' These loops, down to PROCEDURE, perform no action. The matching content comes with
            ' the unzipped files, and the loops only write the command and its argument to the
            ' log.
            For Each cmd As String In Commands
                Select Case cmd.Substring(0, 9)
                    Case "DREAD_NEW", "DREAD_DLT", "DREAD_CHN"
                        Try
                            ToLog = String.Empty
                            ToLog = cmd.Substring(9)
                            DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                        Catch ex As Exception
                            DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                        End Try
                End Select
            Next
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "ENTCREATE" Then
                    Try
                        ToLog = String.Empty
                        ToLog = cmd.Substring(9)
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    End Try
                End If
            Next
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "FMTCREATE" OrElse cmd.Substring(0, 9) = "FMTDELETE" Then
                    Dim HereFmtName As String = cmd.Substring(9).Trim()
                    Try
                        ToLog = String.Empty
                        ToLog = cmd.Substring(9)
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    End Try
                End If
            Next
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "VERCREATE" OrElse cmd.Substring(0, 9) = "VERDELETE" Then
                    Try
                        ToLog = String.Empty
                        ToLog = cmd.Substring(9)
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    End Try
                End If
            Next
            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "EXPCREATE" OrElse cmd.Substring(0, 9) = "EXPDELETE" Then
                    Dim HereExpName As String = cmd.Substring(9).Trim()
                    Try
                        ToLog = String.Empty
                        ToLog = cmd.Substring(9)
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    End Try
                End If
            Next

            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "RULES_UPD" Then
                    ToLog = ""
                    ToLog = cmd.Substring(9)
                    Try
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                    End Try
                End If
            Next

            For Each cmd As String In Commands
                If cmd.Substring(0, 9) = "PROCEDURE" Then
                    ToLog = cmd.Substring(9)
                    Try
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                    Catch ex As Exception
                        DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                    End Try
                End If
            Next

            ' The database is reloaded only when a command needs a live database after extraction.
            If IsTempLoaded Then

                ' When the server held the database, its own settings are put back first, so the
                ' reloaded instance uses them. A database loaded only for this step keeps the
                ' forced settings.
                If DBalreadyLoadedByServer Then
                    BoardSharedStructures.ServerSettings.Default.SavingPolicy = OldSavingPolicy
                    BoardSharedStructures.ServerSettings.Default.InMemory = OldInMemory
                End If
                BEng_DB.BDB_Add(curDbName, False)

                oStm.oDtb = BEng_DB.DTBs(curDbName)
                ' Builds the session state used by the reads, relation resets and sums below:
                ' security profile, screen, results layout, selection flags sized by TreeNr, a
                ' reset selection and opened entities.
                oStm.SessionDTB = New clsSessionDTB()
                oStm.SessionDTB.oSct.Profile = BEng_Security.PITAGORA()
                oStm.SessionDTB.oScr.Initialize()
                oStm.oLay = GetMyLayout(oStm, (CShort(LayoutTypeEnum.RESULTS)))
                ReDim oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.TreeNr)
                oStm.SessionDTB.oSel.SelEnt = 0
                BEng_DB.BDB_SessionOpenENT(oStm)
                SelectModule.SelResetAll(oStm, True)

                'RELRESET
                For Each cmd As String In Commands
                    If cmd.Substring(0, 9) = "REL_RESET" Then
                        ' Uses the same entity/offset packing as RELCLROFF, e.g. 5007 gives EntTbl
                        ' key 5 and offset 7.
                        Dim HereIdx As Integer = Integer.Parse(cmd.Substring(9))
                        Dim HereEnt As Short = oStm.oDtb.EntTbl(HereIdx \ 1000)
                        Dim HereOffs As Short = CShort(HereIdx Mod 1000)
                        ToLog = String.Empty
                        ToLog = oStm.oDtb.DDe(HereEnt).est
                        For i As Short = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(i).idxl = HereIdx AndAlso oStm.oDtb.DDr(i).offs = HereIdx Then
                                ToLog = String.Format("{0}/{1}", ToLog,
                                                      oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(i).idxm)).est)
                                Exit For
                            End If
                        Next
                        Try
                            ' The relation definition is added again, and its data is then cleared
                            ' only for entities whose idxOriginal is 0.
                            BEng_DB.DTBdfnRELadd(oStm, HereEnt, HereOffs)
                            If (oStm.oDtb.DDe(HereEnt).idxOriginal = 0) Then
                                oStm.oDtb.ENT(HereEnt).BMaintainClearRel(oStm, HereOffs)
                            End If

                            DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                        Catch ex As Exception
                            DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                        End Try
                    End If
                Next

                ' DREADEXEC runs in two passes: this one runs the protocols whose fields reference
                ' no cubes, and the next loop runs those that do, so every non-cube read completes
                ' first.
                For Each cmd As String In Commands
                    If cmd.Substring(0, 9) = "DREADEXEC" Then
                        Dim HereIdx As Integer = Integer.Parse(cmd.Substring(9))
                        Dim HereFilename As String
                        Dim HereFReadProt As Integer
                        Dim HereReadProtType As DataReadProtocolType

                        If (Not DReadHasCubes(oStm, HereIdx)) Then
                            ' The argument picks the protocol kind by range: 10005 gives Entities
                            ' with protocol 5, and 42 gives EntityDependents with protocol 42.
                            If (HereIdx > 10000 And HereIdx < 20000) Then
                                HereReadProtType = DataReadProtocolType.Entities
                                HereFReadProt = HereIdx - 10000
                            Else
                                If (HereIdx > 0 And HereIdx < 10000) Then
                                    HereReadProtType = DataReadProtocolType.EntityDependents
                                    HereFReadProt = HereIdx
                                End If
                            End If
                            HereFilename = "all"

                            Dim RW As New ClientRequestWithFilters
                            Try
                                ToLog = ""
                                ToLog = String.Concat(HereReadProtType.ToString(), " ", HereFReadProt.ToString())
                                FLWDataRead(oStm, RW, HereFReadProt, HereReadProtType, HereFilename, False, False, False)
                                ' After a successful read, the log label is rebuilt from the
                                ' reader's title and the file it selected, both taken from
                                ' oStm.oFrx.
                                ToLog = String.Concat(HereReadProtType.ToString(), " ", oStm.oFrx.ReaderProt.TITLE,
                                                      ":", oStm.oFrx.Stats.SelectedFile)
                                DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                            Catch ex As Exception
                                DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                            End Try
                        End If
                    End If
                Next

                For Each cmd As String In Commands
                    If cmd.Substring(0, 9) = "DREADEXEC" Then
                        Dim HereIdx As Integer = Integer.Parse(cmd.Substring(9))
                        Dim HereFilename As String
                        Dim HereFReadProt As Integer
                        Dim HereReadProtType As DataReadProtocolType

                        If DReadHasCubes(oStm, HereIdx) Then
                            If (HereIdx > 10000 And HereIdx < 20000) Then
                                HereReadProtType = DataReadProtocolType.Entities
                                HereFReadProt = HereIdx - 10000
                            Else
                                If (HereIdx > 0 And HereIdx < 10000) Then
                                    HereReadProtType = DataReadProtocolType.EntityDependents
                                    HereFReadProt = HereIdx
                                End If
                            End If
                            HereFilename = "all"

                            Dim RW As New ClientRequestWithFilters
                            Try
                                ToLog = ""
                                ToLog = String.Concat(HereReadProtType.ToString(), " ", HereFReadProt.ToString())
                                FLWDataRead(oStm, RW, HereFReadProt, HereReadProtType, HereFilename, False, False, False)
                                ToLog = String.Concat(HereReadProtType.ToString(), " ", oStm.oFrx.ReaderProt.TITLE,
                                                      ":", oStm.oFrx.Stats.SelectedFile)
                                DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                            Catch ex As Exception
                                DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                            End Try
                        End If
                    End If
                Next

                For Each cmd As String In Commands
                    If cmd.Substring(0, 9) = "CUBVALIGN" Then

                        Dim HereIdx As Integer = Integer.Parse(cmd.Substring(9))
                        Dim HereEntIdx As Integer = HereIdx \ 1000
                        Dim HereVersion As Short = CShort(HereIdx Mod 1000)
                        For i As Short = 1 To oStm.oDtb.DDvNr
                            If oStm.oDtb.DDv(i).idx = HereEntIdx AndAlso oStm.oDtb.DDv(i).ver = HereVersion Then
                                Dim CadOk As Boolean

                                Try
                                    ToLog = ""
                                    ToLog = String.Concat(oStm.oDtb.DDv(i).est, " [Version:", HereVersion.ToString(),
                                                          "]")
                                    ' JOBdoSum runs on the matched version index i, and its
                                    ' Boolean result is logged as the outcome instead of a fixed
                                    ' Done.
                                    CadOk = JOB_00.JOBdoSum(oStm, 0, "", i, False, , True)
                                    DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, CadOk)
                                    Exit For
                                Catch ex As Exception
                                    DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                                    Exit For
                                End Try
                            End If
                        Next
                    End If
                Next

                For Each cmd As String In Commands
                    If cmd.Substring(0, 9) = "FILE__DLT" Then
                        Try
                            ToLog = ""
                            ToLog = cmd.Substring(9)
                            ' The argument is resolved against the database folder. The base gets
                            ' a trailing separator so that a sibling such as "X.hbmpOld" does not
                            ' pass the prefix test for "X.hbmp".
                            Dim HereTarget As String = Path.GetFullPath(Path.Combine(curPath, cmd.Substring(9)))
                            Dim HereBase As String = Path.GetFullPath(curPath).TrimEnd(Path.DirectorySeparatorChar) &
                                                     Path.DirectorySeparatorChar
                            ' A path that resolves outside the folder, e.g. "..\file", raises the
                            ' exception, which the Catch turns into a Failed log line with nothing
                            ' deleted.
                            If Not HereTarget.StartsWith(HereBase, StringComparison.OrdinalIgnoreCase) Then
                                Throw New UnauthorizedAccessException(HereTarget)
                            End If
                            FileKill(HereTarget)
                            DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, True)
                        Catch ex As Exception
                            DbTransportLogAdd(LogFile, cmd.Substring(0, 9), ToLog, False)
                        End Try
                    End If
                Next
                ResetDDeDirty(oStm, 0)
            End If


            ' A database loaded only for this transport is unloaded again, the same way as before
            ' extraction.
            If BEng_DB.DTBs.ContainsKey(curDbName) And Not (DBalreadyLoadedByServer) Then

                Try
                    oStm.oDtb = Nothing
                    BEng_DB.DTBs(curDbName).ENT = Nothing
                    BEng_DB.DTBs(curDbName).DDv.Clear()
                    BEng_DB.DTBs(curDbName).DDv = Nothing
                    BEng_DB.DTBs(curDbName) = Nothing
                Catch ex As Exception

                Finally
                    Try
                        BEng_DB.DTBs.Remove(curDbName)
                    Catch ex As Exception

                    End Try
                End Try
            End If
            ' A database the server held, but which is no longer in DTBs because no reload
            ' happened, is loaded back so the server ends with the new image.
            If Not (BEng_DB.DTBs.ContainsKey(curDbName)) And DBalreadyLoadedByServer Then
                BEng_DB.BDB_Add(curDbName, False)
            End If
        Finally
            ' Runs on every exit path, including the early Exit Sub and any exception: it removes
            ' the temp zip and restores both server settings.
            If File.Exists(myZipFile) Then
                File.Delete(myZipFile)
            End If
            BoardSharedStructures.ServerSettings.Default.SavingPolicy = OldSavingPolicy
            BoardSharedStructures.ServerSettings.Default.InMemory = OldInMemory
        End Try
    End Sub

    ''' <summary>
    ''' Ritorna uno zip della database.
    ''' </summary>
    ''' <param name="DBRequest">Richiesta di Dbfile</param>
    Public Function TRPDbImageGet(DBRequest As DatabaseFileRequest) As DatabaseFileInfo

        ' The temp file holds the zip only until the bytes are copied into memory. The Finally
        ' block deletes it after the Using has closed it.
        Dim myZipFile As String = Path.GetTempFileName()
        Try
            Dim curPath As String = BoardSharedStructures.ServerSettings.Default.BoardPath
            curPath = Path.Combine(curPath, "Board\Database\" & DBRequest.Database & ".hbmp")

            ' The copies of Expressions.dat and EntitiesFormat.dat kept in Tools are placed at the
            ' folder root, so that root-level patterns include them. This mirrors the move back
            ' into Tools in TRPDbImageSet.
            If (New DirectoryInfo(curPath & "\Tools").Exists) Then
                If (New FileInfo(curPath & "\Tools\Expressions.dat").Exists) Then
                    File.Copy(curPath & "\Tools\Expressions.dat", curPath & "\Expressions.dat", True)
                End If
                If (New FileInfo(curPath & "\Tools\EntitiesFormat.dat").Exists) Then
                    File.Copy(curPath & "\Tools\EntitiesFormat.dat", curPath & "\EntitiesFormat.dat", True)
                End If
            End If

            Dim FileNames As New List(Of String)
            ' Each entry in Files is a GetFiles search pattern applied to the top folder only.
            ' Patterns that overlap add the same path more than once.
            For Each filespec In DBRequest.Files
                FileNames.AddRange(Directory.GetFiles(curPath, filespec))
            Next

            ZipperBEngUtils.ZipperCapsuleZipListOfFiles(FileNames, myZipFile, "", curPath)
            ' Lines from Common\DbChanges.log, written by DbManagerLog, travel with the image.
            ' They are attached only when the folder and the file exist.
            Dim LogPath As String = Path.Combine(curPath, "Common")
            Dim Log As New List(Of String)
            If Directory.Exists(LogPath) Then
                Dim LogFilePath As String = Path.Combine(LogPath, "DbChanges.log")
                If FileExists(LogFilePath) Then
                    Log.AddRange(BoardAsyncLogger.GetLogLines(LogFilePath, False))
                End If
            End If
            Using s As Stream = File.OpenRead(myZipFile)

                ' The whole zip is read into memory because the temp file is deleted before the
                ' caller consumes the returned stream.
                Dim bytes(CInt(s.Length - 1)) As Byte
                s.Read(bytes, 0, bytes.Length)
                Dim myStream As New MemoryStream(bytes)
                Return New DatabaseFileInfo(DBRequest.Database, myStream, myStream.Length, Log)
            End Using
        Finally
            If File.Exists(myZipFile) Then
                File.Delete(myZipFile)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Returns Nothing when the lookup throws, for example when the name is not loaded. Any
    ''' exception from the indexer is swallowed.
    ''' </summary>
    Function TransporterGetDB(DbName As String) As oDtbType
        Dim myDtb As oDtbType = Nothing
        Try
            myDtb = BEng_DB.DTBs(DbName)
        Catch ex As Exception
        End Try
        Return myDtb
    End Function

    ''' <summary>
    ''' Builds a map from file name to (size, last write time) for SP*.bms and V*.bm5 in the
    ''' database folder and E_*.* in its Vectors subfolder. A missing database folder gives an empty
    ''' map.
    ''' </summary>
    Public Function TRPGetDbListOfFiles(ByVal DbName As String) As GenericSerializableHashtable(Of String, TypedPair(Of Integer, Date))
        Dim answer As New GenericSerializableHashtable(Of String, TypedPair(Of Integer, Date))
        Dim t As String = BoardSharedStructures.ServerSettings.Default.BoardPath
        Dim tpath As New DirectoryInfo(Path.Combine(t, "Board\Database\" & DbName & ".hbmp"))

        If tpath.Exists Then
            For Each curfile As String In Directory.GetFiles(tpath.FullName, "SP*.bms")
                Dim rfile As New FileInfo(curfile)
                answer.Add(rfile.Name, New TypedPair(Of Integer, Date)(rfile.Length, rfile.LastWriteTime))
            Next

            For Each Cfile As String In Directory.GetFiles(tpath.FullName, "V*.bm5")
                Dim rfile As New FileInfo(Cfile)
                answer.Add(rfile.Name, New TypedPair(Of Integer, Date)(rfile.Length, rfile.LastWriteTime))
            Next
            ' Only the E_ files are searched in Vectors. The earlier patterns cover the database
            ' folder itself.
            tpath = New DirectoryInfo(tpath.FullName & "\Vectors\")
            For Each cfile As String In Directory.GetFiles(tpath.FullName, "E_*.*")
                Dim rfile As New FileInfo(cfile)
                answer.Add(rfile.Name, New TypedPair(Of Integer, Date)(rfile.Length, rfile.LastWriteTime))
            Next
        End If
        Return answer
    End Function

    ''' <summary>
    ''' Appends one tab-delimited line, "yyyyMMdd HH:mm:ss", change kind and user name, to
    ''' Common\DbChanges.log, the log that TRPDbImageGet sends along with an image. Every exception
    ''' is swallowed.
    ''' </summary>
    Public Sub DbManagerLog(oStm As oStmType, TRBDbChange As TRPDbChangesEnum)
        Try

            Dim LogPath As String = Path.Combine(oStm.oDtb.pathDbNam, "Common")
            ' Nothing is logged when the Common folder cannot be created.
            If Not MkFolder(LogPath, False) Then Return
            Dim LogFilePath As String = Path.Combine(LogPath, "DbChangesDetail.log")
            ' When DbChangesDetail.log exists, it is deleted together with DbChanges.log, so the
            ' new line starts a fresh change log.
            If FileExists(LogFilePath) Then
                FileKill(LogFilePath)
                LogFilePath = Path.Combine(LogPath, "DbChanges.log")
                FileKill(LogFilePath)
            End If

            LogFilePath = Path.Combine(LogPath, "DbChanges.log")

            Dim LogString As New System.Text.StringBuilder
            Z_Common.TabDelimitedStringBuilder(LogString, Format(Today, "yyyyMMdd") _
                & " " & Format(TimeOfDay, "HH:mm:ss"))
            Z_Common.TabDelimitedStringBuilder(LogString, TRBDbChange.ToString())
            Z_Common.TabDelimitedStringBuilder(LogString, oStm.oUsr.UserName)
            BoardAsyncLogger.Log(LogFilePath, LogString.ToString(), False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes any earlier DbTransport.log, so each transport run starts its own log. It writes a
    ''' header of date, time and user followed by a line of 55 dashes, and returns the path that
    ''' DbTransportLogAdd appends to.
    ''' </summary>
    Public Function DbTransportLogInitialize(DbNam As String, UserName As String) As String
        Dim LogPath As String = Path.Combine(BEng_DB.pathBASE & "\Database\" & DbNam & ".hbmp\", "Common")
        MkFolder(LogPath, False)
        Dim LogFilePath As String = Path.Combine(LogPath, "DbTransport.log")
        FileKill(LogFilePath)
        Dim LogString As String = String.Concat(
                                        Format(Today, "yyyyMMdd") & " " &
                                        Format(TimeOfDay, "HH:mm:ss"), vbTab, UserName
                                    )
        BoardAsyncLogger.Log(LogFilePath, LogString & vbCrLf & New String("-"c, 55), False)

        Return LogFilePath
    End Function

    ''' <summary>
    ''' Writes "CODE&lt;tab&gt;Done|Failed&lt;tab&gt;description" synchronously with AppendAllText,
    ''' which creates the file if needed. No exception is caught here, so one raised while writing
    ''' reaches the caller.
    ''' </summary>
    Public Sub DbTransportLogAdd(FileName As String, ActivityCode As String, ActivityDesc As String, Success As Boolean)
        Dim TsStr As String
        If Success Then
            TsStr = "Done"
        Else
            TsStr = "Failed"
        End If

        Dim LogLine As String = String.Concat(ActivityCode, vbTab, TsStr, vbTab, ActivityDesc)
        File.AppendAllText(FileName, LogLine & vbCrLf)
    End Sub
    ''' <summary>
    ''' Any failure to read the log returns an empty string instead of throwing.
    ''' </summary>
    Public Function DbTransportLogGet(FileName As String) As String
        Dim HBMdbTrLog As String = String.Empty
        Try
            HBMdbTrLog = BoardAsyncLogger.GetLogText(FileName)
        Catch ex As Exception
            HBMdbTrLog = String.Empty
        End Try
        Return HBMdbTrLog
    End Function

    ''' <summary>
    ''' Returns True as soon as one field of the loaded protocol has an empty tipo and an nidx above
    ''' 0. TRPDbImageSet uses this to order its data reads.
    ''' </summary>
    Public Function DReadHasCubes(oStm As oStmType, HereFReadProt As Integer) As Boolean
        Dim result As Boolean = False
        For Each field As DReadField In DReadProtocols.LoadProtocol(oStm, HereFReadProt).Field
            If field.tipo = String.Empty AndAlso field.nidx > 0 Then
                result = True
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Copies the database folder to Database\_Backup under pathBASE, or to the configured
    ''' BackupDirectory when one is set. A configured directory that does not exist, or a
    ''' destination folder that cannot be created, raises BoardServerException(5014). Every
    ''' exception becomes a False result.
    ''' </summary>
    Public Function TrpBackup(oStm As oStmType, CurDbName As String) As Boolean
        Dim answer As Boolean
        Try
            Dim source As String = BEng_DB.pathBASE & "\Database\" & CurDbName & ".hbmp"
            Dim dest As String
            If String.IsNullOrEmpty(BoardSharedStructures.ServerSettings.Default.BackupDirectory) Then
                dest = BEng_DB.pathBASE & "\Database\_Backup\" & CurDbName & ".hbmp"
            Else
                If Not Directory.Exists(BoardSharedStructures.ServerSettings.Default.BackupDirectory) Then
                    Throw New BoardSharedStructures.BoardServerException(5014)
                Else
                    dest = Path.Combine(BoardSharedStructures.ServerSettings.Default.BackupDirectory, CurDbName & ".hbmp")
                End If

            End If


            MkFolder(dest, False)
            If Not Directory.Exists(dest) Then
                Throw New BoardSharedStructures.BoardServerException(5014)
            End If
            DirectoryCopy(source, dest, True, True)
            answer = True
        Catch ex As Exception
            answer = False
        End Try
        Return answer
    End Function

End Module
