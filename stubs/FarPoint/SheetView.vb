' Stand-in for the FarPoint Spread sheet: a named sheet model (values and formulas, computed through NPOI), cell number formats and charts; it reads a sheet (with its charts, as an empty plot area and a title) from a workbook file and writes itself into one.
Imports System.Collections.ObjectModel
Imports System.IO
Imports FarPoint.Win.Chart
Imports FarPoint.Win.Spread.Model
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NpoiCellType = NPOI.SS.UserModel.CellType

Namespace Global.FarPoint.Win.Spread

    <Serializable()>
    Public Class SheetView

        Private _data As New DefaultSheetDataModel()
        Private ReadOnly _cellTypes As New Dictionary(Of Long, FarPoint.Win.Spread.CellType.NumberCellType)
        Private ReadOnly _charts As New Collection(Of SpreadChart)

        Public Property SheetName As String = "Sheet1"

        ''' <summary>
        ''' See DefaultSheetDataModel.AutoCalculation.
        ''' </summary>
        Public Property AutoCalculation As Boolean
            Get
                Return _data.AutoCalculation
            End Get
            Set(value As Boolean)
                _data.AutoCalculation = value
            End Set
        End Property

        Public Property RowCount As Integer
            Get
                Return _data.RowCount
            End Get
            Set(value As Integer)
                _data.RowCount = value
                RemoveCellTypes(Function(r, c) r >= value)
            End Set
        End Property

        Public Property ColumnCount As Integer
            Get
                Return _data.ColumnCount
            End Get
            Set(value As Integer)
                _data.ColumnCount = value
                RemoveCellTypes(Function(r, c) c >= value)
            End Set
        End Property

        Public Sub SetValue(ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
            _data.SetValue(row, column, value)
        End Sub

        ''' <summary>
        ''' The cell at a zero-based row and column, to set how it shows its value.
        ''' </summary>
        Public ReadOnly Property Cells(ByVal row As Integer, ByVal column As Integer) As Cell
            Get
                If row < 0 Then Throw New ArgumentOutOfRangeException(NameOf(row))
                If column < 0 Then Throw New ArgumentOutOfRangeException(NameOf(column))
                Return New Cell(Me, row, column)
            End Get
        End Property

        Public ReadOnly Property Charts As Collection(Of SpreadChart)
            Get
                Return _charts
            End Get
        End Property

        ''' <summary>
        ''' Replaces the content of this sheet with the sheet at sheetIndex (zero-based) of an
        ''' .xls or .xlsx file: its name, values and formulas. A formula that cannot be taken over
        ''' (one naming another sheet) keeps the value the file holds for it. Each chart of an .xls
        ''' sheet comes in as a chart with one plot area and one label area holding its title.
        ''' </summary>
        Public Function OpenExcel(ByVal fileName As String, ByVal sheetIndex As Integer) As Boolean
            Dim book As IWorkbook
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                book = WorkbookFactory.Create(fs)
            End Using
            If sheetIndex < 0 OrElse sheetIndex >= book.NumberOfSheets Then Throw New ArgumentOutOfRangeException(NameOf(sheetIndex))
            Dim src As ISheet = book.GetSheetAt(sheetIndex)
            Dim auto As Boolean = _data.AutoCalculation
            _data = New DefaultSheetDataModel() With {.AutoCalculation = False}
            ' Number formats, styles and other formatting in the file are not read in this stub:
            ' the cell types are cleared here and none are set from the file. Spread's own Excel
            ' import brings cell formatting in along with the values.
            _cellTypes.Clear()
            _charts.Clear()
            SheetName = src.SheetName
            Dim rows As Integer = 0, columns As Integer = 0
            For r = src.FirstRowNum To src.LastRowNum
                Dim row As IRow = src.GetRow(r)
                If row Is Nothing Then Continue For
                rows = r + 1
                columns = Math.Max(columns, CInt(row.LastCellNum))
                For Each cell As ICell In row.Cells
                    If cell.CellType = NpoiCellType.Formula Then
                        Try
                            _data.SetFormula(r, cell.ColumnIndex, cell.CellFormula)
                            Continue For
                        Catch ex As Exception When TypeOf ex Is NPOI.SS.Formula.FormulaParseException OrElse TypeOf ex Is ArgumentException
                        End Try
                    End If
                    _data.SetValue(r, cell.ColumnIndex, ReadValue(cell, If(cell.CellType = NpoiCellType.Formula, cell.CachedFormulaResultType, cell.CellType)))
                Next
            Next
            If TypeOf src Is HSSFSheet Then
                For Each c In HSSFChart.GetSheetCharts(CType(src, HSSFSheet))
                    Dim chart As New SpreadChart()
                    chart.Model.PlotAreas.Add(New XYPlotArea())
                    chart.Model.LabelAreas.Add(New LabelArea With {.Text = If(c.ChartTitle, String.Empty)})
                    _charts.Add(chart)
                Next
            End If
            _data.RowCount = Math.Max(rows, _data.RowCount)
            _data.ColumnCount = Math.Max(columns, _data.ColumnCount)
            _data.RecalculateAll()
            _data.AutoCalculation = auto
            Return True
        End Function

        ''' <summary>
        ''' Empties a range (see DefaultSheetDataModel.Clear); dataOnly keeps the cells' number
        ''' formats.
        ''' </summary>
        Public Sub ClearRange(ByVal row As Integer, ByVal column As Integer, ByVal rowCount As Integer, ByVal columnCount As Integer, ByVal dataOnly As Boolean)
            _data.Clear(row, column, rowCount, columnCount)
            If Not dataOnly Then
                Dim r1 As Long = If(row < 0 OrElse rowCount < 0, Long.MaxValue, CLng(Math.Max(row, 0)) + rowCount)
                Dim c1 As Long = If(column < 0 OrElse columnCount < 0, Long.MaxValue, CLng(Math.Max(column, 0)) + columnCount)
                RemoveCellTypes(Function(r, c) r >= Math.Max(row, 0) AndAlso r < r1 AndAlso c >= Math.Max(column, 0) AndAlso c < c1)
            End If
        End Sub

        Friend Function GetCellType(ByVal row As Integer, ByVal column As Integer) As FarPoint.Win.Spread.CellType.NumberCellType
            Dim t As FarPoint.Win.Spread.CellType.NumberCellType = Nothing
            _cellTypes.TryGetValue(KeyOf(row, column), t)
            Return t
        End Function

        Friend Sub SetCellType(ByVal row As Integer, ByVal column As Integer, ByVal value As FarPoint.Win.Spread.CellType.NumberCellType)
            If value Is Nothing Then
                _cellTypes.Remove(KeyOf(row, column))
            Else
                _cellTypes(KeyOf(row, column)) = value
            End If
        End Sub

        ''' <summary>
        ''' Writes the cells into a sheet of a workbook being saved: formulas (with their last
        ''' computed value), values, dates with a date format, and the number cell types'
        ''' formats.
        ''' </summary>
        Friend Sub WriteTo(ByVal sheet As ISheet, ByVal styles As Dictionary(Of String, ICellStyle))
            Dim book As IWorkbook = sheet.Workbook
            If _data.AutoCalculation Then _data.RecalculateAll()
            For Each c In _data.UsedCells()
                Dim row As IRow = If(sheet.GetRow(c.Item1), sheet.CreateRow(c.Item1))
                Dim cell As ICell = row.CreateCell(c.Item2)
                If c.Item4 IsNot Nothing Then
                    Try
                        cell.SetCellFormula(c.Item4)
                    Catch ex As Exception When TypeOf ex Is NPOI.SS.Formula.FormulaParseException OrElse TypeOf ex Is ArgumentException
                    End Try
                End If
                DefaultSheetDataModel.WriteValue(cell, c.Item3)
                Dim format As String = Nothing
                Dim numberType = GetCellType(c.Item1, c.Item2)
                If numberType IsNot Nothing Then
                    format = numberType.FormatString
                ElseIf TypeOf c.Item3 Is Date Then
                    format = "yyyy-mm-dd hh:mm:ss"
                End If
                If format IsNot Nothing Then
                    Dim style As ICellStyle = Nothing
                    If Not styles.TryGetValue(format, style) Then
                        style = book.CreateCellStyle()
                        style.DataFormat = book.CreateDataFormat().GetFormat(format)
                        styles.Add(format, style)
                    End If
                    cell.CellStyle = style
                End If
            Next
            sheet.ForceFormulaRecalculation = True
        End Sub

        Private Shared Function ReadValue(ByVal cell As ICell, ByVal type As NpoiCellType) As Object
            Select Case type
                Case NpoiCellType.Numeric
                    If DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue
                    Return cell.NumericCellValue
                Case NpoiCellType.String
                    Return cell.StringCellValue
                Case NpoiCellType.Boolean
                    Return cell.BooleanCellValue
                Case NpoiCellType.Error
                    Return NPOI.SS.Formula.Eval.ErrorEval.GetText(cell.ErrorCellValue)
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Sub RemoveCellTypes(ByVal match As Func(Of Integer, Integer, Boolean))
            Dim keys = _cellTypes.Keys.Where(Function(k) match(CInt(k >> 20), CInt(k And &HFFFFF))).ToList()
            For Each k In keys
                _cellTypes.Remove(k)
            Next
        End Sub

        Private Shared Function KeyOf(ByVal row As Integer, ByVal column As Integer) As Long
            Return (CLng(row) << 20) Or column
        End Function

    End Class

    ''' <summary>
    ''' One cell of a SheetView; CellType sets how its number is shown (and saved).
    ''' </summary>
    Public Class Cell

        Private ReadOnly _sheet As SheetView
        Private ReadOnly _row As Integer
        Private ReadOnly _column As Integer

        Friend Sub New(ByVal sheet As SheetView, ByVal row As Integer, ByVal column As Integer)
            _sheet = sheet
            _row = row
            _column = column
        End Sub

        Public Property CellType As FarPoint.Win.Spread.CellType.NumberCellType
            Get
                Return _sheet.GetCellType(_row, _column)
            End Get
            Set(value As FarPoint.Win.Spread.CellType.NumberCellType)
                _sheet.SetCellType(_row, _column, value)
            End Set
        End Property

    End Class

End Namespace
