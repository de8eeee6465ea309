' Runs two preparation passes for an import into cubes, both working on the oFrxType reached
' through oStm.oFrx and the session connection in oStm.SessionDTB. ReadGo2Replace064 applies only
' in Replace read mode. It scans the whole source to find which members of a key entity the
' incoming data touches, then clears only those members' cells from each replaceable cube, or
' clears whole cubes when no key entity applies. ReadGo3Nrrec counts or estimates the number of
' records and sizes the accumulation buffers from that count. Both report failure the same way: a
' message left in ODBCerror and oReadFinalize.ReadGoing set to False.
Option Explicit On
Option Strict Off

Imports BoardAdapters
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports CLST_VISIBLE_CommonTypes
Imports ADOMD = Microsoft.AnalysisServices.AdomdClient

Partial Public Module FRX_00

    ''' <summary>
    ''' Sources are a query (relational or multidimensional) in ODBC mode, otherwise a text file
    ''' read locally or over HTTP from FileName. Distinct member indexes of the key entity are
    ''' gathered in .etsub(1..nTabsub) and then turned into a selection that drives the clearing.
    ''' When the read mode is not Replace, the With block does nothing and the routine leaves
    ''' through OKOK1 without touching any cube.
    ''' </summary>
    Public Sub ReadGo2Replace064(ByVal oStm As oStmType, _
                               ByRef FileName As String, _
                   ByRef prot As Short)
        Dim HasHeaders As Boolean = True
        ' Number of filled slots in .etsub. It starts at 0, so the first ReDim Preserve makes
        ' index 1 the first entry and leaves element 0 unused.
        Dim nTabsub As Integer
        Dim i As Integer, j As Integer
        Dim ri As String
        Dim dbe As System.Data.Common.DbCommand

        Dim oFrxType As oFrxType = oStm.oFrx

        Dim ix As Short
        Dim ie As Integer
        Dim RetORIG As Short
        ' Position in Rents of the chosen key field. After ReadETL maps a row, its code is read
        ' back through ReaderFieldID(ETLowner).
        Dim ETLowner As Short

        Dim etj As Short
        Dim MsCube As TYPES_DB.DDvType

        Dim obt As oDtbType = oStm.oDtb
        On Error GoTo ErrH
        oFrxType.ODBCerror = String.Empty
        With oFrxType
            ' First pass: the first reader field whose eidx is 1, 2, 3, 6, 7 or 8 becomes the key.
            ' Its TABL, eidx, scod and wCod are copied to et, etidx, ets and etw.
            For .frI = 1 To .frE
                Select Case .Rents(.frI).eidx
                    Case 1, 2, 3, 6, 7, 8
                        .et = .Rents(.frI).TABL
                        .etidx = .Rents(.frI).eidx
                        .ets = .Rents(.frI).scod
                        .etw = .Rents(.frI).wCod
                        ETLowner = .frI
                        Exit For
                End Select
            Next
            ' The fallback pass for eidx 4, 5, 9 or 10 runs only when the first pass left et at 0.
            ' If neither pass matches, et stays 0, no source is read, and the cube loop below
            ' picks its own clearing rule.
            If .et = 0 Then
                For .frI = 1 To .frE
                    Select Case .Rents(.frI).eidx
                        Case 4, 5, 9, 10
                            .et = .Rents(.frI).TABL
                            .etidx = .Rents(.frI).eidx
                            .ets = .Rents(.frI).scod
                            .etw = .Rents(.frI).wCod
                            ETLowner = .frI
                            Exit For
                    End Select
                Next
            End If

            Dim EndETLEnabled As Boolean = False
            Dim SelCubeFound As Boolean = False
            Dim FlatREC1st As Boolean
            ' When et is 0 the whole scan is skipped and control falls straight through to
            ' PassOnCube0.
            If oFrxType.DataReadMode = DataReadModeEnum.Replace Then
                If .et > 0 Then
                    Select Case .ODBCmode
                        Case True
                            ' If the connection fails, control goes to ErrExit, which clears
                            ' ReadGoing.
                            If SKE_Main.RdbCONNECT_NCON(oStm, .ReaderProt.conName, "", "", False) Then
                                ' An RDBMStype above 50 selects the multidimensional path through
                                ' FlatMDX. Lower values use an ADO.NET command and data reader on
                                ' NCON.
                                If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                    If oFrxType.IsMeasureMD Then
                                        oFrxType.FlatMDX.GetNextChunk(oStm)
                                    Else
                                        Dim FlatREC As ADOMD.CellSet
                                        Dim comm As New ADOMD.AdomdCommand
                                        comm = oStm.SessionDTB.oCon.NCAT.CreateCommand()
                                        comm.CommandText = oStm.SessionDTB.oCon.ODBCquery
                                        comm.Connection = oStm.SessionDTB.oCon.NCAT
                                        FlatREC = comm.ExecuteCellSet
                                        oFrxType.FlatMDX.HereCELL = FlatREC
                                        ' If Initialize fails and no message was recorded yet, a
                                        ' generic one is set and control jumps to ErrH.
                                        If Not oFrxType.FlatMDX.Initialize() Then
                                            If oFrxType.ODBCerror = "" Then
                                                oFrxType.ODBCerror = "Unable to open requested Cellset"
                                                GoTo ErrH
                                            End If
                                        End If
                                    End If

                                    ' Both FlatCube and FlatRow return -2 when no row is
                                    ' available. FlatREC1st therefore says whether a current row
                                    ' exists and serves as the loop condition.
                                    If .IsMeasureMD Then
                                        FlatREC1st = ((.FlatMDX.FlatCube(oStm)) <> -2)
                                    Else
                                        FlatREC1st = ((.FlatMDX.FlatRow()) <> -2)
                                    End If
                                    ' Outside ETL mode, ets is taken as a one-based column number,
                                    ' so etw becomes its zero-based index: ets 3 gives column 2.
                                    ' For et 7 the key's type decides how codes are converted
                                    ' below (1 numeric, 3 date, 2 other). Here the type is judged
                                    ' from the current cell's value.
                                    If Not .ETLon Then
                                        .etw = .ets - 1
                                        If .et = 7 Then
                                            If IsNumeric(.FlatMDX.FieldValue(.etw)) Then
                                                .etiType = 1
                                            ElseIf IsDate(.FlatMDX.FieldValue(.etw)) Then
                                                .etiType = 3
                                            Else
                                                .etiType = 2
                                            End If
                                        End If
                                    End If
                                Else
                                    dbe = oStm.SessionDTB.oCon.NFCT.Command
                                    dbe.CommandText = oStm.SessionDTB.oCon.ODBCquery
                                    dbe.Connection = oStm.SessionDTB.oCon.NCON
                                    oStm.SessionDTB.oCon.NDST = dbe.ExecuteReader()
                                    If Not .ETLon Then
                                        .etw = .ets - 1
                                        If .et = 7 Then
                                            ' On the relational path the same type code comes from
                                            ' the reader's declared column type rather than from a
                                            ' value.
                                            GetFieldType(oStm.SessionDTB.oCon.NDST.GetFieldType(.etw), .etiType) '20090314
                                        End If
                                    End If
                                    ' Read moves to the first row. On an empty result it returns
                                    ' False, the loop never runs, and nTabsub stays 0.
                                    FlatREC1st = oStm.SessionDTB.oCon.NDST.Read()
                                End If

                                While FlatREC1st
                                    If .ETLon Then
                                        ' In ETL mode the raw row is mapped by ReadETL and the key
                                        ' code is taken from the Rents entry of the owner field. A
                                        ' failed mapping yields an empty code, so the row is
                                        ' neither counted nor looked up.
                                        If ReadETL(oStm, ri, True) Then
                                            .etcod = .Rents(.ReaderFieldID(ETLowner)).code
                                        Else
                                            .etcod = String.Empty
                                        End If
                                    ElseIf oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                        .etcod = RTrim(Convert.ToString(.FlatMDX.FieldValue(.etw)))
                                    Else
                                        .etcod = RTrim(oStm.SessionDTB.oCon.NDST.GetValue(.etw).ToString)
                                    End If

                                    ' Blank codes are skipped completely. They add nothing to
                                    ' nrrec and trigger no seek.
                                    If Trim(.etcod) <> "" Then
                                        If .etiType = 3 Then
                                            ' Date-typed keys are formatted as an eight-digit
                                            ' year-month-day string. The cell is read from FlatMDX
                                            ' or NDST to match the active path. All other key
                                            ' types are passed to RdbTime together with entity et.
                                            .etcodl = Format(If(oStm.SessionDTB.oCon.RDBMStype > 50, CDate(.FlatMDX.FieldValue(.etw)), oStm.SessionDTB.oCon.NDST.GetValue(.etw)), "yyyyMMdd")
                                        Else
                                            .etcodl = RGA_01.RdbTime(oStm, .et, .etcod)
                                        End If
                                        'count
                                        .nrrec += 1
                                        ' Every 50,000 counted records, the task is checked for a
                                        ' break request. Stopping here clears ReadGoing and leaves
                                        ' the loop; the reader is closed and no cube is cleared.
                                        If .nrrec Mod 50000 = 0 Then
                                            If NetTask.IsBreakASAP(oFrxType.oReadFinalize.DifferentThread) Then
                                                oFrxType.oReadFinalize.ReadGoing = False
                                                Exit While
                                            End If
                                        End If

                                        ' A seek is made only when the code differs from the
                                        ' previous row's code. For example, with codes A, A, B, A
                                        ' where A is member 5 and B is member 9: the first A adds
                                        ' 5, the second A is skipped, and B adds 9. The last A
                                        ' seeks again, but the scan finds 5 and marks it -77. The
                                        ' result is etsub = 5, 9 and nTabsub = 2.
                                        If .etcodl <> .etcodl1 Then
                                            .etcodl1 = .etcodl
                                            ' BCodSeekIdx reports through the session entity's
                                            ' NoMatch and Sidx. Codes missing from the entity are
                                            ' ignored.
                                            obt.ENT(.et).BCodSeekIdx(oStm, .etcodl, 0)
                                            If Not oStm.SessionDTB.oEnt(.et).NoMatch Then
                                                i = oStm.SessionDTB.oEnt(.et).Sidx
                                                'svengo se record gia inserito scartalo
                                                If nTabsub > 0 Then
                                                    For j = 1 To nTabsub
                                                        If .etsub(j) = i Then
                                                            i = -77 'continua
                                                            Exit For
                                                        End If
                                                    Next j
                                                End If
                                                ' The -77 marker blocks duplicates, and the i > 0
                                                ' test also drops a zero index. The array grows by
                                                ' one slot per new member.
                                                If i > 0 Then
                                                    nTabsub += 1
                                                    ReDim Preserve .etsub(nTabsub)
                                                    .etsub(nTabsub) = i
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Advances with the same reader that opened the scan, so the
                                    ' loop ends on -2 from FlatMDX or on False from Read.
                                    If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                        FlatREC1st = If(.IsMeasureMD, .FlatMDX.FlatCube(oStm), .FlatMDX.FlatRow()) <> -2
                                    Else
                                        FlatREC1st = oStm.SessionDTB.oCon.NDST.Read()
                                    End If
                                End While
                                ' The data reader is closed after a normal end and after a break
                                ' alike. On the multidimensional path NDST may never have been
                                ' opened.
                                If Not IsNothing(oStm.SessionDTB.oCon) AndAlso _
                                    Not IsNothing(oStm.SessionDTB.oCon.NDST) _
                                    AndAlso Not oStm.SessionDTB.oCon.NDST.IsClosed Then oStm.SessionDTB.oCon.NDST.Close()
                                ' After a break ReadGoing is already False, so control leaves
                                ' through ErrExit and no cube is cleared.
                                If Not oFrxType.oReadFinalize.ReadGoing Then GoTo ErrExit

                                ' If no member of the source matched the entity, there is nothing
                                ' to replace and the routine returns with the cubes untouched.
                                If nTabsub = 0 Then
                                    GoTo OKOK1
                                Else
                                    GoTo PassOnCube0
                                End If
                            Else
                                GoTo ErrExit
                            End If

                        Case False
                            Dim fs As Boolean = True
                            Dim abx As BoardAdapters.Utils.BoardConnectorStreamReader

                            If oFrxType.HTTPmode Then

                                ' The timeout is set to Integer.MaxValue milliseconds so that long
                                ' responses are not cut off by the request timeout.
                                Dim bwreq As BoardAdapters.Utils.BoardWebRequest = Utils.BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, CreateCallback(oStm))
                                bwreq.Timeout = Integer.MaxValue
                                abx = bwreq.GetResponseStreamReader

                            Else
                                abx = New BoardAdapters.Utils.BoardConnectorStreamReader(FileName, oFrxType.Encoding)
                            End If

                            ' The header line is read and discarded before the data loop begins.
                            If oFrxType.HasHeaders Then
                                ri = abx.ReadLine
                            End If
                            ' EndOfStream is tested after ReadLine, so the last line is still
                            ' processed before the loop stops.
                            Do While fs
                                ri = abx.ReadLine
                                If abx.EndOfStream Then
                                    fs = False
                                End If
                                If Trim(ri) <> "" Then
                                    If oFrxType.CSVmode Then
                                        ' A line that fails to split stops the whole read if it
                                        ' contains no separator at all. Otherwise only that line
                                        ' is skipped.
                                        If Not oFrxType.SetRigaSplitted(ri, False) Then
                                            If Not ri.Contains(oFrxType.CSVchar) Then
                                                Exit Do
                                            End If
                                            Continue Do
                                        End If
                                    End If
                                    If .ETLon Then
                                        If ReadETL(oStm, ri, True) Then
                                            .etcod = .Rents(.ReaderFieldID(ETLowner)).code
                                        Else
                                            .etcod = String.Empty
                                        End If

                                    Else
                                        ' In CSV mode ets is a one-based column: ets 2 reads
                                        ' rigaSplit(1). In fixed-width mode ets is the start
                                        ' character and etw the width, so ets 5 with etw 8 takes
                                        ' characters 5 to 12.
                                        Select Case oFrxType.CSVmode
                                            Case True
                                                .etcod = RTrim(.rigaSplit(.ets - 1))
                                            Case Else
                                                .etcod = RTrim(Mid(ri, CInt(.ets), CInt(.etw)))
                                        End Select
                                    End If

                                    ' Unlike the query path, there is no blank-code test and no
                                    ' date formatting here. Every non-blank line is counted and
                                    ' converted by RdbTime.
                                    .etcodl = RdbTime(oStm, .et, .etcod)
                                    'count
                                    .nrrec += 1
                                    If .nrrec Mod 50000 = 0 Then
                                        ' A break request closes the stream and exits through
                                        ' ErrExit, so nothing is cleared.
                                        If NetTask.IsBreakASAP(oFrxType.oReadFinalize.DifferentThread) Then
                                            abx.Close()
                                            GoTo ErrExit
                                        End If
                                    End If

                                    ' Uses the same run-skipping and duplicate scan as the query
                                    ' path.
                                    If .etcodl <> .etcodl1 Then
                                        .etcodl1 = .etcodl
                                        obt.ENT(.et).BCodSeekIdx(oStm, .etcodl, 0)
                                        If Not oStm.SessionDTB.oEnt(.et).NoMatch Then
                                            i = oStm.SessionDTB.oEnt(.et).Sidx
                                            'svengo se record gia inserito scartalo
                                            If nTabsub > 0 Then
                                                For j = 1 To nTabsub
                                                    If .etsub(j) = i Then
                                                        i = -77 'continua
                                                        Exit For
                                                    End If
                                                Next j
                                            End If
                                            If i > 0 Then
                                                nTabsub += 1
                                                ReDim Preserve .etsub(nTabsub)
                                                .etsub(nTabsub) = i
                                            End If
                                        End If
                                    End If
                                End If
                                ' With SampleTopRecs set, reading stops once that many lines have
                                ' been counted; blank lines do not count. With 0, the file is read
                                ' to its end.
                                If .SampleTopRecs > 0 Then
                                    If .nrrec >= .SampleTopRecs Then
                                        Exit Do
                                    Else
                                        Continue Do
                                    End If
                                End If

                            Loop
                            abx.Close()

                            If nTabsub = 0 Then
                                GoTo OKOK1
                            Else
                                GoTo PassOnCube0
                            End If

                    End Select
                End If

' Reached either with collected members, or directly when no key entity was found (et = 0).
PassOnCube0:
                For .frI = 1 To .frCubeVer
                    ix = .RVars(.frI).DDv
                    MsCube = obt.DDv(ix)

                    ' Cubes marked XESCLUDI, cubes not flagged for replacement, and cubes that
                    ' already hold no records are all left alone.
                    If .RVars(.frI).tbl = "XESCLUDI" Then
                        GoTo SKIP100
                    End If
                    If Not .RVars(.frI).repl Then
                        GoTo SKIP100
                    End If

                    If MsCube.GetNrRec(0, 0) = 0 Then
                        GoTo SKIP100
                    End If
                    ' When IamSlaveAny is set, every cube that will be cleared is also queued in
                    ' KLSdeltaCubes.CubeIdxsToClear.
                    If IamSlaveAny Then 'special init stage 20100906
                        oStm.KLSdeltaCubes.CubeIdxsToClear.Add(MsCube.idx)
                    End If
                    RetORIG = 0

                    ' wE is the entity stored at position nrd of this cube's entity list. It is
                    ' then used as an index into Rents.
                    .wE = .RVars(.frI).enti(.RVars(.frI).nrd)
                    .etvar = Nothing
                    ' Three cases are handled here. First, no key entity and eacr between 1 and
                    ' 10: the members to clear come from Eax. Second, no key entity (eacr outside
                    ' 1..10), or the cube's wE entry has eidx above 10: the whole cube is cleared,
                    ' and RetORIG -1 skips the selection step. Third, otherwise: the collected
                    ' etsub members are used.
                    If .eacr > 0 AndAlso .eacr <= 10 AndAlso .et = 0 Then
                        ReDim .etvar(UBound(.Eax))
                        For etj = 1 To UBound(.Eax)
                            .etvar(etj) = .Eax(etj)
                        Next etj
                        RetORIG = 0
                    ElseIf .et = 0 OrElse .Rents(.wE).eidx > 10 Then
                        VRBclearEntirely(oStm, MsCube.nam, False, False)
                        ' A full clear sets EndETLEnabled, which triggers reloading the code
                        ' dictionaries after the cube loop.
                        EndETLEnabled = True

                        RetORIG = -1
                    Else
                        ReDim .etvar(UBound(.etsub))
                        For etj = 1 To UBound(.etsub)
                            .etvar(etj) = .etsub(etj)
                        Next etj
                        RetORIG = 0
                    End If
                    If RetORIG <> -1 Then
                        ' Element 0 of etvar is unused, so entries 1 to Length-1 each become one
                        ' selection set picking member etvar(ie) of entity etidx. With etsub 5, 9
                        ' there are two sets, selecting members 5 and 9.
                        If .etvar.Length > 0 Then
                            SelectModule.SelResetAll(oStm, True)
                            For ie = 1 To .etvar.Length - 1
                                ReDim Preserve oStm.SessionDTB.oSel.SelSet(ie)
                                oStm.SessionDTB.oSel.SelSet(ie).SelNr = 1
                                oStm.SessionDTB.oSel.SelSet(ie).ENT = CShort(.etidx)
                                oStm.SessionDTB.oSel.SelSet(ie).idx = .etvar(ie)
                                oStm.SessionDTB.oSel.SelSet(ie).mode = 1
                                oStm.SessionDTB.oSel.SelSetNr = ie
                                oStm.SessionDTB.oSel.SelSetCur = 1
                            Next ie
                            oStm.SessionDTB.oSel.SelMode = 1
                            ' The selection is ordered, launched and recalculated, and marked
                            ' done, before VRBclearBasedOnTPkey clears the cube cells inside it.
                            ' Resetting afterwards stops the next cube or later steps from
                            ' inheriting it.
                            SelSetOrder(oStm)
                            SelLancio(oStm, False)
                            SelRicalaAll(oStm)
                            SelEntDoneDo(oStm)
                            VRBclearBasedOnTPkey(oStm, MsCube, False, -1, Nothing)

                            SelectModule.SelResetAll(oStm, True)
                            ' Only the first cube that goes through the selection step records
                            ' TimeIdxsToClear. The list is copied from the whole etvar array,
                            ' element 0 included.
                            If IamSlaveAny AndAlso Not SelCubeFound Then 'special init stage 20100906
                                oStm.KLSdeltaCubes.TimeIdxsToClear = _
                                    New KeyValuePair(Of Short, List(Of Integer))(.et, New List(Of Integer)(.etvar))
                                SelCubeFound = True
                            End If
                        End If
                    End If
SKIP100:
                Next
            End If

            ' After any full clear, each reader field's entity table reloads its code dictionary
            ' through BLoadCodeDic.
            If EndETLEnabled Then
                For .frI = 1 To .frE
                    obt.ENT(.Rents(.frI).TABL).BLoadCodeDic(oStm)
                Next
            End If
        End With
' The normal exit leaves ReadGoing and ODBCerror as they are.
OKOK1:
        On Error Resume Next
        Exit Sub
ErrH:
        ' An earlier message in ODBCerror is kept. Only when it is empty does Err.Description fill
        ' it. Resume then moves to ErrExit.
        If oFrxType.ODBCmode Then
            If oFrxType.ODBCerror = String.Empty Then
                Dim ok = oStm.SessionDTB.oCon.NCON
            End If
        End If
        If oFrxType.ODBCerror = String.Empty Then
            oFrxType.ODBCerror = Err.Description
        End If
        Resume ErrExit
' Every failed or interrupted path ends here, clearing ReadGoing so the caller can tell that the
' read did not complete.
ErrExit:
        On Error Resume Next
        Err.Clear()
        oFrxType.oReadFinalize.ReadGoing = False

    End Sub

    ''' <summary>
    ''' read get nr of rec to be read in the file to be imported, pre-averaging
    ''' for cold when you don't move backwards, but fwd after giv nr rec
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="prot"></param>
    ''' <remarks></remarks>
    Public Sub ReadGo3Nrrec(ByVal oStm As oStmType, _
                               ByRef FileName As String, _
                   ByRef prot As Short)


        Dim HasHeaders As Boolean = True
        Dim ri As String

        ' Sets nrrec for the coming read, either exactly or as an estimate. A nonzero value
        ' already present is kept on both paths. Then, for eacr above 0, it sizes ValAcr and one
        ' of the paging arrays from RecBuf and the cube counts.
        Dim oFrxType As oFrxType = oStm.oFrx

        Dim obt As oDtbType = oStm.oDtb
        On Error GoTo ErrH
        oFrxType.ODBCerror = String.Empty
        With oFrxType
            ' In ODBC mode SampleTopRecs wins outright and no query is run. Otherwise counting
            ' happens only when nrrec is still 0 and conDisableCounting is off. If counting is
            ' disabled and nrrec is 0, the final test sends control to ErrExit with no message.
            Select Case .ODBCmode
                Case True
                    If .SampleTopRecs > 0 Then
                        .nrrec = .SampleTopRecs
                        'intera popolazione o 200000 record
                    ElseIf .nrrec = 0 AndAlso Not oStm.SessionDTB.oCon.conDisableCounting Then
                        If SKE_Main.RdbCONNECT_NCON(oStm, .ReaderProt.conName, "", "", False) Then
                            If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                If oFrxType.IsMeasureMD Then
                                    ' For measure queries the first chunk is fetched, and then
                                    ' GetTotalNrRec supplies the total.
                                    oFrxType.FlatMDX.GetNextChunk(oStm)
                                    .nrrec = .FlatMDX.GetTotalNrRec(obt)
                                Else
                                    Dim FlatREC As ADOMD.CellSet
                                    Dim comm As New ADOMD.AdomdCommand
                                    comm = oStm.SessionDTB.oCon.NCAT.CreateCommand()
                                    comm.CommandText = oStm.SessionDTB.oCon.ODBCquery
                                    comm.Connection = oStm.SessionDTB.oCon.NCAT
                                    FlatREC = comm.ExecuteCellSet
                                    oFrxType.FlatMDX.HereCELL = FlatREC
                                    ' For other MDX queries the count is the number of positions
                                    ' on axis 1 of the cellset.
                                    .nrrec = .FlatMDX.HereCELL.Axes(1).Positions.Count
                                End If
                                ' Sets etw and etiType exactly as ReadGo2Replace064 does, judging
                                ' the type from the current cell's value.
                                If Not oFrxType.ETLon Then
                                    .etw = .ets - 1
                                    If oFrxType.et = 7 Then
                                        If IsNumeric(oFrxType.FlatMDX.FieldValue(.etw)) Then
                                            .etiType = 1
                                        ElseIf IsDate(oFrxType.FlatMDX.FieldValue(.etw)) Then
                                            .etiType = 3
                                        Else
                                            .etiType = 2
                                        End If
                                    End If
                                End If
                            Else
                                ' GetQueryCount supplies the count. A reader is opened only when
                                ' et is 7 and ETL is off, just to learn the key column's declared
                                ' type, and it is closed right after.
                                .nrrec = oStm.SessionDTB.oCon.NFCT.GetQueryCount(oStm.SessionDTB.oCon.NCON, oStm.SessionDTB.oCon.ODBCquery, oStm.SessionDTB.oCon.RDBMStype)
                                If Not oFrxType.ETLon Then
                                    If oFrxType.et = 7 Then
                                        Dim dbe As System.Data.Common.DbCommand
                                        dbe = oStm.SessionDTB.oCon.NFCT.Command
                                        dbe.CommandText = oStm.SessionDTB.oCon.ODBCquery
                                        dbe.Connection = oStm.SessionDTB.oCon.NCON
                                        oStm.SessionDTB.oCon.NDST = dbe.ExecuteReader()
                                        .etw = .ets - 1
                                        GetFieldType(oStm.SessionDTB.oCon.NDST.GetFieldType(.etw), .etiType)
                                    End If
                                End If
                                If Not IsNothing(oStm.SessionDTB.oCon) AndAlso _
                                    Not IsNothing(oStm.SessionDTB.oCon.NDST) _
                                    AndAlso Not oStm.SessionDTB.oCon.NDST.IsClosed Then oStm.SessionDTB.oCon.NDST.Close()
                                ' A zero count stores "No Records Found" unless a message already
                                ' exists, then leaves through ErrExit.
                                If .nrrec = 0 Then
                                    If .ODBCerror = String.Empty Then
                                        .ODBCerror = "No Records Found"
                                        GoTo ErrExit
                                    Else
                                        GoTo ErrExit
                                    End If
                                End If
                            End If
                        Else
                            GoTo ErrExit
                        End If
                    End If


                Case Else
                    If .nrrec = 0 Then

                        If .HTTPmode Then
                            Dim bwreq As BoardAdapters.Utils.BoardWebRequest = Utils.BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, CreateCallback(oStm))
                            bwreq.Timeout = Integer.MaxValue
                            Using bncReader As BoardAdapters.Utils.BoardConnectorStreamReader = bwreq.GetResponseStreamReader
                                ri = String.Empty
                                ' Every ReadLine is counted, including header lines and the final
                                ' Nothing at end of stream. A 10-line response therefore gives 11.
                                Do Until IsNothing(ri)
                                    ri = bncReader.ReadLine
                                    .nrrec += 1
                                Loop
                            End Using
                        Else
                            Dim x As Short
                            ' Uses a classic VB file number opened read-only and shared, so the
                            ' file can stay open elsewhere.
                            x = FreeFile()
                            Dim sumLen As Double
                            sumLen = 0

                            FileOpen(x, FileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                            If .HasHeaders Then
                                ri = LineInput(x)
                            End If
                            Do While Not EOF(x)
                                ri = LineInput(x)
                                sumLen += Len(ri)
                                .nrrec += 1
                                ' After 200000 lines the count is extrapolated from file size. The
                                ' average line length is taken plus 2 characters for the line end.
                                ' For example, a sum of 8000000 gives 40 + 2 = 42, and an LOF of
                                ' 420000000 bytes gives 10000000 records. Files with fewer lines
                                ' are counted exactly.
                                If .nrrec = 200000 Then
                                    'average
                                    sumLen = sumLen / 200000 + 2
                                    'calcolo nr rec
                                    sumLen = LOF(x) / sumLen
                                    .nrrec = CInt(sumLen)
                                    Exit Do
                                End If
                            Loop
                            FileClose(x)
                            'apply top filter as 200000 or populate
                            If .SampleTopRecs > 0 Then
                                .nrrec = Math.Min(.nrrec, .SampleTopRecs)
                            End If

                        End If


                    End If


            End Select

            ' Any nonzero nrrec counts as True. ValAcr gets dimensions RecBuf, EaMax and frCube.
            ' PghAcr128 or PghAcr064 is chosen by BEng128required, with first dimension 0 to 2. A
            ' zero count fails through ErrExit.
            If .nrrec Then
                If .eacr > 0 Then
                    .EaMax = UBound(.Eax)
                    ReDim .ValAcr(.RecBuf, .EaMax, .frCube)
                    If .BEng128required Then
                        ReDim .PghAcr128(2, .RecBuf, .frCubeVer)
                    Else
                        ReDim .PghAcr064(2, .RecBuf, .frCubeVer)
                    End If
                End If
            Else
                GoTo ErrExit
            End If
        End With
        Exit Sub
' Unlike ReadGo2Replace064 there is no Resume here, so the handler falls straight into ErrExit,
' which clears ReadGoing.
ErrH:
        If oFrxType.ODBCmode Then
            If oFrxType.ODBCerror = String.Empty Then
                Dim ok = oStm.SessionDTB.oCon.NCON
            End If
        End If
        If oFrxType.ODBCerror = String.Empty Then
            oFrxType.ODBCerror = Err.Description
        End If
ErrExit:
        On Error Resume Next
        Err.Clear()
        oFrxType.oReadFinalize.ReadGoing = False
    End Sub


End Module
