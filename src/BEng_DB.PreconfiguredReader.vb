' Reads a fixed-width column layout from a companion ".Cfg" file, lists candidate data files in a
' folder, checks whether an entity item exists and splits delimited text lines. The layout parser
' and the existence check both depend on the database metadata and session state carried by oStm,
' and the parser resolves each layout line to a field index from that metadata. BDB_LstFil uses
' the module-level pathBASE and resets DtbStr. Under Option Compare Text, the string comparisons
' with =, <>, Select Case and InStr in this module ignore case.
Option Compare Text

Imports System.Data

Imports BoardSAMLUtils
Imports BoardSharedStructures
Imports BoardUtilities
Imports COMMON_TYPES_NET
Imports TYPES_DB
Imports System.IO
Imports ValetSharedStructures
Imports System.ServiceModel

Partial Public Module BEng_DB

#Region "Preconfigured Reader Management"
    ''' <summary>
    ''' Returns Nothing if AsciiFile already ends in ".CFG" or if any exception occurs. It returns
    ''' an empty list when the companion file is missing or has zero length, and otherwise one entry
    ''' per line in file order.
    ''' </summary>
    Public Function BDB_FileParse_CFG(ByVal oStm As oStmType, ByVal AsciiFile As String) As List(Of PreconfiguredField)
        Dim CFG As New List(Of PreconfiguredField)
        If UCase(Right(AsciiFile, 4)) <> ".CFG" Then
            Try
                ' Replaces the file name's extension with "Cfg", so
                ' "sales.txt" becomes "sales.Cfg".
                Dim sFileName As String = Path.ChangeExtension(AsciiFile, "Cfg")
                ' Dir returns an empty string when no file matches, so a missing companion file
                ' skips parsing.
                If Dir(sFileName) <> "" Then
                    If (FileLen(sFileName) > 0) Then
                        Dim hFile As Short = FreeFile()
                        FileOpen(hFile, sFileName, OpenMode.Input, OpenAccess.Default, OpenShare.Shared)
                        Dim Riga, er, Codice, Descrittore As String
                        Dim I As Integer
                        While (Not EOF(hFile))
                            'Format: Value Type[4] - space - StartPos[5] - space - Width[5] - space - COLUMN LABEL 
                            Riga = LineInput(hFile)
                            ' The columns are chars 1-4 for the type tag, 15-18 for the code and
                            ' 19 onward for the label. For example, "Code" + "    1" + "    6" +
                            ' "ART " + "Article" gives Codice "ART ", Descrittore "Article", Start
                            ' 1 and Width 6.
                            er = Mid(Riga, 1, 4)
                            Codice = Mid(Riga, 15, 4)
                            Descrittore = RTrim$(Mid(Riga, 19))
                            Dim c As New PreconfiguredField
                            CFG.Add(c)
                            ' Because Option Compare Text applies, "date" also matches. Any other
                            ' tag, including a blank one, becomes a Value field.
                            Select Case er
                                Case "Date"
                                    c.FieldType = DBManagerDataReaderFieldTypeEnum.Date
                                Case "Code"
                                    c.FieldType = DBManagerDataReaderFieldTypeEnum.Code
                                Case "Desc"
                                    c.FieldType = DBManagerDataReaderFieldTypeEnum.Descriptor
                                Case Else
                                    c.FieldType = DBManagerDataReaderFieldTypeEnum.Value
                            End Select
                            ' Date, code and descriptor fields are resolved against the DDe table
                            ' and value fields against the DDv table. Each lookup first matches
                            ' the label against est, then falls back to matching the code against
                            ' nam. If neither matches, Idx stays 0.
                            Select Case er
                                Case "Date", "Code", "Desc"
                                    ' Both tables are walked as 1-based arrays up to their stored
                                    ' counts.
                                    For I = 1 To oStm.oDtb.DDeNr
                                        If UCase(Trim$(oStm.oDtb.DDe(I).est)) = UCase(Trim$(Descrittore)) Then
                                            c.Idx = oStm.oDtb.DDe(I).idx
                                            Exit For
                                        End If
                                    Next
                                    If c.Idx = 0 Then
                                        For I = 1 To oStm.oDtb.DDeNr
                                            If UCase(Trim$(oStm.oDtb.DDe(I).nam)) = UCase(Trim$(Codice)) Then
                                                c.Idx = oStm.oDtb.DDe(I).idx
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Case Else
                                    For I = 1 To oStm.oDtb.DDvNr
                                        If UCase(Trim$(oStm.oDtb.DDv(I).est)) = UCase(Trim$(Descrittore)) Then
                                            c.Idx = oStm.oDtb.DDv(I).idx
                                            Exit For
                                        End If
                                    Next
                                    If c.Idx = 0 Then
                                        For I = 1 To oStm.oDtb.DDvNr
                                            If UCase(Trim$(oStm.oDtb.DDv(I).nam)) = UCase(Trim$(Codice)) Then
                                                c.Idx = oStm.oDtb.DDv(I).idx
                                                Exit For
                                            End If
                                        Next
                                    End If
                            End Select
                            ' Val reads leading digits and gives 0 for a blank or non-numeric
                            ' slice, so a missing start or width becomes 0.
                            c.Start = CInt(Val(Mid(Riga, 5, 5)))
                            c.Width = CInt(Val(Mid(Riga, 10, 5)))
                        End While
                        FileClose(hFile)
                    End If
                End If
                Return CFG
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the matching full paths wrapped as DataReaderFile. It skips any path containing
    ''' "connections.", any .exe or .zip file, and any folder path containing "windows". It returns
    ''' an empty list if the folder does not exist.
    ''' </summary>
    Public Function BDB_LstFil(ByVal wPath As String, ByVal wPattern As String) As List(Of DataReaderFile)
        Dim ReaderFileList As New List(Of DataReaderFile)
        On Error GoTo EXIT_LFIL
        ' The result is preset to Nothing, so an error before the assignment below makes the
        ' function return Nothing.
        BDB_LstFil = Nothing
        If wPattern = String.Empty Then
            wPattern = "*.*"
        End If
        If wPath = String.Empty Then
            wPath = pathBASE & "\Dataset"
        End If
        DtbStr = String.Empty
        If Directory.Exists(Trim(wPath)) Then
            If InStr(LCase(wPath), "windows") = 0 Then
                For Each File As String In Directory.GetFiles(Trim(wPath), Trim(wPattern))
                    If InStr(LCase(File), "connections.") = 0 And LCase(Right(File, 4)) <> ".exe" And LCase(Right(File, 4)) <> ".zip" Then
                        ReaderFileList.Add(New DataReaderFile(File))
                    End If
                Next
            End If
        End If
        BDB_LstFil = ReaderFileList
        On Error GoTo 0
        Exit Function
' The error handler clears the error and exits, leaving the Nothing set at the start.
EXIT_LFIL:
        On Error Resume Next
        Err.Clear()
        Exit Function
    End Function
    ''' <summary>
    ''' Returns True only when a seek on the idx index finds the item. Zero ids, a failed seek and
    ''' any exception all give False.
    ''' </summary>
    Function ExistsThisItem(ByVal oStm As oStmType, ByVal eidx As Integer, ByVal Sidx As Integer) As Boolean
        If eidx = 0 Or Sidx = 0 Then Return False
        Dim OldIdx As String = oStm.SessionDTB.oEnt(oStm.oDtb.EntTbl(eidx)).Index
        Try
            ' The session index is switched for the seek and restored in Finally, so the caller's
            ' index choice survives even when the seek throws.
            oStm.SessionDTB.oEnt(oStm.oDtb.EntTbl(eidx)).Index = ENTindexEnum.idx
            ' Math.Abs makes a negative id seek the same key as its positive value.
            oStm.oDtb.ENT(oStm.oDtb.EntTbl(eidx)).BIdxSeek(oStm, Math.Abs(Sidx))
            If (Not oStm.SessionDTB.oEnt(oStm.oDtb.EntTbl(eidx)).NoMatch) Then Return True
            Return False
        Catch ex As Exception
            Return False
        Finally
            oStm.SessionDTB.oEnt(oStm.oDtb.EntTbl(eidx)).Index = OldIdx
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns a fixed branding string.
    ''' </summary>
    Function GetBoardLogo() As String
        Return "Northwind Management Intelligence® by Northwind Software Ltd"
    End Function

    ''' <summary>
    ''' Returns Nothing when the line holds no separator, so a single-field line does not produce a
    ''' one-element array. "a;b;c" with ';' gives {"a","b","c"}. Lines containing a double quote go
    ''' to the qualifier-aware splitter instead of a plain Split.
    ''' </summary>
    Public Function GetRigaSplitted(ByVal riga As String, ByVal CSVchar As Char, Optional ByVal FastForChunks As Boolean = False) As String()
        Try
            If Not riga.Contains(CSVchar) Then Return Nothing
            If Not riga.Contains(""""c) Then
                Return riga.Split(CSVchar)
            Else
                Return ValetMethods.SplitEvenWithQualifiers(riga, CSVchar)
            End If
        Catch
            ' A null riga throws inside Contains and lands here, returning Nothing.
            Return Nothing
        End Try
    End Function
End Module
