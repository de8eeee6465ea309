' Reads relation pointers between two loaded entities of the in-memory model, and runs drill-check
' queries against a relational source or an OLAP catalog. The relation functions find the
' less/more pair in the DDr relation table and map entity ids to table slots through EntTbl. They
' then walk the less entity with MoveFirst/MoveNext, read each item's pointer at the relation's
' offset, and seek that pointer in the more entity. They share cursor state in SessionDTB.oEnt
' (Sidx, NoMatch, Index) and the module-level DtbStr, so index choice and cursor moves must keep
' the order shown. BDB_DrlChk picks a plain SQL path or one of two MDX paths by connection type;
' the cube path cuts the query down to one chunk when the cell count is too large.
Option Compare Text

Imports BoardCommon.COMMON_CONST
Imports BoardCommon.COMMON_DB
Imports System.IO
Imports System.Data.OleDb
Imports BoardSharedStructures
Imports TYPES_SV
Imports BoardUtilities
Imports BoardUtilities.CustomFontSymbolHelper
Imports BoardDBConnection
Imports BoardSharedStructures.SharedStructuresScope
Imports Microsoft.AnalysisServices

Public Module BEng_DB

    ''' <summary>
    ''' Status text for the relation routines: cleared by BDB_RelEnt; set by BDB_RelRet to "OK" on
    ''' success, "KO" after a trapped error and "KK" when an id or the relation is missing.
    ''' </summary>
    Public DtbStr As String

    ''' <summary>
    ''' Upper bound on how many item indexes BDB_RelEnt collects in mode "r"; the scan stops when a
    ''' 30001st match is found, so at most 30000 are kept.
    ''' </summary>
    Public Const H_PTR_BUF As Integer = 30000

    ''' <summary>
    ''' Returns a page of less-entity items as Element keys (slot index, fixed-width code,
    ''' fixed-width description), chosen by wMode. Mode "r" lists only items whose relation pointer
    ''' is 0 or points to a missing more item, each with Nothing as value. Mode "a" lists
    ''' consecutive items paired with their related more item, or with an Element of 0 and empty
    ''' strings when there is none. Row is 1-based; when Row and RowsNeeded are both ≤ 0 the whole
    ''' entity is asked for. An undeclared pair, mode "m" and any other mode reach End Function and
    ''' yield Nothing.
    ''' </summary>
    Public Function BDB_RelEnt(ByVal oStm As oStmType, ByVal lessidx As Integer, ByVal moreidx As Integer, ByVal Row As Integer, ByVal RowsNeeded As Integer, _
                               ByVal wMode As String) As GenericSerializableHashtable(Of Element, Element)
        Dim ItemPoint() As Integer
        Dim inttmp, ptrR, j As Integer
        Dim rn As Short
        Dim cod, cod2 As String
        Dim des, des2 As String
        Dim codVal, desVal, desVal2 As String
        Dim sidx, sidx2 As Integer
        Dim tmp3, tmp4 As String
        Dim k10, k20 As Short
        Dim ci As Integer
        Dim D_RelMoreIdx As Integer

        Dim L_DrlIdx As Integer
        Dim lDrlSidx As Integer
        Dim lds2idx As Integer
        Dim RelMore_Offset As Short
        Dim lconvert As Boolean

        Dim res As New GenericSerializableHashtable(Of Element, Element)

        '------------------------------------------------------------------------------
        'output
        '1) inttmp, des, cod, etc.. (string for file/file display)
        '	C_RelMore (node as matrix)(GLBptrMorePtr)
        '	2) Row (integer) equal Node
        '------------------------------------------------------------------------------

        k10 = oStm.oDtb.EntTbl(lessidx)
        ' EntTbl maps an entity id to its loaded table slot; a slot of 0 skips the padding set-up
        ' below.
        k20 = oStm.oDtb.EntTbl(moreidx)
        '-------------------------------------------------------------------------
        'check enterprise model table
        '-------------------------------------------------------------------------
        rn = 0
        ' Linear search of the relation table for the exact less/more pair; rn stays 0 when none
        ' matches, and then the whole body is skipped.
        For ci = 1 To oStm.oDtb.DDrNr
            If oStm.oDtb.DDr(ci).idxl = lessidx And oStm.oDtb.DDr(ci).idxm = moreidx Then
                rn = ci
                Exit For
            End If
        Next ci
        '-------------------------------------------------------------------------
        'check enterprise model table (rn=0 if ent/ent-mor do not exists in model)
        '-------------------------------------------------------------------------
        If rn <> 0 Then
            ' Position of this relation's pointer within each less item, passed to every
            ' B_RelMoreGet call.
            RelMore_Offset = oStm.oDtb.DDr(rn).offs
            If k10 > 0 Then
                ' Blank strings as wide as the code and description fields; appending one and
                ' cutting with Left$ gives a fixed width, e.g. code "AB" with wco 5 becomes "AB"
                ' plus three spaces, and a longer code is cut to 5 characters.
                cod = Space(oStm.oDtb.DDe(k10).wco)
                des = Space(oStm.oDtb.DDe(k10).wde)
            End If
            If k20 > 0 Then
                cod2 = Space(oStm.oDtb.DDe(k20).wco)
                des2 = Space(oStm.oDtb.DDe(k20).wde)
            End If

            ' Both ≤ 0 means everything: start at row 1 and ask for as many rows as the less
            ' entity holds.
            If Row <= 0 And RowsNeeded <= 0 Then
                Row = 1
                RowsNeeded = oStm.oDtb.DDe(k10).ItemNr
            End If
            DtbStr = String.Empty

            ' Under Option Compare Text the cases match regardless of letter case, so "R" takes
            ' the "r" branch.
            Select Case wMode
                Case "r"
                    ' Clamp so the page ends at the last item, e.g. ItemNr 10, Row 8, RowsNeeded 5
                    ' gives 3 rows (8 to 10); mode "r" tightens this again once the number of
                    ' matches is known.
                    If Row + RowsNeeded > oStm.oDtb.DDe(k10).ItemNr Then
                        RowsNeeded = oStm.oDtb.DDe(k10).ItemNr - Row + 1
                    End If

                    ' ENTindex sets up the less entity for the walk, while the more entity is
                    ' switched to its idx index so BIdxSeek can find items by index.
                    Call ENTindex(oStm, k10)
                    oStm.SessionDTB.oEnt(k20).Index = ENTindexEnum.idx
                    'Move to first row
                    oStm.oDtb.ENT(k10).MoveFirst(oStm)
                    ' Only the item count is read, to skip the scan when the entity is empty.
                    lDrlSidx = oStm.oDtb.ENT(k10).GetItemNr
                    lds2idx = oStm.oDtb.ENT(k20).GetItemNr
                    If lDrlSidx > 0 Then
                        'Warning: This works as a Find of Row with RowsNeeded Rows
                        'so it may fail because due to alphabetical Drl ord it is very equal to Find
                        j = 0
                        ' Scan every less item from the first; Sidx becomes 0 once the cursor
                        ' passes the end. ItemPoint is filled from position 1, and position 0 is
                        ' left empty.
                        Do While ((oStm.SessionDTB.oEnt(k10).Sidx <> 0))
                            ' A zero pointer means the item has no related more item, so its slot
                            ' index is recorded.
                            If oStm.oDtb.ENT(k10).B_RelMoreGet(oStm, RelMore_Offset) = 0 Then
                                lconvert = False
                                j = j + 1
                                If j <= H_PTR_BUF Then
                                    lconvert = True
                                    ReDim Preserve ItemPoint(j)
                                    L_DrlIdx = oStm.oDtb.ENT(k10).B_SidxGet(oStm)
                                    ItemPoint(j) = L_DrlIdx
                                End If
                                If Not lconvert Then Exit Do
                            Else
                                ' A nonzero pointer counts as a match only when the more entity
                                ' has no item with that index (NoMatch after the seek).
                                D_RelMoreIdx = oStm.oDtb.ENT(k10).B_RelMoreGet(oStm, RelMore_Offset)
                                oStm.oDtb.ENT(k20).BIdxSeek(oStm, D_RelMoreIdx)
                                If oStm.SessionDTB.oEnt(k20).NoMatch Then
                                    lconvert = False
                                    j = j + 1
                                    If j <= H_PTR_BUF Then
                                        lconvert = True
                                        ReDim Preserve ItemPoint(j)
                                        L_DrlIdx = oStm.oDtb.ENT(k10).B_SidxGet(oStm)
                                        ItemPoint(j) = L_DrlIdx
                                    End If
                                    If Not lconvert Then Exit Do
                                End If
                            End If
                            oStm.oDtb.ENT(k10).MoveNext(oStm)
                            If oStm.SessionDTB.oEnt(k10).Sidx = 0 Then
                                Exit Do
                            End If
                        Loop
                    End If
                    ' Cap j at the buffer size, then shrink the page to the recorded matches; with
                    ' no matches and Row 1, RowsNeeded becomes 0 and the loop below adds nothing.
                    If j > H_PTR_BUF Then j = H_PTR_BUF
                    If Row + RowsNeeded - 1 > j Then RowsNeeded = j - Row + 1
                    ' The less entity is switched to its idx index so the stored slot indexes can
                    ' be sought directly.
                    oStm.SessionDTB.oEnt(k10).Index = ENTindexEnum.idx
                    For ptrR = Row To Row + RowsNeeded - 1
                        oStm.oDtb.ENT(k10).BIdxSeek(oStm, ItemPoint(ptrR))
                        sidx = oStm.SessionDTB.oEnt(k10).Sidx
                        codVal = Left$(oStm.oDtb.ENT(k10).B_CodeGet(oStm) & cod, oStm.oDtb.DDe(k10).wco)
                        ' For table slot 7 the description holds an OLE Automation date number,
                        ' shown as a short date in the current culture before padding.
                        If (k10 = 7) Then ' Data Element Case
                            tmp3 = oStm.oDtb.ENT(k10).B_DescGet(oStm, False)
                            tmp3 = Format(DateTime.FromOADate(CDbl(tmp3)), "Short Date")
                            desVal = Left$(tmp3 & des, oStm.oDtb.DDe(k10).wde)
                        Else
                            desVal = Left$(oStm.oDtb.ENT(k10).B_DescGet(oStm, False) & des, oStm.oDtb.DDe(k10).wde)
                        End If
                        Dim drClearCheck As New Element(sidx, codVal, desVal)
                        ' Each Element key carries no value in this mode.
                        res.Add(drClearCheck, Nothing)
                    Next ptrR
                    '---------------------------------------------------------------------
                    'return the table of items CODDES and the current NODE of Matched Item
                    '---------------------------------------------------------------------
                    Return res
                ' Lists consecutive less items in ENTindex order from Row, each paired with its
                ' related more item.
                Case "a"
                    'overwrite by Row, RowsNeeded
                    If Row + RowsNeeded > oStm.oDtb.DDe(k10).ItemNr Then
                        RowsNeeded = oStm.oDtb.DDe(k10).ItemNr - Row + 1
                    End If

                    Call ENTindex(oStm, k10)
                    oStm.SessionDTB.oEnt(k20).Index = ENTindexEnum.idx

                    ' The cursor is placed by stepping MoveNext Row-1 times from the first item,
                    ' so Row 4 takes three steps.
                    If Row = 1 Then
                        oStm.oDtb.ENT(k10).MoveFirst(oStm)
                    Else
                        'Move to Row
                        oStm.oDtb.ENT(k10).MoveFirst(oStm)

                        For ptrR = 1 To Row - 1
                            oStm.oDtb.ENT(k10).MoveNext(oStm)
                        Next ptrR
                        'end Move to Row
                    End If

                    For ptrR = Row To Row + RowsNeeded - 1
                        sidx = oStm.SessionDTB.oEnt(k10).Sidx
                        codVal = Left$(oStm.oDtb.ENT(k10).B_CodeGet(oStm) & cod, oStm.oDtb.DDe(k10).wco)
                        If (k10 = 7) Then ' Data Element Case
                            tmp3 = oStm.oDtb.ENT(k10).B_DescGet(oStm, False)
                            tmp3 = Format(DateTime.FromOADate(CDbl(tmp3)), "Short Date")
                            desVal = Left$(tmp3 & des, oStm.oDtb.DDe(k10).wde)
                        Else
                            desVal = Left$(oStm.oDtb.ENT(k10).B_DescGet(oStm, False) & des, oStm.oDtb.DDe(k10).wde)
                        End If
                        ' Pointer to the related more item; the second Element keeps index 0 and
                        ' empty strings when the pointer is 0 or the seek finds nothing.
                        inttmp = oStm.oDtb.ENT(k10).B_RelMoreGet(oStm, RelMore_Offset)
                        sidx2 = 0 : tmp4 = String.Empty : desVal2 = String.Empty
                        If inttmp > 0 Then
                            'read only the single row from the single table when k20 it may not be k10 + 1
                            oStm.oDtb.ENT(k20).BIdxSeek(oStm, inttmp)
                            If Not oStm.SessionDTB.oEnt(k20).NoMatch Then
                                sidx2 = oStm.SessionDTB.oEnt(k20).Sidx
                                tmp4 = Left$(oStm.oDtb.ENT(k20).B_CodeGet(oStm) & cod2, oStm.oDtb.DDe(k20).wco)
                                If (k20 = 7) Then ' Data Element Case
                                    tmp3 = oStm.oDtb.ENT(k20).B_DescGet(oStm, False)
                                    tmp3 = Format(DateTime.FromOADate(CDbl(tmp3)), "Short Date")
                                    desVal2 = Left$(tmp3 & des2, oStm.oDtb.DDe(k20).wde)
                                Else
                                    desVal2 = Left$(oStm.oDtb.ENT(k20).B_DescGet(oStm, False) & des2, oStm.oDtb.DDe(k20).wde)
                                End If
                            End If
                        End If
                        Dim drClearCheck As New Element(sidx, codVal, desVal)
                        Dim drClearCheck2 As New Element(sidx2, tmp4, desVal2)
                        res.Add(drClearCheck, drClearCheck2)
                        oStm.oDtb.ENT(k10).MoveNext(oStm)
                        ' Stops early if the entity ends before the page does.
                        If (oStm.SessionDTB.oEnt(k10).Sidx = 0) Then Exit For
                    Next ptrR
                    '---------------------------------------------------------------------
                    'return the table of items CODDES and the current NODE of Matched Item
                    '---------------------------------------------------------------------
                    Return res
                ' Clamping, positioning and stepping mirror mode "a" but run on the more entity,
                ' using its own item count and widths.
                Case "m"
                    If Row + RowsNeeded > oStm.oDtb.DDe(k20).ItemNr Then
                        RowsNeeded = oStm.oDtb.DDe(k20).ItemNr - Row + 1
                    End If

                    Call ENTindex(oStm, k20)
                    oStm.oDtb.ENT(k20).MoveFirst(oStm)
                    If Row = 1 Then
                        oStm.oDtb.ENT(k20).MoveFirst(oStm)
                    Else
                        'Move to Row
                        oStm.oDtb.ENT(k20).MoveFirst(oStm)

                        For ptrR = 1 To Row - 1
                            oStm.oDtb.ENT(k20).MoveNext(oStm)
                        Next ptrR
                    End If
                    For ptrR = Row To Row + RowsNeeded - 1
                        sidx = oStm.SessionDTB.oEnt(k20).Sidx
                        codVal = Left$(oStm.oDtb.ENT(k20).B_CodeGet(oStm) & cod2, oStm.oDtb.DDe(k20).wco)
                        If (k20 = 7) Then ' Data Element Case
                            tmp3 = oStm.oDtb.ENT(k20).B_DescGet(oStm, False)
                            tmp3 = Format(DateTime.FromOADate(CDbl(tmp3)), "Short Date")
                            desVal = Left$(tmp3 & des, oStm.oDtb.DDe(k20).wde)
                        Else
                            desVal = Left$(oStm.oDtb.ENT(k20).B_DescGet(oStm, False) & des2, oStm.oDtb.DDe(k20).wde)
                        End If
                        oStm.oDtb.ENT(k20).MoveNext(oStm)
                        If (oStm.SessionDTB.oEnt(k20).Sidx = 0) Then Exit For
                    Next ptrR
            End Select
        End If
    End Function

    ''' <summary>
    ''' Builds an array indexed by each less item's slot index, holding the index of its related
    ''' more item, or 0 when the pointer is 0 or the more entity lacks that index. Mode "n"
    ''' pre-fills -1, so slots with no less item stay -1; mode "a" leaves them 0. E.g. item 5
    ''' pointing at existing item 12 gives ItemPtr(5)=12, and if item 12 is missing ItemPtr(5)=0.
    ''' Any other mode returns Nothing with DtbStr "OK".
    ''' </summary>
    Public Function BDB_RelRet(ByVal oStm As oStmType, ByVal lessidx As Integer, ByVal moreidx As Integer, ByVal wMode As String) As Integer()
        ' Any runtime error jumps to Err_, which sets DtbStr to "KO"; the caller then gets
        ' Nothing, since the result is assigned only after the walk.
        On Error GoTo Err_
        Dim rn As Short
        Dim ItemPtr As Integer()
        Dim ci As Integer
        Dim ptr As Integer
        Dim k10, k20 As Short
        Dim offset As Short
        Dim mdx As Integer
        Dim nr As Integer
        Dim L_RelMoreIdx As Integer


        '---------------------------------------------------------------------
        'Check ENT-MOR is registered in Model
        '---------------------------------------------------------------------
        rn = 0
        For ci = 1 To oStm.oDtb.DDrNr
            If oStm.oDtb.DDr(ci).idxl = lessidx And oStm.oDtb.DDr(ci).idxm = moreidx Then
                rn = ci
                Exit For
            End If
        Next ci


        '-------------------------------------------------------------
        'if RelMore Id = 0 | moreidx = 0 | RelMore not declared
        '-------------------------------------------------------------
        If lessidx = 0 Or moreidx = 0 Or rn = 0 Then
            ' This early exit leaves ItemPtr as Nothing and skips the index calls at TheEnd.
            DtbStr = "KK"
            BDB_RelRet = ItemPtr
            Exit Function
        End If
        '----------------------------------------------------------
        'in any case lessidx entity is browsed
        'almost reading through pointer
        '----------------------------------------------------------
        k10 = oStm.oDtb.EntTbl(lessidx)
        k20 = oStm.oDtb.EntTbl(moreidx)
        offset = oStm.oDtb.DDr(rn).offs

        Select Case wMode
            Case "a", "n"

                Call ENTindex(oStm, k10)
                oStm.SessionDTB.oEnt(k20).Index = ENTindexEnum.idx
                ' IdxMax sizes the array so every slot index from 0 to IdxMax is a valid position.
                mdx = oStm.oDtb.ENT(k10).IdxMax
                ReDim ItemPtr(mdx)
                If wMode = "n" Then
                    For ptr = 0 To mdx
                        ItemPtr(ptr) = -1
                    Next ptr
                End If
                '-----------------------------
                'Move first
                '-----------------------------
                oStm.oDtb.ENT(k10).MoveFirst(oStm)
                Do While ((oStm.SessionDTB.oEnt(k10).Sidx <> 0))
                    '-----------------------------------------------
                    'update pointer and read
                    '-----------------------------------------------
                    nr = 0
                    L_RelMoreIdx = 0
                    L_RelMoreIdx = oStm.oDtb.ENT(k10).B_RelMoreGet(oStm, offset)
                    ' A nonzero pointer is kept only if the more entity holds that index; a
                    ' dangling pointer is stored as 0.
                    If L_RelMoreIdx <> 0 Then
                        oStm.oDtb.ENT(k20).BIdxSeek(oStm, L_RelMoreIdx)
                        If oStm.SessionDTB.oEnt(k20).NoMatch Then L_RelMoreIdx = 0
                    End If

                    ' Stored by the less item's own slot index, not by its position in the walk.
                    ItemPtr(oStm.oDtb.ENT(k10).B_SidxGet(oStm)) = L_RelMoreIdx
                    oStm.oDtb.ENT(k10).MoveNext(oStm)
                Loop
        End Select

        BDB_RelRet = ItemPtr
        DtbStr = "OK"
        GoTo TheEnd
' Errors are cleared and reported only through DtbStr; they are not rethrown to the caller.
Err_:
        On Error Resume Next
        Err.Clear()
        DtbStr = "KO"
TheEnd:
        ' Runs after both success and a trapped error: errors are ignored here and ENTindex is
        ' called for each entity slot from 11 through DDeNr.
        On Error Resume Next
        For ci = 11 To oStm.oDtb.DDeNr
            Call ENTindex(oStm, ci)
        Next ci
    End Function

    ''' <summary>
    ''' For one item of an entity, collects every related more entity whose table is loaded and
    ''' whose pointer at the relation's offset is nonzero and names an existing item. Results are
    ''' keyed by the more entity's id, not its table slot, with the pointer as value. An unloaded
    ''' entity or a missing item gives an empty table.
    ''' </summary>
    Public Function BDB_RelMoreRet(ByVal oStm As oStmType, ByVal EntityIdx As Integer, ByVal ElementIdx As Integer) As GenericSerializableHashtable(Of Integer, Integer)
        Dim ci As Integer
        Dim k3 As Integer
        Dim ptr As Integer
        Dim k10 As Short
        Dim ii As Short
        Dim offset As Short
        Dim res As New GenericSerializableHashtable(Of Integer, Integer)
        '------------------------------------------------------
        k10 = oStm.oDtb.EntTbl(EntityIdx)
        If k10 = 0 Then
            Return res
        End If
        ' The idx index lets BIdxSeek place the cursor on ElementIdx; each B_RelMoreGet below
        ' reads from that item.
        oStm.SessionDTB.oEnt(k10).Index = ENTindexEnum.idx
        oStm.oDtb.ENT(k10).BIdxSeek(oStm, ElementIdx)
        If oStm.SessionDTB.oEnt(k10).NoMatch Then
            Return res
        End If
        For ci = 1 To oStm.oDtb.DDrNr
            ' Only relations in which this entity is the less side are considered.
            If (oStm.oDtb.DDr(ci).idxl = EntityIdx) Then
                k3 = oStm.oDtb.DDr(ci).idxm
                If oStm.oDtb.EntTbl(k3) > 0 Then
                    offset = oStm.oDtb.DDr(ci).offs
                    ptr = oStm.oDtb.ENT(k10).B_RelMoreGet(oStm, offset)
                    '----------------------------------------------
                    If ptr <> 0 Then
                        ' ExistsThisItem confirms the pointed item is present in the more entity,
                        ' so dangling pointers are left out.
                        If ExistsThisItem(oStm, k3, ptr) Then
                            res.Add(k3, ptr)
                        End If
                        '----------------------------------------------
                    End If

                End If
            End If
        Next ci
        BDB_RelMoreRet = res
        ' ENTindex is called on the entity's slot after the reads; the early returns above skip
        ' this call.
        BEng_DD.ENTindex(oStm, k10)
    End Function

    ''' <summary>
    ''' Runs a drill-check query and returns its rows as a DataTable. With an existing session on a
    ''' connection type above 50 the query goes to an MDX path. Otherwise it is logged, sent over
    ''' the named relational connection and read through FactoryRDBMS. Connection failures raise
    ''' RDBMSConnectionError, and query failures are wrapped as RDBMSQueryException.
    ''' </summary>
    Public Function BDB_DrlChk(ByVal oStm As oStmType, ByVal Protocol As DReadProtocol, Optional KeepTop200 As Boolean = False) As DataTable
        ' A missing session is created and the relational path follows, since the MDX check sits
        ' in the ElseIf.
        If IsNothing(oStm.SessionDTB) Then
            oStm.SessionDTB = New clsSessionDTB()
        ElseIf oStm.SessionDTB.oCon.RDBMStype > 50 Then
            ' InStr gives the 1-based position of "measure", or 0 when absent; only a match after
            ' position 30 takes the cube path, so "measure" at position 12 goes to the flat path.
            If InStr(Protocol.sqlSelect.ToLower, "measure", CompareMethod.Text) > 30 Then
                Return BDB_DrlChkMDXcube(oStm, Protocol, KeepTop200)
            Else
                Return BDB_DrlChkMDXflat(oStm, Protocol, KeepTop200)
            End If
        End If

        Dim conn As String, sqlSel_tmp As String
        Dim errStr As String = String.Empty

        conn = Protocol.conName
        sqlSel_tmp = Protocol.sqlSelect
        oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, sqlSel_tmp)
        oStm.dummy = 0

        ' The connection error is thrown outside the Try, so it reaches the caller with its own
        ' code rather than being wrapped.
        If Not RdbCONNECT_NCON(oStm, Protocol.conName, String.Empty, errStr, False) Then
            If errStr = String.Empty Then errStr = "Connection Failed"

            Dim ex As New BoardServerException(errStr, BoardErrorCodes.RDBMSConnectionError)
            Throw ex
        Else
            Try
                Dim retDT As New DataTable

                If KeepTop200 Then
                    ' Mid from character 8 drops the first seven characters, the length of "select
                    ' ", and puts the prefix back, e.g. "SELECT a FROM t" becomes "select a FROM
                    ' t"; then at most 200 rows are fetched.
                    retDT = FactoryRDBMS.GetFirstNRows(oStm.SessionDTB.oCon.NFCT, oStm.SessionDTB.oCon.NCON, "select " & Mid(sqlSel_tmp, 8), oStm.SessionDTB.oCon.RDBMStype, 200)
                Else
                    ' Integer.MaxValue lets every row through.
                    retDT = FactoryRDBMS.GetFirstNRows(oStm.SessionDTB.oCon.NFCT, oStm.SessionDTB.oCon.NCON, sqlSel_tmp, oStm.SessionDTB.oCon.RDBMStype, Integer.MaxValue)
                End If
                Return retDT
            Catch ex As Exception
                Throw New BoardServerException(ex.Message, BoardErrorCodes.RDBMSQueryException)
            End Try
        End If
    End Function

    ' tips from: http://blogs.msdn.com/b/bi/archive/2007/03/28/leveraging-mdx-unary-operators-a-practical-example.aspx
    Public Function BDB_DrlChkMDXcube(ByVal oStm As oStmType, ByVal Protocol As DReadProtocol, Optional KeepTop200 As Boolean = False) As DataTable
        ' Runs an MDX query on an OLAP catalog and fills a DataTable with one string column per
        ' protocol field; the headers show the field type, title, total cell count and chunk
        ' count. Entity fields are matched to model entities to get their member sets and item
        ' counts. When the product of counts exceeds SKE_Main.MAX_CHUNK_SIZE, one entity's
        ' .Members set is replaced by its first member so the query returns a single chunk.
        ' RGT.DrlChkMDXcube turns the cell set into rows.
        Try
            Dim conn As String, sqlSel_tmp As String
            Dim Ij As Integer, tipo As String, tit As String
            Dim IDEnt As Short


            conn = Protocol.conName
            sqlSel_tmp = Protocol.sqlSelect

            oStm.dummy = 0

            Dim errStr As String = String.Empty
            If Not RdbCONNECT_NCON(oStm, Protocol.conName, String.Empty, errStr, False) Then
                If errStr = String.Empty Then errStr = "Connection Failed"

                Dim ex As New BoardServerException(errStr, BoardErrorCodes.RDBMSConnectionError)
                Throw ex
            End If

            ' Sized Field.Count+1 and filled 1-based: field Ij uses slot Ij+1, and slot 0 stays
            ' empty.
            Dim IDEnt_arr() As Short = New Short(Protocol.Field.Count) {}
            Dim Members_arr() As String = New String(Protocol.Field.Count) {}
            Dim DrlIdx_arr() As Integer = New Integer(Protocol.Field.Count) {}
            Dim CtrIdx_arr() As Integer = New Integer(Protocol.Field.Count) {}
            Dim Ij_Max As Short = 0, Ij_ChunkSize As Integer = 1

            Dim dataTable As New DataTable(Protocol.TITLE)

            For Ij = 0 To Protocol.Field.Count - 1
                tipo = Trim(Protocol.Field(Ij).tipo)
                ' A blank type counts as a measure; Option Compare Text makes the type tests
                ' case-insensitive.
                If tipo = String.Empty Then tipo = "Cube"
                If tipo = "Code" Or tipo = "Desc" Then ' => Entity
                    tit = Z_Common.GetEntityTitleFromName(oStm, Trim(Protocol.Field(Ij).name))

                    For IDEnt = 1 To oStm.oDtb.DDeNr
                        ' Entity names are compared trimmed and upper-cased; the first match
                        ' supplies the entity slot, the field's member expression and the item
                        ' count.
                        If Trim(UCase(oStm.oDtb.DDe(IDEnt).nam)) = Trim(UCase(Protocol.Field(Ij).name)) Then
                            IDEnt_arr(Ij + 1) = IDEnt
                            Members_arr(Ij + 1) = Protocol.Field(Ij).sqlexpB
                            DrlIdx_arr(Ij + 1) = oStm.oDtb.DDe(IDEnt).ItemNr
                            ' Ij_Max ends as the slot of the last matched entity field and bounds
                            ' the loops below.
                            Ij_Max = Ij + 1
                            Exit For
                        End If
                    Next

                ElseIf tipo = "Cube" Then    ' => Measure

                    'get name (matching name with descriptor)
                    tit = Z_Common.GetCubeTitleFromName(oStm.oDtb, Trim(Protocol.Field(Ij).name))

                End If
                dataTable.Columns.Add("Col" & (Ij + 1).ToString & ":  [" & tipo & "]" & vbCrLf & tit, GetType(String))

            Next Ij
            ' checks the chunks number and updates @select to hold just one chunk
            Dim Choosen_One As Short = 0
            Dim Chunks_visible As Integer = 1
            For Ij = 1 To Ij_Max
                ' Ij_ChunkSize becomes the product of the item counts, the full cell count, e.g.
                ' 10 × 2000 × 50 = 1,000,000.
                Ij_ChunkSize = Ij_ChunkSize * DrlIdx_arr(Ij)
            Next

            If Ij_ChunkSize > SKE_Main.MAX_CHUNK_SIZE Then

                For Ij = 1 To Ij_Max
                    ' CtrIdx_arr(Ij) is the product of every other entity's count: the cells per
                    ' chunk if entity Ij were split into single members. Counts 10, 2000 and 50
                    ' give 100000, 500 and 20000.
                    CtrIdx_arr(Ij) = 1
                    For IDEnt = 1 To Ij_Max
                        If Not IDEnt = Ij Then CtrIdx_arr(Ij) *= DrlIdx_arr(IDEnt)
                    Next
                Next Ij

                ' First choice: if some entity alone exceeds the limit, choose among the others
                ' the one with the largest complement product; only the first such oversize entity
                ' is examined.
                For Ij = 1 To Ij_Max
                    If DrlIdx_arr(Ij) > SKE_Main.MAX_CHUNK_SIZE Then
                        For IDEnt = 1 To Ij_Max
                            If Not IDEnt = Ij Then
                                If Choosen_One = 0 OrElse CtrIdx_arr(IDEnt) > CtrIdx_arr(Choosen_One) Then Choosen_One = IDEnt
                            End If
                        Next
                        Exit For
                    End If
                Next

                ' Second choice: the largest complement product not above the limit. With a limit
                ' of 50000 and the products above, slot 3 (20000) wins over slot 2 (500), giving
                ' 50 chunks of 20000 cells.
                If Choosen_One = 0 Then
                    For Ij = 1 To Ij_Max
                        If CtrIdx_arr(Ij) <= SKE_Main.MAX_CHUNK_SIZE Then
                            If Choosen_One = 0 OrElse CtrIdx_arr(Ij) > CtrIdx_arr(Choosen_One) Then Choosen_One = Ij
                        End If
                    Next
                End If

                ' When no complement product fits, the slot with the smallest one is used.
                If Choosen_One = 0 Then
                    For Ij = 1 To Ij_Max
                        If Choosen_One = 0 OrElse CtrIdx_arr(Ij) < CtrIdx_arr(Choosen_One) Then Choosen_One = Ij
                    Next
                End If

                ' The chosen entity's item count is the number of chunks shown in the header.
                Chunks_visible = DrlIdx_arr(Choosen_One)
                'Inject (choosen one)
                Dim memberSet As String = Members_arr(Choosen_One) & ".Members"
                Dim idx As Short = IDEnt_arr(Choosen_One)
                ' The query text, the chosen entity's ".Members" set and a set holding only that
                ' entity's first code are passed to ReplaceNoCase. The result becomes the query.
                sqlSel_tmp = COMMON_GEN.ReplaceNoCase(sqlSel_tmp, memberSet, "{" & oStm.oDtb.ENT(idx).XCDR.lstCOD_Get(1) & "}", False)

            End If

            ' More than one million cells are shown in millions with one decimal, e.g. 2,500,000
            ' as 2.5.
            If Not Ij_ChunkSize <= 1000000 Then
                ' total row count displayed in KPI's header
                dataTable.Columns(0).ColumnName &= vbCrLf & vbCrLf & "Cells [ML]=" &
                           Format(Ij_ChunkSize / 1000000, "0.0") & vbCrLf
            Else
                ' total row count displayed in KPI's header
                dataTable.Columns(0).ColumnName &= vbCrLf & vbCrLf & "Cells = " &
                           Ij_ChunkSize.ToString & vbCrLf
            End If
            ' row count per chunk to be displayed in KPI's header
            dataTable.Columns(1).ColumnName &= vbCrLf & vbCrLf & "Chunks = " &
                       Chunks_visible.ToString & vbCrLf
            ' Every other header gets three line breaks, as many as the first two received, so all
            ' headers span the same number of lines.
            For Ij = 2 To dataTable.Columns.Count - 1
                dataTable.Columns(Ij).ColumnName &= vbCrLf & vbCrLf & vbCrLf

            Next Ij

            '----------------------------------------------------
            ' reset CHR(10) and CHR(13) to blanks (Single-Line SQL Text)
            ' Due to some errors in some SQL Connections, we need to reset the chr(10) to " " blank
            '----------------------------------------------------
            sqlSel_tmp = Replace(sqlSel_tmp, vbCrLf, " ", 1, -1, CompareMethod.Text)
            ' The CRLF pair is replaced first, so it becomes one space rather than two; lone CR
            ' and LF follow.
            sqlSel_tmp = Replace(sqlSel_tmp, vbCr, " ", 1, -1, CompareMethod.Text)
            sqlSel_tmp = Replace(sqlSel_tmp, vbLf, " ", 1, -1, CompareMethod.Text)

            'Execute MDX
            Dim cmdTxt As New AdomdClient.AdomdCommand
            ' The command is created on, and bound to, the session's ADOMD catalog connection.
            cmdTxt = oStm.SessionDTB.oCon.NCAT.CreateCommand

            cmdTxt.CommandText = sqlSel_tmp
            cmdTxt.Connection = oStm.SessionDTB.oCon.NCAT

            ' ExecuteCellSet returns the multidimensional result that the grid code turns into
            ' table rows.
            Dim cellSet As AdomdClient.CellSet = cmdTxt.ExecuteCellSet

            ' fills grid
            Call (New Lay_Rga2.RGT(oStm, CType(Z_Users.Clone(oStm.oLay.LayProps), TYPES_Layout.LayPropsType), New Lay_Rga3.NEBtype(), 0, False, False, False, 0, Nothing, Nothing) With {.SQLclear = False}).DrlChkMDXcube(
                oStm, dataTable, cellSet, Protocol.Field.Count)
            Return dataTable
        Catch ex As Exception
            ' Errors already raised as BoardServerException, such as a failed connection, keep
            ' their code; any other error is wrapped as RDBMSQueryException.
            If TypeOf ex Is BoardServerException Then
                Throw ex
            Else
                Throw New BoardServerException(ex.Message, BoardErrorCodes.RDBMSQueryException)
            End If
        End Try
    End Function

End Module
