' Loads cube data from a fixed-width or CSV file, an HTTP stream, a database data reader or, when
' RDBMStype is above 50, the FlatMDX row source, and routes each accepted measure value to a chunk
' writer. ReadGo4EseguiCUBES first loads entity code dictionaries, maps each cube variable to the
' entity of its last dimension and builds a grid of TenDataReadChunkBySidxClass writers, one per
' variable and bucket. It then loops over records, extracting values, normalising entity codes and
' checking them. Each valid value goes to the writer whose bucket is its last-dimension code index
' modulo MAPSnr. Afterwards it finalises every writer as a Task, fills Z_Test counters, restores
' the concurrency flag, logs counts and memory, and closes the source.
Imports System.Threading.Tasks
Imports BoardAdapters.Utils

Imports BoardCommon
#If (coreCLR) Then
Imports Microsoft.AnalysisServices.AdomdClient
#End If

Partial Public Module FRX_00


    ''' <summary>
    ''' FileName is a path for a stream reader or a URL in HTTP mode, and it is also passed to every
    ''' chunk writer. errSTOP decides errResponse, and doLog makes ODBC rows rebuild vx as a
    ''' fixed-width line of codes.
    ''' </summary>
    Private Sub ReadGo4EseguiCUBES(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef FileName As String, _
                        ByRef prot As Short, ByRef errSTOP As Short, ByRef doLog As Short)

        Dim srcNam As String
        Dim wx As Short
        Dim yd As Integer
        Dim oStmTextReader As BoardConnectorStreamReader
        Dim vx As String = String.Empty
        Dim ov As Integer
        Dim I As Integer
        Dim nv, di As Short
        Dim ea As Short
        Dim ok As Short
        Dim ru As Integer
        Dim ix As Short
        Dim os As String
        Dim ce As String
        Dim CH As String
        Dim nt As String

        Dim s As COMMON_TYPES_D.oConType = oStm.SessionDTB.oCon
        ' True when the workbook decimal character is code 44. Measure text is then parsed with
        ' culture-aware CDbl, and comma decimals in acr fields become periods, instead of relying
        ' on period-only Val.
        Dim SEP As Boolean = (COMMON_GEN.wbDecChar = 44)   'virgola
        Dim u As COMMON_TYPES_D.oDtbType = oStm.oDtb
        With oStm.oFrx
            .total = 0.0#
            Z_Test.tenRECS_Count = 0
            Z_Test.tmpDIC_Count = 0
            Z_Test.tmpDIC_Count_EachMAX = 0
            Z_Test.JarrIdxMax_Overall = 0
            Z_Test.tenTotalREAD = 0
            Z_Test.tenPagesKVmin = Int32.MaxValue
            Z_Test.tenPagesKVmax = 0
            Z_Test.tenCursorCollisions = 0

            ' Passed unchanged to every chunk writer as its collection size.
            Dim CollSize As Integer = TYPES_DB.DB10params.MAPS.MAPS_SIZE

            ' The flag is saved as Object so the exact original value can be written back after
            ' the writers are finalised.
            Dim oDataReadEnabledTimes As Object = TYPES_DB.DB10params.Concurrency.DataReadEnabled
            TYPES_DB.DB10params.Concurrency.DataReadEnabled = True

            ' Each entity's code dictionary must be loaded before the dicCX_ContainsKey checks and
            ' dicCX_Get lookups in the read loop use XCDR.
            For nv = 1 To .frE
                Call u.ENT(.Rents(nv).TABL).BLoadCodeDic(oStm)
            Next

            ' Keyed by DDv index, it maps each dimension position nd to the position ne in Rents
            ' whose TABL is that dimension's entity. Each writer receives the map for its own
            ' variable.
            Dim BucketKeySPECS As System.Collections.Generic.Dictionary(Of Short, System.Collections.Generic.Dictionary(Of Short, Short)) = New System.Collections.Generic.Dictionary(Of Short, System.Collections.Generic.Dictionary(Of Short, Short))
            ' Maps a cube variable index to the Rents position of its last dimension's entity. For
            ' example, if the last of three dimensions is the entity read as Rents(2), the entry
            ' is I → 2, and that entity's code later picks the bucket.
            Dim C_V_lastREN As System.Collections.Generic.Dictionary(Of Short, Short) = New System.Collections.Generic.Dictionary(Of Short, Short)

            Dim nd, ed, ne As Short
            For I = 1 To .frCubeVer
                ' Variables whose tbl is "XESCLUDI" get no oDDv, no key specs and no last-entity
                ' entry.
                If .RVars(I).tbl <> "XESCLUDI" Then
                    Dim vDDv As TYPES_DB.DDvType = u.DDv(.RVars(I).DDv)
                    .RVars(I).oDDv = vDDv
                    BucketKeySPECS.Add(vDDv.iDDv, New System.Collections.Generic.Dictionary(Of Short, Short))
                    For nd = 1 To vDDv.Dims.nrd
                        ed = vDDv.Dims.DDe(nd)
                        For ne = 1 To .frE
                            If .Rents(ne).TABL = ed Then
                                BucketKeySPECS(vDDv.iDDv).Add(nd, ne)
                                If nd = vDDv.Dims.nrd Then
                                    C_V_lastREN.Add(CShort(I), ne)
                                End If
                            End If
                        Next
                    Next
                End If
            Next

            ' Indexed by Rents position so the routing step can reach an entity's XCDR directly,
            ' without going through its TABL.
            .tenRentsXCDR = New System.Collections.Generic.Dictionary(Of Short, XCDRtype)
            Dim nj As Short
            For I = 1 To .frE
                nj = .Rents(I).TABL
                Call .tenRentsXCDR.Add(CShort(I), u.ENT(nj).XCDR)
            Next

            Dim MAPSnr As Short = u.MAPSnr
            ' Writer grid indexed by cube variable (from 1, like RVars) and bucket 0..MAPSnr0.
            ' Each writer carries its variable's DDv, valn, bucket number and key spec.
            Dim TenRW(,) As BEng_FRX4ten.TenDataReadChunkBySidxClass = New BEng_FRX4ten.TenDataReadChunkBySidxClass(.frCube, u.MAPSnr0) {}
            For nv = 1 To .frCube
                For di = 0 To u.MAPSnr0
                    TenRW(nv, di) = New BEng_FRX4ten.TenDataReadChunkBySidxClass(oStm, .RVars(nv).oDDv, .RVars(nv).valn, di, MAPSnr, BucketKeySPECS(.RVars(nv).DDv), FileName, prot, errSTOP, doLog, CollSize)
                Next
            Next

            ' CH is a zero-filled progress string. Its length comes from the expected record
            ' count, so nrrec = 12345 gives Str " 12345", length 6, "000000". With counting
            ' disabled it is a fixed 10 zeros.
            If oStm.SessionDTB.oCon.conDisableCounting Then
                CH = New String("0"c, 10)
            Else
                CH = New String("0"c, Len(Str(.oReadFinalize.nrrec)))
            End If

            Call MemoryStatusGet(oStm)
            ' From here on, runtime errors do not stop the read. The loop instead reads Err.Number
            ' after AddCurRow and counts a nonzero value as a rejected record.
            On Error Resume Next
            If Not errSTOP Then
                .oReadFinalize.errResponse = 1
            End If

            ' Progress interval is one twenty-fifth of the expected records, clamped to
            ' 500..20000. For example, nrrec = 100000 gives ru = 4000, so progress is reported
            ' every 4000 rows. A result of 0 is first raised to 1 and then to 500 by the next
            ' clamp.
            ru = .oReadFinalize.nrrec \ 25
            If ru = 0 Then ru = 1
            If ru < 500 Then ru = 500
            If ru > 20000 Then ru = 20000
            '
            If .ODBCmode Then
                ' RDBMStype above 50 uses the FlatMDX row source. Otherwise the connection's
                ' command runs s.ODBCquery and the resulting reader is kept in s.NDST for the
                ' loop.
                If s.RDBMStype > 50 Then
                    ' If FlatMDX cannot initialise, reading is skipped entirely but writer
                    ' finalisation and logging still run.
                    If Not .FlatMDX.Initialize Then GoTo FINEREAD
                Else
                    If Not RdbCONNECT_NCON(oStm, .ReaderProt.conName, "", "", False) Then GoTo FINE
                    With s.NFCT.Command
                        .CommandText = s.ODBCquery
                        .Connection = s.NCON
                        s.NDST = .ExecuteReader()
                    End With
                End If
            Else
                If .HTTPmode Then
                    Dim wReq As BoardWebRequest = BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, CreateCallback(oStm))
                    ' Int32.MaxValue makes the request wait as long as it takes, because a large
                    ' source may stream for a long time.
                    wReq.Timeout = Int32.MaxValue
                    oStmTextReader = wReq.GetResponseStreamReader()
                Else
                    oStmTextReader = New BoardConnectorStreamReader(FileName, .Encoding)
                End If
            End If

            .inizio = CDbl(Timer)
            .tparz = 0

            ' wx is the loop's continue flag in VB boolean form, -1 for true and 0 for false. For
            ' FlatMDX the first row is fetched here, and later rows are fetched at FINE, so each
            ' pass works on the row fetched before it. A yd of -2 means no more rows.
            wx = -1
            If .ODBCmode Then
                If s.RDBMStype > 50 Then
                    If .IsMeasureMD Then
                        yd = .FlatMDX.FlatCube(oStm)
                    Else
                        yd = .FlatMDX.FlatRow()
                    End If
                    wx = Not yd = -2
                End If
            End If

            vx = String.Empty
            ' A header line is read and discarded so that it is not parsed as data.
            If .HasHeaders Then
                vx = oStmTextReader.ReadLine()
            End If
            ov = 0
            Err.Clear()

            Do While (wx <> 0)

                If Not .ODBCmode Then
                    vx = oStmTextReader.ReadLine()

                    ' A blank line carries no record. FINE only re-evaluates the end-of-stream and
                    ' sample limits, so blank lines are skipped rather than ending the read.
                    If vx.Trim = "" Then
                        GoTo FINE
                    End If

                    ' If a CSV line cannot be split, a line without the separator stops the whole
                    ' read, while a line that has the separator is skipped as a single record.
                    If .CSVmode AndAlso Not _
                       .SetRigaSplitted(vx, True) Then
                        If Not vx.Contains(CStr(.CSVchar)) Then
                            Exit Do
                        Else
                            GoTo FINE
                        End If
                    End If
                Else
                    If s.RDBMStype > 50 Then
                        ' A FlatMDX status of -1 skips the current row without processing it.
                        If yd = -1 Then
                            GoTo FINE
                        End If
                    Else
                        wx = s.NDST.Read
                        If Not wx Then Exit Do
                    End If

                    ' In doLog mode vx is cleared here and refilled below with each entity code,
                    ' padded to its wco width.
                    If doLog Then
                        vx = String.Empty
                    End If
                End If 'ODBCmode

                ' ov counts every record reached here, including those later rejected or skipped
                ' at FINE. It feeds the progress display, the sample limit and the log.
                ov += 1

                ' When eacr is positive, iacr is the slot in ValAcr for this record. Once it would
                ' pass RecBuf, it is held at RecBuf and ReadSUBacrbuf2064 is called first.
                If .eacr > 0 Then
                    .iacr += 1
                    If .iacr > .RecBuf Then
                        .iacr = .RecBuf
                        ReadSUBacrbuf2064(oStm, oStm.oFrx)
                    End If
                End If

                If .oReadFinalize.nrrec > 100 Then
                    If ov Mod ru = 0 Then
                        ' Percentage done, plus one. For example, ov = 4000 of nrrec = 100000
                        ' gives Int(4) + 1 = 5. Values above 100, when more rows arrive than
                        ' expected, skip the update.
                        ok = Int(ov * 100.0# / .oReadFinalize.nrrec) + 1
                        If ok < 101 Then
                            ' A break request found here exits the loop, but the finalisation and
                            ' logging after the loop still run.
                            If NetTask.IsBreakASAP(.oReadFinalize.DifferentThread) Then Exit Do
                            CH = "    " & Means("Reading") & " <" & Trim(.ReaderProt.TITLE) & ">"
                            If .ODBCmode Then
                            Else
                                CH &= " " & Trim(srcNam)
                            End If
                            CH &= vbCrLf & "    " & "Records:  " &
                                    "Done" & "=" & Format(ov, "#,##0") &
                                    "   " & "OK" & "=" & Format(ov - .oReadFinalize.badrec, "#,##0") &
                                    "   " & "Rejected" & "=" & Format(.oReadFinalize.badrec, "#,##0")
                            Call MemoryStatusGet(oStm)
                            Call ProgressDataRead(oStm, ok, CH)
                        End If
                    End If
                End If 'nrrec>100

                ' With ETL on, ReadETL supplies the values and codes, so the extraction branches
                ' below do nothing. A failed ETL step drops the record.
                If .ETLon Then
                    If Not ReadETL(oStm, vx, False) Then GoTo FINE
                End If

                'Statement [acr]
                For I = 1 To .frCube
                    ' Plain variables (acr = 0) hold one value per record, taken by 1-based column
                    ' in ODBC and CSV modes or by start and width in fixed-width lines.
                    If .RVars(I).acr = 0 Then
                        If .ETLon Then
                        Else
                            If .ODBCmode Then
                                ix = .Vals(I).sVal
                                If s.RDBMStype > 50 Then
                                    .Vals(I).VarVal = RTrim(Convert.ToString(.FlatMDX.FieldValue(ix - 1)))
                                Else
                                    .Vals(I).VarVal = RTrim(s.NDST.GetValue(ix - 1).ToString)
                                End If
                            Else
                                If .CSVmode Then
                                    ix = .Vals(I).sVal
                                    .Vals(I).VarVal = RTrim(.rigaSplit(ix - 1))
                                Else
                                    .Vals(I).VarVal = RTrim(Mid(vx, .Vals(I).sVal, .Vals(I).wVal))
                                End If
                            End If
                        End If

                        If .Vals(I).VarVal = String.Empty Then
                            .Vals(I).VarValOK = False
                        Else
                            ' VarValOK decides whether the value is stored. Numbers must be
                            ' nonzero, strings nonblank, and dates must parse to a date whose
                            ' truncated OLE Automation value is not zero.
                            Select Case .Vals(I).VarValType
                                Case 0 ' DBLTYPE
                                    .Vals(I).VarValOK = False
                                    If SEP Then
                                        .Vals(I).VarValOK = Not CDbl(.Vals(I).VarVal) = 0
                                    Else
                                        .Vals(I).VarValOK = Not Val(.Vals(I).VarVal) = 0
                                    End If
                                Case 1 'STRTYPE
                                    .Vals(I).VarValOK = Not Trim(.Vals(I).VarVal) = String.Empty
                                Case 2 ' DATETYPE
                                    Dim xnow As Date
                                    .Vals(I).VarValOK = False
                                    .Vals(I).VarVal = Trim(.Vals(I).VarVal)

                                    If Date.TryParse(.Vals(I).VarVal, xnow) Then
                                        .Vals(I).VarValOK = CLng(xnow.ToOADate) <> 0 'NULLtime KO! <>0.0
                                    Else
                                        ' An 8-character date that does not parse is read as
                                        ' YYYYMMDD and retried as YYYY/MM/DD.
                                        If .Vals(I).VarVal.Length = 8 Then
                                            .Vals(I).VarVal = Left(.Vals(I).VarVal, 4) & "/" & _
                                                              Mid(.Vals(I).VarVal, 5, 2) & "/" & _
                                                              Right(.Vals(I).VarVal, 2)
                                            If Date.TryParse(.Vals(I).VarVal, xnow) Then
                                                .Vals(I).VarValOK = CLng(xnow.ToOADate) <> 0 'NULLtime KO! <>0.0
                                            End If
                                        End If
                                    End If
                            End Select
                            ' Numeric values are scaled by divi. For example, text "1500" with
                            ' divi 100 gives VarDbl 15.
                            If .Vals(I).VarValType = 0 Then
                                If SEP Then
                                    .Vals(I).VarDbl = CDbl(.Vals(I).VarVal) / .Vals(I).divi
                                Else
                                    .Vals(I).VarDbl = Val(.Vals(I).VarVal) / .Vals(I).divi
                                End If
                            End If
                        End If
                    Else
                        ' acr variables hold EaMax adjacent fields per record. In a fixed-width
                        ' line field ea starts at sVal + wVal*(ea-1), so sVal 10, wVal 5 and ea 3
                        ' read Mid(vx, 20, 5).
                        For ea = 1 To .EaMax
                            If .ODBCmode Then
                                .ValAcr(.iacr, ea, I) = CStr(s.NDST.GetValue(.Vals(I).sVal - 1 + (ea - 1)).ToString)
                            Else
                                .ValAcr(.iacr, ea, I) = Mid(vx, .Vals(I).sVal + .Vals(I).wVal * (ea - 1), .Vals(I).wVal)
                                If SEP Then .ValAcr(.iacr, ea, I) = .ValAcr(.iacr, ea, I).Replace(","c, "."c)
                            End If
                        Next
                    End If 'acr<>0
                Next

                For I = 1 To .frE
                    If .ETLon Then
                    Else
                        If .ODBCmode Then
                            ix = .Rents(I).scod - 1
                            If s.RDBMStype > 50 Then
                                ce = GetShortCOD(u, CStr(.FlatMDX.FieldValue(ix)))
                            Else
                                ce = GetDRSchef(oStm, ix)
                            End If
                            ' For entity TABL 7, a code that is non-numeric or longer than 8
                            ' characters is converted to yyyyMMdd if it parses as a date. It is
                            ' then cut to the entity width wco plus 2.
                            If .Rents(I).TABL = 7 Then 'tDATA
                                If Not IsNumeric(ce) OrElse ce.Length > 8 Then

                                    Dim itsDATE As Date
                                    If Date.TryParse(ce, itsDATE) Then
                                        ce = itsDATE.ToString("yyyyMMdd")
                                    End If
                                End If
                                ce = Trim(Left(ce, u.DDe(.Rents(I).TABL).wco + 2))
                            End If
                            If doLog Then
                                os = FixedLenString(ce, 200)
                                vx &= Left(os, u.DDe(.Rents(I).TABL).wco)
                            End If
                            .Rents(I).code = RTrim(ce)
                        Else
                            If .CSVmode Then
                                ix = .Rents(I).scod - 1
                                ce = CStr(.rigaSplit(ix))
                                If .Rents(I).TABL = 7 Then 'tDATA
                                    If Not IsNumeric(ce) OrElse ce.Length > 8 Then
                                        Dim itsDATE As Date
                                        If Date.TryParse(ce, itsDATE) Then
                                            ce = itsDATE.ToString("yyyyMMdd")
                                        End If

                                    End If

                                    ce = Trim(Left(ce, u.DDe(.Rents(I).TABL).wco + 2))
                                End If
                                .Rents(I).code = ce
                            Else
                                .Rents(I).code = RTrim(Mid(vx, .Rents(I).scod, .Rents(I).wCod))
                            End If
                        End If
                    End If 'ETLon

                    ' An empty code is stored as "_" so that it can still be looked up in the
                    ' dictionary.
                    If .Rents(I).code = String.Empty Then
                        .Rents(I).code = "_"
                    End If
                    ' Entities with TABL up to 10 must already exist in their code dictionary. An
                    ' unknown code drops the whole record without counting it in badrec.
                    If .Rents(I).TABL <= 10 Then 'non è una misura
                        If Not u.ENT(.Rents(I).TABL).XCDR.dicCX_ContainsKey(.Rents(I).code) Then
                            GoTo FINE
                        End If
                    End If
                Next

                'blocca chiave + estrai val
                For nv = 1 To .frCube
                    If .Vals(nv).VarValOK Then
                        Dim ny As Short = C_V_lastREN(nv)
                        ' Bucket = index of the last-dimension code modulo MAPSnr. For example,
                        ' code index 37 with MAPSnr 8 goes to TenRW(nv, 5), so the same code
                        ' always reaches the same writer.
                        TenRW(nv, .tenRentsXCDR(ny).dicCX_Get(.Rents(ny).code) Mod MAPSnr).AddCurRow()
                        If Err.Number > 0 Then
                            .oReadFinalize.badrec += 1
                            Err.Clear()
                        End If
                    End If
                Next

' Every path for a record ends here to decide whether another record follows. FlatMDX fetches its
' next row, data readers decide at Read, and streams stop at end of stream or once ov reaches
' SampleTopRecs.
FINE:
                If .ODBCmode Then
                    If s.RDBMStype > 50 Then
                        If .IsMeasureMD Then
                            yd = .FlatMDX.FlatCube(oStm)
                        Else
                            yd = .FlatMDX.FlatRow()
                        End If
                        wx = Not yd = -2
                    End If
                Else
                    wx = 0
                    wx = Not oStmTextReader.EndOfStream
                    ' ov is checked after counting, so SampleTopRecs = 100 processes 100 counted
                    ' rows.
                    If .SampleTopRecs > 0 Then
                        If ov >= .SampleTopRecs Then
                            wx = 0
                        End If
                    End If
                End If
            Loop

FINEREAD:
            On Error Resume Next

            '===============
            ' finalize write JDataBuf
            '===============

            TYPES_DB.DB10params.Concurrency.DataReadEnabled = True

            ' One Task per writer, filled in the same variable-then-bucket order as the grid. With
            ' ThreadsOneByOne each is awaited as soon as it starts, otherwise all run together and
            ' are awaited at once.
            Dim TT(.frCube * u.MAPSnr - 1) As Task
            Dim jz As Integer = -1
            For nv = 1 To .frCube
                For di = 0 To u.MAPSnr0
                    jz += 1
                    TT(jz) = TenRW(nv, di).FinalizeBuffer()
                    If COMMON_TYPES_NET.ThreadsOneByOne Then
                        TT(jz).Wait()
                    End If
                Next
            Next

            If Not COMMON_TYPES_NET.ThreadsOneByOne Then
                Task.WaitAll(TT)
            End If

            ' Dictionary counts and IdxsMax statistics are taken only from the first cube
            ' variable's DDv and its DDj.
            Dim oDDv As TYPES_DB.DDvType = u.DDv(oStm.oFrx.RVars(1).DDv)
            For j As Short = 0 To u.MAPSnr0
                Z_Test.tmpDIC_Count += oDDv.BAR5TEN.tenDICS(j).Count
                Z_Test.tmpDIC_Count_EachMAX = Math.Max(Z_Test.tmpDIC_Count_EachMAX, oDDv.BAR5TEN.tenDICS(j).Count)
            Next
            Dim oDDj As TYPES_DB.DDjType = oStm.oDtb.DDj(oDDv.CNJ)
            Z_Test.JarrIdxMax_Overall = 0
            Z_Test.JarrIdxMax_Max = 0
            Z_Test.JarrIdxMax_Min = Int32.MaxValue
            For j As Short = 0 To u.MAPSnr0
                Z_Test.JarrIdxMax_Overall += oDDj.IdxsMax(j)
                Z_Test.JarrIdxMax_Max = Math.Max(Z_Test.JarrIdxMax_Max, oDDj.IdxsMax(j))
                Z_Test.JarrIdxMax_Min = Math.Min(Z_Test.JarrIdxMax_Min, oDDj.IdxsMax(j))
            Next

            ' The concurrency flag goes back to the value saved before reading, only after every
            ' writer has finished.
            TYPES_DB.DB10params.Concurrency.DataReadEnabled = oDataReadEnabledTimes

            ' DDramV3 runs only when there are cube variables and memory did not run out.
            If .frCubeVer > 0 Then
                If Not .oReadFinalize.OutMem Then
                    Call DDramV3(u)
                End If
            End If

            Call BEng_Utils.MemoryStatusGet(oStm)

            .tparz = Timer - .inizio
            If .oReadFinalize.OutMem Then
                nt = "[WARNING! Out of Memory]"
            Else
                nt = "[" & oStm.SessionDTB.RAMprocess.ToString & "/" & oStm.SessionDTB.RAMfree.ToString & "]" & "Mb"
            End If
            ' The log records elapsed seconds, records read, records accepted (ov - badrec) and
            ' rejected, and a memory note.
            Call DtbLogSet(oStm, "FR", _
                                  Trim(.ReaderProt.TITLE), _
                                  False, _
                                  "", _
                                  srcNam, _
                                  .tparz, _
                                  ov, _
                                  ov - .oReadFinalize.badrec, _
                                  .oReadFinalize.badrec, _
                                  nt, "")
            ' Source cleanup follows the same mode split as the open: FlatMDX only clears the
            ' query text, a data reader is closed if it is still open, and the stream reader is
            ' closed.
            If .ODBCmode Then
                On Error Resume Next
                If s.RDBMStype > 50 Then
                    If Not IsNothing(s) Then
                        s.ODBCquery = String.Empty 'empty the object
                    End If
                Else
                    If Not IsNothing(s) Then
                        If Not IsNothing(s.NDST) Then
                            If Not s.NDST.IsClosed Then
                                s.NDST.Close()
                            End If
                        End If
                        s.ODBCquery = String.Empty 'empty the object
                    End If
                End If
            Else
                oStmTextReader.Close()
            End If

        End With
    End Sub

End Module
