Imports System.Globalization
Imports System.IO
Imports ValetSharedStructures.TYPES_VLT

Namespace Global.ValetSharedStructures

    ''' <summary>
    ''' Reading of shared data sources: listing names, conversions of workbooks and text files to
    ''' tab-separated ".csv~" files, line splitting, date recognition and the sampling that gives
    ''' a source its first parameters.
    ''' </summary>
    Public NotInheritable Class ValetMethods

        ''' <summary>Name of a shared data source (file name with extension) to its full path.</summary>
        Public Shared ServerSharedFilesFullPathName As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)

        ''' <summary>At most this many rows are sampled unless all rows are asked for.</summary>
        Public Const SampleRowsMax As Integer = 1000000

        Private Shared ReadOnly NamesLock As New Object
        Private Shared YearNames As HashSet(Of String)
        Private Shared MonthNames As HashSet(Of String)
        Private Shared DateNames As HashSet(Of String)
        Private Shared DateFormats As String()

        Private Sub New()
        End Sub

#Region "Names of time"

        ''' <summary>
        ''' Loads the words that mark a column header as a year, month or date column, and the
        ''' date layouts that cells are read with (those of the invariant and current cultures
        ''' and the usual numeric and ISO layouts).
        ''' </summary>
        Public Shared Sub ValetDateNamesLoad()
            SyncLock NamesLock
                YearNames = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase) From {
                    "YEAR", "YEARS", "YYYY", "FY", "ANNO", "ANNI", "JAHR", "ANO", "AÑO", "ANNEE", "ANNÉE", "JAAR", "ANY"}
                MonthNames = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase) From {
                    "MONTH", "MONTHS", "YYYYMM", "MESE", "MESI", "MONAT", "MES", "MOIS", "MAAND"}
                DateNames = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase) From {
                    "DATE", "DAY", "YYYYMMDD", "DATA", "GIORNO", "DATUM", "TAG", "FECHA", "DIA", "DÍA", "JOUR"}

                Dim Formats As New List(Of String) From {
                    "yyyy-MM-dd", "yyyy-M-d", "yyyy/MM/dd", "yyyy/M/d", "yyyy.MM.dd",
                    "dd/MM/yyyy", "d/M/yyyy", "dd-MM-yyyy", "d-M-yyyy", "dd.MM.yyyy", "d.M.yyyy",
                    "MM/dd/yyyy", "M/d/yyyy",
                    "dd-MMM-yyyy", "d-MMM-yyyy", "dd MMM yyyy", "d MMM yyyy", "MMM d, yyyy", "MMMM d, yyyy", "d MMMM yyyy",
                    "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm",
                    "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy h:mm:ss tt", "dd.MM.yyyy HH:mm:ss"}
                For Each Culture As CultureInfo In New CultureInfo() {CultureInfo.InvariantCulture, CultureInfo.CurrentCulture}
                    For Each Pattern As String In Culture.DateTimeFormat.GetAllDateTimePatterns("d")
                        If Not Formats.Contains(Pattern) Then Formats.Add(Pattern)
                    Next
                Next
                DateFormats = Formats.ToArray()
            End SyncLock
        End Sub

        Private Shared Sub EnsureNames()
            If IsNothing(DateFormats) Then ValetDateNamesLoad()
        End Sub

        ''' <summary>
        ''' The time kind a column's name gives it, when its values can be time: a header word
        ''' such as "Year", "Month" or "Order Date", and values that are dates or period codes.
        ''' Returns 0 otherwise. The kinds are those the engine gives period codes by length:
        ''' ColTypeTimeYEAR for month codes (yyyyMM, the month entity), ColTypeTimeMONTH for years.
        ''' </summary>
        Public Shared Function ColBoardNameIsTime(ByVal ThisValetParams As ValetParamsClass, ByVal Col As Integer) As ColTypeTimeEnum
            EnsureNames()
            If IsNothing(ThisValetParams) OrElse Not ThisValetParams.ColsParams.ContainsKey(Col) Then Return 0
            Dim ColParams As ValetColsParamsClass = ThisValetParams.ColsParams(Col)
            If Not (ColParams.ColSeemsDate OrElse ColParams.ColSeemsTime) Then Return 0
            Dim Words() As String = Text.RegularExpressions.Regex.Split(If(ColParams.BoardName, String.Empty), "[^\p{L}]+")
            For Each Word As String In Words
                If DateNames.Contains(Word) Then Return ColTypeTimeEnum.ColTypeTimeDATE
            Next
            For Each Word As String In Words
                If MonthNames.Contains(Word) Then Return ColTypeTimeEnum.ColTypeTimeYEAR
            Next
            For Each Word As String In Words
                If YearNames.Contains(Word) Then Return ColTypeTimeEnum.ColTypeTimeMONTH
            Next
            Return 0
        End Function

        ''' <summary>Reads a cell as a date, in any of the loaded layouts; digits alone are no date.</summary>
        Friend Shared Function TryParseValetDate(ByVal Cell As String, ByRef Result As Date) As Boolean
            EnsureNames()
            If String.IsNullOrWhiteSpace(Cell) Then Return False
            Dim s As String = Cell.Trim()
            If s.All(Function(ch) Char.IsDigit(ch)) Then Return False
            If Date.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, Result) OrElse
               Date.TryParseExact(s, DateFormats, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, Result) Then
                Return Result.Year >= 1900 AndAlso Result.Year <= 2100
            End If
            Return False
        End Function

        ''' <summary>The cell as yyyyMMdd when it reads as a date, otherwise Nothing.</summary>
        Friend Shared Function ToBoardDate(ByVal Cell As String) As String
            Dim d As Date
            If TryParseValetDate(Cell, d) Then Return d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            Return Nothing
        End Function

        ''' <summary>A period code: yyyy, yyyyMM or yyyyMMdd with a year from 1900 to 2100.</summary>
        Private Shared Function IsPeriodCode(ByVal s As String) As Boolean
            If s.Length <> 4 AndAlso s.Length <> 6 AndAlso s.Length <> 8 Then Return False
            If Not s.All(Function(ch) Char.IsDigit(ch)) Then Return False
            Dim Year As Integer = CInt(s.Substring(0, 4))
            If Year < 1900 OrElse Year > 2100 Then Return False
            If s.Length = 4 Then Return True
            Dim Month As Integer = CInt(s.Substring(4, 2))
            If Month < 1 OrElse Month > 12 Then Return False
            If s.Length = 6 Then Return True
            Dim d As Date
            Return Date.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d)
        End Function

        Private Shared Function TryParseNumber(ByVal s As String, ByRef Result As Double) As Boolean
            Return Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, Result) OrElse
                   Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, Result)
        End Function

#End Region

#Region "Lines"

        ''' <summary>
        ''' Splits a line at the separator, except inside double quotes. Quotes around a field are
        ''' dropped and a doubled quote inside one stands for a quote.
        ''' </summary>
        Public Shared Function SplitEvenWithQualifiers(ByVal Line As String, ByVal Separator As Char) As String()
            Dim Fields As New List(Of String)
            If IsNothing(Line) Then Return Fields.ToArray()
            Dim Field As New Text.StringBuilder
            Dim InQuotes As Boolean = False
            Dim i As Integer = 0
            While i < Line.Length
                Dim ch As Char = Line(i)
                If InQuotes Then
                    If ch = """"c Then
                        If i + 1 < Line.Length AndAlso Line(i + 1) = """"c Then
                            Field.Append(""""c)
                            i += 1
                        Else
                            InQuotes = False
                        End If
                    Else
                        Field.Append(ch)
                    End If
                ElseIf ch = """"c Then
                    InQuotes = True
                ElseIf ch = Separator Then
                    Fields.Add(Field.ToString())
                    Field.Clear()
                Else
                    Field.Append(ch)
                End If
                i += 1
            End While
            Fields.Add(Field.ToString())
            Return Fields.ToArray()
        End Function

        Friend Shared Function SplitLine(ByVal Line As String, ByVal Separator As Char, ByVal HasTextQualifier As Boolean) As String()
            If HasTextQualifier AndAlso Line.Contains(""""c) Then Return SplitEvenWithQualifiers(Line, Separator)
            Return Line.Split(Separator)
        End Function

        ''' <summary>Joins fields with tabs; tabs and line breaks inside a field become spaces.</summary>
        Friend Shared Function JoinTabLine(ByVal Fields As IEnumerable(Of String)) As String
            Return String.Join(ControlChars.Tab, Fields.Select(Function(f) If(f, String.Empty).Replace(ControlChars.Tab, " "c).Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c)))
        End Function

        ''' <summary>The separator used most in a line outside quotes: tab, semicolon, comma or bar.</summary>
        Friend Shared Function DetectSeparator(ByVal Line As String) As Char
            Dim Candidates() As Char = {ControlChars.Tab, ";"c, ","c, "|"c}
            Dim Counts(Candidates.Length - 1) As Integer
            Dim InQuotes As Boolean = False
            For Each ch As Char In Line
                If ch = """"c Then InQuotes = Not InQuotes
                If InQuotes Then Continue For
                For k As Integer = 0 To Candidates.Length - 1
                    If ch = Candidates(k) Then Counts(k) += 1
                Next
            Next
            Dim Best As Integer = 0
            For k As Integer = 1 To Candidates.Length - 1
                If Counts(k) > Counts(Best) Then Best = k
            Next
            Return Candidates(Best)
        End Function

        ''' <summary>
        ''' The encoding to read a file with: UTF-8 for the ".csv~" files written here, otherwise
        ''' the one named (a name or a code page), UTF-8 when none or an unknown one is named.
        ''' </summary>
        Friend Shared Function ReadEncoding(ByVal FileName As String, ByVal EncodingName As String) As Text.Encoding
            If FileName.EndsWith("~") OrElse String.IsNullOrWhiteSpace(EncodingName) Then Return New Text.UTF8Encoding(False)
            Try
                Dim CodePage As Integer
                If Integer.TryParse(EncodingName.Trim(), CodePage) Then Return Text.Encoding.GetEncoding(CodePage)
                Return Text.Encoding.GetEncoding(EncodingName.Trim())
            Catch ex As ArgumentException
                Return New Text.UTF8Encoding(False)
            End Try
        End Function

        Private Shared Function FlatRecordId(ByVal RecordNr As Long) As String
            Return "ID " & RecordNr.ToString("0000000000", CultureInfo.InvariantCulture)
        End Function

#End Region

#Region "Conversions"

        ''' <summary>
        ''' Writes the first sheet of an xls or xlsx workbook to a tab-separated UTF-8 file, the
        ''' first row being the header. Dates are written yyyy-MM-dd and numbers in invariant
        ''' form. In flat mode each row gets a leading REC_ID ("ID 0000000001"...) and a trailing
        ''' ID_Counter of 1.
        ''' </summary>
        Public Shared Sub ValetXLStoCSVfile(ByVal XlsFileName As String, ByVal CsvFileName As String, ByVal FlatMode As Boolean)
            Dim Workbook As NPOI.SS.UserModel.IWorkbook
            Using Stream As New FileStream(XlsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Workbook = NPOI.SS.UserModel.WorkbookFactory.Create(Stream)
            End Using
            Dim Sheet As NPOI.SS.UserModel.ISheet = Workbook.GetSheetAt(0)
            Dim Formatter As New NPOI.SS.UserModel.DataFormatter(CultureInfo.InvariantCulture)
            Dim Evaluator As NPOI.SS.UserModel.IFormulaEvaluator = Workbook.GetCreationHelper().CreateFormulaEvaluator()

            Dim FirstRow As Integer = Sheet.FirstRowNum
            Dim LastRow As Integer = Sheet.LastRowNum
            Dim HeaderRow As NPOI.SS.UserModel.IRow = Sheet.GetRow(FirstRow)
            Dim ColsNr As Integer = 0
            If Not IsNothing(HeaderRow) Then ColsNr = Math.Max(0, CInt(HeaderRow.LastCellNum))

            If File.Exists(CsvFileName) Then File.Delete(CsvFileName)
            Using Writer As New StreamWriter(CsvFileName, False, New Text.UTF8Encoding(False))
                Dim RecordNr As Long = 0
                For r As Integer = FirstRow To LastRow
                    Dim Row As NPOI.SS.UserModel.IRow = Sheet.GetRow(r)
                    Dim Fields(ColsNr - 1) As String
                    Dim AnyValue As Boolean = False
                    For c As Integer = 0 To ColsNr - 1
                        Fields(c) = String.Empty
                        If IsNothing(Row) Then Continue For
                        Dim Cell As NPOI.SS.UserModel.ICell = Row.GetCell(c)
                        If IsNothing(Cell) Then Continue For
                        Fields(c) = CellText(Cell, Formatter, Evaluator)
                        If Fields(c).Length > 0 Then AnyValue = True
                    Next
                    If Not AnyValue Then Continue For
                    If r = FirstRow Then
                        For c As Integer = 0 To ColsNr - 1
                            If String.IsNullOrWhiteSpace(Fields(c)) Then Fields(c) = "Column" & (c + 1).ToString()
                        Next
                    End If
                    Dim Line As String = JoinTabLine(Fields)
                    If FlatMode Then
                        If r = FirstRow Then
                            Line = "REC_ID" & ControlChars.Tab & Line & ControlChars.Tab & "ID_Counter"
                        Else
                            RecordNr += 1
                            Line = FlatRecordId(RecordNr) & ControlChars.Tab & Line & ControlChars.Tab & "1"
                        End If
                    End If
                    Writer.WriteLine(Line)
                Next
            End Using
        End Sub

        Private Shared Function CellText(ByVal Cell As NPOI.SS.UserModel.ICell, ByVal Formatter As NPOI.SS.UserModel.DataFormatter, ByVal Evaluator As NPOI.SS.UserModel.IFormulaEvaluator) As String
            Dim CellType As NPOI.SS.UserModel.CellType = Cell.CellType
            If CellType = NPOI.SS.UserModel.CellType.Formula Then CellType = Cell.CachedFormulaResultType
            Select Case CellType
                Case NPOI.SS.UserModel.CellType.Numeric
                    If NPOI.SS.UserModel.DateUtil.IsCellDateFormatted(Cell) Then
                        Dim d As Date = Cell.DateCellValue
                        If d.TimeOfDay = TimeSpan.Zero Then Return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    End If
                    Return Cell.NumericCellValue.ToString("R", CultureInfo.InvariantCulture)
                Case NPOI.SS.UserModel.CellType.String
                    Return Cell.StringCellValue.Trim()
                Case NPOI.SS.UserModel.CellType.Boolean
                    Return If(Cell.BooleanCellValue, "TRUE", "FALSE")
                Case NPOI.SS.UserModel.CellType.Blank, NPOI.SS.UserModel.CellType.Error
                    Return String.Empty
                Case Else
                    Return Formatter.FormatCellValue(Cell, Evaluator).Trim()
            End Select
        End Function

        ''' <summary>
        ''' Rewrites a delimited text file (any of the usual separators, quoted fields allowed)
        ''' as a tab-separated UTF-8 file in flat mode: REC_ID first, ID_Counter last.
        ''' </summary>
        Public Shared Sub ValetTXTtoCSVfileFlatMode(ByVal TxtFileName As String, ByVal CsvFileName As String, ByVal Encoding As String)
            Dim Separator As Char = ControlChars.Tab
            Dim IsHeader As Boolean = True
            Dim RecordNr As Long = 0
            If File.Exists(CsvFileName) Then File.Delete(CsvFileName)
            Using Reader As New StreamReader(TxtFileName, ReadEncoding(TxtFileName, Encoding), True)
                Using Writer As New StreamWriter(CsvFileName, False, New Text.UTF8Encoding(False))
                    Do
                        Dim Line As String = Reader.ReadLine()
                        If IsNothing(Line) Then Exit Do
                        If Line.Trim().Length = 0 Then Continue Do
                        If IsHeader Then Separator = DetectSeparator(Line)
                        Dim Fields() As String = SplitLine(Line, Separator, True)
                        If IsHeader Then
                            Writer.WriteLine("REC_ID" & ControlChars.Tab & JoinTabLine(Fields) & ControlChars.Tab & "ID_Counter")
                            IsHeader = False
                        Else
                            RecordNr += 1
                            Writer.WriteLine(FlatRecordId(RecordNr) & ControlChars.Tab & JoinTabLine(Fields) & ControlChars.Tab & "1")
                        End If
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Renumbers the REC_ID column of a flat-mode file so that its records follow the
        ''' ItemsAlready items the anchor entity already holds: the first becomes ItemsAlready + 1.
        ''' </summary>
        Public Shared Sub ValetTXTtoCSVfileFlatIncrementalMode(ByVal CsvFileName As String, ByVal ItemsAlready As Long, ByVal Encoding As String)
            Dim TempFileName As String = CsvFileName & ".renum~"
            Dim IsHeader As Boolean = True
            Dim RecordNr As Long = ItemsAlready
            Using Reader As New StreamReader(CsvFileName, ReadEncoding(CsvFileName, Encoding), True)
                Using Writer As New StreamWriter(TempFileName, False, New Text.UTF8Encoding(False))
                    Do
                        Dim Line As String = Reader.ReadLine()
                        If IsNothing(Line) Then Exit Do
                        If Line.Length = 0 Then Continue Do
                        If IsHeader Then
                            Writer.WriteLine(Line)
                            IsHeader = False
                            Continue Do
                        End If
                        RecordNr += 1
                        Dim TabAt As Integer = Line.IndexOf(ControlChars.Tab)
                        Dim Rest As String = If(TabAt >= 0, Line.Substring(TabAt), String.Empty)
                        Writer.WriteLine(FlatRecordId(RecordNr) & Rest)
                    Loop
                End Using
            End Using
            File.Delete(CsvFileName)
            File.Move(TempFileName, CsvFileName)
        End Sub

        ''' <summary>
        ''' A packaged workbook (.twbx) is a zip holding its data extracts. The first xlsx or xls
        ''' it holds is extracted beside the package and converted to "&lt;package&gt;.csv~",
        ''' whose path is returned; an empty string when the package holds no workbook.
        ''' </summary>
        Public Shared Function TWBXextractXLSXs(ByVal TwbxFile As FileInfo) As String
            Dim BaseName As String = Path.Combine(TwbxFile.DirectoryName, Path.GetFileNameWithoutExtension(TwbxFile.Name))
            Using Package As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(TwbxFile.FullName)
                For Each Entry As IO.Compression.ZipArchiveEntry In Package.Entries
                    Dim Extension As String = Path.GetExtension(Entry.Name).ToLowerInvariant()
                    If Extension <> ".xlsx" AndAlso Extension <> ".xls" Then Continue For
                    Dim ExtractedFile As String = BaseName & "." & Entry.Name & "~"
                    Dim CsvFile As String = BaseName & ".csv~"
                    Try
                        IO.Compression.ZipFileExtensions.ExtractToFile(Entry, ExtractedFile, True)
                        ValetXLStoCSVfile(ExtractedFile, CsvFile, False)
                    Finally
                        If File.Exists(ExtractedFile) Then File.Delete(ExtractedFile)
                    End Try
                    Return CsvFile
                Next
            End Using
            Return String.Empty
        End Function

#End Region

#Region "Sampling"

        ''' <summary>
        ''' Reads the data rows of a delimited text file (after its header) into one array per
        ''' column, Rmax + 1 rows long, or at most SampleRowsMax + 1 rows unless RowsShowAll.
        ''' Missing cells are empty strings.
        ''' </summary>
        Public Shared Function VLTSetValetValues(ByVal FileName As String, ByVal Cmax As Integer, ByVal Rmax As Integer, ByVal Separator As Char,
                                                 ByVal HasTextQualifier As Boolean, ByVal RowsShowAll As Boolean, ByVal Encoding As String) As Dictionary(Of Integer, String())
            Dim LastRow As Integer = Math.Max(0, Rmax)
            If Not RowsShowAll Then LastRow = Math.Min(LastRow, SampleRowsMax)
            Dim Values As New Dictionary(Of Integer, String())
            For c As Integer = 0 To Cmax
                Dim Cells(LastRow) As String
                For r As Integer = 0 To LastRow
                    Cells(r) = String.Empty
                Next
                Values(c) = Cells
            Next
            Dim IsHeader As Boolean = True
            Dim Row As Integer = -1
            Using Reader As New StreamReader(FileName, ReadEncoding(FileName, Encoding), True)
                Do
                    Dim Line As String = Reader.ReadLine()
                    If IsNothing(Line) Then Exit Do
                    If Line.Trim().Length = 0 Then Continue Do
                    If IsHeader Then
                        IsHeader = False
                        Continue Do
                    End If
                    Row += 1
                    If Row > LastRow Then Exit Do
                    Dim Fields() As String = SplitLine(Line, Separator, HasTextQualifier)
                    For c As Integer = 0 To Math.Min(Cmax, Fields.Length - 1)
                        Values(c)(Row) = Fields(c).Trim()
                    Next
                Loop
            End Using
            Return Values
        End Function

        ''' <summary>
        ''' Opens a data source's text file, reads its header and samples its rows, and returns
        ''' its first parameters: one column per header field, with what the values show
        ''' (numbers, dates, period codes, ranges). DataSourceValues receives the sampled values.
        ''' Returns Nothing when the file is missing or has no header.
        ''' </summary>
        Public Shared Function VLTSetValet(ByVal SourceFileName As String, ByVal DataSourceName As String, ByVal FinalFileName As String,
                                           ByVal RowsShowAll As Boolean, ByRef DataSourceValues As Dictionary(Of Integer, String()),
                                           ByVal IsSharedSource As Boolean, ByVal FlatMode As Boolean, ByVal CodeDescMode As Boolean,
                                           ByVal BigData As Boolean, ByVal Encoding As String) As ValetParamsClass
            If String.IsNullOrEmpty(FinalFileName) OrElse Not File.Exists(FinalFileName) Then Return Nothing
            EnsureNames()

            Dim Header As String = Nothing
            Dim RowsNr As Integer = 0
            Dim HasQuotes As Boolean = False
            Using Reader As New StreamReader(FinalFileName, ReadEncoding(FinalFileName, Encoding), True)
                Do
                    Dim Line As String = Reader.ReadLine()
                    If IsNothing(Line) Then Exit Do
                    If Line.Trim().Length = 0 Then Continue Do
                    If Not HasQuotes AndAlso Line.Contains(""""c) Then HasQuotes = True
                    If IsNothing(Header) Then
                        Header = Line
                    Else
                        RowsNr += 1
                    End If
                Loop
            End Using
            If IsNothing(Header) Then Return Nothing

            Dim Separator As Char = DetectSeparator(Header)
            Dim Names() As String = SplitLine(Header, Separator, HasQuotes)
            Dim Params As New ValetParamsClass(SourceFileName, DataSourceName, FinalFileName, IsSharedSource)
            With Params
                .ColsSeparator = Separator
                .HasTextQualifier = HasQuotes
                .Encoding = Encoding
                .Cmax = Names.Length - 1
                .Rmax = Math.Max(0, RowsNr - 1)
                .ValetDtbStandardParams.FlatMode = FlatMode
                .ValetDtbStandardParams.CodeDescMode = CodeDescMode
                .ValetDtbStandardParams.BigData = BigData
                .Values = VLTSetValetValues(FinalFileName, .Cmax, .Rmax, Separator, HasQuotes, RowsShowAll, Encoding)
                For c As Integer = 0 To .Cmax
                    Dim Name As String = Names(c).Trim()
                    If Name.Length = 0 Then Name = "Column" & (c + 1).ToString()
                    Dim ColParams As New ValetColsParamsClass(Name)
                    SampleColumn(ColParams, .Values(c))
                    .ColsParams(c) = ColParams
                Next
            End With
            DataSourceValues = Params.Values
            Return Params
        End Function

        ''' <summary>Sets what the non-empty values of a column show.</summary>
        Private Shared Sub SampleColumn(ByVal ColParams As ValetColsParamsClass, ByVal Cells() As String)
            Dim Filled As Integer = 0
            Dim AllNumeric As Boolean = True, AllDigits As Boolean = True, AllDates As Boolean = True, AllPeriods As Boolean = True
            Dim MinValue As Double = Double.MaxValue, MaxValue As Double = Double.MinValue
            Dim MinYear As Integer = Integer.MaxValue, MaxYear As Integer = Integer.MinValue
            Dim PeriodLength As Integer = -1
            For Each Cell As String In Cells
                If String.IsNullOrEmpty(Cell) Then Continue For
                Filled += 1
                Dim Number As Double
                If AllNumeric Then
                    If TryParseNumber(Cell, Number) Then
                        MinValue = Math.Min(MinValue, Number)
                        MaxValue = Math.Max(MaxValue, Number)
                    Else
                        AllNumeric = False
                    End If
                End If
                If AllDigits AndAlso Not Cell.All(Function(ch) Char.IsDigit(ch)) Then AllDigits = False
                If AllPeriods Then
                    If Not IsPeriodCode(Cell) OrElse (PeriodLength >= 0 AndAlso Cell.Length <> PeriodLength) Then
                        AllPeriods = False
                    Else
                        PeriodLength = Cell.Length
                    End If
                End If
                If AllDates Then
                    Dim d As Date
                    If TryParseValetDate(Cell, d) Then
                        MinYear = Math.Min(MinYear, d.Year)
                        MaxYear = Math.Max(MaxYear, d.Year)
                    Else
                        AllDates = False
                    End If
                End If
                If Not (AllNumeric OrElse AllDigits OrElse AllDates OrElse AllPeriods) Then Exit For
            Next
            With ColParams
                .ColSeemsNumeric = Filled > 0 AndAlso AllNumeric
                .ColSeemsNumeric2 = Filled > 0 AndAlso AllDigits
                .ColSeemsDate = Filled > 0 AndAlso AllDates
                .ColSeemsTime = Filled > 0 AndAlso AllPeriods
                If .ColSeemsNumeric Then
                    .MinValueSampled = MinValue
                    .MaxValueSampled = MaxValue
                End If
                If .ColSeemsDate Then
                    .MinYearSampled = MinYear
                    .MaxYearSampled = MaxYear
                ElseIf .ColSeemsTime Then
                    .MinYearSampled = CInt(Math.Floor(MinValue / 10 ^ (PeriodLength - 4)))
                    .MaxYearSampled = CInt(Math.Floor(MaxValue / 10 ^ (PeriodLength - 4)))
                End If
            End With
        End Sub

#End Region

    End Class

End Namespace
