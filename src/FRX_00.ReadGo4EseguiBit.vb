' Loads one data source into in-memory bit pages: rows come from the FlatMDX source or an ODBC
' data reader, an HTTP stream or a local text file, and each row's entity codes are read from
' their columns, merged into the entity catalogs and turned into per-variable cell keys.
' ReadGo4EseguiBit drives the read loop and keeps a buffer of up to MaxBuf pages for each cube
' variable. Each page is a 16384-bit array, addressed by a page number and a combined key of the
' other dimensions. When a buffer fills, and once more at the end, ReadGo4EseguiBitBUF_H ORs its
' pages into the variable's BAR5064 dictionary and BAR5lstBit list. Rejected rows are counted in
' oReadFinalize.badrec and, when logging is on, written to an error log.
Imports BoardAdapters.Utils
Imports BoardCommon.COMMON_TYPES_NET
Imports BoardCommon.COMMON_TYPES_D
Imports BEng.TYPES_DREAD
Imports BoardCommon.BoardDataBase
Imports BoardUtilities.BoardExtensions
Imports BoardUtilities

Partial Public Module FRX_00

    ''' <summary>
    ''' Writes one rejected row to the error log, and does nothing when doLog is 0. In ODBC mode the
    ''' message comes from oReadFinalize.errMsg and the errorMsg argument is ignored. In flat mode
    ''' the row is padded to wmaxlen so the record tags line up.
    ''' </summary>
    Private Sub LogRowError(ByVal errorMsg As String, ByVal doLog As Short, ByVal errFname As String, ByVal wformat As String, ByVal hCon As oConType, ByVal oFrx As oFrxType, ByVal riga As String, ByVal currec As Integer)
        If doLog = 0 Then Return
        If oFrx.ODBCmode AndAlso oFrx.frCubeVer > 0 Then
            ' With cube variables in ODBC mode, each measure column is appended as a number
            ' right-aligned in 20 characters, so a value of 42 adds 18 spaces and then "42"; sVal
            ' is 1-based, hence the minus one.
            For j As Short = 1 To oFrx.frCube
                If hCon.RDBMStype > 50 Then
                    riga += Right(StrDup(20, " ") & Val(oFrx.FlatMDX.FieldValue(CInt(oFrx.Vals(j).sVal - 1)).ToString), 20)

                Else
                    riga += Right(StrDup(20, " ") & Val(hCon.NDST.GetValue(CInt(oFrx.Vals(j).sVal - 1)).ToString), 20)
                End If
            Next
        End If
        If oFrx.ODBCmode Then
            BoardAsyncLogger.Log(errFname, riga & " [Rec." & Format$(currec, wformat) & "] " & oFrx.oReadFinalize.errMsg & vbCrLf, False)
        Else
            BoardAsyncLogger.Log(errFname, riga.PadRight(oFrx.wmaxlen, " "c) & "[Rec." & Format$(currec, wformat) & "] " & errorMsg & vbCrLf, False)
        End If
    End Sub

    ''' <summary>
    ''' Reads every record of the source and fills the bit buffers. Control jumps between labels: L5
    ''' handles errors, L7 rejects a record, L8 fetches the next record and L10 ends the read. Rows
    ''' skipped through L8 are neither counted nor logged, but rows reaching L7 are. errSTOP set to
    ''' nonzero makes the first rejected record end the whole read.
    ''' </summary>
    Public Sub ReadGo4EseguiBit(ByVal oStm As oStmType, ByRef FileName As String, ByRef prot As Short,
                                ByRef errSTOP As Short, ByRef doLog As Short)
        Const BuffUnusedZero As Short = 0
        Dim fstr As String
        Dim errFname As String
        Dim xstop As Integer
        Dim leggi As Short
        Dim newItem As Short
        Dim currec As Integer
        Dim j As Integer
        Dim okKey As Boolean
        Dim chiave As String = String.Empty
        Dim dr As BoardConnectorStreamReader
        Dim hCon As oConType
        Dim hDtb As oDtbType
        Dim oFrx As oFrxType
        Dim riga As String
        Dim wDec As Short
        Dim k As Short
        Dim kDim As Short
        Dim ixCol As Short
        Dim Ris As String
        Dim t As Short
        Dim newKy As Double
        Dim Key As Integer
        Dim BitKey As Integer
        Dim mdxRes As Integer
        Dim ixBuf As Short
        Dim wHdr As String

        hCon = oStm.SessionDTB.oCon
        hDtb = oStm.oDtb
        oFrx = oStm.oFrx
        Dim StrWrite As String
        ' Builds a Format pattern of zeros as wide as Str(nrrec), including the sign space Str
        ' adds, so record numbers in the log are zero-padded; with nrrec 1234 the pattern is
        ' "00000" and record 12 prints as "00012".
        StrWrite = New String("0"c, Len(Str(oFrx.oReadFinalize.nrrec)))


        MemoryStatusGet(oStm)
        ' Errors while the log file is prepared are ignored until the handler is armed below.
        On Error Resume Next

        If oFrx.ODBCmode OrElse oFrx.HTTPmode Then
            ' For database and HTTP sources, the log name is built from the first four characters
            ' of the database name and prot minus 10000 in three digits, so prot 10007 gives the
            ' suffix "_007".
            errFname = pathBASE & "\Dataset\" & Left(hDtb.DbNam, 4) & "_" & Format$(prot - 10000, "000") & ".LOG"
            BoardAsyncLogger.KillLogFile(errFname, False)
            fstr = Left(hDtb.DbNam, 4) & "_" & Format$(prot - 10000, "000")
        Else
            ' When the input already has a LOG extension, the error log uses "___" instead so the
            ' input is not overwritten. Otherwise the text after the first dot is replaced by LOG,
            ' so "a.txt" becomes "a.LOG".
            ' The first dot of the file name, not of a folder's name.
            Dim iDot As Integer = InStr(Len(FileName) - Len(IO.Path.GetFileName(FileName)) + 1, FileName, ".")
            If iDot > 0 Then
                errFname = Right(FileName, Len(FileName) - iDot)
                If UCase(errFname) = "LOG" Then
                    errFname = Left(FileName, iDot) & "___"
                Else
                    errFname = String.Empty
                End If
            Else
                ' With no dot in the file name, ".LOG" is appended, so "data" logs to "data.LOG".
                errFname = FileName & ".LOG"
            End If
            If errFname = String.Empty Then errFname = Left(FileName, iDot) & "LOG"
            BoardAsyncLogger.KillLogFile(errFname, False)
            fstr = FileGetName(FileName)
        End If

        ' errResponse becomes 1 only when errSTOP is 0. The final flush at L10 is skipped only
        ' when errResponse is 3.
        If Not errSTOP Then
            oFrx.oReadFinalize.errResponse = 1
        End If
        ' Sets the progress interval to one twenty-fifth of the expected record count, with a
        ' floor of 500. Above 50000 it drops to 20000: for 100000 records it is 4000, and for
        ' 2000000 records it is 20000.
        xstop = oFrx.oReadFinalize.nrrec \ 25
        If xstop = 0 Then xstop = 1
        If xstop < 500 Then xstop = 500
        If xstop > 50000 Then xstop = 20000
        ' From here on, any runtime error goes to L5, which rejects the current record and then
        ' carries on or stops.
        On Error GoTo L5
        If oFrx.ODBCmode Then
            ' An RDBMStype above 50 selects the FlatMDX row source; lower values run
            ' hCon.ODBCquery through a data reader kept in hCon.NDST. A failed FlatMDX
            ' initialization ends the read without records.
            If hCon.RDBMStype > 50 Then
                If Not oFrx.FlatMDX.Initialize Then GoTo L10
            Else
                If Not RdbCONNECT_NCON(oStm, oFrx.ReaderProt.conName, "", "", False) Then GoTo L5
                With hCon.NFCT.Command
                    .CommandText = hCon.ODBCquery
                    .Connection = hCon.NCON
                    hCon.NDST = .ExecuteReader
                End With
            End If

        ElseIf oFrx.HTTPmode Then
            Dim HttpReq As BoardWebRequest = BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, TYPES_DREAD.CreateCallback(oStm))
            ' The HTTP response is read with no practical timeout, so slow sources are never cut
            ' off by the request itself.
            HttpReq.Timeout = Int32.MaxValue

            dr = HttpReq.GetResponseStreamReader
        Else
            dr = New BoardConnectorStreamReader(FileName, oFrx.Encoding)
        End If

L0:
        oFrx.inizio = Timer : oFrx.tparz = 0
        ' leggi acts as the loop condition, with -1 meaning continue. The FlatMDX source primes it
        ' from its first fetch, where -2 means no more rows. A flat source sets it from
        ' EndOfStream. With the ODBC reader it stays -1 until Read fails at the top of an
        ' iteration.
        leggi = -1
        If oFrx.ODBCmode Then
            If hCon.RDBMStype > 50 Then
                If oFrx.IsMeasureMD Then
                    mdxRes = oFrx.FlatMDX.FlatCube(oStm)
                Else
                    mdxRes = oFrx.FlatMDX.FlatRow
                End If
                leggi = CShort(mdxRes <> -2)
            End If
        End If
        riga = String.Empty
        ' The header line is read and then overwritten by the first data line, so it is never
        ' parsed.
        If oFrx.HasHeaders Then
            riga = dr.ReadLine()
        End If
        If oFrx.ODBCmode = False Then leggi = CShort(Not dr.EndOfStream)
        currec = 0
        While leggi

L1:
            If oFrx.ODBCmode = False Then
                riga = dr.ReadLine()
                ' Blank lines go straight to the next read without being counted.
                If riga.Trim = String.Empty Then GoTo L8
                If oFrx.CSVmode Then
                    ' A CSV line that cannot be split ends the whole read if it has no separator
                    ' at all; otherwise it is skipped silently.
                    If oFrx.SetRigaSplitted(riga, False) = False Then
                        If riga.Contains(oFrx.CSVchar) = False Then GoTo L10
                        GoTo L8  ' SKIP riga e NO Errore
                    End If
                End If
            ElseIf hCon.RDBMStype > 50 Then
                ' An mdxRes of -1 skips the row without counting it, keeping the loop in step with
                ' FlatMDX.
                If mdxRes = -1 Then GoTo L8 ' Sync Flatmdx Frx
            Else
                leggi = CShort(hCon.NDST.Read())
                If Not leggi Then GoTo L10
            End If
            ' newItem is reset for each record, so the L7 message names a new item only for the
            ' record that found it.
            currec += 1
            newItem = 0

            ' Progress is reported only for sources of more than 100 records, every xstop records.
            ' k is the percentage plus one, so record 4000 of 100000 gives 5. A break request seen
            ' here ends the read as if the source were exhausted.
            If oFrx.oReadFinalize.nrrec > 100 AndAlso currec Mod xstop = 0 Then
                k = CShort(Int(currec * 100.0 / oFrx.oReadFinalize.nrrec) + 1)
                If k < 101 Then
                    If NetTask.IsBreakASAP(oFrx.oReadFinalize.DifferentThread) Then GoTo L10
                    wHdr = "    " & Means("Reading") & " <" & Trim(oFrx.ReaderProt.TITLE) & ">"
                    If oFrx.ODBCmode = False Then wHdr = wHdr & " " & Trim(fstr)
                    wHdr = wHdr & vbCrLf _
                    & "    Records:  Done=" & Format(currec, "#,##0") _
                    & "   OK=" & Format$(currec - oFrx.oReadFinalize.badrec, "#,##0") _
                    & "   Rejected=" & Format$(oFrx.oReadFinalize.badrec, "#,##0")
                    MemoryStatusGet(oStm)
                    ProgressDataRead(oStm, k, wHdr)
                End If
            End If ' currec Mod xstop

            ' ReadETL returning False drops the row silently. With ETL on, the column extraction
            ' below does nothing, so entity codes stay as ReadETL left them.
            If oFrx.ETLon Then
                If Not ReadETL(oStm, riga, False) Then
                    GoTo L8
                End If
            End If

            ' Every measure value starts each record as "1" and marked valid.
            For j = 1 To oFrx.frCube
                oFrx.Vals(j).VarVal = "1" : oFrx.Vals(j).VarValOK = True
            Next

            For j = 1 To oFrx.frE
                If oFrx.ETLon Then

                ElseIf oFrx.ODBCmode Then
                    oFrx.Rents(j).desc = String.Empty
                    ' scod holds a 1-based column number, so it is shifted to the 0-based index
                    ' the row sources use.
                    ixCol = CShort(oFrx.Rents(j).scod - 1)
                    Ris = If(hCon.RDBMStype > 50, SKE_Main.GetShortCOD(hDtb, oFrx.FlatMDX.FieldValue(ixCol)), GetDRSchef(oStm, ixCol))
                    ' For table 7, text that is not numeric or is longer than 8 characters is
                    ' tried as a date and rewritten as eight yyyyMMdd digits. The result is then
                    ' cut to the table's code width plus two.
                    If oFrx.Rents(j).TABL = 7 Then
                        If Not IsNumeric(Ris) OrElse Ris.Length > 8 Then
                            Dim dtData As DateTime
                            If DateTime.TryParse(Ris, dtData) Then
                                Ris = dtData.ToString("yyyyMMdd")
                            End If
                        End If
                        Ris = Trim(Left(Ris, hDtb.DDe(oFrx.Rents(j).TABL).wco + 2))
                    End If
                    oFrx.Rents(j).code = RTrim(Ris)
                    If oFrx.Rents(j).sdes > 0 Then
                        ixCol = CShort(oFrx.Rents(j).sdes - 1)
                        Ris = If(hCon.RDBMStype > 50, CStr(oFrx.FlatMDX.FieldValue(ixCol)), GetDRSchef(oStm, ixCol))
                        If ixCol >= 0 Then
                            oFrx.Rents(j).desc = RTrim(Ris)
                        End If
                    End If
                ElseIf oFrx.CSVmode Then
                    oFrx.Rents(j).desc = String.Empty
                    ixCol = CShort(oFrx.Rents(j).scod - 1)
                    Ris = oFrx.rigaSplit(ixCol)
                    If oFrx.Rents(j).TABL = 7 Then
                        If Not IsNumeric(Ris) OrElse Ris.Length > 8 Then
                            Dim dtData As DateTime
                            If DateTime.TryParse(Ris, dtData) Then
                                Ris = dtData.ToString("yyyyMMdd")
                            End If
                        End If
                        Ris = Trim(Left(Ris, hDtb.DDe(oFrx.Rents(j).TABL).wco + 2))
                    End If
                    'CSV PARSING HACK
                    oFrx.Rents(j).code = Ris
                    ' A description column past the end of the split row leaves the description
                    ' empty, and it is filled in below.
                    If oFrx.Rents(j).sdes > 0 AndAlso oFrx.rigaSplit.Length >= CInt(oFrx.Rents(j).sdes) Then
                        oFrx.Rents(j).desc = RTrim(oFrx.rigaSplit(CInt(oFrx.Rents(j).sdes - 1)))
                    End If
                Else
                    oFrx.Rents(j).desc = String.Empty
                    ' In fixed-width lines, code and description are 1-based slices: scod 5 with
                    ' wCod 3 on "ABCDEFGH" gives "EFG", with trailing blanks trimmed.
                    oFrx.Rents(j).code = RTrim(Mid$(riga, oFrx.Rents(j).scod, oFrx.Rents(j).wCod))
                    If oFrx.Rents(j).sdes > 0 Then
                        oFrx.Rents(j).desc = RTrim(Mid$(riga, oFrx.Rents(j).sdes, oFrx.Rents(j).wDes))
                    End If
                End If

                ' An empty code is stored as "_". Where a description column exists, an empty
                ' description takes the code, and a description of "_" becomes NotAvail().
                If oFrx.Rents(j).code = String.Empty Then
                    oFrx.Rents(j).code = "_"
                End If

                If oFrx.Rents(j).sdes > 0 Then
                    If oFrx.Rents(j).desc = String.Empty Then
                        oFrx.Rents(j).desc = oFrx.Rents(j).code
                    End If
                    If oFrx.Rents(j).desc = "_" Then
                        oFrx.Rents(j).desc = NotAvail()
                    End If
                End If
            Next j

            For j = 1 To oFrx.frE
                ' Codes are merged only when they differ from the previous record's code in the
                ' same slot; an unchanged code keeps the tidx found before.
                If oFrx.Rents(j).code <> oFrx.oldREnts(j) Then

                    ' For the time entity et, the merge key is the converted time code etcodl
                    ' instead of the raw code. When etiType is 3, that key is the etw column
                    ' formatted as yyyyMMdd.
                    If oFrx.Rents(j).TABL = oFrx.et Then
                        oFrx.etcod = oFrx.Rents(j).code
                        If oFrx.etiType = 3 Then
                            'differentMsr Blend e.g. Time:January Sales:99
                            oFrx.etcodl = Format$(If(hCon.RDBMStype > 50,
                                                   oFrx.FlatMDX.FieldValue(oFrx.etw),
                                                   hCon.NDST.GetValue(oFrx.etw)), "yyyyMMdd")

                        Else
                            oFrx.etcodl = RdbTime(oStm, oFrx.et, oFrx.etcod)
                        End If
                        chiave = oFrx.etcodl
                    Else
                        chiave = oFrx.Rents(j).code
                    End If
                    Dim _Phantom As Boolean = False

                    oStm.oDtb.ENT(oFrx.Rents(j).TABL).BCodMerge(oStm, chiave, oFrx.Rents(j).appn <> 0, okKey, oFrx.Rents(j).desc,
                                                                oFrx.Rents(j).descrepl <> 0, False, False, oFrx.oReadFinalize.OutMem, _Phantom, True, False, False, 0)
                    ' A corrupted database or an out-of-memory merge rejects the record directly
                    ' through L7, so BoardErr is not called for it.
                    If hDtb.DTBcorrupted OrElse oFrx.oReadFinalize.OutMem Then GoTo L7
                    If _Phantom Then oFrx.Rents(j).reload = True ' no Catalog FUSION: Force REload
                    ' When okKey comes back set, an entity with appn nonzero is marked for reload
                    ' and processing continues. Otherwise the record is rejected with the RBT1825
                    ' new-item message. oldREnts is cleared so the same code is merged again on
                    ' the next record.
                    If okKey Then
                        If oFrx.Rents(j).appn <> 0 Then
                            oFrx.Rents(j).reload = True
                            GoTo L3
                        End If
                        ValAcrClear(oStm)
                        newItem = 1
                        oFrx.oldREnts(j) = String.Empty
                        GoTo L7
                    ElseIf oFrx.UseFilters Then
                        'Slice Selection on List SPLIT Register
                        If Not SelStatusQuery(oStm, oFrx.Rents(j).TABL, oStm.SessionDTB.oEnt(oFrx.Rents(j).TABL).Sidx) Then
                            GoTo L8
                        End If
                    End If
L3:
                    ' tidx is the 1-based index the cell key uses below, taken from the session
                    ' entity's current Sidx.
                    oFrx.Rents(j).tidx = oStm.SessionDTB.oEnt(oFrx.Rents(j).TABL).Sidx

                    oFrx.oldREnts(j) = oFrx.Rents(j).code

                    ' Relation slots after frE, whose scod names this table, get their tidx from
                    ' B_RelMoreGet. When that returns 0, BEngReadSUBrelNa is called first, and the
                    ' lookup is repeated.
                    If oFrx.frEI > oFrx.frE Then
                        For k = CShort(oFrx.frE + 1) To oFrx.frEI
                            If oFrx.Rents(k).scod = oFrx.Rents(j).TABL Then
                                If hDtb.ENT(oFrx.Rents(j).TABL).B_RelMoreGet(oStm, CShort(oFrx.Rents(k).wCod)) = 0 Then
                                    BEngReadSUBrelNa(oStm, k, j)
                                End If
                                oFrx.Rents(k).tidx = hDtb.ENT(oFrx.Rents(j).TABL).B_RelMoreGet(oStm, CShort(oFrx.Rents(k).wCod))
                            End If
                        Next
                    End If

                End If
            Next j

            ' For each variable not marked XESCLUDI, the cell key is built from 0-based entity
            ' indexes, and the dimension at position acr is left out. The first dimension gives
            ' the position Key. The others, weighted by kpag, add up to newKy, which selects the
            ' bit page with BitKey.
            If oFrx.frCubeVer > 0 Then
                ' VALUE=f(E,E,..)
                For j = 1 To oFrx.frCubeVer
                    If oFrx.RVars(j).tbl <> "XESCLUDI" Then
                        With oFrx.RVars(j)
                            Dim oDDv As DDvType = hDtb.DDv(.DDv)
                            Dim newKyf As Double = 0
                            Dim newKyk As Double = 0
                            Key = 0 : BitKey = 0 : newKy = 0
                            If .acr <> 1 Then
                                newKyf = oFrx.Rents(.enti(1)).tidx - 1
                            End If
                            Key = CInt(newKyf)
                            For kDim = 2 To .nrd
                                If .acr <> kDim Then
                                    newKyk += .kpag(kDim) * (oFrx.Rents(.enti(kDim)).tidx - 1)
                                End If
                            Next kDim
                            newKy = newKyk
                            ' Splits Key into a page number and a bit within a 16384-bit page:
                            ' tidx 20000 gives Key 19999, BitKey 1 and bit 3615.
                            BitKey = CInt(Int(Key / 16384))
                            Key = Key - (BitKey * 16384)
                            wDec = 0
                            If .oBuf.PageVRB > 0 Then
                                ' Pages are searched from newest to oldest for the same page
                                ' number and newKy; wDec is -1 when a match is found.
                                For ixBuf = .oBuf.PageVRB To 1 Step -1
                                    If .oBuf.Jbuf(ixBuf) = BitKey AndAlso .oBuf.Pbuf064(ixBuf) = newKy Then
                                        wDec = -1 : Exit For
                                    End If
                                Next ixBuf
                            End If
                            If Not wDec Then
                                ' A full buffer is flushed into the variable's storage and emptied
                                ' before a new page is taken. A page's BitArray is allocated once
                                ' and then cleared on reuse.
                                If .oBuf.PageVRB = oFrx.MaxBuf Then
                                    ReadGo4EseguiBitBUF_H(oStm, j, oDDv, .oBuf)
                                    .oBuf.PageVRB = BuffUnusedZero
                                End If
                                .oBuf.PageVRB = .oBuf.PageVRB + 1
                                ixBuf = .oBuf.PageVRB
                                .oBuf.Jbuf(ixBuf) = BitKey
                                .oBuf.Pbuf064(ixBuf) = newKy
                                If IsNothing(.oBuf.FbufBit(ixBuf)) Then
                                    .oBuf.FbufBit(ixBuf) = New BitArray(16384)
                                Else
                                    .oBuf.FbufBit(ixBuf).SetAll(False)
                                End If
                            End If
                            .oBuf.FbufBit(ixBuf).Set(Key, True)
                        End With
                    End If
                Next
            End If

            GoTo L8
L5:
            ' Error 7 is logged as an out-of-memory event and sets OutMem, which ends the read
            ' after the record is rejected.
            If Err.Number = 7 Then ' StringSpace Out of Memory
                hDtb.BeXmlHDRstory.AddNewEvent(oStm, True, 30043, "DataReader Out of Memory", "ReadGo4execBit", Trim(oFrx.ReaderProt.TITLE), String.Empty)
                oFrx.oReadFinalize.OutMem = True
            End If
            BoardErr(oStm, 2)
            ' Resume clears the error state before the record is rejected, which On Error GoTo
            ' alone would not do.
            Resume L7
L7:
            On Error Resume Next
            oFrx.oReadFinalize.badrec = oFrx.oReadFinalize.badrec + 1
            If newItem = 1 Then
                oFrx.oReadFinalize.errMsg = "Error : " & "RBT1825 New Item Found on column " & j.ToString & " [" & chiave & "]"
            Else
                oFrx.oReadFinalize.errMsg = oStm.ERRmessage
            End If
            newItem = 0
            ' In ODBC mode with cube variables, the measure values are appended to riga for the
            ' log. riga is cleared afterwards because in this mode it is not rebuilt for each
            ' record.
            If oFrx.ODBCmode AndAlso oFrx.frCubeVer > 0 Then
                For t = 1 To oFrx.frCube
                    riga += Right(StrDup(20, " ") & Val(If(hCon.RDBMStype > 50,
                                                           oFrx.FlatMDX.FieldValue(CInt((oFrx.Vals(t).sVal) - 1)),
                                                           hCon.NDST.GetValue(CInt((oFrx.Vals(t).sVal) - 1))).ToString), 20)
                Next t
            End If
            If doLog Then
                If oFrx.ODBCmode Then
                    BoardAsyncLogger.Log(errFname, riga & " [Rec." & Format$(currec, StrWrite) & "] " & oFrx.oReadFinalize.errMsg & vbCrLf, False)
                Else
                    BoardAsyncLogger.Log(errFname, riga.PadRight(oFrx.wmaxlen, " "c) & "[Rec." & Format$(currec, StrWrite) & "] " & oFrx.oReadFinalize.errMsg & vbCrLf, False)
                End If
            End If
            If oFrx.ODBCmode AndAlso riga <> String.Empty Then riga = String.Empty
            ' The read stops here when errSTOP is nonzero, memory ran out or the database is
            ' corrupted; otherwise the error handler is re-armed for the next record.
            If errSTOP OrElse oFrx.oReadFinalize.OutMem OrElse hDtb.DTBcorrupted Then GoTo L10
            On Error GoTo L5

L8:         ' Fine ciclo lettura
            If oFrx.ODBCmode Then
                If hCon.RDBMStype > 50 Then
                    If oFrx.IsMeasureMD Then
                        mdxRes = oFrx.FlatMDX.FlatCube(oStm)
                    Else
                        mdxRes = oFrx.FlatMDX.FlatRow
                    End If
                    leggi = CShort(mdxRes <> -2)
                End If
            Else
                ' The flat file ends when the stream is exhausted or once currec reaches
                ' SampleTopRecs.
                leggi = CShort(Not dr.EndOfStream) ' Fine Lettura flat file di input
                If oFrx.SampleTopRecs > 0 AndAlso currec >= oFrx.SampleTopRecs Then
                    leggi = 0
                End If
            End If

        End While  ' RIPETI Fino All'ultimo Record

L10:
        On Error Resume Next

        ' Flushes the pages still buffered for each variable, unless errResponse is 3.
        If oFrx.frCubeVer > 0 Then
            For j = 1 To oFrx.frCubeVer
                If oFrx.RVars(j).tbl <> "XESCLUDI" Then
                    If oFrx.oReadFinalize.errResponse <> 3 Then
                        ReadGo4EseguiBitBUF_H(oStm, j, hDtb.DDv(oFrx.RVars(j).DDv), oFrx.RVars(j).oBuf)
                    End If
                End If
            Next j
        End If

        oFrx.tparz = Timer - oFrx.inizio

        Dim ZeroMsg As String
        If oFrx.oReadFinalize.OutMem Then
            ZeroMsg = ("[WARNING! Out of Memory]")
        Else
            ZeroMsg = ("[" & oStm.SessionDTB.RAMprocess.ToString & "/" & oStm.SessionDTB.RAMfree.ToString & "]Mb")
        End If
        ' The read summary gives total records, accepted records as total minus rejected, rejected
        ' records, and either the memory figures or an out-of-memory warning.
        DtbLogSet(oStm, "FR", "FileRead", False, "", fstr, oFrx.tparz, currec, currec - oFrx.oReadFinalize.badrec, oFrx.oReadFinalize.badrec, ZeroMsg, "")

        ' Releases the source: the FlatMDX path only clears the query, an open ODBC reader is
        ' closed, and file or HTTP readers are closed.
        If oFrx.ODBCmode Then
            On Error Resume Next
            If hCon.RDBMStype > 50 Then
                If Not IsNothing(hCon) Then
                    hCon.ODBCquery = String.Empty
                End If
            ElseIf Not IsNothing(hCon) Then
                If Not IsNothing(hCon.NDST) AndAlso Not hCon.NDST.IsClosed Then hCon.NDST.Close()
                hCon.ODBCquery = String.Empty
            End If
        Else
            dr.Close()
        End If

    End Sub

    ' Write-Only BAR5 CATCH_AVG
    Public Sub ReadGo4EseguiBitBUF_H(ByVal oStm As oStmType, ByVal frI As Integer, ByVal oDDv As DDvType, ByVal oBuf As oBufType)
        ' Adds each buffered page to the variable's storage. A new (page number, newKy) pair gets
        ' a fresh BAR5typeBit at the end of BAR5lstBit, and BAR5064 maps the pair to that list
        ' position. An existing pair is ORed bit by bit. PageVRB is left as it is, and the caller
        ' resets it.
        With oDDv
            Dim Key As Integer
            For J = 1 To oBuf.PageVRB
                Dim bar5key As New TypedPairFast(Of Integer, Double)(oBuf.Jbuf(J), oBuf.Pbuf064(J))

                If Not .BAR5064.ContainsKey(bar5key) Then
                    Dim lBAR5Bit As New BAR5typeBit(2047)
                    ' The 16384 bits of the page are copied into the bits array of the new entry.
                    oBuf.FbufBit(J).CopyTo(lBAR5Bit.bits, 0)
                    lBAR5Bit.pos = .BAR5lstBit.Count
                    .BAR5lstBit.Add(lBAR5Bit)

                    .BAR5064.Add(bar5key, lBAR5Bit.pos)
                Else
                    Dim ixBAR5 As Long = .BAR5064(bar5key)
                    Dim lBAR5Bit = .BAR5lstBit.Item(CInt(ixBAR5))
                    Dim readBitMethod As BitArray = New BitArray(lBAR5Bit.bits)
                    For Key = 0 To 16383
                        readBitMethod.Set(Key, readBitMethod.Get(Key) OrElse oBuf.FbufBit(J).Get(Key))
                    Next Key
                    readBitMethod.CopyTo(lBAR5Bit.bits, 0)
                    ' The merged entry is assigned back into the list, so the stored item is
                    ' current whether BAR5typeBit is a class or a structure.
                    .BAR5lstBit(CInt(ixBAR5)) = lBAR5Bit
                End If
            Next J
        End With


    End Sub

    ''' <summary>
    ''' Without concurrent data read, the writer runs directly. Otherwise the writer holds SLK_DDV2
    ''' and resets SLK_WRITING for the duration of the write. It waits on SLK_READING before
    ''' writing. SLK_WRITING is set again in Finally, even when the write throws.
    ''' </summary>
    Public Sub ReadGo4Esegui064128BUF_H(ByVal oStm As oStmType, ByVal frI As Integer, ByVal oDDv As DDvType, ByVal oBuf As oBufType)
        If Not TYPES_DB.DB10params.Concurrency.DataReadEnabled Then
            ReadGo4Esegui064128BUF_Hdo(oStm, frI, oDDv, oBuf)
            Return
        End If
        SyncLock oDDv.SLK_DDV2
            Try
                oDDv.SLK_WRITING.Reset()
                oDDv.SLK_READING.WaitOne()

                ReadGo4Esegui064128BUF_Hdo(oStm, frI, oDDv, oBuf)

            Catch ex As Exception
                Throw ex
            Finally
                oDDv.SLK_WRITING.Set()
            End Try
        End SyncLock
    End Sub

End Module
