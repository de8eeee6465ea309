' Writes one edited cell value back to the data source behind a data view, either as an MDX UPDATE
' CUBE statement or as a relational INSERT or UPDATE. RdbScanEF resolves the connection's
' RDBMStype and sends types above 50 to RdbScanEFmdx and all other types to RdbScanEFtbl. Both
' workers rebuild statement text from the connection's ODBCquery. They seek each dimension entity
' to the cell's coordinates in vVidx to read its member code, format the new value, log the
' statement through AddQueryMessage and execute it. Failures inside their Try blocks are logged as
' query messages rather than raised, and Finally restores each entity's index through ENTindex.
Imports System.Globalization
Imports BoardDBConnection
Imports COMMON_TYPES_NET
Imports TYPES_Layout
Imports TYPES_DB

Partial Module Lay_Rga2
    Partial Public NotInheritable Class RGT

        ''' <summary>
        ''' GetRDBMStype runs only while the type is still 0, so the first edit resolves it and
        ''' later edits reuse the stored value. For cube types nothing is written unless the view
        ''' has IsRubberCubeWriteEnabled set. IsInplace reaches only the relational path, and
        ''' RubberCubeEdited reaches only the cube path.
        ''' </summary>
        Public Overloads Sub RdbScanEF(ByVal oStm As oStmType, ByRef wDDv As Short, ByRef vVidx() As Integer,
                              ByRef NewVal As Object, ByRef IsInplace As Boolean, ByVal OldVal As Object,
                              ByRef RubberCubeEdited As Boolean)

            If oStm.SessionDTB.oCon.RDBMStype = 0 Then GetRDBMStype(oStm, wDDv)

            If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                If oStm.oDtb.DDv(wDDv).IsRubberCubeWriteEnabled Then
                    RdbScanEFmdx(oStm, wDDv, vVidx, NewVal, OldVal, RubberCubeEdited)
                End If
            Else
                RdbScanEFtbl(oStm, wDDv, vVidx, NewVal, IsInplace)
            End If
        End Sub


#Region "Data Entry on MDX rubber cube source"


        ''' <summary>
        ''' Builds "UPDATE CUBE &lt;cube&gt; SET (&lt;measure&gt;, &lt;member codes&gt;) =
        ''' &lt;value&gt;" from the query's FROM target, the view's BMeasureName and the member code
        ''' of each dimension at vVidx, then executes it on the NCAT connection and sends Commit.
        ''' </summary>
        Private Sub RdbScanEFmdx(ByVal oStm As oStmType, ByRef wDDv As Short, ByRef vVidx() As Integer,
                                     ByRef NewValT As Object, ByVal OldVal As Object, ByRef RubberCubeEdited As Boolean)

            Dim ENTdix(32) As Short
            Dim ENTid(32) As Integer
            Dim EntVal(32) As String
            Dim DimNr As Integer
            Dim sr As Integer, pe As Integer, w As Short
            Dim w1 As String

            ' An existing NCAT connection whose State is truthy is reused. Otherwise RdbXCONNopen
            ' opens one, and a failed open returns without writing anything.
            If Not IsNothing(oStm.SessionDTB.oCon.NCAT) AndAlso oStm.SessionDTB.oCon.NCAT.State Then
            Else
                If Not RdbXCONNopen(oStm, False, wDDv) Then Return
            End If

            NewValT = NewValT.ToString
            ' The flag is set before any validation, so the caller sees it as True even when a
            ' dimension check exits early or the statement fails.
            RubberCubeEdited = True
            ' The comma becomes a dot so that NumericLiteral, which parses with the invariant
            ' culture, accepts the number. Type 7 values skip this because they go through CDate
            ' instead.
            If oStm.oDtb.DDv(wDDv).typ <> 7 AndAlso wbDecChar = Asc(","c) Then
                NewValT = Replace(NewValT, ",", ".")
            End If

            Dim w0 As String = Trim(oStm.SessionDTB.oCon.ODBCquery)

            Try
                pe = 0
                ' InStr returns the position of the space before FROM, so adding 5 lands on the
                ' space after it. For example, "SELECT ... FROM [Sales]" gives Mid = " [Sales]".
                ' When " FROM " is absent, the search falls back to "FROM " at the start of a
                ' line.
                pe = InStr(UCase(w0), " FROM ") + 5
                If pe = 5 Then pe = InStr(UCase(w0), "FROM ") + 4
                w1 = "UPDATE CUBE " & Mid(w0, pe) & vbCrLf
                w1 &= "  SET (" & oStm.oDtb.DDv(wDDv).BMeasureName & ", "
                DimNr = oStm.oDtb.DDv(wDDv).Dims.nrd
                ' Every dimension must map through EntTbl to the entity recorded in Dims.DDe and
                ' must have a non-zero id. Otherwise the sub exits without building a statement,
                ' and Finally still runs because the exit happens inside Try.
                For sr = 1 To DimNr
                    ENTid(sr) = oStm.oDtb.DDv(wDDv).Dims.dmh(sr)
                    ENTdix(sr) = oStm.oDtb.EntTbl(ENTid(sr))
                    If ENTdix(sr) <> oStm.oDtb.DDv(wDDv).Dims.DDe(sr) Then
                        Exit Sub
                    ElseIf ENTid(sr) = 0 Then
                        Exit Sub
                    End If
                Next
                ' Each entity is switched to its idx index and seeked to the cell's coordinate so
                ' that B_CodeGet returns that member's code. The codes are appended unquoted,
                ' separated by commas and line breaks.
                For sr = 1 To DimNr
                    w = ENTdix(sr)
                    oStm.SessionDTB.oEnt(w).Index = ENTindexEnum.idx
                    oStm.oDtb.ENT(w).BIdxSeek(oStm, vVidx(sr))
                    EntVal(sr) = oStm.oDtb.ENT(w).B_CodeGet(oStm)
                    w1 &= EntVal(sr)
                    If sr <> DimNr Then w1 &= ", " & vbCrLf
                Next
                Dim wVal As String = CStr(NewValT)
                ' Numbers become invariant literals such as "12.5". Type 7 values become a quoted
                ' date in K_DATE_FMT.
                If oStm.oDtb.DDv(wDDv).typ <> 7 Then wVal = NumericLiteral(NewValT) Else wVal = "'" & Format(CDate(NewValT), K_DATE_FMT) & "'"
                ' With no old value, or an old value whose Val is 0, there is nothing to weight
                ' by, so equal allocation is requested. Any other old value requests weighted
                ' allocation in proportion to the existing data.
                If IsNothing(OldVal) Then
                    w1 = w1 + ") = " + wVal + vbCrLf + "USE_EQUAL_ALLOCATION"
                ElseIf Val(OldVal) = 0.0# Then
                    w1 = w1 + ") = " + wVal + vbCrLf + "USE_EQUAL_ALLOCATION"
                Else
                    w1 = w1 + ") = " + wVal + vbCrLf + "USE_WEIGHTED_ALLOCATION"
                End If

                ' The readable multi-line text is logged first. Line breaks are then turned into
                ' spaces only in the text that is sent.
                oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, w1)
                w1 = ReplaceNoCase(w1, vbCrLf, " ", False)
                w1 = ReplaceNoCase(w1, vbLf, " ", False)
                w1 = ReplaceNoCase(w1, vbCr, " ", False)
                Dim cmd As New Microsoft.AnalysisServices.AdomdClient.AdomdCommand

                cmd = oStm.SessionDTB.oCon.NCAT.CreateCommand

                cmd.CommandText = w1

                cmd.Connection = oStm.SessionDTB.oCon.NCAT
                ' The update and a separate "Commit" command run in sequence on the same command
                ' and connection.
                cmd.ExecuteNonQuery()
                cmd.CommandText = "Commit"
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' Errors, including a FormatException from NumericLiteral, are logged as query
                ' messages and are not rethrown.
                oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, ex.Message)
            Finally
                ' Restores each dimension entity's index, undoing the idx switch made for seeking.
                For sr = 1 To DimNr
                    ENTindex(oStm, ENTdix(sr))
                Next
            End Try
        End Sub

#End Region


#Region "Data Entry on relational source (relational / olap write back)"

        ''' <summary>
        ''' Turns the view's SELECT into a lookup query on the cell's key, plus a prepared UPDATE
        ''' and a prepared INSERT. It runs the lookup inside the connection's transaction, then
        ''' executes the INSERT when no row matches and the UPDATE otherwise.
        ''' </summary>
        Private Sub RdbScanEFtbl(ByVal oStm As oStmType, ByRef wDDv As Short, ByRef vVidx() As Integer,
                                     ByRef NewValT As Object, ByRef IsInplace As Boolean)

            Dim ENTid(32) As Integer
            Dim ENTdix(32) As Short
            Dim posD(32) As Short, posF(32) As Short
            Dim EntVal(32) As String
            Dim wx1 As String
            Dim SameKey As Boolean
            Dim sr As Integer, sv As Integer, pe As Integer, rf As String, w As Short
            Dim w0 As Byte
            Dim nDims As Short
            Dim w1 As String, w2 As String, w3 As String
            Dim wDF As String, wf As String, wFields As String
            Dim wDv As String
            Dim KeyPrt As String, KeyWhere As String
            Dim rs As TransactionalDataSetPager = Nothing
            Dim rs1 As TransactionalDataSetPager = Nothing

            ' RdbXCONNopen is called with True, which pairs with the RdbXCONNclose(..., True, ...)
            ' in Finally.
            If RdbXCONNopen(oStm, True, wDDv) Then
            Else : Return
            End If
            ' Type 7 values keep their original object so Format can treat them as dates. All
            ' other values become strings with a dot as the decimal separator.
            If oStm.oDtb.DDv(wDDv).typ = 7 Then
            Else
                NewValT = NewValT.ToString
                If wbDecChar = Asc(","c) Then NewValT = Replace(NewValT, ",", ".")
            End If

            Dim cmd As System.Data.Common.DbCommand

            Dim w0sql As String = Trim(oStm.SessionDTB.oCon.ODBCquery)
            Try
                Dim oField As String
                Dim sqlType As Short

                LP.InBuf = oStm.SessionDTB.oCon.ReadProt.sqlBuffer
                oField = oStm.SessionDTB.oCon.ReadProt.sqlFeedMode
                sqlType = oStm.SessionDTB.oCon.RDBMStype
                ' Date mode 0 writes the date entity's description as read. Any other mode
                ' converts the description from an OLE Automation date and formats it with wDF.
                w0 = oStm.SessionDTB.oCon.ReadProt.sqlDateMode 'DateMode
                ' A blank format, or one containing a null character, falls back to "yyyyMMdd".
                If Trim(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat) = String.Empty Or InStr(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat, vbNullChar) <> 0 Then wDF = "yyyyMMdd" Else wDF = Trim(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat)
                ' Any casing of YYYYMMDD is normalised to the .NET custom pattern, where only
                ' lowercase y and d mean year and day.
                If wDF.ToUpper = "YYYYMMDD" Then wDF = "yyyyMMdd"
                wf = String.Empty

                ' remove GROUP BY clause from SQL query (to get the cursor)
                If InStr(UCase(w0sql), "GROUP BY") > 0 Then
                    ' The GROUP BY tail is kept in wf and re-appended to the lookup query only
                    ' after the key conditions have been added.
                    wf = "  " & Trim(Mid(w0sql, InStr(UCase(w0sql), "GROUP BY")))
                    w0sql = Trim(Left(w0sql, InStr(UCase(w0sql), "GROUP BY") - 1))
                End If

                ' to get WHERE clause position (used in case the rest of key is already in SQL query) 
                If InStr(UCase(w0sql), " WHERE ") = 0 And InStr(UCase(w0sql), vbCrLf & "WHERE ") = 0 Then
                    ' rf is the connector that joins the key conditions to the lookup query: WHERE
                    ' if the query has no filter yet, AND if it does.
                    rf = "  WHERE "
                Else : rf = "  AND "
                End If

                ' to get the remaining part of key (multikey) (are they alredy in SQL query ?) (bug 4078)

                w1 = w0sql
                wDv = String.Empty

                ' insert ver 11.4.4
                pe = 0

                ' An existing WHERE clause is moved into wDv and made to end with "AND ", so the
                ' UPDATE keeps the query's filter and the key conditions are appended after it. w1
                ' keeps only the part before WHERE.
                pe = InStr(UCase(w1), vbCrLf & "WHERE ")
                If pe > 0 Then
                    wDv = "  " & Trim(Mid(w1, pe + 2))
                    If Right(wDv, 2) <> vbCrLf Then wDv &= vbCrLf
                    wDv &= "  AND "
                    w1 = RTrim(Left(w1, pe - 1))

                End If

                pe = 0

                ' The same extraction is repeated for a WHERE preceded by a space rather than a
                ' line break.
                pe = InStr(UCase(w1), " WHERE ")
                If pe > 0 Then
                    wDv = "  " & Trim(Mid(w1, pe))
                    If Right(wDv, 2) <> vbCrLf Then wDv &= vbCrLf
                    wDv &= "  AND "
                    w1 = RTrim(Left(w1, pe - 1))
                End If

                pe = 0

                ' The text after FROM becomes the target of both statements. For example, "SELECT
                ' a, b FROM Sales" gives "UPDATE Sales" and "INSERT INTO Sales".
                pe = InStr(UCase(w1), " FROM ") + 5
                If pe = 5 Then pe = InStr(UCase(w1), "FROM ") + 4
                w3 = "UPDATE" & Mid(w1, pe)
                w2 = "INSERT " & "INTO" & Mid(w1, pe)
                w1 = String.Empty
                If wDv = "" Then
                Else
                    ' The filter's "field = value" pairs become extra INSERT columns and values,
                    ' so an inserted row also satisfies the query's filter. Without a filter,
                    ' KeyPrt and KeyWhere stay Nothing and concatenate as empty text.
                    RdbScanEFtblins(wDv, KeyPrt, KeyWhere)
                End If
                nDims = oStm.oDtb.DDv(wDDv).Dims.nrd

                ' The first nDims read fields are the key columns. posD records the element idx
                ' for each column's name, and an unmatched column abandons the write.
                For sr = 1 To nDims
                    For sv = 1 To oStm.oDtb.DDeNr
                        If oStm.oDtb.DDe(sv).nam = oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).name Then
                            posD(sr) = oStm.oDtb.DDe(sv).idx
                            If sv > 10 Then Exit For ' attenzione sintassi non consentita!!
                            Exit For
                        End If
                    Next
                    If posD(sr) = 0 Then Exit Sub
                Next
                ' Orders the key columns by the view's dimension order. posF(sr) is the zero-based
                ' read field that holds dimension sr. A dimension with no matching column, or with
                ' an entity that disagrees with Dims.DDe, abandons the write.
                For sr = 1 To nDims
                    For sv = 1 To nDims
                        If oStm.oDtb.DDv(wDDv).Dims.dmh(sr) = posD(sv) Then
                            ENTid(sr) = oStm.oDtb.DDv(wDDv).Dims.dmh(sr)
                            posF(sr) = sv - 1
                            ENTdix(sr) = oStm.oDtb.EntTbl(ENTid(sr))
                            If ENTdix(sr) <> oStm.oDtb.DDv(wDDv).Dims.DDe(sr) Then
                                Exit Sub
                            ElseIf ENTid(sr) <= 10 Then
                            End If
                        End If
                    Next
                    If ENTid(sr) = 0 Then Exit Sub
                Next

                ' The value column follows the key columns in the read protocol, so field index
                ' nDims is appended as the last column to insert.
                posF(nDims + 1) = nDims

                w3 = w3 & "  SET " & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(nDims).sqlField, False)
                ' Types 5, 6 and 8 are written as quoted text with apostrophes doubled. Type 7 is
                ' written with TO_DATE for RDBMS type 4 and as a quoted K_DATE_FMT string
                ' otherwise. Every other type goes through NumericLiteral.
                Select Case oStm.oDtb.DDv(wDDv).typ
                    Case 5, 6, 8
                        w1 = String.Empty : w1 = Replace(CType(NewValT, String), "'", "''")
                        w3 = w3 & " = '" & w1 & "'"
                    Case 7
                        Select Case oStm.SessionDTB.oCon.RDBMStype
                            Case 4
                                w3 = w3 & " = TO_DATE(" & "'" & Format(NewValT, K_TIME_FMT) & "', 'yyyy-MM-dd hh24:mi:ss')"
                            Case Else
                                w3 = w3 & " = '" & Format(NewValT, K_DATE_FMT) & "'"
                        End Select
                    Case Else
                        w3 = w3 & " = " & NumericLiteral(NewValT)
                End Select
                ' aggiunge nomi campi
                w2 = w2 & "  (" & KeyPrt
                '   e INSERT SQL query
                For sr = 1 To nDims + 1
                    ' INSERT columns are KeyPrt, then the key columns in dimension order, then the
                    ' value column.
                    w2 = w2 & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(posF(sr)).sqlField, False) & ", "
                Next
                ' Audit fields after the value column with MoreOpt above 1 are added as INSERT
                ' columns. For the UPDATE, MoreOpt 2 sets the user name and MoreOpt 4 sets the
                ' current time.
                For sr = nDims + 2 To oStm.SessionDTB.oCon.ReadCampNr
                    If oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).MoreOpt > 1 Then
                        w2 = w2 & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).sqlField, False) & ", "
                        Select Case oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).MoreOpt
                            Case 1 ' User code
                            Case 2 ' User name
                                w3 = w3 & ", " & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).sqlField, False) & " = '" & Replace(Trim(oStm.oUsr.UserName), "'", "''") & "'"
                            Case 4 ' Last modified
                                Select Case oStm.SessionDTB.oCon.RDBMStype
                                    Case 3
                                        w3 = w3 & ", " & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).sqlField, False) & " = '" & Format(Now, K_DATE_FMT) & "'"
                                    Case 4
                                        w3 = w3 & ", " & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).sqlField, False) & " = TO_DATE(" & "'" & Format(Now, K_TIME_FMT) & "', 'yyyy-MM-dd hh24:mi:ss')"
                                    Case Else
                                        w3 = w3 & ", " & ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).sqlField, False) & " = '" & Format(Now, K_TIME_FMT) & "'"
                                End Select
                        End Select
                    End If
                Next
                ' Removes the trailing ", " left by the column loops.
                w2 = Left(w2, Len(w2) - 2) & ")"
                ' Adds the WHERE or AND connector to the lookup query, on a new line if needed.
                If Right(w0sql, 2) = vbCrLf Then
                    w0sql &= rf
                Else : w0sql &= vbCrLf & rf
                End If
                ' wDv already ends with "AND ", so the key conditions simply follow it.
                If wDv = String.Empty Then
                    w3 &= vbCrLf & "  WHERE "
                Else : w3 &= vbCrLf & wDv
                End If
                ' KeyWhere supplies the filter values, each followed by ", ", matching the KeyPrt
                ' columns.
                w2 &= vbCrLf & "  Values(" & KeyWhere
                ' Builds the quoted key literal for each dimension. Entity 7 takes the date path,
                ' and wx1 keeps the last date literal for the loop below. Other codes have their
                ' apostrophes doubled.
                For sr = 1 To nDims
                    w = ENTdix(sr)
                    oStm.SessionDTB.oEnt(w).Index = ENTindexEnum.idx
                    oStm.oDtb.ENT(w).BIdxSeek(oStm, vVidx(sr))
                    If w = 7 Then
                        wx1 = oStm.oDtb.ENT(w).B_DescGet(oStm, False)
                        If w0 = 0 Then
                            EntVal(sr) = "'" & wx1 & "'"
                        Else
                            wx1 = "'" & Format(DateTime.FromOADate(oStm.oDtb.ENT(w).B_DescGet(oStm, False)), wDF) & "'"
                            EntVal(sr) = wx1
                        End If
                    Else
                        EntVal(sr) = "'" & Replace(oStm.oDtb.ENT(w).B_CodeGet(oStm), "'", "''") & "'"
                    End If
                Next
                ' Each condition is appended to both the lookup query and the UPDATE, so both
                ' address the same row that the INSERT would create.
                For sr = 1 To nDims
                    w = ENTdix(sr)
                    oStm.SessionDTB.oEnt(w).Index = ENTindexEnum.idx
                    oStm.oDtb.ENT(w).BIdxSeek(oStm, vVidx(sr))
                    If w = 7 Then
                        w2 &= wx1
                    Else
                        w2 &= EntVal(sr)
                    End If
                    ' In date mode 0, the date entity is compared on its plain field name.
                    ' Otherwise the field's sqlexpB expression is compared with the literal.
                    If w = 7 And w0 = 0 Then
                        wFields = ExpQuadre(oStm, oStm.SessionDTB.oCon.ReadProt.Field(posF(sr)).sqlField, False) & " = " & wx1
                    Else
                        wFields = Trim(oStm.SessionDTB.oCon.ReadProt.Field(posF(sr)).sqlexpB) & " = " & EntVal(sr)
                    End If
                    w0sql &= wFields
                    w3 &= wFields
                    If sr < nDims Then
                        w0sql &= vbCrLf & "  AND "
                        w3 &= vbCrLf & "  AND "
                        w2 &= ", "
                    End If
                Next
                ' The INSERT value follows the same type rules as the SET clause, except that text
                ' has CRLF replaced by "|" as well.
                Select Case oStm.oDtb.DDv(wDDv).typ
                    Case 5, 6, 8
                        w1 = String.Empty
                        w1 = Replace(CType(NewValT, String), vbCrLf, "|")
                        w1 = Replace(w1, "'", "''")
                        w2 = w2 & ", '" & w1 & "'"
                    Case 7
                        Select Case oStm.SessionDTB.oCon.RDBMStype
                            Case 4
                                w2 = w2 & ", TO_DATE(" & "'" & Format(NewValT, K_TIME_FMT) & "', 'yyyy-MM-dd hh24:mi:ss')"
                            Case Else
                                w2 = w2 & ", '" & Format(NewValT, K_DATE_FMT) & "'"
                        End Select
                    Case Else
                        w2 = w2 & ", " & NumericLiteral(NewValT)
                End Select
                ' Audit values: MoreOpt 2 adds the user name, MoreOpt 3 and 4 add the current
                ' time, and MoreOpt 1 adds nothing.
                For sr = nDims + 2 To oStm.SessionDTB.oCon.ReadCampNr
                    Select Case oStm.SessionDTB.oCon.ReadProt.Field(sr - 1).MoreOpt
                        Case 1 ' User code
                        Case 2 ' User name
                            w2 = w2 & ", '" & Replace(Trim(oStm.oUsr.UserName), "'", "''") & "'"
                        Case 3, 4 ' Last modified
                            Select Case oStm.SessionDTB.oCon.RDBMStype
                                Case 3
                                    w2 = w2 & ", '" & Format(Now, K_DATE_FMT) & "'"
                                Case 4
                                    w2 = w2 & ", TO_DATE(" & "'" & Format(Now, K_TIME_FMT) & "', 'yyyy-MM-dd hh24:mi:ss')"
                                Case Else
                                    w2 = w2 & ", '" & Format(Now, K_TIME_FMT) & "'"
                            End Select
                    End Select
                Next
                w2 &= ")"
                ' The GROUP BY tail returns after the key conditions, keeping the clause order
                ' valid.
                w0sql &= wf
                oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, w0sql)
                w0sql = ReplaceNoCase(w0sql, vbCrLf, " ", False)
                w0sql = ReplaceNoCase(w0sql, vbLf, " ", False)
                w0sql = ReplaceNoCase(w0sql, vbCr, " ", False)


                ' The lookup runs on NCON within transaction NTRA, so it sees uncommitted rows
                ' from the same session.
                rs = New TransactionalDataSetPager(oStm.SessionDTB.oCon.NCON, oStm.SessionDTB.oCon.NTRA, w0sql, oStm.SessionDTB.oCon.RDBMStype, oStm.SessionDTB.oCon.conUserName, oStm.SessionDTB.oCon.conPassword)
                rs.ResetCursor()
                ' SameKey is True when MoveNext yields Nothing, meaning no row matches the key, so
                ' the INSERT is chosen.
                SameKey = IsNothing(rs.MoveNext)
                rs.Close()
                ' Only CRLF pairs are flattened in w2 and w3 before execution. The chosen
                ' statement runs in the same transaction as the lookup.
                cmd = oStm.SessionDTB.oCon.NFCT.Command
                If SameKey Then
                    ' insert
                    oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, w2)
                    w2 = ReplaceNoCase(w2, vbCrLf, " ", False)
                    cmd.CommandText = w2
                Else
                    ' update
                    oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, w3)
                    w3 = ReplaceNoCase(w3, vbCrLf, " ", False)


                    cmd.CommandText = w3
                End If
                cmd.Connection = oStm.SessionDTB.oCon.NCON
                cmd.Transaction = oStm.SessionDTB.oCon.NTRA
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' Errors are logged and not rethrown, so the caller gets no failure signal.
                oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, ex.Message)
            Finally
                ' Restores the entity indexes and closes the lookup pagers and the connection
                ' state.
                For sr = 1 To nDims
                    ENTindex(oStm, ENTdix(sr))
                Next
                RdbXCONNclose(oStm, True, rs, rs1)
            End Try

        End Sub

        ''' <summary>
        ''' Produces an invariant-culture numeric literal. Decimal is tried first so digits and
        ''' scale survive, for example "1234.50" stays "1234.50". Values outside the Decimal range
        ''' fall back to Double, for example "1e30" becomes "1E+30".
        ''' </summary>
        Private Shared Function NumericLiteral(ByVal value As Object) As String
            Dim s As String = If(IsNothing(value), String.Empty, value.ToString)
            Dim dec As Decimal
            ' NumberStyles.Float allows a sign, a dot decimal point and an exponent, but no
            ' thousands separators.
            If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, dec) Then
                Return dec.ToString(CultureInfo.InvariantCulture)
            End If
            Dim dbl As Double
            ' NaN and infinity are rejected because they have no SQL or MDX literal form.
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, dbl) _
                AndAlso Not Double.IsNaN(dbl) AndAlso Not Double.IsInfinity(dbl) Then
                Return dbl.ToString("R", CultureInfo.InvariantCulture)
            End If
            ' Nothing, empty text and any unparsable text end here. The callers' Catch blocks log
            ' the resulting message.
            Throw New FormatException("Invalid numeric value: " & s)
        End Function

        ''' <summary>
        ''' Splits a "WHERE a = x AND b = y" clause into InsFld "a, b, " and InsVal "x, y, ". Each
        ''' item ends with ", " because the caller appends more columns and values after them.
        ''' </summary>
        Private Function RdbScanEFtblins( _
                                  ByVal WhereLines As String, ByRef InsFld As String, ByRef InsVal As String) As Boolean
            Const ERR_SOURCE = "RdbScanEFtblins"
            Dim e As String, e1 As String
            Dim w0 As String, w1 As String, w2 As String, w3 As String
            Dim pe As Short

            Try
                InsFld = String.Empty : InsVal = String.Empty
                ' An empty clause, any OR, or a clause without "=" leaves both outputs empty, so
                ' no filter values are inserted.
                If WhereLines = String.Empty Then GoTo exit_function

                ' joint key (multikey) insert currently not supported
                If InStr(UCase(WhereLines), " OR ") > 0 Then GoTo exit_function
                If InStr(UCase(WhereLines), "=") = 0 Then GoTo exit_function

                ' Line breaks become spaces and one terminating CRLF is added, then each AND
                ' becomes a line break. For example, "  WHERE Region = 'N'" + CRLF + "  AND "
                ' becomes "  Region = 'N'  " followed by two CRLFs.
                w0 = Replace(WhereLines, vbCrLf, " ") & vbCrLf
                w0 = ReplaceNoCase(w0, " WHERE ", " ", False)
                w0 = ReplaceNoCase(w0, " AND ", vbCrLf, False)
                e = String.Empty : e1 = String.Empty
                ' Each line is split at its first "=". Lines without "=", such as the empty one
                ' left by a trailing AND, are skipped. The loop ends when no CRLF remains.
                Do While True
                    pe = 0
                    pe = InStr(w0, vbCrLf)
                    If pe = 0 Then Exit Do
                    w1 = Left(w0, pe - 1) : w0 = Mid(w0, pe + 2)
                    pe = 0
                    pe = InStr(w1, "=")
                    If pe > 0 Then
                        e &= Trim(Left(w1, pe - 1)) & ", "
                        e1 &= Trim(Mid(w1, pe + 1)) & ", "
                    End If
                Loop
            Catch ex As Exception
            End Try

            ' Outputs are assigned after the Try, so a swallowed exception still returns the pairs
            ' parsed before it.
            InsFld = e
            InsVal = e1

exit_function:
            Return RdbScanEFtblins
        End Function

#End Region


    End Class
End Module
