' Converts client layout blocks into the server's BLOCKtype records and builds readable text for
' the current entity selection. TranslateLayoutBlock resolves names and headings against the
' dictionaries in oStm.oDtb. It uses cliLay to turn referenced block IDs into positions.
' GetElementByIdx and GetSelectionDDe seek entity elements after switching the session entity's
' Index to idx. GetSelectionAll and GetSelectionAllCellBased first walk the layout entities and
' then the selection sets. They share a byte array indexed by DDe so no entity is listed twice,
' and they hand each entity's text to GetSelectionDDe or GetSelectionDDeCellBased.
#If SilverLight = 0 Then

#End If

Imports System.Windows.Forms

Imports BoardUtilities.TypeFncExcel
Imports BoardSharedStructures
Imports BoardUtilities
Imports Layout = BoardSharedStructures.CoreLayout
Imports DB = BoardSharedStructures.CoreDatabase
Imports Lay = BoardSharedStructures.CoreLayout
Imports System.Reflection
Imports BeamRepository

Partial Module NetInterface

    ''' <summary>
    ''' Fills a new BLOCKtype in two stages: first the fields specific to the block type (name,
    ''' algorithm, heading), then the fields every block shares (totals, entry locks,
    ''' point-and-click mode, periods, references, totals-by list). Throws BoardServerException when
    ''' an infocube name starting with "E" has no entry in ExpressionsList. The lock and suggestion
    ''' lookups run only when cliLay is not Nothing.
    ''' </summary>
    Public Function TranslateLayoutBlock(ByVal oStm As oStmType, ByVal cliBlock As Block, ByVal cliLay As Lay) As BLOCKtype
        Dim bLay As BLOCKtype
        bLay = New BLOCKtype
        bLay.Initialize()
        bLay.CoreBlockID = cliBlock.ID
        bLay.NexelFormulaBlkID = cliBlock.FormulasByBlockID
        bLay.tipo = cliBlock.BlockType
        bLay.hdn = cliBlock.Heading
        bLay.ExpressionBlockPosOffset = 0
        bLay.ExpressionBlockPosAsc = 0
        ' T_EXPRESSION blocks are stored with tipo T_ALGO, so any code reading the result cannot
        ' tell them apart from algorithm blocks.
        Select Case bLay.tipo
            Case T_INFOCUBE
                Dim wBlockINFOCUBE As BoardSharedStructures.InfocubeBlock = CType(cliBlock, InfocubeBlock)
                bLay.nam = wBlockINFOCUBE.CubeName
                bLay.VarianceMode = wBlockINFOCUBE.VarianceMode
                ' A cube name starting with "E" marks an expression. The layout is flagged as
                ' having expressions, and the heading defaults to the expression's est text. A
                ' missing expression stops the whole translation.
                If bLay.nam.StartsWith("E") Then
                    bLay.IsExpression = True
                    If Not IsNothing(oStm.oLay) Then
                        oStm.oLay.HasExpressions = True
                    End If
                    If oStm.oDtb.ExpressionsList.ContainsKey(bLay.nam) Then
                        If String.IsNullOrEmpty(bLay.hdn) Then
                            bLay.hdn = oStm.oDtb.ExpressionsList(bLay.nam).est
                        End If
                    Else
                        Throw New BoardServerException("Expression Not Found")
                    End If
                End If
                ' For expressions, or blocks with no heading, the heading comes from the first DDv
                ' entry (1 to DDvNr) with the same name. This replaces any heading set from
                ' ExpressionsList. When the variance mode is not Normal, its enum description is
                ' appended in parentheses. If no entry matches, the heading stays as it was.
                If bLay.hdn = "" OrElse bLay.IsExpression Then
                    For wPos As Integer = 1 To oStm.oDtb.DDvNr
                        If oStm.oDtb.DDv(wPos).nam = bLay.nam Then
                            bLay.hdn = Trim(oStm.oDtb.DDv(wPos).est)
                            If bLay.VarianceMode <> VarianceModeEnum.Normal Then
                                bLay.hdn &= " (" & BoardSilverlightSharedStructures.EnumUtils.GetDescription(bLay.VarianceMode) & ")"
                            End If
                            ' Non-expression blocks stop here. Only expressions also copy the
                            ' final heading into est.
                            If Not bLay.IsExpression Then
                                Exit For
                            End If
                            bLay.est = bLay.hdn
                            Exit For
                        End If
                    Next

                End If
                ' One leading "=" is removed together with the blanks around it: " = A+B" becomes
                ' "= A+B", then " A+B", then "A+B". AlgTyp comes from the matching DDv type: 1 for
                ' the numeric kinds, 2 for virtual text, 0 for any other type. It is left as it
                ' was if no DDv name matches.
                If Not String.IsNullOrEmpty(wBlockINFOCUBE.Algorithm) Then
                    bLay.alg = wBlockINFOCUBE.Algorithm
                    If LTrim(bLay.alg).StartsWith("=") Then
                        bLay.alg = LTrim(LTrim(bLay.alg).Remove(0, 1))
                    End If
                    For wPos As Integer = 1 To oStm.oDtb.DDvNr
                        If oStm.oDtb.DDv(wPos).nam = bLay.nam Then
                            Select Case oStm.oDtb.DDv(wPos).typ
                                Case VarTypeEnum.avTypeNumeric, VarTypeEnum.avTypeVirtNumeric, VarTypeEnum.avTypeStaticVirtNumeric
                                    bLay.AlgTyp = 1
                                Case VarTypeEnum.avTypeVirtText
                                    bLay.AlgTyp = 2
                                Case Else
                                    bLay.AlgTyp = 0
                            End Select
                            Exit For
                        End If
                    Next
                End If
                ' A statistical function ID of 0 counts as no function, and the block's analytical
                ' settings are not copied.
                If Not IsNothing(wBlockINFOCUBE.StatisticalFunctionProperties) AndAlso wBlockINFOCUBE.StatisticalFunctionProperties.BlockStatisticalFunctionID <> 0 Then
                    bLay.BlockFunctionAnalytical = wBlockINFOCUBE.StatisticalFunctionProperties
                    Try
                        Select Case bLay.BlockFunctionAnalytical.BlockStatisticalFunctionID
                            ' Only these three IDs get a spreadsheet data model, and automatic
                            ' calculation is switched off on it.
                            Case 17200, 17600, 17700
                                bLay.XlsStats = New FarPoint.Win.Spread.Model.DefaultSheetDataModel()
                                bLay.XlsStats.AutoCalculation = False
                        End Select
                        ' Statistical is the default. The regression IDs 15000, 15100, 15150,
                        ' 15200 and 15300 change it to Trend.
                        bLay.BlockFunction = BlockFunctionEnum.Statistical
                        Select Case bLay.BlockFunctionAnalytical.BlockStatisticalFunctionID
                            Case 15000 ' linear regression
                                bLay.BlockFunction = BlockFunctionEnum.Trend
                            Case 15100 'Log Regression
                                bLay.BlockFunction = BlockFunctionEnum.Trend
                            Case 15150 'Logistic Regression
                                bLay.BlockFunction = BlockFunctionEnum.Trend
                            Case 15200 'Exponential Regression
                                bLay.BlockFunction = BlockFunctionEnum.Trend
                            Case 15300 'Geometric Regression
                                bLay.BlockFunction = BlockFunctionEnum.Trend
                        End Select
                    Catch ex As Exception
                        ' On any failure in the block above, only the function ID is reset to
                        ' None. BlockFunction and XlsStats may already have been set by then.
                        bLay.BlockFunctionAnalytical.BlockStatisticalFunctionID = BlockStatisticalFunctionEnum.None
                    End Try

                End If

            ' Algorithm blocks have no name. The leading "=" and the blanks after it are removed,
            ' and the trimmed algorithm becomes the heading when none was given.
            Case T_ALGO
                Dim wBlockAlgorithm As BoardSharedStructures.AlgorithmBlock = CType(cliBlock, AlgorithmBlock)
                bLay.nam = String.Empty
                bLay.alg = wBlockAlgorithm.Algorithm
                If LTrim(bLay.alg).StartsWith("=") Then
                    bLay.alg = LTrim(bLay.alg).Remove(0, 1).TrimStart
                End If
                bLay.AlgTyp = wBlockAlgorithm.AlgorithmType
                If bLay.hdn = "" Then
                    bLay.hdn = Trim(bLay.alg)
                End If
            ' Unlike T_ALGO, the algorithm is copied as given, without removing "=". The heading
            ' falls back to the block's Expression text, not the algorithm.
            Case T_EXPRESSION
                bLay.tipo = T_ALGO
                Dim wBlockExpression As BoardSharedStructures.ExpressionBlock = CType(cliBlock, ExpressionBlock)
                bLay.nam = String.Empty
                bLay.alg = wBlockExpression.Algorithm
                bLay.AlgTyp = wBlockExpression.AlgorithmType
                If bLay.hdn = "" Then
                    bLay.hdn = Trim(wBlockExpression.Expression)
                End If

            ' The ranking function goes into BlockFunction. If it is nonzero, cliBlock.Function
            ' will not replace it later. The heading defaults to the enum member's name.
            Case T_RANKING
                Dim wBlockRanking As BoardSharedStructures.RankingBlock = CType(cliBlock, BoardSharedStructures.RankingBlock)
                bLay.nam = String.Empty
                bLay.alg = String.Empty
                bLay.AlgTyp = 0
                bLay.BlockFunction = wBlockRanking.RankingFunction
                If bLay.hdn = "" Then
                    bLay.hdn = Trim(wBlockRanking.RankingFunction.ToString)
                End If

            ' The heading comes from the rule's title only when RuleIdx is a key in Rules;
            ' otherwise it stays empty. RuleIdx and RulesOnTotals are assigned again from the base
            ' block below.
            Case T_RULE
                Dim wBlockRule As BoardSharedStructures.RuleBlock = CType(cliBlock, BoardSharedStructures.RuleBlock)
                bLay.RuleIdx = wBlockRule.RuleIdx
                bLay.RulesOnTotals = wBlockRule.RuleOnTotals
                bLay.nam = String.Empty
                bLay.alg = String.Empty
                bLay.AlgTyp = 0
                If bLay.hdn = "" AndAlso oStm.oDtb.Rules.ContainsKey(bLay.RuleIdx) Then
                    bLay.hdn = oStm.oDtb.Rules(bLay.RuleIdx).RulTitle
                End If
            ' EntityIdx is mapped through EntTbl to a DDe index, which supplies the name and the
            ' default heading. AlgTyp is DispMode minus one, so DispMode 1 gives 0.
            Case T_DIMENSION
                Dim wBlockEntity As BoardSharedStructures.EntityBlock = CType(cliBlock, BoardSharedStructures.EntityBlock)
                bLay.DDe = oStm.oDtb.EntTbl(wBlockEntity.EntityIdx)
                bLay.nam = oStm.oDtb.DDe(bLay.DDe).nam
                bLay.alg = String.Empty
                bLay.AlgTyp = wBlockEntity.DispMode - 1
                If bLay.hdn = "" Then
                    bLay.hdn = Trim(oStm.oDtb.DDe(bLay.DDe).est)
                End If
        End Select
        ' These common assignments apply to every block type. They overwrite RuleIdx and
        ' RulesOnTotals set in the T_RULE case with cliBlock's own values.
        bLay.factor = cliBlock.Factor
        bLay.RowTot = cliBlock.RowTotal
        bLay.dec = cliBlock.DecDigits
        bLay.RuleIdx = cliBlock.RuleIdx
        bLay.RulesOnTotals = cliBlock.RuleOnTotals
        bLay.IsRollUpCube = cliBlock.IsRollupCube
        ' None gives TotMode 0 with tot -1. First and Last give TotMode 1 with tot 0. Every other
        ' mode keeps TotMode 0 and tot -1 and instead picks a SummaryFunction.
        Select Case cliBlock.TotalMode
            Case TotalModeEnum.None
                bLay.TotMode = 0
                bLay.tot = -1
            Case TotalModeEnum.First, TotalModeEnum.Last
                bLay.TotMode = 1
                bLay.tot = 0
            Case Else
                bLay.TotMode = 0
                bLay.tot = -1
                Select Case cliBlock.TotalMode
                    Case TotalModeEnum.Max
                        bLay.SummaryFunction = BlockSummaryEnum.Max
                    Case TotalModeEnum.Mean
                        bLay.SummaryFunction = BlockSummaryEnum.Mean
                    Case TotalModeEnum.Min
                        bLay.SummaryFunction = BlockSummaryEnum.Min
                    Case TotalModeEnum.Sum
                        bLay.SummaryFunction = BlockSummaryEnum.Sum
                    Case TotalModeEnum.Variance
                        bLay.SummaryFunction = BlockSummaryEnum.Variance
                    Case TotalModeEnum.StdDev
                        bLay.SummaryFunction = BlockSummaryEnum.StdDev

                End Select
                ' A heading that ends in "_" after trimming stores the summary function as a
                ' negative number, so Sum is kept as minus the Sum value.
                If bLay.hdn.Trim.EndsWith("_") Then
                    bLay.SummaryFunction = -bLay.SummaryFunction
                End If
        End Select
        bLay.AllowEntry = cliBlock.AllowChanges
        ' CShort of a Boolean gives -1 for True and 0 for False. So zeroShow is -1 when zeros are
        ' shown, and ColHide and pyear are -1 when set.
        bLay.zeroShow = CShort(Not cliBlock.HideZeros)
        bLay.ColHide = CShort(cliBlock.Hidden)
        bLay.pyear = CShort(cliBlock.PreviousYear)
        ' A function already chosen above, ranking or statistical, takes priority.
        ' cliBlock.Function is used only while BlockFunction is still 0.
        If bLay.BlockFunction = 0 Then
            bLay.BlockFunction = cliBlock.Function
        End If
        ' For single-rule and deepest-entity modes, the formulas are copied and NexelFormulaBlkID
        ' points at this block itself.
        Select Case cliBlock.PointAndClickMode
            Case PointAndClickMode.None
                bLay.NexelMode = Lay_Nexel.NexelBlockModesEnum.None
            Case PointAndClickMode.RuleByLayoutRowColumn
                bLay.NexelMode = Lay_Nexel.NexelBlockModesEnum.SingleRule
                bLay.algNX = cliBlock.PointAndClickFormula
                bLay.algNXtot = cliBlock.PointAndClickTotalFormula
                bLay.NexelFormulaBlkID = bLay.CoreBlockID
            Case PointAndClickMode.MultipleByLayoutDeepestEntity
                bLay.NexelMode = Lay_Nexel.NexelBlockModesEnum.LayoutDeepestEntity
                bLay.NexelFormulas = cliBlock.DeepestEntityFormulas
                bLay.NexelFormulaBlkID = bLay.CoreBlockID
            ' Only infocube blocks are handled in this mode. The block named by FormulasByBlockID
            ' is found, its cube index is looked up, and the type of that cube's first HDDv entry
            ' decides the mode. Text types give CubeTypeText and keep the referenced block ID; any
            ' other type gives None.
            Case PointAndClickMode.MultipleByTextTypeInfocubeRow
                Select Case bLay.tipo
                    Case T_INFOCUBE
                        Dim wBlockFormulasByBlock As BoardSharedStructures.InfocubeBlock = CType(cliLay.GetBlockByID(cliBlock.FormulasByBlockID), BoardSharedStructures.InfocubeBlock)
                        Dim wCubeIdx As Integer = GetCubeIdxFromName(oStm.oDtb, wBlockFormulasByBlock.CubeName)
                        Dim vType As VarTypeEnum = oStm.oDtb.HDDv(wCubeIdx)(0).typ
                        Select Case vType
                            Case VarTypeEnum.avTypeStaticVirtText, VarTypeEnum.avTypeVirtText
                                bLay.NexelMode = Lay_Nexel.NexelBlockModesEnum.CubeTypeText
                                bLay.NexelFormulaBlkID = cliBlock.FormulasByBlockID
                            Case Else
                                bLay.NexelMode = Lay_Nexel.NexelBlockModesEnum.None
                        End Select
                End Select

        End Select
        ' Math.Abs keeps these values non-negative, so a converted -1 is stored as 1.
        bLay.FiscalYear = Math.Abs(CInt(cliBlock.FiscalYear))
        bLay.NoCurPer = Math.Abs(CInt(cliBlock.IgnoreCurrentPeriod))
        bLay.offset = cliBlock.PeriodOffset
        bLay.Cycle = cliBlock.PeriodCycle
        ' A calendar whose custom time entity is not Compliant is reset to 0 on cliBlock itself.
        ' Block is a class, since subclasses are cast from it, so the caller's object changes too.
        If cliBlock.SelectedCalendar > 0 AndAlso Not oStm.oDtb.DDe(cliBlock.SelectedCalendar).CustomTimeEntity.Compliant Then
            cliBlock.SelectedCalendar = 0
        End If
        bLay.CalendarSamePeriodDDe = cliBlock.SelectedCalendar
        ' Lock and suggestion sources are stored as the referenced block's Position plus one. A
        ' block at Position 0 gives 1, and 0 means no source: unset, not found in cliLay, or
        ' cliLay is Nothing.
        bLay.EntryValuesLockedBy = 0
        bLay.EntryTotalsLockedBy = 0
        bLay.EntryTotalsLockedByRow = cliBlock.TotalLockedByRow
        If Not IsNothing(cliLay) Then
            If Not IsNothing(cliBlock.LockedByBlockId) Then
                Dim wBlock As Block = cliLay.GetBlockByID(cliBlock.LockedByBlockId)
                If Not IsNothing(wBlock) Then
                    bLay.EntryValuesLockedBy = wBlock.Position + 1
                End If
            End If
            If Not IsNothing(cliBlock.TotalLockedByBlockId) Then
                Dim wBlock As Block = cliLay.GetBlockByID(cliBlock.TotalLockedByBlockId)
                If Not IsNothing(wBlock) Then
                    bLay.EntryTotalsLockedBy = wBlock.Position + 1
                End If
            End If
            bLay.EntrySuggestBy = 0
            If Not IsNothing(cliBlock.SuggestedValues.BlockID) Then
                Dim wBlock As Block = cliLay.GetBlockByID(cliBlock.SuggestedValues.BlockID)
                If Not IsNothing(wBlock) Then
                    bLay.EntrySuggestBy = wBlock.Position + 1
                End If
            End If
        End If
        ' A DetailByIdx of zero or below means no detail entity. Otherwise the index is mapped
        ' through EntTbl.
        If cliBlock.DetailByIdx <= 0 Then
            bLay.AcrDDe = 0
        Else
            bLay.AcrDDe = oStm.oDtb.EntTbl(cliBlock.DetailByIdx)
        End If

        ' Only references with EntityIdx above 0 and at least one element are kept. If none
        ' qualify, IsRefTo is not True and ReferTo is set back to Nothing instead of staying an
        ' empty list.
        If Not (IsNothing(cliBlock.ReferTo)) AndAlso cliBlock.ReferTo.Count > 0 Then
            bLay.ReferTo = New List(Of UserSelection)
            For Each wRefer As UserSelection In cliBlock.ReferTo
                If Not IsNothing(wRefer) AndAlso wRefer.EntityIdx > 0 AndAlso wRefer.ElementsList.Count > 0 Then
                    bLay.IsRefTo = True
                    bLay.ReferTo.Add(wRefer)
                End If
            Next
            If bLay.IsRefTo <> True Then
                bLay.ReferTo = Nothing
            End If
        End If
        ' Each index is written as a fixed 7-digit field, so 12 and 345 give "00000120000345" and
        ' can be split back by position. An empty TotalByIdxs gives "".
        bLay.TotalByLst = String.Empty
        For Each lParams As Integer In cliBlock.TotalByIdxs
            bLay.TotalByLst &= Format(lParams, "0000000")
        Next
        Return bLay
    End Function
    ''' <summary>
    ''' Returns Nothing when Eidx maps to DDe 0. If the seek on Abs(Sidx) finds nothing, an empty
    ''' Element is returned instead of Nothing. Idx keeps the original Sidx, including its sign.
    ''' </summary>
    Public Function GetElementByIdx(ByVal oStm As oStmType, ByVal Eidx As Integer, ByVal Sidx As Integer) As BoardSharedStructures.Element
        Dim returnValue As BoardSharedStructures.Element = Nothing
        Dim wElement As New BoardSharedStructures.Element
        Dim DDe As Integer = oStm.oDtb.EntTbl(Eidx)
        If DDe = 0 Then
            Return Nothing
        End If
        ' The current index setting is saved so Finally can restore it, even when the seek or a
        ' read throws.
        Dim tmpInd As String = oStm.SessionDTB.oEnt(DDe).Index
        Try

            oStm.SessionDTB.oEnt(DDe).Index = ENTindexEnum.idx
            oStm.oDtb.ENT(DDe).BIdxSeek(oStm, Math.Abs(Sidx))
            If Not oStm.SessionDTB.oEnt(DDe).NoMatch Then
                wElement.Idx = Sidx
                wElement.Code = oStm.oDtb.ENT(DDe).B_CodeGet(oStm)
                ' For Eidx 7, the stored description is read as an OLE Automation date and
                ' formatted as a short date.
                If Eidx = 7 Then
                    wElement.Description = Format(Date.FromOADate(CDbl(oStm.oDtb.ENT(DDe).B_DescGet(oStm, False))), "Short Date")
                Else
                    wElement.Description = oStm.oDtb.ENT(DDe).B_DescGet(oStm, False)
                End If
            End If
        Finally
            oStm.SessionDTB.oEnt(DDe).Index = CType(tmpInd, ENTindexEnum)
            returnValue = wElement
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns wDefault when no database name is set. Otherwise it builds one "heading: selection"
    ''' line per entity, first for layout entities whose current element is selected, then for
    ''' displayed entities found in the selection sets.
    ''' </summary>
    Function GetSelectionAll(ByVal oStm As oStmType, Optional ByVal wDefault As String = "") As String
        Dim wResult As String = wDefault
        If oStm.oDtb.DbNam <> "" Then
            Dim tmpD() As Byte
            Dim tmpTxt As String
            Dim tmpTitle As Boolean
            ' tmpD runs from 0 to DDeNr and is indexed by DDe. A 1 marks an entity that is already
            ' covered, so it is not written a second time.
            ReDim tmpD(oStm.oDtb.DDeNr)
            tmpTxt = ""
            tmpTitle = False
            Dim wDDe As Integer
            For p = 1 To oStm.oLay.EntsNr
                ' A layout entity with a current element is marked even when that element is not
                ' selected, so it is left out of the selection-set pass.
                If oStm.oLay.Ents(p).CurIdx > 0 Then
                    wDDe = oStm.oLay.Ents(p).DDe
                    tmpD(wDDe) = 1
                    If SelectModule.SelStatusQuery(oStm, wDDe, oStm.oLay.Ents(p).CurIdx) Then
                        tmpTxt = tmpTxt & Trim(oStm.oDtb.DDe(wDDe).est) & ": " & GetSelectionDDe(oStm, wDDe) & vbCrLf
                        tmpTitle = True
                    End If
                End If
            Next p
            ' With no selection sets, only the layout lines are returned, and wDefault is kept
            ' when none was written.
            If oStm.SessionDTB.oSel.SelSetNr = 0 Then
                If tmpTitle Then
                    wResult = tmpTxt
                End If
            Else
                ' Each displayed entity not yet covered gets its heading once. A small selection
                ' (Instat up to K_MAX_STATUS_LIST) is spelled out by GetSelectionDDe; a larger one
                ' is shown as a count over the total, such as "120/500". After the first matching
                ' set the entity is marked, so later sets for it add nothing.
                For d = 1 To oStm.oDtb.DspEntNr
                    If tmpD(oStm.oDtb.DspEnt(d).DDe) = 0 Then
                        tmpTitle = False
                        For ss = 1 To oStm.SessionDTB.oSel.SelSetNr
                            If oStm.oDtb.DspEnt(d).DDe = oStm.SessionDTB.oSel.SelSet(ss).ENT Then
                                wDDe = oStm.SessionDTB.oSel.SelSet(ss).ENT
                                If tmpD(wDDe) = 0 Then
                                    If tmpTitle = False Then
                                        tmpTxt = tmpTxt & Trim(oStm.oDtb.DspEnt(d).est) & ": "
                                        tmpTitle = True
                                    End If
                                    If oStm.SessionDTB.oEnt(wDDe).Instat <= K_MAX_STATUS_LIST Then
                                        tmpD(wDDe) = 1
                                        tmpTxt = tmpTxt & GetSelectionDDe(oStm, wDDe) & ", "
                                    Else
                                        If tmpD(wDDe) = 0 Then
                                            tmpD(wDDe) = 1
                                            tmpTxt = tmpTxt & " " & oStm.SessionDTB.oEnt(wDDe).Instat & "/" & oStm.oDtb.DDe(wDDe).ItemNr & ", "
                                        End If
                                    End If
                                End If
                            End If
                        Next ss
                        If tmpTitle Then
                            ' Replaces the final ", " with a line break to close this entity's
                            ' line.
                            tmpTxt = Left(tmpTxt, Len(tmpTxt) - 2) & vbCrLf
                        End If
                    End If
                Next d

                If tmpTxt = "" Then
                    tmpTxt = wDefault
                End If
                wResult = tmpTxt
            End If
        End If
        Return wResult
    End Function

    ''' <summary>
    ''' wDDe is ByRef. When it is 0, the variable is reused in the loop, so the caller gets back the
    ''' last matched ENT. Any runtime error jumps to err_ before the result is assigned, so the
    ''' function returns "".
    ''' </summary>
    Function GetSelectionDDe(ByVal oStm As oStmType, ByRef wDDe As Short) As String
        On Error GoTo err_
        GetSelectionDDe = ""
        Dim s As Integer
        Dim d As Integer
        Dim tmpTxt As String = ""
        Dim tmpS As String
        Dim tmpTitle As Boolean
        ' With DDe 0, builds multi-line text over all displayed entities. Every element in a
        ' selection set that the seek finds is shown with NE0Display under its entity heading.
        If wDDe = 0 Then
            If oStm.SessionDTB.oSel.SelSetNr = 0 Then
                Return GetSelectionDDe
            Else
                For d = 1 To oStm.oDtb.DspEntNr
                    tmpTitle = False
                    For s = 1 To oStm.SessionDTB.oSel.SelSetNr
                        If oStm.oDtb.DspEnt(d).DDe = oStm.SessionDTB.oSel.SelSet(s).ENT Then
                            wDDe = oStm.SessionDTB.oSel.SelSet(s).ENT
                            ' The index setting is switched to idx only for the seek by element
                            ' index, then put back.
                            tmpS = oStm.SessionDTB.oEnt(wDDe).Index
                            oStm.SessionDTB.oEnt(wDDe).Index = ENTindexEnum.idx
                            oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelSet(s).idx)
                            If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                                If Not tmpTitle Then
                                    tmpTxt = tmpTxt & Trim(oStm.oDtb.DDe(wDDe).est) & ": "
                                    tmpTitle = True
                                End If
                                tmpTxt = tmpTxt & NE0Display(oStm, wDDe) & ", "
                            End If
                            oStm.SessionDTB.oEnt(wDDe).Index = CType(tmpS, ENTindexEnum)
                        End If
                    Next s
                    If tmpTitle Then
                        tmpTxt = Left(tmpTxt, Len(tmpTxt) - 2) & vbCrLf
                    End If
                Next d
            End If
        Else
            oStm.SessionDTB.oEnt(wDDe).Index = ENTindexEnum.idx
            If wDDe = 0 Then
                Return GetSelectionDDe
            End If
            ' Assuming ItemNr 500: Instat 500 or more gives "All", 0 gives "None", and a count
            ' above K_MAX_STATUS_LIST, such as 120, gives "120/500". Only smaller counts list the
            ' elements.
            If oStm.SessionDTB.oEnt(wDDe).Instat >= oStm.oDtb.DDe(wDDe).ItemNr Then
                tmpTxt = "All"
            Else
                If oStm.SessionDTB.oEnt(wDDe).Instat = 0 Then
                    tmpTxt = "None"
                Else
                    If oStm.SessionDTB.oEnt(wDDe).Instat > K_MAX_STATUS_LIST Then
                        tmpTxt = oStm.SessionDTB.oEnt(wDDe).Instat & "/" & oStm.oDtb.DDe(wDDe).ItemNr
                    Else
                        tmpTitle = False
                        ' i runs over SelIni+1 to SelEnd, and i - SelIni is the entity-local
                        ' position. For example, SelIni 100 and SelEnd 103 test positions 1, 2 and
                        ' 3. Each selected element the seek finds is added with ", ", and the last
                        ' separator is removed afterwards.
                        For i As Integer = oStm.oDtb.DDe(wDDe).SelIni + 1 To oStm.oDtb.DDe(wDDe).SelEnd
                            If SelectModule.SelStatusQuery(oStm, wDDe, i - oStm.oDtb.DDe(wDDe).SelIni) Then
                                oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, i - oStm.oDtb.DDe(wDDe).SelIni)
                                If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                                    tmpTitle = True
                                    tmpTxt = tmpTxt & NE0Display(oStm, wDDe) & ", "
                                End If
                            End If
                        Next i
                        If tmpTitle Then
                            tmpTxt = Left(tmpTxt, Len(tmpTxt) - 2)
                        End If
                    End If
                End If
            End If
            ENTindex(oStm, wDDe)
        End If
        GetSelectionDDe = tmpTxt
' The normal path also passes this label. It clears any error state and returns the text assigned
' just before.
err_:
        Err.Clear()
        Return GetSelectionDDe
    End Function

    ''' <summary>
    ''' Builds a one-line form of GetSelectionAll: layout entries are "heading=value " and
    ''' selection-set groups are "heading=value;" separated by "; ". The text for each entity comes
    ''' from GetSelectionDDeCellBased.
    ''' </summary>
    Function GetSelectionAllCellBased(ByVal oStm As oStmType, Optional ByVal wDefault As String = "") As String
        Dim wResult As String = wDefault
        If oStm.oDtb.DbNam <> "" Then
            Dim tmpD() As Byte
            Dim tmpTxt As String
            Dim tmpTitle As Boolean
            ReDim tmpD(oStm.oDtb.DDeNr)
            tmpTxt = ""
            tmpTitle = False
            Dim wDDe As Integer
            ' Before any text is built, every layout entity is marked. So is the idxm entity of
            ' every DDr relation whose idxl side maps to a layout entity, so these never appear in
            ' the selection-set pass.
            For p = 1 To oStm.oLay.EntsNr
                wDDe = oStm.oLay.Ents(p).DDe
                tmpD(wDDe) = 1
                For ddr As Long = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.EntTbl(oStm.oDtb.DDr(ddr).idxl) = wDDe Then
                        tmpD(oStm.oDtb.EntTbl(oStm.oDtb.DDr(ddr).idxm)) = 1
                    End If
                Next ddr
            Next p
            ' Same layout pass as GetSelectionAll, but with "=" instead of ": " and a space
            ' instead of a line break.
            For p = 1 To oStm.oLay.EntsNr
                If oStm.oLay.Ents(p).CurIdx > 0 Then
                    wDDe = oStm.oLay.Ents(p).DDe
                    tmpD(wDDe) = 1
                    If SelectModule.SelStatusQuery(oStm, wDDe, oStm.oLay.Ents(p).CurIdx) Then
                        tmpTxt = tmpTxt & Trim(oStm.oDtb.DDe(wDDe).est) & "=" & GetSelectionDDeCellBased(oStm, wDDe) & " "
                        tmpTitle = True
                    End If
                End If
            Next p
            If oStm.SessionDTB.oSel.SelSetNr = 0 Then
                If tmpTitle Then
                    wResult = tmpTxt
                End If
            Else
                For d = 1 To oStm.oDtb.DspEntNr
                    If tmpD(oStm.oDtb.DspEnt(d).DDe) = 0 Then
                        tmpTitle = False
                        For s = 1 To oStm.SessionDTB.oSel.SelSetNr
                            If oStm.oDtb.DspEnt(d).DDe = oStm.SessionDTB.oSel.SelSet(s).ENT Then
                                wDDe = oStm.SessionDTB.oSel.SelSet(s).ENT
                                ' Marking the entity here means only its first matching selection
                                ' set is written.
                                If tmpD(wDDe) = 0 Then
                                    If tmpTitle = False Then
                                        tmpTxt = tmpTxt & Trim(oStm.oDtb.DspEnt(d).est) & "="
                                        tmpTitle = True
                                    End If
                                    If oStm.oLay.EntsNr > 0 Then
                                        tmpD(wDDe) = 1
                                        tmpTxt = tmpTxt & GetSelectionDDeCellBased(oStm, wDDe) & ";"
                                    Else
                                        tmpD(wDDe) = 1
                                        tmpTxt = tmpTxt & GetSelectionDDeCellBased(oStm, wDDe) & ";"
                                    End If
                                End If
                            End If
                        Next s
                        If tmpTitle Then
                            ' Turns the group's final ";" into "; ". For example, "Region=North;"
                            ' becomes "Region=North; ", and the last separator is removed after
                            ' the loop.
                            tmpTxt = Left(tmpTxt, Len(tmpTxt) - 1) & "; "
                        End If
                    End If
                Next d

                If Not String.IsNullOrEmpty(tmpTxt) AndAlso tmpTxt.EndsWith("; ") Then
                    tmpTxt = Left(tmpTxt, Len(tmpTxt) - 2)
                End If
                ' Falls back to wDefault when the selection-set pass produced no text at all.
                If tmpTxt = "" Then
                    tmpTxt = wDefault
                End If
                wResult = tmpTxt
            End If
        End If
        Return wResult
    End Function

End Module
