' Pushes the cells of oStm.oLay.ValuesN into the database table behind one dimension view (DDv).
' RdbScanDFtbl opens the connection and maps each dimension to a read-protocol column. Where a
' dimension is filtered, it splits that dimension's selected members into chunks of LP.InBuf
' values, each of which becomes an IN list in the WHERE clause. It then calls RdbScanDFtblsub once
' per combination of chunks, or once with the plain query when nothing is filtered.
' RdbScanDFtblsub deletes (feed mode 1) or updates (feed mode 0) the rows the query reaches, then
' inserts rows for the remaining non-empty cells. Both walk member positions through BlkNEB.NEB,
' where negative entries mark skipped members, and they share chunk state through LP.
Imports System.Data.Common
Imports BoardDBConnection

Partial Module Lay_Rga2

#Region "    RGT"

    Partial Public NotInheritable Class RGT

#Region "        Cursore"

        ''' <summary>
        ''' The arrays below are indexed from 1 to the view's dimension count, so at most 32
        ''' dimensions fit. Every Exit Sub inside the Try still runs the Finally block.
        ''' </summary>
        Private Sub RdbScanDFtbl(ByVal oStm As oStmType, ByRef wDDv As Short)
            Dim mNRD As Short
            Dim Any(32) As Short
            Dim edmh(32) As Integer
            Dim eidx(32) As Integer
            Dim EDDe(32) As Short
            Dim edrs(32) As Short
            Dim UseWhere(32) As Boolean

            Dim FlagNOWHERE(32) As Boolean

            Dim sCode As String

            Dim p As Integer
            Dim nRec As Integer
            Dim pFld As Short
            Dim pX As Short
            Dim wDim As Short
            Dim Rip As Byte
            Dim sdtmd As Byte
            Dim AnyWhere As Boolean
            Dim sWHERE, sFROM0, sFROM, sFROM2, sREK2, sDesc, sDate As String


            ' Nothing is written when any dimension's session entity has Instat 0. This check runs
            ' before the connection is opened, so no cleanup is needed.
            For p = 1 To oStm.oDtb.DDv(wDDv).Dims.nrd
                If oStm.SessionDTB.oEnt(oStm.oDtb.DDv(wDDv).Dims.DDe(p)).Instat = 0 Then
                    Return
                End If
            Next
            ' The scan happens only when RdbXCONNopen succeeds. ODBCquery supplies the base SELECT
            ' that the filters and the GROUP BY tail are stitched around.
            If RdbXCONNopen(oStm, True, wDDv) Then
                sFROM0 = oStm.SessionDTB.oCon.ODBCquery
                Try
                    ' LP.InBuf is the chunk size: how many member values go into one IN list
                    ' before a new chunk starts.
                    LP.InBuf = oStm.SessionDTB.oCon.ReadProt.sqlBuffer
                    ' Rip is the feed mode handed to RdbScanDFtblsub: 1 deletes the reached rows
                    ' before inserting, 0 updates them in place.
                    Rip = oStm.SessionDTB.oCon.ReadProt.sqlFeedMode
                    If oStm.SessionDTB.oCon.RDBMStype = eRDBMS.Informix7 Then
                        'Non gestisco Key su informix
                        Rip = 0
                    End If
                    sdtmd = oStm.SessionDTB.oCon.ReadProt.sqlDateMode 'è in DATE MANAGDATE 
                    ' A blank date format, or one that holds a null character, falls back to
                    ' yyyyMMdd.
                    If (Trim(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat) = String.Empty) Or (InStr(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat, vbNullChar) <> 0) Then
                        sDate = "yyyyMMdd"
                    Else
                        sDate = Trim(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat)
                    End If
                    ' Format is case-sensitive (MM is month, mm is minutes), so any casing of
                    ' YYYYMMDD is normalized to the .NET pattern.
                    If sDate.ToUpper = "YYYYMMDD" Then sDate = "yyyyMMdd"

                    sFROM2 = String.Empty
                    ' The GROUP BY tail is kept in sFROM2 so that conditions can be appended first
                    ' and the tail re-added after them. For example, 'SELECT ... FROM T GROUP BY
                    ' A' gives sFROM0 'SELECT ... FROM T' and sFROM2 '  GROUP BY A'.
                    If InStr(UCase(sFROM0), "GROUP BY") > 0 Then
                        sFROM2 = "  " & Trim(Mid(sFROM0, InStr(UCase(sFROM0), "GROUP BY")))
                        sFROM0 = Trim(Left(sFROM0, InStr(UCase(sFROM0), "GROUP BY") - 1))
                    End If
                    ' The first added condition starts with WHERE only when the query has no WHERE
                    ' preceded by a space or a line break; otherwise it is joined with AND.
                    If InStr(UCase(sFROM0), " WHERE ") = 0 And InStr(UCase(sFROM0), vbCrLf & "WHERE ") = 0 Then
                        sWHERE = "  WHERE "
                    Else '-- sFROM ESISTE
                        sWHERE = "  AND "
                    End If

                    mNRD = oStm.oDtb.DDv(wDDv).Dims.nrd
                    pFld = 0

                    ' The p-th read-protocol field must carry the name of a DDe, so the first mNRD
                    ' fields are the dimension columns. FlagNOWHERE(p) is True when the field's
                    ' FlagNoWhere is 0.
                    For p = 1 To mNRD
                        For pX = 1 To oStm.oDtb.DDeNr
                            If oStm.oDtb.DDe(pX).nam = oStm.SessionDTB.oCon.ReadProt.Field(p - 1).name Then
                                EDDe(p) = oStm.oDtb.DDe(pX).idx
                                FlagNOWHERE(p) = oStm.SessionDTB.oCon.ReadProt.Field(p - 1).FlagNoWhere = 0
                                ' pFld ends as the last dimension matched within the first ten DDe
                                ' entries; the second loop may overwrite it.
                                If pX <= 10 Then
                                    pFld = p
                                End If
                                Exit For
                            End If
                        Next
                        ' A field whose name matches no DDe stops the scan.
                        If EDDe(p) = 0 Then Exit Sub
                    Next
                    ' Each view dimension's dmh(p) is looked up among the matched field indexes.
                    ' edrs(p) becomes the zero-based row column for that dimension. Any(p) is the
                    ' entity found through EntTbl, which must equal the view's DDe(p).
                    For p = 1 To mNRD
                        For pX = 1 To mNRD
                            If oStm.oDtb.DDv(wDDv).Dims.dmh(p) = EDDe(pX) Then
                                edmh(p) = oStm.oDtb.DDv(wDDv).Dims.dmh(p)
                                edrs(p) = pX - 1
                                Any(p) = oStm.oDtb.EntTbl(edmh(p))
                                If Any(p) <> oStm.oDtb.DDv(wDDv).Dims.DDe(p) Then
                                    Exit Sub
                                End If
                                If edmh(p) <= 10 Then pFld = p
                            End If
                        Next
                        If edmh(p) = 0 Then
                            Exit Sub
                        End If
                    Next
                    AnyWhere = False

                    ' For each filtered dimension, this maps a chunk number to the set of NEB
                    ' positions listed in that chunk. RdbScanDFtblsub uses the set to insert only
                    ' members that the current query covers.
                    Dim FilterHashSetsChunk As New Dictionary(Of Integer, Dictionary(Of Integer, HashSet(Of Integer)))
                    For pX = 1 To mNRD
                        wDim = Any(pX)
                        nRec = -1
                        UseWhere(pX) = FlagNOWHERE(pX)
                        If UseWhere(pX) Then
                            ' A dimension is filtered only if its field allows a WHERE and
                            ' GetEWhereDo also returns True.
                            UseWhere(pX) = GetEWhereDo(oStm, pX, wDim, 0, False)
                        End If
                        If UseWhere(pX) Then
                            If Not FilterHashSetsChunk.ContainsKey(pX) Then
                                FilterHashSetsChunk(pX) = New Dictionary(Of Integer, HashSet(Of Integer))
                            End If
                            AnyWhere = True
                            ' The idx index lets BIdxSeek position by offset; the Finally block
                            ' restores the entity's index through ENTindex.
                            oStm.SessionDTB.oEnt(wDim).Index = ENTindexEnum.idx
                            For p = BlkNEB.NEBini(pX) + 1 To BlkNEB.NEBend(pX)
                                If BlkNEB.NEB(p) >= 0.0# Then
                                    nRec += 1
                                    ' Only members with a non-negative NEB entry are listed. nRec
                                    ' counts them from 0, so the chunk is Int(nRec / InBuf): with
                                    ' InBuf 100, members 0 to 99 go to chunk 0 and member 100
                                    ' starts chunk 1.
                                    LP.pBuf = Int(nRec / LP.InBuf)
                                    If Not FilterHashSetsChunk(pX).ContainsKey(LP.pBuf) Then
                                        FilterHashSetsChunk(pX)(LP.pBuf) = New HashSet(Of Integer)
                                    End If
                                    oStm.oDtb.ENT(wDim).BIdxSeek(oStm, p - BlkNEB.NEBini(pX))
                                    ' Entity 7 is listed by description rather than code. In date
                                    ' mode 1, the description is read as an OLE Automation date
                                    ' and written as a quoted literal in sDate format; otherwise
                                    ' it goes in as read.
                                    If wDim = 7 Then
                                        sDesc = oStm.oDtb.ENT(wDim).B_DescGet(oStm, False)
                                        If sdtmd = 1 Then
                                            sDesc = "'" & Format(DateTime.FromOADate(CDbl(oStm.oDtb.ENT(wDim).B_DescGet(oStm, False))), sDate) & "'"
                                        End If
                                        LP.EWhereLst(pX).Lst(LP.pBuf) = LP.EWhereLst(pX).Lst(LP.pBuf) & sDesc & ","
                                    Else
                                        ' Other codes are quoted with embedded apostrophes
                                        ' doubled, so O'K becomes 'O''K'. The placeholder _ also
                                        ' adds an empty string literal, so both spellings match.
                                        sCode = "'" & Replace(oStm.oDtb.ENT(wDim).B_CodeGet(oStm), "'", "''") & "',"
                                        If sCode = "'_'," Then sCode = "'_','',"
                                        LP.EWhereLst(pX).Lst(LP.pBuf) = LP.EWhereLst(pX).Lst(LP.pBuf) & sCode
                                    End If
                                    ' The position is remembered under its chunk so that the
                                    ' insert phase uses the same members the query filtered on.
                                    FilterHashSetsChunk(pX)(LP.pBuf).Add(p)
                                End If
                            Next
                        End If
                    Next
                    If AnyWhere Then
                        ' Drops the trailing comma from every chunk list, 0 through LP.pNr(pX).
                        For pX = 1 To mNRD
                            If UseWhere(pX) Then
                                With LP
                                    For .pBuf = 0 To .pNr(pX)
                                        LP.EWhereLst(pX).Lst(LP.pBuf) = Left(LP.EWhereLst(pX).Lst(LP.pBuf), Len(LP.EWhereLst(pX).Lst(LP.pBuf)) - 1)
                                    Next
                                End With
                            End If
                        Next
                        ' eidx holds one chunk number per dimension, all starting at 0. Each pass
                        ' builds and runs one query from the current chunk of every filtered
                        ' dimension.
                        Do While AnyWhere
                            sFROM = sFROM0
                            sREK2 = sWHERE
                            Dim FilterHashSetsChunkPerBufPtr As New Dictionary(Of Integer, HashSet(Of Integer))
                            For pX = 1 To mNRD
                                If UseWhere(pX) Then
                                    ' Hands the sub only the position set of the chunk used in
                                    ' this query.
                                    FilterHashSetsChunkPerBufPtr(pX) = FilterHashSetsChunk(pX)(eidx(pX))
                                    wDim = Any(pX)
                                    ' Entity 7 in date mode 0 is compared on ExpQuadre of the raw
                                    ' sqlField. A list with no comma is a single value and uses =;
                                    ' otherwise it uses IN.
                                    If wDim = 7 And sdtmd = 0 Then
                                        If InStr(LP.EWhereLst(pX).Lst(eidx(pX)), ",") = 0 Then
                                            sFROM = sFROM &
                                            sREK2 & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(edrs(pX)).sqlField, False) &
                                            " = " & LP.EWhereLst(pX).
                                            Lst(eidx(pX)) & vbCrLf
                                        Else
                                            sFROM = sFROM & sREK2 & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(edrs(pX)).sqlField, False) & " IN (" & LP.EWhereLst(pX).
                                            Lst(eidx(pX)) & ")" & vbCrLf
                                        End If
                                    Else
                                        ' With no ',' separator, the list is a single value and
                                        ' uses =. A list without the '_' placeholder uses IN. A
                                        ' list with the placeholder also accepts NULL, because
                                        ' blank and NULL column values are read back as _.
                                        If InStr(LP.EWhereLst(pX).
                                         Lst(eidx(pX)), "','") = 0 Then
                                            sFROM = sFROM & sREK2 &
                                            Trim(oStm.SessionDTB.oCon.ReadProt.Field(edrs(pX)).sqlexpB) &
                                            " = " & LP.EWhereLst(pX).Lst(eidx(pX)) & vbCrLf
                                        ElseIf InStr(LP.EWhereLst(pX).
                                            Lst(eidx(pX)), "'_',") = 0 Then
                                            sFROM = sFROM & sREK2 &
                                            Trim(oStm.SessionDTB.oCon.ReadProt.Field(edrs(pX)).sqlexpB) &
                                            " IN (" & LP.EWhereLst(pX).Lst(eidx(pX)) & ")" & vbCrLf
                                        Else
                                            sFROM = sFROM & sREK2 & " (" &
                                            Trim(oStm.SessionDTB.oCon.ReadProt.Field(edrs(pX)).sqlexpB) &
                                            " IN (" & LP.EWhereLst(pX).Lst(eidx(pX)) & ")" &
                                            " OR " & Trim(oStm.SessionDTB.oCon.ReadProt.Field(edrs(pX)).sqlexpB) &
                                            " IS NULL)" & vbCrLf
                                        End If
                                    End If
                                    sREK2 = "  AND "
                                End If
                            Next pX
                            sFROM &= sFROM2
                            ' A failed sub call ends all remaining chunk combinations.
                            If Not RdbScanDFtblsub(oStm, wDDv, pFld, Rip, sFROM, Any, edrs, edmh, mNRD, AnyWhere, FilterHashSetsChunkPerBufPtr) Then Exit Sub
                            AnyWhere = False
                            ' Advances eidx like an odometer, with LP.pNr(pX) as each digit's
                            ' maximum: the first digit below its maximum is incremented and the
                            ' digits before it reset to 0. With maxima (1, 2), the order is (0,0),
                            ' (1,0), (0,1), (1,1), (0,2), (1,2). When every digit wraps, AnyWhere
                            ' stays False and the loop ends.
                            For pX = 1 To mNRD
                                If eidx(pX) = LP.pNr(pX) Then
                                    eidx(pX) = 0
                                Else
                                    eidx(pX) += 1
                                    If eidx(pX) > LP.pNr(pX) Then
                                        eidx(pX) = 0
                                    Else
                                        AnyWhere = True
                                        Exit For
                                    End If
                                End If
                                If eidx(pX) > LP.pNr(pX) Then eidx(pX) = 0
                                If AnyWhere Then
                                    Exit For
                                End If
                            Next
                        Loop
                    Else
                        '///// ESECUZIONE RdbScanDFtblSub  /////////////////
                        sFROM = sFROM0 & sFROM2
                        ' Without filters, the plain query runs once with no chunk sets, and its
                        ' result is not checked.
                        RdbScanDFtblsub(oStm, wDDv, pFld, Rip, sFROM, Any, edrs, edmh, mNRD, AnyWhere, Nothing)
                    End If '------------------------------------------------------------------------------------
                    Exit Sub
                Catch ex As Exception
                    ' Errors go to the user's query messages instead of being rethrown.
                    oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, ex.Message)
                    Exit Sub
                Finally
                    ' Runs on every exit from the Try: it restores each dimension entity's index
                    ' and closes the connection while a transaction with a live connection is
                    ' held.
                    For p = 1 To mNRD
                        ENTindex(oStm, Any(p))
                    Next
                    If Not IsNothing(oStm.SessionDTB.oCon.NTRA) AndAlso Not IsNothing(oStm.SessionDTB.oCon.NTRA.Connection) Then
                        RdbXCONNclose(oStm, True, Nothing, Nothing)
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' EDDe receives the caller's Any (the entity per dimension), Edrs the zero-based column
        ''' per dimension, and eidx the caller's edmh. Column mNRD, right after the dimensions,
        ''' holds the value. eti is ByRef, so clearing it here also clears the caller's pFld for
        ''' later chunk calls.
        ''' </summary>
        Private Function RdbScanDFtblsub(ByVal oStm As oStmType, ByRef wDDv As Short,
 ByRef eti As Short, ByRef FeedMode As Byte, ByRef HEREquery As String, ByRef EDDe() As Short, ByRef Edrs() As Short, ByRef eidx() As Integer, ByVal mNRD As Short, ByVal AnyWhere As Boolean, ByVal FilterHashSetsChunk As Dictionary(Of Integer, HashSet(Of Integer))) As Boolean

            Dim wDate As Integer
            Dim oPager2 As TransactionalDataSetPager
            Dim p As Integer
            Dim sDate As String
            Dim sFld As String
            Dim sTime As String
            Dim b As Boolean
            Dim oPager As TransactionalDataSetPager
            Dim Tpr(32) As String
            Dim Tst(32) As Boolean
            Dim tVal(32) As String
            Dim pX(32) As Integer
            Dim pXfirst(32) As Integer

            RdbScanDFtblsub = False

            Dim dPar As Double
            Dim X As Integer
            Dim Y As Integer
            Dim pD As Short
            Dim pE As Short
            Dim Rip As Short

            ' Scratch array: in the update phase, each slot is overwritten with the seek position
            ' of that dimension's current code.
            Dim eidxBak = New Integer(eidx.Length - 1) {}
            Array.Copy(eidx, eidxBak, eidx.Length)

            ' Feed mode 1 first deletes the reached rows by placing DELETE before the query's text
            ' from FROM onward, which keeps the filters.
            If FeedMode = 1 Then
                Dim posSQLnameFrom As Integer = 0
                posSQLnameFrom = InStr(UCase(HEREquery), " FROM ")
                If posSQLnameFrom = 0 Then
                    posSQLnameFrom = InStr(UCase(HEREquery), "FROM ")
                End If

                sDate = "DELETE " & Mid(HEREquery, posSQLnameFrom)
                oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, sDate)
                ' The logged text keeps its line breaks; the executed text has them replaced by
                ' spaces.
                sDate = ReplaceNoCase(sDate, vbCrLf, " ", False)
                Using db As DbCommand = oStm.SessionDTB.oCon.NFCT.Command
                    If oStm.SessionDTB.oCon.RDBMStype = eRDBMS.Oracle Then
                        GC.Collect()
                    End If
                    db.Connection = oStm.SessionDTB.oCon.NCON
                    db.CommandType = CommandType.Text
                    ' The DELETE runs inside the connection's open transaction, NTRA.
                    db.Transaction = oStm.SessionDTB.oCon.NTRA
                    db.CommandText = sDate
                    db.ExecuteNonQuery()
                End Using
            End If
            oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, HEREquery)
            HEREquery = ReplaceNoCase(HEREquery, vbCrLf, " ", False)
            ' The pager reads the filtered rows in the same transaction and later inserts the new
            ' rows.
            oPager = New TransactionalDataSetPager(oStm.SessionDTB.oCon.NCON, oStm.SessionDTB.oCon.NTRA, HEREquery, oStm.SessionDTB.oCon.RDBMStype, oStm.SessionDTB.oCon.conUserName, oStm.SessionDTB.oCon.conPassword)
            Try
                Dim bDo As Boolean
                Dim dr As DataRow
                ' Feed mode 0 updates the fetched rows in place: each row's dimension values are
                ' looked up as member codes, and the matching ValuesN cell is written into column
                ' mNRD.
                If FeedMode = 0 Then
                    oPager.ResetCursor()
                    dr = oPager.MoveNext()
                    If Not IsNothing(dr) Then
                        wDate = 0
                        ' The column type comes from the first row only, and only when the eti
                        ' dimension uses entity 7.
                        If eti > 0 AndAlso EDDe(eti) = 7 Then
                            SKE_Main.GetFieldType(dr(Edrs(eti)).GetType(), wDate)
                        End If
                    End If
                    Do While Not IsNothing(dr)
                        dr.BeginEdit()
                        b = True
                        ' NULL or blank values become the placeholder _, and other values are
                        ' right-trimmed to match entity codes.
                        For p = 1 To mNRD
                            If IsDBNull(dr(Edrs(p))) Then
                                sFld = Nothing
                            Else
                                sFld = CStr(dr(Edrs(p)))
                            End If
                            If IsNothing(sFld) Then
                                sFld = "_"
                            Else
                                sFld = RTrim(sFld)
                                If sFld = String.Empty Then
                                    sFld = "_"
                                End If
                            End If
                            tVal(p) = sFld
                            ' Tpr and Tst cache the previous row's value per dimension and whether
                            ' it was found. A repeat of an unfound value skips the row without a
                            ' new seek; a repeat of a found value reuses eidxBak(p).
                            If Tpr(p) = tVal(p) Then
                                If Not Tst(p) Then
                                    b = False
                                    Exit For
                                End If
                            Else
                                Tpr(p) = tVal(p)
                                Tst(p) = True
                                ' For the eti dimension, a date column (wDate 3) is rewritten as
                                ' yyyyMMdd. Otherwise RdbTime converts the value, and if RdbTime
                                ' returns it unchanged, eti is cleared so no later row or call
                                ' converts again.
                                If eti = p Then
                                    If wDate = 3 Then
                                        If Not IsDBNull(dr(Edrs(p))) Then tVal(p) = Format(CDate(dr(Edrs(p))), "yyyyMMdd")
                                    Else
                                        sTime = RGA_01.RdbTime(oStm, EDDe(p), tVal(p))
                                        If tVal(p) = sTime Then
                                            eti = 0
                                        End If
                                    End If
                                End If
                                ' A code missing from the entity marks the value as unfound and
                                ' skips the row.
                                oStm.oDtb.ENT(EDDe(p)).BCodSeekIdx(oStm, tVal(p), 0)
                                If Not oStm.SessionDTB.oEnt(EDDe(p)).NoMatch Then
                                    eidxBak(p) = oStm.SessionDTB.oEnt(EDDe(p)).Sidx
                                Else
                                    b = False
                                    Tst(p) = False
                                    Exit For
                                End If
                            End If
                        Next
                        If b Then
                            LP.DHpar = 0
                            LP.DHcnj = 0
                            For p = 1 To mNRD
                                ' The cell key is the sum of the members' NEB values. A position
                                ' beyond the array, or one with a negative entry, skips the row.
                                If BlkNEB.NEBini(p) + eidxBak(p) > UBound(BlkNEB.NEB) Then
                                    b = False
                                    Tst(p) = False
                                    Exit For
                                End If
                                If BlkNEB.NEB(BlkNEB.NEBini(p) + eidxBak(p)) < 0.0# Then
                                    b = False
                                    Tst(p) = False
                                    Exit For
                                End If
                                LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(p) + eidxBak(p))
                            Next
                            If b Then
                                ' The integer part selects the ValuesN row. The fractional part
                                ' times 100000, plus JOBsummarizing, selects the column, rounded
                                ' on assignment to Integer: DHpar 12.00345 gives row 12 and column
                                ' 345 plus JOBsummarizing.
                                dPar = Int(LP.DHpar)
                                X = (LP.DHpar - dPar) * 100000.0# + CShort(oStm.SessionDTB.oJob.JOBsummarizing)
                                ' Columns after the value column get the user name for MoreOpt 2
                                ' and the current time for MoreOpt 4. MoreOpt 3 is left unchanged
                                ' here.
                                For p = mNRD + 2 To oStm.SessionDTB.oCon.ReadCampNr
                                    If oStm.SessionDTB.oCon.ReadProt.Field(p - 1).MoreOpt > 1 Then
                                        Select Case oStm.SessionDTB.oCon.ReadProt.Field(p - 1).MoreOpt
                                            Case 1
                                            Case 2
                                                dr(p - 1) = Trim(oStm.oUsr.UserName)
                                            Case 4
                                                dr(p - 1) = Now
                                        End Select
                                    End If
                                Next
                                If oStm.oLay.ValuesN.GetIsNothingALL(CInt(dPar), X) Then
                                    dr(mNRD) = DBNull.Value
                                Else
                                    dr(mNRD) = oStm.oLay.ValuesN(CInt(dPar), X)
                                End If
                                ' Clearing the cell after it is written keeps the insert phase
                                ' from adding it again as a new row.
                                oStm.oLay.ValuesN(CInt(dPar), X) = Nothing
                            End If
                        End If
                        ' EndEdit failures are logged and the scan moves on. Skipped rows are
                        ' ended unchanged.
                        Try
                            dr.EndEdit()
                        Catch ex As Exception
                            oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, ex.Message)
                        End Try
                        dr = oPager.MoveNext()
                    Loop
                    oPager.ResetCursor()
                End If
                LP.DHpar = 0
                LP.DHcnj = 0
                LP.mNRJ = 1
                eidxBak = Nothing
                ' Insert phase: each entity is put on its idx index and rewound so that BIdxSeek
                ' works by offset.
                For pE = 1 To mNRD
                    oStm.SessionDTB.oEnt(EDDe(pE)).Index = ENTindexEnum.idx
                    oStm.oDtb.ENT(EDDe(pE)).MoveFirst(oStm)
                Next
                Rip = 0
                bDo = False
                ' Finds each dimension's first eligible position: a membership in this chunk's set
                ' for filtered dimensions, otherwise a non-negative NEB entry. pXfirst keeps the
                ' position for rewinding, and Rip counts the dimensions that have one.
                For pD = 1 To mNRD
                    For pX(pD) = BlkNEB.NEBini(pD) + 1 To BlkNEB.NEBend(pD)
                        bDo = False
                        If Not AnyWhere Then
                            bDo = BlkNEB.NEB(pX(pD)) >= 0.0#
                        ElseIf FilterHashSetsChunk.ContainsKey(pD) Then
                            bDo = FilterHashSetsChunk(pD).Contains(pX(pD))
                        Else
                            bDo = BlkNEB.NEB(pX(pD)) >= 0.0#
                        End If
                        If bDo Then
                            pXfirst(pD) = pX(pD)
                            oStm.oDtb.ENT(EDDe(pD)).BIdxSeek(oStm, pX(pD) - BlkNEB.NEBini(pD))
                            tVal(pD) = RTrim(oStm.oDtb.ENT(EDDe(pD)).B_CodeGet(oStm))
                            Rip += 1
                            Exit For
                        End If
                    Next
                Next
                ' If any dimension has no eligible member, nothing is inserted and False is
                ' returned, which stops the caller's chunk loop.
                If Rip >= mNRD Then
                    Do While Rip > 0
                        LP.DHpar = 0
                        For Y = 1 To mNRD
                            LP.DHpar += BlkNEB.NEB(pX(Y))
                        Next
                        dPar = Int(LP.DHpar)
                        X = (LP.DHpar - dPar) * 100000.0# + CShort(oStm.SessionDTB.oJob.JOBsummarizing)
                        ' View types 5, 6 and 7 hold text cells, which count when non-empty; other
                        ' cells count when non-zero.
                        Dim bNum As Boolean = oStm.oDtb.DDv(wDDv).typ <> 5 AndAlso oStm.oDtb.DDv(wDDv).typ <> 6 AndAlso Not (oStm.oDtb.DDv(wDDv).typ = 7)
                        Dim bVal As Boolean
                        Dim dRow As DataRow
                        If Not IsNothing(oStm.oLay.ValuesN(CInt(dPar), X)) AndAlso Not IsDBNull(oStm.oLay.ValuesN(CInt(dPar), X)) Then
                            If bNum Then
                                bVal = Not (oStm.oLay.ValuesN(CInt(dPar), X) = 0)
                            Else
                                bVal = oStm.oLay.ValuesN(CInt(dPar), X).ToString() <> String.Empty
                            End If
                            If bVal Then
                                ' The new row gets each dimension's trimmed code, the cell value,
                                ' and the extra columns. Unlike the update phase, MoreOpt 3 also
                                ' gets the current time.
                                dRow = oPager.GetEmptyRow()
                                For pD = 1 To mNRD
                                    dRow(Edrs(pD)) = tVal(pD)
                                Next
                                dRow(mNRD) = oStm.oLay.ValuesN(CInt(dPar), X)
                                For p = mNRD + 2 To oStm.SessionDTB.oCon.ReadCampNr
                                    If oStm.SessionDTB.oCon.ReadProt.Field(p - 1).MoreOpt > 1 Then
                                        Select Case oStm.SessionDTB.oCon.ReadProt.Field(p - 1).MoreOpt
                                            Case 1
                                            Case 2
                                                dRow(p - 1) = Trim(oStm.oUsr.UserName)
                                            Case 3, 4
                                                dRow(p - 1) = Now
                                        End Select
                                    End If
                                Next
                                oPager.InsertRow(dRow)
                            End If
                        End If
                        ' Odometer advance: a dimension at NEBend rewinds to its first eligible
                        ' member and carries to the next dimension; otherwise it moves to its next
                        ' eligible member. With members a,b and x,y, the order is (a,x), (b,x),
                        ' (a,y), (b,y), and the loop ends when every dimension has wrapped,
                        ' leaving Rip 0.
                        Rip = 0
                        For pD = 1 To mNRD
                            If pX(pD) = BlkNEB.NEBend(pD) Then
                                pX(pD) = pXfirst(pD)
                                oStm.oDtb.ENT(EDDe(pD)).BIdxSeek(oStm, pX(pD) - BlkNEB.NEBini(pD))
                                tVal(pD) = RTrim(oStm.oDtb.ENT(EDDe(pD)).B_CodeGet(oStm))
                            Else
                                For pX(pD) = pX(pD) + 1 To BlkNEB.NEBend(pD)
                                    bDo = False
                                    If Not AnyWhere Then
                                        bDo = BlkNEB.NEB(pX(pD)) >= 0.0#
                                    ElseIf FilterHashSetsChunk.ContainsKey(pD) Then
                                        bDo = FilterHashSetsChunk(pD).Contains(pX(pD))
                                    Else
                                        bDo = BlkNEB.NEB(pX(pD)) >= 0.0#
                                    End If
                                    If bDo Then
                                        oStm.oDtb.ENT(EDDe(pD)).BIdxSeek(oStm, pX(pD) - BlkNEB.NEBini(pD))
                                        tVal(pD) = RTrim(oStm.oDtb.ENT(EDDe(pD)).B_CodeGet(oStm))
                                        Rip = pD
                                        Exit For
                                    End If
                                Next
                            End If
                            ' A search that ran past NEBend found nothing, so the dimension
                            ' rewinds and the carry continues.
                            If pX(pD) > BlkNEB.NEBend(pD) Then
                                pX(pD) = pXfirst(pD)
                                oStm.oDtb.ENT(EDDe(pD)).BIdxSeek(oStm, pX(pD) - BlkNEB.NEBini(pD))
                                tVal(pD) = RTrim(oStm.oDtb.ENT(EDDe(pD)).B_CodeGet(oStm))
                            End If
                            If Rip > 0 Then
                                Exit For
                            End If
                        Next
                    Loop
                    ' Reached only after the insert walk; any exception reaching the Catch returns
                    ' False.
                    RdbScanDFtblsub = True
                End If
            Catch ex As Exception
                oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, ex.Message)
                RdbScanDFtblsub = False
            Finally
                If oPager2 IsNot Nothing Then
                    oPager2.Close()
                    oPager2 = Nothing
                End If
                If oPager IsNot Nothing Then
                    oPager.Close()
                    oPager = Nothing
                End If
                ' Both pagers are already closed and set to Nothing when RdbXCONNclose receives
                ' them.
                RdbXCONNclose(oStm, True, oPager, oPager2)
            End Try
        End Function

#End Region

    End Class

#End Region

End Module
