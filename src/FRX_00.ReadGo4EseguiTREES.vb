' Reads records from a fixed-width or CSV text file, an HTTP response stream, or a database source
' (a DbCommand reader, or the FlatMDX flattener when RDBMStype exceeds 50), and loads them into
' the database entities and their relations. Each record goes through three passes over shared
' oStm.oFrx state: the first fills Rents(i).code/desc for the frE entity columns, the second
' merges changed codes into the entities and stores their indexes in Rents(i).tidx, and the third
' writes relation pointers from those indexes. Rejected rows go to warnlog, which counts and logs
' them and then either resumes at prossimo or stops. Everything ends at fine, which writes the
' read summary and closes the source.
Imports BoardAdapters.Utils
Imports BoardAdapters

Partial Public Module FRX_00

    Public Sub ReadGo4EseguiTREES(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef FileName As String,
                       ByRef prot As Short, ByRef errSTOP As Short, ByRef doLog As Short)
        Dim percento As Short, FileLog As String
        Dim Style As String
        Dim ix As Int32, itg As Int32, DoNewEnt As Boolean, SqlReader As BoardConnectorStreamReader
        Dim RigaMono As String, NrrecStep As Int32
        Dim DONE As Boolean, NewItem As Short, FileTitle As String, ProgressMsg As String

        Dim miss As String = ""
        ' DDiCh holds a zero-based field index in the first pass and a Rents index for the extra
        ' related entries in the second pass.
        Dim DDiCh As Short, tmp As String, cntrec As Short
        Dim i As Int32, DVAL As String, ColVAL As String = String.Empty

        Dim oCon As COMMON_TYPES_D.oConType = oStm.SessionDTB.oCon
        Style = wbDecChar
        Dim oDtb As COMMON_TYPES_D.oDtbType = oStm.oDtb
        With oStm.oFrx
            If oStm.SessionDTB.oCon.conDisableCounting Then
                miss = New String("0"c, 10)
            Else        'prepara la maschera per numerare i record
                ' The zero mask is as wide as Str(nrrec), and Str adds a leading space for
                ' positive numbers: nrrec = 1234 gives " 1234", so the mask is "00000".
                miss = New String("0"c, Len(Str(.oReadFinalize.nrrec)))
            End If
            MemoryStatusGet(oStm)
            ' Errors raised while the log name is built and the old log removed are ignored until
            ' the handler is switched to noOPEN below.
            On Error Resume Next
            If Not .ODBCmode AndAlso Not .HTTPmode Then
                ' The first dot of the file name, not of a folder's name.
                Dim iDot As Integer = InStr(Len(FileName) - Len(IO.Path.GetFileName(FileName)) + 1, FileName, ".")
                ' Examples: "C:\d\sales.txt" gives an empty FileLog here and "C:\d\sales.LOG"
                ' below; "sales.log" gives "sales.___"; "sales" gives "sales.LOG"; "a.b.txt" uses
                ' the first dot and gives "a.LOG".
                If iDot > 0 Then  'è specificata estensione?
                    tmp = Right(FileName, Len(FileName) - iDot)
                    If UCase(tmp) = "LOG" Then
                        FileLog = Left(FileName, iDot) & "___"
                    Else
                        FileLog = String.Empty
                    End If
                Else
                    FileLog = FileName & ".LOG"
                End If
                If FileLog = String.Empty Then
                    FileLog = Left(FileName, iDot) & "LOG"
                End If
                FileKill(FileLog)
                FileTitle = FileGetName(FileName)
            Else
                ' Database and HTTP sources log under pathBASE\Dataset: DbNam "SALESDB" with prot
                ' 10007 gives "SALE_007.LOG".
                FileLog = pathBASE & "\Dataset\" &
                          Left(oStm.oDtb.DbNam, 4) & "_" & Format(prot - 10000, "000") & ".LOG"
                BoardUtilities.BoardAsyncLogger.KillLogFile(FileLog, False)
                FileTitle = Left(oDtb.DbNam, 4) & "_" & Format(prot - 10000, "000")
            End If
            ' errResponse is set to 1 when errSTOP is zero (false).
            If Not errSTOP Then .oReadFinalize.errResponse = 1
            ' Progress is reported every nrrec/25 records, clamped to 500..20000: nrrec 100000
            ' gives 4000, and nrrec 5000 gives 200, which is raised to 500.
            NrrecStep = .oReadFinalize.nrrec \ 25
            If NrrecStep = 0 Then NrrecStep = 1
            If NrrecStep < 500 Then NrrecStep = 500 'mai meno di 500
            If NrrecStep > 20000 Then NrrecStep = 20000 'mai più di 20000
            ' From here on, any runtime error jumps to noOPEN, which reports it and falls through
            ' into warnlog.
            On Error GoTo noOPEN
            If .ODBCmode Then
                If oCon.RDBMStype > 50 Then 'FlatMDX
                    If Not .FlatMDX.Initialize() Then GoTo fine
                Else
                    ' On the non-FlatMDX database path, the command's result reader is kept in
                    ' oCon.NDST; each row is pulled with Read() at the top of the loop and closed
                    ' at fine.
                    If Not RdbCONNECT_NCON(oStm, .ReaderProt.conName, String.Empty, String.Empty, False) Then
                        GoTo noOPEN
                    End If
                    Dim cmd As System.Data.Common.DbCommand
                    cmd = oCon.NFCT.Command
                    cmd.CommandText = oCon.ODBCquery
                    cmd.Connection = oCon.NCON
                    oCon.NDST = cmd.ExecuteReader
                End If
            ElseIf .HTTPmode Then
                Dim httpRequest As BoardWebRequest = BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, TYPES_DREAD.CreateCallback(oStm))
                httpRequest.Timeout = Int32.MaxValue
                SqlReader = httpRequest.GetResponseStreamReader
            Else
                SqlReader = New BoardConnectorStreamReader(FileName, .Encoding)
            End If
            ' Timer counts seconds since midnight; fine stores the elapsed time in .tparz.
            .inizio = Timer
            .tparz = 0   'init
            ' cntrec drives the loop as a VB boolean (-1 continue, 0 stop). For FlatMDX it comes
            ' from the first row fetch, where itg = -2 means no more rows. Other sources leave it
            ' at -1 and decide at each Read/ReadLine.
            cntrec = -1
            If .ODBCmode Then
                If oCon.RDBMStype > 50 Then 'FlatMDX
                    If .IsMeasureMD Then
                        itg = .FlatMDX.FlatCube(oStm)
                    Else
                        itg = .FlatMDX.FlatRow()
                    End If
                    cntrec = (itg <> -2)
                End If
            End If

            RigaMono = String.Empty
            ' The header line is read and discarded here; the first ReadLine in the loop
            ' overwrites it.
            If .HasHeaders Then
                RigaMono = SqlReader.ReadLine()
            End If

            ' ix counts only records that reach the processing passes, not blank or skipped lines.
            ' It feeds progress, the sample limit, the row number in the error log and the final
            ' counts.
            ix = 0 'cntrec non serve + se ODBCmode
            Do While cntrec <> 0    'se è -1 allora legge ancora (odbc A FALSE, odbc+msr A TRUE)
                If Not .ODBCmode Then
                    RigaMono = SqlReader.ReadLine()
                    If RigaMono Is Nothing OrElse RigaMono.Trim = String.Empty Then GoTo prossimo
                    ' A CSV line that fails to split ends the whole read if it has no separator;
                    ' one that contains the separator is skipped.
                    If .CSVmode AndAlso Not .SetRigaSplitted(RigaMono, False) Then
                        If Not RigaMono.Contains(.CSVchar) Then
                            GoTo fine    'se trova una riga bianca SEGNA FINE
                        Else
                            GoTo prossimo
                        End If
                    End If
                Else
                    If oCon.RDBMStype > 50 Then 'FlatMDX
                        ' itg = -1 from FlatMDX skips this row without counting it.
                        If itg = -1 Then GoTo prossimo
                    Else
                        ' Read() returns a Boolean, stored as -1/0, so False ends the read at
                        ' fine.
                        cntrec = oCon.NDST.Read()        'se è -1 allora legge ancora (odbc A FALSE, odbc+msr A TRUE)
                        If Not cntrec Then GoTo fine
                    End If
                    ' With logging on, RigaMono is rebuilt from the field values in column widths
                    ' below, so a rejected database row can still be written to the log.
                    If doLog Then RigaMono = String.Empty
                End If
                ix = ix + 1
                NewItem = 0
                ' iacr advances one step per record and is held at RecBuf, where ReadSUBacrbuf2064
                ' is called.
                If .eacr > 0 Then   'se c'è il file c-r...
                    .iacr = .iacr + 1    'comincia a sfogliare il file c-r
                    If .iacr > .RecBuf Then
                        .iacr = .RecBuf
                        ReadSUBacrbuf2064(oStm, oStm.oFrx)
                    End If
                End If
                If .oReadFinalize.nrrec > 100 Then
                    If ix Mod NrrecStep = 0 Then
                        ' Example: nrrec 100000, step 4000, ix 4000 gives Int(4.0)+1 = 5%. Values
                        ' over 100, when ix passes the nrrec estimate, are not shown.
                        percento = Int(ix * 100.0 / .oReadFinalize.nrrec) + 1
                        If percento <= 100 Then
                            ' A thread interruption is noticed only here, at progress steps.
                            If NetTask.IsBreakASAP(.oReadFinalize.DifferentThread) Then GoTo fine 'per thread interrotto
                            ProgressMsg = "    " & Means("Reading") & " <" & Trim(.ReaderProt.TITLE) & ">"
                            If Not .ODBCmode Then
                                ProgressMsg = ProgressMsg & " " & Trim(FileTitle)
                            End If
                            ProgressMsg = ProgressMsg & vbNewLine & "    Records:  Done=" & Format(ix, "#,##0") &
                                             "   OK=" & Format(ix - .oReadFinalize.badrec, "#,##0") & "   Rejected=" & Format(.oReadFinalize.badrec, "#,##0")
                            MemoryStatusGet(oStm)
                            ProgressDataRead(oStm, percento, ProgressMsg)
                        End If
                    End If
                End If
                If .ETLon Then
                    ' In ETL mode ReadETL prepares the column values, so the first pass does
                    ' nothing for it. A False return skips the record without counting it as
                    ' rejected.
                    If Not ReadETL(oStm, RigaMono, False) Then GoTo prossimo
                End If

                'PRIMO CICLO: leggere modificare e accodare
                For i = 1 To .frE  ' prende codice e descrizioni
                    If .ETLon Then
                        'nulla
                    ElseIf .ODBCmode Then
                        .Rents(i).desc = String.Empty
                        ' scod and sdes are 1-based field positions; the readers take 0-based
                        ' indexes.
                        DDiCh = .Rents(i).scod - 1
                        If oCon.RDBMStype > 50 Then 'FlatMDX
                            DVAL = GetShortCOD(oDtb, CStr(.FlatMDX.FieldValue(DDiCh)))
                        Else
                            DVAL = GetDRSchef(oStm, DDiCh)
                        End If
                        ' For TABL 7, values that are non-numeric or longer than 8 characters are
                        ' parsed as dates and rewritten as yyyyMMdd ("2012-02-23" becomes
                        ' "20120223"). The value is then cut to wco+2 characters; with wco = 6
                        ' that keeps 8.
                        If .Rents(i).TABL = 7 Then
                            Dim receivedDate As Date
                            If Not IsNumeric(DVAL) OrElse DVAL.Length > 8 Then 'prova a convertire può essere []
                                If Date.TryParse(DVAL, receivedDate) Then
                                    DVAL = receivedDate.ToString("yyyyMMdd")
                                End If
                            End If
                            'può essere LIKE 20120223000000 oppure '20121302'
                            DVAL = Trim(Left(DVAL, oDtb.DDe(.Rents(i).TABL).wco + 2))
                        End If
                        If doLog Then
                            tmp = FixedLenString(DVAL, 200)
                            RigaMono = RigaMono & Left(tmp, oDtb.DDe(.Rents(i).TABL).wco)
                        End If
                        .Rents(i).code = RTrim(DVAL)

                        'prende la Description (è a -1 se la descrizione non ce la un campo)
                        If .Rents(i).sdes > 0 Then
                            DDiCh = .Rents(i).sdes - 1
                            If oCon.RDBMStype > 50 Then 'FlatMDX
                                DVAL = CStr(.FlatMDX.FieldValue(DDiCh))
                            Else
                                DVAL = GetDRSchef(oStm, DDiCh)
                            End If
                            If doLog Then
                                tmp = FixedLenString(DVAL, 200)
                                RigaMono = RigaMono & Left(tmp, oDtb.DDe(.Rents(i).TABL).wde)
                            End If
                            If DDiCh >= 0 Then .Rents(i).desc = RTrim(DVAL)
                        End If
                    ElseIf .CSVmode Then
                        .Rents(i).desc = String.Empty
                        DDiCh = .Rents(i).scod - 1
                        DVAL = .rigaSplit(DDiCh)
                        If .Rents(i).TABL = 7 Then
                            Dim receivedDate As Date
                            If Not IsNumeric(DVAL) OrElse DVAL.Length > 8 Then 'prova a convertire può essere []
                                If Date.TryParse(DVAL, receivedDate) Then
                                    DVAL = receivedDate.ToString("yyyyMMdd")
                                End If
                            End If
                            'può essere LIKE 20120223000000 oppure '20121302'
                            DVAL = Trim(Left(DVAL, oDtb.DDe(.Rents(i).TABL).wco + 2))
                        End If
                        .Rents(i).code = DVAL
                        ' The description is taken only when the split line has at least sdes
                        ' fields; otherwise it stays empty.
                        If .Rents(i).sdes > 0 AndAlso
                            .rigaSplit.Length >= .Rents(i).sdes Then .Rents(i).desc = RTrim(.rigaSplit(.Rents(i).sdes - 1))
                    Else
                        .Rents(i).desc = String.Empty
                        'prende il COD
                        .Rents(i).code = RTrim(Mid(RigaMono, .Rents(i).scod, .Rents(i).wCod))
                        'prende la Description (è a -1 se la descrizione non ce la un campo)
                        If .Rents(i).sdes > 0 Then
                            .Rents(i).desc = RTrim(Mid(RigaMono, .Rents(i).sdes, .Rents(i).wDes))
                        End If
                    End If
                    ' A blank code becomes "_". Where a description column exists, a blank
                    ' description takes the code, so an all-blank pair ends as "_" with the
                    ' NotAvail() text.
                    If .Rents(i).code = String.Empty Then .Rents(i).code = "_" ' cod blank=Not Available
                    If .Rents(i).sdes > 0 Then
                        If .Rents(i).desc = String.Empty Then .Rents(i).desc = .Rents(i).code
                        If .Rents(i).desc = "_" Then .Rents(i).desc = NotAvail()  'campo descrizione vuoto
                    End If
                Next i
                ' accoda (cioè genera coda a partire dalla chiave) 
                For i = 1 To .frE  ' prende codice e descrizioni
                    ' Only codes that differ from the previous record's value are merged; an
                    ' unchanged column keeps its earlier tidx, so runs of equal keys cost one
                    ' merge.
                    If .Rents(i).code <> .oldREnts(i) Then
                        '...se si tratta del campo tempo
                        If .Rents(i).TABL = .et Then  'è un campo TEMPO
                            .etcod = .Rents(i).code
                            If .etiType = 3 Then ' si tratta di un campo DATE
                                If oCon.RDBMStype > 50 Then 'FlatMDX
                                    .etcodl = Format(.FlatMDX.FieldValue(.etw), "yyyyMMdd")
                                Else
                                    .etcodl = Format(oCon.NDST.GetValue(.etw), "yyyyMMdd")
                                End If
                            Else
                                .etcodl = RdbTime(oStm, .et, .etcod) 'come da .etcod (caller), ricava .etcodl
                            End If
                            'non in modalita: usa etcodl (la label)
                            ColVAL = .etcodl
                        Else
                            ColVAL = .Rents(i).code
                        End If
                        DoNewEnt = False
                        'ACCODA DescrKey ? 
                        oDtb.ENT(.Rents(i).TABL).BCodMerge(oStm, ColVAL, .Rents(i).appn, DONE, _
                                                   .Rents(i).desc, .Rents(i).descrepl, False, _
                                                   False, .oReadFinalize.OutMem, DoNewEnt, True, .oReadFinalize.KLSentityLocked, False, 0)
                        ' After the merge, the code reads DONE, DoNewEnt and the out-of-memory and
                        ' lock flags. Any fatal flag goes to warnlog, which then stops at fine.
                        If oDtb.DTBcorrupted OrElse .oReadFinalize.OutMem OrElse .oReadFinalize.KLSentityLocked Then GoTo warnlog 'abbiamo finito
                        If DoNewEnt Then .Rents(i).reload = 1
                        ' DONE on an appending column only marks a reload. Otherwise the row is
                        ' rejected as a new item, and oldREnts is cleared so the next record
                        ' merges this column again.
                        If DONE Then
                            If .Rents(i).appn Then    'VC 
                                .Rents(i).reload = 1
                            Else
                                ValAcrClear(oStm)
                                NewItem = 1 ' flag new item acquired
                                .oldREnts(i) = String.Empty   ' così ricomincia...
                                GoTo warnlog 'abbiamo finito
                            End If
                        ElseIf .UseFilters Then
                            ' A row that fails the filter is skipped silently and is not counted
                            ' in badrec.
                            If Not SelStatusQuery(oStm, .Rents(i).TABL, oStm.SessionDTB.oEnt(.Rents(i).TABL).Sidx) Then
                                GoTo prossimo
                            End If
                        End If

                        .Rents(i).tidx = oStm.SessionDTB.oEnt(.Rents(i).TABL).Sidx
                        .oldREnts(i) = .Rents(i).code
                        ' Extra Rents entries between frE+1 and frEI whose scod equals this
                        ' column's TABL read a relation pointer at offset wCod. A zero pointer
                        ' first goes through BEngReadSUBrelNa, and the pointer is then stored as
                        ' that entry's tidx.
                        If .frEI > .frE Then
                            For DDiCh = .frE + 1 To .frEI
                                If .Rents(DDiCh).scod = .Rents(i).TABL Then
                                    If oDtb.ENT(.Rents(i).TABL).B_RelMoreGet(oStm, .Rents(DDiCh).wCod) = 0 Then
                                        BEngReadSUBrelNa(oStm, DDiCh, i)
                                    End If
                                    .Rents(DDiCh).tidx = _
                                        oDtb.ENT(.Rents(i).TABL).B_RelMoreGet(oStm, .Rents(DDiCh).wCod)
                                End If
                            Next DDiCh
                        End If
                    End If
                Next i

                'SECONDO CICLO
                If .frR > 0 Then
                    For i = 1 To .frR
                        Dim nullifiedMore As Int32 = 0 'more pointer read
                        ' Each relation pointer at offs in the "less" entity is rewritten when it
                        ' is zero or differs from the current index of the "more" column. The hash
                        ' set keeps RelsUpdated free of duplicates, and the list keeps first-seen
                        ' order.
                        nullifiedMore = oDtb.ENT(.Rels(i).less).B_RelMoreGet(oStm, .Rels(i).offs)
                        'fix difetto correzione rel 051  del 13/01/2012
                        If nullifiedMore = 0 OrElse nullifiedMore <> .Rents(.Rels(i).more).tidx Then
                            .oReadFinalize.ReloadEMX = True
                            oDtb.ENT(.Rels(i).less).B_RelMoreSet(oStm, .Rels(i).offs, .Rents(.Rels(i).more).tidx)
                            If Not .oReadFinalize.RelsHashSet.Contains(.Rels(i).less) Then
                                .oReadFinalize.RelsHashSet.Add(.Rels(i).less)
                                .oReadFinalize.RelsUpdated.Add(.Rels(i).less)
                            End If
                        End If
                    Next i
                End If
prossimo:
                ' prossimo fetches the next FlatMDX row or tests for end of stream. The DbCommand
                ' path leaves cntrec alone and relies on Read() at the top of the loop.
                If .ODBCmode Then
                    If oCon.RDBMStype > 50 Then 'FlatMDX
                        If .IsMeasureMD Then
                            itg = .FlatMDX.FlatCube(oStm)
                        Else
                            itg = .FlatMDX.FlatRow()
                        End If
                        cntrec = (itg <> -2)
                    End If
                Else
                    cntrec = Not SqlReader.EndOfStream
                    ' Reading stops once ix reaches SampleTopRecs. Blank and CSV-skipped rows do
                    ' not raise ix, so they do not count toward the sample.
                    If .SampleTopRecs > 0 AndAlso ix >= .SampleTopRecs Then cntrec = 0
                End If
            Loop
            GoTo fine

noOPEN:     'ERR!
            ' VB error 7 is "Out of memory"; setting OutMem makes warnlog stop the read.
            If Err.Number = 7 Then
                oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, CInt("30045"), "DataReader Out of Memory", "ReadGo4exec064", Trim(.ReaderProt.TITLE), String.Empty)
                .oReadFinalize.OutMem = True
            End If
            If IsMyComputer Then MsgBox(Err.Description)
            BoardErr(oStm, 2)
            Err.Clear()

warnlog:    'warning!!
            'errore, salva warnings e prosegue
            On Error Resume Next
            ' Every pass through here, including one coming from noOPEN, counts one rejected
            ' record. The message is chosen in priority order: corrupted database, out of memory,
            ' locked entity, new item, then oStm.ERRmessage.
            .oReadFinalize.badrec = .oReadFinalize.badrec + 1
            If oDtb.DTBcorrupted Then
                .oReadFinalize.errMsg = "Error : RBT0072 Out of Memory"
            ElseIf .oReadFinalize.OutMem Then
                .oReadFinalize.errMsg = "Error : RBT0071 Out of Memory"
            ElseIf .oReadFinalize.KLSentityLocked Then
                .oReadFinalize.errMsg = "Error : RBT0073 Entity Locked by other Cluster-Slave"
            ElseIf NewItem = 1 Then
                ' i and ColVAL still hold the column and value from the merge that found the new
                ' item.
                .oReadFinalize.errMsg = "Error : RBT1825 New Item Found on column " & _
                    i.ToString & " [" & ColVAL & "]"
            Else
                .oReadFinalize.errMsg = oStm.ERRmessage
            End If
            NewItem = 0

            LogRowError(.oReadFinalize.errMsg, doLog, FileLog, _
                        miss, oCon, oStm.oFrx, RigaMono, ix)
            ' The read continues after a rejected row unless errSTOP is set or a fatal flag is
            ' raised.
            If errSTOP OrElse .oReadFinalize.OutMem OrElse oDtb.DTBcorrupted OrElse
                .oReadFinalize.KLSentityLocked Then 'ha ordinano stop o memoria insufficiente
                GoTo fine
            End If
            ' On Error GoTo -1 clears the active error state, so the noOPEN handler can trap
            ' errors again after resuming.
            On Error GoTo -1
            On Error GoTo noOPEN
            GoTo prossimo

fine:
            'attenzione: qui questo flag è sincronizzato con quello del chiamante
            On Error Resume Next
            ' Errors are ignored during cleanup so the summary is still written. The log receives
            ' processed (ix), accepted (ix - badrec) and rejected counts, plus either memory use
            ' in Mb or an out-of-memory warning.
            MemoryStatusGet(oStm)
            .tparz = Timer - .inizio
            If .oReadFinalize.OutMem Then
                tmp = "[WARNING! Out of Memory]"
            Else
                tmp = "[" & oStm.SessionDTB.RAMprocess.ToString & "/" & oStm.SessionDTB.RAMfree.ToString & "]Mb"
            End If
            DtbLogSet(oStm, "FR", Trim(.ReaderProt.TITLE), False, "", FileTitle, .tparz, ix, ix - .oReadFinalize.badrec, .oReadFinalize.badrec, tmp, "")
            If .ODBCmode Then
                'svuota la command
                On Error Resume Next
                If oCon.RDBMStype > 50 Then 'FlatMDX
                    If Not IsNothing(oCon) Then
                        oCon.ODBCquery = String.Empty
                    End If
                Else
                    If Not IsNothing(oCon) Then
                        ' The database reader is closed only when it exists and is still open; the
                        ' query text is cleared either way.
                        If Not IsNothing(oCon.NDST) AndAlso
                            Not oCon.NDST.IsClosed Then oCon.NDST.Close()
                        oCon.ODBCquery = String.Empty
                    End If
                End If
            Else
                SqlReader.Close()
            End If
        End With
    End Sub

End Module
