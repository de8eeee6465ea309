' Keeps named filter sets in a binary file, exports DataTables to tab-separated files, and turns
' whatever a shared data source points at (a URL file, a saved query, a workbook package, Excel or
' text) into a file that VLTSetValet can read. The filter dictionary and the per-user settings on
' oStm.oUsr are the shared state. ValetFiltersCollectionLoad should run before
' ValetFiltersSpecialSave, or the save starts from an empty dictionary and rewrites the file with
' one entry. Failures are swallowed: callers get Nothing, String.Empty or False instead of an
' exception. Option Compare Text makes the string = and <> tests here case-insensitive.
Option Compare Text

Imports System.IO
Imports BoardSharedStructures
Imports BoardUtilities


Public Module NetValet

    ''' <summary>
    ''' Filter sets keyed by name; it is created case-insensitive here, but it is replaced wholesale
    ''' whenever the file is loaded.
    ''' </summary>
    Public ValetFiltersSharedCollection As Generic.Dictionary(Of String, ValetSharedStructures.TYPES_VLT.ValetFiltersClass)

    Public Sub ValetFiltersSpecialSave(CurFilterName As String, CurFilters As ValetSharedStructures.TYPES_VLT.ValetFiltersClass)

        Try
            Dim FiltersFile As String = pathBASE & "\Dataset\FastTrackFilters.dat"
            'saves for a Data name the filters saved by the user
            If IsNothing(ValetFiltersSharedCollection) Then
                ValetFiltersSharedCollection = New Generic.Dictionary(Of String, ValetSharedStructures.TYPES_VLT.ValetFiltersClass)(StringComparer.InvariantCultureIgnoreCase)
            End If
            ' A null or empty name, or null filters, adds nothing, but the whole collection is
            ' still written back below.
            If Not String.IsNullOrEmpty(CurFilterName) AndAlso Not IsNothing(CurFilters) Then
                ValetFiltersSharedCollection(CurFilterName) = CurFilters
            End If
            ' The old file is deleted before serializing, so if serialization then throws, the
            ' empty Catch leaves no file at all.
            FileKill(FiltersFile)
            SerializationHelper.SerializeToBinaryFile(ValetFiltersSharedCollection, FiltersFile)
        Catch ex As Exception

        End Try

    End Sub


    Public Sub ValetFiltersCollectionLoad()

        Try
            Dim FiltersFile As String = pathBASE & "\Dataset\FastTrackFilters.dat"
            ' The empty dictionary is kept only when the file is missing or fails to deserialize;
            ' otherwise the loaded one replaces any unsaved in-memory entries.
            If IsNothing(ValetFiltersSharedCollection) Then
                ValetFiltersSharedCollection = New Generic.Dictionary(Of String, ValetSharedStructures.TYPES_VLT.ValetFiltersClass)(StringComparer.InvariantCultureIgnoreCase)
            End If
            If FileExists(FiltersFile) Then
                ValetFiltersSharedCollection = SerializationHelper.DeserializeFromBinaryFile(FiltersFile)
            End If
        Catch ex As Exception

        End Try

    End Sub


    Public Function VLTSQLtoCSV(oStm As COMMON_TYPES_NET.oStmType, TableName As String, ThisDataTable As DataTable, FlatMode As Boolean, CodeDescMode As Boolean) As String

        Try
            ' The "~" suffix marks generated files, e.g. TableName "Sales" gives
            ' pathBASE\Dataset\FastTrack\Sales.csv~; VLTManageSharedFile skips flat-mode
            ' conversion for this extension.
            Dim CsvFullFileName As String = Path.Combine(pathBASE, "Dataset", "FastTrack", (TableName & ".csv~"))
            FileKill(CsvFullFileName)
            ' File.OpenWrite does not truncate, so the FileKill above is what prevents leftover
            ' bytes from a longer older file; output is UTF-8 without a BOM.
            Using MyStream = New StreamWriter(File.OpenWrite(CsvFullFileName), New Text.UTF8Encoding(False))
                WriteDataTable(ThisDataTable, MyStream, True, FlatMode, CodeDescMode) 'pay attention here, with file open for write must be : first file open for write, then dataset write, then file close read
            End Using
            ' Registers the generated file under the table name so later VLTManageSharedFile calls
            ' for that name find it.
            ValetSharedStructures.ValetMethods.ServerSharedFilesFullPathName(TableName) = CsvFullFileName
            Return CsvFullFileName
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Writes one tab-separated line per row; values are not quoted or escaped, and a row is
    ''' written only when its field count equals the header column count.
    ''' </summary>
    Private Sub WriteDataTable(sourceTable As DataTable, writer As TextWriter, includeHeaders As Boolean, FlatMode As Boolean, CodeDescMode As Boolean)
        Dim ColCount As Integer = 0
        If includeHeaders Then
            Dim columnNames As IEnumerable(Of String) = sourceTable.Columns.OfType(Of DataColumn)().Select(Function(column) QuoteValue(column.ColumnName))
            Dim CurLine As String = String.Join(vbTab, columnNames)
            If FlatMode Then
                ' Flat mode adds a REC_ID column in front and an ID_Counter column at the end.
                CurLine = "REC_ID" & vbTab & CurLine & vbTab & "ID_Counter"
            End If
            writer.WriteLine(CurLine)
            ' ColCount counts only the source columns, not the two flat-mode extras, so it matches
            ' ItemArray length.
            ColCount = columnNames.Count
        End If
        Dim fields As IEnumerable(Of String) = Nothing
        Dim CurID As Integer = 0
        For Each CurRow As DataRow In sourceTable.Rows
            fields = CurRow.ItemArray.Select(Function(field) QuoteValue(field.ToString()))
            ' The counter advances for every row, including skipped ones, so an ID reflects the
            ' row's position in the table.
            CurID += 1
            If fields.Count = ColCount Then
                ' Line breaks inside values become spaces so each record stays on one line; tabs
                ' inside values are left as they are.
                Dim CurLine As String = String.Join(vbTab, fields).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
                If FlatMode Then
                    ' E.g. the third row becomes "ID 0000000003", a tab, the fields, a tab, then
                    ' "1".
                    CurLine = (CurID.ToString("0000000000")).Insert(0, "ID ") & vbTab & CurLine & vbTab & "1"
                End If
                writer.WriteLine(CurLine)
            End If
        Next
        writer.Flush()
    End Sub

    ''' <summary>
    ''' Returns the value unchanged, so no quoting is applied anywhere in the output.
    ''' </summary>
    Private Function QuoteValue(value As String) As String
        Return value
    End Function
    Public Function VLTDtbBlend(oStm As COMMON_TYPES_NET.oStmType, NewValetParams As ValetSharedStructures.TYPES_VLT.ValetParamsClass, CubesModeReplace As Boolean) As Boolean

        ' Blends into the user's current valet; True means only that DtbBlend did not throw.
        Try
            NetValetActions.DtbBlend(oStm, oStm.oUsr.UserValet, NewValetParams, CubesModeReplace)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    Public Function VLTManageSharedFile(oStm As COMMON_TYPES_NET.oStmType, DataSourceName As String, RowsShowAll As Boolean, FlatMode As Boolean, CodeDescMode As Boolean, BigData As Boolean, Encoding As String) As ValetSharedStructures.TYPES_VLT.ValetClass

        ' Returns Nothing when the registered file is missing, a conversion fails or any step
        ' throws.
        Try
            Dim ServerSharedFileFullName As String = ValetSharedStructures.ValetMethods.ServerSharedFilesFullPathName(DataSourceName)
            Dim SourceFileFullName As String = ServerSharedFileFullName
            If FileExists(SourceFileFullName) = False Then
                Return Nothing
            End If
            ' Resets the user's filters to the database default; only the .qry branch replaces
            ' them with saved ones.
            oStm.oUsr.UserValetFilters = oStm.oDtb.ValetFiltersDefault
            Dim FI As New IO.FileInfo(SourceFileFullName)
            Select Case FI.Extension.ToLower
                ' The first line of a .http file is used as a URL whose response text is saved as
                ' a .csv beside it; an empty file makes HttpFileLines(0) throw, which the outer
                ' Catch turns into Nothing.
                Case ".http"
                    Dim HttpFileLines() As String = IO.File.ReadAllLines(SourceFileFullName)
                    If String.IsNullOrEmpty(HttpFileLines(0)) Then
                        Return Nothing
                    Else
                        Try
                            Using client As System.Net.WebClient = New System.Net.WebClient()
                                Dim CsvString As String = client.DownloadString($"{HttpFileLines(0)}")
                                SourceFileFullName = FI.FullName.Replace(FI.Extension, ".csv")
                                FileKill(SourceFileFullName)
                                IO.File.WriteAllText(SourceFileFullName, CsvString)
                            End Using
                            FI = New IO.FileInfo(SourceFileFullName)
                        Catch ex As Exception
                            Return Nothing
                        End Try
                    End If
                Case ".qry"
                    ' A .qry file holds a serialized query: connection name, SELECT text, table
                    ' name and filters. The query runs through BDB_DrlChk and its result is
                    ' exported by VLTSQLtoCSV, which registers the .csv~ under the query's table
                    ' name.
                    Dim QryFileDesr As ValetSharedStructures.TYPES_VLT.ValetCurrentQuerySQLClass = SerializationHelper.DeserializeFromBinaryFile(SourceFileFullName)
                    Dim CurODBCDataReadProtocol As New BoardSharedStructures.ODBCDataReadProtocol
                    CurODBCDataReadProtocol.ProtocolConnection.ConName = QryFileDesr.ConName
                    CurODBCDataReadProtocol.SqlSelect = QryFileDesr.SqlSelect
                    Dim OriginalDataSourceName As String = QryFileDesr.TableName
                    oStm.oUsr.UserValetFilters = QryFileDesr.Filters
                    Dim CurDReadProtocol As DReadProtocol = DataReadParams.WrapOdbcProtocol(oStm, CurODBCDataReadProtocol)
                    Dim DB As DataTable = BDB_DrlChk(oStm, CurDReadProtocol, False)
                    SourceFileFullName = VLTSQLtoCSV(oStm, OriginalDataSourceName, DB, FlatMode, CodeDescMode)
                    If String.IsNullOrEmpty(SourceFileFullName) Then
                        Return Nothing
                    End If
                    FI = New IO.FileInfo(SourceFileFullName)
                Case ".twbx"
                    SourceFileFullName = ValetSharedStructures.ValetMethods.TWBXextractXLSXs(FI)
                    If String.IsNullOrEmpty(SourceFileFullName) Then
                        Return Nothing
                    End If
                    FI = New IO.FileInfo(SourceFileFullName)
                Case Else
                    ' Contains matches .xls, .xlsx and .xlsm alike; all are converted to a .csv~
                    ' file.
                    If FI.Extension.ToLower.Contains(".xls") Then
                        Dim TempFile As String = SourceFileFullName
                        SourceFileFullName = FI.FullName.Replace(FI.Extension, ".csv~")
                        ValetSharedStructures.ValetMethods.ValetXLStoCSVfile(TempFile, SourceFileFullName, FlatMode)
                    Else
                        ' Other text files are converted only in flat mode and only if not already
                        ' a generated .csv~; otherwise they are read as they are.
                        If FlatMode Then
                            If FI.Extension <> ".csv~" Then
                                Dim TempFile As String = SourceFileFullName
                                SourceFileFullName = FI.FullName.Replace(FI.Extension, ".csv~")
                                ValetSharedStructures.ValetMethods.ValetTXTtoCSVfileFlatMode(TempFile, SourceFileFullName, Encoding)
                            End If
                        End If
                    End If
            End Select
            Dim ValetParams As ValetSharedStructures.TYPES_VLT.ValetParamsClass = Nothing
            Dim DataSourceValues As Generic.Dictionary(Of Integer, String()) = Nothing
            ' Both the registered path and the possibly converted path are passed, so the result
            ' keeps track of the original source.
            ValetParams = ValetSharedStructures.ValetMethods.VLTSetValet(ServerSharedFileFullName, DataSourceName, SourceFileFullName, RowsShowAll, DataSourceValues, True, FlatMode, CodeDescMode, BigData, Encoding)
            If IsNothing(ValetParams) Then
                Return Nothing
            Else
                ' The user's valet is replaced only when VLTSetValet succeeds.
                oStm.oUsr.UserValet = ValetParams
            End If
            Return New ValetSharedStructures.TYPES_VLT.ValetClass(ValetParams.SourceFileName, ValetParams.DataSourceName, ValetParams.FinalFileName, True) With {.Params = ValetParams, .Values = DataSourceValues}
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


End Module
