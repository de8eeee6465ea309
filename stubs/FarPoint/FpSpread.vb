' Stand-in for the FarPoint Spread workbook: a list of sheets with an active one, saved as an .xls (or .xlsx) workbook through NPOI.
Imports System.Collections.ObjectModel
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Global.FarPoint.Win.Spread

    <Serializable()>
    Public Class FpSpread

        Private ReadOnly _sheets As New Collection(Of SheetView)
        Private _activeSheet As SheetView

        Public ReadOnly Property Sheets As Collection(Of SheetView)
            Get
                Return _sheets
            End Get
        End Property

        ''' <summary>
        ''' The sheet set active, or the first sheet when none is (or the one set was removed).
        ''' </summary>
        Public Property ActiveSheet As SheetView
            Get
                If _activeSheet IsNot Nothing AndAlso _sheets.Contains(_activeSheet) Then Return _activeSheet
                Return If(_sheets.Count > 0, _sheets(0), Nothing)
            End Get
            Set(value As SheetView)
                If value IsNot Nothing AndAlso Not _sheets.Contains(value) Then Throw New ArgumentException("The sheet is not in this workbook.", NameOf(value))
                _activeSheet = value
            End Set
        End Property

        ''' <summary>
        ''' Writes every sheet to a new workbook file, replacing an existing one: .xlsx / .xlsm as
        ''' Office Open XML, any other name as .xls. Sheet names are made valid and unique.
        ''' </summary>
        Public Function SaveExcel(ByVal fileName As String) As Boolean
            Dim ext As String = Path.GetExtension(fileName).ToLowerInvariant()
            Dim book As IWorkbook = If(ext = ".xlsx" OrElse ext = ".xlsm", CType(New XSSFWorkbook(), IWorkbook), New HSSFWorkbook())
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim targets As New List(Of ISheet)
            For Each sv In _sheets
                Dim baseName As String = NPOI.SS.Util.WorkbookUtil.CreateSafeSheetName(If(String.IsNullOrWhiteSpace(sv.SheetName), "Sheet", sv.SheetName))
                Dim name As String = baseName
                Dim n As Integer = 1
                While used.Contains(name)
                    n += 1
                    Dim suffix As String = " (" & n & ")"
                    name = baseName.Substring(0, Math.Min(baseName.Length, 31 - suffix.Length)) & suffix
                End While
                used.Add(name)
                targets.Add(book.CreateSheet(name))
            Next
            If _sheets.Count = 0 Then book.CreateSheet("Sheet1")
            ' All sheets exist before any cell is written, so formulas naming another sheet parse.
            Dim styles As New Dictionary(Of String, ICellStyle)
            For i = 0 To _sheets.Count - 1
                _sheets(i).WriteTo(targets(i), styles)
            Next
            Dim active As Integer = Math.Max(0, _sheets.IndexOf(ActiveSheet))
            book.SetActiveSheet(active)
            book.SetSelectedTab(active)
            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                book.Write(fs)
            End Using
            Return True
        End Function

    End Class

End Namespace
