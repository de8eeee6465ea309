' Builds and runs the SQL statements that read or delete the rows of one timeseries table, whose
' dimensions are identified by wDDv. RdbMainSQL opens the connection, checks that every field of
' the stored query matches a dimension entry, and collects the selected item codes of each
' filtered dimension into comma-separated chunks of at most LP.InBuf items. It then issues one
' statement per combination of chunks and hands each to RdbMainSQLwrite or RdbMainSQLread.
' GetEWhereDo decides per dimension whether a filter is needed and sizes the chunk lists that
' RdbMainSQL fills. RdbMainSQL_3for shifts a time window before handing it to RdbMain_3for, and
' RdbScanDF fills in the database type before scanning.
Imports BoardDBConnection
Imports COMMON_TYPES_NET
Imports System.Data.SqlClient
Imports BEng.Lay_Rga3
Partial Module Lay_Rga2
Partial Public NotInheritable Class RGT 'RDBMS Generalized Timeseries

    ''' <summary>
    ''' Reads or clears the rows of wDDv. VrbTotal picks the mode on entry and may be reset to 0.
    ''' When Is_3_For is set, the caller already holds the connection, the last dimension is
    ''' filtered by the index range wFirst..wLast instead of the selection, and the connection is
    ''' left open on exit.
    ''' </summary>
    Private Sub RdbMainSQL(ByVal oStm As oStmType, ByRef wDDv As Short, Optional ByRef SQLclear As Boolean = False,
                           Optional ByRef VrbTotal As Double = 0, Optional ByRef Is_3_For As Boolean = False,
                           Optional ByRef wFirst As Integer = 0, Optional ByRef wLast As Integer = 0)
        Dim sqlBuffer As Byte
        Dim ClearNow As Boolean
        Dim rdr As TransactionalDataSetPager
        ' These per-dimension arrays are used from index 1 to nr, so a table can have at most 32
        ' dimensions.
        Dim e(32) As Short
        Dim time(32) As Integer
        Dim EWhereIdx(32) As Integer
        Dim TimCod(32) As Short
        Dim TimIdx(32) As Short
        Dim se(32) As Boolean
        ' Indexed by dimension entry number, not by position. It marks entries whose query field
        ' may appear in a WHERE clause.
        Dim EntryFound(oStm.oDtb.DDeNr) As Boolean
        Dim nItm As Integer, nPrd As Integer
        Dim nTim As Short, r As Short, nrT As Short
        Dim DateMode As Byte
        Dim se_Time As Boolean

        ' A feed mode of 1 lets a clear request become a DELETE statement. SQLite always uses mode
        ' 0.
        sqlBuffer = oStm.SessionDTB.oCon.ReadProt.sqlFeedMode
        If oStm.SessionDTB.oCon.RDBMStype = RDBMSTypes.Sqlite Then sqlBuffer = 0
        If VrbTotal = 0 Then
            ' With VrbTotal = 0, statements are sent through the write path only when entry saving
            ' is on, the layout and current block hold dirty values, the block allows entry and
            ' its UseIt is 2.
            ClearNow = oStm.oLay.EntrySaving And oStm.oLay.DirtyValues And oStm.oLay.Block(LP.blk).AllowEntry And oStm.oLay.Block(LP.blk).UseIt = 2
            ClearNow = ClearNow And oStm.oLay.Block(LP.blk).DirtyValues
            se_Time = False
        ElseIf SQLclear And sqlBuffer = 0 Then
            'DELETE then (End of block) execute the queries right away, not at the end
            ClearNow = True
            ' In feed mode 0 a clear request runs immediately through the write path and restarts
            ' the running total.
            VrbTotal = 0
            se_Time = True
        ElseIf VrbTotal = -7 Then   'new query
            VrbTotal = 0
            se_Time = True
        Else
            se_Time = False
        End If
        '------------------
        '------------------
        If Is_3_For OrElse SKE_Main.RdbXCONNopen(oStm, ClearNow, wDDv) Then

            ' Chunk size for the value lists. A 0 here is replaced by 200 in GetEWhereDo.
            LP.InBuf = oStm.SessionDTB.oCon.ReadProt.sqlBuffer
            sqlBuffer = oStm.SessionDTB.oCon.ReadProt.sqlFeedMode
            If oStm.SessionDTB.oCon.RDBMStype = RDBMSTypes.Sqlite Then sqlBuffer = 0
            DateMode = oStm.SessionDTB.oCon.ReadProt.sqlDateMode

            Dim EWhereDo As Boolean
            Dim nr As Short
            Dim TimFldDesc As String, TimFldCod As String, TimSQLorderBy As String
            Dim sqlWhere As String, BlkQuery As String, sqlFrom As String
            Dim sqlWhereAnd As String
            Dim dateFormat As String

            ' An empty format, or one padded with null characters, falls back to yyyyMMdd. Any
            ' case of YYYYMMDD is normalised to the .NET pattern.
            If (Trim(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat) = String.Empty Or InStr(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat, vbNullChar) <> 0) Then
                dateFormat = "yyyyMMdd"
            Else
                dateFormat = Trim(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat)
            End If
            If dateFormat.ToUpper = "YYYYMMDD" Then
                dateFormat = "yyyyMMdd"
            End If
            ' Any runtime error from here on jumps to L2. Entry indexes are still refreshed there
            ' and the connection is still closed.
            On Error GoTo L2

            ' Keeps everything from the first FROM onward. For example, "SELECT a, b FROM T WHERE
            ' x=1" becomes "DELETE FROM T WHERE x=1".
            If SQLclear And sqlBuffer = 1 Then
                Dim p As Integer = 0
                p = InStr(UCase(oStm.SessionDTB.oCon.ODBCquery), " FROM ")
                If p = 0 Then
                    p = InStr(UCase(oStm.SessionDTB.oCon.ODBCquery), "FROM ")
                End If
                BlkQuery = "DELETE " & Mid(oStm.SessionDTB.oCon.ODBCquery, p)
            Else
                BlkQuery = oStm.SessionDTB.oCon.ODBCquery
            End If
            TimSQLorderBy = String.Empty
            ' The GROUP BY tail is cut off so that the generated WHERE/AND conditions can be
            ' inserted before it. It is appended again to each statement.
            If InStr(UCase(BlkQuery), "GROUP BY") > 0 Then
                TimSQLorderBy = "  " & Trim(Mid(BlkQuery, InStr(UCase(BlkQuery), "GROUP BY")))
                BlkQuery = Trim(Left(BlkQuery, InStr(UCase(BlkQuery), "GROUP BY") - 1))
            End If

            ' Conditions are joined with AND when the stored query already has a WHERE, either
            ' after a space or at the start of a line.
            If InStr(UCase(BlkQuery), " WHERE ") = 0 And InStr(UCase(BlkQuery), vbCrLf & "WHERE ") = 0 Then
                sqlWhere = "  WHERE "
            Else
                sqlWhere = "  AND "
            End If

            'Count dimensions read from database
            nr = oStm.oDtb.DDv(wDDv).Dims.nrd

            'loop check whether Table-code is time serie
            '------------------------------------------------------------
            '------------------------------------------------------------
            nTim = 0
            For nPrd = 1 To nr
                For r = 1 To oStm.oDtb.DDeNr
                    ' Maps query field nPrd-1 to the dimension entry of the same name. The first
                    ' matching entry wins.
                    If oStm.oDtb.DDe(r).nam = oStm.SessionDTB.oCon.ReadProt.Field(nPrd - 1).name Then
                        TimCod(nPrd) = oStm.oDtb.DDe(r).idx
                        ' A field flagged FlagNoWhere is never filtered, even if items are
                        ' deselected.
                        EntryFound(r) = oStm.SessionDTB.oCon.ReadProt.Field(nPrd - 1).FlagNoWhere = 0

                        ' nTim records the last dimension whose entry number is 10 or less. It is
                        ' passed on to the read and write routines.
                        If r <= 10 Then
                            nTim = CShort(nPrd)
                        End If
                        Exit For
                    End If
                Next
                'avoids crash on duplicates
                If TimCod(nPrd) = 0 Then
                    ' A query field with no matching entry stops the whole run. The connection is
                    ' closed unless the caller owns it.
                    If Not Is_3_For Then RdbXCONNclose(oStm, ClearNow, rdr, Nothing)
                    Exit Sub
                End If
            Next
            '------------------------------------------------------------
            '------------------------------------------------------------
            For nPrd = 1 To nr
                For r = 1 To nr
                    ' Second pass: for each table dimension, find the query field whose code it
                    ' uses. TimIdx keeps that field's zero-based position for building the
                    ' conditions.
                    If oStm.oDtb.DDv(wDDv).Dims.dmh(nPrd) = TimCod(r) Then
                        time(nPrd) = oStm.oDtb.DDv(wDDv).Dims.dmh(nPrd)
                        TimIdx(nPrd) = CShort(r - 1)
                        e(nPrd) = oStm.oDtb.EntTbl(time(nPrd))
                        ' The entry looked up for this code must be the same entry the table
                        ' declares for that dimension. Otherwise the run is aborted.
                        If e(nPrd) <> oStm.oDtb.DDv(wDDv).Dims.DDe(nPrd) Then
                            If Not Is_3_For Then RdbXCONNclose(oStm, ClearNow, rdr, Nothing)
                            Exit Sub
                        End If

                        If time(nPrd) <= 10 Then
                            nTim = CShort(nPrd)
                        End If
                    End If
                Next
                ' A dimension with no matching query field also aborts the run.
                If time(nPrd) = 0 Then
                    If Not Is_3_For Then RdbXCONNclose(oStm, ClearNow, rdr, Nothing)
                    Exit Sub
                End If
            Next
            '------------------------------------------------------------
            '------------------------------------------------------------
            EWhereDo = False

            ' In 3-for mode the last dimension is skipped here and filled from the wFirst..wLast
            ' range below.
            Dim rLast As Short = nr + CShort(-If(Is_3_For, 1, 0))
            For r = 1 To rLast
                nrT = e(r)
                nItm = -1
                se(r) = EntryFound(nrT)

                If se(r) Then
                    ' GetEWhereDo also resets this dimension's chunk lists and sets LP.pNr(r), so
                    ' it must run before any item is appended.
                    se(r) = GetEWhereDo(oStm, r, nrT)
                End If

                If se(r) Then
                    EWhereDo = True
                    oStm.SessionDTB.oEnt(nrT).Index = TYPES_DB.ENTindexEnum.idx
                    If Not SQLclear Then
                        ' For a normal read, items come from the block's NEB range for this
                        ' dimension. Negative NEB values are skipped, and the seek uses the offset
                        ' within that range.
                        For nPrd = BlkNEB.NEBini(r) + 1 To BlkNEB.NEBend(r)
                            If BlkNEB.NEB(nPrd) >= 0 Then
                                nItm += 1
                                ' Items go into chunks of LP.InBuf. With InBuf = 200, items 0 to
                                ' 199 go to chunk 0 and item 200 starts chunk 1.
                                LP.pBuf = CInt(Int(nItm / LP.InBuf))
                                oStm.oDtb.ENT(nrT).BIdxSeek(oStm, nPrd - BlkNEB.NEBini(r))

                                ' Entry 7 is treated as dates. In DateMode 0 the raw description
                                ' is listed unquoted. In DateMode 1 the OLE date value is
                                ' formatted and quoted.
                                If nrT = 7 Then
                                    '--------------------------------------
                                    'Dates are read as values or strings
                                    TimFldDesc = oStm.oDtb.ENT(nrT).B_DescGet(oStm, False)
                                    If DateMode = 1 Then
                                        'Convert to string using appropriate formats
                                        TimFldDesc = "'" & Format(DateTime.FromOADate(CDbl(oStm.oDtb.ENT(nrT).B_DescGet(oStm, False))), dateFormat) & "'"
                                    End If
                                    'add to list
                                    LP.EWhereLst(r).Lst(LP.pBuf) = LP.EWhereLst(r).Lst(LP.pBuf) & TimFldDesc & ","
                                Else
                                    ' Codes are quoted with embedded quotes doubled. The code "_"
                                    ' also adds an empty string, so that the condition-building
                                    ' step later detects it and adds an IS NULL test.
                                    TimFldCod = "'" & Replace(oStm.oDtb.ENT(nrT).B_CodeGet(oStm), "'", "''") & "',"
                                    If TimFldCod = "'_'," Then
                                        TimFldCod = "'_','',"
                                    End If
                                    'add to list
                                    LP.EWhereLst(r).Lst(LP.pBuf) = LP.EWhereLst(r).Lst(LP.pBuf) & TimFldCod
                                End If
                            End If
                        Next nPrd
                    ElseIf oStm.oDtb.DDe(nrT).SelEnd > 0 Then
                        ' For a clear, the items come from the entry's xMin..xMax range, keeping
                        ' those that SelStatusQuery accepts.
                        For nPrd = oStm.oDtb.DDe(nrT).xMin To oStm.oDtb.DDe(nrT).xMax
                            If SelStatusQuery(oStm, nrT, nPrd) Then
                                nItm += 1
                                LP.pBuf = CInt(Int(nItm / LP.InBuf))
                                oStm.oDtb.ENT(nrT).BIdxSeek(oStm, nPrd)

                                If nrT = 7 Then
                                    '--------------------------------------
                                    'Dates are read as values or strings
                                    TimFldDesc = oStm.oDtb.ENT(nrT).B_DescGet(oStm, False)
                                    If DateMode = 1 Then
                                        'Convert to string using appropriate formats
                                        TimFldDesc = "'" & Format(DateTime.FromOADate(CDbl(oStm.oDtb.ENT(nrT).B_DescGet(oStm, False))), dateFormat) & "'"
                                    End If
                                    'add to list
                                    LP.EWhereLst(r).Lst(LP.pBuf) = LP.EWhereLst(r).Lst(LP.pBuf) & TimFldDesc & ","
                                Else
                                    TimFldCod = "'" & Replace(oStm.oDtb.ENT(nrT).B_CodeGet(oStm), "'", "''") & "',"
                                    If TimFldCod = "'_'," Then
                                        TimFldCod = "'_','',"
                                    End If
                                    'add to list
                                    LP.EWhereLst(r).Lst(LP.pBuf) = LP.EWhereLst(r).Lst(LP.pBuf) & TimFldCod
                                End If
                            End If
                        Next nPrd
                    End If
                End If
            Next  'r

            If Is_3_For Then
                r = nr
                nrT = e(r)
                nItm = -1
                ' GetEWhereDo is called only to reset the chunk list. The filter is then forced
                ' on, and the chunk count is recomputed from the range size.
                se(r) = GetEWhereDo(oStm, r, nrT)
                se(r) = True
                ' For example, wFirst = 0, wLast = 449 and InBuf = 200 give 450 items, so
                ' Ceiling(2.25) - 1 = 2 and there are chunks 0 to 2.
                LP.pNr(r) = CInt(Math.Ceiling((wLast - wFirst + 1) / LP.InBuf) - 1)
                ReDim LP.EWhereLst(r).Lst(LP.pNr(r))
                EWhereDo = True
                oStm.SessionDTB.oEnt(nrT).Index = TYPES_DB.ENTindexEnum.idx

                For nPrd = wFirst To wLast
                    nItm += 1
                    LP.pBuf = CInt(Int(nItm / LP.InBuf))
                    ' Window positions are zero-based, so position nPrd is item nPrd + 1 of the
                    ' entry.
                    oStm.oDtb.ENT(nrT).BIdxSeek(oStm, nPrd + 1)
                    TimFldCod = "'" & Replace(oStm.oDtb.ENT(nrT).B_CodeGet(oStm), "'", "''") & "',"
                    If TimFldCod = "'_'," Then
                        TimFldCod = "'_','',"
                    End If
                    'add to list
                    LP.EWhereLst(r).Lst(LP.pBuf) = LP.EWhereLst(r).Lst(LP.pBuf) & TimFldCod
                Next
            End If
            '------------------------------------------------------------
            '------------------------------------------------------------

            'loop Build where-clause Step 1
            If EWhereDo Then
                '------------------------------------------------------------
                '------------------------------------------------------------
                For r = 1 To nr
                    If se(r) Then
                        For LP.pBuf = 0 To LP.pNr(r)
                            ' Drops the trailing comma that every append leaves on each chunk.
                            LP.EWhereLst(r).Lst(LP.pBuf) = Left(LP.EWhereLst(r).Lst(LP.pBuf), Len(LP.EWhereLst(r).Lst(LP.pBuf)) - 1)
                        Next
                    End If
                Next
                'loop where
                Do While EWhereDo
                    ' Each pass starts from the base query and adds one condition per filtered
                    ' dimension. Each condition uses the chunk that EWhereIdx currently points to.
                    sqlFrom = BlkQuery
                    sqlWhereAnd = sqlWhere

                    'loop Build where-clause Step 2
                    For r = 1 To nr
                        If se(r) Then
                            nrT = e(r)
                            ' Unquoted date lists use the plain field expression, with = for a
                            ' single value and IN for several.
                            If nrT = 7 And DateMode = 0 Then
                                If InStr(LP.EWhereLst(r).Lst(EWhereIdx(r)), ",") = 0 Then
                                    sqlFrom = sqlFrom & sqlWhereAnd & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(TimIdx(r)).sqlField, False) & " = " & LP.EWhereLst(r).Lst(EWhereIdx(r)) & vbCrLf
                                Else
                                    sqlFrom = sqlFrom & sqlWhereAnd & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(TimIdx(r)).sqlField, False) & " IN (" & LP.EWhereLst(r).Lst(EWhereIdx(r)) & ")" & vbCrLf
                                End If
                            Else
                                ' A chunk with no "','" separator holds a single code and is
                                ' compared with =.
                                If InStr(LP.EWhereLst(r).Lst(EWhereIdx(r)), "','") = 0 Then
                                    sqlFrom = sqlFrom & sqlWhereAnd & Trim(oStm.SessionDTB.oCon.ReadProt.Field(TimIdx(r)).sqlexpB) & " = " & LP.EWhereLst(r).Lst(EWhereIdx(r)) & vbCrLf
                                ElseIf InStr(LP.EWhereLst(r).Lst(EWhereIdx(r)), "'_',") = 0 Then
                                    ' A list without the "_" code becomes a plain IN. A list with
                                    ' it is wrapped as (IN (...) OR IS NULL).
                                    sqlFrom = sqlFrom & sqlWhereAnd & Trim(oStm.SessionDTB.oCon.ReadProt.Field(TimIdx(r)).sqlexpB) & " IN (" & LP.EWhereLst(r).Lst(EWhereIdx(r)) & ")" & vbCrLf
                                Else
                                    '---------------------------------------------------
                                    'OR Dimension has NULLS for NoEntry category
                                    sqlFrom = sqlFrom & sqlWhereAnd & " (" & Trim(oStm.SessionDTB.oCon.ReadProt.Field(TimIdx(r)).sqlexpB) & " IN (" & LP.EWhereLst(r).Lst(EWhereIdx(r)) & ") OR " & Trim(oStm.SessionDTB.oCon.ReadProt.Field(TimIdx(r)).sqlexpB) & " IS NULL)" & vbCrLf
                                End If
                            End If
                            ' After the first condition, any further ones are joined with AND.
                            sqlWhereAnd = "  AND "
                        End If
                    Next

                    ' The GROUP BY tail, if any, goes after the conditions.
                    sqlFrom = sqlFrom & TimSQLorderBy

                    ' A False result from either routine ends the loop, so no further chunk
                    ' combinations are sent.
                    If ClearNow Or oStm.SessionDTB.oCon.UseTransactionalPager Then
                        If Not RdbMainSQLwrite(oStm, wDDv, se_Time, VrbTotal, e, TimIdx, rdr, ClearNow, sqlFrom, SQLclear, sqlBuffer, nTim, Is_3_For, wLast, nr) Then
                            Exit Do
                        End If
                    ElseIf Not RdbMainSQLread(oStm, wDDv, se_Time, VrbTotal, e, TimIdx, rdr, sqlFrom, nTim, Is_3_For, wLast, nr) Then
                        Exit Do
                    End If
                    ' Advances the chunk indexes like an odometer. The first dimension moves
                    ' fastest, and a dimension that reaches its last chunk wraps to 0 and carries
                    ' to the next. With pNr(1) = 1 and pNr(2) = 2, six statements are sent. The
                    ' loop ends when every index has wrapped.
                    EWhereDo = False
                    For r = 1 To nr
                        If EWhereIdx(r) = LP.pNr(r) Then
                            EWhereIdx(r) = 0
                        Else
                            EWhereIdx(r) += 1
                            Do While EWhereIdx(r) <= LP.pNr(r)
                                EWhereDo = True
                                Exit For
                            Loop
                        End If
                        ' Guards against an index running past the last chunk.
                        If EWhereIdx(r) > LP.pNr(r) Then
                            EWhereIdx(r) = 0
                        End If
                        If EWhereDo Then Exit For

                    Next
                Loop
                '------------------------------------------------------------
                '------------------------------------------------------------
            Else
                ' No dimension needs filtering, so the stored query runs once, with only its GROUP
                ' BY tail restored.
                sqlFrom = BlkQuery & TimSQLorderBy
                If ClearNow Or oStm.SessionDTB.oCon.UseTransactionalPager Then
                    If Not RdbMainSQLwrite(oStm, wDDv, se_Time, VrbTotal, e, TimIdx, rdr, ClearNow, sqlFrom, SQLclear, sqlBuffer, nTim, Is_3_For, wLast, nr) Then
                        'skip
                    End If
                Else
                    RdbMainSQLread(oStm, wDDv, se_Time, VrbTotal, e, TimIdx, rdr, sqlFrom, nTim, Is_3_For, wLast, nr)
                End If
            End If
' Reached both on normal completion and through the error handler.
L2:
            'refresh instats in time series wherever it was used
            For nPrd = 1 To nr
                ' Rebuilds the item index of every dimension entry used, since the loop above
                ' switched them to idx mode.
                ENTindex(oStm, e(nPrd))
            Next
            ' The connection is kept open when the caller owns it. Only the pager from this call
            ' is closed.
            If Not Is_3_For Then
                RdbXCONNclose(oStm, ClearNow, rdr, Nothing)
            ElseIf rdr IsNot Nothing Then
                rdr.Close()
                rdr = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves the window wFirst..wLast forward by the whole number of lags in HshH. It then passes
    ''' the window to RdbMain_3for with duplicate appending turned on.
    ''' </summary>
    Public Sub RdbMainSQL_3for(ByVal oStm As oStmType, ByRef SparCur As Integer, ByRef wtyp As Short, ByRef NpgJ As Double,
                    ByRef HshH As Double, ByRef wDDv As Short, ByRef HsLag As Double, ByRef NrPrd As Integer,
                    ByRef NrCycle As Integer, ByVal wFirst As Integer, ByVal wLast As Integer,
                    ByRef wDivi As Short, ByVal HereBlockFunction As Short, ByRef TimePunt As Integer)

        Dim HsLagDiv As Integer, AppendDuplicates As Boolean
        ' For example, HshH = 5 and HsLag = 2 give Int(2.5) = 2, so a window of 0..10 becomes
        ' 2..12.
        HsLagDiv = CInt(Int(HshH / HsLag))
        wFirst += HsLagDiv
        wLast += HsLagDiv
        ' The start is clamped so that the first item read (wFirst + 1) is not below the time
        ' entry's xMin.
        If wFirst + 1 < oStm.oDtb.DDe(oStm.oDtb.DDv(wDDv).time).xMin Then
            wFirst = oStm.oDtb.DDe(oStm.oDtb.DDv(wDDv).time).xMin - 1
        End If
        'RDBMS Duplicates
        AppendDuplicates = True
        RdbMain_3for(AppendDuplicates, wFirst, wLast)
    End Sub
    ''' <summary>
    ''' Returns whether dimension entry wDDe needs a WHERE filter. As a side effect it sets the
    ''' chunk size LP.InBuf, the chunk count LP.pNr(e), and an empty chunk list for slot e. Any
    ''' exception yields False.
    ''' </summary>
    Private Function GetEWhereDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef e As Short, ByRef wDDe As Short,
                                 Optional ByVal eSingle As Short = 0, Optional ByVal IsMDX As Boolean = False) As Boolean

        Try

            ' Without a layout no filter is built, and LP is left untouched.
            If IsNothing(oStm.oLay) Then GetEWhereDo = False : Exit Function

            Dim EWhereDo As Boolean

            ' The single dimension passed as eSingle is always filtered.
            If e = eSingle Then
                EWhereDo = True
                '------------------------------------------------------------------------------
                'Allow for blank entry
            ElseIf eSingle > 0 Then
                EWhereDo = False
                ' Otherwise a filter is needed only when the entry's Instat is below its ItemNr.
                EWhereDo = oStm.SessionDTB.oEnt(wDDe).Instat < oStm.oDtb.DDe(wDDe).ItemNr
            ElseIf IsMDX Then
                EWhereDo = False
                EWhereDo = oStm.SessionDTB.oEnt(wDDe).Instat < oStm.oDtb.DDe(wDDe).ItemNr
                ' MDX callers also require Instat to be no more than 100000.
                EWhereDo = EWhereDo And oStm.SessionDTB.oEnt(wDDe).Instat <= 100000
            Else
                EWhereDo = False
                EWhereDo = oStm.SessionDTB.oEnt(wDDe).Instat < oStm.oDtb.DDe(wDDe).ItemNr
            End If

            ' Entries numbered 10 or less are forced to filter when the current block has a block
            ' function.
            EWhereDo = EWhereDo OrElse (wDDe <= 10 AndAlso Not IsNothing(oStm.oLay) AndAlso oStm.oLay.BlockNr >= LP.blk AndAlso oStm.oLay.Block(LP.blk).BlockFunction > 0)
            'different buffer for the layout
            GetEWhereDo = EWhereDo

            ' A single-dimension request lists one item per chunk. Otherwise an unset chunk size
            ' defaults to 200.
            If eSingle > 0 Then
                LP.InBuf = 1
            ElseIf LP.InBuf = 0 Then
                LP.InBuf = 200
            End If

            If EWhereDo Then
                If e = eSingle Then
                    LP.pBuf = oStm.SessionDTB.oEnt(wDDe).Instat
                    ' For example, Instat = 450 with InBuf = 200 gives Ceiling(2.25) - 1 = 2, so
                    ' there are three chunks.
                    LP.pNr(e) = CInt(Math.Ceiling(LP.pBuf / LP.InBuf) - 1)
                Else
                    LP.pBuf = oStm.SessionDTB.oEnt(wDDe).Instat
                    LP.pNr(e) = CInt(Math.Ceiling(LP.pBuf / LP.InBuf) - 1)

                End If
            Else
                'avoids over indexing in LP.EWhereLst(r).Lst(LP.pNr(r))
                LP.pNr(e) = 0
            End If
            LP.pBuf = 0

            ' ReDim without Preserve discards any list left from an earlier statement before new
            ' items are appended.
            ReDim LP.EWhereLst(e).Lst(LP.pNr(e))
        Catch ex As Exception
            Err.Clear()
            GetEWhereDo = False
        End Try

    End Function
    ''' <summary>
    ''' Makes sure the database type is known, then scans only for type codes up to 50.
    ''' </summary>
    Public Sub RdbScanDF(ByVal oStm As oStmType, ByVal wDDv As Integer)

        If oStm.SessionDTB.oCon.RDBMStype = RDBMSTypes.Invalid Then GetRDBMStype(oStm, wDDv)
        If oStm.SessionDTB.oCon.RDBMStype <= 50 Then RdbScanDFtbl(oStm, wDDv)
    End Sub

End Class
End Module
