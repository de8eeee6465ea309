' Compiled only when CLIENTONLY is OFF, as set here. Applies a client's changed spreadsheet cells
' to the current layout's cubes and returns the refreshed grid. ExecDataEntry0 pushes the layout's
' selections and resolves reverse rules by re-entering itself once per derived cell as a
' subroutine. It then sends the change either to the single-cell based-on path or to the general
' path, and both fill ValNew, write each cell through ExecDataEntrySubLogic and save through
' RGA_01.DoEntrySave. oStm.oLay is shared mutable state: the based-on path swaps in a temporary
' one-block layout, and the top-level call restores its saved layout before building the response
' and aligning the cubes collected in CubeIdxs.
#Const CLIENTONLY = "OFF"
#If CLIENTONLY = "OFF" Then
Imports BoardSharedStructures
Imports BoardUtilities

Partial Module NetInterface

    ''' <summary>
    ''' Interprets entry in Basket
    ''' </summary>
    Public Function ExecDataEntry0(ByVal oStm As oStmType, ByVal Request As ClientRequestWithFilters, ByVal CellChanged() As SpreadCellChangedClass, ByVal IsSubroutine As Boolean, Optional ByVal AlignCubes As Boolean = True, Optional ByVal AvoidExecLayout As Boolean = False) As LayoutResponse
        Const ProcName As String = "ExecDataEntry0"
        Dim j As Integer
        ' Collects, without duplicates, the index of every cube written by ExecDataEntrySubLogic
        ' during this call.
        Dim CubeIdxs As New System.Collections.Generic.List(Of Integer)
        Dim Response As New LayoutResponse
        Dim OldLayout As TYPES_Layout.LayoutType

        ' Top-level calls only: each selection whose entity maps to a positive entity-table entry
        ' is selected, kept and pushed, so entry is scoped to it.
        If Not IsSubroutine AndAlso Not IsNothing(oStm.oLay.LaySelect) AndAlso oStm.oLay.LaySelect.Count > 0 Then
            For Each tmpSel As UserSelection In oStm.oLay.LaySelect
                If oStm.oDtb.EntTbl(tmpSel.EntityIdx) > 0 Then
                    oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(tmpSel.EntityIdx)
                    CheckSelSet(oStm, 8, 0)
                    SelKeepList(oStm, tmpSel, UserSelectionMode.Keep)
                    SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
                End If
            Next
            ' When security is applied late, its kept selection is pushed as one more layer.
            If ApplySecurityLater(oStm) Then
                SctSelKeepAll(oStm)
                SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
            End If
        End If

        ' Captured before any branch can replace oStm.oLay, so Errexit can put it back.
        OldLayout = oStm.oLay

        Dim ReverseCalcDone As Boolean
        ' Inside recursive calls reverse rules run only when ReverseRulesRecursionEnabled is set;
        ' without it the recursion below stops after one level.
        If Not IsSubroutine OrElse DB10params.ReverseRulesRecursionEnabled Then 'no action ReverseRules for Lookup or DataInput?
            If Not IsNothing(oStm.oLay.oRul) AndAlso oStm.oLay.oRul.IsReverseFound Then
                Dim ResolvedReverseCells As New System.Collections.Generic.List(Of SpreadCellChangedClass)
                ReverseCalcDone = DoRulesReverse(oStm, CellChanged, False, ResolvedReverseCells)
                For Each NewlyChangedCell As SpreadCellChangedClass In ResolvedReverseCells
                    Dim CellChangedArr(0) As SpreadCellChangedClass
                    CellChangedArr(0) = NewlyChangedCell
                    ' Each cell derived by the reverse rules is entered alone as a subroutine
                    ' call, which returns before the response and alignment steps.
                    ExecDataEntry0(oStm, Nothing, CellChangedArr, True, AlignCubes, AvoidExecLayout:=False)
                Next
            End If
        End If

        ' The based-on path needs exactly one cell with a source cube name; any other count, or an
        ' empty name, uses the general path.
        Dim IsBasedOnOK As Boolean = CellChanged.Count = 1 AndAlso Not String.IsNullOrEmpty(CellChanged(0).BasedOnCubeName)
        If IsBasedOnOK Then
            If Not ExecDataEntryBasedOn(oStm, CellChanged(0), CubeIdxs, IsSubroutine) Then GoTo Errexit
            ' CellChanged(0) is passed ByRef and the helper restores its clone on exit, so Row
            ' here is the caller's original row.
            If IsSubroutine AndAlso CellChanged(0).Row < 0 Then
                Return Nothing
            End If
        Else
            Dim CalcAllBlocks As Boolean = Not IsSubroutine And Not ReverseCalcDone ' Time-consuming a lot, avoid when Lookup changes cells (for lookup, cell is changed in preview, so it's not needed)
            If Not ExecDataEntrySplitSplat(oStm, CellChanged, CubeIdxs, IsSubroutine, CalcAllBlocks) Then GoTo Errexit
        End If
        ' Subroutine calls and callers skipping the layout run return here, without restoring the
        ' saved layout or building a response.
        If IsSubroutine OrElse AvoidExecLayout Then Return Nothing

' Reached on success and when a helper returns False, so a failed entry still returns the grid
' rebuilt from the saved layout.
Errexit:
        oStm.oLay = OldLayout

        ' After a based-on entry, a reverse-rule pass or a layout flagged DDvEntryTwice, all
        ' blocks are reloaded (no block list).
        If IsBasedOnOK OrElse ReverseCalcDone OrElse oStm.oLay.DDvEntryTwice Then
            Call BLK_00.Lancio(oStm, oStm.oLay.OBJtype, 1, True, False, Nothing, True, False, False, False, False)  'riaggancio tutte le variabili
        End If

        oStm.oLay.LancioRunning = -1
        oStm.oLay.LancioBreak = 0
        oStm.oLay.DirtyValues = False
        For j = 1 To oStm.oLay.BlockNr
            oStm.oLay.Block(j).DirtyValues = False
        Next

        ' SpreadGetHorizontal fills CellsInfo while returning the values; BuildCellsInfo then
        ' copies it into the response.
        Dim CellsInfo As New Dictionary(Of TypedPairFast(Of Integer, Integer), CellInfo)
        Response.Values = SpreadGetHorizontal(oStm, CellsInfo)
        BuildCellsInfo(CellsInfo, Response.CellsInfo)

        Response.SpreadColAttributes = SpreadAttColGet(oStm)
        Response.SpreadRowAttributes = SpreadAttRowGet(oStm)

        ' Layouts without entry outside a running job, except oSTO objects, shrink their row table
        ' to one slot and zero the row count once values are read.
        If Not oStm.oLay.AllowEntry And Not oStm.SessionDTB.oJob.JOBrunning And (oStm.oLay.OBJtype <> "oSTO") Then
            ReDim oStm.oLay.ValuesROW(0)
            oStm.oLay.ValuesRN = 0
        End If

        oStm.oLay.LancioRunning = 0
        oStm.oLay.LancioBreak = 0

        ' The last argument is True only when DataEntryAsyncMode is off.
        If AlignCubes Then AlignListOfCubeIdx(oStm, CubeIdxs, True, False, Not DB10params.DataEntryAsyncMode)

        Return Response
    End Function

    ''' <summary>
    ''' Returns False on any exception so ExecDataEntry0 jumps straight to its restore step.
    ''' </summary>
    Private Function ExecDataEntrySplitSplat(ByVal oStm As oStmType, ByVal CellChanged() As SpreadCellChangedClass, ByRef CubeIdxs As List(Of Integer), ByVal IsSubroutine As Boolean, ByVal CalcAllBlocks As Boolean) As Boolean
        Const ProcName As String = "ExecDataEntrySplitSplat"
        Try
            Dim j As Integer
            Dim HasAttachedRule As Boolean
            Dim BlocksUsed As List(Of Short) = Nothing
            ' A block with UseIt 2 or without EntryFis means rule logic is attached; BlocksUsed
            ' gets one entry per cell, repeats included.
            Try
                For j = 0 To UBound(CellChanged)
                    Dim k As Short = oStm.oLay.GetBlockFromSpreadCell(CellChanged(j))
                    If oStm.oLay.Block(k).UseIt = 2 OrElse Not oStm.oLay.Block(k).EntryFis Then HasAttachedRule = True
                    If IsNothing(BlocksUsed) Then BlocksUsed = New List(Of Short)
                    BlocksUsed.Add(k)
                Next
            Catch ex As Exception
                ' If any cell cannot be mapped the block list is dropped so later steps cover
                ' every block; HasAttachedRule keeps whatever was set before the failure.
                BlocksUsed = Nothing
            End Try
            If Not oStm.oLay.IsInUserCache Then BlocksUsed = Nothing 'optimizes BLK_00.Lancio
            Call BLK_00.Lancio(oStm, oStm.oLay.OBJtype, 1, True, False, BlocksUsed, True, False, False, False, False)

            'entry the values (Val-To and Val-Rat)
            oStm.oLay.AllowEntry = True
            ' Rule logic is enabled only when a mapped block needed it.
            oStm.oLay.AllowLogicEntry = HasAttachedRule
            oStm.oLay.DirtyValues = True
            oStm.oLay.ValNew = New ValuesJtype(oStm.oLay, BlocksUsed)

            ' ValRat spans all ValuesN rows and ValuesCN columns and is built only when rule logic
            ' applies.
            If HasAttachedRule Then oStm.oLay.ValRat = New ValuesJtype(oStm.oLay.ValuesN._Rows, oStm.oLay.ValuesCN, oStm.oLay, True)

            For j = 0 To UBound(CellChanged)
                ExecDataEntrySubLogic(oStm, CellChanged(j), CubeIdxs, IsSubroutine)
            Next

            ' CalcAllBlocks comes from ExecDataEntry0, where it is False for subroutine calls and
            ' after reverse rules.
            Call RGA_01.DoEntrySave(oStm, False, False, BlocksUsed, CalcAllBlocks, Nothing)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Based on entry for a single cell: only one data entry may be assigned
    ''' </summary>
    Private Function ExecDataEntryBasedOn(ByVal oStm As oStmType, ByRef ThisCellChanged As SpreadCellChangedClass, ByRef CubeIdxs As List(Of Integer), ByVal IsSubroutine As Boolean) As Boolean
        Const ProcName As String = "ExecDataEntryBasedOn"
        Dim BlksArr As List(Of Short) = Nothing
        If Not String.IsNullOrEmpty(ThisCellChanged.BasedOnCubeName) Then
            ' The layout and a clone of the cell are saved so Finally can restore both on every
            ' exit.
            Dim Basedon_SpreadLayout_err As TYPES_Layout.LayoutType = oStm.oLay
            Dim CellChanged_Backup As SpreadCellChangedClass = Cloner.Clone(ThisCellChanged)
            Try
                ' Destination block is found via column, category, block; if that lookup fails the
                ' entry is skipped with True, yet Finally still restores and pops.
                Try
                    Dim DestinationCol As Int32 = ThisCellChanged.Col
                    Dim DestinationCat As Int32 = oStm.oLay.SpreadCat(DestinationCol)
                    Dim DestinationBlk As Int16 = oStm.oLay.ValuesCOL(DestinationCat).blk
                    If IsNothing(BlksArr) Then BlksArr = New List(Of Short)
                    BlksArr.Add(DestinationBlk)
                    If IsNothing(BlksArr) Then Return True
                Catch ex As Exception
                    BlksArr = Nothing
                    Return True
                End Try
                Call Lancio(oStm, oStm.oLay.OBJtype, 1, True, True, BlksArr, True, False, False, False, True)

                ' A cell that cannot be kept in the selection raises an error that ExecDataEntry0
                ' does not catch.
                If Not SelKeepThisDViewCell(oStm, ThisCellChanged) Then Throw New BoardServerException(BoardErrorCodes.NoValueInSelOutpWEoSTO)
                ' Leaves oStm.oLay as a one-block layout and the cell redirected to its row 1,
                ' column 2, so the steps below work on that layout.
                ExecDataEntryBasedOnDo(oStm, ThisCellChanged)

                oStm.oLay.AllowEntry = True
                oStm.oLay.AllowLogicEntry = -1
                oStm.oLay.DirtyValues = True
                ' Both buffers span the full row and column ranges, since no block list is used
                ' here.
                oStm.oLay.ValNew = New ValuesJtype(oStm.oLay.ValuesN._Rows, oStm.oLay.ValuesCN, oStm.oLay, True)
                oStm.oLay.ValRat = New ValuesJtype(oStm.oLay.ValuesN._Rows, oStm.oLay.ValuesCN, oStm.oLay, True)
                ExecDataEntrySubLogic(oStm, ThisCellChanged, CubeIdxs, IsSubroutine)

                'BEng.DoEntrySave doesn't save for BasedOn: so we need to do it here
                Call RGA_01.DoEntrySave(oStm, False, True, Nothing, True, Nothing)
                Return True
            Catch ex As Exception
                Throw
            Finally 'restore
                ThisCellChanged = CellChanged_Backup
                oStm.oLay = Basedon_SpreadLayout_err
                SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)
            End Try
        End If
        ' Reached only with an empty source name; Nothing converts to False.
        Return Nothing
    End Function

    ''' <summary>
    ''' Based on entry for a single cell: only one data entry may be assigned
    ''' </summary>
    Private Function ExecDataEntryBasedOnDo(ByVal oStm As oStmType, ByRef ThisCellChanged As SpreadCellChangedClass) As Boolean
        Const ProcName As String = "ExecDataEntryBasedOnDo"
        Try
            Dim Dst_Label As Object
            Dim DestinationCol As Int32 = ThisCellChanged.Col
            Dim DestinationCat As Int32 = oStm.oLay.SpreadCat(DestinationCol)
            ' Holds the destination block number, used below as an index into Block.
            Dst_Label = oStm.oLay.ValuesCOL(DestinationCat).blk
            oStm.oLay.EntrySaving = True
            ' Links the largest cube matching the source name to the largest matching the
            ' destination block name, honouring the previous-year flag; False rejects the entry.
            If Not JOB_02.JOB02setBeqA(oStm, BEng_DD.GetBiggestDDvByNam(oStm.oDtb, ThisCellChanged.BasedOnCubeName), BEng_DD.GetBiggestDDvByNam(oStm.oDtb, oStm.oLay.Block(Dst_Label).nam), ThisCellChanged.BasedOnPreviousYear) Then Throw New BoardServerException(BoardErrorCodes.NoValueInSelOutpWEoSTO)
            ' A one-block layout on the destination cube, with factor 1 so values are not rescaled
            ' and no period shift or block function.
            Dim oSctTable As TYPES_Layout.LayoutType = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
            oSctTable.BlockNr = 1
            oSctTable.AllowEntry = True
            oSctTable.AllowLogicEntry = -1
            ReDim oSctTable.Block(1)
            With oSctTable.Block(1)
                .Initialize()
                .nam = (oStm.oLay.Block(Dst_Label).nam)
                .DDv = oStm.oLay.Block(Dst_Label).DDv
                .AllowEntry = True
                .factor = 1
                .tipo = 1
                .pyear = 0
                .BlockFunction = 0
                .FiscalYear = 0
            End With
            oStm.oLay = oSctTable
            Call BLK_00.Lancio(oStm, oStm.oLay.OBJtype, 1, True, True, Nothing, True, False, False, False, False)
            ' Grid row 2 points at the best-matching values row; its column 2 value must be
            ' present and nonzero to base the entry on.
            Dim RowOfBestMtcYr As Int32 = oStm.oLay.ValuesROW(2).Vrow
            If IsNothing(oSctTable.ValuesN(RowOfBestMtcYr, 2)) OrElse oSctTable.ValuesN(RowOfBestMtcYr, 2) = 0 Then
                Throw New BoardServerException(BoardErrorCodes.NoValueInSelOutpWEoSTO)
            End If
            ' The found value becomes OldValue for the 1% consistency check in
            ' ExecDataEntrySubLogic.
            ThisCellChanged.Row = 1
            ThisCellChanged.Col = 2
            ThisCellChanged.OldValue = oSctTable.ValuesN(RowOfBestMtcYr, 2)
            Return True
        Catch ex As Exception
            ' Every failure here, including the checks above, surfaces as the same
            ' NoValueInSelOutpWEoSTO error.
            Throw New BoardServerException(BoardErrorCodes.NoValueInSelOutpWEoSTO)
        Finally
            oStm.oLay.EntrySaving = False
        End Try
    End Function

    Private Sub ExecDataEntrySubLogic(ByVal oStm As oStmType, ByRef ThisCellChanged As SpreadCellChangedClass, ByRef CubeIdxs As List(Of Integer), ByVal IsSubroutine As Boolean)
        Const _PROCEDURE_ As String = "BEng.NetInterface.ExecDataEntrySubLogic"
        Dim SpreadRow As Int32 = ThisCellChanged.Row
        Dim SpreadCol As Int32 = ThisCellChanged.Col
        ' With no entities down and several blocks the client's column is shifted right by one,
        ' e.g. column 2 is mapped through SpreadCat(3).
        If oStm.oLay.EntsDwnNr = 0 AndAlso 1 < oStm.oLay.BlockNr Then SpreadCol += 1
        Dim WorkRowN As Int32 = oStm.oLay.SpreadRatLng(oSpreadlng.RowInValues, SpreadRow)
        Dim DstCat As Int32 = oStm.oLay.SpreadCat(SpreadCol)
        Dim Dst_BLKnr As Int16 = oStm.oLay.ValuesCOL(DstCat).blk
        oStm.oLay.Block(Dst_BLKnr).AllowEntry = True
        oStm.oLay.Block(Dst_BLKnr).DirtyValues = True
        If 0 < oStm.oLay.Block(Dst_BLKnr).DDv Then 'aggiornamento di alcuni database per le LookUp delle afFtc_11
            If Not CubeIdxs.Contains(oStm.oDtb.DDv(oStm.oLay.Block(Dst_BLKnr).DDv).idx) Then CubeIdxs.Add(oStm.oDtb.DDv(oStm.oLay.Block(Dst_BLKnr).DDv).idx)
        End If
        If oStm.oLay.Block(Dst_BLKnr).AllowEntry Then
            ' Header cells are skipped: rows above 1, or row 1 only when there are no down or
            ' across entities, and columns above 1.
            If (SpreadRow > 1 Or (SpreadRow = 1 And (oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr) = 0)) And 1 < SpreadCol Then
                ' Only blocks without EntryFis check the old value; a DBNull old value goes
                ' straight to the write.
                If (Not oStm.oLay.Block(Dst_BLKnr).EntryFis) AndAlso Not IsDBNull(ThisCellChanged.OldValue) Then
                    If Not (Not IsNothing(ThisCellChanged.OldValue) AndAlso IsNumeric(ThisCellChanged.OldValue)) Then ThisCellChanged.OldValue = 0

                    ' A current value that is present but evaluates to 0 ends this cell without
                    ' writing anything.
                    If Not IsNothing(oStm.oLay.ValuesN(WorkRowN, DstCat)) AndAlso Val(oStm.oLay.ValuesN(WorkRowN, DstCat)) = 0 Then Exit Sub

                    ' Both values are scaled by the block factor; if the multiplication fails they
                    ' stay unscaled.
                    If oStm.oLay.Block(Dst_BLKnr).factor <> 1 Then
                        Try
                            ThisCellChanged.OldValue = ThisCellChanged.OldValue * oStm.oLay.Block(Dst_BLKnr).factor
                            ThisCellChanged.NewValue = ThisCellChanged.NewValue * oStm.oLay.Block(Dst_BLKnr).factor
                        Catch ex As Exception
                        End Try
                    End If

                    ' Applies only to top-level entries, with oLaysAvoidSavingDone unset and
                    ' IsMyComputer off.
                    If Not oStm.oUsr.oLaysAvoidSavingDone AndAlso Not IsSubroutine AndAlso Not IsMyComputer Then
                        'reverse controlls take place only at save, not at calc
                        If Not IsNothing(oStm.oLay.ValuesN(WorkRowN, DstCat)) And Not IsNothing(ThisCellChanged.OldValue) Then
                            ' For cube types below 5 the current value must be within 1% of the
                            ' old one: current 100 against old 99 gives about 0.0101 and throws,
                            ' against old 99.5 gives 0.005 and passes.
                            If oStm.oDtb.DDv(oStm.oLay.Block(Dst_BLKnr).DDv).typ < 5 AndAlso Not (Math.Abs(1 - (oStm.oLay.ValuesN(WorkRowN, DstCat) / ThisCellChanged.OldValue)) < 0.01) Then
                                Throw New BoardServerException(BoardErrorCodes.NoValueInSelOutpWEoSTO)
                            End If
                        End If
                    End If
                End If
                ' ValNew holds the new value at the mapped values row and category for DoEntrySave
                ' to store.
                oStm.oLay.ValNew(WorkRowN, DstCat) = ThisCellChanged.NewValue

                If 0 < oStm.oLay.Block(Dst_BLKnr).DDv Then
                    If oStm.oDtb.DDv(oStm.oLay.Block(Dst_BLKnr).DDv).tenMode = 0 Then oStm.oDtb.DDv(oStm.oLay.Block(Dst_BLKnr).DDv).InRAM = True
                End If
                ' Under a comma decimal separator, numeric-type cells are rewritten as the Double
                ' returned by Val.
                If wbDecChar = Asc(",") AndAlso oStm.oDtb.DDv(oStm.oLay.Block(Dst_BLKnr).DDv).typ < 5 AndAlso Not oStm.oLay.ValNew.GetIsNothingALL(WorkRowN, DstCat) Then oStm.oLay.ValNew(WorkRowN, DstCat) = CDbl(Val(oStm.oLay.ValNew(WorkRowN, DstCat)))
            End If
        End If
    End Sub

End Module
#End If
