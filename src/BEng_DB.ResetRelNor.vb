' Keeps the catalogue of the database in oStm.oDtb in step with its files. It deletes variable
' tables and their map files, aligns conjoint definitions with the conjoint names the variables
' require, and sets the database paths. It also reports the disk size of each variable, builds the
' data dictionary response with the session's security settings, and normalizes entity
' relationships. ResetConjoint drives the conjoint cleanup in order: mark used conjoints, define
' missing ones, delete unused ones, reload with BeDD_Load, then let ResetConjointDltDfn empty
' conjoints that only empty variables point at. Both BDB_RelNor overloads pass each relationship
' triple to BDB_RelNorDo and afterwards rebuild the entity indexes through ENTindex. Option
' Compare Text makes every string = and <> in the module case-insensitive, which also governs the
' table and conjoint name matches.
Option Compare Text
Option Explicit On

Imports System.Data.OleDb
Imports System.IO
Imports BEng.Z_Common
Imports BoardUtilities
Imports BoardSharedStructures

Partial Public Module BEng_DB

    ''' <summary>
    ''' Deletes the variable table VarTbl. VarTbl is ByRef and trimmed in place, so the caller gets
    ''' the trimmed name back. On Error Resume Next lets a missing file or a failed removal pass
    ''' silently, and the remaining steps still run.
    ''' </summary>
    Public Sub DTBdltVRB(ByVal oStm As oStmType, ByRef VarTbl As String)

        On Error Resume Next

        Dim idx As Short
        Dim DDv As DDvType

        VarTbl = Trim(VarTbl)
        ' The .bm5 file is deleted before the lookup, even when no DDv entry matches. The name is
        ' appended directly to pathDbNam, which relies on the trailing backslash that SetDbNam
        ' gives it.
        FileKill(oStm.oDtb.pathDbNam & VarTbl & ".bm5")

        ' The first entry whose tbl equals the trimmed name, ignoring case, is taken.
        For idx = 1 To oStm.oDtb.DDvNr
            If oStm.oDtb.DDv(idx).tbl = VarTbl Then
                DDv = oStm.oDtb.DDv(idx)
                Exit For
            End If
        Next idx
        If Not IsNothing(DDv) Then
            ' With tenMode 0 only the entry itself is removed. DDvNr is recomputed as Count - 1 so
            ' that the 1-based loops over DDv still stop at the last entry.
            If DDv.tenMode = 0 Then
                oStm.oDtb.DDv.Remove(DDv)
                oStm.oDtb.DDvNr = oStm.oDtb.DDv.Count - 1
            Else
                Dim hdx As Short
                ' Sliced data sits in one subfolder per map, named Map plus five digits, for
                ' example hdx 3 gives Map00003. Wildcards remove every .bmD and .bmH file that
                ' starts with the variable's name.
                For hdx = 0 To oStm.oDtb.MAPSnr0
                    FileKill(System.IO.Path.Combine(oStm.oDtb.pathDbNam, "Map" & hdx.ToString("00000"), DDv.nam & "*.bmD"))
                    FileKill(System.IO.Path.Combine(oStm.oDtb.pathDbNam, "Map" & hdx.ToString("00000"), DDv.nam & "*.bmH"))
                Next hdx
                ' Every sub-entry grouped under DDv.idx in HDDv leaves the DDv list, and then the
                ' group itself is dropped from HDDv.
                For Each SubDDv As DDvType In oStm.oDtb.HDDv(DDv.idx)
                    oStm.oDtb.DDv.Remove(SubDDv)
                    oStm.oDtb.DDvNr = oStm.oDtb.DDv.Count - 1
                Next
                oStm.oDtb.HDDv.Remove(DDv.idx)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Empties one conjoint's files. The conjoint is found by name when wIdx is 0 and by its idx
    ''' field when wIdx is positive. A negative or unmatched wIdx leaves hitCidx at 0, so only the
    ''' optional BeMaintain_DDj call has any effect.
    ''' </summary>
    Public Sub DTBdltCNJ(ByVal oStm As oStmType, ByRef wIdx As Integer, ByRef nome As String, ByRef CnjDelete As Short)

        On Error Resume Next

        Dim idx As Short
        Dim hdx As Short
        Dim hitCidx As Short

        ' CnjDelete is a Short tested as a Boolean, so any nonzero value counts, such as the -1
        ' ResetConjoint passes. The "delete" call comes before the file removal below.
        If CnjDelete Then
            BeMaintain_DDj(oStm, "delete", nome, 0, 0, 0, 0)
        End If

        If wIdx = 0 Then
            For idx = 1 To oStm.oDtb.DDjNr
                ' Both names are trimmed and compared ignoring case.
                If Trim(oStm.oDtb.DDj(idx).nam) = Trim(nome) Then
                    hitCidx = idx
                    Exit For
                End If
            Next
        ElseIf wIdx > 0 Then
            For idx = 1 To oStm.oDtb.DDjNr
                If oStm.oDtb.DDj(idx).idx = wIdx Then
                    hitCidx = idx
                    Exit For
                End If
            Next
        End If

        If hitCidx > 0 Then

            ' Locking SLK_CNJ keeps the file removal and the reset of this conjoint from
            ' interleaving with other code that holds the same lock.
            SyncLock oStm.oDtb.DDj(hitCidx).SLK_CNJ
                ' A conjoint that is not ten-mode owns the single file in FileName. A ten-mode
                ' conjoint owns one file per map, from FileNames(0) to FileNames(MAPSnr0).
                If oStm.oDtb.DDj(hitCidx).ten = False Then
                    FileKill(Trim(oStm.oDtb.DDj(hitCidx).FileName))
                Else
                    For hdx = 0 To oStm.oDtb.MAPSnr0
                        FileKill(oStm.oDtb.DDj(hitCidx).FileNames(hdx))
                    Next hdx
                End If

                ' When the definition is kept, a conjoint with IdxMax set is reset to empty with
                ' IdxMax 0 and a fresh InitializeJAR5(False), and the change is recorded through
                ' BeMaintain_DDj "jarrNr". If IdxMax is already 0, only the files go.
                If Not CnjDelete Then
                    If oStm.oDtb.DDj(hitCidx).IdxMax Then
                        oStm.oDtb.DDj(hitCidx).IdxMax = 0
                        oStm.oDtb.DDj(hitCidx).InitializeJAR5(False)
                        BeMaintain_DDj(oStm, "jarrNr", oStm.oDtb.DDj(hitCidx).nam, 0, 0, 0, 0)
                    End If
                End If
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Makes the conjoint list match the conjoint names that GetCnjNam yields for the variables,
    ''' and stores each variable's conjoint position in CNJ. A transporter skips the whole method.
    ''' </summary>
    Public Sub ResetConjoint(ByVal oStm As oStmType)

        Dim idx As Short
        Dim vdx As Short
        Dim cnjNam As String
        Dim hit As Short
        Dim Must As Short

        If IsTransporter Then Exit Sub

        For idx = 1 To oStm.oDtb.DDjNr
            ' Clearing every flag first means that after the variable pass, any conjoint still at
            ' 0 is named by no variable.
            oStm.oDtb.DDj(idx).bool = 0
        Next idx

        For vdx = 1 To oStm.oDtb.DDvNr
            cnjNam = GetCnjNam(oStm, oStm.oDtb.DDv(vdx))
            If cnjNam <> "" Then
                hit = 0
                For idx = 1 To oStm.oDtb.DDjNr
                    If Trim(oStm.oDtb.DDj(idx).nam) = Trim(cnjNam) Then
                        oStm.oDtb.DDj(idx).bool = -1
                        ' CNJ stores the position idx within DDj, not DDj.idx. ResetConjointDltDfn
                        ' later compares CNJ against that same position.
                        If oStm.oDtb.DDv(vdx).tenMode = 0 OrElse oStm.oDtb.DDv(vdx).ver = 1 Then '2411 don't wipe non-selected slice
                            oStm.oDtb.DDv(vdx).CNJ = idx
                        End If
                        hit = -1
                        Exit For
                    End If
                Next idx
                ' No conjoint has this name, so one is defined with the variable's tenMode, and
                ' Must asks for a reload afterwards.
                If hit = 0 Then
                    Must = -1
                    DTBdfnCNJtbl(oStm, cnjNam, oStm.oDtb.DDv(vdx).tenMode)
                End If
            End If
        Next vdx

        For idx = 1 To oStm.oDtb.DDjNr
            If oStm.oDtb.DDj(idx).bool = 0 Then
                Must = -1
                ' Unreferenced conjoints are deleted with CnjDelete -1, which removes their
                ' definition through BeMaintain_DDj as well as their files.
                DTBdltCNJ(oStm, oStm.oDtb.DDj(idx).idx, oStm.oDtb.DDj(idx).nam, -1)
            End If
        Next idx
        ' The reload happens before ResetConjointDltDfn runs, so that function works on the
        ' dictionary as reloaded.
        If Must Then BeDD_Load(oStm, True, Nothing)
        Must = 0
        ' Must is cleared and then replaced by the function result, so the second reload happens
        ' only when at least one conjoint was emptied.
        Must = ResetConjointDltDfn(oStm)
        If Must Then BeDD_Load(oStm, True, Nothing)

    End Sub
    ''' <summary>
    ''' Returns -1 when it emptied at least one conjoint, otherwise 0. The first pass decides which
    ''' conjoints hold data. The second pass empties each such conjoint that no non-empty variable
    ''' references through CNJ, keeping its definition.
    ''' </summary>
    Public Function ResetConjointDltDfn(ByVal oStm As oStmType) As Short

        Dim jdx As Short
        Dim hdx As Short
        Dim vdx As Short
        Dim Must As Short
        Dim cnjData() As Boolean
        Dim cnjNMfile As String

        If oStm.oDtb.DDjNr = 0 Then Return 0

        ' A slave without SparsityAutoRenew leaves conjoint data untouched.
        If IamSlaveAny AndAlso iSlaveData.SparsityAutoRenew = False Then Return 0

        ' Sized to DDjNr so that positions 1 to DDjNr are valid, and every flag starts False.
        ReDim cnjData(oStm.oDtb.DDjNr)

        For jdx = 1 To oStm.oDtb.DDjNr
            ' For a ten-mode conjoint, the first map file with non-zero length marks data. A
            ' missing map file also counts as data when IdxMax > 0. For example, if file 0 exists
            ' but is empty and file 1 is missing with IdxMax 5, the conjoint gets True at hdx 1.
            If oStm.oDtb.DDj(jdx).ten Then
                For hdx = 0 To oStm.oDtb.MAPSnr0
                    cnjNMfile = oStm.oDtb.DDj(jdx).FileNames(hdx)
                    If FileExists(cnjNMfile) Then
                        If FileLenght(cnjNMfile) > 0 Then
                            cnjData(jdx) = True
                            Exit For
                        End If
                    Else
                        If oStm.oDtb.DDj(jdx).IdxMax > 0 Then
                            cnjData(jdx) = True
                            Exit For
                        End If
                    End If
                Next
            Else
                ' For a single-file conjoint, an empty file means no data, a non-empty file means
                ' data, and a missing file means data only when IdxMax > 0.
                cnjNMfile = Trim(oStm.oDtb.DDj(jdx).FileName)
                If FileExists(cnjNMfile) Then
                    If FileLenght(cnjNMfile) = 0 Then
                        cnjData(jdx) = False
                    Else
                        cnjData(jdx) = True
                    End If
                Else
                    If oStm.oDtb.DDj(jdx).IdxMax > 0 Then
                        cnjData(jdx) = True
                        Exit For
                    End If
                End If
            End If
        Next jdx

        For jdx = 1 To oStm.oDtb.DDjNr
            If cnjData(jdx) Then
                Must = 0
                ' Must is reset for each conjoint and set as soon as one variable with CNJ equal
                ' to this position is not empty.
                For vdx = 1 To oStm.oDtb.DDvNr
                    If oStm.oDtb.DDv(vdx).CNJ = jdx Then
                        If oStm.oDtb.DDv(vdx).IsEmpty(False) = False Then
                            Must = -1
                        End If
                    End If
                    If Must Then Exit For
                Next vdx
                If Not Must Then
                    ' Assigning to the function name sets the -1 result but lets the loop continue
                    ' with the remaining conjoints.
                    ResetConjointDltDfn = -1
                    DTBdltCNJ(oStm, oStm.oDtb.DDj(jdx).idx, oStm.oDtb.DDj(jdx).nam, 0)
                End If
            End If
        Next jdx


    End Function

    ''' <summary>
    ''' Switches the module to database HereDbNam, comparing names case-insensitively. An unchanged
    ''' name leaves every path as it is. An open database is closed first only when a name was
    ''' already set.
    ''' </summary>
    Public Function SetDbNam(ByVal oStm As oStmType, ByVal HereDbNam As String, ByVal DataMartPath As String, Optional ByVal IsClustered As Boolean = False) As Boolean

        '======================================================================
        'If DataMartPAth = String.Empty then DataMArt is embedded in the DB
        '======================================================================


        If oStm.oDtb.DbNam.ToUpper <> HereDbNam.ToUpper Then
            If oStm.oDtb.DbNam <> String.Empty Then BDB_Close(oStm)

            Dim PathDB As String = pathBASE

            ' Shared storage is reset on every switch. It becomes True only for a clustered
            ' database opened by a slave that is not master, not on a private network and has a
            ' DbSharedStoragePath.
            oStm.oDtb.KLSsharedStorage = False
            If IsClustered Then

                PathDB = KLS_DbStoragePath
                If IamSlaveAny AndAlso IamMaster = False Then
                    If iSlaveData.PrivateNetwork = False Then
                        If Not String.IsNullOrEmpty(iSlaveData.DbSharedStoragePath) Then
                            oStm.oDtb.KLSsharedStorage = True
                        End If
                    End If
                End If

            End If

            oStm.oDtb.DbNam = HereDbNam

            ' An empty DataMartPath puts the database under PathDB\Database\<name>.hbmp. For
            ' example, name Sales gives pathDbNam ending in Database\Sales.hbmp\, pathDbName
            ' ending in Sales.hbmp\bm1Hdr.dat, and pathDTB equal to pathDbNam without its final
            ' backslash.
            If DataMartPath = String.Empty Then
                oStm.oDtb.pathDbName = PathDB & "\Database\" & oStm.oDtb.DbNam & ".hbmp\bm1Hdr.dat"
                oStm.oDtb.pathDbNam = PathDB & "\Database\" & oStm.oDtb.DbNam & ".hbmp\"
                oStm.oDtb.pathDTB = Left(oStm.oDtb.pathDbNam, Len(oStm.oDtb.pathDbNam) - 1)
            Else
                oStm.oDtb.pathDbName = DataMartPath + "\bm1Hdr.dat"
                ' A backslash is appended because DTBdltVRB and VrbSizing add file names directly
                ' onto pathDbNam.
                oStm.oDtb.pathDbNam = DataMartPath + "\"
                oStm.oDtb.pathDTB = DataMartPath
            End If
        End If

    End Function

    ''' <summary>
    ''' Maps each variable idx from 1 to BeXmlHDR.IdxDDv to a CubeSize holding its size in KB and a
    ''' display text. Idx values with no matching variable get no entry, and any exception returns
    ''' Nothing instead of a partial table.
    ''' </summary>
    Public Function VrbSizing(ByVal oStm As oStmType) As GenericSerializableHashtable(Of Integer, CubeSize)

        Dim hdx As Integer
        Dim vdx As Integer
        Dim idx As Integer
        Dim cdx As Integer
        Dim FileLen As Double
        Dim totSize As Double
        Dim dimNr As Decimal
        Dim dimVol As Decimal
        Dim DenseMust As Short
        Dim hyVerNr As Short
        Dim sVerNr As String
        Dim sDenseSparse_Table As String
        Dim TblFilename As String
        Dim TlbSizeTable As New GenericSerializableHashtable(Of Integer, CubeSize)

        totSize = 0
        Try
            For vdx = 1 To oStm.oDtb.BeXmlHDR.IdxDDv
                For idx = 1 To oStm.oDtb.DDvNr
                    If oStm.oDtb.DDv(idx).idx = vdx Then
                        sVerNr = Trim(oStm.oDtb.DDv(idx).nam)
                        FileLen = 0
                        totSize = 0
                        DenseMust = 0
                        hyVerNr = 0
                        If oStm.oDtb.DDv(idx).tenMode > 0 Then
                            ' Sliced variables add up both the D and H map files of every
                            ' sub-variable in HDDv across all maps, in KB.
                            For Each WS As DDvType In oStm.oDtb.HDDv(oStm.oDtb.DDv(idx).idx)
                                For hdx = 0 To oStm.oDtb.MAPSnr0
                                    TblFilename = WS.MAPSfilenameD(hdx)
                                    If FileExists(TblFilename) Then
                                        FileLen = FileSystem.FileLen(TblFilename)
                                        totSize += FileLen / 1024
                                    End If
                                    TblFilename = WS.MAPSfilenameH(hdx)
                                    If FileExists(TblFilename) Then
                                        FileLen = FileSystem.FileLen(TblFilename)
                                        totSize += FileLen / 1024
                                    End If
                                Next
                            Next
                        Else
                            ' The first Dir call, made with a pattern, returns the first file that
                            ' starts with the variable name. Each later parameterless Dir call
                            ' continues that same enumeration until it returns an empty string.
                            Dim DirPattern As String = oStm.oDtb.pathDbNam & sVerNr & "*.*"
                            TblFilename = String.Empty
                            TblFilename = FileSystem.Dir(DirPattern, FileAttribute.Normal)
                            If TblFilename <> "" Then
                                TblFilename = oStm.oDtb.pathDbNam & TblFilename
                                FileLen = FileSystem.FileLen(TblFilename)
                                totSize = FileLen / 1024

                                Do
                                    TblFilename = String.Empty
                                    TblFilename = FileSystem.Dir()
                                    If TblFilename <> "" Then
                                        TblFilename = oStm.oDtb.pathDbNam & TblFilename
                                        FileLen = FileSystem.FileLen(TblFilename)
                                        totSize += FileLen / 1024
                                    End If
                                Loop Until TblFilename = String.Empty
                            End If

                            ' dimVol multiplies the dmx of the non-isj dimensions from 2 to nrd-1
                            ' by a factor for the last dimension. That factor is its xMax, or its
                            ' dmx when xMax is 0 or its idx is above 10. dimNr multiplies the dmx
                            ' of every isj dimension. For example, dim 1 isj with dmx 200, dim 2
                            ' with dmx 10 and dim 3 with xMax 5 give dimVol 50 and dimNr 200.
                            If oStm.oDtb.DDv(idx).prot = 0 Then
                                dimVol = 1
                                If oStm.oDtb.DDv(idx).Dims.isj(oStm.oDtb.DDv(idx).Dims.nrd) = False Then
                                    If oStm.oDtb.DDe(oStm.oDtb.DDv(idx).Dims.DDe(oStm.oDtb.DDv(idx).Dims.nrd)).xMax = 0 Or oStm.oDtb.DDe(oStm.oDtb.DDv(idx).Dims.DDe(oStm.oDtb.DDv(idx).Dims.nrd)).idx > 10 Then 'ricorda che sono qua prima di azzerare xMax
                                        dimVol = oStm.oDtb.DDe(oStm.oDtb.DDv(idx).Dims.DDe(oStm.oDtb.DDv(idx).Dims.nrd)).dmx
                                    Else
                                        dimVol = oStm.oDtb.DDe(oStm.oDtb.DDv(idx).Dims.DDe(oStm.oDtb.DDv(idx).Dims.nrd)).xMax
                                    End If
                                End If
                                For cdx = 2 To oStm.oDtb.DDv(idx).Dims.nrd - 1
                                    If oStm.oDtb.DDv(idx).Dims.isj(cdx) = False Then
                                        dimVol = dimVol * (oStm.oDtb.DDe(oStm.oDtb.DDv(idx).Dims.DDe(cdx)).dmx)
                                    End If
                                Next cdx
                                dimNr = 1
                                For cdx = 1 To oStm.oDtb.DDv(idx).Dims.nrd
                                    If oStm.oDtb.DDv(idx).Dims.isj(cdx) = True Then
                                        dimNr = dimNr * (oStm.oDtb.DDe(oStm.oDtb.DDv(idx).Dims.DDe(cdx)).dmx)
                                    End If
                                Next cdx
                                ' The limit sits just below Decimal's maximum of about 7.92E28. A
                                ' product that goes past Decimal's range throws, and the call then
                                ' returns Nothing.
                                If dimVol > 79000000000000000000000000000D And hyVerNr = 0 Then
                                    DenseMust = 1
                                    hyVerNr = oStm.oDtb.DDv(idx).ver
                                ElseIf dimNr > 79000000000000000000000000000D And hyVerNr = 0 Then
                                    DenseMust = 2
                                    hyVerNr = oStm.oDtb.DDv(idx).ver
                                End If
                            End If
                        End If

                        Dim sizeElementInfo As New CubeSize
                        ' A flagged variable shows Sparsity or Over with its version, and Size
                        ' then holds that version number rather than a size. Otherwise Size stays
                        ' in KB, and text above 1024 KB is shown in Mb, for example 2048 KB gives
                        ' "2.0 Mb".
                        If hyVerNr > 0 Then
                            If DenseMust = 2 Then
                                sDenseSparse_Table = "Sparsity [v." & Format(hyVerNr, "000") & "]"
                            Else
                                sDenseSparse_Table = "Over [v." & Format(hyVerNr, "000") & "]"
                            End If
                            sizeElementInfo.Size = hyVerNr
                        Else
                            If totSize > 1024 Then
                                sDenseSparse_Table = Format(totSize / 1024, "0.0 Mb")
                                sizeElementInfo.Size = CLng(totSize)
                            Else
                                sDenseSparse_Table = Format(totSize, "0.0 Kb")
                                sizeElementInfo.Size = CLng(totSize)
                            End If
                        End If
                        sizeElementInfo.FormattedSize = sDenseSparse_Table
                        TlbSizeTable.Add(vdx, sizeElementInfo)
                        Exit For
                    End If
                Next idx
            Next vdx
            Return TlbSizeTable
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the dictionary changes since the client's CacheVersion, together with the access
    ''' rights that DDChangedAsk does not carry.
    ''' </summary>
    Public Function BDB_GetDD(ByVal oStm As oStmType, ByVal Request As ClientRequest) As ServerResponse

        Dim _serverResponse As New ServerResponse()

        _serverResponse.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)

        If Not IsNothing(oStm.oDtb) Then
            _serverResponse.DbSecuritySettings = New DbSecuritySettings()
            ' A transporter always gets profile-manager rights and write access. Otherwise PassOn
            ' 0 or 2 grants profile management, and a read-only database forces read access
            ' whatever PassDbLevel says.
            If IsTransporter Then
                _serverResponse.DbSecuritySettings.IsProfileManager = True
                _serverResponse.DbSecuritySettings.DbAccessMode = BoardSharedStructures.Security.DatabaseAccessMode.GrantWrite
            Else
                Select Case oStm.SessionDTB.oSct.PassOn
                    Case 0
                        _serverResponse.DbSecuritySettings.IsProfileManager = True
                    Case 1
                        _serverResponse.DbSecuritySettings.IsProfileManager = False
                    Case 2
                        _serverResponse.DbSecuritySettings.IsProfileManager = True
                    Case Else
                        _serverResponse.DbSecuritySettings.IsProfileManager = False
                End Select
                If oStm.oDtb.DTBisRO Then
                    _serverResponse.DbSecuritySettings.DbAccessMode = BoardSharedStructures.Security.DatabaseAccessMode.GrantRead
                Else
                    _serverResponse.DbSecuritySettings.DbAccessMode = CType(CInt(oStm.SessionDTB.oSct.PassDbLevel), BoardSharedStructures.Security.DatabaseAccessMode)
                End If
                ' Selection on a profile needs both an active PassOn above 0 and PassRangeOn.
                _serverResponse.DbSecuritySettings.HasSelectOnProfile = (oStm.SessionDTB.oSct.PassOn > 0) And oStm.SessionDTB.oSct.PassRangeOn
            End If
        End If

        ServerResponseFinalize(_serverResponse, oStm.oUsr)

        Return _serverResponse

    End Function

    ''' <summary>
    ''' Normalizes every relationship record with impl &gt; 0 and exec set. The result is True only
    ''' when every BDB_RelNorDo call succeeds. An error jumps to L0 with the result still False, and
    ''' the index rebuild for entities 11 to DDeNr runs in both cases.
    ''' </summary>
    Public Function BDB_RelNor(ByVal oStm As oStmType) As Boolean

        Dim edx As Short
        Dim idxLess As Integer
        Dim idxMore As Integer
        Dim idxImpl As Integer
        Dim RelsRun As Boolean
        Dim RelsNormal As Boolean = True

        On Error GoTo L0

        For edx = 11 To oStm.oDtb.DDeNr
            oStm.SessionDTB.oEnt(edx).Index = TYPES_DB.ENTindexEnum.idx
        Next edx

        For Each xDDr As RecordDDr In oStm.oDtb.BeXmlDDr.Records
            RelsRun = False
            If xDDr.impl > 0 AndAlso xDDr.exec Then
                RelsRun = True
                ' EntTbl turns the entity ids stored in the record into DDe positions, which
                ' BDB_RelNorDo expects.
                idxLess = oStm.oDtb.EntTbl(xDDr.lessidx)
                idxMore = oStm.oDtb.EntTbl(xDDr.moreidx)
                idxImpl = oStm.oDtb.EntTbl(xDDr.impl)
            End If
            If RelsRun Then
                RelsNormal = RelsNormal And BDB_RelNorDo(oStm, idxLess, idxMore, idxImpl)
            End If
        Next
        BDB_RelNor = RelsNormal
L0:
        On Error Resume Next
        Err.Clear()
        For edx = 11 To oStm.oDtb.DDeNr
            BEng_DD.ENTindex(oStm, edx)
        Next edx

    End Function
    ''' <summary>
    ''' Works like the parameterless overload, but over the caller's paths. A path runs when CanExec
    ''' is set, or always when the list holds exactly one path. The EntTbl lookups happen even for
    ''' paths that are skipped.
    ''' </summary>
    Public Function BDB_RelNor(ByVal oStm As oStmType, NormalizeList As List(Of NormalizationPath)) As Boolean

        Dim edx As Short
        Dim idxLess As Integer
        Dim idxMore As Integer
        Dim idxImpl As Integer
        Dim RelsRun As Boolean
        Dim RelsNormal As Boolean = True

        On Error GoTo L0

        For edx = 11 To oStm.oDtb.DDeNr
            oStm.SessionDTB.oEnt(edx).Index = TYPES_DB.ENTindexEnum.idx
        Next edx

        For Each NormPath As NormalizationPath In NormalizeList
            RelsRun = NormPath.CanExec Or NormalizeList.Count = 1
            idxLess = oStm.oDtb.EntTbl(NormPath.LessEntityIdx)
            idxMore = oStm.oDtb.EntTbl(NormPath.MoreEntityIdx)
            idxImpl = oStm.oDtb.EntTbl(NormPath.ImplicitIdx)
            If RelsRun Then
                RelsNormal = RelsNormal And BDB_RelNorDo(oStm, idxLess, idxMore, idxImpl)
            End If
        Next
        BDB_RelNor = RelsNormal
L0:
        On Error Resume Next
        Err.Clear()
        For edx = 11 To oStm.oDtb.DDeNr
            BEng_DD.ENTindex(oStm, edx)
        Next edx

    End Function

    ''' <summary>
    ''' For each member of wLess, derives its link at posMoreOnly from its link at posImpl. It looks
    ''' up the member of wImpl that the posImpl link names and copies that member's posImplOnly
    ''' link. For example, if the posImpl link is 7, member 7 of wImpl has posImplOnly 3 and the
    ''' current posMoreOnly is 5, then posMoreOnly is set to 3. Returns True even when nothing
    ''' changed, and False on any exception.
    ''' </summary>
    Public Function BDB_RelNorDo(ByVal oStm As oStmType, ByVal wLess As Integer, ByVal wMore As Integer, ByVal wImpl As Integer) As Boolean

        Dim edx As Short
        Dim rdx As Short
        Dim entMore As Integer
        Dim entImpl As Integer
        Dim sidxImpl As Integer
        Dim posImpl As Short
        Dim posMoreOnly As Short
        Dim posImplOnly As Short
        Dim MustDo As Boolean
        Dim hit As Short


        Try

            For edx = 11 To oStm.oDtb.DDeNr
                oStm.SessionDTB.oEnt(edx).Index = TYPES_DB.ENTindexEnum.idx
            Next edx
            posImpl = 0
            posImplOnly = 0
            posMoreOnly = 0
            For rdx = 1 To oStm.oDtb.DDrNr
                ' Each offset comes from the last DDr entry with the matching idxl and idxm pair.
                ' If any of the three stays 0, no member is visited, nothing is saved, and the
                ' method returns True.
                If oStm.oDtb.DDr(rdx).idxl = oStm.oDtb.DDe(wLess).idx And oStm.oDtb.DDr(rdx).idxm = oStm.oDtb.DDe(wImpl).idx Then posImpl = oStm.oDtb.DDr(rdx).offs
                If oStm.oDtb.DDr(rdx).idxl = oStm.oDtb.DDe(wImpl).idx And oStm.oDtb.DDr(rdx).idxm = oStm.oDtb.DDe(wMore).idx Then posImplOnly = oStm.oDtb.DDr(rdx).offs ' pos di Implicit nel suo prim'a entità che lo richiamaper rimuoverlo se necessario
                If oStm.oDtb.DDr(rdx).idxl = oStm.oDtb.DDe(wLess).idx And oStm.oDtb.DDr(rdx).idxm = oStm.oDtb.DDe(wMore).idx Then posMoreOnly = oStm.oDtb.DDr(rdx).offs
            Next rdx
            If posImpl > 0 And posImplOnly > 0 And posMoreOnly > 0 Then
                If wLess > 0 And wImpl > 0 And posImpl > 0 And posImplOnly > 0 And posMoreOnly > 0 Then
                    oStm.oDtb.ENT(wLess).MoveFirst(oStm)
                    ' The walk runs from MoveFirst through MoveNext until Sidx becomes 0.
                    Do While oStm.SessionDTB.oEnt(wLess).Sidx <> 0
                        hit = 0
                        If oStm.oDtb.ENT(wLess).B_RelMoreGet(oStm, posImpl) > 0 Then
                            entMore = oStm.oDtb.ENT(wLess).B_RelMoreGet(oStm, posImpl)
                            entImpl = 0
                            If oStm.oDtb.ENT(wLess).B_RelMoreGet(oStm, posMoreOnly) > 0 Then
                                entImpl = oStm.oDtb.ENT(wLess).B_RelMoreGet(oStm, posMoreOnly)
                            End If
                            oStm.oDtb.ENT(wImpl).BIdxSeek(oStm, entMore)
                            If oStm.SessionDTB.oEnt(wImpl).NoMatch = False AndAlso oStm.oDtb.ENT(wImpl).B_RelMoreGet(oStm, posImplOnly) > 0 Then
                                sidxImpl = oStm.oDtb.ENT(wImpl).B_RelMoreGet(oStm, posImplOnly)
                                hit = -1
                                If sidxImpl <> entImpl Then
                                    oStm.oDtb.ENT(wLess).B_RelMoreSet(oStm, posMoreOnly, sidxImpl)
                                    MustDo = True
                                End If
                            End If
                            ' hit is 0 or -1, so Not hit is -1 only when no link through wImpl was
                            ' found. A stale posMoreOnly link is then cleared to 0.
                            If (Not hit And oStm.oDtb.ENT(wLess).B_RelMoreGet(oStm, posMoreOnly) > 0) Then
                                oStm.oDtb.ENT(wLess).B_RelMoreSet(oStm, posMoreOnly, 0)
                                MustDo = True
                            End If
                        End If
                        oStm.oDtb.ENT(wLess).MoveNext(oStm)
                        If oStm.SessionDTB.oEnt(wLess).Sidx = 0 Then Exit Do
                    Loop
                End If
            End If
            ' After any change the entity is saved. EntsMoreSidxList is then rebuilt, but only
            ' when the entity has items and RelOffsMax > 0, with one worker per offs0 from 0 to
            ' RelOffsMax-4. For example, RelOffsMax 12 gives nine workers.
            If MustDo Then
                oStm.oDtb.ENT(wLess).ENT5saveBook(oStm, False)
                Dim wEMLXT As New List(Of THREADS.EMLXthreadClass)

                If (oStm.oDtb.ENT(wLess).GetItemNr() > 0) And (oStm.oDtb.DDe(wLess).RelOffsMax > 0) Then
                    oStm.oDtb.ENT(wLess).ClearEntsMoreSidxList()
                    Dim ThreadItemsWaitHandles As New List(Of Threading.AutoResetEvent)

                    For offs0 As Int16 = 0 To oStm.oDtb.DDe(wLess).RelOffsMax - 4

                        Dim XT As New THREADS.EMLXthreadClass(oStm.oDtb.ENT(wLess), offs0, oStm.SessionDTB.TMPloaded)
                        wEMLXT.Add(XT)

                        Dim pullWaiter As New Threading.AutoResetEvent(False)

                        ThreadItemsWaitHandles.Add(pullWaiter)
                        ' Each worker receives its AutoResetEvent as state, which is what the
                        ' waits below block on.
                        Threading.ThreadPool.QueueUserWorkItem(AddressOf XT.LoadEntsMoreSidx, pullWaiter)

                        ' Without MultiCore each worker is awaited and its handle removed at once,
                        ' so the work runs one at a time and WAIT_JOIN_HERE receives an empty
                        ' list.
                        If ServerSettings.Default.MultiCore = False Then
                            pullWaiter.WaitOne()
                            pullWaiter.Dispose()
                            ThreadItemsWaitHandles.Remove(pullWaiter)
                            pullWaiter = Nothing
                        End If
                    Next
                    WAIT_JOIN_HERE(ThreadItemsWaitHandles)

                    ' Results are added only after every worker has finished, keyed by offs0 in
                    ' queue order.
                    For Each wT As THREADS.EMLXthreadClass In wEMLXT
                        oStm.oDtb.ENT(wLess).EntsMoreSidxList.Add(wT.offs0, wT.ret)
                    Next
                End If
            End If

            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function

End Module
