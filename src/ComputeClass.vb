' Runs layout-block formulas through a FarPoint Spread sheet model (SF), used as a one- or
' two-column calculator whose rows mirror the layout's value columns. GloFormuleFF must run first.
' It sizes the sheet, turns each block's formula text into per-row A1-style formulas through
' GloFormuleFFfun, sets them into SF, and decides whether jobs use the Evaluator (ev2, formula)
' instead. The ValuesCalc methods then copy each value row's input blocks into the sheet,
' recalculate, and write computed blocks back into ValuesN. CanUseNull probes the sheet to decide
' whether null inputs may stay null.
Imports BEn
Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.CellType
Imports FarPoint.Win.Spread.Model
Imports System
Imports COMMON_TYPES_NET
Imports NetInterface
Imports EvalBEng
Imports CalcularLogics
Imports CalcEXLogics

''' <summary>
''' SF, the formula arrays, BlockDT, UseEvaluator, ev2 and formula are instance state that
''' GloFormuleFF fills and the ValuesCalc methods read. Calls on one instance must follow that
''' order, and they always work on the layout prepared last.
''' </summary>
Public NotInheritable Class ComputeClass
    Dim smartNEW As String
    Private FormulaF() As String
    ''' <summary>
    ''' Indexed by sheet row (1 to ValuesCN) and holds the column-1 formula text. GloFormuleFFfun
    ''' builds it only by appending, so it must be re-dimensioned empty before each build.
    ''' </summary>
    Public FormulaFF() As String
    ''' <summary>
    ''' Column-2 counterpart of FormulaFF, built only when some block uses DT( or GT(. Its cell
    ''' references always point at column B.
    ''' </summary>
    Private FormulaDT() As String
    ''' <summary>
    ''' Per block, True when the block's formula contains DT( or GT(. ValuesCalcFF uses it to leave
    ''' such blocks unread on some rows.
    ''' </summary>
    Private BlockDT() As Boolean
    Private FormulaIn() As Boolean
    Private FormulaInDT() As Boolean
    ''' <summary>
    ''' The sheet used as the calculator: its rows are the layout's value columns, and only columns
    ''' 1 and 2 are used.
    ''' </summary>
    Public SF As New DefaultSheetDataModel
    ''' <summary>
    ''' Created in GloFormuleFF only when UseEvaluator is still True after all its checks;
    ''' ValuesCalcFFjobEV needs both ev2 and formula.
    ''' </summary>
    Public ev2 As Evaluator
    Public formula As opCode
    ''' <summary>
    ''' Chooses between ValuesCalcFFjobEV and ValuesCalcFFjobSS; GloFormuleFF resets and recomputes
    ''' it on every call.
    ''' </summary>
    Public UseEvaluator As Boolean
    ''' <summary>
    ''' When True, GloFormuleFF keeps UseEvaluator False, so jobs go through the sheet.
    ''' </summary>
    Public UseCalcEX As Boolean
    Public UseCalcEXargs As String

    Public Sub New()
        ' Automatic calculation is off so that writing many inputs triggers no recalculation;
        ' every calculating method calls Recalculate itself after filling a row.
        SF.AutoCalculation = False
    End Sub

    ''' <summary>
    ''' Tests whether the target block's first cell becomes 0 whenever any one input is 0 and the
    ''' others are 100. For each non-target block kk with DDv &gt; 0, it writes 0 into kk's first
    ''' row and 100 into the first row of every other such block, recalculates, and requires the
    ''' target to read 0. Example: a target A*B gives 0*100 = 0 and 100*0 = 0, so True; a target A+B
    ''' gives 100, so False. An input typ outside 1-4 and 10, a non-numeric target AlgTyp, or an
    ''' exception also yields False.
    ''' </summary>
    Public Function CanUseNull(oStm As COMMON_TYPES_NET.oStmType) As Boolean
        Dim ff As Short
        Dim jj As Integer
        Dim kk As Short
        Dim oLay As TYPES_Layout.LayoutType
        Dim TARGET As Short
        oLay = oStm.oLay
        Try
            ' TARGET is the job's target block, which never receives probe values.
            TARGET = oStm.SessionDTB.oJob.JOBtargetBlk
            For kk = 1 To oLay.BlockNr
                If kk <> TARGET AndAlso oLay.Block(kk).DDv > 0 Then
                    For ff = 1 To oLay.BlockNr
                        If ff <> TARGET AndAlso oLay.Block(ff).DDv > 0 Then
                            Select Case oLay.Block(ff).typ
                                Case 1 To 4, 10
                                    ' jj is the 1-based first row of block ff, and SF.SetValue
                                    ' takes 0-based rows, hence jj - 1.
                                    jj = oLay.Block(ff).Bini + 1
                                    If kk = ff Then
                                        SF.SetValue(jj - 1, 0, 0.0#)
                                    Else
                                        SF.SetValue(jj - 1, 0, 100.0#)
                                    End If
                                Case Else
                                    ' Exit Function inside Try still runs the Finally reset and
                                    ' returns the default False.
                                    Exit Function
                            End Select
                        End If
                    Next ff
                    ' Needed because AutoCalculation is off; without it the target would still
                    ' hold its previous result.
                    SF.Recalculate()
                    Select Case oLay.Block(TARGET).AlgTyp
                        Case 0
                            jj = oLay.Block(TARGET).Bini + 1
                            If SF_GetNumberRC(jj, 1) = 0 Then
                                ' A zero target only moves on to the next probe; True is reached
                                ' only after every probe passed.
                                Continue For
                            Else
                                Exit Function
                            End If
                        Case Else
                            Exit Function
                    End Select
                End If
            Next kk
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Puts every probed first-row cell back to 0 whatever the outcome, so probe values do
            ' not stay in the sheet for later calculations. Errors during this reset are ignored.
            Try
                For ff = 1 To oLay.BlockNr
                    If ff <> TARGET AndAlso oLay.Block(ff).DDv > 0 Then
                        Select Case oLay.Block(ff).typ
                            Case 1 To 4, 10
                                jj = oLay.Block(ff).Bini + 1
                                SF.SetValue(jj - 1, 0, 0)
                        End Select
                    End If
                Next ff
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Uses RecalculateAll, while the calculating methods call SF.Recalculate directly.
    ''' </summary>
    Public Sub SF_Recalculate()
        SF.RecalculateAll()
    End Sub

    ''' <summary>
    ''' Sets both dimensions, then clears the model's contents.
    ''' </summary>
    Public Sub SF_Resize(ByVal MaxRows As Integer, ByVal MaxCols As Integer)
        SF.RowCount = MaxRows
        SF.ColumnCount = MaxCols
        SF.Clear(-1, -1, -1, -1)
    End Sub
    Public Sub SF_SetMaxCols(ByVal MaxCols As Integer)
        SF.ColumnCount = MaxCols
    End Sub
    Public Sub SF_ClearRangeAll(ByVal DataOnly As Boolean)
        SF.Clear(-1, -1, -1, -1)
    End Sub

    Public Sub SF_SetMaxRows(ByVal MaxRows As Integer)
        SF.RowCount = MaxRows
    End Sub
    Public Function SF_GetMaxCols() As Integer
        Return SF.ColumnCount
    End Function
    Public Function SF_GetMaxRows() As Integer
        Return SF.RowCount
    End Function

    ''' <summary>
    ''' Each SF_*RC wrapper takes a 1-based row and column and passes 0-based indexes to the model,
    ''' so (5, 1) addresses model cell (4, 0). CInt raises an overflow error for values outside the
    ''' Integer range.
    ''' </summary>
    Public Sub SF_SetFormulaRC(ByVal Row As Long, ByVal Col As Long, ByVal HereFormula As String)
        SF.SetFormula(CInt(Row - 1), CInt(Col - 1), HereFormula)
    End Sub
    Public Function SF_GetFormulaRC(ByVal Row As Long, ByVal Col As Long) As String
        Dim formulaText As String
        formulaText = SF.GetFormula(CInt(Row - 1), CInt(Col - 1))
        Return formulaText
    End Function

    ''' <summary>
    ''' Returns -1 for a numeric cell and -2 otherwise. An exception also yields -1, so a -1 result
    ''' should still be read through SF_GetNumberRC, which returns 0 on failure.
    ''' </summary>
    Public Function SF_GetTypeRC(ByVal Row As Long, ByVal Col As Long) As Integer
        Try
            If IsNumeric(SF.GetValue(CInt(Row - 1), CInt(Col - 1))) = True Then
                Return -1
            Else
                Return -2
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public Sub SF_SetNumberRC(ByVal Row As Long, ByVal Col As Long, ByVal HereNumber As Double)
        SF.SetValue(CInt(Row - 1), CInt(Col - 1), HereNumber)
    End Sub

    ''' <summary>
    ''' Non-numeric or unreadable cells give 0.0 rather than an error. For example, a text cell
    ''' "abc" reads as 0, while the string "12" converts to 12.
    ''' </summary>
    Public Function SF_GetNumberRC(ByVal Row As Long, ByVal Col As Long) As Double
        Try
            If IsNumeric(SF.GetValue(CInt(Row - 1), CInt(Col - 1))) = True Then
                Return CDbl(SF.GetValue(CInt(Row - 1), CInt(Col - 1)))
            Else
                Return 0.0#
            End If
        Catch ex As Exception
            Return 0.0#
        End Try
    End Function

    ''' <summary>
    ''' A zero OLE date clears the cell instead of storing 0. A Nothing or default DateTime argument
    ''' becomes that zero date, which is how callers blank date cells.
    ''' </summary>
    Public Sub SF_SetDateRC(ByVal Row As Long, ByVal Col As Long, ByVal HereDate As DateTime)
        If HereDate.ToOADate() = 0.0# Then
            SF.SetValue(CInt(Row - 1), CInt(Col - 1), Nothing)
        Else
            SF.SetValue(CInt(Row - 1), CInt(Col - 1), HereDate.ToOADate)
        End If
    End Sub

    ''' <summary>
    ''' Accepts either a stored DateTime or an OLE serial number and drops the time of day by
    ''' truncating the serial (45000.75 becomes 45000). It returns a date only when the whole-day
    ''' serial is above 18263; empty cells, lower serials and conversion failures all return
    ''' Nothing.
    ''' </summary>
    Public Function SF_GetDateRC(ByVal Row As Long, ByVal Col As Long) As System.Nullable(Of DateTime)
        Try
            Dim readValue = SF.GetValue(CInt(Row - 1), CInt(Col - 1))
            If Not IsNothing(readValue) Then
                Dim dd As DateTime
                Dim ddNUM As Double
                If TypeOf readValue Is DateTime Then
                    dd = CDate(readValue)
                    ddNUM = dd.ToOADate
                Else
                    ddNUM = CDbl(readValue)
                End If
                ddNUM = Math.Truncate(ddNUM)
                dd = DateTime.FromOADate(ddNUM)
                If ddNUM > 18263 Then
                    Return CDate(dd)
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Sub SF_SetTextRC(ByVal Row As Long, ByVal Col As Long, ByVal HereText As String)
        SF.SetValue(CInt(Row - 1), CInt(Col - 1), HereText)
    End Sub
    Public Function SF_GetTextRC(ByVal Row As Long, ByVal Col As Long) As String
        Dim cellValue As Object
        ' On Error Resume Next makes a failed read fall through to CStr of the unassigned
        ' cellValue instead of raising.
        On Error Resume Next
        cellValue = SF.GetValue(CInt(Row - 1), CInt(Col - 1))
        Return CStr(cellValue)
    End Function
    Public Sub SF_SetObjectRC(ByVal Row As Long, ByVal Col As Long, ByVal HereObj As Object)
        SF.SetValue(CInt(Row - 1), CInt(Col - 1), HereObj)
    End Sub

    Public Function SF_GetObjectRC(ByVal Row As Long, ByVal Col As Long) As Object
        ' Errors are suppressed, so a failed read ends the function with Nothing as its result.
        On Error Resume Next
        Return SF.GetValue(CInt(Row - 1), CInt(Col - 1))
    End Function

    ''' <summary>
    ''' Returns the trimmed formula text. When the text holds a double quote, it is rebuilt
    ''' character by character while ThereAreQuotes toggles at each quote, and the trimmed rebuilt
    ''' text is returned; empty or quote-free input returns after the first Trim.
    ''' </summary>
    Public Function UniFormula(ByVal wStr As String) As String
        Dim i As Short, OUTstring As String, ThereAreQuotes As Boolean
        Dim Z$
        On Error Resume Next
        UniFormula = Trim(wStr)
        If wStr = String.Empty Then Exit Function
        If InStr(wStr, Chr(34)) = 0 Then Exit Function
        ThereAreQuotes = False : OUTstring = String.Empty
        For i = 1 To Len(wStr)
            Z$ = Mid(wStr, i, 1)
            If Z$ = Chr(34) Then
                If ThereAreQuotes Then
                    ThereAreQuotes = False
                Else
                    ThereAreQuotes = True
                End If
            End If
            OUTstring = OUTstring & Z$
        Next i
        Return Trim(OUTstring)
    End Function

    ''' <summary>
    ''' Computes every value row through the sheet. For each row Here = ValuesROW(ww).Vrow, it
    ''' writes the input blocks (DatoNum, ListaCiclante, DatoConstante) into the sheet,
    ''' recalculates, and reads computed blocks back into ValuesN. Rows with Vrow &lt;= 0 are
    ''' skipped, and On Error Resume Next leaves a failing cell unchanged while the loop goes on.
    ''' </summary>
    Public Sub ValuesCalcFF(ByVal oStm As COMMON_TYPES_NET.oStmType)
        Dim ww, Here, BL As Short
        Dim BIN As Integer
        Dim oLay As TYPES_Layout.LayoutType
        Dim oVals As TYPES_Layout.ValuesJtype
        oLay = oStm.oLay : oVals = oLay.ValuesN
        On Error Resume Next
        ' TotEnd(BL) is the last row processed for each block. An Incognita block, or a Special =
        ' 1 block when STOsaveVals is off, loses its last row when it has tot and more than one
        ' row: Bini = 10, Bend = 14 gives rows 11 to 13, while Bini = 10, Bend = 11 keeps row 11.
        Dim TotEnd(oLay.BlockNr) As Integer
        Dim OnlyOneCol As Boolean, NormalFlux As Boolean
        ' True when the sheet has two columns, which GloFormuleFF sets up when some block uses DT(
        ' or GT(.
        OnlyOneCol = SF_GetMaxCols() = 2
        For BL = 1 To oLay.BlockNr
            TotEnd(BL) = oLay.Block(BL).Bend
            If oLay.Block(BL).tipo = enBlkTipo.Incognita Or (oLay.Block(BL).Special = 1 And Not oLay.LayProps.STOsaveVals) Then
                If oLay.Block(BL).tot Then
                    If oLay.Block(BL).Bend > oLay.Block(BL).Bini + 1 Then
                        TotEnd(BL) = TotEnd(BL) - 1
                    End If
                End If
            End If
        Next
        If OnlyOneCol Then ' fastest execution, but shows one col only ... 
            ' reverse order to solve Rife of previous rows
            For ww = oLay.ValuesRN To 2 Step -1
                Here = oLay.ValuesROW(ww).Vrow
                If Here > 0 Then
                    NormalFlux = False
                    ' NormalFlux decides whether column 2 also receives this row's inputs. It is
                    ' True on the last row when the previous row's rife is positive. It is also
                    ' True on a row with negative rife when the previous rife is positive and rife
                    ' Mod 10 is -1; VB Mod keeps the dividend's sign, so -11 and -21 qualify while
                    ' -12 does not.
                    If ww = oLay.ValuesRN And oLay.ValuesROW(ww - 1).rife > 0 Then
                        NormalFlux = True
                    ElseIf oLay.ValuesROW(ww).rife < 0 Then
                        If (oLay.ValuesROW(ww - 1).rife > 0) And (oLay.ValuesROW(ww).rife Mod 10 = -1) Then NormalFlux = True
                    End If
                    For BL = 1 To oLay.BlockNr
                        If oLay.Block(BL).tipo = enBlkTipo.DatoNum Or oLay.Block(BL).tipo = enBlkTipo.ListaCiclante Or oLay.Block(BL).tipo = enBlkTipo.DatoConstante Then
                            Select Case oLay.Block(BL).typ
                                Case 1 To 4, 10
                                    ' DatoConstante values are read through the default indexer of
                                    ' oVals, while other numeric blocks are read through
                                    ' oVals.DBL.
                                    If oLay.Block(BL).tipo = enBlkTipo.DatoConstante Then
                                        For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                            SF_SetNumberRC(BIN, 1, oVals(Here, BIN))
                                            If NormalFlux Then
                                                SF_SetNumberRC(BIN, 2, oVals(Here, BIN))
                                            End If
                                        Next BIN
                                    Else
                                        For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                            SF_SetNumberRC(BIN, 1, oVals.DBL(Here, BIN))
                                            If NormalFlux Then
                                                SF_SetNumberRC(BIN, 2, oVals.DBL(Here, BIN))
                                            End If
                                        Next BIN
                                    End If
                                Case 5, 6
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        SF_SetTextRC(BIN, 1, oVals(Here, BIN))
                                        If NormalFlux Then
                                            SF_SetTextRC(BIN, 2, oVals(Here, BIN))
                                        End If
                                    Next BIN
                                Case 7
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        ' A date is written only when it is present, parses as a
                                        ' date and is not the zero OLE date. Anything else falls
                                        ' through to writing Nothing, which SF_SetDateRC turns
                                        ' into an empty cell.
                                        If Not IsNothing(oVals(Here, BIN)) AndAlso IsDate(oVals(Here, BIN)) Then
                                            If DateValue(oVals(Here, BIN)).ToOADate() <> 0.0# Then
                                                SF_SetDateRC(BIN, 1, oVals(Here, BIN))
                                                If NormalFlux Then
                                                    SF_SetDateRC(BIN, 2, oVals(Here, BIN))
                                                End If
                                                ' Skips the clearing writes below once a valid date
                                                ' has been stored.
                                                Continue For
                                            End If
                                        End If
                                        SF_SetDateRC(BIN, 1, Nothing)
                                        If NormalFlux Then
                                            SF_SetDateRC(BIN, 2, Nothing)
                                        End If
                                    Next BIN
                            End Select
                        End If
                    Next BL
                    ' One recalculation per value row, after all of that row's inputs are in
                    ' place; results are then read from column 1 only.
                    SF.Recalculate()
                    For BL = 1 To oLay.BlockNr
                        If oLay.Block(BL).tipo = enBlkTipo.Incognita Then
                            ' On rows with rife <= 0, the total rows of Incognita blocks keep
                            ' their stored values.
                            If oLay.ValuesROW(ww).rife <= 0 AndAlso oLay.Block(BL).tot Then Continue For
                            For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                ' AlgTyp picks the reader: 0 numeric, 1 and 3 text, 2 date. Any
                                ' other AlgTyp leaves the stored value untouched.
                                Select Case oLay.Block(BL).AlgTyp
                                    Case 0 'numeric
                                        oVals.DBL(Here, BIN) = SF_GetNumberRC(BIN, 1)
                                    Case 1, 3 'text, duration
                                        oVals(Here, BIN) = SF_GetTextRC(BIN, 1)
                                    Case 2 ' dates
                                        oVals(Here, BIN) = SF_GetDateRC(BIN, 1)
                                End Select
                            Next BIN
                        End If
                    Next BL
                End If
            Next ww
            Exit Sub ' Exit From this sub
        Else    ' slower execution, but shows both the columns ...still working in spread 2 Only
            ' With any other column count, rows are processed in ascending order and only column 1
            ' is written.
            For ww = 2 To oLay.ValuesRN
                Here = oLay.ValuesROW(ww).Vrow
                If Here > 0 Then
                    For BL = 1 To oLay.BlockNr
                        ' Unlike the two-column path, Incognita blocks are written as inputs too,
                        ' and DatoNum blocks with Special = 1 are written only when STOsaveVals is
                        ' on.
                        If (oLay.Block(BL).tipo = enBlkTipo.DatoNum AndAlso (oLay.Block(BL).Special = 0 OrElse oLay.LayProps.STOsaveVals)) OrElse _
                           (oLay.Block(BL).tipo = enBlkTipo.Incognita Or oLay.Block(BL).tipo = enBlkTipo.ListaCiclante Or oLay.Block(BL).tipo = enBlkTipo.DatoConstante) Then
                            Select Case oLay.Block(BL).typ
                                Case 1 To 4, 10
                                    If oLay.Block(BL).tipo = enBlkTipo.DatoConstante Then
                                        For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                            SF.SetValue(BIN - 1, 0, oVals(Here, BIN))
                                        Next BIN
                                    Else
                                        For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                            SF.SetValue(BIN - 1, 0, oVals.DBL(Here, BIN))
                                        Next BIN
                                    End If

                                Case 5, 6
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        SF_SetTextRC(BIN, 1, oVals(Here, BIN))
                                    Next BIN
                                Case 7
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        If Not IsNothing(oVals(Here, BIN)) AndAlso IsDate(oVals(Here, BIN)) Then
                                            If DateValue(oVals(Here, BIN)).ToOADate() <> 0.0# Then
                                                SF_SetDateRC(BIN, 1, oVals(Here, BIN))
                                                Continue For
                                            End If
                                        End If
                                        SF_SetDateRC(BIN, 1, Nothing)
                                    Next BIN
                            End Select
                        End If
                    Next BL
                    SF.Recalculate()
                    For BL = 1 To oLay.BlockNr
                        ' Read-back covers Incognita blocks, plus Special = 1 blocks when
                        ' STOsaveVals is off. When EntsDwnNr is not zero and the row's rife <= 0,
                        ' blocks with tot or a DT(/GT( formula keep their stored values.
                        If oLay.Block(BL).tipo = enBlkTipo.Incognita OrElse (oLay.Block(BL).Special = 1 AndAlso Not oLay.LayProps.STOsaveVals) Then
                            If oLay.EntsDwnNr <> 0 AndAlso oLay.ValuesROW(ww).rife <= 0 AndAlso (oLay.Block(BL).tot Or BlockDT(BL)) Then Continue For

                            Select Case oLay.Block(BL).AlgTyp
                                Case 0 'numeric
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        oVals.DBL(Here, BIN) = SF_GetNumberRC(BIN, 1)
                                    Next BIN
                                Case 1, 3 'text, duration
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        oVals(Here, BIN) = SF_GetTextRC(BIN, 1)
                                    Next BIN
                                Case 2 ' dates
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        oVals(Here, BIN) = SF_GetDateRC(BIN, 1)
                                    Next BIN
                            End Select
                        End If
                    Next BL
                End If
            Next ww
        End If
    End Sub

    ''' <summary>
    ''' Sends a job calculation to the evaluator or to the sheet according to UseEvaluator, which
    ''' GloFormuleFF must already have set.
    ''' </summary>
    Public Sub ValuesCalcFFjob(ByVal oStm As COMMON_TYPES_NET.oStmType)
        If UseEvaluator Then
            ValuesCalcFFjobEV(oStm)
        Else
            ValuesCalcFFjobSS(oStm)
        End If
    End Sub

    ''' <summary>
    ''' Evaluates the single parsed formula per cell without touching the sheet. Blocks 1 to BlockNr
    ''' - 1 become variables A, B, C and so on (Chr(64 + BL)), and the result goes to the TARGET
    ''' block at the same offset. If an input is null while JOBassumeNullEqZero is off, the target
    ''' gets 0 instead of formula.Value.
    ''' </summary>
    Public Sub ValuesCalcFFjobEV(ByVal oStm As COMMON_TYPES_NET.oStmType)
        Dim ww, jwNum, jw, BL As Short
        Dim Here, BIN, TARGET As Integer
        Dim oLay As TYPES_Layout.LayoutType
        Dim oVals As TYPES_Layout.ValuesJtype
        oLay = oStm.oLay : oVals = oLay.ValuesN
        Dim TotEnd(oLay.BlockNr) As Integer
        TARGET = oStm.SessionDTB.oJob.JOBtargetBlk
        Dim numberOfTrue As Integer
        Dim NooneIsNULL As Boolean
        ' Same TotEnd rule as in ValuesCalcFF.
        For BL = 1 To oLay.BlockNr
            TotEnd(BL) = oLay.Block(BL).Bend
            If oLay.Block(BL).tipo = enBlkTipo.Incognita Or (oLay.Block(BL).Special = 1 And Not oLay.LayProps.STOsaveVals) Then
                If oLay.Block(BL).tot AndAlso oLay.Block(BL).Bend > oLay.Block(BL).Bini + 1 Then
                    TotEnd(BL) = TotEnd(BL) - 1
                End If
            End If
        Next
        ' With JOBcnj > 0, every row index from 1 to ValuesRN is used directly. Otherwise rows 2
        ' to ValuesRN are mapped through ValuesROW(ww).Vrow, and rows with Vrow <= 0 are skipped.
        If oStm.SessionDTB.oJob.JOBcnj > 0 Then
            jwNum = oLay.ValuesRN
            For jw = 1 To jwNum
                ' BIN is an offset added to each block's Bini, so every block is read at the same
                ' relative position; the offset range comes from block 1.
                For BIN = oLay.Block(1).Bini To TotEnd(1) - 1
                    NooneIsNULL = True
                    For BL = 1 To oLay.BlockNr - 1
                        If oVals.GetIsNothingDBL(jw, oLay.Block(BL).Bini + BIN) AndAlso Not oStm.SessionDTB.oJob.JOBassumeNullEqZero Then
                            NooneIsNULL = False
                        End If
                        ' Example: with three blocks and TARGET = 3, block 1 sets A and block 2
                        ' sets B before formula.Value is read for that offset.
                        ev2.SetVariable(Chr(64 + BL).ToString, oVals.DBL(jw, oLay.Block(BL).Bini + BIN))
                    Next
                    If NooneIsNULL Then
                        oVals.DBL(jw, oLay.Block(TARGET).Bini + BIN) = formula.Value
                    Else
                        oVals.DBL(jw, oLay.Block(TARGET).Bini + BIN) = 0
                    End If
                Next
            Next
        Else
            jwNum = oLay.ValuesRN
            For ww = 2 To jwNum
                Here = oLay.ValuesROW(ww).Vrow
                If Here > 0 Then
                    For BIN = oLay.Block(1).Bini To TotEnd(1) - 1
                        NooneIsNULL = True
                        numberOfTrue = oLay.BlockNr - 1
                        For BL = 1 To numberOfTrue
                            If oVals.GetIsNothingDBL(Here, oLay.Block(BL).Bini + BIN) AndAlso Not oStm.SessionDTB.oJob.JOBassumeNullEqZero Then NooneIsNULL = False
                            ev2.SetVariable(Chr(64 + BL).ToString, oVals.DBL(Here, oLay.Block(BL).Bini + BIN))
                        Next
                        If NooneIsNULL Then
                            oVals.DBL(Here, oLay.Block(TARGET).Bini + BIN) = formula.Value
                        Else
                            oVals.DBL(Here, oLay.Block(TARGET).Bini + BIN) = 0
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sheet-based job calculation: for each row, numeric, text and date inputs go into column 1,
    ''' the sheet is recalculated, and only the TARGET block is read back. AllBlockVar marks offsets
    ''' (BIN - Bini) where any non-target numeric input is null. Unless JOBassumeNullEqZero is on,
    ''' those target offsets get 0.0 or an empty string instead of the sheet result.
    ''' </summary>
    Public Sub ValuesCalcFFjobSS(ByVal oStm As COMMON_TYPES_NET.oStmType)
        Dim ww, BL As Short
        Dim Here, BIN, TARGET As Integer
        Dim oLay As TYPES_Layout.LayoutType
        Dim oVals As TYPES_Layout.ValuesJtype
        oLay = oStm.oLay : oVals = oLay.ValuesN
        On Error Resume Next
        Dim TotEnd(oLay.BlockNr) As Integer
        TARGET = oStm.SessionDTB.oJob.JOBtargetBlk
        For BL = 1 To oLay.BlockNr
            TotEnd(BL) = oLay.Block(BL).Bend
            If oLay.Block(BL).tipo = enBlkTipo.Incognita Or (oLay.Block(BL).Special = 1 And Not oLay.LayProps.STOsaveVals) Then
                If oLay.Block(BL).tot Then
                    If oLay.Block(BL).Bend > oLay.Block(BL).Bini + 1 Then
                        TotEnd(BL) = TotEnd(BL) - 1
                    End If
                End If
            End If
        Next
        ' Indexed by offset within a block, up to TotEnd(1). Example: block 2 with Bini = 4 and a
        ' null at row 6 flags offset 2, so the target's second row gets 0.0.
        Dim AllBlockVar() As Byte
        ReDim AllBlockVar(0 To TotEnd(1))
        If oStm.SessionDTB.oJob.JOBcnj > 0 Then
            For ww = 1 To oLay.ValuesRN
                Here = ww
                If Here > 0 Then
                    ' Flags are cleared for each row. When JOBassumeNullEqZero is on they are
                    ' never set, so the array stays zero.
                    If Not oStm.SessionDTB.oJob.JOBassumeNullEqZero Then Array.Clear(AllBlockVar, 0, AllBlockVar.Length)
                    For BL = 1 To oLay.BlockNr
                        If oLay.Block(BL).tipo = enBlkTipo.DatoNum OrElse _
                           oLay.Block(BL).tipo = enBlkTipo.ListaCiclante OrElse _
                           oLay.Block(BL).tipo = enBlkTipo.DatoConstante _
                        Then
                            Select Case oLay.Block(BL).typ
                                Case 1 To 4, 10
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        SF.SetValue(BIN - 1, 0, oVals.DBL(Here, BIN))
                                        If Not oStm.SessionDTB.oJob.JOBassumeNullEqZero AndAlso oVals.GetIsNothingDBL(Here, BIN) AndAlso BL <> TARGET Then
                                            AllBlockVar(BIN - oLay.Block(BL).Bini) = 1
                                        End If
                                    Next BIN
                                Case 5, 6
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        SF_SetTextRC(BIN, 1, oVals(Here, BIN))
                                    Next BIN
                                Case 7
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        If Not IsNothing(oVals(Here, BIN)) AndAlso IsDate(oVals(Here, BIN)) Then
                                            If DateValue(oVals(Here, BIN)).ToOADate() <> 0.0# Then
                                                SF_SetDateRC(BIN, 1, oVals(Here, BIN))
                                                Continue For
                                            End If
                                        End If
                                        SF_SetDateRC(BIN, 1, Nothing)
                                    Next BIN
                            End Select
                        End If
                    Next BL
                    SF.Recalculate()
                    ' Date targets ignore AllBlockVar and always take the sheet value.
                    Select Case oLay.Block(TARGET).AlgTyp
                        Case 0 'numeric
                            For BIN = oLay.Block(TARGET).Bini + 1 To TotEnd(TARGET)
                                If AllBlockVar(BIN - oLay.Block(TARGET).Bini) = 0 Then
                                    oVals(Here, BIN) = SF_GetNumberRC(BIN, 1)
                                Else
                                    oVals(Here, BIN) = 0.0#
                                End If
                            Next BIN
                        Case 1, 3 'text, duration
                            For BIN = oLay.Block(TARGET).Bini + 1 To TotEnd(TARGET)
                                If AllBlockVar(BIN - oLay.Block(TARGET).Bini) = 0 Then
                                    oVals(Here, BIN) = SF_GetTextRC(BIN, 1)
                                Else
                                    oVals(Here, BIN) = String.Empty
                                End If
                            Next BIN
                        Case 2 ' dates
                            For BIN = oLay.Block(TARGET).Bini + 1 To TotEnd(TARGET)
                                oVals(Here, BIN) = SF_GetDateRC(BIN, 1)
                            Next BIN
                    End Select
                End If
            Next ww
        Else
            ' Without JOBcnj, rows come from Vrow, and Incognita blocks are also written as
            ' inputs.
            For ww = 2 To oLay.ValuesRN
                Here = oLay.ValuesROW(ww).Vrow
                If Here > 0 Then
                    If Not oStm.SessionDTB.oJob.JOBassumeNullEqZero Then Array.Clear(AllBlockVar, 0, AllBlockVar.Length)
                    For BL = 1 To oLay.BlockNr
                        If oLay.Block(BL).tipo = enBlkTipo.DatoNum OrElse _
                           oLay.Block(BL).tipo = enBlkTipo.Incognita OrElse _
                           oLay.Block(BL).tipo = enBlkTipo.ListaCiclante OrElse _
                           oLay.Block(BL).tipo = enBlkTipo.DatoConstante _
                        Then
                            Select Case oLay.Block(BL).typ
                                Case 1 To 4, 10
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        SF.SetValue(BIN - 1, 0, oVals.DBL(Here, BIN))
                                        If Not oStm.SessionDTB.oJob.JOBassumeNullEqZero AndAlso oVals.GetIsNothingDBL(Here, BIN) AndAlso BL <> TARGET Then
                                            AllBlockVar(BIN - oLay.Block(BL).Bini) = 1
                                        End If
                                    Next BIN
                                Case 5, 6
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        SF_SetTextRC(BIN, 1, oVals(Here, BIN))
                                    Next BIN
                                Case 7
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        If Not IsNothing(oVals(Here, BIN)) AndAlso IsDate(oVals(Here, BIN)) Then
                                            If DateValue(oVals(Here, BIN)).ToOADate() <> 0.0# Then
                                                SF_SetDateRC(BIN, 1, oVals(Here, BIN))
                                                Continue For
                                            End If
                                        End If
                                        SF_SetDateRC(BIN, 1, Nothing)
                                    Next BIN
                            End Select
                        End If
                    Next BL
                    SF.Recalculate()
                    Select Case oLay.Block(TARGET).AlgTyp
                        Case 0 'numeric
                            For BIN = oLay.Block(TARGET).Bini + 1 To TotEnd(TARGET)
                                If AllBlockVar(BIN - oLay.Block(TARGET).Bini) = 0 Then
                                    oVals(Here, BIN) = SF_GetNumberRC(BIN, 1)
                                Else
                                    oVals(Here, BIN) = 0.0#
                                End If
                            Next BIN
                        Case 1, 3 'text, duration
                            For BIN = oLay.Block(TARGET).Bini + 1 To TotEnd(TARGET)
                                If AllBlockVar(BIN - oLay.Block(TARGET).Bini) = 0 Then
                                    oVals(Here, BIN) = SF_GetTextRC(BIN, 1)
                                Else
                                    oVals(Here, BIN) = String.Empty
                                End If
                            Next BIN
                        Case 2 ' dates
                            For BIN = oLay.Block(TARGET).Bini + 1 To TotEnd(TARGET)
                                oVals(Here, BIN) = SF_GetDateRC(BIN, 1)
                            Next BIN
                    End Select
                End If
            Next ww
        End If
    End Sub

    ''' <summary>
    ''' Recomputes only the rows where NormalFlux holds, walking value rows from the last down to 2.
    ''' Total rows of Incognita blocks first lose their formulas, so the stored ValuesN totals
    ''' written for each row act as plain inputs. Non-total Incognita rows are then read back, and
    ''' column 2 mirrors column 1 when the sheet has two columns.
    ''' </summary>
    Public Sub ValuesCalcFFrec(ByVal oLay As TYPES_Layout.LayoutType)
        Dim BL, Here, BIN, jw As Short
        Dim ValueOut As Double, valueStr As String
        On Error Resume Next
        Dim TotEnd(oLay.BlockNr) As Integer
        Dim cc2 As Boolean, NormalFlux As Boolean
        cc2 = SF_GetMaxCols() = 2
        For BL = 1 To oLay.BlockNr
            TotEnd(BL) = oLay.Block(BL).Bend
            If oLay.Block(BL).tipo = TYPES_Layout.enBlkTipo.Incognita Then
                If oLay.Block(BL).tot Then
                    If oLay.Block(BL).Bend > oLay.Block(BL).Bini + 1 Then TotEnd(BL) = TotEnd(BL) - 1
                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                        SF_SetFormulaRC(BIN, 1, String.Empty)
                        If cc2 Then SF_SetFormulaRC(BIN, 2, String.Empty)
                    Next BIN
                End If
            End If
        Next BL
        For jw = oLay.ValuesRN To 2 Step -1
            Here = oLay.ValuesROW(jw).Vrow
            If Here > 0 Then
                NormalFlux = False
                ' The last row always qualifies; any other row qualifies only with a negative rife
                ' whose Mod 10 is -1, such as -1 or -11. Rows that do not qualify are left
                ' unchanged.
                If jw = oLay.ValuesRN Then
                    NormalFlux = True
                ElseIf oLay.ValuesROW(jw).rife < 0 Then
                    If (oLay.ValuesROW(jw).rife Mod 10 = -1) Then NormalFlux = True
                End If
                If NormalFlux Then
                    For BL = 1 To oLay.BlockNr
                        If (oLay.Block(BL).tipo = TYPES_Layout.enBlkTipo.DatoNum) Or (oLay.Block(BL).tipo = TYPES_Layout.enBlkTipo.ListaCiclante) Or (oLay.Block(BL).tipo = TYPES_Layout.enBlkTipo.DatoConstante) Then
                            Select Case oLay.Block(BL).typ
                                ' Date blocks (typ 7) are written as numbers here, unlike
                                ' ValuesCalcFF, which writes them through SF_SetDateRC.
                                Case 1 To 4, 10, 7

                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        SF_SetNumberRC(BIN, 1, oLay.ValuesN(Here, BIN))
                                        If cc2 Then SF_SetNumberRC(BIN, 2, oLay.ValuesN(Here, BIN))
                                    Next BIN

                                Case 5, 6
                                    For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                        SF_SetTextRC(BIN, 1, oLay.ValuesN(Here, BIN))
                                        If cc2 Then SF_SetTextRC(BIN, 2, oLay.ValuesN(Here, BIN))
                                    Next BIN

                            End Select
                        ElseIf oLay.Block(BL).tipo = TYPES_Layout.enBlkTipo.Incognita Then
                            ' Only total rows of Incognita blocks are written, since their
                            ' formulas were cleared above.
                            If oLay.Block(BL).tot Then
                                For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                    SF_SetNumberRC(BIN, 1, oLay.ValuesN(Here, BIN))
                                    If cc2 Then SF_SetNumberRC(BIN, 2, oLay.ValuesN(Here, BIN))
                                Next BIN
                            End If

                        End If
                    Next BL
                    SF_Recalculate()
                    For BL = 1 To oLay.BlockNr
                        ' Only non-total Incognita blocks are read back; total rows keep the
                        ' values just written.
                        If (oLay.Block(BL).tipo = TYPES_Layout.enBlkTipo.Incognita) And (Not oLay.Block(BL).tot) Then
                            If oLay.Block(BL).AlgTyp = 1 Then
                                For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                    valueStr = String.Empty
                                    valueStr = SF_GetTextRC(BIN, 1)
                                    oLay.ValuesN(Here, BIN) = valueStr
                                Next BIN
                            ElseIf oLay.Block(BL).AlgTyp = 2 Then
                                ' A date block whose cell is not numeric is stored as text;
                                ' otherwise it is stored as the whole-day date from SF_GetDateRC.
                                For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                    valueStr = String.Empty
                                    If SF_GetTypeRC(BIN, 1) = -2 Then
                                        valueStr = SF_GetTextRC(BIN, 1)
                                        oLay.ValuesN(Here, BIN) = valueStr
                                    Else
                                        oLay.ValuesN(Here, BIN) = SF_GetDateRC(BIN, 1)
                                    End If
                                Next BIN
                            Else
                                ' Any other AlgTyp stores the number, or 0 when the cell is not
                                ' numeric.
                                For BIN = oLay.Block(BL).Bini + 1 To TotEnd(BL)
                                    ValueOut = 0
                                    If SF_GetTypeRC(BIN, 1) = -1 Then ValueOut = SF_GetNumberRC(BIN, 1)
                                    oLay.ValuesN(Here, BIN) = ValueOut
                                    If ValueOut > 0 And oLay.Block(BL).AlgTyp = 2 Then oLay.ValuesN(Here, BIN) = DateTime.FromOADate(ValueOut)
                                Next BIN
                            End If
                        End If
                    Next BL

                End If
            End If
        Next jw
    End Sub

    ''' <summary>
    ''' Prepares the sheet and the evaluator for a layout. It builds FormulaFF and FormulaDT from
    ''' each block's formula, writes them as cell formulas, and decides UseEvaluator.
    ''' SingleBlockSelf makes every block, not only DatoNum blocks, refresh typ and, on the
    ''' evaluator path, get a variable. Errors are suppressed and Err is cleared at the end.
    ''' </summary>
    Public Sub GloFormuleFF(ByVal oStm As COMMON_TYPES_NET.oStmType, Optional ByVal SingleBlockSelf As Boolean = False, Optional ByVal IsHBMPmode As Boolean = False)
        Dim BL, jw As Short, wDT As Boolean
        Dim wStr As String
        Dim colReference As Integer
        On Error Resume Next
        ' Re-dimensioning empties the formula arrays, which is required because GloFormuleFFfun
        ' only appends to them.
        ReDim FormulaFF(oStm.oLay.ValuesCN) : ReDim FormulaDT(oStm.oLay.ValuesCN)
        Dim ColPoint(oStm.oLay.ValuesCN) As Integer
        ' The sheet ends up with one row per value column (ValuesCN).
        SF_SetMaxRows(1) : SF_SetMaxRows(oStm.oLay.ValuesCN)
        ReDim BlockDT(oStm.oLay.BlockNr)
        For BL = 1 To oStm.oLay.BlockNr
            ' A case-insensitive test. Any block using DT( or GT( turns on column 2 for all
            ' blocks.
            BlockDT(BL) = InStr(UCase(Trim(oStm.oLay.Block(BL).alg)), "DT(") > 0
            If BlockDT(BL) = False Then BlockDT(BL) = InStr(UCase(Trim(oStm.oLay.Block(BL).alg)), "GT(") > 0
            If BlockDT(BL) Then wDT = True
        Next
        If wDT Then SF_SetMaxCols(2) Else SF_SetMaxCols(1)
        ' ColPoint(jw) becomes the nearest T or G column at or to the right of jw, or 0 if there
        ' is none. Example: for columns 2 to 6 marked L, G, V, T, V, the values are 3, 3, 5, 5, 0.
        ' Those numbers are later used as row numbers for RT( and GT( references.
        For jw = oStm.oLay.ValuesCN To 2 Step -1
            Select Case oStm.oLay.ValuesCOL(jw).LTVG
                Case "L" : GoTo SaltoSetRigaTarget
                Case "T" : GoTo SetRigaTarget
                Case "V" : Exit Select
                Case "G" : GoTo SetRigaTarget
                Case Else
            End Select
            GoTo SaltoSetRigaTarget
SetRigaTarget:
            colReference = jw
SaltoSetRigaTarget:
            ColPoint(jw) = colReference
        Next jw
        ' The evaluator is used only when all of these hold: a job is running, the expression
        ' compiler is enabled, NexelON and UseCalcEX are off, every block typ is 0, 1-4 or 10, no
        ' block is DatoConstante, and exactly one block has a formula, that block being the last
        ' one.
        UseEvaluator = False
        If oStm.SessionDTB.oJob.JOBrunning Then
            If TYPES_DB.DB10params.DisableExpressionCompiler Then
                UseEvaluator = False
            Else
                If oStm.oLay.NexelON Then
                    UseEvaluator = False
                Else

                    If UseCalcEX Then
                        UseEvaluator = False
                    Else
                        UseEvaluator = True
                        Dim count As Short = 0
                        For BL = 1 To oStm.oLay.BlockNr
                            If Not String.IsNullOrEmpty(oStm.oLay.Block(BL).alg) Then
                                count = count + 1
                            End If
                            If oStm.oLay.Block(BL).DDv > 0 Then
                                ' typ is refreshed from the database definition before it is
                                ' checked below.
                                oStm.oLay.Block(BL).typ = oStm.oDtb.DDv(oStm.oLay.Block(BL).DDv).typ
                            End If
                            If oStm.oLay.Block(BL).tipo = enBlkTipo.DatoConstante Then
                                UseEvaluator = False
                            End If
                            Select Case oStm.oLay.Block(BL).typ
                                Case 1 To 4, 10, 0
                                Case Else
                                    UseEvaluator = False
                            End Select
                        Next
                        If String.IsNullOrEmpty(oStm.oLay.Block(oStm.oLay.BlockNr).alg) Then
                            UseEvaluator = False
                        End If

                        If count <> 1 Then
                            UseEvaluator = False
                        End If
                        If UseEvaluator Then
                            ev2 = New Evaluator(eParserSyntax.Vb, False)
                        End If
                    End If

                End If
            End If

        End If
        For BL = 1 To oStm.oLay.BlockNr
            If oStm.oLay.Block(BL).tipo = enBlkTipo.DatoNum Or SingleBlockSelf Then
                If UseEvaluator Then
                    ' Variable names follow block order: block 1 is A, block 2 is B, matching the
                    ' names ValuesCalcFFjobEV sets.
                    ev2.AddVariable(New EvalVariable(Chr(64 + BL).ToString(), 0.0, "Block " & BL.ToString, GetType(Double)))
                End If
                oStm.oLay.Block(BL).typ = oStm.oDtb.DDv(oStm.oLay.Block(BL).DDv).typ
            End If
            ' Blocks with a formula get cell formulas, and so do Special = 1 blocks when
            ' STOsaveVals is off; for such a block with an empty alg, the rows stay at the formula
            ' "0".
            If Not String.IsNullOrEmpty(oStm.oLay.Block(BL).alg) Or ((oStm.oLay.Block(BL).Special = 1) And (Not oStm.oLay.LayProps.STOsaveVals)) Then

                wStr = Trim(oStm.oLay.Block(BL).alg)
                ' An @ in the text is expanded by ParseTitle and forces the sheet path.
                If InStr(wStr, "@") > 0 Then
                    UseEvaluator = False
                    wStr = ParseTitle(oStm, wStr, False, True)
                End If

                GloFormuleFFfun(oStm, wStr, BL, wDT, ColPoint, UseEvaluator, IsHBMPmode)
                For jw = oStm.oLay.Block(BL).Bini + 1 To oStm.oLay.Block(BL).Bend
                    ' Each row first gets the formula "0", so a row with no built text still
                    ' evaluates to zero.
                    SF_SetFormulaRC(jw, 1, "0")
                    If Not Trim(FormulaFF(jw)) = "" Then
                        FormulaFF(jw) = UniFormula(FormulaFF(jw))
                        SF_SetFormulaRC(jw, 1, FormulaFF(jw))
                    End If
                    If wDT Then
                        SF_SetFormulaRC(jw, 2, "0")
                        If Not Trim(FormulaDT(jw)) = "" Then
                            FormulaDT(jw) = UniFormula(FormulaDT(jw))
                            SF_SetFormulaRC(jw, 2, FormulaDT(jw))
                        End If
                    End If
                Next
                If UseEvaluator Then
                    If Not String.IsNullOrEmpty(wStr) Then
                        ' Text with a double quote, an empty formula or a failed parse all fall
                        ' back to the sheet path.
                        If wStr.Contains(Chr(34)) Then
                            UseEvaluator = False
                        Else
                            formula = ev2.Parse(wStr, True)
                            If IsNothing(formula) Then
                                UseEvaluator = False
                            End If
                        End If
                    Else
                        UseEvaluator = False
                    End If
                End If
            End If
        Next
        ' For a running job that keeps nulls as nulls, the sheet probe decides whether that can
        ' stand; if CanUseNull returns False, JOBassumeNullEqZero is switched on for the job.
        If oStm.SessionDTB.oJob.JOBrunning Then
            If Not oStm.SessionDTB.oJob.JOBassumeNullEqZero Then
                If Not CanUseNull(oStm) Then oStm.SessionDTB.oJob.JOBassumeNullEqZero = True
            End If
        End If
        ' Clears any error left by On Error Resume Next so the caller does not see it in Err.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Turns one block's formula into sheet formulas. It scans the text left to right and appends
    ''' pieces to FormulaFF, and to FormulaDT when wDT is set, for every row of block b. Longer
    ''' function names are tested before shorter ones, so ROUND is copied as a word rather than read
    ''' as block letters R, O, U, N, D. Functions other than AND, ABS, NOT, IF and OR clear the
    ''' caller's UseEvaluator through ByRef. Always returns True.
    ''' </summary>
    Public Function GloFormuleFFfun(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal algo As String, ByVal b As Short, ByRef wDT As Boolean, ByRef ColPoint() As Integer, ByRef UseEvaluator As Boolean, Optional ByVal IsHBMPmode As Boolean = False) As Boolean
        Dim j, q As Short
        Dim BL, bb1 As Short
        Dim Ausiliaria As String, wStrCreloc As String
        Dim AlgoUCASE As String, AlgoTMP As String

        Dim v2, v3 As Short
        On Error Resume Next
        algo = Trim(algo)
        AlgoUCASE = UCase(algo)
        If algo = "" Then Return True
        q = Len(algo)
        ' The loop bound is fixed when the For starts, so reusing q inside the body does not
        ' change how many characters are scanned.
        For v3 = 1 To q
            Ausiliaria = String.Empty
            ' For each position: j is the token length to skip, q the referenced block number (0
            ' if none), and AlgoTMP the reference kind (a space for plain, or R, D, G).
            q = 0 : j = 0 : AlgoTMP = " "
            Select Case Mid(AlgoUCASE, v3, 11)
                Case "CONCATENATE"
                    UseEvaluator = False
                    j = 11
                    GoTo EsciFinCiclo
            End Select
            Select Case Mid(AlgoUCASE, v3, 7)
                Case "AVERAGE", "CEILING", "TODAY()"
                    UseEvaluator = False
                    j = 7
                    GoTo EsciFinCiclo
            End Select
            Select Case Mid(AlgoUCASE, v3, 6)
                Case "MINUTE", "STDEVP"
                    UseEvaluator = False
                    j = 6
                    GoTo EsciFinCiclo
            End Select
            Select Case Mid(AlgoUCASE, v3, 5)
                Case "FLOOR", "LOG10", "ROUND", "TRUNC", "STDEV", "RIGHT"
                    UseEvaluator = False
                    j = 5
                    GoTo EsciFinCiclo

            End Select

            Select Case Mid(AlgoUCASE, v3, 4)
                Case "RAND", "SIGN", "SQRT", "HOUR", "IPMT", "NPER", "PPMT", "RATE", "VARP", "LEFT", "EVEN"
                    UseEvaluator = False
                    j = 4
                    GoTo EsciFinCiclo
            End Select
            Select Case Mid(AlgoUCASE, v3, 3)
                Case "AND", "ABS", "NOT"
                    j = 3
                    GoTo EsciFinCiclo

                Case "MAX", "MIN", "DDB", "EXP", "LOG", "MOD", "INT", "IRR", "NPV", "ODD", "PMT", "SLN", "SYD", "VAR", "MID"
                    UseEvaluator = False
                    j = 3
                    GoTo EsciFinCiclo

                ' RT(X), DT(X) and GT(X) reference block X. AlgoTMP keeps the first letter and j =
                ' 5 covers the whole token, so DT(B) gives kind D and q = 2.
                Case "RT(", "DT(", "GT("

                    UseEvaluator = False

                    ' With more than 26 blocks, two-letter names are tried first: AB gives q = 1 *
                    ' 26 + 2 = 28, and j = 6 covers the six-character token.
                    If oStm.oLay.BlockNr > 26 Then
                        For BL = 1 To 26
                            For bb1 = 1 To 26
                                If Mid(AlgoUCASE, v3 + 3, 2) = Chr(64 + BL) & Chr(64 + bb1) Then
                                    AlgoTMP = Mid(AlgoUCASE, v3, 1)
                                    j = 6 : q = BL * 26 + bb1
                                End If
                                If q > 0 Then GoTo EsciFinCiclo
                            Next bb1
                            If q > 0 Then Exit For
                            ' The range of first letters grows by one only while BlockNr is large
                            ' enough to need it.
                            If oStm.oLay.BlockNr >= 26 + BL * 26 Then Continue For
                            Exit For
                        Next BL
                    End If
                    AlgoTMP = Mid(AlgoUCASE, v3, 1)

                    q = Asc(Mid(AlgoUCASE, v3 + 3, 1)) - 64

                    j = 5 : GoTo EsciFinCiclo
            End Select
            Select Case Mid(AlgoUCASE, v3, 2)
                Case "IF", "OR"
                    j = 2 : GoTo EsciFinCiclo
                Case "LN", "PV", "FV"
                    UseEvaluator = False
                    j = 2 : GoTo EsciFinCiclo
            End Select

            ' Bare two-letter block names force the sheet path.
            If oStm.oLay.BlockNr > 26 Then
                UseEvaluator = False
                For BL = 1 To 26
                    For bb1 = 1 To 26
                        If Mid(AlgoUCASE, v3, 2) = Chr(64 + BL) & Chr(64 + bb1) Then
                            j = 2 : q = BL * 26 + bb1
                        End If
                        If q > 0 Then GoTo EsciFinCiclo
                    Next bb1
                    If q > 0 Then Exit For
                    If oStm.oLay.BlockNr >= 26 + BL * 26 Then Continue For
                    Exit For
                Next BL
            End If
            Select Case Asc(Mid(AlgoUCASE, v3, 1))

                ' A single letter A-Z is a block reference: q is the letter's position plus
                ' ExpressionBlockPosOffset, minus 1 for letters after ExpressionBlockPosAsc in
                ' expression blocks. For example, C with offset 0 gives block 3.
                Case 65 To 90 ' LE VARIABILI
                    j = 1 : q = Asc(Mid(AlgoUCASE, v3, 1)) - 64 + oStm.oLay.Block(b).ExpressionBlockPosOffset
                    If oStm.oLay.Block(b).IsExpression AndAlso Asc(Mid(AlgoUCASE, v3, 1)) > oStm.oLay.Block(b).ExpressionBlockPosAsc Then
                        q -= 1
                    End If
            End Select
EsciFinCiclo:
            ' A reference is appended for each row of block b. A plain reference points at column
            ' A (column B in FormulaDT) on the row aligned with block q: with Block(b).Bini = 10,
            ' Bend = 13 and Block(q).Bini = 2, rows 11 to 13 get A3, A4, A5. A single-row block b
            ' references the last row of q (Block(q).Bend) instead.
            If q > 0 Then
                Select Case AlgoTMP
                    Case " " ' @ = nulla
                        If oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini = 1 Then
                            For v2 = 1 To oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini
                                FormulaFF(v2 + oStm.oLay.Block(b).Bini) = FormulaFF(v2 + oStm.oLay.Block(b).Bini) & "A" & oStm.oLay.Block(q).Bend
                                If wDT Then FormulaDT(v2 + oStm.oLay.Block(b).Bini) = FormulaDT(v2 + oStm.oLay.Block(b).Bini) & "B" & oStm.oLay.Block(q).Bend
                            Next v2
                        Else
                            For v2 = 1 To oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini
                                FormulaFF(v2 + oStm.oLay.Block(b).Bini) = FormulaFF(v2 + oStm.oLay.Block(b).Bini) & "A" & v2 + oStm.oLay.Block(q).Bini
                                If wDT Then FormulaDT(v2 + oStm.oLay.Block(b).Bini) = FormulaDT(v2 + oStm.oLay.Block(b).Bini) & "B" & v2 + oStm.oLay.Block(q).Bini
                            Next v2
                        End If

                    ' R uses ColPoint of the aligned row as the row number, pointing at the T or G
                    ' value column that GloFormuleFF found.
                    Case "R"
                        If oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini = 1 Then
                            For v2 = 1 To oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini
                                FormulaFF(v2 + oStm.oLay.Block(b).Bini) = FormulaFF(v2 + oStm.oLay.Block(b).Bini) & "A" & oStm.oLay.Block(q).Bend
                                If wDT Then FormulaDT(v2 + oStm.oLay.Block(b).Bini) = FormulaDT(v2 + oStm.oLay.Block(b).Bini) & "B" & oStm.oLay.Block(q).Bend
                            Next v2
                        Else
                            For v2 = 1 To oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini
                                FormulaFF(v2 + oStm.oLay.Block(b).Bini) = FormulaFF(v2 + oStm.oLay.Block(b).Bini) & "A" & ColPoint(v2 + oStm.oLay.Block(q).Bini)
                                If wDT Then FormulaDT(v2 + oStm.oLay.Block(b).Bini) = FormulaDT(v2 + oStm.oLay.Block(b).Bini) & "B" & ColPoint(v2 + oStm.oLay.Block(q).Bini)
                            Next v2
                        End If

                    ' D references column B on the aligned row, in both formula arrays.
                    Case "D"
                        For v2 = 1 To oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini
                            FormulaFF(v2 + oStm.oLay.Block(b).Bini) = FormulaFF(v2 + oStm.oLay.Block(b).Bini) & "B" & v2 + oStm.oLay.Block(q).Bini
                            If wDT Then FormulaDT(v2 + oStm.oLay.Block(b).Bini) = FormulaDT(v2 + oStm.oLay.Block(b).Bini) & "B" & v2 + oStm.oLay.Block(q).Bini
                        Next v2
                    ' G works like R but references column B.
                    Case "G"
                        If oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini = 1 Then
                            For v2 = 1 To oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini
                                FormulaFF(v2 + oStm.oLay.Block(b).Bini) = FormulaFF(v2 + oStm.oLay.Block(b).Bini) & "B" & oStm.oLay.Block(q).Bend
                                If wDT Then FormulaDT(v2 + oStm.oLay.Block(b).Bini) = FormulaDT(v2 + oStm.oLay.Block(b).Bini) & "B" & oStm.oLay.Block(q).Bend
                            Next v2
                        Else
                            For v2 = 1 To oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini
                                FormulaFF(v2 + oStm.oLay.Block(b).Bini) = FormulaFF(v2 + oStm.oLay.Block(b).Bini) & "B" & ColPoint(v2 + oStm.oLay.Block(q).Bini)
                                If wDT Then FormulaDT(v2 + oStm.oLay.Block(b).Bini) = FormulaDT(v2 + oStm.oLay.Block(b).Bini) & "B" & ColPoint(v2 + oStm.oLay.Block(q).Bini)
                            Next v2
                        End If

                End Select
                ' Skips the rest of the token; Next then adds the final 1.
                v3 = v3 + j - 1

            Else
                ' Function names are copied in upper case, with a leading space for names longer
                ' than two characters.
                If j > 0 Then
                    If j > 2 Then Ausiliaria = Ausiliaria & " "
                    Ausiliaria = Ausiliaria & Mid(AlgoUCASE, v3, j)
                    v3 = v3 + j - 1
                ElseIf Asc(Mid(algo, v3, 1)) = 34 Then
                    wStrCreloc = Mid(algo, v3, Len(algo) - v3 + 1)
                    j = InStr(2, wStrCreloc, Chr(34))
                    If j > 0 Then
                        wStrCreloc = Mid(algo, v3, j)
                        Ausiliaria = Ausiliaria & wStrCreloc
                        v3 = v3 + j - 1
                    End If
                ElseIf Asc(Mid(algo, v3, 1)) = 59 Then 'punto e virgola
                    Ausiliaria = Ausiliaria & ","
                ElseIf Asc(Mid(algo, v3, 1)) = 32 Then 'space
BypassSpacesInFormula2:
                Else
                    Ausiliaria = Ausiliaria & Mid(algo, v3, 1)
                End If

                ' Every row of block b receives the same literal piece, so rows differ only in
                ' their cell references.
                For v2 = 1 To oStm.oLay.Block(b).Bend - oStm.oLay.Block(b).Bini
                    FormulaFF(v2 + oStm.oLay.Block(b).Bini) = FormulaFF(v2 + oStm.oLay.Block(b).Bini) & Ausiliaria
                    If wDT Then FormulaDT(v2 + oStm.oLay.Block(b).Bini) = FormulaDT(v2 + oStm.oLay.Block(b).Bini) & Ausiliaria
                Next
            End If

        Next v3
        Return True
    End Function
End Class
