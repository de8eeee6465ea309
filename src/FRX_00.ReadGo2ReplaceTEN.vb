' Scans the incoming data of a replace-mode load, which is a relational query, an ADOMD cellset,
' or a local or HTTP text file, to find which members of the time-like entity it holds. It then
' clears those members' slices from each cube flagged for replacement before new data is written.
' ReadGo2ReplaceTEN first picks the entity column from the record layout in oStm.oFrx and reads
' every row. It converts each code with RdbTime, or to yyyyMMdd for date columns, looks it up with
' BCodSeekIdx and keeps the distinct indexes in .etsub. The clearing stage turns that list into a
' selection and calls VRBclearBasedOnTPkey per cube, or clears a cube entirely when no usable time
' entity exists. Errors close any open reader or stream, and errors, stop requests and failed
' connections end at Ret5, which sets ReadGoing to False.
Imports System.Data.SqlClient
Imports BoardAdapters.Utils
Imports COMMON_TYPES_NET
Imports Microsoft.AnalysisServices.AdomdClient
Imports Microsoft.VisualBasic.Strings
Imports ParallelTask
Imports System.Data.Common
Imports System.Threading
Imports TYPES_DB
Imports TYPES_LKP
Imports BoardSharedStructures
Imports KeyFileController
Imports BEng.NetTask

Partial Public Module FRX_00
#Region " Read "

    ''' <summary>
    ''' FileName is the local path or HTTP target in file mode; query modes read the text in
    ''' oCon.ODBCquery instead.
    ''' </summary>
    Public Sub ReadGo2ReplaceTEN(ByVal oStm As oStmType, ByRef FileName As String, ByRef prot As Short)
        Dim CliPosForTMrec As Short
        Dim I As Integer
        ' b2t is always True, so Case b2t below matches when ODBCmode is True (query sources) and
        ' Case False takes the file branch.
        Dim b2t As Boolean = True      ' BASE 2 TIMES for ETL on trueTIMES
        Dim C As Short
        Dim nrsub As Integer
        Dim yrs As Integer
        '
        Dim J As Integer
        Dim SavI As Integer
        '
        Dim r1ok As Boolean
        Dim J1ok As Short
        Dim nc As Short
        Dim nrmatch, nrobj, idx1at As Integer
        Dim Ky As String
        Dim NamVAR As String
        Dim matchVAL As String
        Dim UtiRec() As UtiRecType
        Dim RighePiene() As Boolean
        Dim line As String
        Dim lastcod As String
        Dim a(,) As UtiRecType
        Dim drar() As Integer
        Dim rowndx As Integer
        Dim MVFidx, MVFNt, Mdf As Short
        Dim MVFgrV() As Integer
        Dim NrGrV As Integer
        Dim MDXNameString As String
        Dim oDtb As COMMON_TYPES_D.oDtbType
        Dim SelRep As Boolean ' gestione del reset dei Sel 
        Dim hasRow As Boolean
        Dim ddvz As TYPES_DB.DDvType
        Dim fso As BoardConnectorStreamReader = Nothing
        oDtb = oStm.oDtb

        ' All dotted members below are the layout and running state of this read; any runtime
        ' error jumps to Ret11.
        With oStm.oFrx
            On Error GoTo Ret11
            '
            '-- AGGANCIO CONFIGURAZIONE
            '
            .ODBCerror = String.Empty
            '------------------------------------------------------------------------- CERCO L'ENTITA' PIU' PROMOSSA CHE RITORNA IL FLUSSO nello STESSO ORDINE DEL FILE  
            For .frI = 1 To .frE
                ' Takes the first layout entry whose eidx is 1, 2, 3, 6, 7 or 8: its table becomes
                ' .et, its start and width become .ets and .etw, and its position is kept in
                ' CliPosForTMrec for ETL lookups.
                Select Case .Rents(.frI).eidx
                    Case 1, 2, 3, 6, 7, 8 'news: 1 dimensionalINT, 6 dimensionalFRTHR points to workable deepest dimensionalITEM to feed to later built keys to populate 
                        .et = .Rents(.frI).TABL
                        .etidx = .Rents(.frI).eidx
                        .ets = .Rents(.frI).scod
                        .etw = .Rents(.frI).wCod
                        CliPosForTMrec = .frI 'punta all happing del TimeID (link to TimeENT) in frx ext file frX_id= 10 (eventually will be 19 nel caso aggiunta nuova entita')
                        Exit For
                    Case Else : Continue For
                End Select
            Next

            '------------------------------------------------------------------------- SE non c'e' il time   
            If .et = 0 Then 'tempo perde
                ' Fallback to an eidx 4 or 9 entry only when the first pass found nothing; if
                ' neither exists .et stays 0, reading is skipped and clearing uses the Eax or
                ' whole-cube path.
                For .frI = 1 To .frE
                    Select Case .Rents(.frI).eidx
                        Case 4, 9 'news: 1 dimensionalINT, 6 dimensionalFRTHR points to workable deepest dimensionalITEM to feed to later built keys to populate 
                            .et = .Rents(.frI).TABL
                            .etidx = .Rents(.frI).eidx
                            .ets = .Rents(.frI).scod
                            .etw = .Rents(.frI).wCod
                            CliPosForTMrec = .frI 'punta all happing del TimeID (link to TimeENT) in frx ext file frX_id= 10 (eventually will be 19 nel caso aggiunta nuova entita')
                            Exit For
                        Case Else : Continue For
                    End Select
                Next
            End If

            r1ok = False
            SelRep = False
            ' Reading and clearing both happen only in Replace mode; other modes fall through to
            ' Ret1 without touching any cube.
            If .DataReadMode = DataReadModeEnum.Replace Then
                ' SQL
                If .et > 0 Then
                    ' -----------------------------------------------------------------------
                    '
                    '-- lettura DATA da SQL (ODBC MODE)
                    '
                    ' -----------------------------------------------------------------------

                    Select Case .ODBCmode
                        Case b2t

                            ' A failed connection ends through Ret5 without recording an
                            ' ODBCerror.
                            If RdbCONNECT_NCON(oStm, .ReaderProt.conName) Then
                            Else
                                GoTo Ret5
                            End If

                            ' RDBMStype above 50 selects the multidimensional path read through
                            ' FlatMDX; lower values use the DbDataReader kept in NDST.
                            If oStm.SessionDTB.oCon.RDBMStype > 50 Then ' devo e posso usare il Cellset

                                ' Measure-driven reads fetch their next chunk through FlatMDX;
                                ' otherwise ODBCquery runs as a cellset that FlatMDX wraps, and a
                                ' failed Initialize jumps to Ret11 only if no error text was
                                ' already set.
                                If .IsMeasureMD Then
                                    .FlatMDX.GetNextChunk(oStm)
                                Else

                                    Dim rwcpos As Integer
                                    Dim AdomcommandETL As AdomdCommand
                                    AdomcommandETL = New AdomdCommand
                                    AdomcommandETL = oStm.SessionDTB.oCon.NCAT.CreateCommand
                                    AdomcommandETL.CommandText = oStm.SessionDTB.oCon.ODBCquery '    + ORDER SQL...
                                    AdomcommandETL.Connection = oStm.SessionDTB.oCon.NCAT
                                    .FlatMDX.HereCELL = AdomcommandETL.ExecuteCellSet
                                    If .FlatMDX.Initialize Then
                                    Else
                                        If .ODBCerror = "" Then : .ODBCerror = "Unable to open requested Cellset" : GoTo Ret11 : End If
                                    End If

                                End If

                                If .IsMeasureMD Then
                                    ' A return of -2 from FlatCube or FlatRow means there is no
                                    ' row to read.
                                    hasRow = .FlatMDX.FlatCube(oStm) <> -2
                                Else
                                    hasRow = .FlatMDX.FlatRow() <> -2
                                End If
                                If Not .ETLon Then
                                    ' .etw is reused as the zero-based field index derived from
                                    ' the 1-based start, e.g. ets 3 gives field 2; the layout
                                    ' width is overwritten for the rest of this read.
                                    .etw = .ets - 1 'levato rwctr
                                    ' For entity table 7 the first value's type decides
                                    ' conversion: numeric gives 1, date gives 3, anything else 2;
                                    ' only type 3 changes the loop, which then formats yyyyMMdd
                                    ' instead of calling RdbTime.
                                    If .et = 7 Then ' o PeriodDT
                                        If IsNumeric(.FlatMDX.FieldValue(CType(.etw, Integer))) Then
                                            .etiType = 1
                                        Else
                                            If IsDate(.FlatMDX.FieldValue(CType(.etw, Integer))) Then
                                                .etiType = 3
                                            Else
                                                .etiType = 2
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                Dim thisCMD As DbCommand = oStm.SessionDTB.oCon.NFCT.Command
                                Dim typ As Type
                                thisCMD.CommandText = oStm.SessionDTB.oCon.ODBCquery '    + ORDER SQL...
                                thisCMD.Connection = oStm.SessionDTB.oCon.NCON
                                oStm.SessionDTB.oCon.NDST = thisCMD.ExecuteReader
                                If Not .ETLon Then
                                    .etw = .ets - 1 'levato rwctr
                                    If .et = 7 Then
                                        ' The relational path leaves etiType to GetFieldType,
                                        ' based on the reader's declared column type rather than a
                                        ' sample value.
                                        GetFieldType(oStm.SessionDTB.oCon.NDST.GetFieldType(CType(.etw, Integer)), .etiType)
                                    End If
                                End If
                                hasRow = oStm.SessionDTB.oCon.NDST.Read
                            End If
                            '-- loop x on repeat line
                            Do While hasRow
                                If .ETLon Then       'E' una query N->1 -> nESSUNA DIMENSIONE SOTTOSTANTE E' NECESSARIO FARE 2 READERs
                                    ' In ETL mode ReadETL parses the row and the code comes from
                                    ' the Rents entry that ReaderFieldID maps from CliPosForTMrec;
                                    ' a failed parse gives an empty code, which the blank check
                                    ' skips.
                                    If ReadETL(oStm, Line, True) Then
                                        'prparo x i 2 iteration
                                        .etcod = .Rents(.ReaderFieldID(CliPosForTMrec)).code
                                    Else
                                        .etcod = String.Empty
                                    End If
                                ElseIf oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                    .etcod = RTrim(CStr(.FlatMDX.FieldValue(CType(.etw, Integer))))
                                Else
                                    .etcod = RTrim(oStm.SessionDTB.oCon.NDST.GetValue(CType(.etw, Integer)).ToString)
                                End If
                                ' Blank codes are neither counted nor looked up.
                                If Trim(.etcod) <> "" Then
                                    If .etiType = 3 Then
                                        .etcodl = Format(If(oStm.SessionDTB.oCon.RDBMStype > 50, CDate(.FlatMDX.FieldValue(CType(.etw, Integer))), oStm.SessionDTB.oCon.NDST.GetValue(CType(.etw, Integer))), "yyyyMMdd")
                                    Else
                                        .etcodl = RdbTime(oStm, .et, .etcod)
                                    End If
                                    .nrrec += 1 'cnt scritture ...
                                    ' The stop request is polled only at every 50,000th counted
                                    ' row (50000, 100000, …), keeping the check cheap.
                                    If .nrrec Mod 50000 = 0 Then
                                        ' Leaving the loop here still closes the reader, and
                                        ' the read then ends through Ret5, as the file branch
                                        ' does, so nothing is cleared.
                                        If IsBreakASAP(.oReadFinalize.DifferentThread) Then : .oReadFinalize.ReadGoing = False : Exit Do : End If
                                    End If
                                    '--
                                    If .etcodl <> .etcodl1 Then
                                        ' A seek happens only when the code differs from the
                                        ' previous row's, so sorted input seeks once per run of
                                        ' equal codes; unsorted input may seek a code again, and
                                        ' the scan below stops it being added twice.
                                        .etcodl1 = .etcodl
                                        oStm.oDtb.ENT(.et).BCodSeekIdx(oStm, .etcodl, 0)
                                        If oStm.SessionDTB.oEnt(.et).NoMatch Then 'not found
                                        Else
                                            I = oStm.SessionDTB.oEnt(.et).Sidx
                                            ' Linear duplicate scan over the 1-based list: with
                                            ' etsub(1)=12 and etsub(2)=15, a found Sidx of 15
                                            ' becomes -77 and is dropped, while 20 is appended as
                                            ' etsub(3); element 0 is never filled.
                                            If nrsub > 0 Then
                                                For J = 1 To nrsub
                                                    If .etsub(J) = I Then I = -77 : Exit For  'no double add
                                                Next
                                            End If
                                            If I > 0 Then
                                                nrsub += 1
                                                ReDim Preserve .etsub(nrsub)
                                                .etsub(nrsub) = I
                                            End If
                                        End If
                                    End If
                                End If
                                If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                    hasRow = If(.IsMeasureMD, .FlatMDX.FlatCube(oStm), .FlatMDX.FlatRow()) <> -2
                                Else
                                    hasRow = oStm.SessionDTB.oCon.NDST.Read
                                End If
                            Loop

                            ' The reader is closed whether the loop ended on the last row or on a
                            ' stop request.
                            If Not IsNothing(oStm.SessionDTB.oCon) Then
                                If Not IsNothing(oStm.SessionDTB.oCon.NDST) Then
                                    If Not oStm.SessionDTB.oCon.NDST.IsClosed Then : oStm.SessionDTB.oCon.NDST.Close() : End If
                                End If
                            End If
                            ' A stop request ends the read here, before any cube is cleared.
                            If Not .oReadFinalize.ReadGoing Then GoTo Ret5

                            ' With no member found nothing is cleared, and Ret1 leaves ReadGoing
                            ' unchanged.
                            If nrsub = 0 Then GoTo Ret1 ' devo avere almeno un dato da rimettere a posto !!! 
                        Case False

                            '--------------------------
                            Dim readOn As Boolean = True
                            If .HTTPmode Then
                                ' HTTP mode streams the response, with the maximum timeout so long
                                ' downloads are not cut off.
                                Dim breq As BoardWebRequest = BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, CreateCallback(oStm))
                                breq.Timeout = Integer.MaxValue
                                fso = breq.GetResponseStreamReader
                            Else ' assume file is present and ready on local system
                                fso = New BoardConnectorStreamReader(FileName, .Encoding)
                            End If
                            ' The header line is read and discarded.
                            If .HasHeaders Then : Line = fso.ReadLine : End If
                            Do While readOn

                                line = fso.ReadLine
                                ' EndOfStream is tested after the read, so the last line is still
                                ' processed in this pass; a blank last line ends the loop through
                                ' Continue Do because readOn is already False.
                                If fso.EndOfStream Then : readOn = False : End If
                                If Trim(Line) = "" Then : Continue Do : End If
                                If .CSVmode Then
                                    ' A line that cannot be split ends the read if it lacks the
                                    ' separator, treated as end of data, and is skipped otherwise.
                                    If Not .SetRigaSplitted(Line) Then
                                        If Not Line.Contains(.CSVchar) Then ' end 0 rows ..
                                            Exit Do
                                        Else
                                            Continue Do
                                        End If
                                    End If
                                End If

                                If .ETLon Then       'Rimando alla Logica: per adesso nessuna dimens sottostanteE' NECESSARIO FARE 2 READERs
                                    If ReadETL(oStm, Line, True) Then
                                        .etcod = .Rents(.ReaderFieldID(CliPosForTMrec)).code
                                    Else
                                        .etcod = String.Empty
                                    End If
                                Else
                                    ' CSV treats ets as a 1-based column, e.g. ets 4 reads
                                    ' rigaSplit(3); fixed-width takes etw characters from position
                                    ' ets, e.g. ets 10 and etw 8 read characters 10 to 17.
                                    If .CSVmode Then : .etcod = RTrim(.rigaSplit(CType(.ets - 1, Integer)))
                                    Else : .etcod = RTrim(Mid(Line, CType(.ets, Integer), CType(.etw, Integer)))
                                    End If
                                End If
                                ' Unlike the query branch there is no blank-code check here, so
                                ' every non-blank line is converted and counted.
                                .etcodl = RdbTime(oStm, .et, .etcod)
                                .nrrec += 1
                                If .nrrec Mod 50000 = 0 Then
                                    ' A stop request closes the stream and leaves through Ret5,
                                    ' skipping all clearing.
                                    If IsBreakASAP(.oReadFinalize.DifferentThread) Then : fso.Close() : GoTo Ret5 : End If
                                End If
                                If .etcodl <> .etcodl1 Then
                                    .etcodl1 = .etcodl
                                    oStm.oDtb.ENT(.et).BCodSeekIdx(oStm, .etcodl, 0)
                                    If oStm.SessionDTB.oEnt(.et).NoMatch Then 'not found
                                    Else
                                        I = oStm.SessionDTB.oEnt(.et).Sidx
                                        If nrsub > 0 Then
                                            For J = 1 To nrsub
                                                If .etsub(J) = I Then I = -77 : Exit For  'esiste gia'' qualcosa non duplichiamo ' mettiamoci qualcosa su cui aprire indaginette
                                            Next
                                        End If
                                        If I > 0 Then
                                            nrsub += 1
                                            ReDim Preserve .etsub(nrsub)
                                            .etsub(nrsub) = I
                                        End If
                                    End If
                                End If
                                '
                                If .SampleTopRecs > 0 Then
                                    ' SampleTopRecs above zero limits the scan, e.g. 1000 stops
                                    ' after the thousandth counted line, so only members seen so
                                    ' far are cleared.
                                    If .nrrec >= .SampleTopRecs Then : Exit Do : End If
                                End If
                            Loop

                            fso.Close()
                            '-------------------------
                            If nrsub = 0 Then GoTo Ret1 ' devo avere almeno un dato da rimettere a posto
                    End Select
                End If
' The clearing stage is also reached directly when .et is 0 and no data was read; .frI is reused
' to walk cube variables 1 to frCubeVer.
Mark1:
                '------------------------------// clear RepVar
                For .frI = 1 To .frCubeVer
                    ' Cubes on XESCLUDI tables, cubes not flagged for replace and cubes with no
                    ' base records are skipped.
                    ddvz = oDtb.DDv(.RVars(.frI).DDv)
                    If .RVars(.frI).tbl = "XESCLUDI" Then Continue For
                    If Not .RVars(.frI).repl Then Continue For

                    ' *****************************
                    If ddvz.GetNrRec(Nothing, VarianceModeEnum.aBASE) = 0 Then Continue For
                    ' *****************************
                    If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                        ' On a slave node each cube about to be cleared is also recorded in
                        ' KLSdeltaCubes.
                        oStm.KLSdeltaCubes.CubeIdxsToClear.Add(ddvz.idx)
                    End If
                    C = 0           ' IL CLEAR COLPISCE ANCHE IL CPLx ESCLUDE TAG cioe uno qualunque delle Keys escludi "0"
                    .wE = .RVars(.frI).enti(1)
                    .etvar = Nothing
                    ' Without a time entity and with eacr in 1 to 10, the Eax members define the
                    ' slice; otherwise no time entity, or a first entity with eidx above 10,
                    ' clears the whole cube, and C = -1 marks that.
                    If .eacr > 0 AndAlso .eacr <= 10 AndAlso .et = 0 Then
                        ReDim .etvar(UBound(.Eax))
                        For I = 1 To UBound(.Eax)
                            .etvar(I) = .Eax(I)
                        Next
                        C = 0
                    Else
                        If .et = 0 OrElse (.Rents(.wE).eidx > 10) Then ' NO TIME hence delete whole cube or SLICE 
                            VRBclearEntirely(oStm, ddvz.nam, False)
                            ' r1ok makes the code dictionaries reload after the loop, since a
                            ' whole clear ran.
                            r1ok = True
                            C = -1 'flag all clear
                        Else
                            ' The found members are copied including the unused element 0, which
                            ' the selection loop skips.
                            ReDim .etvar(UBound(.etsub))
                            For I = 1 To UBound(.etsub)
                                .etvar(I) = .etsub(I)
                            Next
                            C = 0
                        End If
                    End If

                    ' AndAlso keeps etvar from being touched when C is -1 and etvar is still
                    ' Nothing; a length of 1 holds only slot 0 and builds no selection entries.
                    If C <> -1 AndAlso .etvar.Length > 0 Then
                        SelResetAll(oStm, True)
                        ' Each member from index 1 becomes an AddKey entry in selection 1, growing
                        ' SelSet as needed; three elements in etvar yield SelSet(1), SelSet(2) and
                        ' SelSetNr 2.
                        For I = 1 To .etvar.Length - 1    ' AddNewSel
                            If UBound(oStm.SessionDTB.oSel.SelSet) < I Then : ReDim Preserve oStm.SessionDTB.oSel.SelSet(I) : End If
                            oStm.SessionDTB.oSel.SelSet(I).SelNr = 1 'SelVideo
                            oStm.SessionDTB.oSel.SelSet(I).ENT = .etidx
                            oStm.SessionDTB.oSel.SelSet(I).idx = .etvar(I)
                            oStm.SessionDTB.oSel.SelSet(I).mode = 1 'AddKey
                            oStm.SessionDTB.oSel.SelSetNr = I
                            oStm.SessionDTB.oSel.SelSetCur = 1 'SelVideo
                        Next
                        oStm.SessionDTB.oSel.SelMode = SelModeType.SelAdd
                        ' The selection is ordered, run, recalculated and marked done before the
                        ' clear uses it, then reset so it does not carry into the next cube or the
                        ' caller.
                        SelSetOrder(oStm)
                        SelLancio(oStm, False) ' nel clearETL devo VOLONTARIAMENTE verificare sources This = false
                        SelRicalaAll(oStm)
                        SelEntDoneDo(oStm)
                        VRBclearBasedOnTPkey(oStm, ddvz, False, -1)
                        SelResetAll(oStm, True)
                        If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                            If Not SelRep Then
                                ' On a slave node the cleared time members, with the .et entity,
                                ' are recorded once per call; SelRep stops later cubes overwriting
                                ' it.
                                oStm.KLSdeltaCubes.TimeIdxsToClear = New KeyValuePair(Of Short, List(Of Integer))(.et, New List(Of Integer)(.etvar))
                                SelRep = True
                            End If
                        End If
                    End If
                Next
            End If
            If r1ok Then
                For .frI = 1 To .frE
                    ' After any whole-cube clear, the code dictionaries of every layout entity are
                    ' reloaded.
                    oDtb.ENT(.Rents(.frI).TABL).BLoadCodeDic(oStm)
                Next
            End If
        End With
' Normal exit, including the no-member and non-Replace cases; ReadGoing is left as it is.
Ret1:
        On Error Resume Next
        Exit Sub
' Error handler: closes the open reader in query mode or the stream in file mode, keeps any error
' text already set, otherwise stores Err.Description, then resumes at Ret5.
Ret11:

        If oStm.oFrx.ODBCmode Then
            If Not IsNothing(oStm.SessionDTB.oCon) AndAlso Not IsNothing(oStm.SessionDTB.oCon.NDST) AndAlso Not oStm.SessionDTB.oCon.NDST.IsClosed Then : oStm.SessionDTB.oCon.NDST.Close() : End If
            If oStm.oFrx.ODBCerror = String.Empty Then
                If Not IsNothing(oStm.SessionDTB.oCon.NCON) Then
                End If
            End If
        ElseIf Not IsNothing(fso) Then
            fso.Close()
        End If
        If oStm.oFrx.ODBCerror = String.Empty Then : oStm.oFrx.ODBCerror = Err.Description : End If
        Resume Ret5
' Stop requests, failed connections and handled errors all end here, marking the read as no longer
' going.
Ret5:
        On Error Resume Next
        Err.Clear()
        oStm.oFrx.oReadFinalize.ReadGoing = False
        Exit Sub

    End Sub

#End Region

End Module
