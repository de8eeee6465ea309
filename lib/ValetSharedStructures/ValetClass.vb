Imports System.IO

Namespace Global.ValetSharedStructures.TYPES_VLT

    ''' <summary>
    ''' A data source being imported: where it comes from, the file its rows are read from, the
    ''' sampled values by column and the parameters detection gives it.
    ''' </summary>
    <Serializable()> Public Class ValetClass
        ''' <summary>The file as the user shared it (xls, csv, qry...).</summary>
        Public SourceFileName As String
        ''' <summary>The name the source is listed under.</summary>
        Public DataSourceName As String
        ''' <summary>The text file the rows are read from (the source, or its conversion).</summary>
        Public FinalFileName As String
        ''' <summary>The rows are on the server, in FinalFileName; otherwise only in Values.</summary>
        Public IsSharedSource As Boolean
        ''' <summary>Detection or loading is running on this source.</summary>
        <NonSerialized()> Public IsEngaged As Boolean
        ''' <summary>Date cells must be rewritten in the engine's format before loading.</summary>
        Public NewFileCsvNeeded As Boolean
        Public ColsSeparator As Char = ControlChars.Tab
        Public HasTextQualifier As Boolean
        Public Encoding As String
        ''' <summary>Column index to its sampled values, one per data row.</summary>
        Public Values As Dictionary(Of Integer, String())

        Protected ParamsValue As ValetParamsClass

        Public Sub New()
        End Sub

        Public Sub New(ByVal SourceFileName As String, ByVal DataSourceName As String, ByVal FinalFileName As String, ByVal IsSharedSource As Boolean)
            Me.SourceFileName = SourceFileName
            Me.DataSourceName = DataSourceName
            Me.FinalFileName = FinalFileName
            Me.IsSharedSource = IsSharedSource
        End Sub

        Public Overridable Property Params As ValetParamsClass
            Get
                Return ParamsValue
            End Get
            Set(value As ValetParamsClass)
                ParamsValue = value
            End Set
        End Property

        ''' <summary>
        ''' Applies the recorded ignores and forced roles to the columns. A column named in a
        ''' role set takes that role and is marked forced; the others lose the forced mark.
        ''' </summary>
        Public Sub UseIgnoreAndForcedType(ByVal Filters As ValetFiltersClass)
            If IsNothing(Params) OrElse IsNothing(Filters) Then Exit Sub
            For Each Col As ValetColsParamsClass In Params.ColsParams.Values
                If Filters.Ignore.ContainsKey(Col.SourceName) Then
                    Col.ColIgnore = Filters.Ignore(Col.SourceName)
                End If
                Col.ColForced = False
                For Each TypeSet As KeyValuePair(Of ColTypeEnum, HashSet(Of String)) In Filters.OfTypeHSet
                    If TypeSet.Value.Contains(Col.SourceName) Then
                        Col.ColType = TypeSet.Key
                        Col.ColForced = True
                        Exit For
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Rewrites the date cells of the date columns (dates that are time or cube columns) as
        ''' yyyyMMdd, the engine's date code. The sampled Values are converted in every case;
        ''' with RewriteFile the rows of a shared source are also written to a converted copy,
        ''' which becomes FinalFileName. Returns True when some date cell needed converting.
        ''' </summary>
        Public Function DateCellsToBoardFormat(ByVal RewriteFile As Boolean) As Boolean
            If IsNothing(Params) Then Return False
            Dim DateCols As New List(Of Integer)
            For Each kvp As KeyValuePair(Of Integer, ValetColsParamsClass) In Params.ColsParams
                Dim Col As ValetColsParamsClass = kvp.Value
                If Col.ColIgnore OrElse Not Col.ColSeemsDate Then Continue For
                If Col.ColType = ColTypeEnum.ColCube OrElse (Col.ColType = ColTypeEnum.ColSet AndAlso Col.ColIsDate) Then
                    DateCols.Add(kvp.Key)
                End If
            Next
            If DateCols.Count = 0 Then Return False

            Dim Changed As Boolean = False
            If Not IsNothing(Values) Then
                For Each c As Integer In DateCols
                    If Not Values.ContainsKey(c) Then Continue For
                    Dim Cells() As String = Values(c)
                    For r As Integer = 0 To Cells.Length - 1
                        Dim BoardDate As String = ValetMethods.ToBoardDate(Cells(r))
                        If Not IsNothing(BoardDate) AndAlso BoardDate <> Cells(r) Then
                            Cells(r) = BoardDate
                            Changed = True
                        End If
                    Next
                Next
            End If

            If RewriteFile AndAlso IsSharedSource AndAlso Not String.IsNullOrEmpty(FinalFileName) AndAlso File.Exists(FinalFileName) Then
                Dim NewFile As String = Path.Combine(Path.GetDirectoryName(FinalFileName), Path.GetFileNameWithoutExtension(FinalFileName) & ".dates.csv~")
                Dim FirstLine As Boolean = True
                Using Reader As New StreamReader(FinalFileName, ValetMethods.ReadEncoding(FinalFileName, Encoding), True)
                    Using Writer As New StreamWriter(NewFile, False, New Text.UTF8Encoding(False))
                        Do
                            Dim Line As String = Reader.ReadLine()
                            If IsNothing(Line) Then Exit Do
                            If Line.Length = 0 Then Continue Do
                            Dim Fields() As String = ValetMethods.SplitLine(Line, ColsSeparator, HasTextQualifier)
                            If Not FirstLine Then
                                For Each c As Integer In DateCols
                                    If c < Fields.Length Then
                                        Dim BoardDate As String = ValetMethods.ToBoardDate(Fields(c))
                                        If Not IsNothing(BoardDate) Then
                                            If BoardDate <> Fields(c) Then Changed = True
                                            Fields(c) = BoardDate
                                        End If
                                    End If
                                Next
                            End If
                            FirstLine = False
                            Writer.WriteLine(ValetMethods.JoinTabLine(Fields))
                        Loop
                    End Using
                End Using
                If FinalFileName.EndsWith("~") AndAlso Not FinalFileName.Equals(NewFile, StringComparison.OrdinalIgnoreCase) Then
                    File.Delete(FinalFileName)
                End If
                FinalFileName = NewFile
                ColsSeparator = ControlChars.Tab
                HasTextQualifier = False
            End If
            Return Changed
        End Function

        ''' <summary>
        ''' Writes the values, column by column, to a tab-separated UTF-8 file with a header row
        ''' of source names.
        ''' </summary>
        Public Sub FileCreateCSV(ByVal Values As Dictionary(Of Integer, String()), ByVal FileName As String)
            If IsNothing(Values) Then Exit Sub
            Dim Cols As List(Of Integer) = Values.Keys.OrderBy(Function(k) k).ToList()
            Dim RowsNr As Integer = 0
            For Each c As Integer In Cols
                RowsNr = Math.Max(RowsNr, Values(c).Length)
            Next
            If File.Exists(FileName) Then File.Delete(FileName)
            Using Writer As New StreamWriter(FileName, False, New Text.UTF8Encoding(False))
                Dim Header(Cols.Count - 1) As String
                For i As Integer = 0 To Cols.Count - 1
                    If Not IsNothing(Params) AndAlso Params.ColsParams.ContainsKey(Cols(i)) Then
                        Header(i) = Params.ColsParams(Cols(i)).SourceName
                    Else
                        Header(i) = "Column" & (Cols(i) + 1).ToString()
                    End If
                Next
                Writer.WriteLine(ValetMethods.JoinTabLine(Header))
                Dim Fields(Cols.Count - 1) As String
                For r As Integer = 0 To RowsNr - 1
                    For i As Integer = 0 To Cols.Count - 1
                        Dim Cells() As String = Values(Cols(i))
                        Fields(i) = If(r < Cells.Length, Cells(r), String.Empty)
                    Next
                    Writer.WriteLine(ValetMethods.JoinTabLine(Fields))
                Next
            End Using
        End Sub
    End Class

End Namespace
