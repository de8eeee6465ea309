' Turns a layout run into a spreadsheet grid and handles data-entry requests against a layout,
' with all state passed around through oStm (its oLay, selection stack and session).
' SpreadGetVertical either returns one grid from SpreadGetVerticalDo, or, when a data-down-by-row
' dimension is set, restricts the selection to each element of that dimension in turn, runs the
' layout with BLK_00.Lancio, and stacks every run's grid into one array. SpreadGetVerticalDo only
' reads the already-computed oLay (ValuesN, ValuesCOL, SpreadRatStr) and writes block numbers,
' headers, row labels and values. NETDataEntry checks write rights, makes sure a layout exists and
' has been run, then delegates to ExecDataEntry2 or ExecDataEntry0 and can log each changed cell.
' GetMyLayout and FreeMyLayout create and release layout objects.
#If NETFX_VER >= 40 Then
Imports Extreme.Numerics
#Else
Imports Extreme.Mathematics
#End If
Imports BoardCommon.Upd_Tables
Imports BoardCommon.OlapCubes
Imports BoardCommon.Generic
Imports BoardCommon.BeamCosting

Partial Module NetInterface
#Region "Layout"

    Public Sub SpreadGetVertical(ByRef Response As LayoutResponse, ByVal oStm As COMMON_TYPES_NET.oStmType)
        Dim oLay As LayoutType = oStm.oLay
        Dim d As Object(,), TmpVal As Object(,)
        Dim Dim2 As Integer
        Dim DimR As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim DimC As Integer
        Dim DimN As Integer
        Dim DimiENT As Integer
        Dim baseShift1 As Integer
        Dim r As Integer
        Dim s As Integer
        Dim title As String
        Dim y As String
        Dim NewPage As Boolean
        Dim HereSpreadColAttributes() As BoardSharedStructures.SpreadColAttribute

        title = oLay.LayTitle
        ' Only titles containing "@" go through ParseTitle; other titles are used unchanged.
        If InStr(title, "@") > 0 Then
            NewPage = False
            title = ParseTitle(oStm, title, NewPage, False)
        End If

        ' A positive DataDwnByRowDDe names the dimension whose elements each get their own layout
        ' run; otherwise the Else branch formats the current layout once.
        If oLay.LayProps.DataDwnByRowDDe > 0 Then

            Dim2 = oLay.LayProps.DataDwnByRowDDe
            SelectModule.SelListSet(oStm, Dim2)
            Dim dimElements As Int32() = oStm.SessionDTB.oSel.SelList
            ' An empty list fails here; a list whose only entry is at index 0 also builds nothing,
            ' because the loop reads from index 1, and ends at the Nothing check on d further
            ' down.
            If dimElements.Length = 0 Then
                Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.CantBuildSetOfElements)
            End If
            Dim LayIsRef As Boolean = False
            Dim NewSel As TYPES_DB.clsSelPark = Nothing
            Dim HereKey As Integer

            ' If any block refers to another block, the whole selection is parked once before the
            ' loop, restored before every later element, and popped again after the loop.
            For k = 1 To oLay.BlockNr
                If oLay.Block(k).IsRefTo <> 0 Then
                    LayIsRef = True
                End If
            Next

            If LayIsRef Then
                NewSel = New TYPES_DB.clsSelPark
                SelectModule.SelPark(oStm, NewSel, "Push", False)
            End If

            ' DimiENT counts the slots already appended to d, so each element's rows are placed
            ' after the previous element's.
            DimiENT = 0
            For r = 1 To dimElements.Length - 1
                HereKey = dimElements(r)
                If r > 1 Then
                    If LayIsRef Then
                        SelectModule.SelPark(oStm, NewSel, "Pop", False)
                    End If
                End If
                ' SelKeep narrows Dim2 to the current element for this run; the Finally block pops
                ' the selection stack after every element, whether or not the element matched.
                SelectModule.SelKeep(oStm, Dim2, HereKey)
                If LayIsRef Then
                    SelectModule.SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
                End If
                Try
                    ' When the seek finds no match, the element adds no rows, but the attribute
                    ' calls below still run.
                    oStm.oDtb.ENT(Dim2).BIdxSeek(oStm, HereKey)
                    If Not oStm.SessionDTB.oEnt(Dim2).NoMatch Then
                        ' y is the element's display text, written as a label slot in front of
                        ' that element's rows.
                        y = RGB_00.NE0Display(oStm, Dim2)

                        oLay.LancioRunning = -1
                        oLay.LancioBreak = False
                        BLK_00.Lancio(oStm, oLay.OBJtype, 1, True, False, Nothing, True, False, False, False, False)


                        ' Set to -1 right before the call because SpreadGetVerticalDo writes the
                        ' title and headers only when LancioRunning is nonzero, and resets it to 0
                        ' in its Finally.
                        oLay.LancioRunning = -1
                        TmpVal = CType(SpreadGetVerticalDo(oStm, title), Object(,))

                        ' TmpVal's first index runs 0 to DimR and its second 0 to DimC; d is built
                        ' with the two swapped, so elements are appended along d's last index, the
                        ' only one ReDim Preserve can grow.
                        DimR = TmpVal.GetUpperBound(0)
                        DimC = TmpVal.GetUpperBound(1)
                        If r = 1 Then
                            ' First element: slots 0 and 1 (block numbers and headers) are copied
                            ' once. Example DimR = 4: headers in 0–1, label in 2, data slices 2..4
                            ' in 3..5. DimiENT then becomes 4, the second element is resized to 9
                            ' and gets its label in 6 and its data in 7..9.
                            ReDim d(DimC, DimR + 1)

                            s = 2
                            baseShift1 = 1
                            For j = 0 To DimC
                                d(j, 0) = TmpVal(0, j)
                                d(j, 1) = TmpVal(1, j)
                            Next
                        Else
                            s = 2
                            baseShift1 = 1
                            ReDim Preserve d(DimC, DimiENT + DimR + 1)
                        End If
                        ' The label fills only position 1 of its slot; the other positions in that
                        ' slot stay Nothing.
                        d(1, 1 + baseShift1 + DimiENT) = y
                        For i = s To DimR
                            For j = 0 To DimC
                                d(j, i + baseShift1 + DimiENT) = TmpVal(i, j)
                            Next
                        Next
                        DimiENT = DimiENT + DimR
                    End If

                    ' Row attributes come from the first element's run only. Column attributes are
                    ' recomputed after every element from the previous array, and the value left
                    ' after the last element is returned.
                    If r = 1 Then

                        Response.SpreadRowAttributes = SpreadAttColGetVert(oStm)

                    End If

                    HereSpreadColAttributes = SpreadAttRowGetVert(HereSpreadColAttributes, oStm)

                    oLay.LancioRunning = 0
                    oLay.LancioBreak = False

                Catch ex As Exception
                    ' A failure on one element is swallowed so later elements still run, unless
                    ' Semaforo is 2 or more.
                    If oLay.Semaforo >= 2 Then
                        Throw ex
                    End If
                Finally
                    SelectModule.SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)
                End Try


            Next

            If LayIsRef Then
                SelectModule.SelPark(oStm, NewSel, "Pop", False)
            End If

            ' d stays Nothing when no element matched or every run failed before the grid was
            ' filled.
            If d Is Nothing Then
                Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.CantBuildSetOfElements)
            End If

            ' This swap undoes the one made while stacking, so Response.Values has the same index
            ' order as in the single-run branch.
            DimN = d.GetUpperBound(1)
            DimC = d.GetUpperBound(0)
            ReDim TmpVal(DimN, DimC)

            For i = 0 To DimN
                For j = 0 To DimC
                    TmpVal(i, j) = d(j, i)
                Next
            Next

            Response.Values = TmpVal

            Response.SpreadColAttributes = HereSpreadColAttributes

        Else

            ' LancioRunning is not set here, so headers are written only if it is already nonzero.
            Response.Values = SpreadGetVerticalDo(oStm, title)

            Response.SpreadRowAttributes = SpreadAttColGetVert(oStm)

            Response.SpreadColAttributes = SpreadAttRowGetVert(HereSpreadColAttributes, oStm)

        End If


    End Sub

    ''' <summary>
    ''' Returns an Object(,) whose first index is a spread column shifted by HTop and whose second
    ''' is a grid row: row 0 holds block numbers, row 1 the title and headers, an optional row 2 the
    ''' element descriptions, and then spread rows 2..SpreadRN.
    ''' </summary>
    Private Function SpreadGetVerticalDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal HereLayTitle As String) As Object
        Dim oLay As LayoutType = oStm.oLay
        Dim d As Object(,)
        Dim r As Integer
        Dim s As Integer
        Dim iDim1 As Integer
        Dim iDim2 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim DimR As Integer
        Dim DimC As Integer
        Dim DimN As Integer
        Dim y As String
        Dim x As Integer
        Dim xP As Integer
        Dim xE As Integer
        Dim vDB(-1) As Boolean
        Dim vHd(-1) As String
        Dim vDD(-1) As Boolean
        Dim vtyp As Short
        Dim b() As Integer
        Dim b1 As Integer
        Dim blk As Short
        Dim tmpStr As String
        Dim isT() As Boolean
        Dim NewProtRNR As Integer

        Try
            ReDim vDB(oLay.SpreadCN)
            ReDim vHd(oLay.SpreadCN)

            ReDim vDD(oLay.BlockNr)
            SetTotPos(oStm, oLay, True, Nothing)

            iDim2 = 1

            For i = 1 To oLay.BlockNr
                ' A block owns values columns Bini+1..Bend, so a difference above 1 means at least
                ' two columns; any such block adds a description row (iDim2 = 2, iDim1 = 1).
                If (oLay.Block(i).Bend - oLay.Block(i).Bini > 1) Then
                    iDim2 = 2
                End If
            Next
            ' Example: SpreadRN = 10 with a multi-column block gives DimR = 11; spread rows 2..10
            ' land in rows 3..11. Without one, DimR = 10 and they land in rows 2..10.
            DimC = oLay.SpreadCN + oLay.HTop
            DimR = oLay.SpreadRN + iDim2 - 1
            DimN = oLay.SpreadRN
            ReDim d(DimC, DimR)
            ' Cells that are never written stay Nothing.
            d.Initialize()
            ReDim b(32)

            iDim1 = iDim2 - 1
            xP = oLay.HTop
            ReDim isT(oLay.SpreadCN)

            ' A tipo 6 block gets typ 5 when its DDe is one of the layout's down or across
            ' entities, or when a DDr entry links such an entity (idxl) to the DDe (idxm);
            ' otherwise it gets 1. The inner Exit For leaves only the DDr loop, but vtyp cannot go
            ' back to 1 once set.
            For j = 1 To oLay.BlockNr
                If oLay.Block(j).tipo = 6 Then

                    vtyp = 1
                    x = oLay.Block(j).DDe
                    If x <> 0 Then
                        For xE = 1 To oLay.EntsDwnNr + oLay.EntsAcrNr
                            If oLay.Ents(xE).DDe = x Then
                                vtyp = 5
                                Exit For
                            Else
                                Dim l As Integer
                                For l = 1 To oStm.oDtb.DDrNr
                                    If oStm.oDtb.DDr(l).idxl = oLay.Ents(xE).idx And oStm.oDtb.DDr(l).idxm = oStm.oDtb.DDe(x).idx Then

                                        vtyp = 5
                                        Exit For

                                    End If
                                Next

                            End If

                        Next
                    End If
                    oLay.Block(j).typ = vtyp
                End If
            Next

            If oLay.EntsAcrNr <= 0 Then
                For j = 1 To oLay.BlockNr
                    If oLay.Block(j).AcrDDe > 0 Then

                        Exit For
                    End If
                Next
            End If

            ' j ends as 2, so the value loop starts at spread row 2; row 1 is covered by the
            ' header rows.
            j = 1

            If j = 1 Then
                j = 2
            End If

            ' iDim2 now holds the last spread row to copy, no longer the header depth.
            iDim2 = oLay.SpreadRN


            If oLay.LancioRunning <> 0 Then
                ' The title goes in the first column after the HTop leading columns (1 + xP), the
                ' same column that later holds each row's label.
                d((1 + xP), (1)) = HereLayTitle
                Select Case iDim1
                    Case 0

                        For r = 2 To oLay.SpreadCN
                            s = oLay.SpreadCat(r)
                            blk = oLay.ValuesCOL(s).blk

                            If oLay.Block(blk).tipo = 1 Or oLay.Block(blk).tipo = 3 Or oLay.Block(blk).tipo = 6 Then
                                vtyp = oLay.Block(blk).typ
                                Select Case vtyp
                                    Case 1 To 4, 10, 7
                                    Case 5, 6, 8
                                        ' isT marks columns of typ 5, 6 or 8, and of tipo 2 blocks
                                        ' with AlgTyp 1.
                                        isT(r) = True
                                    Case Else
                                End Select
                            End If

                            If oLay.Block(blk).tipo = 2 And oLay.Block(blk).AlgTyp = 1 Then
                                isT(r) = True
                            End If
                            d((r + xP), (0)) = blk

                            tmpStr = oLay.ValuesCOL(s).hdn
                            d((r + xP), (1)) = tmpStr
                        Next
                    ' With a description row, a block's header appears only over its first column
                    ' (s = Bini + 1), while every column gets its element description in row 2.
                    Case 1
                        d((0), (2)) = String.Empty
                        For r = 2 To oLay.SpreadCN
                            s = oLay.SpreadCat(r)
                            blk = oLay.ValuesCOL(s).blk

                            If oLay.Block(blk).tipo = 1 Or oLay.Block(blk).tipo = 3 Or oLay.Block(blk).tipo = 6 Then
                                vtyp = oLay.Block(blk).typ
                                Select Case vtyp
                                    Case 1 To 4, 10, 7
                                    Case 5, 6, 8
                                        isT(r) = True
                                    Case Else
                                End Select
                            End If

                            If oLay.Block(blk).tipo = 2 And oLay.Block(blk).AlgTyp = 1 Then

                                isT(r) = True
                            End If
                            d((r + xP), (0)) = blk
                            If s = oLay.Block(blk).Bini + 1 Then
                                tmpStr = oLay.ValuesCOL(s).hdn

                                d((r + xP), (1)) = tmpStr
                            End If
                            tmpStr = oLay.ValuesCOL(s).edes

                            d((r + xP), (2)) = tmpStr
                        Next
                End Select
            End If


            For i = j To iDim2
                y = ""
                If oLay.SpreadRatLng(oSpreadlng.BreakVert, i) > 0 Then
                    y = oLay.SpreadRatLng(oSpreadlng.BreakVert, i)
                End If
                d((0), (i + iDim1)) = String.Empty

                ' Every spread row gets its label, even when it has no ValuesN row.
                d((1 + xP), (i + iDim1)) = oLay.SpreadRatStr(i)

                ' SpreadRatLng(oSpreadlng.RowInValues, i) is the ValuesN row behind spread row i. A value of 0 leaves
                ' the row with only its label. Columns of tipo 2 blocks with AlgTyp 3 are always
                ' left empty.
                NewProtRNR = oLay.SpreadRatLng(oSpreadlng.RowInValues, i)
                If NewProtRNR > 0 Then
                    For r = 2 To oLay.SpreadCN
                        s = oLay.SpreadCat(r)
                        b1 = oLay.SpreadRatLng(oSpreadlng.Type, i)
                        ' Nothing values are skipped, leaving the cell Nothing instead of
                        ' overwriting it.
                        If Not IsNothing(oLay.ValuesN(NewProtRNR, s)) Then
                            blk = oLay.ValuesCOL(s).blk
                            If Not (oLay.Block(blk).tipo = 2 And oLay.Block(blk).AlgTyp = 3) Then
                                If isT(r) Then
                                    d((r + xP), (i + iDim1)) = oLay.ValuesN(NewProtRNR, s)
                                Else
                                    d((r + xP), (i + iDim1)) = oLay.ValuesN(NewProtRNR, s)
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            Return d
        Catch ex As Exception
            ' Any failure is wrapped as ExecLayoutError; the Finally resets LancioRunning, which
            ' is why callers set it again before each call.
            Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.ExecLayoutError, ex)
        Finally
            oLay.LancioRunning = 0
        End Try

    End Function

    ''' <summary>
    ''' LayReady skips every rights check and layout preparation and goes straight to
    ''' ExecDataEntry2; the other path checks rights, makes sure a layout exists and has been run,
    ''' and then calls ExecDataEntry0.
    ''' </summary>
    Public Function NETDataEntry(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal Request As BoardSharedStructures.ClientRequestWithFilters, ByVal cliLay As BoardSharedStructures.CoreLayout, ByVal LayReady As Boolean, ByVal CellChanged() As BoardSharedStructures.SpreadCellChangedClass, ByVal AlignCubes As Boolean, ByVal AvoidExecLayout As Boolean, ByVal AvoidSaving As Boolean, Optional ByVal AnyLogicIndeed As Boolean = True) As BoardSharedStructures.LayoutResponse
        Dim Answer As New BoardSharedStructures.LayoutResponse
        Dim AnswerAux As BoardSharedStructures.LayoutResponse
        If LayReady Then
            Answer = ExecDataEntry2(oStm, CellChanged, False, AvoidSaving, AlignCubes, Nothing, DB10params.DataEntryAsyncMode, Request.ServerCacheID)
        Else

            ' Checks run in order: license level 4, then a password with PassDbLevel 0, then any
            ' changeable data block whose upper-cased cube name occurs in PassInfos; the first
            ' that matches throws.
            If oStm.oUsr.SecProfile.License = 4 Then
                Throw New BoardSharedStructures.BoardSecurityException(BoardSharedStructures.BoardErrorCodes.HolderHasNoWrite)
            End If

            If oStm.SessionDTB.oSct.PassOn > 0 And oStm.SessionDTB.oSct.PassDbLevel = 0 Then
                Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.HolderIsReadOnly)
            Else
                For Each item As BoardSharedStructures.Block In cliLay.Blocks.Values
                    If item.IsDataBlock = True AndAlso item.AllowChanges = True Then
                        Dim dataBlk As BoardSharedStructures.InfocubeBlock = item
                        If InStr(oStm.SessionDTB.oSct.PassInfos, dataBlk.CubeName.ToUpper()) > 0 Then
                            Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.HolderReadOnlyForInfocube)
                        End If
                        InStr(oStm.SessionDTB.oSct.PassInfos, dataBlk.CubeName.ToLower())
                    End If
                Next

            End If



            ' With no layout or no blocks, a fresh layout is built from the client layout, its
            ' selection is answered into Answer, and it is run. A layout whose ValuesN is Nothing
            ' is only run, so ExecDataEntry0 always works on a layout that has been run.
            If IsNothing(oStm.oLay) OrElse oStm.oLay.BlockNr = 0 Then
                oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
                TranslateLayout(oStm, cliLay)
                SelectModule.AnswerSel(oStm, Request, Answer, Nothing, True, 0)
                BLK_00.Lancio(oStm, "", 0, True, True, Nothing, True, False, False, False, False)

            ElseIf IsNothing(oStm.oLay.ValuesN) Then
                BLK_00.Lancio(oStm, "", 0, True, True, Nothing, True, False, False, False, False)
            End If

            AnswerAux = New BoardSharedStructures.LayoutResponse
            AnswerAux = ExecDataEntry0(oStm, Request, CellChanged, False, AlignCubes, AvoidExecLayout)

            ' Exit Function returns the function's current value, Nothing here, and skips logging,
            ' the security reload and ServerResponseFinalize.
            If AvoidExecLayout Then
                Exit Function

            Else
                ' Only these five fields are copied, so whatever AnswerSel already put into Answer
                ' is kept.
                Answer.DD = AnswerAux.DD
                Answer.Values = AnswerAux.Values
                Answer.CellsInfo = AnswerAux.CellsInfo
                Answer.SpreadColAttributes = AnswerAux.SpreadColAttributes
                Answer.SpreadRowAttributes = AnswerAux.SpreadRowAttributes
            End If
        End If

        If DB10params.LayoutLogEvents Then
            CpsLogSet(Request, oStm, True)
        End If
        Dim filename As String
        filename = BEng_DB.pathBASE & "\Dataset\Log\DataEntry.log"
        If TYPES_DB.DB10params.DataEntryLogEvents Then
            ' A missing column match leaves spreadCol as Nothing, which fails outside the inner
            ' Try blocks, so the outer Catch writes a short error line for that cell instead.
            For Each item As BoardSharedStructures.SpreadCellChangedClass In CellChanged
                Dim abc As BoardSharedStructures.SpreadCellChangedClass = item
                Try
                    Dim spreadCol As TYPES_Layout.ValuesCOLtype = oStm.oLay.ValuesCOL.FirstOrDefault(Function(v) v.SScol = abc.Col)
                    Dim spreadRow As TYPES_Layout.ValuesROWtype = oStm.oLay.ValuesROW.FirstOrDefault(Function(v) v.SSrow = abc.Row)
                    Dim rowAttr As BoardSharedStructures.SpreadRowAttribute = Answer.SpreadRowAttributes(abc.Row)

                    ' building the cube description (as cube name + dimension descriptions)
                    Dim CubeDescription As String = String.Empty
                    Try
                        ' Builds text like " (Block - DDv name - DDe name)", including each
                        ' dimension part only when it is set; on any failure the column header
                        ' alone is used.
                        CubeDescription = " (" & oStm.oLay.Block(spreadCol.blk).nam
                        If oStm.oLay.Block(spreadCol.blk).DDv <> 0 Then
                            CubeDescription = CubeDescription & " - " & oStm.oDtb.DDv(oStm.oLay.Block(spreadCol.blk).DDv).est
                        End If
                        If oStm.oLay.Block(spreadCol.blk).DDe <> 0 Then
                            CubeDescription = CubeDescription & " - " & oStm.oDtb.DDe(oStm.oLay.Block(spreadCol.blk).DDe).est
                        End If
                        CubeDescription = CubeDescription & ")"
                    Catch ex As Exception
                        CubeDescription = spreadCol.hdn
                    End Try

                    ' building the coordinates (as corresponding entity element description)
                    Dim CoordinatesDescription As String = spreadCol.edes & ", " & oStm.oLay.SpreadRatStr(abc.Row)
                    Try
                        Dim pos As Integer = rowAttr.EntityOrdinalPosition
                        ' Walks up from the changed row and stops at the first row with ordinal 0,
                        ' adding each LTVGtype 0 row whose ordinal is below the last one added.
                        ' Example: ordinals 3 (changed), 3, 2, 2, 1, 0 add the nearest 2, then the
                        ' 1, then stop.
                        For crow As Integer = abc.Row To 0 Step -1
                            If Answer.SpreadRowAttributes(crow).EntityOrdinalPosition = 0 Then Exit For
                            If Answer.SpreadRowAttributes(crow).LTVGtype = 0 AndAlso Answer.SpreadRowAttributes(crow).EntityOrdinalPosition < pos Then
                                CoordinatesDescription &= ", " & Answer.SpreadRowAttributes(crow).ElementDescription
                                pos = Answer.SpreadRowAttributes(crow).EntityOrdinalPosition
                            End If
                        Next
                    Catch ex As Exception
                        CoordinatesDescription = spreadCol.edes & ", " & oStm.oLay.SpreadRatStr(abc.Row)
                    End Try

                    ' if drilldown is on we add the drill path
                    Try
                        ' The drill path lists the current element of every page entity; errors
                        ' here only drop this part.
                        If cliLay.EntitiesByPage.Count <> 0 Then
                            CoordinatesDescription &= vbTab & " Drill Path: "
                            For Each page As BoardSharedStructures.LayoutEntityByPage In cliLay.EntitiesByPage
                                CoordinatesDescription &= page.CurrentElementDescription & ", "
                            Next
                        End If
                    Catch ex As Exception
                    End Try

                    Dim CubeName As String = cliLay.DatabaseName
                    Try
                        For Each sel As BoardSharedStructures.UserSelection In Request.ClientFilters.Selections(CubeName)
                            If sel.ElementsList.Count <> 0 Then
                                CoordinatesDescription &= vbTab & " Selections on db " & CubeName & " - Entity: " & sel.EntityIdx & ", elements: "
                                ' At most K_MAX_STATUS_LIST + 1 elements are listed, and "..."
                                ' follows once the element at index K_MAX_STATUS_LIST has been
                                ' written.
                                For i As Integer = 0 To Math.Min(sel.ElementsList.Count - 1, K_MAX_STATUS_LIST)
                                    CoordinatesDescription &= sel.ElementsList(i).ElementIdx & ", "
                                    If i = K_MAX_STATUS_LIST Then
                                        CoordinatesDescription &= "..."
                                    End If
                                Next
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                    Try
                        ' Pager filters on the same database are listed the same way as
                        ' selections.
                        For Each sel As BoardSharedStructures.UserSelection In Request.ClientFilters.Pages(CubeName)
                            If sel.ElementsList.Count <> 0 Then
                                CoordinatesDescription &= vbTab & " Pagers on db " & CubeName & " - Entity: " & sel.EntityIdx & ", elements: "
                                For i As Integer = 0 To Math.Min(sel.ElementsList.Count - 1, K_MAX_STATUS_LIST)
                                    CoordinatesDescription &= sel.ElementsList(i).ElementIdx & ", "
                                    If i = K_MAX_STATUS_LIST Then
                                        CoordinatesDescription &= "..."
                                    End If
                                Next
                            End If
                        Next
                    Catch ex As Exception
                    End Try


                    ' One tab-separated line per changed cell: time, user, old and new value, cube
                    ' and coordinates.
                    BoardUtilities.BoardAsyncLogger.Log(filename, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "User: " & oStm.oUsr.UserNameAuthenticated & vbTab & "Original Value: " & abc.OldValue.ToString & vbTab & "New Value: " & abc.NewValue.ToString & vbTab & "Cube: " & spreadCol.hdn & CubeDescription & vbTab & "Coordinates: " & CoordinatesDescription, False)
                Catch ex As Exception
                    BoardUtilities.BoardAsyncLogger.Log(filename, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - Error logging dataentry for User: " & oStm.oUsr.UserNameAuthenticated, False)
                End Try


            Next
        End If

        ' Security coordinates are reloaded only when database security is active and the database
        ' name starts with "~".
        If BEng_DB.DTBsSecurityActive Then
            If oStm.oDtb.DbNam.StartsWith("~") Then
                NetSecurity.SecurityReloadCoordinatesEX(oStm)
            End If
        End If

        Z_Users.ServerResponseFinalize(Answer, oStm.oUsr)
        NETDataEntry = Answer

    End Function

    Public Sub FreeMyLayout(ByVal HereLay As TYPES_Layout.LayoutType, Optional ByVal IsDataFlow As Boolean = False)

        ' Only Busy is reset; HereLay is passed ByVal, so setting it to Nothing clears just the
        ' local copy and not the caller's reference.
        HereLay.Busy = False

        HereLay = Nothing

    End Sub
    ''' <summary>
    ''' Makes sure oStm has an EngAlg and returns a new LayoutType initialised from the field count,
    ''' MAPSnr0 and the running job; it does not store the layout in oStm, so the caller must assign
    ''' it.
    ''' </summary>
    Public Function GetMyLayout(ByRef oStm As COMMON_TYPES_NET.oStmType, ByVal h_FLD_NR As Integer) As LayoutType

        If IsNothing(oStm.EngAlg) Then
            oStm.EngAlg = New ComputeClass()
        End If

        Dim HereLay As New LayoutType
        HereLay.Initialize(h_FLD_NR, oStm.oDtb.MAPSnr0, oStm.SessionDTB.oJob.JOBrunning)

        Return HereLay

    End Function
#End Region

End Module
