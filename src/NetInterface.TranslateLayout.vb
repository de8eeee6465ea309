' Turns client-side layout, page-bar and drill-through requests into the server's session state
' and SQL. TranslateLayout fills oStm.oLay from a CoreLayout: view flags, filters, sort, blocks
' from TranslateLayoutBlock, Nexel block links and entity groups. Page entities that are not
' drill-back links go into oStm.SessionDTB.oScr.Ents. TranslateDynabar also appends page entries
' to that same oScr.Ents list and returns the selections it cannot express there. NetDrillThrough
' applies a request's selection, then appends the selected codes of each partly selected entity to
' a read protocol's SELECT before running it.
#If Not NET_40 Then
Partial Module NetInterface

    ''' <summary>
    ''' An entity counts as filtered only when its Instat (selected elements) is below its ItemNr
    ''' (all elements). For each filtered entity the selected codes are gathered and appended to the
    ''' protocol's sqlSelect. A single selected element gives "expr = 'code'"; more than one gives
    ''' "expr IN('a', 'b')". The statement then runs through BDB_DrlChk.
    ''' </summary>
    Function NetDrillThrough(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal Request As BoardSharedStructures.ClientRequestWithFilters,
      ByVal ProtocolIdxClientSide As Integer, ByVal ProtocolTypeClientSide As BoardUtilities.DataReadProtocolType, ByVal IgnoreMoreAggregateEntities As Boolean) As DataTable

        ' The argument is overwritten, so whenever any filter is found the related-entity pass
        ' below runs, whatever the caller passed.
        IgnoreMoreAggregateEntities = True

        Dim rDtable As Data.DataTable
        Dim EntityHasFilters() As Boolean
        Dim EntityFilters() As String
        Dim EntityFilterIsSingle() As Boolean
        Dim WhereClauseNeeded As Boolean
        Dim iDde As Short
        Dim ProtocolIdxPublished As Integer
        Dim CodeValue, WhereClause As String
        Dim I As Integer

        ' Must run first: it sets the session selection that Instat and SelStatusQuery read below.
        SelectModule.AnswerSel(oStm, Request, Nothing, Nothing, True, 0)

        ' Sized DDeNr so entity numbers 1..DDeNr index the arrays directly; slot 0 is unused.
        ReDim EntityHasFilters(oStm.oDtb.DDeNr)
        ReDim EntityFilters(oStm.oDtb.DDeNr)
        ReDim EntityFilterIsSingle(oStm.oDtb.DDeNr)
        ProtocolIdxPublished = DReadProtocols.GetProtocolIdxServerSide(ProtocolTypeClientSide, ProtocolIdxClientSide)
        Dim oProt As DReadProtocol = DReadProtocols.LoadProtocol(oStm, ProtocolIdxPublished)
        ' Only Date and Code fields can filter. Their entity is found by field name and mapped
        ' through EntTbl to a DDe number. The field's sqlexpB becomes the left side of the
        ' condition, with " = " appended only when exactly one element is selected.
        For Each oFld As DReadField In oProt.Field
            If oFld.tipo = "Date" Or oFld.tipo = "Code" Then
                oFld.nidx = Z_Common.GetEntityIdxFromName(oStm, oFld.name)
                iDde = oStm.oDtb.EntTbl(oFld.nidx)
                If oStm.SessionDTB.oEnt(iDde).Instat < oStm.oDtb.DDe(iDde).ItemNr Then
                    WhereClauseNeeded = True
                    EntityHasFilters(iDde) = True
                    If oStm.SessionDTB.oEnt(iDde).Instat = 1 Then
                        EntityFilterIsSingle(iDde) = True
                        EntityFilters(iDde) = Trim(oFld.sqlexpB) & " = "
                    Else
                        EntityFilterIsSingle(iDde) = False
                        EntityFilters(iDde) = Trim(oFld.sqlexpB)
                    End If
                End If
            End If
        Next
        ' For each relationship, when both its idxl entity and its idxm entity are filtered, the
        ' idxm filter is dropped, so that pair contributes only the idxl side's condition to the
        ' SQL.
        If WhereClauseNeeded And IgnoreMoreAggregateEntities Then
            For iRdn As Short = 1 To oStm.oDtb.DDrNr
                Dim low As Short = oStm.oDtb.EntTbl(oStm.oDtb.DDr(iRdn).idxl)
                Dim high As Short = oStm.oDtb.EntTbl(oStm.oDtb.DDr(iRdn).idxm)
                If EntityHasFilters(low) And EntityHasFilters(high) Then EntityHasFilters(high) = False
            Next
        End If

        If WhereClauseNeeded Then
            ' A plain lowercase substring search for "where " anywhere in the statement decides
            ' whether the existing clause is extended with " and " or a new WHERE is started.
            If InStr(oProt.sqlSelect.ToLower, "where ") = 0 Then
                WhereClause = oProt.sqlSelect & " where "
            Else
                WhereClause = oProt.sqlSelect & " and "
            End If

            For iDde = 1 To oStm.oDtb.DDeNr
                If EntityHasFilters(iDde) Then
                    Dim StringToBeParsed = String.Empty
                    ' Switches the entity to its idx index so BIdxSeek can position on element I;
                    ' NoMatch is checked before the code is read.
                    oStm.SessionDTB.oEnt(iDde).Index = TYPES_DB.ENTindexEnum.idx
                    For I = oStm.oDtb.DDe(iDde).xMin To oStm.oDtb.DDe(iDde).xMax
                        If SelectModule.SelStatusQuery(oStm, iDde, I) Then
                            oStm.oDtb.ENT(iDde).BIdxSeek(oStm, I)
                            If Not oStm.SessionDTB.oEnt(iDde).NoMatch Then

                                CodeValue = Trim(oStm.oDtb.ENT(iDde).B_CodeGet(oStm))
                                If EntityFilterIsSingle(iDde) Then
                                    ' Single quotes inside a code are doubled, so a code AB'C is
                                    ' written as 'AB''C'.
                                    StringToBeParsed = StringToBeParsed & "'" & Trim(CodeValue).Replace("'", "''") & "'"
                                Else
                                    ' Each value is prefixed with ", " while building the list;
                                    ' the first two characters are cut off once the loop ends.
                                    StringToBeParsed = StringToBeParsed & ", '" & CodeValue.Replace("'", "''") & "'"
                                End If
                            End If
                        End If
                    Next I

                    If EntityFilterIsSingle(iDde) Then
                        EntityFilters(iDde) = EntityFilters(iDde) & StringToBeParsed
                    Else
                        ' Mid from position 3 drops the leading ", ". Example: ", 'A', 'B'" has
                        ' length 10, so Mid(s, 3, 8) gives "'A', 'B'" and the condition becomes
                        ' "expr IN('A', 'B')".
                        EntityFilters(iDde) = EntityFilters(iDde) & " IN(" & Mid$(StringToBeParsed, 3, Len(StringToBeParsed) - 2) & ")"
                    End If
                    ' Every condition is followed by " and "; the trailing five characters are
                    ' removed after the loop.
                    WhereClause = WhereClause & EntityFilters(iDde) & " and "
                End If

            Next iDde
            ' Example: "select * from t where x = 'A' and " loses its final " and " and becomes
            ' "select * from t where x = 'A'".
            oProt.sqlSelect = Trim(Left$(WhereClause, Len(WhereClause) - 5))
        End If

        ' Runs the protocol with the rewritten sqlSelect; when tracing is on, the final statement
        ' is logged afterwards.
        rDtable = BEng_DB.BDB_DrlChk(oStm, oProt, False)
        If oStm.oDtb.TraceOn Then
            ExecLayoutTrace(oStm, oProt.sqlSelect)
        End If
        Return rDtable

    End Function

    ''' <summary>
    ''' Splits page-bar selections into two sets. Selections with more than one element are returned
    ''' unchanged. A roll-up entity with exactly one element is returned as the set
    ''' ConsolidationArrayElementsPAGE yields for it. Every other selection becomes a group-3 entry
    ''' appended to oScr.Ents. The ByRef list is only read.
    ''' </summary>
    Function TranslateDynabar(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef CurrentDynaBar As List(Of BoardSharedStructures.UserSelection)) As List(Of BoardSharedStructures.UserSelection)

        Dim ChosenDynaBar As New List(Of BoardSharedStructures.UserSelection)
        Dim currentAggregatedEntElements As BoardSharedStructures.UserSelection = Nothing

        ' Both flags are reset on each call, but EntsNr is not, so new entries are appended after
        ' those already in oScr.Ents.
        oStm.SessionDTB.oScr.G3noAll = False
        oStm.SessionDTB.oScr.EntsClicked = 0
        If IsNothing(CurrentDynaBar) = False Then
            For Each layent In CurrentDynaBar
                Dim DDe As Short = 0
                currentAggregatedEntElements = Nothing
                ' For a numeric value, comparing with Nothing means comparing with zero. An entity
                ' index of 0, or an EntTbl result of 0, therefore skips the roll-up check and
                ' leaves DDe at 0.
                If layent.EntityIdx <> Nothing Then
                    DDe = oStm.oDtb.EntTbl(layent.EntityIdx)
                    If DDe <> Nothing Then
                        If oStm.oDtb.DDe(DDe).IsRollUp = 1 AndAlso IsNothing(layent.ElementsList) = False AndAlso (layent.ElementsList.Count = 1) Then 'BOARD SSS
                            currentAggregatedEntElements = RULES_00.ConsolidationArrayElementsPAGE(oStm, DDe, CInt(layent.ElementsList.Item(0).ElementIdx))
                        End If
                    End If
                End If
                If IsNothing(layent.ElementsList) = False AndAlso (layent.ElementsList.Count > 1) Then
                    ChosenDynaBar.Add(layent)
                Else
                    ' A roll-up replacement takes precedence over registering the entity as a page
                    ' entry.
                    If IsNothing(currentAggregatedEntElements) = False Then
                        ChosenDynaBar.Add(currentAggregatedEntElements)
                    Else
                        oStm.SessionDTB.oScr.EntsNr += 1
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).Grp = 3
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).idx = layent.EntityIdx
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).DDe = DDe
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).G3noAll = layent.PagerNoAll
                        ' Screen-level G3noAll becomes True if any registered entry has PagerNoAll
                        ' or a non-zero PagerPeriod.
                        If layent.PagerNoAll = True Then
                            oStm.SessionDTB.oScr.G3noAll = True 'IndexersONLY
                        End If
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).G3period = CInt(layent.PagerPeriod)
                        If layent.PagerPeriod <> Nothing Then oStm.SessionDTB.oScr.G3noAll = True

                        ' Only the first element is read. Its index becomes CurIdx when positive,
                        ' and a Clicked selection marks this slot as EntsClicked.
                        If IsNothing(layent.ElementsList) = False AndAlso layent.ElementsList.Count = 1 Then
                            For Each laye In layent.ElementsList
                                If laye.ElementIdx > 0 Then
                                    oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).CurIdx = laye.ElementIdx
                                End If
                                Exit For
                            Next
                            If layent.Clicked <> Nothing Then oStm.SessionDTB.oScr.EntsClicked = oStm.SessionDTB.oScr.EntsNr
                        End If
                    End If
                End If
            Next

        End If

        Return ChosenDynaBar

    End Function

    ''' <summary>
    ''' Rebuilds oStm.oLay from the client layout. Client block positions are 0-based and are stored
    ''' here as 1-based (Position + 1), matching the Block array filled from index 1.
    ''' </summary>
    Sub TranslateLayout(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal cliLay As BoardSharedStructures.CoreLayout)

        ' As a constant True, this resets NexelBlkList to Nothing on every call before the block
        ' loop.
        Const FIXED_OUT_TYPE As Boolean = True

        Dim itemp, iDde, iDdeNr, iNdo As Integer, MultiSwitch As Boolean = True, DwnByRowCheck As Boolean

        With oStm.oLay

            .Initialize(oStm.oDtb.h_FLD_NR, oStm.oDtb.MAPSnr0, oStm.SessionDTB.oJob.JOBrunning)
            .OBJtype = "oSSS"
            .LayTitle = cliLay.Title

            .BlockNr = CShort(cliLay.Blocks.Count)
            .DwnTot = CShort(cliLay.DownTotal)
            ' In data-down layouts rows and columns swap roles, so the show-all flags are crossed;
            ' Case MultiSwitch is Case True.
            .DataDwn = (cliLay.Align = BoardUtilities.AlignDirection.DataDown)
            Select Case .DataDwn
                Case False
                    .RowsShowAll = cliLay.RowShowAll
                    .ColsShowAll = cliLay.ColShowAll
                Case MultiSwitch
                    .RowsShowAll = cliLay.ColShowAll
                    .ColsShowAll = cliLay.RowShowAll
            End Select
            ' Offset encoding, for an offset block at position 2: absolute gives 2 + 1 + 100 =
            ' 103, forward gives 3 and backward gives -3. With no offset block the value is 0.
            If cliLay.DynamicOffsetBlockPosition = Guid.Empty Then
                .TraslaBlk = 0
            Else
                If cliLay.DynamicOffsetIsAbsolute Then
                    .TraslaBlk = cliLay.Blocks(cliLay.DynamicOffsetBlockPosition).Position + 1 + 100
                Else   'A nuova nomenclatura solo A adiacente, bisognerebbe elimare il resto
                    If cliLay.DynamicOffsetIsForth Then
                        .TraslaBlk = cliLay.Blocks(cliLay.DynamicOffsetBlockPosition).Position + 1
                    Else
                        .TraslaBlk = -(cliLay.Blocks(cliLay.DynamicOffsetBlockPosition).Position + 1)
                    End If
                End If
            End If

            Dim tmpInt As Integer
            tmpInt = 0
            Select Case cliLay.RowShowCodeDesc
                Case BoardUtilities.CodeDesc.DescriptionOnly
                    ' The slot is |tmpInt - d|, with d = 1 for data-down. The row setting goes to
                    ' slot 0 normally and slot 1 when data-down. The column setting below does the
                    ' opposite, so both land in RowDisplay with their slots swapped.
                    .RowDisplay(Math.Abs(tmpInt - If(Not .DataDwn, 0, 1))) = EntityDisplay.TextOnly
                Case BoardUtilities.CodeDesc.Code
                    .RowDisplay(Math.Abs(tmpInt - If(Not .DataDwn, 0, 1))) = EntityDisplay.CodeOnly
                Case BoardUtilities.CodeDesc.Both
                    .RowDisplay(Math.Abs(tmpInt - If(Not .DataDwn, 0, 1))) = EntityDisplay.CodeAndText
                Case BoardUtilities.CodeDesc.NoDescNoCode
                    .RowDisplay(Math.Abs(tmpInt - If(Not .DataDwn, 0, 1))) = EntityDisplay.[Nothing]
            End Select
            tmpInt = 1
            Select Case cliLay.ColShowCodeDesc
                Case BoardUtilities.CodeDesc.DescriptionOnly
                    .RowDisplay(Math.Abs(tmpInt - If(Not .DataDwn, 0, 1))) = EntityDisplay.TextOnly
                Case BoardUtilities.CodeDesc.Code
                    .RowDisplay(Math.Abs(tmpInt - If(Not .DataDwn, 0, 1))) = EntityDisplay.CodeOnly
                Case BoardUtilities.CodeDesc.Both
                    .RowDisplay(Math.Abs(tmpInt - If(Not .DataDwn, 0, 1))) = EntityDisplay.CodeAndText
                Case BoardUtilities.CodeDesc.NoDescNoCode
                    .RowDisplay(Math.Abs(tmpInt - If(Not .DataDwn, 0, 1))) = EntityDisplay.[Nothing]
            End Select

            .ClpsMode = CloseBehaviour.No

            .TotPos = 0
            'default value

            .CndOr = False
            'default value
            If cliLay.Filters.Count Then
                ' Only filters tied to a block are kept. A missing minimum or maximum keeps the
                ' same constant -7452985.3 the new filter starts with. CndOr makes the conditions
                ' combine with Or when the client asked for it.
                .CndOr = (cliLay.FiltersAndOr = BoardUtilities.AndOr.Or)
                For Each cliFil In cliLay.Filters
                    If cliFil.ChosenBlock <> Guid.Empty Then
                        Dim layFil As New TYPES_Layout.FilterType
                        layFil.CndBlk = 0
                        layFil.MaxValue = -7452985.3
                        layFil.MinValue = -7452985.3
                        With cliFil
                            layFil.CndBlk = CShort(cliLay.Blocks(cliFil.ChosenBlock).Position + 1)
                            If Not cliFil.MinValue.HasValue Then
                                layFil.MinValue = -7452985.3
                            Else
                                layFil.MinValue = cliFil.MinValue.Value
                            End If
                            If Not cliFil.MaxValue.HasValue Then
                                layFil.MaxValue = -7452985.3
                            Else
                                layFil.MaxValue = cliFil.MaxValue.Value
                            End If
                        End With
                        .Cnd.Add(layFil)
                    End If
                Next
            End If

            ' These defaults stay when no sort block is chosen; otherwise KeepTop, KeepTotals and
            ' direction come from the client sort.
            .SortBlk = 0
            .SortAscend = False
            .KeepTop = 0
            .KeepTotals = False

            If cliLay.Sort.ChosenBlock <> Guid.Empty Then
                With cliLay.Sort
                    oStm.oLay.SortBlk = CShort(cliLay.Blocks(.ChosenBlock).Position + 1)
                    oStm.oLay.KeepTop = .KeepTop
                    oStm.oLay.KeepTotals = .KeepTotals
                    oStm.oLay.SortAscend = .SortDirection = BoardUtilities.AscDesc.Ascending
                End With
            End If

            ReDim .Block(.BlockNr)

            .NexelON = False
            'VALE ANCHE PER CON LA MIGRAZIONE ALLA NUOVA STRUTTURA CHE NON POSSO PIU METTERE A NULL LO STRUTTURATO PER NEXEL
            If FIXED_OUT_TYPE Then
                .NexelBlkList = Nothing
            End If
            .SummaryFunctionNeeded = False

            .CalendarSamePerioAnyBlock = False

            ' Each block is built from the client block at position iNdo - 1. A layout-level flag
            ' is raised when any block needs it: Nexel, editing (with AllowLogicEntry taken from
            ' the layout), summary functions and same-period calendar.
            For iNdo = 1 To .BlockNr
                .Block(iNdo) = TranslateLayoutBlock(oStm, cliLay.GetBlockByPos(iNdo - 1), cliLay)
                If .Block(iNdo).NexelFormulaBlkID <> Guid.Empty OrElse .Block(iNdo).NexelMode <> Lay_Nexel.NexelBlockModesEnum.None Then
                    .NexelON = True
                    If .Block(iNdo).NexelMode = Lay_Nexel.NexelBlockModesEnum.LayoutDeepestEntity AndAlso IsNothing(.Block(iNdo).NexelFormulas) = False Then
                        ' NexelFormulas holds a hashtable per entity key. A formula string
                        ' containing "#" sets NexelMultiSheetNeeded and stops the scan of that
                        ' inner table.
                        For Each key In CType(.Block(iNdo).NexelFormulas, BoardUtilities.SerializableHashtable).Keys
                            Dim singleStringEntKey As Integer = CInt(key)
                            For Each listStrings In CType(.Block(iNdo).NexelFormulas(singleStringEntKey), BoardUtilities.SerializableHashtable).Values
                                If CStr(listStrings).Contains("#") Then
                                    .NexelMultiSheetNeeded = True
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                    If String.IsNullOrEmpty(.Block(iNdo).algNXtot) = False Then .NexelSummaryInsteadTotal = True
                End If
                If .Block(iNdo).AllowEntry = True Then
                    .AllowEntry = True 'DICO QUI SE ALMENO UN BLOCCO è EDITABILE
                    .AllowLogicEntry = CShort(cliLay.AllowLogicChanges)
                End If
                If .Block(iNdo).SummaryFunction <> Nothing Then .SummaryFunctionNeeded = True
                If .Block(iNdo).CalendarSamePeriodDDe <> Nothing Then .CalendarSamePerioAnyBlock = True
            Next

            ' Nexel is switched off for data-down layouts before any links are built.
            If .NexelON AndAlso oStm.oLay.DataDwn Then .NexelON = False

            ' Links each target block to the rules block whose CoreBlockID equals the target's
            ' NexelFormulaBlkID, keyed rules to target. A rules block matched by two targets makes
            ' Dictionary.Add throw, and the catch turns Nexel off and clears the list. With no
            ' links, Nexel also stays off.
            If .NexelON = True Then
                .NexelON = False
                .NexelBlkList = New Dictionary(Of Short, Short)
                Try
                    For Target As Short = 1 To .BlockNr
                        If .Block(Target).NexelFormulaBlkID <> Guid.Empty Then
                            For Rules As Short = 1 To .BlockNr
                                If .Block(Target).NexelFormulaBlkID = .Block(Rules).CoreBlockID Then
                                    .Block(Rules).NexelBlkTarget = Target
                                    .NexelBlkList.Add(Rules, Target)
                                End If
                            Next
                        End If
                    Next
                    .NexelON = (.NexelBlkList.Count > 0)
                Catch ex As Exception
                    .NexelON = False : .NexelBlkList = Nothing
                End Try
            End If

            ' The target block takes its rules block's mode. Any mode other than SingleRule or
            ' LayoutDeepestEntity becomes CubeTypeText on both blocks. A "#" in either rules-block
            ' formula requires multiple sheets.
            If .NexelON Then
                For Each BlockRules In .NexelBlkList.Keys
                    If .Block(BlockRules).NexelMode = Lay_Nexel.NexelBlockModesEnum.SingleRule Then
                        .Block(BlockRules).NexelMode = Lay_Nexel.NexelBlockModesEnum.SingleRule
                        .Block(.NexelBlkList(BlockRules)).NexelMode = Lay_Nexel.NexelBlockModesEnum.SingleRule
                    ElseIf .Block(BlockRules).NexelMode = Lay_Nexel.NexelBlockModesEnum.LayoutDeepestEntity Then
                        .Block(BlockRules).NexelMode = Lay_Nexel.NexelBlockModesEnum.LayoutDeepestEntity
                        .Block(.NexelBlkList(BlockRules)).NexelMode = Lay_Nexel.NexelBlockModesEnum.LayoutDeepestEntity
                    Else
                        .Block(BlockRules).NexelMode = Lay_Nexel.NexelBlockModesEnum.CubeTypeText
                        .Block(.NexelBlkList(BlockRules)).NexelMode = Lay_Nexel.NexelBlockModesEnum.CubeTypeText
                    End If

                    If String.IsNullOrEmpty(.Block(BlockRules).algNX) = False AndAlso .Block(BlockRules).algNX.Contains("#") Then
                        .NexelMultiSheetNeeded = True
                    End If
                    If String.IsNullOrEmpty(.Block(BlockRules).algNXtot) = False AndAlso .Block(BlockRules).algNXtot.Contains("#") Then
                        .NexelMultiSheetNeeded = True
                    End If
                Next
            End If

            If IsNothing(cliLay.Entities) Then
                iDdeNr = 0
            Else
                iDdeNr = cliLay.Entities.Count
            End If

            ' Ents is sized 0..32 and entities are stored from index 1, so at most 32 non-page
            ' entities fit.
            ReDim .Ents(32)

            oStm.oLay.DrillCur = 0
            iDde = 0

            'JIRA BOARD-900
            oStm.oLay.LayProps.DataDwnByRowDDe = 0

            ' Page entities go either to drill-back links or to oScr.Ents; the rest fill .Ents in
            ' client order. DataDwnByRowDDe is cleared first, so it stays 0 when a data-down
            ' layout has no row entity.
            For itemp = 1 To iDdeNr
                Dim CurrEntGroup As BoardUtilities.EntityGroup = cliLay.Entities(itemp - 1).Group
                If CurrEntGroup = BoardUtilities.EntityGroup.Page Then
                    Dim CurrentEntPage As BoardSharedStructures.LayoutEntityByPage = CType(cliLay.Entities(itemp - 1), BoardSharedStructures.LayoutEntityByPage)

                    Dim entLessIdx As Integer = 0
                    Dim needLess As Boolean = False
                    ' A drill-by page entity is linked to the first row entity whose BUniqueName
                    ' starts with the page entity's own name cut at its last dot; e.g. "A.B.C"
                    ' looks for a row name starting with "A.B". Any exception leaves entLessIdx at
                    ' 0.
                    If CurrentEntPage.IsDrillBy Then
                        Dim algel As String
                        oStm.oLay.DrillCur += 1
                        Try
                            If oStm.oDtb.EntTbl(CurrentEntPage.EntityIdx) > 0 Then
                                needLess = (Not String.IsNullOrEmpty(oStm.oDtb.DDe(oStm.oDtb.EntTbl(CurrentEntPage.EntityIdx)).BUniqueName))
                            End If
                            If needLess Then
                                algel = oStm.oDtb.DDe(oStm.oDtb.EntTbl(CurrentEntPage.EntityIdx)).BUniqueName
                                algel = Left(algel, algel.LastIndexOf("."))
                                For i = 1 To iDdeNr
                                    If cliLay.Entities(i - 1).Group = BoardUtilities.EntityGroup.Row Then
                                        If InStr(oStm.oDtb.DDe(oStm.oDtb.EntTbl(cliLay.Entities(i - 1).EntityIdx)).BUniqueName, algel) = 1 Then
                                            entLessIdx = cliLay.Entities(i - 1).EntityIdx
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            entLessIdx = 0
                        End Try
                    End If
                    ' Linked entities become LayDrillBW entries, with the list created on first
                    ' use. Unlinked ones are appended to oScr.Ents as group-3 page entries
                    ' carrying their current element.
                    If entLessIdx > 0 Then
                        Dim LayDrillBW As New TYPES_Layout.LayDrillBWtype
                        LayDrillBW.EntityIdx = CurrentEntPage.EntityIdx
                        LayDrillBW.ElementIdx = CurrentEntPage.CurrentElementIdx
                        LayDrillBW.EntityLessIdx = entLessIdx
                        If IsNothing(.LayDrillBW) Then .LayDrillBW = New List(Of TYPES_Layout.LayDrillBWtype)
                        .LayDrillBW.Add(LayDrillBW)
                    Else
                        oStm.SessionDTB.oScr.EntsNr += 1
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).idx = CurrentEntPage.EntityIdx
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).CurIdx = CurrentEntPage.CurrentElementIdx
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).CurDes = CurrentEntPage.CurrentElementDescription
                        oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).Grp = 3
                    End If
                Else
                    DwnByRowCheck = True
                    ' In data-down layouts a row entity is not stored in .Ents. Only its DDe is
                    ' kept, and only the last one if there are several. Column entities are stored
                    ' as group 1.
                    If .DataDwn Then
                        Select Case CurrEntGroup
                            Case BoardUtilities.EntityGroup.Row
                                DwnByRowCheck = False
                                'JIRA BOARD-900
                                oStm.oLay.LayProps.DataDwnByRowDDe = oStm.oDtb.EntTbl(cliLay.Entities(itemp - 1).EntityIdx)
                                Continue For
                            Case BoardUtilities.EntityGroup.Column
                                iDde = iDde + 1
                                .Ents(iDde).Grp = 1
                            Case Else
                                iDde = iDde + 1
                                .Ents(iDde).Grp = CShort(cliLay.Entities(itemp - 1).Group)
                        End Select
                    Else
                        iDde = iDde + 1
                        .Ents(iDde).Grp = CShort(cliLay.Entities(itemp - 1).Group)
                    End If
                    ' DwnByRowCheck is False only on the Row path, which has already continued, so
                    ' idx is set here for every stored entity.
                    If DwnByRowCheck = True Then .Ents(iDde).idx = cliLay.Entities(itemp - 1).EntityIdx
                End If
            Next

            RGB_00.NSetEntsG3(oStm)

            ' An empty or missing reference list leaves LaySelect as Nothing.
            If Not IsNothing(cliLay.References) AndAlso cliLay.References.Count > 0 Then
                .LaySelect = CType(Z_Users.Clone(cliLay.References), List(Of BoardSharedStructures.UserSelection))

            Else
                .LaySelect = Nothing
            End If

        End With 'oStm.oLay

    End Sub


End Module
#End If
