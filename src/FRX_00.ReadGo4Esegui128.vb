' Loads the records of one data source into cube variables, reading from a text file
' (fixed-position or CSV), from a database reader, from a flattened multidimensional source when
' RDBMStype exceeds 50, or from an HTTP stream. For each row it extracts measure values and entity
' codes, merges the codes into entity tables, updates relationships, and adds the values into
' per-variable page buffers, which are written out when full and again at the end. Control moves
' through labels: escinp starts, chkLoop tests for more data, errLoop reads and processes a row,
' and nxtLine0 advances. Runtime errors pass through errload to nxtLine, which counts and logs a
' rejected row. Shared state lives in FR: counters in oReadFinalize, oldREnts for spotting changed
' codes, and the ValAcr/PghAcr128 slot buffers.
Imports BoardAdapters

Partial Public Module FRX_00

    '---------------------------------------------------------------------------
    Public Sub ReadGo4Esegui128(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef FileName As String,
                                ByRef prot As Short, ByRef errSTOP As Short, ByRef doLog As Short)
        '---------------------------------------------------------------------------
        Dim p As String
        Dim riga As String
        Dim riga1 As String
        Dim NomeLog As String
        Dim keyVal As Decimal
        Dim k As Integer
        Dim n As String = ""
        Dim v As Short
        Dim w As Short
        Dim D As Short
        Dim TEST As Boolean
        Dim bud As String
        Dim f As Short
        Dim cod As String
        Dim idx1 As Integer
        Dim idx2 As Integer
        Dim idx0 As Integer
        Dim x As Short
        Dim perc As Short
        Dim add As Boolean
        Dim or1 As Short
        Dim or2 As Integer
        Dim iddr As Integer
        Dim off As Integer
        Dim off1 As Decimal
        Dim tto As Decimal
        Dim bitv As String
        Dim colRead As Boolean
        Dim aDate As Date

        ' Stands in for an empty entity code; a description equal to it is replaced by NotAvail().
        Const NotAvailM = "_"

        Dim etcodTMP As String = String.Empty
        Dim LastEv As Integer
        Dim EndOfStream As Short
        Dim RIO As Utils.BoardConnectorStreamReader

        ' NDST is the open data reader whose columns are read by zero-based index in database
        ' mode.
        Dim con As COMMON_TYPES_D.oConType = oStm.SessionDTB.oCon
        Dim DDv As TYPES_DB.DDvType
        Dim RV As TYPES_DREAD.readCubeVerType
        Dim oBuf As THREADS.oBufType
        Dim NewTabItem As Boolean
        ' When wbDecChar is 44, numbers go through CDbl, which follows the current culture,
        ' instead of Val, which accepts only a dot as decimal separator; acr substrings also get
        ' commas swapped for dots.
        Dim ITA As Boolean = (wbDecChar = 44)
        Dim DTB As COMMON_TYPES_D.oDtbType = oStm.oDtb
        Dim FR As oFrxType = oStm.oFrx

        ' n is the zero padding string handed to LogRowError. Str puts a leading space before
        ' non-negative numbers, so nrrec = 12345 gives " 12345" and n = "000000".
        If oStm.SessionDTB.oCon.conDisableCounting Then
            n = New String("0"c, 10)
        Else
            n = New String("0"c, Len(Str(FR.oReadFinalize.nrrec)))
        End If

        MemoryStatusGet(oStm)

        ' 222222222222222222222222222222222222222222222222222222
        'Conversions
        On Error Resume Next
        ' 222222222222222222222222222222222222222222222222222222

        If Not FR.ODBCmode AndAlso Not FR.HTTPmode Then
            ' InStr finds the first dot, so "a.b.txt" logs to "a.LOG". A source file with a LOG
            ' extension logs to "name.___" so that FileKill does not delete the input.
            ' The first dot of the file name, not of a folder's name.
            Dim iDot As Integer = InStr(Len(FileName) - Len(IO.Path.GetFileName(FileName)) + 1, FileName, ".")
            If iDot > 0 Then
                p = Right(FileName, Len(FileName) - iDot)
                If UCase(p) = "LOG" Then
                    NomeLog = Left(FileName, iDot) & "___"
                Else
                    NomeLog = ""
                End If
            Else
                ' With no dot in the name, ".LOG" is added to it.
                NomeLog = FileName & ".LOG"
            End If
            If NomeLog = "" Then
                NomeLog = Left(FileName, iDot) & "LOG"
            End If
            ' Deletes any log left by an earlier run, so the rows logged below are only this
            ' run's.
            FileKill(NomeLog)
            bud = FileGetName(FileName)
        Else
            ' For database and HTTP sources the log goes into the Dataset folder, named from the
            ' first four characters of DbNam and prot - 10000 in three digits; DbNam "SALESDB"
            ' with prot 10007 gives "SALE_007.LOG". bud, the same name without extension, labels
            ' the source in progress text and in DtbLogSet.
            NomeLog = pathBASE & "\Dataset\" & Left(DTB.DbNam, 4) & "_" & Format(prot - 10000, "000") & ".LOG"
            BoardUtilities.BoardAsyncLogger.KillLogFile(NomeLog, False)
            bud = Left(DTB.DbNam, 4) & "_" & Format(prot - 10000, "000")
        End If

        'prepare read return object
        If Not errSTOP Then
            ' Applies only when errSTOP is zero, that is, when a bad row does not stop the read.
            FR.oReadFinalize.errResponse = 1
        End If

        ' k is the progress interval in rows: one twenty-fifth of the expected count, clamped to
        ' 500..50000. nrrec 100000 gives 4000, nrrec 5000 gives 200 raised to 500, and 2000000
        ' gives 80000 cut to 50000.
        k = FR.oReadFinalize.nrrec \ 25
        If k = 0 Then k = 1
        If k < 500 Then k = 500
        If k > 50000 Then k = 50000

        ' 222222222222222222222222222222222222222222222222222222
        'Conversions and Errors
        On Error GoTo errload
        ' 222222222222222222222222222222222222222222222222222222

        If FR.ODBCmode Then
            If con.RDBMStype > 50 Then
                ' If the flattened source cannot start, reading ends at once and no row is counted
                ' as bad.
                If Not FR.FlatMDX.Initialize Then GoTo endRead
            Else
                ' A failed connection is routed to the error handler, so it is reported like a row
                ' error.
                If Not RdbCONNECT_NCON(oStm, FR.ReaderProt.conName, "", "", False) Then GoTo errload
                ' Estraggo le righe
                With con.NFCT.Command
                    ' Runs the stored query, and later steps read columns from the reader left in
                    ' con.NDST.
                    .CommandText = con.ODBCquery
                    .Connection = con.NCON
                    con.NDST = .ExecuteReader
                End With
            End If
        ElseIf FR.HTTPmode Then
            Dim webrqst = Utils.BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, CreateCallback(oStm))
            ' Integer.MaxValue keeps a long download from timing out partway through.
            webrqst.Timeout = Integer.MaxValue
            RIO = webrqst.GetResponseStreamReader()
        Else
            RIO = New Utils.BoardConnectorStreamReader(FileName, FR.Encoding)
        End If

        '11 continue regular code 11
escinp:
        ' Start time for tparz, which endRead turns into the elapsed time logged with DtbLogSet.
        FR.inizio = Timer
        FR.tparz = 0
        ' EndOfStream is a Short used as "more data" rather than "end": nonzero loops, zero stops.
        ' In database mode with RDBMStype up to 50 it stays -1, so the first pass enters errLoop,
        ' where Read fetches the first row.
        EndOfStream = -1

        ' The flattened source is positioned on its first row before the loop. FlatCube or FlatRow
        ' returns -2 at the end, and Not on that Boolean stores -1 while rows remain.
        If FR.ODBCmode AndAlso con.RDBMStype > 50 Then
            If FR.IsMeasureMD Then
                LastEv = FR.FlatMDX.FlatCube(oStm)
            Else
                LastEv = FR.FlatMDX.FlatRow
            End If
            EndOfStream = Not (LastEv = -2)
        End If

        riga1 = String.Empty

        ' The header line is read once here and then overwritten, so data rows start after it.
        If FR.HasHeaders Then
            riga1 = RIO.ReadLine()
        End If
        If Not FR.ODBCmode Then EndOfStream = Not RIO.EndOfStream

        ' idx0 counts rows that reach processing. The jump tests for data before the first read,
        ' so an empty file does no work.
        idx0 = 0
        GoTo chkLoop

' Top of the per-row loop, reached from chkLoop while EndOfStream is nonzero.
errLoop:
        If Not FR.ODBCmode Then
            riga1 = RIO.ReadLine()
            ' Blank lines skip to the next row without being counted in idx0 or as rejected.
            If riga1.Trim = String.Empty Then GoTo nxtLine0

            If FR.CSVmode Then
                ' SetRigaSplitted fills FR.rigaSplit. When it fails, a line that still contains
                ' the separator is skipped, while a line without it ends the whole read.
                If Not (FR.SetRigaSplitted(riga1, False)) Then
                    If riga1.Contains(FR.CSVchar) Then
                        GoTo nxtLine0
                    Else
                        GoTo endRead
                    End If
                End If
            End If
        Else
            If con.RDBMStype > 50 Then
                ' A row event of -1 from the flattened source is skipped without being processed.
                If LastEv = -1 Then
                    GoTo nxtLine0
                End If
            Else
                ' Read advances the database reader and returns False after the last row, which
                ' ends reading.
                EndOfStream = con.NDST.Read
                If Not (EndOfStream) Then GoTo endRead
            End If

            ' With logging on, riga1 is cleared here and rebuilt from fixed-width code and
            ' description segments below, so each log line shows an image of the row.
            If doLog Then riga1 = String.Empty
        End If

        '-------------- Read Line --------------
        '--- record su tabella
        idx0 += 1

        ' x = 1 marks a row rejected for a new item on a non-appendable entity; nxtLine uses it to
        ' choose the message.
        x = 0

        ' Each row takes the next slot, iacr, in the acr buffers. Once the count passes RecBuf it
        ' is held at RecBuf and ReadSUBacrbuf2128 is called; endRead handles a partly filled
        ' buffer.
        If FR.eacr > 0 Then
            FR.iacr += 1
            If FR.iacr > FR.RecBuf Then
                FR.iacr = FR.RecBuf
                ReadSUBacrbuf2128(oStm, FR)
            End If

        End If
        If FR.oReadFinalize.nrrec > 100 Then
            If (idx0 Mod k = 0) Then
                ' Percent done is rounded down plus one: idx0 4000 of nrrec 100000 gives 5. Past
                ' 100, when more rows come than nrrec predicted, no progress is shown. The break
                ' check runs only on these progress rows.
                perc = CShort(Int(idx0 * 100.0 / FR.oReadFinalize.nrrec) + 1)
                If perc < 101 Then
                    If NetTask.IsBreakASAP(FR.oReadFinalize.DifferentThread) Then GoTo endRead
                    riga = "    " & Means("Reading") & " <" & Trim(FR.ReaderProt.TITLE) & ">"

                    If FR.ODBCmode Then
                    Else
                        riga = riga & " " & Trim(bud)
                    End If
                    riga = riga & vbCrLf & "    Records:  Done=" & Format(idx0, "#,##0") & "   OK=" & Format(idx0 - FR.oReadFinalize.badrec, "#,##0") & "   Rejected=" & Format(FR.oReadFinalize.badrec, "#,##0")

                    MemoryStatusGet(oStm)
                    ProgressDataRead(oStm, perc, riga)
                End If
            End If
        End If

        If FR.ETLon Then
            ' With ETL on, ReadETL supplies the values, which is why the extraction branches below
            ' are empty in that mode. A False result skips the row.
            If Not ReadETL(oStm, riga1, False) Then GoTo nxtLine0
        End If

        If FR.frCube > 0 Then
            '--- acr a 0: campi NON di acroread
            For or2 = 1 To FR.frCube
                ' Fields with acr 0 are single values; other fields are repeated groups stored per
                ' buffer slot in ValAcr.
                If FR.RVars(or2).acr = 0 Then

                    If FR.ETLon Then
                    ElseIf FR.ODBCmode Then
                        '-------------- odbc mode --------------
                        w = FR.Vals(or2).sVal
                        ' sVal is a one-based column number, so one is subtracted for the
                        ' zero-based FieldValue and GetValue.
                        If con.RDBMStype > 50 Then
                            FR.Vals(or2).VarVal = RTrim(FR.FlatMDX.FieldValue(w - 1).ToString)
                        Else
                            FR.Vals(or2).VarVal = RTrim(con.NDST.GetValue(w - 1).ToString)
                        End If
                    ElseIf FR.CSVmode Then
                        '-------------- CSV mode --------------
                        w = FR.Vals(or2).sVal
                        FR.Vals(or2).VarVal = RTrim(FR.rigaSplit(w - 1))
                    Else
                        '-------------- pos mode --------------
                        FR.Vals(or2).VarVal = RTrim(Mid(riga1, FR.Vals(or2).sVal, FR.Vals(or2).wVal))
                    End If

                    ' VarValOK False makes the cube update log warning RBT1826 for this value
                    ' instead of loading it.
                    If FR.Vals(or2).VarVal = String.Empty Then
                        FR.Vals(or2).VarValOK = False
                    Else
                        Select Case FR.Vals(or2).VarValType 'scelta tipo controllo e aggancio tipo
                            Case 0 'DBNumber
                                If ITA Then
                                    ' A number that converts to zero counts as not OK, so zero
                                    ' values are not loaded and are logged as warnings.
                                    FR.Vals(or2).VarValOK = (CDbl(FR.Vals(or2).VarVal) <> 0)
                                Else
                                    FR.Vals(or2).VarValOK = (Val(FR.Vals(or2).VarVal) <> 0)
                                End If
                            Case 1 ' DBText
                                FR.Vals(or2).VarValOK = (Trim(FR.Vals(or2).VarVal) <> String.Empty)
                            Case 2 'DBBytes on Board DateTime
                                ' Anything that fails both parses, or whose OLE Automation date
                                ' truncates to 0, stays not OK.
                                FR.Vals(or2).VarValOK = False
                                FR.Vals(or2).VarVal = Trim(FR.Vals(or2).VarVal)
                                If DateTime.TryParse(FR.Vals(or2).VarVal, aDate) Then
                                    FR.Vals(or2).VarValOK = (CLng(aDate.ToOADate()) <> 0)
                                Else
                                    'Try yyyymmdd
                                    If (FR.Vals(or2).VarVal.Length = 8) Then
                                        ' An eight-character value with no parseable form gets
                                        ' slashes after its fourth and sixth characters and is
                                        ' parsed again.
                                        FR.Vals(or2).VarVal = Left(FR.Vals(or2).VarVal, 4) & "/" & Mid(FR.Vals(or2).VarVal, 5, 2) & "/" & Right(FR.Vals(or2).VarVal, 2)
                                        If DateTime.TryParse(FR.Vals(or2).VarVal, aDate) Then
                                            FR.Vals(or2).VarValOK = (CLng(aDate.ToOADate()) <> 0)
                                        End If
                                    End If
                                End If
                        End Select
                        If FR.Vals(or2).VarValType = 0 Then
                            If ITA Then
                                ' VarDbl holds the number scaled by divi: "1250" with divi 100
                                ' gives 12.5. Types 1 to 4 add it into the buffers.
                                FR.Vals(or2).VarDbl = CDbl(FR.Vals(or2).VarVal) / FR.Vals(or2).divi
                            Else
                                FR.Vals(or2).VarDbl = Val(FR.Vals(or2).VarVal) / FR.Vals(or2).divi
                            End If
                        End If
                    End If
                Else
                    ' EaMax sub-values sit side by side: in text mode the group with sVal 10 and
                    ' wVal 5 yields characters 10, 15, 20 and so on; in database mode they are
                    ' consecutive columns.
                    For or1 = 1 To FR.EaMax
                        If FR.ODBCmode Then
                            FR.ValAcr(FR.iacr, or1, or2) = con.NDST.GetValue(FR.Vals(or2).sVal - 1 + (or1 - 1)).ToString
                        Else
                            FR.ValAcr(FR.iacr, or1, or2) = Mid(riga1, FR.Vals(or2).sVal + FR.Vals(or2).wVal * (or1 - 1), FR.Vals(or2).wVal)
                            If ITA Then
                                FR.ValAcr(FR.iacr, or1, or2) = FR.ValAcr(FR.iacr, or1, or2).Replace(","c, "."c)
                            End If
                        End If
                    Next
                End If
            Next
        End If

        For or2 = 1 To FR.frE
            If FR.ETLon Then
            ElseIf FR.ODBCmode Then
                FR.Rents(or2).desc = String.Empty

                ' scod is a one-based column here; w carries the zero-based index into GetShortCOD
                ' or GetDRSchef.
                w = FR.Rents(or2).scod - 1
                If con.RDBMStype > 50 Then
                    cod = GetShortCOD(DTB, CStr(FR.FlatMDX.FieldValue(w)))
                Else
                    cod = GetDRSchef(oStm, w)
                End If

                ' Table 7 codes that are not numeric, or are longer than eight characters, are
                ' parsed as dates and rewritten as yyyyMMdd, then cut to the entity's code width
                ' plus two.
                If FR.Rents(or2).TABL = 7 Then
                    If Not IsNumeric(cod) OrElse cod.Length > 8 Then
                        If DateTime.TryParse(cod, aDate) Then
                            cod = aDate.ToString("yyyyMMdd")
                        End If
                    End If
                    cod = Trim(Left(cod, DTB.DDe(FR.Rents(or2).TABL).wco + 2))
                End If

                If doLog Then
                    ' Padding to 200 before Left gives each logged segment an exact width, wco for
                    ' codes and wde for descriptions.
                    p = FixedLenString(cod, 200)
                    riga1 = riga1 & Left(p, DTB.DDe(FR.Rents(or2).TABL).wco)
                End If

                FR.Rents(or2).code = RTrim(cod)

                If FR.Rents(or2).sdes > 0 Then
                    w = FR.Rents(or2).sdes - 1
                    If con.RDBMStype > 50 Then
                        cod = CStr(FR.FlatMDX.FieldValue(w))
                    Else
                        cod = GetDRSchef(oStm, w)
                    End If

                    If doLog Then
                        p = FixedLenString(cod, 200)
                        riga1 = riga1 & Left(p, DTB.DDe(FR.Rents(or2).TABL).wde)
                    End If

                    '11 VERIFICA DECODIFICA 11
                    If w >= 0 Then
                        FR.Rents(or2).desc = RTrim(cod)
                    End If
                End If
            ElseIf FR.CSVmode Then
                FR.Rents(or2).desc = String.Empty

                w = FR.Rents(or2).scod - 1
                cod = FR.rigaSplit(w)

                If FR.Rents(or2).TABL = 7 Then
                    If Not IsNumeric(cod) OrElse cod.Length > 8 Then
                        If DateTime.TryParse(cod, aDate) Then
                            cod = aDate.ToString("yyyyMMdd")
                        End If
                    End If
                    cod = Trim(Left(cod, DTB.DDe(FR.Rents(or2).TABL).wco + 2))
                End If

                FR.Rents(or2).code = cod

                '11 VERIFICA DECODIFICA 11
                If FR.Rents(or2).sdes > 0 AndAlso (FR.rigaSplit.Length >= FR.Rents(or2).sdes) Then
                    FR.Rents(or2).desc = RTrim(FR.rigaSplit(FR.Rents(or2).sdes - 1))
                End If
            Else
                FR.Rents(or2).desc = String.Empty
                FR.Rents(or2).code = RTrim(Mid(riga1, FR.Rents(or2).scod, FR.Rents(or2).wCod))
                If FR.Rents(or2).sdes > 0 Then
                    FR.Rents(or2).desc = RTrim(Mid(riga1, FR.Rents(or2).sdes, FR.Rents(or2).wDes))
                End If
            End If

            '-------------- bcod item --------------
            If FR.Rents(or2).code = String.Empty Then
                FR.Rents(or2).code = NotAvailM
            End If

            If FR.Rents(or2).sdes > 0 Then
                If FR.Rents(or2).desc = String.Empty Then
                    FR.Rents(or2).desc = FR.Rents(or2).code
                End If
                If FR.Rents(or2).desc = NotAvailM Then
                    FR.Rents(or2).desc = NotAvail()
                End If
            End If
        Next

        '-------------- bcod item 22
        For or2 = 1 To FR.frE
            ' Only codes that changed since the last row are merged; unchanged ones keep the tidx
            ' worked out for an earlier row.
            If FR.Rents(or2).code <> FR.oldREnts(or2) Then
                ' For the time entity FR.et the merged code is the converted form etcodl: the raw
                ' column etw formatted as yyyyMMdd when etiType is 3, otherwise what RdbTime
                ' returns.
                If FR.Rents(or2).TABL = FR.et Then
                    FR.etcod = FR.Rents(or2).code

                    If FR.etiType = 3 Then ' per tempo profondità = 3
                        If con.RDBMStype > 50 Then
                            FR.etcodl = Format(FR.FlatMDX.FieldValue(FR.etw), "yyyyMMdd")
                        Else
                            FR.etcodl = Format(con.NDST.GetValue(FR.etw), "yyyyMMdd")
                        End If
                    Else
                        FR.etcodl = RdbTime(oStm, FR.et, FR.etcod)
                    End If

                    etcodTMP = FR.etcodl
                Else
                    etcodTMP = FR.Rents(or2).code
                End If

                NewTabItem = False
                'INSERISCO VALORI NELLA TABELLA ITEM
                DTB.ENT(FR.Rents(or2).TABL).BCodMerge(oStm, etcodTMP, (FR.Rents(or2).appn <> 0),
                                   TEST, FR.Rents(or2).desc, (FR.Rents(or2).descrepl <> 0),
                                   False, False, FR.oReadFinalize.OutMem, NewTabItem, True, FR.oReadFinalize.KLSentityLocked, False, 0)

                ' A corrupted database, out-of-memory or a locked entity sends the row to nxtLine,
                ' which then ends the read.
                If DTB.DTBcorrupted OrElse FR.oReadFinalize.OutMem OrElse FR.oReadFinalize.KLSentityLocked Then GoTo nxtLine

                ' New items, and items that TEST flags on appendable entities, set reload on the
                ' entity.
                If NewTabItem Then
                    FR.Rents(or2).reload = True
                End If

                If TEST Then 'VALORE DA NON CARICARE
                    If FR.Rents(or2).appn Then
                        FR.Rents(or2).reload = True
                    Else
                        'VALORE INTERROTTO
                        ValAcrClear(oStm)
                        ' A value not to be loaded on a non-appendable entity rejects the whole
                        ' row after clearing the acr values.
                        x = 1
                        'NB: se cliente interrotto, resetto il codice vecchio così da ricaricarlo anche se uguale (così che anche la tabprof possa ricalcolare il tidx e ricaricarlo all'interno del link)
                        FR.oldREnts(or2) = String.Empty
                        GoTo nxtLine
                    End If
                Else 'VALORE DA CARICARE
                    If FR.UseFilters Then
                        ' Rows outside the active selection are skipped silently and are not
                        ' counted as rejected.
                        If Not SelStatusQuery(oStm, FR.Rents(or2).TABL, oStm.SessionDTB.oEnt(FR.Rents(or2).TABL).Sidx) Then GoTo nxtLine0
                    End If
                End If

                ' tidx is the one-based position of the item that BCodMerge left in the session's
                ' Sidx; the key arithmetic below subtracts one from it.
                FR.Rents(or2).tidx = oStm.SessionDTB.oEnt(FR.Rents(or2).TABL).Sidx
                FR.oldREnts(or2) = FR.Rents(or2).code

                ' Entries after frE are entities reached through a relation: scod names the parent
                ' table and wCod the relation offset. A relation with no value yet is filled by
                ' BEngReadSUBrelNa before tidx is read from it.
                If FR.frEI > FR.frE Then
                    For or1 = (FR.frE + 1) To FR.frEI
                        If FR.Rents(or1).scod = FR.Rents(or2).TABL Then
                            'posizione entità in tabprof a seconda del suo INK
                            If DTB.ENT(FR.Rents(or2).TABL).B_RelMoreGet(oStm, FR.Rents(or1).wCod) = 0 Then
                                BEngReadSUBrelNa(oStm, or1, or2)
                            End If

                            FR.Rents(or1).tidx = DTB.ENT(FR.Rents(or2).TABL).B_RelMoreGet(oStm, FR.Rents(or1).wCod)
                        End If
                    Next
                End If
            End If
        Next

        '-------------- SETREL --------------
        If FR.frR > 0 Then
            For or2 = 1 To FR.frR
                iddr = 0
                '11 RECUPERO VECCHIO TIDX 11
                iddr = DTB.ENT(FR.Rels(or2).less).B_RelMoreGet(oStm, FR.Rels(or2).offs)

                ' The stored parent index is rewritten only when unset or different from this
                ' row's, which also flags ReloadEMX. The hash set makes RelsUpdated get each child
                ' entity once.
                If iddr = 0 OrElse iddr <> FR.Rents(FR.Rels(or2).more).tidx Then

                    FR.oReadFinalize.ReloadEMX = True

                    DTB.ENT(FR.Rels(or2).less).B_RelMoreSet(oStm, FR.Rels(or2).offs, FR.Rents(FR.Rels(or2).more).tidx)

                    If Not FR.oReadFinalize.RelsHashSet.Contains(FR.Rels(or2).less) Then
                        FR.oReadFinalize.RelsHashSet.Add(FR.Rels(or2).less)
                        FR.oReadFinalize.RelsUpdated.Add(FR.Rels(or2).less)
                    End If
                End If
            Next
        End If

        '-------------- update item --------------
        If FR.frCubeVer > 0 Then
            For or2 = 1 To FR.frCubeVer
                ' Variables tagged XESCLUDI are skipped here and at endRead.
                If FR.RVars(or2).tbl <> "XESCLUDI" Then 'se la variabile non deve essere scartata

                    RV = FR.RVars(or2)

                    DDv = DTB.DDv(RV.DDv)

                    If FR.Vals(RV.valn).VarValOK OrElse RV.acr <> 0 Then
                        keyVal = 0
                        off1 = 0
                        idx1 = 0
                        off = 0
                        tto = 0

                        ' With a simple join, the first dimension's tidx - 1 is the cell index
                        ' idx1 and the others add into the page offset off1 through their kpag
                        ' multipliers. With tidx 5, 2, 4 and kpag 10 and 100 this gives idx1 = 4
                        ' and off1 = 10*1 + 100*3 = 310. The acr dimension is left out.
                        If RV.CNJ = 0 Then
                            'congiunzioni semplici (senza STOP)
                            If RV.acr <> 1 Then
                                'se chiave da addizionare
                                keyVal = CDec(FR.Rents(RV.enti(1)).tidx - 1)
                            End If
                            idx1 = CInt(keyVal)
                            For or1 = 2 To RV.nrd
                                If RV.acr <> or1 Then
                                    'se chiave da addizionare
                                    off1 += RV.kpag(or1) * CDec(FR.Rents(RV.enti(or1)).tidx - 1)
                                End If
                            Next

                        Else
                            'congiunzioni complesse (senza STOP)
                            add = True
                            For or1 = 1 To RV.nrd
                                If RV.isj(or1) = False Then
                                    If RV.acr <> or1 Then
                                        'se chiave da addizionare
                                        off1 += RV.kpag(or1) * CDec(FR.Rents(RV.enti(or1)).tidx - 1)
                                    End If
                                ElseIf RV.acr = or1 Then
                                    add = False
                                Else
                                    'se chiave da addizionare
                                    keyVal += RV.kpag(or1) * CDec(FR.Rents(RV.enti(or1)).tidx - 1)
                                End If
                            Next

                            If add Then
                                'search
                                colRead = False
                                f = RV.CNJ
                                ' LastH caches keyVal + 1, so a key of 0 is told apart from an
                                ' empty cache, and LastS caches its index. Repeated keys skip
                                ' IdxOf; the lookup uses the 128-bit or 64-bit structure according
                                ' to EngineBit.
                                If DTB.DDj(f).LastH = keyVal + 1 Then
                                    idx1 = DTB.DDj(f).LastS
                                Else
                                    If DTB.DDj(f).EngineBit = BoardSharedStructures.EngineBit.ENG128 Then
                                        idx1 = DTB.DDj(f).JAR5128.IdxOf(keyVal, DTB.DDj(f).IdxMax, colRead, False, False)
                                    Else
                                        idx1 = DTB.DDj(f).JAR5064.IdxOf(keyVal, DTB.DDj(f).IdxMax, colRead, False, False)
                                    End If
                                    DTB.DDj(f).LastH = keyVal + 1
                                    DTB.DDj(f).LastS = idx1
                                End If
                            End If
                        End If

                        '-------------- acr: item NON search --------------
                        If RV.acr = 0 Then
                            oBuf = RV.oBuf
                            tto = off1

                            ' idx1 splits into page off and position idx2: with idx1 1050 and
                            ' h_FLD_NR 256, off is 4 and idx2 is 26.
                            off = CInt(Int(idx1 / DDv.h_FLD_NR))
                            idx2 = idx1 - (off * DDv.h_FLD_NR)
                            D = 0
                            ' Buffered pages are searched newest first for the same page and
                            ' offset, so consecutive rows that hit one page share it.
                            For v = oBuf.PageVRB To 1 Step -1
                                If oBuf.Jbuf(v) = off Then
                                    If oBuf.Pbuf128(v) = tto Then
                                        D = -1
                                        Exit For
                                    End If
                                End If
                            Next
                            '22 RITORNO PUNTATORE CONDIZIONALE
                            If Not D Then
                                'reset 22
                                If oBuf.PageVRB = FR.MaxBuf Then
                                    If DDv.EngineBit = BoardSharedStructures.EngineBit.ENG128 Then
                                        ReadGo4Esegui128BUF_H(oStm, or2, DDv, oBuf)
                                    Else
                                        ReadGo4Esegui064128BUF_H(oStm, or2, DDv, oBuf)
                                    End If
                                    If FR.oReadFinalize.OutMem Then GoTo nxtLine
                                    oBuf.PageVRB = 0
                                End If

                                oBuf.PageVRB += 1
                                v = oBuf.PageVRB
                                oBuf.Jbuf(v) = off
                                oBuf.Pbuf128(v) = tto
                                Select Case DDv.typ
                                    Case 1 'Single
                                        Array.Clear(oBuf.FbufS(v).f, 0, oBuf.FbufS(v).f.Length)
                                    Case 2 'Double
                                        Array.Clear(oBuf.FbufD(v).f, 0, oBuf.FbufD(v).f.Length)
                                    Case 3
                                        Array.Clear(oBuf.FbufI(v).f, 0, oBuf.FbufI(v).f.Length)
                                    Case 4
                                        Array.Clear(oBuf.FbufC(v).f, 0, oBuf.FbufC(v).f.Length)
                                    Case 5
                                        Array.Clear(oBuf.FbufT1(v).f, 0, oBuf.FbufT1(v).f.Length)
                                    Case 6
                                    Case 7
                                        Array.Clear(oBuf.FbufG(v).f, 0, oBuf.FbufG(v).f.Length)
                                    Case 8 'File
                                        Array.Clear(oBuf.FbufT3(v).f, 0, oBuf.FbufT3(v).f.Length)
                                        Array.Clear(oBuf.FbufB(v).f, 0, oBuf.FbufB(v).f.Length)
                                End Select
                            End If

                            'update
                            Select Case DDv.typ
                                Case 1
                                    oBuf.FbufS(v).f(idx2) += FR.Vals(RV.valn).VarDbl
                                Case 2
                                    oBuf.FbufD(v).f(idx2) += FR.Vals(RV.valn).VarDbl
                                Case 3
                                    oBuf.FbufI(v).f(idx2) += FR.Vals(RV.valn).VarDbl
                                Case 4
                                    oBuf.FbufC(v).f(idx2) += FR.Vals(RV.valn).VarDbl
                                Case 5
                                    oBuf.FbufT1(v).f(idx2) = ReadType(oStm, RV.DDv, FR.Vals(RV.valn).VarVal)

                                Case 6
                                    'NON POSSO CARICARE UN TESTO DA VARIABILE TEXTDATO, va sostituita con semantica corrente relativa al file

                                Case 7
                                    oBuf.FbufG(v).f(idx2) = CDate(FR.Vals(RV.valn).VarVal)

                                Case 8
                                    bitv = ReadType(oStm, RV.DDv, FR.Vals(RV.valn).VarVal)
                                    If Not String.IsNullOrEmpty(bitv) AndAlso FileExists(bitv) Then
                                        oBuf.FbufT3(v).f(idx2) = 1 'true
                                        oBuf.FbufB(v).f(idx2) = bitv
                                    Else
                                        oBuf.FbufT3(v).f(idx2) = 0 'false
                                        oBuf.FbufB(v).f(idx2) = String.Empty
                                    End If
                            End Select

                        Else
                            '-------------- acr: item search --------------
                            FR.PghAcr128(0, FR.iacr, or2) = keyVal
                            FR.PghAcr128(1, FR.iacr, or2) = off1
                            FR.PghAcr128(2, FR.iacr, or2) = idx1
                        End If
                    Else
                        ' Error trapping is off only while the warning is logged. The row goes on
                        ' and is not counted as rejected.
                        On Error Resume Next
                        LogRowError("Warning : RBT1826 The value [" & FR.Vals(RV.valn).VarVal & "] found on column " & FR.Vals(RV.valn).sVal.ToString & " is not valid and cannot be loaded into the cube",
                                    doLog, NomeLog, n, con, FR, riga1, idx0)
                        On Error GoTo errload
                    End If
                End If
            Next
        End If

        GoTo nxtLine0

        ' 222222222222222222222222222222222222222222222222222222
errload:
        '222222222222222222222222222222222222222222222222222222
        If Err.Number = 7 Then
            DTB.BeXmlHDRstory.AddNewEvent(oStm, True, "30044", "DataReader Out of Memory", "ReadGo4exec128", Trim(FR.ReaderProt.TITLE), String.Empty)
            FR.oReadFinalize.OutMem = True
        End If

        If IsMyComputer Then MsgBox(Err.Description)

        BoardErr(oStm, 2)

        ' Resume clears the error and continues at nxtLine, so every trapped error costs one
        ' rejected row.
        Resume nxtLine

        '22222222 Next Line and exec
nxtLine:
        '222222222222222222222222222222222222222222222222222222
        On Error Resume Next
        '222222222222222222222222222222222222222222222222222222

        FR.oReadFinalize.badrec = FR.oReadFinalize.badrec + 1
        ' The message is chosen in priority order: corruption, out-of-memory, locked entity, a
        ' rejected new item, and then the stream's last error message.
        If DTB.DTBcorrupted Then 'transaction failed
            FR.oReadFinalize.errMsg = "Error : RBT0072 Out of Memory"
        ElseIf FR.oReadFinalize.OutMem Then
            FR.oReadFinalize.errMsg = "Error : RBT0071 Out of Memory"
        ElseIf FR.oReadFinalize.KLSentityLocked Then
            FR.oReadFinalize.errMsg = "Error : RBT0073 Entity Locked by other Cluster-Slave"
        Else
            If x = 1 Then
                FR.oReadFinalize.errMsg = "Error : RBT1825 New Item Found on column " & or2.ToString & " [" & etcodTMP & "]"
            Else
                FR.oReadFinalize.errMsg = oStm.ERRmessage
            End If
        End If
        x = 0

        LogRowError(FR.oReadFinalize.errMsg, doLog, NomeLog, n, con, FR, riga1, idx0)

        ' Besides errSTOP, the fatal conditions and a missing file reader end the read after the
        ' row is logged.
        If errSTOP OrElse FR.oReadFinalize.OutMem OrElse DTB.DTBcorrupted OrElse FR.oReadFinalize.KLSentityLocked OrElse (Not FR.ODBCmode AndAlso RIO Is Nothing) Then
            GoTo endRead
        End If

        ' Trapping is re-armed before the next row is fetched.
        On Error GoTo errload
        '----------------------------------------------------------------------
nxtLine0:
        '----------------------------------------------------------------------

        If FR.ODBCmode Then
            ' Advances the flattened source; -2 from FlatCube or FlatRow turns EndOfStream to
            ' zero.
            If con.RDBMStype > 50 Then
                If FR.IsMeasureMD Then
                    LastEv = FR.FlatMDX.FlatCube(oStm)
                Else
                    LastEv = FR.FlatMDX.FlatRow
                End If
                EndOfStream = Not (LastEv = -2)
            End If
        Else
            EndOfStream = Not RIO.EndOfStream
            ' With SampleTopRecs 10, the loop stops after the row that makes idx0 reach 10.
            If FR.SampleTopRecs > 0 Then
                If idx0 >= FR.SampleTopRecs Then
                    EndOfStream = False
                End If
            End If
        End If

chkLoop:
        ' Any nonzero value starts another row; zero falls through to endRead.
        If EndOfStream Then GoTo errLoop

endRead:
        '----------------------------------------------------------------------
        'chiusura fine file parametri
        '----------------------------------------------------------------------
        On Error Resume Next
        ' Writing is skipped after out-of-memory. The partly filled acr buffer is processed first,
        ' then each variable's page buffer is written unless errResponse is 3, and DDramV3 runs
        ' last.
        If FR.frCubeVer > 0 Then
            If Not FR.oReadFinalize.OutMem Then
                If (FR.eacr > 0) AndAlso (FR.iacr > 0) Then
                    ReadSUBacrbuf2128(oStm, FR)
                End If
                '-------------- write FILE --------------
                For or2 = 1 To FR.frCubeVer
                    If FR.RVars(or2).tbl <> "XESCLUDI" Then 'variable not discarded
                        If FR.oReadFinalize.errResponse <> 3 Then
                            DDv = DTB.DDv(FR.RVars(or2).DDv)
                            If DDv.EngineBit = BoardSharedStructures.EngineBit.ENG128 Then
                                ReadGo4Esegui128BUF_H(oStm, or2, DDv, FR.RVars(or2).oBuf)
                            Else
                                ReadGo4Esegui064128BUF_H(oStm, or2, DDv, FR.RVars(or2).oBuf)
                            End If
                        End If
                    End If
                Next or2
                DDramV3(DTB)
            End If
        End If

        MemoryStatusGet(oStm)
        ' Timer counts seconds since midnight, so tparz is the elapsed seconds since escinp.
        FR.tparz = Timer - FR.inizio

        Dim tpartxt As String
        If FR.oReadFinalize.OutMem Then
            tpartxt = "[WARNING! Out of Memory]"
        Else
            tpartxt = "[" & oStm.SessionDTB.RAMprocess.ToString & "/" & oStm.SessionDTB.RAMfree.ToString & "]Mb"
        End If

        ' Logs total rows, accepted rows (idx0 - badrec) and rejected rows, together with the
        ' memory text.
        DtbLogSet(oStm, "FR", Trim(FR.ReaderProt.TITLE), False, "", bud, FR.tparz, idx0, idx0 - FR.oReadFinalize.badrec, FR.oReadFinalize.badrec, tpartxt, "")

        If FR.ODBCmode Then
            ' 222222222222222222222222222222222222222222222222222222
            'Conversions
            On Error Resume Next
            ' 222222222222222222222222222222222222222222222222222222
            If con.RDBMStype > 50 Then
                ' Database mode clears the stored query and closes the reader if still open; file
                ' and HTTP modes close RIO.
                If Not IsNothing(con) Then
                    con.ODBCquery = String.Empty
                End If
            Else
                If Not IsNothing(con) Then
                    If Not IsNothing(con.NDST) Then
                        If Not con.NDST.IsClosed Then
                            con.NDST.Close()
                        End If
                    End If
                    con.ODBCquery = String.Empty
                End If
            End If
        Else
            RIO.Close()
        End If
    End Sub

End Module
