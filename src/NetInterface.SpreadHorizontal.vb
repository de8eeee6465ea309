' Turns a prepared layout (oStm.oLay) into the arrays a spreadsheet-style front end consumes.
' These are per-row and per-column attribute arrays copied from the layout's SpreadRatLng,
' ValuesROW and ValuesCOL tables, a pivot-table fill-down of entity labels, and the full
' two-dimensional Object grid of headers, row labels and values. SpreadGetHorizontal is the
' central routine. It needs SetTotPos to fill ColPos before anything is written, and it records
' entry locks and suggested values in CellsInfos while writing value cells. SpreadAddForPivotTable
' expects an SS grid whose rows line up one-to-one with the Rat array passed in. Several loops
' start at spread index 2, so the lower slots of the returned arrays stay Nothing.
#If Not MONOLITHIC_GENERATED Then
Imports BoardSharedStructures
Imports BoardUtilities
#End If

#If Not MONOLITHIC_GENERATED Then
Partial Friend Module NetInterface


#End If
    ''' <summary>
    ''' Upper bound on the DDe index of the last across entity; at or below it, blocks with
    ''' BlockFunction 1 or 2 or the pyear flag get headings without element descriptions (see
    ''' acrtot).
    ''' </summary>
    Private Const K_MAX_STATUS_LIST As Integer = 10

#Region "Spread"

#Region " SpreadAttrRowGetVert "


    ''' <summary>
    ''' Builds the row-attribute array for a vertical spread by copying each spread row's
    ''' SpreadRatLng fields and its ValuesROW entry into a SpreadRowAttribute. When a block has an
    ''' across DDe, an extra L-type row is inserted ahead of the data rows, labelled "DetailBy", a
    ''' line break and that DDe's name.
    ''' </summary>
    Public Function SpreadAttColGetVert(ByVal oStm As COMMON_TYPES_NET.oStmType) As SpreadRowAttribute()

        Dim SL As TYPES_Layout.LayoutType = oStm.oLay
        Dim Rat() As SpreadRowAttribute = Nothing
        Dim iRow As Integer
        Dim AcrDdeRow As New SpreadRowAttribute
        Dim iRat As Integer

        Dim UbRat As Integer = 0
        If Not IsNothing(Rat) Then UbRat = Rat.GetUpperBound(0)

        ' Scans every block; any block with an across DDe reserves one extra row. The same
        ' AcrDdeRow instance is rewritten on each match, so the last such block supplies the
        ' description.
        Dim AcrDdeNR As Integer = 0
        For iRow = 1 To SL.BlockNr
            If SL.Block(iRow).AcrDDe > 0 Then
                AcrDdeNR = 1
                AcrDdeRow.ElementDescription = "DetailBy" & vbCrLf & Trim(oStm.oDtb.DDe(SL.Block(iRow).AcrDDe).est)
                AcrDdeRow.LTVGtype = LTVGenum.L
            End If
        Next iRow

        ' With one extra row, Rat(2) becomes the DetailBy row and spread rows 2..SpreadRN move
        ' down to 3..SpreadRN+1. For example, SpreadRN = 5 gives Rat(0..6), with Rat(0) and Rat(1)
        ' left Nothing.
        ReDim Preserve Rat(SL.SpreadRN + AcrDdeNR + UbRat)
        If AcrDdeNR = 1 Then Rat(2 + UbRat) = AcrDdeRow

        For iRow = 2 To SL.SpreadRN
            ' iRat is the ValuesROW entry feeding this spread row; reference, status and spread
            ' row come from it, and the other fields come straight from the SpreadRatLng columns.
            iRat = SL.SpreadRatLng(oSpreadlng.ValueRowRef, iRow)
            Rat(iRow + AcrDdeNR + UbRat) = New SpreadRowAttribute
            With Rat(iRow + AcrDdeNR + UbRat)
                .EntityIdx = oStm.oDtb.DDe(SL.SpreadRatLng(oSpreadlng.AcrossDDeidx, iRow)).idx
                .RowReference = SL.ValuesROW(iRat).rife
                .RowOk = SL.ValuesROW(iRat).RowOk
                .SpreadRow = SL.ValuesROW(iRat).SSrow
                .RowInValues = SL.SpreadRatLng(oSpreadlng.RowInValues, iRow)
                .RowInValuesROW = SL.SpreadRatLng(oSpreadlng.ValueRowRef, iRow)
                .BreakRowCounter = SL.SpreadRatLng(oSpreadlng.BreakVert, iRow)
                .EntityOrdinalPosition = CShort(SL.SpreadRatLng(oSpreadlng.EpoA, iRow))
                .EntityOrdinalPositionReverse = CShort(SL.SpreadRatLng(oSpreadlng.EpoB, iRow))
                .LTVGtype = CType(SL.SpreadRatLng(oSpreadlng.Type, iRow), LTVGenum)
                .EntityDDe = CShort(SL.SpreadRatLng(oSpreadlng.AcrossDDeidx, iRow))
                .ElementIdx = SL.SpreadRatLng(oSpreadlng.AcrossEidx, iRow)
                .ElementDescription = SL.SpreadRatStr(iRow)
            End With
        Next iRow

        Return (Rat)

    End Function
#End Region

#Region " SpreadAttrRowGet "


    ''' <summary>
    ''' Builds one SpreadRowAttribute per spread row plus the SL.HTop heading rows, indexed
    ''' 1..SpreadRN+HTop with index 0 left Nothing. The ValuesROW lookup is shifted by HTop, while
    ''' SpreadRatLng and SpreadRatStr are read at the unshifted row. For example, with HTop = 2 and
    ''' ValueRowRef = 4 at row 3, ValuesROW(6) supplies reference, status and spread row.
    ''' </summary>
    Public Function SpreadAttRowGet(ByVal oStm As COMMON_TYPES_NET.oStmType) As SpreadRowAttribute()

        Dim SL As TYPES_Layout.LayoutType = oStm.oLay
        Dim Rat() As SpreadRowAttribute
        Dim iRow As Integer
        Dim iRat As Integer
        Dim SR As Integer = SL.HTop

        ReDim Rat(SL.SpreadRN + SR)
        For iRow = 1 To SL.SpreadRN + SR
            iRat = SL.SpreadRatLng(oSpreadlng.ValueRowRef, iRow) + SR
            Rat(iRow) = New SpreadRowAttribute
            With Rat(iRow)
                .EntityIdx = oStm.oDtb.DDe(SL.SpreadRatLng(oSpreadlng.AcrossDDeidx, iRow)).idx
                .RowReference = SL.ValuesROW(iRat).rife
                .RowOk = SL.ValuesROW(iRat).RowOk
                .SpreadRow = SL.ValuesROW(iRat).SSrow
                .RowInValues = SL.SpreadRatLng(oSpreadlng.RowInValues, iRow)
                .RowInValuesROW = SL.SpreadRatLng(oSpreadlng.ValueRowRef, iRow)
                .BreakRowCounter = SL.SpreadRatLng(oSpreadlng.BreakVert, iRow)
                .EntityOrdinalPosition = CShort(SL.SpreadRatLng(oSpreadlng.EpoA, iRow))
                .EntityOrdinalPositionReverse = CShort(SL.SpreadRatLng(oSpreadlng.EpoB, iRow))
                .LTVGtype = CType(SL.SpreadRatLng(oSpreadlng.Type, iRow), LTVGenum)
                .EntityDDe = CShort(SL.SpreadRatLng(oSpreadlng.AcrossDDeidx, iRow))
                .ElementIdx = SL.SpreadRatLng(oSpreadlng.AcrossEidx, iRow)
                .ElementDescription = SL.SpreadRatStr(iRow)
            End With
        Next iRow

        Return (Rat)
    End Function

#End Region

    ''' <summary>
    ''' Builds column attributes for a vertical spread. It appends to ret when ret already holds
    ''' entries and returns the same array ret now refers to. When the layout has a down-by-row DDe,
    ''' one L-type column for that DDe is inserted just before the spread columns.
    ''' </summary>
    Public Function SpreadAttRowGetVert(ByRef ret() As SpreadColAttribute, ByVal oStm As COMMON_TYPES_NET.oStmType) As SpreadColAttribute()

        Dim SL As TYPES_Layout.LayoutType = oStm.oLay
        Dim iRow As Integer
        Dim iCol As Integer
        Dim SRstart As Integer = 0


        ' If ret is Nothing and there is a down-by-row DDe, SRstart = 1, the extra column is 2 and
        ' spread columns 2..SpreadCN land at 3..SpreadCN+1. If ret has upper bound 4, SRstart = 0,
        ' the extra column is 5 and spread columns start at 6.
        Dim UbRat As Integer = 0
        SRstart = 0
        If Not IsNothing(ret) Then
            UbRat = ret.GetUpperBound(0)
            SRstart = 0
        Else
            UbRat = 0
            If SL.LayProps.DataDwnByRowDDe > 0 Then SRstart = 1
        End If

        If SL.LayProps.DataDwnByRowDDe > 0 Then

            ReDim Preserve ret(SL.SpreadCN + UbRat + SRstart)
            ret(UbRat + SRstart + 1) = New SpreadColAttribute
            With ret(UbRat + SRstart + 1)
                .EntityDDe = SL.LayProps.DataDwnByRowDDe
                .EntityIdx = oStm.oDtb.DDe(.EntityDDe).idx
                .EntityOrdinalPosition = 1
                .LTVGtype = LTVGenum.L
            End With
        Else
            ' Without the extra column, spread column iCol lands at iCol + UbRat, so slot UbRat +
            ' 1 keeps its earlier content or stays Nothing.
            ReDim Preserve ret(SL.SpreadCN + UbRat)

        End If

        For iCol = 2 To SL.SpreadCN
            ' SpreadCat maps the spread column to its ValuesCOL entry. ColInValues stores that
            ' entry index, and the block ID and DDv come from the block owning the column.
            iRow = SL.SpreadCat(iCol)
            ret(iCol + UbRat + SRstart) = New SpreadColAttribute
            With ret(iCol + UbRat + SRstart)
                .BlockID = SL.Block(SL.ValuesCOL(iRow).blk).CoreBlockID
                .BlockDDv = SL.Block(SL.ValuesCOL(iRow).blk).DDv
                .ColHeading = SL.ValuesCOL(iRow).hdn

                .EntityDDe = SL.ValuesCOL(iRow).DDe
                .EntityIdx = oStm.oDtb.DDe(.EntityDDe).idx

                .ElementIdx = SL.ValuesCOL(iRow).eidx
                .ElementDescription = SL.ValuesCOL(iRow).edes

                .EntityOrdinalPosition = SL.ValuesCOL(iRow).Epos


                ' Only the letters L, T, V and G are mapped; any other code leaves LTVGtype at its
                ' default.
                Select Case SL.ValuesCOL(iRow).LTVG
                    Case "L" : .LTVGtype = LTVGenum.L
                    Case "T" : .LTVGtype = LTVGenum.T
                    Case "V" : .LTVGtype = LTVGenum.V
                    Case "G" : .LTVGtype = LTVGenum.G
                End Select

                .SpreadCol = SL.ValuesCOL(iRow).SScol
                .ColInValues = iRow
            End With

        Next iCol

        Return (ret)

    End Function

    ''' <summary>
    ''' Adds EntsDwnNr columns to the right of SS holding each down entity's label per row, so every
    ''' row carries its full entity path. SS row R is paired with Rat(R).
    ''' </summary>
    Public Sub SpreadAddForPivotTable(ByRef SS(,) As Object, ByVal SL As TYPES_Layout.LayoutType, ByVal Rat As SpreadRowAttribute())
        Dim R As Long
        Dim i As Short

        Dim CL As Long = UBound(SS, 2)
        ' ReDim Preserve can only change the last dimension, so the new columns are appended and
        ' the row count stays fixed.
        ReDim Preserve SS(UBound(SS, 1), CL + SL.EntsDwnNr)

        ' Rows 0 and 1 get each entity's trimmed name as a heading; row 1 is overwritten below if
        ' Rat(1) has a positive ordinal position.
        For i = 1 To SL.EntsDwnNr
            SS(0, CL + i) = Trim(SL.Ents(i).est)
            SS(1, CL + i) = Trim(SL.Ents(i).est)
        Next

        For R = 1 To Rat.Length - 1
            With Rat(R)
                ' h is this row's entity level. Levels above it are copied from the row above,
                ' level h gets this row's element description (or the row above's value on T-type
                ' rows), and deeper levels stay empty. For example, h = 3 on an L row copies
                ' columns CL+1 and CL+2 from row R-1 and writes the description in CL+3, while h =
                ' 0 leaves the row untouched.
                Dim h As Int16 = .EntityOrdinalPosition
                If h > 0 Then
                    For i = 1 To h - 1
                        SS(R, CL + i) = SS(R - 1, CL + i)
                    Next
                    If .LTVGtype = LTVGenum.T Then
                        SS(R, CL + h) = SS(R - 1, CL + h)
                    Else
                        SS(R, CL + h) = Trim(.ElementDescription)
                    End If
                End If
            End With
        Next

    End Sub

#Region " SpreadGetHorizontal "


    ''' <summary>
    ''' Appends every CellInfo in the dictionary to the list, in the dictionary's enumeration order;
    ''' the list is not cleared first.
    ''' </summary>
    Private Sub BuildCellsInfo(ByVal tmpCellInfos As Dictionary(Of TypedPairFast(Of Integer, Integer), CellInfo), ByVal cellsInfo As List(Of CellInfo))
        For Each CI As CellInfo In tmpCellInfos.Values
            cellsInfo.Add(CI)
        Next
    End Sub

    ''' <summary>
    ''' Produces the horizontal spread grid. Row 0 and column 0 carry markers (block letters, break
    ''' counters), row 1 + HTop carries the title and column headings, and each spread row from j
    ''' onward carries its label and values. Columns come from ColPos plus a correction, and rows
    ''' from the spread row plus RowCorr2 minus Scor.
    ''' </summary>
    Public Function SpreadGetHorizontal(ByVal oStm As COMMON_TYPES_NET.oStmType, Optional ByRef CellsInfos As Dictionary(Of TypedPairFast(Of Integer, Integer), CellInfo) = Nothing) As Object(,)

        Dim SL As TYPES_Layout.LayoutType = oStm.oLay
        Dim AcrOn As Boolean
        Dim ColPos() As Integer = Nothing

        Try
            Dim tpRow As Integer
            Dim SS(,) As Object
            Dim n As Integer
            Dim QQ As Integer
            Dim iRow As Integer
            Dim iCol As Integer
            Dim CRow As Integer
            Dim j As Integer
            Dim k As Integer
            Dim iRat As Integer
            Dim oTXT As String
            Dim iVal As Integer
            Dim numMax As Integer
            Dim TotCorrR As Integer
            Dim TotCorrC As Integer
            Dim mem As Short
            Dim ao As Boolean
            Dim bSuggest As Boolean
            Dim dbl() As Boolean
            Dim RowCorr As Integer
            Dim Scor As Integer
            Dim LTV As Short
            Dim LastDDe As Integer
            Dim LastEdx As Integer
            Dim RowCorr2 As Integer
            Dim RowCorrTot As Integer
            Dim SR As Integer
            Dim SC As Integer

            ' dbl and zeroshow are per-column flags filled only in the LancioRunning block. When
            ' that flag is off they stay False and every ordinary value cell takes the plain
            ' ValuesN branch.
            Dim zeroshow(SL.SpreadCN) As Boolean

            Dim acrtot() As Boolean

            ReDim dbl(SL.SpreadCN)
            ReDim acrtot(SL.BlockNr)

            ' ColPos must be filled here, because every column position written below is
            ' ColPos(iCol) plus a correction.
            SetTotPos(oStm, SL, True, ColPos)
            RowCorr = 0
            RowCorrTot = 0
            ' RowCorr shifts value and label columns, RowCorrTot shrinks the grid width, and
            ' RowCorr2 moves data below the HTop header rows. With no down entities and several
            ' blocks, both column corrections are -1. In collapse mode 2, RowCorr becomes
            ' EntsDwnNr - 1, leaving room for type-0 labels placed by level.
            RowCorr2 = SL.HTop
            If SL.EntsDwnNr = 0 And SL.BlockNr > 1 Then
                RowCorr = -1
                RowCorrTot = -1
            End If
            Scor = 0
            If SL.ClpsMode = 2 Then RowCorr = SL.EntsDwnNr - 1
            ' TotCorrC counts visible blocks with row totals. With TotPos = 2, heading columns at
            ' or below it are written without the RowCorr shift.
            TotCorrC = 0
            If SL.TotPos > 0 Then
                For iCol = 1 To SL.BlockNr
                    If SL.Block(iCol).RowTot And Not SL.Block(iCol).ColHide Then TotCorrC += 1
                Next
            End If

            'If Breaks selected determin those blocks without AcrDDe
            If SL.EntsAcrNr > 0 And SL.BlockNr > 1 Then
                ' QQ is the index of the last across entity in Ents, which follows the down
                ' entities.
                QQ = SL.EntsDwnNr + SL.EntsAcrNr
                If SL.Ents(QQ).DDe <= K_MAX_STATUS_LIST Then
                    For iCol = 2 To SL.BlockNr
                        If SL.Block(iCol).BlockFunction > 0 And SL.Block(iCol).BlockFunction < 3 Then acrtot(iCol) = True
                        If SL.Block(iCol).pyear Then acrtot(iCol) = True
                    Next
                End If
            End If
            ' SR and SC are upper bounds, so SS holds SR+1 by SC+1 cells.
            SR = SL.SpreadRN + RowCorr2
            SC = SL.SpreadCN + RowCorrTot

            If SL.EntsAcrNr > 0 Then
                AcrOn = True
            Else
                For iCol = 1 To SL.BlockNr
                    If SL.Block(iCol).AcrDDe > 0 Then AcrOn = True
                Next
            End If

            ' j is the first spread row written: row 1 only for a single block with no entities,
            ' otherwise row 2. The For bound is read once, so j is reused freely inside the loop.
            If SL.EntsDwnNr + SL.EntsAcrNr = 0 And SL.BlockNr = 1 Then
                j = 1
            Else
                j = 2
            End If

            CRow = SL.SpreadRN
            tpRow = 0
            ReDim SS(SR, SC)

            SS.Initialize()

            ' Title and headings are written only while LancioRunning is set.
            If SL.LancioRunning Then
                Dim LayTit As String
                If SL.BlockNr = 1 And (IsNothing(SL.LayTitle) OrElse SL.LayTitle = String.Empty) Then
                    If Not TYPES_DB.DB10params.TestCellBased Then
                        LayTit = Trim(SL.Block(1).hdn)
                    Else
                        'converite selezione in testo
                        LayTit = NetInterface.GetSelectionAllCellBased(oStm, "")
                        If Not String.IsNullOrEmpty(LayTit) Then
                            LayTit = Trim(LayTit) & "; "
                        End If
                    End If
                Else

                    LayTit = SL.LayTitle
                    If InStr(LayTit, "@") > 0 Then LayTit = ParseTitle(oStm, LayTit, False, False)

                End If
                ' With a single block and no down entities, the title becomes the label of the
                ' first data row in SpreadRatStr instead of going into a header cell.
                If SL.BlockNr = 1 And SL.EntsDwnNr = 0 Then
                    SL.SpreadRatStr(j) = LayTit
                Else
                    SS(1 + RowCorr2, ColPos(1)) = LayTit
                End If

                For iCol = 2 To SL.SpreadCN
                    iRow = SL.SpreadCat(iCol)
                    iVal = SL.ValuesCOL(iRow).blk
                    dbl(iCol) = SL.Block(iVal).AsDbl
                    zeroshow(iCol) = SL.Block(iVal).zeroShow
                    ' Row 0 gets the block as a lower-case letter via Chr(96 + block): block 1
                    ' gives "a" and block 2 gives "b".
                    SS(0, ColPos(iCol) + RowCorr) = Chr(96 + CInt(iVal))
                    oTXT = SL.ValuesCOL(iRow).edes
                    ' Blocks flagged in acrtot and columns with no description show only the block
                    ' heading. With several blocks, the heading is prefixed to the description,
                    ' separated by a line feed.
                    If acrtot(iVal) Or IsNothing(oTXT) Then oTXT = ""
                    If SL.BlockNr > 1 Then
                        If String.IsNullOrEmpty(oTXT) Then
                            oTXT = SL.ValuesCOL(iRow).hdn
                        Else
                            oTXT = SL.ValuesCOL(iRow).hdn & vbLf & oTXT
                        End If
                    End If
                    If SL.TotPos = 2 And ColPos(iCol) <= TotCorrC Then
                        SS(1 + RowCorr2, ColPos(iCol)) = oTXT
                    Else
                        SS(1 + RowCorr2, ColPos(iCol) + RowCorr) = oTXT
                    End If
                Next iCol
            End If
            ' The marker cells of column 0 in row 0 and the heading row are cleared after the
            ' heading pass.
            SS(0, 0) = Nothing
            SS(1 + RowCorr2, 0) = Nothing

            Dim dep As Integer
            ' dep is the output row. In collapse mode 2, each type-0 row raises Scor after it is
            ' written, so the next row lands on the same dep. For example, with HTop = 0, a type-0
            ' row at iRow 3 writes its label at dep 3 in column ColPos(1)-1+EpoA, and iRow 4 then
            ' also uses dep 3.
            For iRow = j To CRow
                dep = iRow + RowCorr2 - Scor
                oTXT = String.Empty
                ' Column 0 holds the vertical break counter as text, or an empty string when there
                ' is none.
                If SL.SpreadRatLng(oSpreadlng.BreakVert, iRow) > 0 Then oTXT = CStr(SL.SpreadRatLng(oSpreadlng.BreakVert, iRow))
                SS(dep, 0) = oTXT
                If SL.ClpsMode = 2 Then
                    Select Case SL.SpreadRatLng(oSpreadlng.Type, iRow)
                        Case 0
                            j = SL.SpreadRatLng(oSpreadlng.EpoA, iRow)
                            SS(dep, ColPos(1) - 1 + j) = SL.SpreadRatStr(iRow)
                        Case 2
                            SS(dep, ColPos(1) + RowCorr) = SL.SpreadRatStr(iRow)
                        Case 3
                            SS(dep, ColPos(1)) = SL.SpreadRatStr(iRow)
                    End Select
                Else
                    SS(dep, ColPos(1) + RowCorr) = SL.SpreadRatStr(iRow)
                End If

                Select Case SL.SpreadRatLng(oSpreadlng.Type, iRow)
                    Case 0
                        j = SL.SpreadRatLng(oSpreadlng.EpoA, iRow) - 1
                    Case 1
                        j = SL.SpreadRatLng(oSpreadlng.EpoA, iRow)
                    Case 2
                        j = SL.EntsDwnNr - 1
                End Select

                ' iRat is the ValuesN row; values are written only for rows of type above 0 whose
                ' iRat is positive.
                iRat = SL.SpreadRatLng(oSpreadlng.RowInValues, iRow)

                numMax = 0
                LastEdx = 0
                LastDDe = 0

                If SL.SpreadRatLng(oSpreadlng.Type, iRow) > 0 AndAlso iRat > 0 Then
                    For iCol = 2 To SL.SpreadCN
                        iVal = SL.SpreadCat(iCol)
                        ' With TotPos = 2, G-type columns ignore RowCorr, as their headings do.
                        TotCorrR = RowCorr
                        If SL.TotPos = 2 And SL.ValuesCOL(iVal).LTVG = "G" Then TotCorrR = 0

                        If LastDDe <> SL.ValuesCOL(iVal).DDe Or LastEdx <> SL.ValuesCOL(iVal).eidx Then numMax += 1
                        LastDDe = SL.ValuesCOL(iVal).DDe
                        LastEdx = SL.ValuesCOL(iVal).eidx
                        n = SL.ValuesCOL(iVal).blk

                        If SL.Block(n).Button = 1 Then
                            k = dep
                            j = ColPos(iCol) + TotCorrR
                            ' Button cells carry the value as right-trimmed text.
                            oTXT = RTrim(CStr(SL.ValuesN(iRat, iVal)))
                            SS(k, j) = oTXT
                        ElseIf SL.Block(n).ChkBox = 1 Then
                            If (SL.SpreadRatLng(oSpreadlng.Type, iRow) = 1 And Not SL.Block(n).tot) Then
                                k = dep
                                j = ColPos(iCol) + TotCorrR
                                SS(k, j) = Nothing
                            ElseIf (SL.DwnTot And dep = SR - Scor And Not SL.Block(n).tot) Then
                                k = dep
                                j = ColPos(iCol) + TotCorrR
                                SS(k, j) = Nothing
                            Else
                                SS(dep, ColPos(iCol) + TotCorrR) = CStr(1 + CInt(Val(CStr(SL.ValuesN(iRat, iVal))) = 0))
                            End If
                        ElseIf (SL.Block(n).tipo = 6 And SL.Block(n).typ = 5) Then   'Link
                            SS(dep, ColPos(iCol) + TotCorrR) = CStr(SL.ValuesN(iRat, iVal))
                        ElseIf TYPES_DB.DB10params.TestCellBased AndAlso SL.EntsNr <> 0 AndAlso Not SL.DwnTot Then
                            Dim T As String
                            If SL.Block(1).RowTot Then
                                T = ""
                            Else
                                T = "="
                            End If
                            T &= "BCube(""" & Trim(oStm.oDtb.DbNam) & """,""" & Trim(oStm.oDtb.DDv(SL.Block(1).DDv).est) & """, B1 & "
                            T &= """" & Trim(oStm.oDtb.DDe(SL.Ents(2).DDe).est) & "=" & """ & "
                            T &= Chr(65 + ColPos(iCol) + TotCorrR) & "1 & "
                            T &= """;" & Trim(oStm.oDtb.DDe(SL.Ents(1).DDe).est) & "=" & """ & "
                            T &= "B" & dep.ToString & ")"
                            SS(dep, ColPos(iCol) + TotCorrR) = T
                        Else
                            ' For double blocks, DBL_or_Nothing_As_Object receives the block's
                            ' zeroShow flag; other blocks get the raw ValuesN entry.
                            If dbl(iCol) Then
                                SS(dep, ColPos(iCol) + TotCorrR) = SL.ValuesN.DBL_or_Nothing_As_Object(iRat, iVal, zeroshow(iCol))
                            Else
                                SS(dep, ColPos(iCol) + TotCorrR) = SL.ValuesN(iRat, iVal)
                            End If
                        End If

                        'Insert CellsInfos in Locks
                        'If Not AllowEntry feed lock by submit in download cell based request.
                        If SL.AllowEntry AndAlso n <= SL.BlockNr AndAlso SL.Block(n).AllowEntry Then
                            If SL.Block(n).EntryValuesLockedBy > 0 Then
                                mem = SL.Block(n).EntryValuesLockedBy
                                ' ao is set when the linked block is not a total and the cell is
                                ' on a type-1 row, on the closing total row, in a T or G column,
                                ' or, with across on, in the block's Bend column when Bend lies
                                ' beyond Bini + 1.
                                ao = False
                                If Not SL.Block(mem).tot Then
                                    If SL.SpreadRatLng(oSpreadlng.Type, iRow) = 1 Then ao = True
                                    If (SL.DwnTot And dep = SR - Scor) Then ao = True
                                    If InStr("TG", SL.ValuesCOL(iVal).LTVG) > 0 Or (AcrOn And iVal = SL.Block(n).Bend And iVal > SL.Block(n).Bini + 1) Then ao = True
                                End If
                                'Test if values in Block2 (Mem) are already written by server
                                If SL.ValuesN.DBL(iRat, iVal + (SL.Block(mem).Bini - SL.Block(n).Bini)) Then
                                    ao = True
                                End If
                                If ao Then
                                    SetCellInfosLock(CellsInfos, dep, ColPos(iCol) + TotCorrR, True, True)
                                End If
                            End If
                            If SL.Block(n).EntryTotalsLockedBy > 0 Then
                                mem = SL.Block(n).EntryTotalsLockedBy
                                ' Row-total locks apply only with down totals. They cover type-1
                                ' rows, or the closing row when there is a single down entity, and
                                ' only where the linked block holds a value at the matching
                                ' column.
                                If SL.Block(n).EntryTotalsLockedByRow Then
                                    'Totals by Row
                                    ao = False
                                    If SL.DwnTot Then
                                        If SL.SpreadRatLng(oSpreadlng.Type, iRow) = 1 Then
                                            If SL.ValuesN.DBL(iRat, iVal + (SL.Block(mem).Bini - SL.Block(n).Bini)) Then ao = True
                                        ElseIf SL.EntsDwnNr = 1 AndAlso dep = SR - Scor Then
                                            If SL.ValuesN.DBL(iRat, iVal + (SL.Block(mem).Bini - SL.Block(n).Bini)) Then ao = True
                                        End If
                                    End If
                                    If ao Then
                                        SetCellInfosLock(CellsInfos, dep, ColPos(iCol) + TotCorrR, True, False)
                                    End If

                                Else
                                    'Totals by Col
                                    ao = False
                                    ' Column-total locks need the linked block to have row totals
                                    ' and the cell to be a T or G column or the across end column.
                                    ' The linked block must also hold a value at the matching
                                    ' column.
                                    If SL.Block(mem).RowTot AndAlso (InStr("TG", SL.ValuesCOL(iVal).LTVG) > 0 Or (AcrOn And iVal = SL.Block(n).Bend And iVal > SL.Block(n).Bini + 1)) Then
                                        If SL.ValuesN.DBL(iRat, iVal + (SL.Block(mem).Bini - SL.Block(n).Bini)) Then
                                            ao = True
                                        End If
                                    End If
                                    If ao Then
                                        SetCellInfosLock(CellsInfos, dep, ColPos(iCol) + TotCorrR, True, False)
                                    End If
                                End If
                            End If
                            If SL.Block(n).EntrySuggestBy > 0 Then
                                LTV = SL.Block(n).EntrySuggestBy
                                bSuggest = True
                                ' Suggestions are dropped in the same cases that set a value lock:
                                ' type-1 rows, the closing total row and total columns, unless the
                                ' suggesting block is itself a total.
                                If Not SL.Block(LTV).tot Then
                                    If SL.SpreadRatLng(oSpreadlng.Type, iRow) = 1 Then bSuggest = False
                                    If (SL.DwnTot And dep = SR - Scor) Then bSuggest = False
                                    If InStr("TG", SL.ValuesCOL(iVal).LTVG) > 0 Or (AcrOn And iVal = SL.Block(n).Bend And iVal > SL.Block(n).Bini + 1) Then bSuggest = False
                                End If
                                If bSuggest Then
                                    'Only If not empty values
                                    Dim tmp As Object
                                    ' The suggested value is read from the suggesting block at the
                                    ' matching column and is passed on only when it is non-empty
                                    ' as text.
                                    tmp = SL.ValuesN(iRat, iVal + (SL.Block(LTV).Bini - SL.Block(n).Bini))
                                    If Not IsNothing(tmp) AndAlso Not String.IsNullOrEmpty(tmp.ToString) Then
                                        SetCellInfosSuggest(CellsInfos, dep, ColPos(iCol) + TotCorrR, tmp)
                                    End If
                                End If
                            End If
                        End If
                    Next iCol
                End If
                n = 1
                If SL.SpreadRatLng(oSpreadlng.EpoB, iRow) > 1 Then
                    tpRow = 0
                Else
                    tpRow += 1
                End If
                If SL.ClpsMode = 2 AndAlso SL.SpreadRatLng(oSpreadlng.Type, iRow) = 0 Then
                    Scor += 1
                End If
            Next iRow
            ' Collapsing leaves Scor trailing rows unused, so rows 0..SR-Scor are copied into a
            ' shorter grid of the same width.
            If Scor > 0 Then
                Dim SSCut(SR - Scor, UBound(SS, 2)) As Object
                For k = 0 To SR - Scor
                    For n = 0 To UBound(SS, 2)
                        SSCut(k, n) = SS(k, n)
                    Next
                Next
                SS = SSCut
            End If
            ' With one data row and no down entities, the single value cell is turned into text
            ' and the heading above it is cleared. With TotPos = 2 the column after the TotCorrC
            ' total columns is used; otherwise column 1 is used.
            If SL.SpreadRN = 2 And SL.EntsDwnNr = 0 Then
                If SL.TotPos = 2 Then
                    j = TotCorrC + 1
                    If Not IsNothing(SS(2 + RowCorr2, j)) Then
                        SS(2 + RowCorr2, j) = SS(2 + RowCorr2, j).ToString
                    End If
                    SS(1 + RowCorr2, j) = Nothing
                Else
                    j = 1
                    If Not IsNothing(SS(2 + RowCorr2, j)) Then
                        SS(2 + RowCorr2, j) = SS(2 + RowCorr2, j).ToString
                    End If
                    SS(1 + RowCorr2, j) = Nothing
                End If
            End If


            Return SS
        Catch ex As Exception
            ' Any failure is rethrown as a BoardServerException carrying the caught exception as
            ' inner exception.
            Throw New BoardServerException(CType(4012, BoardErrorCodes), ex)
        Finally
            ' LancioRunning on SL is cleared on both success and failure.
            SL.LancioRunning = False
        End Try
    End Function

#End Region



#End Region

#If Not MONOLITHIC_GENERATED Then
End Module
#End If
