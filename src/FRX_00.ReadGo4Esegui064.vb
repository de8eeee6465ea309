' Loads one data source into the cube store, one row at a time. The source can be a fixed-width or
' CSV text file, an HTTP response stream, an ODBC data reader, or the FlatMDX reader when
' RDBMStype is above 50. For each row the code extracts the measure values and entity codes,
' merges each changed code into its entity, and updates the relation links. It then works out each
' variable's coordinates and adds the value into that variable's page buffer, flushing the buffer
' with ReadGo4Esegui064BUF_H when it is full and again at the end. Labels drive the control flow:
' L1 reads a row, L9 fetches the next status, L10 loops, L11 finalizes, L7 traps runtime errors,
' and L8 counts and logs a rejected row.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO.FileSystem

Imports BoardAdapters.Utils
Imports BoardSAMLUtils
Imports BoardUtilities
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports BEng.TYPES_DB
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports KeyFileController
Imports BEng.TYPES_DREAD
Imports BEng.oFrxType
Imports THREADS
Imports BEng.BEng_Utils
Imports System.Text
Imports BEng.SKE_Main

Partial Public Module FRX_00


    '   PUNTI DI RILASCIO LIMITATO
    Public Sub ReadGo4Esegui064(ByVal oStm As oStmType, ByRef FileName As String, ByRef prot As Short, ByRef errSTOP As Short, ByRef doLog As Short)

        '---
        Dim ETloc As Boolean
        ' Serves as the loop index over the relation-derived Rents entries and, in the variable
        ' loop, as the conjoint number used to reach oDtb.DDj.
        Dim CNJjjj As Short
        ' Path of the row-error log. It is given to KillLogFile before reading starts and to
        ' LogRowError for every rejected or warned row.
        Dim i As String
        Dim ifr As String
        ' Name of the source shown in the progress text and written by DtbLogSet. It is the file
        ' name in file mode, or the same prefix-and-number name as the log in ODBC mode.
        Dim srcName As String
        ' Number of rows between progress updates.
        Dim ada As Integer
        ' e and r are reused as the bound and index of every While loop. In FlatMDX mode, e also
        ' holds the last fetch result at the loop head: -1 skips the row and -2 ends the read.
        Dim e As Integer, r As Integer
        Dim c As Short, d As Short, F As Short
        Dim Perc As Short
        Dim Line As String
        ' Nonzero keeps the row loop running. It starts at -1 so the first pass enters the loop.
        ' Boolean results stored in it become -1 or 0.
        Dim sStatus As Short
        ' Zero-filled string handed to LogRowError.
        Dim TimeNow As String
        Dim o As Short
        Dim ac As String, Dp As String, c2 As String
        ' JARJ collects the coordinate inside the first dimension or the conjoint, and JARH
        ' collects the weighted page offset of the remaining dimensions.
        Dim JARJ As Double, JARH As Double
        Dim jidx As Integer, Jmix As Integer
        Dim PaneOK As Boolean
        Dim FileRead As BoardConnectorStreamReader


        Dim tmpPagD As Double
        Dim tmpJIdx As Integer
        Dim tmpDo As Integer
        Dim VarV As String = String.Empty

        ' Set to 1 only when a row is rejected because its entity code cannot be appended. This
        ' lets the handler pick the "New Item Found" message. It is cleared at the start of each
        ' row and after logging.
        Dim jy As Short
        '---


        Dim oCon As oConType = oStm.SessionDTB.oCon
        Dim DDv As DDvType


        Dim TIPOn As readCubeVerType
        Dim Fwk As Boolean
        ' Character 44 is a comma, so ITA means the decimal separator is a comma.
        Dim ITA As Boolean = (wbDecChar = 44)


        Dim oDtb As oDtbType = oStm.oDtb
        Dim oFrx As oFrxType = oStm.oFrx
        ' The width matches the printed record count, including the leading sign space that Str
        ' adds. For example, nrrec 12345 gives Str " 12345" and a width of six zeros. When
        ' counting is disabled, ten zeros are used.
        If oStm.SessionDTB.oCon.conDisableCounting Then
            TimeNow = New String("0"c, 10)
        Else
            TimeNow = New String("0"c, Len(Str(oFrx.oReadFinalize.nrrec)))
        End If
        MemoryStatusGet(oStm)


        ' Errors while the log name is built and the old log is removed are ignored, so reading
        ' still starts.
        On Error Resume Next


        If oFrx.ODBCmode = False AndAlso oFrx.HTTPmode = False Then
            '
            '---------------------------------------------------------------------------------------------------
            'FILE
            '---------------------------------------------------------------------------------------------------
            '
            ' The first dot of the file name, not of a folder's name.
            Dim iDot As Integer = InStr(Len(FileName) - Len(IO.Path.GetFileName(FileName)) + 1, FileName, ".")
            ' The log takes the extension's place. "sales.txt" gives "sales.LOG", and "a.b.txt"
            ' gives "a.LOG" because the first dot is used. A source that is itself ".log" gives
            ' "run.___" so the source is not overwritten, and a name without a dot gets ".LOG"
            ' appended.
            If iDot > 0 Then
                ifr = Right(FileName, Len(FileName) - iDot)
                If UCase(ifr) = "LOG" Then
                    i = Left(FileName, iDot) & "___"
                Else
                    i = ""
                End If
            Else
                i = FileName & ".LOG"
            End If
            If i = "" Then
                i = Left(FileName, iDot) & "LOG"
            End If

            BoardAsyncLogger.KillLogFile(i, False)
            srcName = Z_Users.FileGetName(FileName)
        Else
            '
            '---------------------------------------------------------------------------------------------------
            'ODBC: blocco unico completo
            '---------------------------------------------------------------------------------------------------
            '
            i = Left(oDtb.DbNam, 4) & "_" & (prot - 10000).ToString("000")
            ' Both the log and the source name use the first four characters of the database name
            ' plus prot minus 10000 as three digits. For example, prot 10012 yields the suffix
            ' "_012", and the log is placed under pathBASE\Dataset.
            i = pathBASE & "\Dataset\" & i & ".LOG"
            BoardAsyncLogger.KillLogFile(i, False)
            srcName = Left(oDtb.DbNam, 4) & "_" & (prot - 10000).ToString("000")
        End If
        ' When errSTOP is 0, errResponse is set to 1 before any row is read.
        If Not errSTOP Then
            oFrx.oReadFinalize.errResponse = 1
        End If


        ' Progress is reported every nrrec/25 rows, clamped to the range 500 to 20000. For
        ' example, 100000 records give 4000, while 1000 records give 40, which is raised to 500.
        ada = oFrx.oReadFinalize.nrrec \ 25
        If ada = 0 Then ada = 1
        If ada < 500 Then ada = 500
        If ada > 20000 Then ada = 20000


        ' From here on, a runtime error jumps to L7. L7 counts the row as bad and then resumes or
        ' stops at L8.
        On Error GoTo L7
        If oFrx.ODBCmode Then
            ' The FlatMDX source needs no ODBC command. If it fails to initialize, the read goes
            ' straight to finalization without counting a bad row.
            If oCon.RDBMStype > 50 Then


                If Not oFrx.FlatMDX.Initialize() Then
                    GoTo L11
                End If

                GoTo L0
            End If

            ' A failed connection goes through the error handler, so it is logged and counted as
            ' one rejected row.
            If Not RdbCONNECT_NCON(oStm, oFrx.ReaderProt.conName, "", "", False) Then
                GoTo L7
            End If
            With oCon.NFCT.Command
                .CommandText = oCon.ODBCquery
                .Connection = oCon.NCON
                oCon.NDST = .ExecuteReader
            End With

        ElseIf oFrx.HTTPmode Then
            Dim wR = BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, CreateCallback(oStm))
            ' The timeout is set to the largest value so that long downloads are not cut off while
            ' rows are being consumed.
            wR.Timeout = Integer.MaxValue
            FileRead = wR.GetResponseStreamReader()
        Else
            FileRead = New BoardConnectorStreamReader(FileName, oFrx.Encoding)
        End If

' Starts the timer used for the DtbLogSet duration. For FlatMDX, the first row is fetched here, so
' the loop head can test its result.
L0:
        oFrx.inizio = Timer
        oFrx.tparz = 0
        sStatus = -1
        If oFrx.ODBCmode Then
            If oCon.RDBMStype > 50 Then
                If oFrx.IsMeasureMD Then
                    e = oFrx.FlatMDX.FlatCube(oStm)
                Else
                    e = oFrx.FlatMDX.FlatRow
                End If
                sStatus = e <> -2
            End If
        End If

        Line = String.Empty
        ' The header row is read and discarded, so it is neither parsed nor counted.
        If oFrx.HasHeaders Then
            Line = FileRead.ReadLine()
        End If

        Dim dLine As Integer = 0
        ' Jumps to the loop test first, so an empty FlatMDX source (result -2) never enters the
        ' row body.
        GoTo L10

L1:
        If oFrx.ODBCmode = False Then
            ' In text modes, a missing line ends the read, and a blank line is skipped before
            ' dLine is incremented, so it is not counted. A CSV line that cannot be split is also
            ' skipped, or ends the read if it does not contain the separator at all.
            Line = FileRead.ReadLine()
            If Line Is Nothing Then GoTo L11
            If Line.Trim() = String.Empty Then GoTo L9
            If oFrx.CSVmode AndAlso oFrx.SetRigaSplitted(Line, False) = False Then
                If Not Line.Contains(oFrx.CSVchar) Then
                    GoTo L11
                End If
                GoTo L9

            End If
        Else
            If oCon.RDBMStype > 50 Then
                ' A FlatMDX result of -1 marks a row to skip, and the next fetch happens at L9.
                If e = -1 Then
                    GoTo L9
                End If
            Else
                ' The plain ODBC reader advances here rather than at L9. False ends the read.
                sStatus = oCon.NDST.Read()
                If Not sStatus Then
                    GoTo L11
                End If
            End If


            '------------------------------------------------------------
            'leggo i dati della linea
            '------------------------------------------------------------

            If doLog <> False Then
                ' In ODBC mode there is no text line, so when logging is on, Line is emptied and
                ' the entity loop rebuilds it from fixed-width codes for the error log.
                Line = String.Empty
            End If

        End If

        ' Counts every row that reaches parsing. This includes rows rejected later, and badrec is
        ' subtracted from it for the OK total.
        dLine += 1

        jy = 0
        '
        '---------------------------------------------------------------
        'check EX valorized on same row
        '---------------------------------------------------------------
        '
        If oFrx.eacr > 0 Then
            ' Each row takes the next slot of the EX buffer. When the slot would pass RecBuf, the
            ' index is held at RecBuf and ReadSUBacrbuf2064 is called with the buffer full.
            oFrx.iacr += 1
            If oFrx.iacr > oFrx.RecBuf Then
                oFrx.iacr = oFrx.RecBuf
                ReadSUBacrbuf2064(oStm, oFrx)
            End If
        End If
        '
        '---------------------------------------------------------------
        ' add progress bar
        '---------------------------------------------------------------
        '
        If oFrx.oReadFinalize.nrrec > 100 Then
            If dLine Mod ada = 0 Then
                ' Percentage rounded down plus one. For example, row 4000 of 100000 gives 5.
                ' Values above 100, which occur when more rows arrive than nrrec predicted, skip
                ' the update.
                Perc = CShort(Int(dLine * 100.0 / oFrx.oReadFinalize.nrrec) + 1)
                If Perc < 101 Then
                    ' A pending break request ends the read through normal finalization, so the
                    ' buffered pages are still flushed.
                    If NetTask.IsBreakASAP(oFrx.oReadFinalize.DifferentThread) Then GoTo L11
                    c2 = "    " & Means("Reading") & " <" & Trim(oFrx.ReaderProt.TITLE) & ">"
                    If oFrx.ODBCmode Then
                    Else
                        c2 = c2 & " " & Trim(srcName)
                    End If
                    c2 = c2 & vbCrLf & "    Records:  Done=" & Format(dLine, "#,##0") & "   OK=" & Format(dLine - oFrx.oReadFinalize.badrec, "#,##0") & "   Rejected=" & Format(oFrx.oReadFinalize.badrec, "#,##0")
                    MemoryStatusGet(oStm)
                    ProgressDataRead(oStm, Perc, c2)
                End If
            End If
        End If


        If oFrx.ETLon Then
            ' When ETL is on, ReadETL fills the values and codes itself, and returning False skips
            ' the row without counting it as bad.
            If Not ReadETL(oStm, Line, False) Then
                GoTo L9
            End If
        End If

        ' leggo gli extracubi
        If oFrx.frCube > 0 Then
            e = oFrx.frCube
            r = 1
            ' Extracts each measure column. EX variables (acr not 0) are spread over EaMax slots
            ' instead of being read as a single value.
            While r <= e
                If oFrx.RVars(r).acr = 0 Then  'non è EX

                    If oFrx.ETLon Then
                    ElseIf oFrx.ODBCmode Then
                        ' sVal is a 1-based column number in ODBC and CSV modes, hence the -1. In
                        ' fixed-width mode it is a start position with width wVal.
                        o = CShort(oFrx.Vals(r).sVal)
                        If oCon.RDBMStype > 50 Then
                            oFrx.Vals(r).VarVal = RTrim(Convert.ToString(oFrx.FlatMDX.FieldValue(o - 1)))
                        Else
                            oFrx.Vals(r).VarVal = RTrim(oCon.NDST.GetValue(o - 1).ToString())
                        End If
                    ElseIf oFrx.CSVmode Then
                        o = CShort(oFrx.Vals(r).sVal)
                        oFrx.Vals(r).VarVal = RTrim(oFrx.rigaSplit(o - 1))
                    Else
                        oFrx.Vals(r).VarVal = RTrim(Mid(Line, oFrx.Vals(r).sVal, oFrx.Vals(r).wVal))
                    End If

                    ' An empty value is marked not valid and keeps the VarDbl of the previous row,
                    ' because VarDbl is only recomputed for non-empty values.
                    If oFrx.Vals(r).VarVal = String.Empty Then
                        oFrx.Vals(r).VarValOK = False
                    Else
                        Select Case oFrx.Vals(r).VarValType
                            Case 0
                                ' A numeric value counts as valid only when it is nonzero. CDbl
                                ' follows the comma decimal setting, while Val only accepts a dot,
                                ' so Val("3,5") would give 3. A text that CDbl cannot convert
                                ' raises an error and sends the row to the handler.
                                If ITA Then
                                    oFrx.Vals(r).VarValOK = CDbl(oFrx.Vals(r).VarVal) <> 0
                                Else
                                    oFrx.Vals(r).VarValOK = Val(oFrx.Vals(r).VarVal) <> 0
                                End If
                            Case 1
                                oFrx.Vals(r).VarValOK = Trim(oFrx.Vals(r).VarVal) <> String.Empty

                            Case 2

                                Dim varvalDate As DateTime

                                oFrx.Vals(r).VarValOK = False
                                oFrx.Vals(r).VarVal = Trim(oFrx.Vals(r).VarVal)
                                ' A date is valid when it parses and its OLE day number is not 0.
                                ' Values that do not parse but are eight characters long, such as
                                ' YYYYMMDD, are rewritten as YYYY/MM/DD and tried again.
                                If DateTime.TryParse(oFrx.Vals(r).VarVal, varvalDate) Then
                                    oFrx.Vals(r).VarValOK = CLng(varvalDate.ToOADate) <> 0
                                Else
                                    If oFrx.Vals(r).VarVal.Length = 8 Then
                                        oFrx.Vals(r).VarVal = Left(oFrx.Vals(r).VarVal, 4) & "/" & Mid(oFrx.Vals(r).VarVal, 5, 2) & "/" & Right(oFrx.Vals(r).VarVal, 2)
                                        If DateTime.TryParse(oFrx.Vals(r).VarVal, varvalDate) Then
                                            oFrx.Vals(r).VarValOK = CLng(varvalDate.ToOADate) <> 0
                                        End If
                                    End If

                                End If

                        End Select

                        If oFrx.Vals(r).VarValType = 0 Then
                            If ITA Then
                                ' The stored number is scaled by divi. For example, "1250" with
                                ' divi 100 gives 12.5.
                                oFrx.Vals(r).VarDbl = CDbl(oFrx.Vals(r).VarVal) / oFrx.Vals(r).divi
                            Else
                                oFrx.Vals(r).VarDbl = Val(oFrx.Vals(r).VarVal) / oFrx.Vals(r).divi
                            End If
                        End If
                    End If

                Else    'esplodo gli EX

                    ' Slot d of an EX variable comes from consecutive columns in ODBC mode, or
                    ' from consecutive fixed-width slices. For example, with sVal 10 and wVal 5,
                    ' slot 1 starts at 10 and slot 2 at 15.
                    For d = 1 To oFrx.EaMax
                        If oFrx.ODBCmode Then
                            oFrx.ValAcr(oFrx.iacr, d, r) = oCon.NDST.GetValue(CInt(oFrx.Vals(r).sVal) - 1 + (d - 1)).ToString()
                        Else
                            oFrx.ValAcr(oFrx.iacr, d, r) = Mid(Line, oFrx.Vals(r).sVal + (oFrx.Vals(r).wVal * (d - 1)), oFrx.Vals(r).wVal)
                            If ITA Then
                                ' In text mode with a comma decimal separator, commas become dots
                                ' in the stored EX strings. ODBC strings are kept as returned.
                                oFrx.ValAcr(oFrx.iacr, d, r) = oFrx.ValAcr(oFrx.iacr, d, r).Replace(","c, "."c)
                            End If
                        End If
                    Next d

                End If
                r += 1
            End While
        End If

        'leggo le entità tabellari e ne controllo il valore

        e = oFrx.frE
        r = 1
        ' Reads the code and optional description of each entity column of the row. Entries above
        ' frE are not read here.
        While r <= e

            If oFrx.ETLon Then
            ElseIf oFrx.ODBCmode Then
                oFrx.Rents(r).desc = String.Empty
                ' scod is 1-based, like the value columns.
                o = oFrx.Rents(r).scod - 1
                If oCon.RDBMStype > 50 Then
                    ac = SKE_Main.GetShortCOD(oDtb, CType(oFrx.FlatMDX.FieldValue(o), String))
                Else
                    ac = GetDRSchef(oStm, o)
                End If
                ' For table 7, a value that is not a number of at most eight characters is parsed
                ' as a date and turned into yyyyMMdd. It is then cut to the code width plus two.
                If oFrx.Rents(r).TABL = 7 Then
                    If (Not IsNumeric(ac) OrElse ac.Length > 8) Then
                        Dim proposedDate As DateTime
                        If DateTime.TryParse(ac, proposedDate) Then
                            ac = proposedDate.ToString("yyyyMMdd")
                        End If
                    End If
                    ac = Trim(Left(ac, oDtb.DDe(oFrx.Rents(r).TABL).wco + 2))
                End If
                If doLog <> False Then
                    ' When logging is on, each code and description is padded and cut to its table
                    ' width. This builds a fixed-width image of the row for the error log.
                    Dp = FixedLenString(ac, 200)
                    Line = Line & Left(Dp, oDtb.DDe(oFrx.Rents(r).TABL).wco)
                End If
                oFrx.Rents(r).code = RTrim(ac)
                If oFrx.Rents(r).sdes > 0 Then
                    o = oFrx.Rents(r).sdes - 1
                    If oCon.RDBMStype > 50 Then
                        ac = oFrx.FlatMDX.FieldValue(o)
                    Else
                        ac = GetDRSchef(oStm, o)
                    End If


                    If doLog <> False Then
                        Dp = FixedLenString(ac, 200)
                        Line = Line & Left(Dp, oDtb.DDe(oFrx.Rents(r).TABL).wde)
                    End If
                    If o >= 0 Then
                        oFrx.Rents(r).desc = RTrim(ac)
                    End If
                End If

            ElseIf oFrx.CSVmode Then
                oFrx.Rents(r).desc = String.Empty
                o = oFrx.Rents(r).scod - 1
                ac = oFrx.rigaSplit(o)
                If oFrx.Rents(r).TABL = 7 Then
                    If (Not IsNumeric(ac) OrElse ac.Length > 8) Then
                        Dim proposedDate As DateTime
                        If DateTime.TryParse(ac, proposedDate) Then
                            ac = proposedDate.ToString("yyyyMMdd")
                        End If
                    End If
                    ac = Trim(Left(ac, oDtb.DDe(oFrx.Rents(r).TABL).wco + 2))
                End If
                oFrx.Rents(r).code = ac
                If oFrx.Rents(r).sdes > 0 Then
                    ' A description column past the end of the split row leaves the description
                    ' empty, so the rules below fill it from the code.
                    If oFrx.rigaSplit.Length >= oFrx.Rents(r).sdes Then
                        oFrx.Rents(r).desc = RTrim(oFrx.rigaSplit(oFrx.Rents(r).sdes - 1))
                    End If

                End If
            Else
                oFrx.Rents(r).desc = String.Empty
                ' Fixed-width mode slices the code and description by position and width.
                oFrx.Rents(r).code = RTrim(Mid(Line, oFrx.Rents(r).scod, oFrx.Rents(r).wCod))
                If oFrx.Rents(r).sdes > 0 Then
                    oFrx.Rents(r).desc = RTrim(Mid(Line, oFrx.Rents(r).sdes, oFrx.Rents(r).wDes))
                End If
            End If


            ' An empty code becomes "_". If there is a description column, an empty description
            ' then copies "_" and is shown as NotAvail().
            If oFrx.Rents(r).code = String.Empty Then
                oFrx.Rents(r).code = "_"
            End If

            If oFrx.Rents(r).sdes > 0 Then
                If oFrx.Rents(r).desc = String.Empty Then
                    oFrx.Rents(r).desc = oFrx.Rents(r).code
                End If
                If oFrx.Rents(r).desc = "_" Then
                    oFrx.Rents(r).desc = NotAvail()
                End If
            End If

            r += 1
        End While

        'determino l'appartenza o meno alle classi di ogni entità tabellare

        e = oFrx.frE
        r = 1
        While r <= e

            ' A code equal to the previous row's code for the same column is not merged again, so
            ' its tidx from the earlier row is reused.
            If oFrx.Rents(r).code <> oFrx.oldREnts(r) Then

                ' For the time entity, the merge key is a converted form of the code: either the
                ' date column etw formatted as yyyyMMdd, or the result of RdbTime. Other entities
                ' merge their raw code.
                If oFrx.Rents(r).TABL = oFrx.et Then
                    oFrx.etcod = oFrx.Rents(r).code
                    If oFrx.etiType = 3 Then
                        If oCon.RDBMStype > 50 Then
                            oFrx.etcodl = Format(oFrx.FlatMDX.FieldValue(oFrx.etw), "yyyyMMdd")
                        Else
                            oFrx.etcodl = Format(oCon.NDST.GetValue(oFrx.etw), "yyyyMMdd")
                        End If
                    Else
                        oFrx.etcodl = RdbTime(oStm, oFrx.et, oFrx.etcod)
                    End If
                    ac = oFrx.etcodl
                Else
                    ac = oFrx.Rents(r).code
                End If

                Fwk = False
                ' Merges the key into the entity, passing whether appending is allowed and the
                ' description, and receives ETloc, Fwk and the out-of-memory and lock flags.
                oDtb.ENT(oFrx.Rents(r).TABL).BCodMerge(oStm, ac, (oFrx.Rents(r).appn <> 0), ETloc, oFrx.Rents(r).desc, oFrx.Rents(r).descrepl <> 0, False, False, oFrx.oReadFinalize.OutMem, Fwk, True, oFrx.oReadFinalize.KLSentityLocked, False, 0)
                ' A corrupted store, lack of memory or a locked entity rejects the row, and in L8
                ' these conditions stop the whole read.
                If oDtb.DTBcorrupted OrElse oFrx.oReadFinalize.OutMem OrElse oFrx.oReadFinalize.KLSentityLocked Then
                    GoTo L8
                End If

                If Fwk Then
                    oFrx.Rents(r).reload = True
                End If

                ' When ETloc is set and appending is allowed, the row continues and the entity is
                ' marked for reload. Otherwise the buffered EX values are cleared and the row is
                ' rejected as a new item.
                If ETloc Then
                    If oFrx.Rents(r).appn <> 0 Then
                        oFrx.Rents(r).reload = True
                        GoTo L4
                    End If
                    '
                    '-------------------------------------------------------------------------------------------------------
                    'non devo appendere
                    '
                    'new code
                    '-------------------------------------------------------------------------------------------------------
                    '
                    ValAcrClear(oStm)
                    jy = 1
                    ' Clearing the remembered code forces the next row with the same code to be
                    ' merged and checked again.
                    oFrx.oldREnts(r) = String.Empty
                    GoTo L8
                End If

                '
                '-------------------------------------------------------------------------------------------------------
                'exists OR append=1
                '------------------------------------------------------------------------------------------------------
                '
                If oFrx.UseFilters Then
                    ' A row whose item fails the selection filter is skipped without being counted
                    ' as bad. Its code is not remembered, so the next row with the same code
                    ' repeats the check.
                    If Not SelStatusQuery(oStm, oFrx.Rents(r).TABL, oStm.SessionDTB.oEnt(oFrx.Rents(r).TABL).Sidx) Then
                        GoTo L9
                    End If
                End If
L4:
                ' Keeps the item's Sidx as the coordinate later used by the variable loop, and
                ' remembers the code for the change test.
                oFrx.Rents(r).tidx = oStm.SessionDTB.oEnt(oFrx.Rents(r).TABL).Sidx
                oFrx.oldREnts(r) = oFrx.Rents(r).code


                'update old rels with same updatable ent
                If oFrx.frEI > oFrx.frE Then
                    ' Entries from frE+1 to frEI store an entity table in scod and a relation
                    ' offset in wCod. Those tied to this entity take their tidx from the item's
                    ' relation value, and BEngReadSUBrelNa is called first when that value is 0.
                    For CNJjjj = CShort(oFrx.frE + 1) To oFrx.frEI
                        If oFrx.Rents(CNJjjj).scod = oFrx.Rents(r).TABL Then
                            If oDtb.ENT(oFrx.Rents(r).TABL).B_RelMoreGet(oStm, oFrx.Rents(CNJjjj).wCod) = 0 Then
                                BEngReadSUBrelNa(oStm, CNJjjj, r)
                            End If
                            oFrx.Rents(CNJjjj).tidx = oDtb.ENT(oFrx.Rents(r).TABL).B_RelMoreGet(oStm, oFrx.Rents(CNJjjj).wCod)
                        End If
                    Next CNJjjj
                End If

            End If


            r += 1

        End While

        ' determino l'entità lesse ed aggiorno le relazioni

        If oFrx.frR > 0 Then
            e = oFrx.frR
            r = 1
            While r <= e
                Jmix = 0
                Jmix = oDtb.ENT(oFrx.Rels(r).less).B_RelMoreGet(oStm, oFrx.Rels(r).offs)
                ' Points the relation of the less entity at the current tidx of the more entity
                ' whenever it is unset or different, and raises ReloadEMX.
                If Jmix = 0 OrElse Jmix <> oFrx.Rents(oFrx.Rels(r).more).tidx Then
                    oFrx.oReadFinalize.ReloadEMX = True
                    oDtb.ENT(oFrx.Rels(r).less).B_RelMoreSet(oStm, oFrx.Rels(r).offs, oFrx.Rents(oFrx.Rels(r).more).tidx)
                    ' The hash set keeps RelsUpdated free of duplicates, while the list preserves
                    ' the order in which entities were first updated.
                    If Not oFrx.oReadFinalize.RelsHashSet.Contains(oFrx.Rels(r).less) Then
                        oFrx.oReadFinalize.RelsHashSet.Add(oFrx.Rels(r).less)
                        oFrx.oReadFinalize.RelsUpdated.Add(oFrx.Rels(r).less)
                    End If
                End If
                r += 1
            End While
        End If


        ' elaboro le singole variabili
        If oFrx.frCubeVer > 0 Then
            e = oFrx.frCubeVer
            r = 1
            While r <= e


                ' Variables whose tbl is "XESCLUDI" are not loaded.
                If oFrx.RVars(r).tbl <> "XESCLUDI" Then

                    'cerco se il cubetto è ESCLUDI

                    TIPOn = oFrx.RVars(r)

                    DDv = oDtb.DDv(TIPOn.DDv)

                    ' EX variables go on even when the measure is not valid. Other variables with
                    ' invalid values only produce a warning and leave the row counted as OK.
                    If oFrx.Vals(TIPOn.valn).VarValOK = True OrElse TIPOn.acr <> 0 Then
                        JARJ = 0
                        JARH = 0
                        jidx = 0
                        tmpJIdx = 0
                        tmpPagD = 0
                        If TIPOn.CNJ = 0 Then
                            'entità al di fuori della congiunta
                            If TIPOn.acr <> 1 Then
                                ' Outside a conjoint, the first dimension gives JARJ directly, and
                                ' the other dimensions add kpag times the 0-based index to JARH.
                                ' For example, with kpag 1 and 50 and tidx 4 and 2, JARH = 3 + 50
                                ' = 53.
                                JARJ = (oFrx.Rents(TIPOn.enti(1)).tidx - 1)
                            End If
                            jidx = CInt(JARJ)
                            For d = 2 To TIPOn.nrd
                                'se l'entità non appartiene al CNJ
                                If TIPOn.acr <> d Then
                                    'gestione della memorizzazione parziale
                                    JARH += (TIPOn.kpag(d) * (oFrx.Rents(TIPOn.enti(d)).tidx - 1))
                                End If
                            Next d
                        Else
                            'entità al di dentro di un CNJ
                            PaneOK = True
                            ' Inside a conjoint, the dimensions flagged isj add up in JARJ, and
                            ' the others add up in JARH. An EX dimension is left out of both.
                            For d = 1 To TIPOn.nrd
                                'se l'entità non appartiene al CNJ
                                If TIPOn.isj(d) = False Then
                                    If TIPOn.acr <> d Then
                                        JARH += (TIPOn.kpag(d) * (oFrx.Rents(TIPOn.enti(d)).tidx - 1))
                                    End If
                                Else
                                    'è un pezzo della scomposta; ____se è acr non lo considero 
                                    If TIPOn.acr = d Then
                                        ' When the EX dimension belongs to the conjoint, no lookup
                                        ' is made, and jidx stays 0.
                                        PaneOK = False
                                    Else
                                        JARJ += (TIPOn.kpag(d) * (oFrx.Rents(TIPOn.enti(d)).tidx - 1))
                                    End If
                                End If
                            Next d


                            If PaneOK Then
                                CNJjjj = TIPOn.CNJ
                                ' The last lookup is cached per conjoint. Storing JARJ+1 means a
                                ' LastH of 0 never matches a real JARJ, and consecutive rows with
                                ' the same key skip IdxOf.
                                If CDbl(oDtb.DDj(CNJjjj).LastH) = JARJ + 1 Then
                                    jidx = oDtb.DDj(CNJjjj).LastS
                                Else
                                    jidx = oDtb.DDj(CNJjjj).JAR5064.IdxOf(JARJ, oDtb.DDj(CNJjjj).IdxMax, False, False, False)
                                    oDtb.DDj(CNJjjj).LastH = JARJ + 1
                                    oDtb.DDj(CNJjjj).LastS = jidx
                                End If
                            End If

                        End If

                        If TIPOn.acr = 0 Then   'non aggiorno acr

                            With TIPOn.oBuf

                                'PARAMETRO CHE IDENTIFICA LA VARIABILE  (0-> numerica 1 -> carattere 2-> memo)

                                tmpPagD = JARH
                                ' Splits jidx into a page number and an offset within h_FLD_NR
                                ' slots. For example, jidx 2500 with 1000 slots gives page 2 and
                                ' offset 500. A page is identified by this number together with
                                ' JARH.
                                tmpJIdx = CInt(Int(jidx / DDv.h_FLD_NR))
                                tmpDo = jidx - tmpJIdx * DDv.h_FLD_NR    'pagina e offset

                                '------------------------------------------------------------------------------------
                                'alloco le pagine mancanti
                                '------------------------------------------------------------------------------------

                                c = 0
                                ' Searches the buffered pages from the most recently added one
                                ' down, and c becomes -1 on a match.
                                For F = .PageVRB To 1 Step -1

                                    If .Jbuf(F) = tmpJIdx AndAlso .Pbuf064(F) = tmpPagD Then
                                        c = -1
                                        Exit For
                                    End If
                                Next F

                                If Not c Then
                                    ' A full buffer is flushed by ReadGo4Esegui064BUF_H and then
                                    ' refilled from slot 1. If the flush ran out of memory, the
                                    ' row is rejected.
                                    If .PageVRB = oFrx.MaxBuf Then
                                        ReadGo4Esegui064BUF_H(oStm, r, DDv, TIPOn.oBuf)

                                        If oFrx.oReadFinalize.OutMem Then GoTo L8
                                        .PageVRB = 0
                                    End If
                                    .PageVRB += 1
                                    F = .PageVRB
                                    .Jbuf(F) = tmpJIdx
                                    .Pbuf064(F) = tmpPagD
                                    ' A new page starts with its type's arrays cleared. Type 6 has
                                    ' no array to clear.
                                    Select Case DDv.typ
                                        Case 1
                                            Array.Clear(.FbufS(F).f, 0, .FbufS(F).f.Length)
                                        Case 2
                                            Array.Clear(.FbufD(F).f, 0, .FbufD(F).f.Length)
                                        Case 3
                                            Array.Clear(.FbufI(F).f, 0, .FbufI(F).f.Length)
                                        Case 4
                                            Array.Clear(.FbufC(F).f, 0, .FbufC(F).f.Length)
                                        Case 5
                                            Array.Clear(.FbufT1(F).f, 0, .FbufT1(F).f.Length)
                                        Case 6
                                        Case 7
                                            Array.Clear(.FbufG(F).f, 0, .FbufG(F).f.Length)
                                        Case 8
                                            Array.Clear(.FbufT3(F).f, 0, .FbufT3(F).f.Length)
                                            Array.Clear(.FbufB(F).f, 0, .FbufB(F).f.Length)
                                    End Select
                                End If

                                '------------------------------------------------------------------------------------
                                'aggiungo il valore letto alla pagine del cubetto
                                '------------------------------------------------------------------------------------
                                Select Case DDv.typ

                                    ' Numeric types add into the slot, so rows that share the same
                                    ' coordinates are summed. Text, date and path types are
                                    ' overwritten by the last row.
                                    Case 1      'reale semplice
                                        .FbufS(F).f(tmpDo) += oFrx.Vals(TIPOn.valn).VarDbl

                                    Case 2      'reale doppia precisione
                                        .FbufD(F).f(tmpDo) += oFrx.Vals(TIPOn.valn).VarDbl

                                    Case 3      'interi
                                        .FbufI(F).f(tmpDo) += oFrx.Vals(TIPOn.valn).VarDbl

                                    Case 4      'caratteri
                                        .FbufC(F).f(tmpDo) += oFrx.Vals(TIPOn.valn).VarDbl

                                    Case 5      'testo
                                        .FbufT1(F).f(tmpDo) = ReadType(oStm, TIPOn.DDv, oFrx.Vals(TIPOn.valn).VarVal)

                                    Case 6      'legami asimm padri-figli e parentela

                                    Case 7      'date

                                        .FbufG(F).f(tmpDo) = CDate(oFrx.Vals(TIPOn.valn).VarVal)
                                    Case 8

                                        VarV = ReadType(oStm, TIPOn.DDv, oFrx.Vals(TIPOn.valn).VarVal)

                                        ' A type 8 value is kept as a path only when it names an
                                        ' existing file, and the flag array records 1 or 0
                                        ' accordingly.
                                        If Not String.IsNullOrEmpty(VarV) AndAlso Z_Users.FileExists(VarV) Then
                                            .FbufT3(F).f(tmpDo) = 1
                                            .FbufB(F).f(tmpDo) = VarV
                                        Else
                                            .FbufT3(F).f(tmpDo) = 0
                                            .FbufB(F).f(tmpDo) = String.Empty
                                        End If
                                End Select

                            End With


                        Else
                            'salvo i coords di un cubetto EX temporaneamente nel buffer pesudomatriciale
                            oFrx.PghAcr064(0, oFrx.iacr, r) = JARJ
                            oFrx.PghAcr064(1, oFrx.iacr, r) = JARH
                            oFrx.PghAcr064(2, oFrx.iacr, r) = jidx
                        End If
                    Else
                        'variabile non valorizzata

                        'manage warning
                        On Error Resume Next
                        ' Logging is wrapped in Resume Next, so a failure while writing the
                        ' warning cannot reach the row-error handler.
                        LogRowError("Warning : RBT1826 The value [" & oFrx.Vals(TIPOn.valn).VarVal & "] found on column " & oFrx.Vals(TIPOn.valn).sVal.ToString() & " is not valid and cannot be loaded into the cube", doLog, i, TimeNow, oCon, oFrx, Line, dLine)
                        On Error GoTo L7
                    End If

                End If
                r += 1
            End While
        End If

' Fetches the status for the next row. For the plain ODBC reader, sStatus stays nonzero here, and
' the actual Read happens at L1.
L9:
        'lettura riga successiva
        If oFrx.ODBCmode Then
            If oCon.RDBMStype > 50 Then
                If oFrx.IsMeasureMD Then
                    e = oFrx.FlatMDX.FlatCube(oStm)
                Else
                    e = oFrx.FlatMDX.FlatRow
                End If
                sStatus = e <> -2
            End If
        Else
            sStatus = FileRead.EndOfStream = False
            ' The limit is checked after the row is counted, so reading ends once dLine reaches
            ' SampleTopRecs.
            If oFrx.SampleTopRecs > 0 Then
                If dLine >= oFrx.SampleTopRecs Then
                    sStatus = 0
                End If
            End If
        End If

L10:
        ' Loop test shared by the first pass and every later row.
        If sStatus <> 0 Then GoTo L1

L11:
        ' Finalization runs with errors ignored, so a failing flush or close does not re-enter the
        ' handlers.
        On Error Resume Next
        If oFrx.frCubeVer > 0 AndAlso Not oFrx.oReadFinalize.OutMem Then
            ' Flushes the partly filled EX buffer first, then every non-excluded variable's pages.
            ' When errResponse is 3, the page flush is skipped.
            If oFrx.eacr > 0 AndAlso oFrx.iacr > 0 Then
                ReadSUBacrbuf2064(oStm, oFrx)
            End If

            e = oFrx.frCubeVer
            r = 1
            While r <= e

                If oFrx.RVars(r).tbl <> "XESCLUDI" Then
                    If oFrx.oReadFinalize.errResponse <> 3 Then
                        DDv = oDtb.DDv(oFrx.RVars(r).DDv)
                        ReadGo4Esegui064BUF_H(oStm, CInt(r), DDv, oFrx.RVars(r).oBuf)
                    End If

                End If
                r += 1
            End While

            ' Called once, after all variables have been flushed.
            DDramV3(oDtb)

        End If

        MemoryStatusGet(oStm)
        oFrx.tparz = Timer - oFrx.inizio
        Dim ramInfo As String
        If oFrx.oReadFinalize.OutMem Then
            ramInfo = "[WARNING! Out of Memory]"
        Else
            ramInfo = "[" & oStm.SessionDTB.RAMprocess.ToString() & "/" & oStm.SessionDTB.RAMfree.ToString() & "]Mb"
        End If
        ' Records the duration, the rows read, the rows accepted and the rows rejected, along with
        ' the RAM figures or the out-of-memory warning.
        DtbLogSet(oStm, "FR", Trim(oFrx.ReaderProt.TITLE), False, "", srcName, oFrx.tparz, dLine, dLine - oFrx.oReadFinalize.badrec, oFrx.oReadFinalize.badrec, ramInfo, "")

        If oFrx.ODBCmode Then
            On Error Resume Next
            If oCon.RDBMStype > 50 Then
                ' FlatMDX only clears the query. The ODBC reader is closed if still open. File and
                ' HTTP modes close the stream reader.
                If Not IsNothing(oCon) Then
                    oCon.ODBCquery = String.Empty
                End If
            Else
                If Not IsNothing(oCon) Then
                    If Not IsNothing(oCon.NDST) AndAlso Not oCon.NDST.IsClosed Then
                        oCon.NDST.Close()
                    End If
                    oCon.ODBCquery = String.Empty
                End If
            End If
        Else
            FileRead.Close()
        End If

        Exit Sub
L7:
        ' Runtime error 7 is the VB out-of-memory error. It is recorded as an event and sets
        ' OutMem, which later stops the read and skips the final flush.
        If Err.Number = 7 Then
            oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, "30045", "DataReader Out of Memory", "ReadGo4exec064", Trim(oFrx.ReaderProt.TITLE), String.Empty)
            oFrx.oReadFinalize.OutMem = True
        End If
        ' On the developer machine the raw error text is also shown in a message box.
        If IsMyComputer Then
            MsgBox(Err.Description)
        End If

        BoardErr(oStm, 2)
        Err.Clear()
L8:
        On Error Resume Next
        ' Every path into L8 counts one rejected row, whether it comes from the handler or from a
        ' merge, flush or new-item rejection.
        oFrx.oReadFinalize.badrec += 1
        If oDtb.DTBcorrupted Then
            ' The message is chosen in priority order: corrupted store, out of memory, locked
            ' entity, new item (r and ac still hold the column index and key), and otherwise the
            ' stream's last error message.
            oFrx.oReadFinalize.errMsg = "Error : RBT0072 Out of Memory"
        Else
            If oFrx.oReadFinalize.OutMem Then
                oFrx.oReadFinalize.errMsg = "Error : RBT0071 Out of Memory"
            Else
                If oFrx.oReadFinalize.KLSentityLocked Then
                    oFrx.oReadFinalize.errMsg = "Error : RBT0073 Entity Locked by other Cluster-Slave"
                Else
                    If jy = 1 Then
                        oFrx.oReadFinalize.errMsg = "Error : RBT1825 New Item Found on column " & r.ToString() & " [" & ac & "]"
                    Else
                        oFrx.oReadFinalize.errMsg = oStm.ERRmessage
                    End If
                End If
            End If
        End If
        jy = 0
        'manage error
        LogRowError(oFrx.oReadFinalize.errMsg, doLog, i, TimeNow, oCon, oFrx, Line, dLine)

        ' A nonzero errSTOP or any fatal condition ends the read through finalization. Otherwise
        ' the handler is re-armed and reading resumes with the next row.
        If (errSTOP <> False OrElse oFrx.oReadFinalize.OutMem OrElse oDtb.DTBcorrupted OrElse oFrx.oReadFinalize.KLSentityLocked) Then
            GoTo L11
        End If
        On Error GoTo L7
        GoTo L9
    End Sub

End Module
