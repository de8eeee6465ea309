' Stand-in for the FarPoint Spread sheet data model: a grid of cells holding values and A1-style formulas, the formulas computed by NPOI's formula evaluator.
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NpoiCellType = NPOI.SS.UserModel.CellType

Namespace Global.FarPoint.Win.Spread.Model

    ''' <summary>
    ''' Cells are addressed by zero-based row and column. A cell holds a value, or a formula and
    ''' the value last computed for it. Formulas are computed by Recalculate / RecalculateAll, and
    ''' also before a read when AutoCalculation is on. Writing outside the current size grows it;
    ''' shrinking RowCount or ColumnCount drops the cells left outside.
    ''' </summary>
    <Serializable()>
    Public Class DefaultSheetDataModel

        <Serializable()>
        Private NotInheritable Class CellEntry
            Public Value As Object
            Public Formula As String
        End Class

        Private Const ColumnBits As Integer = 20
        Private Const ColumnMask As Long = (1L << ColumnBits) - 1

        Private ReadOnly _cells As New Dictionary(Of Long, CellEntry)
        Private ReadOnly _formulaKeys As New SortedSet(Of Long)
        Private _rowCount As Integer
        Private _columnCount As Integer
        Private _autoCalculation As Boolean = True
        Private _dirty As Boolean

        ' The evaluation workbook is built only once a formula is present, and again after the
        ' model is deserialized or cloned; the cells above are the model's content.
        <NonSerialized()> Private _book As IWorkbook
        <NonSerialized()> Private _sheet As ISheet
        <NonSerialized()> Private _evaluator As IFormulaEvaluator

        Public Sub New()
        End Sub

        Public Sub New(ByVal rowCount As Integer, ByVal columnCount As Integer)
            Me.RowCount = rowCount
            Me.ColumnCount = columnCount
        End Sub

        ''' <summary>
        ''' On: formulas are computed before any value is read after a change. Off: only on
        ''' Recalculate / RecalculateAll, and reads return the values of the last computation.
        ''' </summary>
        Public Property AutoCalculation As Boolean
            Get
                Return _autoCalculation
            End Get
            Set(value As Boolean)
                _autoCalculation = value
            End Set
        End Property

        Public Property RowCount As Integer
            Get
                Return _rowCount
            End Get
            Set(value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(RowCount))
                If value < _rowCount Then RemoveWhere(Function(r, c) r >= value)
                _rowCount = value
            End Set
        End Property

        Public Property ColumnCount As Integer
            Get
                Return _columnCount
            End Get
            Set(value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(ColumnCount))
                If value < _columnCount Then RemoveWhere(Function(r, c) c >= value)
                _columnCount = value
            End Set
        End Property

        Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object
            CheckIndex(row, column)
            If _autoCalculation AndAlso _dirty Then RecalculateAll()
            Dim entry As CellEntry = Nothing
            If _cells.TryGetValue(KeyOf(row, column), entry) Then Return entry.Value
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets the value of a cell. A cell with a formula keeps it, and the next computation
        ''' replaces the value.
        ''' </summary>
        Public Sub SetValue(ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
            CheckIndex(row, column)
            Grow(row, column)
            Dim key As Long = KeyOf(row, column)
            Dim entry As CellEntry = Nothing
            If Not _cells.TryGetValue(key, entry) Then
                If value Is Nothing Then Return
                entry = New CellEntry()
                _cells.Add(key, entry)
            End If
            entry.Value = value
            If entry.Value Is Nothing AndAlso entry.Formula Is Nothing Then _cells.Remove(key)
            If _book IsNot Nothing Then WriteValue(NpoiCell(row, column), value)
            _dirty = True
        End Sub

        ''' <summary>
        ''' The formula of a cell without the leading "=", or an empty string.
        ''' </summary>
        Public Function GetFormula(ByVal row As Integer, ByVal column As Integer) As String
            CheckIndex(row, column)
            Dim entry As CellEntry = Nothing
            If _cells.TryGetValue(KeyOf(row, column), entry) AndAlso entry.Formula IsNot Nothing Then Return entry.Formula
            Return String.Empty
        End Function

        ''' <summary>
        ''' Sets an A1-style formula ("A1*B2", "SUM(A1:A5)"; a leading "=" is allowed). An empty
        ''' formula empties the cell. A formula that does not parse throws and leaves the cell as
        ''' it was.
        ''' </summary>
        Public Sub SetFormula(ByVal row As Integer, ByVal column As Integer, ByVal formula As String)
            CheckIndex(row, column)
            Dim text As String = If(formula, String.Empty).Trim()
            If text.StartsWith("=", StringComparison.Ordinal) Then text = text.Substring(1).Trim()
            Dim key As Long = KeyOf(row, column)
            If text.Length = 0 Then
                If _cells.Remove(key) Then
                    _formulaKeys.Remove(key)
                    If _sheet IsNot Nothing Then RemoveNpoiCell(row, column)
                    _dirty = True
                End If
                Return
            End If
            EnsureBook()
            NpoiCell(row, column).SetCellFormula(text)
            Grow(row, column)
            Dim entry As CellEntry = Nothing
            If Not _cells.TryGetValue(key, entry) Then
                entry = New CellEntry()
                _cells.Add(key, entry)
            End If
            entry.Formula = text
            entry.Value = Nothing
            _formulaKeys.Add(key)
            _dirty = True
        End Sub

        ''' <summary>
        ''' Empties the cells of a range, values and formulas. -1 for the row or column means
        ''' from the first; -1 for a count means to the last.
        ''' </summary>
        Public Sub Clear(ByVal row As Integer, ByVal column As Integer, ByVal rowCount As Integer, ByVal columnCount As Integer)
            Dim r0 As Integer = Math.Max(row, 0)
            Dim c0 As Integer = Math.Max(column, 0)
            Dim r1 As Long = If(row < 0 OrElse rowCount < 0, Long.MaxValue, CLng(r0) + rowCount)
            Dim c1 As Long = If(column < 0 OrElse columnCount < 0, Long.MaxValue, CLng(c0) + columnCount)
            RemoveWhere(Function(r, c) r >= r0 AndAlso r < r1 AndAlso c >= c0 AndAlso c < c1)
        End Sub

        Public Sub Recalculate()
            RecalculateAll()
        End Sub

        ''' <summary>
        ''' Computes every formula from the current values. A formula naming a function the
        ''' evaluator lacks gets #NAME?, other failures their spreadsheet error (#DIV/0! ...).
        ''' </summary>
        Public Sub RecalculateAll()
            _dirty = False
            If _formulaKeys.Count = 0 Then Return
            EnsureBook()
            _evaluator.ClearAllCachedResultValues()
            For Each key In _formulaKeys
                _cells(key).Value = Evaluate(NpoiCell(RowOf(key), ColumnOf(key)))
            Next
        End Sub

        ''' <summary>
        ''' Every cell with a value or a formula, for copying the sheet elsewhere.
        ''' </summary>
        Friend Function UsedCells() As List(Of Tuple(Of Integer, Integer, Object, String))
            Dim list As New List(Of Tuple(Of Integer, Integer, Object, String))
            For Each kv In _cells
                list.Add(Tuple.Create(RowOf(kv.Key), ColumnOf(kv.Key), kv.Value.Value, kv.Value.Formula))
            Next
            list.Sort(Function(a, b) If(a.Item1 <> b.Item1, a.Item1.CompareTo(b.Item1), a.Item2.CompareTo(b.Item2)))
            Return list
        End Function

        Private Function Evaluate(ByVal cell As ICell) As Object
            Try
                Select Case _evaluator.EvaluateFormulaCell(cell)
                    Case NpoiCellType.Numeric
                        Return cell.NumericCellValue
                    Case NpoiCellType.String
                        Return cell.StringCellValue
                    Case NpoiCellType.Boolean
                        Return cell.BooleanCellValue
                    Case NpoiCellType.Error
                        Return ErrorText(cell.ErrorCellValue)
                    Case Else
                        Return Nothing
                End Select
            Catch ex As NotImplementedException
                Return "#NAME?"
            End Try
        End Function

        Private Shared Function ErrorText(ByVal code As Byte) As String
            Return NPOI.SS.Formula.Eval.ErrorEval.GetText(code)
        End Function

        Private Sub EnsureBook()
            If _book IsNot Nothing Then Return
            TrendFunction.EnsureRegistered()
            _book = New XSSFWorkbook()
            _sheet = _book.CreateSheet("Sheet1")
            _evaluator = _book.GetCreationHelper().CreateFormulaEvaluator()
            For Each kv In _cells
                Dim cell As ICell = NpoiCell(RowOf(kv.Key), ColumnOf(kv.Key))
                If kv.Value.Formula IsNot Nothing Then
                    cell.SetCellFormula(kv.Value.Formula)
                Else
                    WriteValue(cell, kv.Value.Value)
                End If
            Next
        End Sub

        Private Function NpoiCell(ByVal row As Integer, ByVal column As Integer) As ICell
            Dim r As IRow = If(_sheet.GetRow(row), _sheet.CreateRow(row))
            Return If(r.GetCell(column), r.CreateCell(column))
        End Function

        Private Sub RemoveNpoiCell(ByVal row As Integer, ByVal column As Integer)
            Dim r As IRow = _sheet.GetRow(row)
            If r Is Nothing Then Return
            Dim cell As ICell = r.GetCell(column)
            If cell IsNot Nothing Then r.RemoveCell(cell)
        End Sub

        ''' <summary>
        ''' Writes a value into an evaluation cell as the formulas see it: numbers (dates as their
        ''' serial number), text and booleans; Nothing as a blank.
        ''' </summary>
        Friend Shared Sub WriteValue(ByVal cell As ICell, ByVal value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                If cell.CellType = NpoiCellType.Formula Then
                    cell.SetCellValue(0.0)
                Else
                    cell.SetCellType(NpoiCellType.Blank)
                End If
            ElseIf TypeOf value Is Boolean Then
                cell.SetCellValue(CBool(value))
            ElseIf TypeOf value Is Date Then
                cell.SetCellValue(CDate(value).ToOADate())
            ElseIf TypeOf value Is String OrElse TypeOf value Is Char Then
                cell.SetCellValue(value.ToString())
            ElseIf TypeOf value Is IConvertible AndAlso IsNumericType(value) Then
                cell.SetCellValue(Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture))
            Else
                cell.SetCellValue(value.ToString())
            End If
        End Sub

        Private Shared Function IsNumericType(ByVal value As Object) As Boolean
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Private Sub RemoveWhere(ByVal match As Func(Of Integer, Integer, Boolean))
            Dim keys As New List(Of Long)
            For Each key In _cells.Keys
                If match(RowOf(key), ColumnOf(key)) Then keys.Add(key)
            Next
            For Each key In keys
                _cells.Remove(key)
                _formulaKeys.Remove(key)
                If _sheet IsNot Nothing Then RemoveNpoiCell(RowOf(key), ColumnOf(key))
            Next
            If keys.Count > 0 Then _dirty = True
        End Sub

        Private Sub Grow(ByVal row As Integer, ByVal column As Integer)
            If row >= _rowCount Then _rowCount = row + 1
            If column >= _columnCount Then _columnCount = column + 1
        End Sub

        Private Shared Sub CheckIndex(ByVal row As Integer, ByVal column As Integer)
            If row < 0 Then Throw New ArgumentOutOfRangeException(NameOf(row))
            If column < 0 OrElse column > ColumnMask Then Throw New ArgumentOutOfRangeException(NameOf(column))
        End Sub

        Private Shared Function KeyOf(ByVal row As Integer, ByVal column As Integer) As Long
            Return (CLng(row) << ColumnBits) Or column
        End Function

        Private Shared Function RowOf(ByVal key As Long) As Integer
            Return CInt(key >> ColumnBits)
        End Function

        Private Shared Function ColumnOf(ByVal key As Long) As Integer
            Return CInt(key And ColumnMask)
        End Function

    End Class

End Namespace
