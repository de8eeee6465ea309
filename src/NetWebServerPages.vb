' Turns a line-based text query into a data layout and returns it either as a layout response or
' as a jagged array of the grid values. Both public entry points give the statement a fresh
' layout, set up the query quota on first use, and call ExecQuery. ExecQuery splits the text into
' lines and fills the layout's row and column entities, page entities and blocks, and collects
' element selections. Each SHOW line that adds a block goes to ExecQueryBlock, which reads that
' block's options with ParseValue, ParseText and ParseDelimiters. After parsing, the selection is
' applied, the layout is run and the grid is read back. The quota counter and limit are
' module-level, so all callers share them.
Imports COMMON_TYPES_NET
Imports TYPES_Layout
Imports CALC_00
Imports UTI_00
Imports COMMON_GEN
Imports BoardSharedStructures
Imports System.ServiceModel
Imports OpenLogServiceV7
Imports BoardCommon.WebAppLogging
Imports WorkingSetServiceV7
Imports BoardCommon
Imports BoardSharedStructures.BoardUtilities


Module NetWebServerPages

    ''' <summary>
    ''' Counts queries against the quota. It is only ever increased, and only while a quota is
    ''' active; nothing in this module resets it.
    ''' </summary>
    Private QueryNr As Integer
    ''' <summary>
    ''' Quota of queries: 0 means not yet set up, -1 means no limit, and any other value is the most
    ''' queries allowed. Only Initialize assigns it.
    ''' </summary>
    Private QueryNrMax As Integer
    ''' <summary>
    ''' When True, ExecQuery skips the quota check whatever QueryNrMax holds. Initialize sets it to
    ''' False only while QueryNrMax is still 0.
    ''' </summary>
    Public QueryUnlimited As Boolean
    Private Const eq As String = "="
    Private Const sep As String = ";"
    ''' <summary>
    ''' A single double-quote character. Names in a query are written between these, so splitting a
    ''' line on it puts outside text and quoted names in alternating entries.
    ''' </summary>
    Private Const ap1 As String = """"
    Private Const ap2 As String = """"
    Private Const ind As String = vbTab
    Private Const eol As String = vbCrLf

#Region " E-Store Pages "

    ''' <summary>
    ''' Sets up the quota once. The first call moves QueryNrMax away from 0 and nothing here sets it
    ''' back, so later calls change nothing. If any of the three KeyCtr flags is set there is no
    ''' limit (-1); otherwise ten queries are allowed.
    ''' </summary>
    Private Sub Initialize()
        If QueryNrMax = 0 Then
            QueryUnlimited = False
            If KeyCtr.UserNrFree OrElse KeyCtr.TryBuyLicense OrElse KeyCtr.WebServices Then
                QueryNrMax = -1
            Else
                QueryNrMax = 10
            End If
        End If

    End Sub

    'Get Layout, return SpreadHorizontal and Spreadcolatt and SpreadRowAtt
    Public Function WSPgetLayoutResponse(oStm As oStmType, _
                                 ByVal Query As String, _
                                 ByVal FPSout As FPSpreadParams, _
                                 ByVal PivotTable As Boolean, _
                                 ByVal Request As ClientRequest) _
                                 As LayoutResponse
        ' Each call starts from a new layout from GetMyLayout and marks it as the only and current
        ' layout (LayMax = LayCur = 1) before the query fills it.
        oStm.oLay = GetMyLayout(oStm, 2400)
        oStm.LayMax = 1
        oStm.LayCur = 1
        ' Must run before ExecQuery so that the quota exists before the first check.
        Initialize()
        Try
            Dim layout As New LayoutResponse
            layout = ExecQuery(oStm, Query, FPSout, PivotTable, Request)
            layout.DD = oStm.oDtb.DDChangedAsk(oStm, "")
            Return layout
        Catch ex As Exception
            Throw
        End Try

    End Function

    'Get Layout, return SpreadArray
    Public Function WSPgetArray(oStm As oStmType, _
                                 ByVal Query As String, _
                                 ByVal FPSout As FPSpreadParams, _
                                 ByVal PivotTable As Boolean, _
                                 ByVal Request As ClientRequest) _
                                 As Object()()
        oStm.oLay = GetMyLayout(oStm, 2400)
        oStm.LayMax = 1
        oStm.LayCur = 1
        Initialize()
        Try
            ' Only the Values grid is used here; the column and row attributes of the response are
            ' dropped.
            Dim strCmp As Object(,) = ExecQuery(oStm, Query, FPSout, PivotTable, Request).Values
            Dim UBvert As Integer = UBound(strCmp, 1)
            Dim UBhori As Integer = UBound(strCmp, 2)

            ' The outer array gets UBvert + 1 entries, but the loops start at 1. Entry 0 stays
            ' Nothing and column 0 of each row is left empty, so indices match the source:
            ' strCmp(2, 3) lands in strCmpO(2)(3).
            Dim strCmpO(UBvert)() As Object
            Dim i As Integer, j As Integer
            For i = 1 To UBvert
                ReDim strCmpO(i)(UBhori)
                For j = 1 To UBhori
                    strCmpO(i)(j) = strCmp(i, j)
                Next j
            Next i

            Return strCmpO

        Catch ex As Exception
            Throw
        End Try

    End Function

    'Execute Query, return SpreadHorizontal and Spreadcolatt and SpreadRowAtt
    Private Function ExecQuery(ByRef oStm As COMMON_TYPES_NET.oStmType, _
                               ByVal Query As String, _
                               ByVal FPSout As FPSpreadParams, _
                               ByVal PivotTable As Boolean, _
                               ByVal Request As ClientRequest) _
                               As LayoutResponse

        ' Works in two passes. First the text is normalised and cut into trimmed, non-blank lines.
        ' Then each line is read in order and changes the layout, the page entities or the
        ' selection lists. Order matters: BYCOLUMN NOTOTALS only affects blocks added after it,
        ' and END TABLE stops reading. After the loop the selection and layout are run and the
        ' values and attributes are read back.
        Dim layout As New LayoutResponse

        Dim n As Integer, i As String
        Dim rowE As String, rowA As String, RowB As String
        Dim cSelect As Boolean
        Dim rowsL As New List(Of String)
        Dim rowL As String

        Dim Elaborato As String = Query

        Dim Filtri As New ClientFilters

        'Check if only query is allowed
        If Not QueryUnlimited And QueryNrMax >= 0 Then
            ' With a limit of 10, calls one to ten pass and the eleventh and every later call
            ' throws, for all callers together. The count is raised before the query runs, so a
            ' query that fails later still uses up a turn.
            QueryNr += 1
            If QueryNr > QueryNrMax Then
                Throw New BoardServerException(BoardErrorCodes.LICENSE_QUERY_LIMIT)
            End If
        End If

        'Hide tab
        Elaborato = Replace(Elaborato, vbTab, "")
        'Hide |
        If InStr(Elaborato, "|") > 0 Then Elaborato = Replace(Elaborato, "|", vbCrLf)
        'Hide special strings not allowed to be used in query
        Elaborato = ReplaceNoCase(Elaborato, "END TABLE", "END_TABLE", False)
        ' END TABLE and END SELECT become single words so that the first-word test below, which
        ' cuts at the first space, sees END_TABLE and END_SELECT. Pipes have already become line
        ' breaks, so "A|B" is two lines.
        Elaborato = ReplaceNoCase(Elaborato, "END SELECT", "END_SELECT", False)
        ' The split loop below only cuts at line breaks, so a final break is added to keep the
        ' last line.
        If Right(Elaborato, Len(vbCrLf)) <> vbCrLf Then
            Elaborato = Elaborato & vbCrLf
        End If

        'Split query into rows
        'Find first row
        n = InStr(Elaborato, vbCrLf)
        If n = 0 Then Exit Function
        Do While n > 0
            ' Each line is trimmed and blank lines are dropped, so "A||B" yields just A and B.
            rowE = Trim(Left(Elaborato, n - 1))
            If rowE <> String.Empty Then rowsL.Add(rowE)
            Elaborato = Mid(Elaborato, n + Len(vbCrLf))
            n = InStr(Elaborato, vbCrLf)
        Loop

        Dim cElement As Boolean
        Dim Uindx As Int16
        ' Set by a BYCOLUMN line with NOTOTALS and applied to each block added after it; blocks
        ' added earlier keep their totals.
        Dim hideTot As Boolean = False
        Dim So As String(), SoU As String()
        Dim SoMax As Integer

        ' Element choices from the SELECT section, handed to AnswerSelLancio after parsing. The
        ' second, reference list is passed empty.
        Dim lstUserSelections As New List(Of UserSelection)
        Dim lstUserSelectionsRef As New List(Of UserSelection)

        For Each rowL In rowsL
            If rowL.ToUpper = "SELECT" Then
                cSelect = True
            ElseIf rowL.ToUpper = "END_SELECT" Then
                cSelect = False
            Else
                ' Splitting on the quote alternates outside and quoted text. ArrayClean then trims
                ' So in place and drops its empty entries, since it is ByRef, and returns an
                ' uppercase copy, so So and SoU share indices. Example: SHOW "Sales" dec 2 gives
                ' So = {SHOW, Sales, dec 2} and SoU = {SHOW, SALES, DEC 2}.
                So = rowL.Split(ap1)
                SoU = ArrayClean(So)
                If cSelect Then 'inside the @[selection] brackets 
                    'cycle on each entity defined
                    SoMax = UBound(So)
                    ' Only the first piece that names a known entity is used. Its elements are
                    ' read from the rest of the line and the loop then stops, whether or not any
                    ' were found. An entity with no matching elements is still added, with an
                    ' empty element list.
                    For n = 0 To SoMax
                        If oStm.oDtb.WSP_Entity.ContainsKey(SoU(n)) Then
                            Dim userSelection As New UserSelection
                            userSelection.EntityIdx = oStm.oDtb.WSP_Entity(SoU(n))
                            lstUserSelections.Add(userSelection)
                            ' Skips the opening quote and the name. For the line "Country"
                            ' "Italy", the name has 7 characters, so Mid starts at position 9, the
                            ' closing quote of Country. That stray quote becomes an empty piece
                            ' that GetElementList drops. This relies on the line starting with the
                            ' quoted entity name.
                            rowA = Trim(Mid(rowL, Len(So(n)) + 2))
                            Dim ElementIdxList As List(Of Int32) = GetElementList(oStm, userSelection.EntityIdx, rowA)
                            If ElementIdxList.Count > 0 Then
                                For Each idx As Int32 In ElementIdxList
                                    Dim UserSelectionElement As New UserSelectionElement
                                    UserSelectionElement.ElementIdx = idx
                                    userSelection.ElementsList.Add(UserSelectionElement)
                                Next
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' Block count before this line; compared after the Select to tell whether this
                    ' line added a block.
                    Uindx = oStm.oLay.BlockNr

                    'Calculate FirstWord
                    If InStr(rowL, " ") = 0 Then
                        RowB = Trim(rowL.ToUpper)
                    Else
                        RowB = Trim(Left(rowL, InStr(rowL, " ") - 1)).ToUpper
                    End If

                    Select Case RowB

                        Case "DATABASE"
                            ' So(1) is the first non-empty piece after the command, normally the
                            ' quoted database name.
                            Dim theDtbName As String = So(1)
                            ' Opens the named database read-only and re-initializes
                            ' oStm.SessionDTB.oScr. WSP_Initialize runs only when WSP_Initialized
                            ' is not yet set.
                            BEng_DB.BDB_SessionOpen_Reset(oStm, theDtbName, True, DbModeEnum.READ_ONLY, True)
                            oStm.SessionDTB.oScr.Initialize()

                            If Not oStm.oDtb.WSP_Initialized Then
                                oStm.oDtb.WSP_Initialize()
                            End If

                        Case "TABLE"

                            If UBound(So) > 0 Then
                                oStm.oLay.LayTitle = So(1)
                            Else
                                oStm.oLay.LayTitle = String.Empty
                            End If

                            ' Each display flag is true only if its keyword appears anywhere in
                            ' the line, and false otherwise. A TABLE line therefore turns off
                            ' every flag it does not name.
                            FPSout.ShowHeaders = (InStr(rowL.ToUpper, "SHOWHEADERS") > 0)
                            FPSout.ShowHorizontalGrid = (InStr(rowL.ToUpper, "SHOWHORIZONTALGRID") > 0)
                            FPSout.ShowVerticalGrid = (InStr(rowL.ToUpper, "SHOWVERTICALGRID") > 0)
                            FPSout.ShowZeros = (InStr(rowL.ToUpper, "SHOWZEROS") > 0)

                            If InStr(rowL.ToUpper, " INDENT") > 0 Then
                                ' For TABLE "T" indent 4, ParseValue returns 4 and Indenting
                                ' becomes four spaces. Zero or a negative number leaves Indenting
                                ' unchanged.
                                n = CInt(ParseValue(" indent", rowL))
                                If n > 0 Then
                                    FPSout.Indenting = Space(n)
                                End If
                            End If

                        Case "BYROW"

                            ' Every cleaned piece after the command that matches an entity name
                            ' becomes a row entity (Grp 1), in line order. Other pieces, such as
                            ' option keywords, are skipped. Ents is filled from index 1 through
                            ' EntsNr.
                            For n = 1 To UBound(So)
                                If oStm.oDtb.WSP_Entity.ContainsKey(SoU(n)) Then
                                    oStm.oLay.EntsNr += 1
                                    oStm.oLay.Ents(oStm.oLay.EntsNr).idx = oStm.oDtb.WSP_Entity(SoU(n))
                                    oStm.oLay.Ents(oStm.oLay.EntsNr).Grp = 1
                                End If
                            Next

                            ' CShort of a Boolean gives -1 for True, so DwnTot is -1 unless
                            ' NOTOTALS appears, and then 0. RowsShowAll turns off with
                            ' HIDEEMPTYROWS.
                            oStm.oLay.DwnTot = CShort(InStr(rowL.ToUpper, "NOTOTALS") = 0)
                            oStm.oLay.RowsShowAll = InStr(rowL.ToUpper, "HIDEEMPTYROWS") = 0

                        Case "BYCOLUMN"

                            ' Same as BYROW, but the entities go to the columns (Grp 2).
                            For n = 1 To UBound(So)
                                If oStm.oDtb.WSP_Entity.ContainsKey(SoU(n)) Then
                                    oStm.oLay.EntsNr += 1
                                    oStm.oLay.Ents(oStm.oLay.EntsNr).idx = oStm.oDtb.WSP_Entity(SoU(n))
                                    oStm.oLay.Ents(oStm.oLay.EntsNr).Grp = 2
                                End If
                            Next

                            hideTot = InStr(rowL.ToUpper, "NOTOTALS") > 0

                            oStm.oLay.ColsShowAll = InStr(rowL.ToUpper, "HIDEEMPTYCOLUMNS") = 0

                        Case "BTPAGE"

                            ' Page entities go to the session's oScr list rather than the layout,
                            ' with Grp 3 and CurIdx starting at 0.
                            For n = 1 To UBound(So)
                                If oStm.oDtb.WSP_Entity.ContainsKey(SoU(n)) Then
                                    oStm.SessionDTB.oScr.EntsNr += 1
                                    oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).DDe = oStm.oDtb.EntTbl(oStm.oDtb.WSP_Entity(SoU(n)))
                                    oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).idx = oStm.oDtb.WSP_Entity(SoU(n))
                                    oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).CurIdx = 0
                                    oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).Grp = 3
                                End If
                            Next

                        Case "SHOW"

                            So = rowL.Split(ap1)
                            SoU = ArrayClean(So)

                            ' SoU(1) is looked up first as a cube, then as an entity, and the
                            ' original-case So(1) becomes the heading. A cube gives a tipo 1 block
                            ' holding the cube index in nam; an entity gives a tipo 6 block.
                            If oStm.oDtb.WSP_Cube.ContainsKey(SoU(1)) Then

                                ' Each added block grows Block by one with ReDim Preserve. Entries
                                ' 1 to BlockNr are the ones in use, which is the range the loop
                                ' after Lancio walks.
                                oStm.oLay.BlockNr += 1
                                ReDim Preserve oStm.oLay.Block(oStm.oLay.BlockNr)
                                oStm.oLay.Block(oStm.oLay.BlockNr).Initialize()
                                oStm.oLay.Block(oStm.oLay.BlockNr).tipo = 1
                                oStm.oLay.Block(oStm.oLay.BlockNr).nam = oStm.oDtb.WSP_Cube(SoU(1))
                                oStm.oLay.Block(oStm.oLay.BlockNr).hdn = So(1)

                            ElseIf oStm.oDtb.WSP_Entity.ContainsKey(SoU(1)) Then

                                oStm.oLay.BlockNr += 1
                                ReDim Preserve oStm.oLay.Block(oStm.oLay.BlockNr)
                                oStm.oLay.Block(oStm.oLay.BlockNr).Initialize()
                                oStm.oLay.Block(oStm.oLay.BlockNr).tipo = 6
                                oStm.oLay.Block(oStm.oLay.BlockNr).typ = 5
                                oStm.oLay.Block(oStm.oLay.BlockNr).DDe = oStm.oDtb.EntTbl(oStm.oDtb.WSP_Entity(SoU(1)))
                                oStm.oLay.Block(oStm.oLay.BlockNr).hdn = So(1)

                            ElseIf SoU(1) = "RULE" Then

                                ' For SHOW "Rule" "Margin", ParseText finds the quoted word Rule
                                ' in any case and returns the next quoted text, Margin. The first
                                ' rule with RulIdx above 0 whose title matches ignoring case
                                ' becomes a tipo 4 block with the trimmed rule title as heading.
                                ' If no rule matches, no block is added.
                                i = ParseText(ap1 & "Rule" & ap1, rowL)
                                If Not String.IsNullOrEmpty(i) Then
                                    For Each oRul As RULES_00.oRulType In oStm.oDtb.Rules.Values
                                        If oRul.RulIdx > 0 AndAlso oRul.RulTitle.ToUpper = i.ToUpper Then
                                            oStm.oLay.BlockNr += 1
                                            ReDim Preserve oStm.oLay.Block(oStm.oLay.BlockNr)
                                            oStm.oLay.Block(oStm.oLay.BlockNr).Initialize()
                                            oStm.oLay.Block(oStm.oLay.BlockNr).tipo = 4
                                            oStm.oLay.Block(oStm.oLay.BlockNr).RuleIdx = oRul.RulIdx
                                            oStm.oLay.Block(oStm.oLay.BlockNr).hdn = Trim(oRul.RulTitle)
                                            Exit For
                                        End If
                                    Next
                                End If

                            Else

                                Dim isFormula As Boolean = False
                                Dim BlockFunction As Integer = 0

                                ' Function names are compared in lowercase with spaces removed, so
                                ' "Cum Val" and "cumval" both give BlockFunction 5. The heading is
                                ' set to the standard name held in i.
                                Select Case Replace(LCase(So(1)), Space(1), String.Empty)
                                    Case "counter", "count"
                                        BlockFunction = 3
                                        i = "Counter"
                                    Case "cumcounter%", "cumcount%", "cumcounter", "cumcount", "cumulatedcounter%", "cumulatedcounter"
                                        BlockFunction = 4
                                        i = "Cumulated Counter %"
                                    Case "cumval", "cumulatedvalue"
                                        BlockFunction = 5
                                        i = "Cumulated Value"
                                    Case "vert%", "vert", "vertical%", "vertical"
                                        BlockFunction = 1
                                        i = "Vertical %"
                                    Case "cumvert%", "cumvert", "cumulatedvertical%", "cumulatedvertical"
                                        BlockFunction = 2
                                        i = "Cumulated Vertical %"
                                    Case "80-95", "80-95ranking"
                                        BlockFunction = 6
                                        i = "80-95 Ranking"
                                End Select

                                If BlockFunction > 0 Then
                                    oStm.oLay.BlockNr += 1
                                    ReDim Preserve oStm.oLay.Block(oStm.oLay.BlockNr)
                                    oStm.oLay.Block(oStm.oLay.BlockNr).Initialize()
                                    oStm.oLay.Block(oStm.oLay.BlockNr).tipo = 3
                                    oStm.oLay.Block(oStm.oLay.BlockNr).hdn = i
                                    oStm.oLay.Block(oStm.oLay.BlockNr).BlockFunction = BlockFunction
                                End If

                                If Not isFormula AndAlso BlockFunction = 0 Then
                                    ' A name that is no function, of one character or holding
                                    ' ( + - * / ^ &, is taken as a formula and stored as both
                                    ' expression and heading.
                                    isFormula = (Len(So(1)) = 1 Or InStr(So(1), "(") > 0 Or InStr(So(1), "+") > 0 Or InStr(So(1), "-") > 0 Or InStr(So(1), "*") > 0 Or InStr(So(1), "/") > 0)
                                    If Not isFormula Then
                                        isFormula = (InStr(So(1), "^") > 0 Or InStr(So(1), "&") > 0)
                                    End If
                                End If

                                ' Formula blocks (tipo 2) keep the text both as expression (alg)
                                ' and heading, with factor 1. A name that passes none of the tests
                                ' above adds no block, and its line is then ignored.
                                If isFormula Then
                                    oStm.oLay.BlockNr += 1
                                    ReDim Preserve oStm.oLay.Block(oStm.oLay.BlockNr)
                                    oStm.oLay.Block(oStm.oLay.BlockNr).Initialize()
                                    oStm.oLay.Block(oStm.oLay.BlockNr).tipo = 2
                                    oStm.oLay.Block(oStm.oLay.BlockNr).factor = 1
                                    oStm.oLay.Block(oStm.oLay.BlockNr).alg = So(1)
                                    oStm.oLay.Block(oStm.oLay.BlockNr).hdn = So(1)
                                End If

                            End If

                            'if the block has been added now or before
                            If Uindx <> oStm.oLay.BlockNr Then
                                ' Options are parsed only when this SHOW line added a block, and
                                ' they go to that newest block. hideTot from an earlier BYCOLUMN
                                ' NOTOTALS then clears its total.
                                ExecQueryBlock(oStm, oStm.oLay.Block(oStm.oLay.BlockNr), rowL, So, SoU)

                                If cElement Then oStm.oLay.Block(oStm.oLay.BlockNr).RowTot = False

                                If hideTot Then oStm.oLay.Block(oStm.oLay.BlockNr).tot = False

                                Uindx = oStm.oLay.BlockNr
                            End If

                        ' Reached only when SELECT or END_SELECT is followed by more text, since
                        ' lines made of just these words are handled before the split.
                        Case "SELECT"

                            cSelect = True

                        Case "END_SELECT"

                            cSelect = False

                        Case "END_TABLE"

                            ' Lines after END TABLE are never read.
                            Exit For

                    End Select

                End If
            End If
        Next

        ' Runs only after all lines are read, using the SELECT section's choices and the request's
        ' cache ID. BLK_00.Lancio is then run on the filled layout.
        AnswerSelLancio(oStm, lstUserSelections, lstUserSelectionsRef, Request.ServerCacheID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, 0)

        BLK_00.Lancio(oStm, oStm.oLay.OBJtype, 1, True, False, Nothing, True, False, False, False, False)

        ' A result with no columns or no rows raises an error instead of being returned empty.
        If oStm.oLay.ValuesCN = 0 Or oStm.oLay.ValuesRN = 0 Then
            Throw New BoardServerException(BoardErrorCodes.CANNOT_CREATE_DATA_LAYOUT)
        End If
        ' LancioRunning stays -1 while the values are read back and is set to 0 only at the end.
        ' DirtyValues is cleared first on the layout and on each block from 1 to BlockNr.
        oStm.oLay.LancioRunning = -1
        oStm.oLay.LancioBreak = 0
        oStm.oLay.DirtyValues = False

        For n = 1 To oStm.oLay.BlockNr
            oStm.oLay.Block(n).DirtyValues = False
        Next n

        layout.Values = SpreadGetHorizontal(oStm, Nothing)
        layout.SpreadColAttributes = SpreadAttColGet(oStm)
        layout.SpreadRowAttributes = SpreadAttRowGet(oStm)

        If PivotTable Then
            ' A pivot table needs at least one row entity (EntsDwnNr above 0), otherwise the call
            ' throws. SpreadAddForPivotTable is then given the response's values and row
            ' attributes.
            If oStm.oLay.EntsDwnNr = 0 Then Throw New BoardServerException(BoardErrorCodes.CANNOT_DO_PIVOT_TABLE_ON_COL)
            SpreadAddForPivotTable(layout.Values, oStm.oLay, layout.SpreadRowAttributes)
        End If

        oStm.oLay.LancioRunning = 0
        oStm.oLay.LancioBreak = 0

        Return layout

    End Function

    ' Common module for parse layout
    Private Function ExecQueryBlock(oStm As COMMON_TYPES_NET.oStmType, _
                                   ByRef Blk As BLOCKtype, _
                                   ByVal Row As String, ByVal RowItems() As String, ByVal RowItemsU() As String)

        ' Reads the options of one SHOW line into Blk. Blk is passed by reference, so the changes
        ' land in the layout's block entry. Most keyword tests search the uppercased line, while
        ' values are read from the original line by helpers that match the keyword ignoring case.
        ' Where several tests can match, the later assignment wins.
        Dim uRank As String
        Dim currentRow As String = Row.ToUpper
        Dim x As String = Row.ToLower
        Dim q As String
        Dim i As Integer
        ' @@ sets pyear to -1, and the marker is shortened to @ so the word after it is read the
        ' same way as for a single @.
        If InStr(x, " @@") > 0 Then
            Blk.pyear = -1
            x = Replace(x, " @@", " @")
        End If
        If InStr(x, " @") > 0 Then
            ' ParseText with " @" returns the word after the marker, up to the next space: for ...
            ' @ycv @fy, q is ycv.
            q = ParseText(" @", x)
            Select Case q.ToLower
                Case "pp" : Blk.BlockFunction = 1
                ' With @@py, pyear is already -1, so BlockFunction becomes 2. With a single @py,
                ' BlockFunction becomes 2 only if pyear is already non-zero; otherwise only pyear
                ' is set to -1.
                Case "py" : If Blk.pyear Then Blk.BlockFunction = 2 Else Blk.pyear = -1
                Case "ycv" : Blk.BlockFunction = 3
                Case "ymt" : Blk.BlockFunction = 4
                Case "yma" : Blk.BlockFunction = 5
                Case "lastvalue" : Blk.BlockFunction = 6
                Case "trend" : Blk.BlockFunction = 8
                Case "forecast" : Blk.BlockFunction = 9
            End Select
            ' This test uses BlockFunction whatever set it, including a code chosen by SHOW. So
            ' @ycv @fy gives BlockFunction 3 and FiscalYear 1, while @fy matches no keyword above
            ' and only counts when BlockFunction is already 3, 4 or 5.
            Select Case Blk.BlockFunction
                Case 3, 4, 5
                    uRank = Row.ToLower
                    If InStr(uRank, "@fy") > 0 Then
                        Blk.FiscalYear = 1
                    End If
                Case 8, 9
                    uRank = Row.ToLower
                    If InStr(uRank, "@icp") > 0 Then
                        Blk.NoCurPer = 1
                    End If
            End Select
        End If

        'Divide By
        If InStr(currentRow, " DIVIDEBY") > 0 Then
            ' For ... divideby 1000 dec 2, ParseValue stops at the space and factor becomes 1000.
            Blk.factor = ParseValue(" divideby", Row)
        End If
        'Cycle
        If InStr(currentRow, " CYCLE") > 0 Then
            Blk.Cycle = CShort(ParseValue(" cycle", Row))
        End If
        'Offset
        If InStr(currentRow, " OFFSET") > 0 Then
            Blk.offset = CShort(ParseValue(" offset", Row))
        End If
        'Decimals
        If InStr(currentRow, " DEC ") > 0 Then
            ' The search needs a space after DEC, so dec 2 matches and gives 2, but a DEC with
            ' nothing after it at the end of the trimmed line does not.
            Blk.dec = CShort(ParseValue(" dec ", Row))
        End If
        'Conditional Col
        If InStr(currentRow, " RED ") > 0 And InStr(currentRow, " GREEN ") > 0 Then
            Blk.red = ParseValue(" red ", Row)
            Blk.green = ParseValue(" green ", Row)
            Blk.CCmode = 1
            If InStr(currentRow, " BLOCKS ") > 0 Then Blk.CCmode = 2
        End If

        'KeepTop
        If InStr(currentRow, " KEEPTOP ") > 0 Then
            ' SortBlk is checked before this line's own SORT option is read further down. KEEPTOP
            ' therefore only takes effect when SortBlk is already above zero, for example from an
            ' earlier row. KeepTotals follows whether KeepTop is positive.
            If oStm.oLay.SortBlk > 0 Then
                oStm.oLay.KeepTop = CInt(ParseValue(" KeepTop ", Row))
                oStm.oLay.KeepTotals = oStm.oLay.KeepTop > 0
            End If
        End If

        'heading
        If InStr(currentRow, " HEADING ") > 0 Then
            ' For ... heading "Net Sales", ParseText returns Net Sales in its original case.
            Blk.hdn = ParseText(" heading ", Row)
        End If

        'Recalc
        If Blk.tipo = 2 And InStr(currentRow, " RECALC") > 0 Then
            ' Formula blocks with RECALC, and any block whose line contains NOTOTAL (which also
            ' matches NOTOTALS), lose their total and get TotMode 1.
            Blk.tot = 0
            Blk.TotMode = 1
        End If

        'NoTotal
        If InStr(currentRow, "NOTOTAL") > 0 Then
            Blk.tot = 0
            Blk.TotMode = 1
        End If

        'NoRowTotals
        If InStr(currentRow, "NOROWTOTALS") > 0 Then
            Blk.RowTot = 0
        End If

        'ShowZeros
        If InStr(currentRow, "SHOWZEROS") > 0 Then
            Blk.zeroShow = -1
        End If

        'HiddenBlock
        If InStr(currentRow, "HIDDENBLOCK") > 0 Then
            Blk.ColHide = -1
        End If

        'As number
        If Blk.tipo = 2 Then
            If InStr(currentRow, "ASNUMBER") > 0 Then
                Blk.AlgTyp = 0
            End If
            If InStr(currentRow, "ASTEXT") > 0 Then
                Blk.AlgTyp = 1
            End If
            If InStr(currentRow, "ASDATE") > 0 Then
                Blk.AlgTyp = 2
            End If
            If InStr(currentRow, "ASPICTURE") > 0 Then
                Blk.AlgTyp = 3
            End If
        End If
        If Blk.tipo = 6 Then
            If InStr(currentRow, "DISPLAYCODE") > 0 Then
                Blk.AlgTyp = 1
            End If
            If InStr(currentRow, "DISPLAYDESCRIPTION") > 0 Then
                Blk.AlgTyp = 2
            End If
            ' DISPLAYCODEANDDESCRIPTION also contains DISPLAYCODE, so it first sets AlgTyp to 1
            ' and then to 3.
            If InStr(currentRow, "DISPLAYCODEANDDESCRIPTION") > 0 Then
                Blk.AlgTyp = 3
            End If
        End If

        'Sort
        If InStr(currentRow, " SORT") > 0 Then
            ' The block being read is always the newest, so BlockNr is its index. ASCENDING only
            ' ever sets SortAscend to True; nothing here sets it back.
            oStm.oLay.SortBlk = oStm.oLay.BlockNr
            If InStr(currentRow, " ASCENDING") > 0 Then oStm.oLay.SortAscend = True
        End If
        'Rule
        If InStr(currentRow, " RULE") > 0 Then
            ' The rule name is read from the uppercased line and compared ignoring case. The rule
            ' title becomes the heading only when the block has none yet.
            Dim theRule As String = ParseText(" RULE ", currentRow)
            For Each oRul As RULES_00.oRulType In oStm.oDtb.Rules.Values
                If oRul.RulIdx > 0 AndAlso oRul.RulTitle.ToUpper = theRule.ToUpper Then
                    Blk.RuleIdx = oRul.RulIdx
                    If Not String.IsNullOrEmpty(Blk.hdn) Then Exit For
                    Blk.hdn = Trim(oRul.RulTitle)
                    Exit For
                End If
            Next
        End If

        'Refer To
        If InStr(currentRow, " REFERTO") > 0 Then
            ' Each entity named inside the square brackets adds one ReferTo entry, with the element
            ' that follows it: :{index} or :"name".
            Dim useru As String() = ParseDelimiters(" REFERTO", currentRow, "[", "]").Split(ap1)
            ' Example: REFERTO ["YEAR":{5}] splits into YEAR and :{5}, giving element index 5.
            ' ["COUNTRY":"ITALY"] splits into COUNTRY, : and ITALY, so the name sits two entries
            ' after the entity, and the first index GetElementList finds is used. The names come
            ' from the uppercased line.
            useru = ArrayClean(useru)
            Blk.ReferTo = New List(Of UserSelection)
            Dim ElementIndex As Int32
            For i = 0 To UBound(useru)
                Dim userSelection As New UserSelection
                If oStm.oDtb.WSP_Entity.ContainsKey(useru(i).ToUpper) Then
                    If InStr(useru(i + 1), "{") > 0 Then
                        Dim element As String = ParseDelimiters(":", useru(i + 1), "{", "}")
                        userSelection.EntityIdx = oStm.oDtb.WSP_Entity(useru(i).ToUpper)
                        ElementIndex = Val(element)
                    Else
                        Dim Idxs As List(Of Int32) = GetElementList(oStm, oStm.oDtb.WSP_Entity(useru(i).ToUpper), useru(i + 2))
                        userSelection.EntityIdx = oStm.oDtb.WSP_Entity(useru(i).ToUpper)
                        ElementIndex = Idxs(0)
                    End If
                    Dim userSelectionElement As New UserSelectionElement(ElementIndex)
                    userSelection.ElementsList.Add(userSelectionElement)
                    Blk.ReferTo.Add(userSelection)
                    ' Marks the block as having at least one ReferTo entry.
                    Blk.IsRefTo = -1
                End If
            Next
        End If

        'TotalBy
        If InStr(currentRow, " TOTALBY") > 0 Then
            ' Each matching entity adds its index padded to seven digits, so entities 3 and 12
            ' give "00000030000012".
            Blk.TotalByLst = String.Empty
            Dim useru As String() = ParseDelimiters(" TOTALBY", currentRow, "[", "]").Split(ap1)
            useru = ArrayClean(useru)
            For i = 0 To UBound(useru)
                If oStm.oDtb.WSP_Entity.ContainsKey(useru(i).ToUpper) Then
                    Blk.TotalByLst &= Format(oStm.oDtb.WSP_Entity(useru(i).ToUpper), "0000000")
                End If
            Next
        End If

        'DetailBy
        If InStr(currentRow, " DETAILBY") > 0 Then
            ' For DETAILBY, ParseDelimiters strips both the brackets and the quotes, so DETAILBY
            ' ["MONTH"] gives MONTH, uppercased from the line.
            Dim DettA As String = ParseDelimiters(" DETAILBY", currentRow, "[", "]")
            If oStm.oDtb.WSP_Entity.ContainsKey(DettA) Then
                Blk.AcrDDe = oStm.oDtb.EntTbl(oStm.oDtb.WSP_Entity(DettA))
            End If
        End If

        If InStr(currentRow, " FILTER") > 0 Then
            Dim CndNr As Int16
            Dim CndBlk As Int16 = oStm.oLay.BlockNr
            ' Read from the original-case line, so the ;or; and ;and; connectors are matched in
            ' lowercase only. Equals signs and spaces are removed first, so >= 100 is read as
            ' >100.
            Dim lf As String = ParseDelimiters("FILTER", Row, "[", "]")
            If InStr(lf, eq) > 0 Then lf = Replace(lf, eq, String.Empty)
            If InStr(lf, " ") > 0 Then lf = Replace(lf, " ", String.Empty)
            Dim lfA As String
            Dim lfB As String
            ' With a connector, a FilterType holding only CndBlk is added before the range
            ' conditions, and CndOr records which connector was used. A leading or; or and; sets
            ' CndOr for a single range.
            If InStr(lf, ";or;") > 0 Then
                lfA = Left(lf, InStr(lf, ";or;") - 1)
                lfB = Mid(lf, InStr(lf, ";or;") + 4)
                oStm.oLay.CndOr = True
                Dim oCnd As New FilterType
                oCnd.CndBlk = CndBlk
                oStm.oLay.Cnd.Add(oCnd)
            ElseIf InStr(lf, ";and;") > 0 Then
                lfA = Left(lf, InStr(lf, ";and;") - 1)
                lfB = Mid(lf, InStr(lf, ";and;") + 5)
                oStm.oLay.CndOr = False
                Dim oCnd As New FilterType
                oCnd.CndBlk = CndBlk
                oStm.oLay.Cnd.Add(oCnd)
            ElseIf Left(lf, 3) = "or;" Then
                lfA = Trim(Mid(lf, 4))
                lfB = ""
                oStm.oLay.CndOr = True
            ElseIf Left(lf, 4) = "and;" Then
                lfA = Trim(Mid(lf, 5))
                lfB = ""
                oStm.oLay.CndOr = False
            Else
                lfA = lf
                lfB = ""
            End If

            If LCase(lfA) <> "" Then
                Dim Min As String = ""
                Dim Max As String = ""
                ' Acts as the unset marker: a condition is added only when at least one bound
                ' differs from it, and a bound left unset is stored as this value.
                Dim MinRangeA As Double = -7452985.3
                Dim MaxRangeA As Double = -7452985.3
                ' In the min;max form a bare lower bound gets > and a bare upper bound gets <. So
                ' 100;500 becomes >100 and <500, which gives MinValue 100 and MaxValue 500.
                If InStr(lfA, sep) > 0 Then
                    Min = Trim(Left(lfA, InStr(lfA, sep) - 1))
                    If Left(Min, 1) <> ">" And Left(Min, 1) <> "<" Then
                        Min = ">" & Min
                    End If
                    Max = Trim(Mid(lfA, InStr(lfA, sep) + 1))
                    If Left(Max, 1) <> ">" And Left(Max, 1) <> "<" Then
                        Max = "<" & Max
                    End If
                Else
                    Min = Trim(lfA)
                    If Left(Min, 1) <> ">" And Left(Min, 1) <> "<" Then
                        ' A single value with no < or > becomes "0", which starts with neither
                        ' sign, so no condition is added for it.
                        Min = 0
                    End If
                End If
                ' The sign, not the position, decides the bound: <50 sets the maximum even when
                ' written first.
                If Left(Min, 1) = "<" Then MaxRangeA = Val(Mid(Min, 2))
                If Left(Min, 1) = ">" Then MinRangeA = Val(Mid(Min, 2))
                If Left(Max, 1) = "<" Then MaxRangeA = Val(Mid(Max, 2))
                If Left(Max, 1) = ">" Then MinRangeA = Val(Mid(Max, 2))
                If MaxRangeA <> -7452985.3 Or MinRangeA <> -7452985.3 Then
                    CndNr += 1
                    Dim oCnd As New FilterType
                    oCnd.CndBlk = CndBlk
                    oCnd.MinValue = MinRangeA : oCnd.MaxValue = MaxRangeA
                    oStm.oLay.Cnd.Add(oCnd)

                    ' The second range is read the same way, but only when the first one produced
                    ' a condition.
                    If LCase(lfB) <> "" Then
                        Min = ""
                        Max = ""
                        Dim MinRangeB As Double = -7452985.3
                        Dim MaxRangeB As Double = -7452985.3
                        If InStr(lfB, sep) > 0 Then
                            Min = Trim(Left(lfB, InStr(lfB, sep) - 1))
                            If Left(Min, 1) <> ">" And Left(Min, 1) <> "<" Then
                                Min = ">" & Min
                            End If
                            Max = Trim(Mid(lfB, InStr(lfB, sep) + 1))
                            If Left(Max, 1) <> ">" And Left(Max, 1) <> "<" Then
                                Max = "<" & Max
                            End If
                        Else
                            Min = Trim(lfB)
                            If Left(Min, 1) <> ">" And Left(Min, 1) <> "<" Then
                                Min = 0
                            End If
                        End If
                        If Left(Min, 1) = "<" Then MaxRangeB = Val(Mid(Min, 2))
                        If Left(Min, 1) = ">" Then MinRangeB = Val(Mid(Min, 2))
                        If Left(Max, 1) = "<" Then MaxRangeB = Val(Mid(Max, 2))
                        If Left(Max, 1) = ">" Then MinRangeB = Val(Mid(Max, 2))
                        If MaxRangeB <> -7452985.3 Or MinRangeB <> -7452985.3 Then
                            CndNr += 1
                            oCnd = New FilterType
                            oCnd.CndBlk = CndBlk
                            oCnd.MinValue = MinRangeB : oCnd.MaxValue = MaxRangeB
                            oStm.oLay.Cnd.Add(oCnd)
                        End If
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the number that follows HereOperator, found ignoring case, or the number at the
    ''' start when HereOperator is empty. The text is cut at the first ; and then at the first
    ''' space, and Val reads the leading number: " divideby" on ... divideby 1000 dec 2 gives 1000.
    ''' Text that does not start with a number gives 0. The callers in this module check that the
    ''' keyword is present first.
    ''' </summary>
    Public Function ParseValue(ByVal HereOperator As String, ByVal HereString As String) As Single

        If String.IsNullOrEmpty(HereOperator) Then
            HereString = Trim(HereString)
        Else
            HereString = Trim(Mid(HereString, InStr(HereString.ToUpper, HereOperator.ToUpper) + Len(HereOperator)))
        End If
        If InStr(HereString, sep) > 0 Then
            HereString = Trim(Left(HereString, InStr(HereString, sep)))
        End If

        If InStr(HereString, " ") > 0 Then
            HereString = Trim(Left(HereString, InStr(HereString, " ")))
        End If

        Return Val(HereString)

    End Function

    ''' <summary>
    ''' Returns the text after HereOperator, found ignoring case. For an operator that trims to @,
    ''' the result is the next word, cut at the first space. For any other operator it is the text
    ''' between the next pair of double quotes, so " heading " on ... heading "Net Sales" gives Net
    ''' Sales.
    ''' </summary>
    Private Function ParseText(ByVal HereOperator As String, _
                               ByVal HereString As String) As String

        If String.IsNullOrEmpty(HereOperator) Then
            HereString = Trim(HereString)
        Else
            HereString = Trim(Mid(HereString, InStr(HereString.ToUpper, HereOperator.ToUpper) + Len(HereOperator)))
        End If
        If Trim(HereOperator) = "@" Then
            If InStr(HereString, " ") > 0 Then
                HereString = Trim(Left(HereString, InStr(HereString, " ")))

            End If
        Else
            HereString = Mid(HereString, InStr(HereString, ap1) + 1)
            HereString = Left(HereString, InStr(HereString, ap1) - 1)
        End If
        Return HereString

    End Function

    ''' <summary>
    ''' Returns the text between the first strFrom after HereOperator and the next strTo, so "
    ''' TOTALBY" with [ and ] on TOTALBY ["A" "B"] gives "A" "B". When HereOperator contains
    ''' DETAILBY, the enclosing double quotes are also removed. An empty HereOperator searches the
    ''' whole trimmed string.
    ''' </summary>
    Private Function ParseDelimiters(ByVal HereOperator As String, _
                                    ByVal HereString As String, _
                                    ByVal strFrom As String, ByVal strTo As String) As String

        If String.IsNullOrEmpty(HereOperator) Then
            HereString = Trim(HereString)
        Else
            HereString = Trim(Mid(HereString, InStr(HereString.ToUpper, HereOperator.ToUpper) + Len(HereOperator)))
        End If
        HereString = Mid(HereString, InStr(HereString, strFrom) + Len(strFrom))
        HereString = Left(HereString, InStr(HereString, strTo) - 1)
        If InStr(HereOperator.ToUpper, "DETAILBY") > 0 Then
            HereString = Mid(HereString, InStr(HereString, ap1) + 1)
            HereString = Left(HereString, InStr(HereString, ap1) - 1)
        End If
        Return HereString

    End Function

    ''' <summary>
    ''' Get list of elements given string (example "Italy", "Canada", "Germany" or {indexId}).
    ''' </summary>
    ''' <param name="oStm">Statement system object</param>
    ''' <param name="EntityIdx">Entity index</param>
    ''' <param name="Row">String with elements to search</param>
    Private Function GetElementList(oStm As COMMON_TYPES_NET.oStmType, EntityIdx As Integer, Row As String) As List(Of Integer)
        Dim elements As New List(Of Integer)
        ' Brace form: every number between braces is an element index, so {12}{7} gives 12 and 7.
        ' A piece whose value is 0, such as a comma between braces, is skipped.
        If InStr(Row, "{") > 0 Then
            Row = Replace(Row, "}", "{")
            Dim ListSepU As String() = Row.Split("{")
            ' The return value is not needed here, because ArrayClean compacts ListSepU itself
            ' through its ByRef parameter.
            ArrayClean(ListSepU)
            Dim TotalCatNr As Integer = UBound(ListSepU)
            For i As Integer = 0 To TotalCatNr
                If Val(ListSepU(i)) <> 0 Then
                    elements.Add(CInt(Val(ListSepU(i))))
                End If
            Next

        Else
            ' Name form: each quoted name is looked up with NetInterface.DDSearchDo at the level
            ' EntTbl gives for the entity. The list stops at the first name not found, so names
            ' after it are dropped.
            Dim ListSepU As String() = Row.Split(ap1)
            ArrayClean(ListSepU)
            Dim TotalCatNr As Integer = UBound(ListSepU)
            Dim EntityLevel As Integer
            Dim searchElementIndex As Integer
            Dim searchElementCode As String
            Dim Found As Boolean
            For i As Integer = 0 To TotalCatNr
                EntityLevel = oStm.oDtb.EntTbl(EntityIdx)
                Found = NetInterface.DDSearchDo(oStm, ListSepU(i), searchElementCode, EntityLevel, EntityLevel, EntityLevel, searchElementIndex)
                If Not Found Then
                    Exit For
                Else
                    elements.Add(searchElementIndex)
                End If
            Next
        End If
        Return elements
    End Function

    ''' <summary>
    ''' Trims every entry, moves the non-empty ones to the front of TestArray and shrinks it, so the
    ''' caller's array changes in place. It returns an uppercase copy with the same indices. An
    ''' all-blank array leaves both arrays with length 0. Any exception, such as from a Nothing
    ''' array, is swallowed and Nothing is returned.
    ''' </summary>
    Private Function ArrayClean(ByRef TestArray As String()) As String()
        Try
            Dim j As Integer = -1
            For i As Integer = 0 To TestArray.Length - 1
                If Not String.IsNullOrEmpty(Trim(TestArray(i))) Then
                    j += 1
                    TestArray(j) = Trim(TestArray(i))
                End If
            Next
            ReDim Preserve TestArray(j)
            Dim Xb(j) As String
            For i As Integer = 0 To j
                Xb(i) = TestArray(i).ToUpper
            Next
            Return Xb
        Catch ex As Exception
        End Try
    End Function

#End Region


End Module
