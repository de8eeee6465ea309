' Holds process-wide startup state and general helpers for the server engine. MainEx fills the
' public fields from the current culture, the license key controller and the server settings, then
' runs SetGenDirs before MkDirectories and loads users and security data; other code reads these
' fields afterwards. The remaining helpers cover identifier quoting (ExpQuadre built on ExpClear),
' CRLF line splitting, text replacement, index sorting, date parsing and disk space. For BLOBs,
' RTrimT3 builds BLOBType descriptors whose DDv, pagf and f values become the archive path and
' entry name used by SetThisBLOB and GetThisBLOB.
Imports System.IO
Imports BoardSharedStructures
Imports KeyFileController
Imports BoardUtilities
Imports BEng.BEng_DB
Imports BEng.Z_Users
Imports BEng.TYPES_DB
Imports BEng.TYPES_Layout
Imports BEng.VISIBLE_CLASSES
Imports BEng.COMMON_TYPES_NET

Module COMMON_GEN '05/04/2014

    Public ConnFilter As ConnFilterType '07/04/2017
    Public ConnectIN As Integer
    Public ConnectOK As Integer
    Public KeyCtr As KeyController
    Public RDBenabled As Boolean
    Public MDBenabled As Boolean
    ''' <summary>
    ''' Character code of the culture's number-group separator; wbDecChar below holds the decimal
    ''' separator's code. MainEx sets both from the first character of each separator string.
    ''' </summary>
    Public wbSepChar As Short
    Public wbDecChar As Short
    Public WinLocale As Integer
    Public WinDir As String
    Public WinSysDir As String
    ''' <summary>
    ''' 16777216 bytes is 2^24, that is 16 MiB.
    ''' </summary>
    Public Const K_STREAM_BUFFER_SIZE As Integer = 16777216
    Public Const K_CURRENCY As Long = 10000
    Public Const K_COMMA_DELIMITER As Char = ";"c
    Public Const K_BOOK_CYCLE As Integer = 1000000
    Public Const K_MAX_BUF_SIZE_DEFAULT As Short = 256
    ''' <summary>
    ''' Also the default row cap that SetGenDirs puts in RowsLimit when the max-rows setting is
    ''' zero.
    ''' </summary>
    Public Const K_EXPRESSIONS_BASE_IDX As Integer = 100000
    Public WinLanguage As Short
    ''' <summary>
    ''' LeggiData uses this to order day, month and year before parsing, and handles only "DMY",
    ''' "MDY" or "YMD".
    ''' </summary>
    Public WinData As String
    Public MaxBufBase As Short
    Public MaxBufSeek As Boolean
    Public ShowCD As Boolean
    Public ShowCDdefault As Boolean
    Public LocalEngine As Boolean
    Public IsMyComputer As Boolean
    Public IsTransporter As Boolean
    Public OutOfMemRaised As Boolean
    ''' <summary>
    ''' MainEx picks either plain or backslash-escaped patterns for these two formats, depending on
    ''' what the current culture produces.
    ''' </summary>
    Public K_DATE_FMT As String
    Public K_TIME_FMT As String

    ''' <summary>Milliseconds since the system started, as the kernel32 call gave them.</summary>
    Public Function GetTickCount() As Integer
        ' Environment.TickCount wraps to negative values after about 24.9 days of uptime.
        Return Environment.TickCount
    End Function
    ''' <summary>
    ''' Keeps the shape of the native API: copies at most nSize characters into lpBuffer and returns
    ''' the number copied, with no trailing null character.
    ''' </summary>
    Public Function GetSystemDirectory(ByRef lpBuffer As String, ByVal nSize As Integer) As Integer
        lpBuffer = Left(Environment.SystemDirectory, nSize)
        Return Len(lpBuffer)
    End Function
    Public Function GetWindowsDirectory(ByRef lpBuffer As String, ByVal nSize As Integer) As Integer
        lpBuffer = Left(Environment.GetFolderPath(Environment.SpecialFolder.Windows), nSize)
        Return Len(lpBuffer)
    End Function
    ''' <summary>
    ''' ANSI entry point of the native call; a zero return means failure, which DiskSpaceFreeMb
    ''' treats as an error.
    ''' </summary>
    Private Declare Function GetDiskFreeSpace Lib "kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Integer

    ''' <summary>
    ''' Chunk length of the jarr064 and jarr128 jagged arrays: flat index n is found at chunk n \
    ''' K_JARR, offset n Mod K_JARR.
    ''' </summary>
    Public K_JARR As Integer = 201600

#Region "Environment"

    ''' <summary> Inizializzazione </summary>
    ''' <param name="KeyFilePath">File di licenza con percorso</param>
    Public Sub MainEx(ByVal KeyFilePath As String) '03/07/2012
        ' Every failure in this block leaves as a server exception, so callers only need to handle
        ' that one type.
        Try
            '
            WinLocale = Threading.Thread.CurrentThread.CurrentCulture.LCID '14/08/2013
            ' Asc keeps only the first character, so multi-character separators are reduced to
            ' their first character code.
            wbDecChar = Asc(Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator) '18/04/2008
            wbSepChar = Asc(Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator)
            '
            '--- data directory
            WinDir = GetWinDir(False) '13/03/2014
            WinSysDir = GetWinDir(True) '13/03/2014
            KeyCtr = New KeyController(KeyFileController.BoardApplicationEnum.Board, KeyFilePath) '08/07/2014
            ' A non-empty key message means the license check failed, and startup stops here.
            If Not String.IsNullOrEmpty(KeyCtr.KeyMessageErr) Then '07/01/2009
                Throw New BoardServerException(KeyCtr.KeyMessageErr)
            End If
            ' Clears any leftover VB Err state so later On Error Resume Next blocks do not see a
            ' stale error.
            Err().Clear()
            '
            If IsMyComputer Then '30/07/2014
                MDBenabled = True
                RDBenabled = True
            Else
                MDBenabled = KeyCtr.MDBenabled '14/10/2017
                RDBenabled = KeyCtr.RDBenabled '14/10/2017
            End If
            '
            Dim wNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' An unescaped ":" in a .NET format is replaced by the culture's time separator, so
            ' this checks that position 5 is "-" and position 14 is ":" in the output; if not, the
            ' escaped patterns force literal characters.
            If (Mid(wNow, 5, 1) = "-" And Mid(wNow, 14, 1) = ":") Then
                K_DATE_FMT = "yyyy-MM-dd"
                K_TIME_FMT = "yyyy-MM-dd HH:mm:ss"
            Else '06/09/2011
                K_DATE_FMT = "yyyy\-MM\-dd"
                K_TIME_FMT = "yyyy\-MM\-dd HH\:mm\:ss"
            End If
            '
            ShowCDdefault = False
            ' Command returns the process command line; the "c_d" switch is matched anywhere in
            ' it, in any case.
            If InStr(LCase(Command), "c_d") > 0 Then ShowCDdefault = True '26/02/2014
            ''
            MaxBufBase = K_MAX_BUF_SIZE_DEFAULT '06/08/2011: multip data tree load - 29/03/2016
            MaxBufSeek = False '02/10/2014: multi-purpose: not used (14/10/2014)
            '
            SetGenDirs()
            MkDirectories()

            Z_Users.DtbListLoad() '12/07/2013
            NetSecurity.SECAuthenticationObjectsLoad() '02/11/2017
            NetSecurity.SECProfilesLoad() '29/01/2018

            BEng_DB.killTMP() '30 / 04 / 2020

        Catch ex As Exception
            ' Server exceptions are rethrown unchanged; any other exception is wrapped with the
            ' generic server error code.
            If TypeOf ex Is BoardServerException Then Throw ex
            Throw New BoardServerException(BoardErrorCodes.GenericServerError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the row cap and the base and temp folders. With On Error Resume Next, a failing step is
    ''' skipped and the next one still runs.
    ''' </summary>
    Public Sub SetGenDirs() '24/12/2009
        '
        On Error Resume Next
        ' Row cap rules: setting 0 keeps 100000; a positive setting, say 5000, is used as it is;
        ' any negative setting means no cap; the local machine is never capped.
        RowsLimit = K_EXPRESSIONS_BASE_IDX '18/06/2019: max-rows cut-out for harmonic capsule safety
        If BoardSharedStructures.ServerSettings.Default.MaxRowsUpperLimit > 0 Then RowsLimit = BoardSharedStructures.ServerSettings.Default.MaxRowsUpperLimit '06/09/2019
        If BoardSharedStructures.ServerSettings.Default.MaxRowsUpperLimit < 0 Then RowsLimit = Integer.MaxValue '20/02/2020
        If IsMyComputer Then RowsLimit = Integer.MaxValue '18/06/2019
        '
        pathBASE = BoardPathExtendedGet(BoardSharedStructures.ServerSettings.Default.BoardPath) '01/12/2009 - 11/02/2010
        If IsMyComputer Then pathBASE = "c:\Board" '28/06/2013
        '
        MkFolder(pathBASE)
        '
        pathTEMP = My.Computer.FileSystem.SpecialDirectories.Temp + "\Board\"
        MkFolder(pathTEMP)
        '
        Err().Clear()
        '
    End Sub

    ''' <summary>
    ''' Makes sure the path ends with the fixed leaf folder and has no trailing backslash, comparing
    ''' case-insensitively. "D:\Data" and "D:\Data\" both get the leaf added as a last segment. A
    ''' path ending in the leaf plus a backslash loses only the backslash. An empty path falls back
    ''' to the fixed default on drive C.
    ''' </summary>
    Public Function BoardPathExtendedGet(ByVal ThisPath As String) As String '11/02/2010
        If ThisPath = String.Empty Then
            ThisPath = "c:\Board"
        ElseIf LCase(Microsoft.VisualBasic.Right(ThisPath, 6)) <> "\board" Then
            If LCase(Microsoft.VisualBasic.Right(ThisPath, 7)) = "\board\" Then
                ThisPath = Microsoft.VisualBasic.Left(ThisPath, Len(ThisPath) - 1)
            ElseIf LCase(Microsoft.VisualBasic.Right(ThisPath, 1)) = "\" Then
                ThisPath = ThisPath & "Board"
            Else
                ThisPath = ThisPath & "\Board"
            End If
        End If
        Return ThisPath
    End Function

    Public Sub MkDirectories() '12/07/2013
        '
        On Error Resume Next
        ' Without a base path, every folder below would be created at a relative path, so the
        ' routine stops.
        If Trim(pathBASE) = String.Empty Then Exit Sub
        MkFolder(pathBASE)
        MkFolder(pathBASE + "\Capsules")
        MkFolder(pathBASE + "\Database")
        MkFolder(pathBASE + "\Datamart")
        MkFolder(pathBASE + "\Dataset")
        MkFolder(pathBASE + "\Dataset\Log")
        MkFolder(pathBASE + "\Dataset\Log\Users")
        MkFolder(pathBASE + "\Dataset\FastTrack")
        MkFolder(pathBASE + "\Dataset\Localization")
        MkFolder(pathBASE + "\Job")
        MkFolder(pathBASE + "\Users")
        ' Folder path taken from Lay_Nexel, created together with the rest of the tree.
        MkFolder(Lay_Nexel.NexelTmpPathName)
        Err().Clear()
        '
    End Sub

#End Region

    ''' <summary>
    ''' Shell starts the program maximized and returns at once without waiting; any launch error is
    ''' ignored.
    ''' </summary>
    Public Sub CallApplication(ByRef wFile As String) '10/12/2016
        On Error Resume Next
        '
        Call Shell(wFile, AppWinStyle.MaximizedFocus)
    End Sub

    ''' <summary>
    ''' Keeps only ASCII digits, letters, underscore and the two delimiter characters Ha and Hc, and
    ''' drops everything else, spaces included. Example: "[my col-1]" with "[" and "]" gives
    ''' "[mycol1]".
    ''' </summary>
    Public Function ExpClear(ByRef wStr As String, _
                             Optional ByRef Ha As String = "", _
                             Optional ByRef Hc As String = "" _
                             ) As String '16/08/2010
        '
        On Error Resume Next
        '
        Dim wix As Integer
        Dim wiy As Short
        Dim wstr2 As String
        '
        wStr = Trim(wStr)
        Ha = Trim(Ha)
        Hc = Trim(Hc)
        wstr2 = String.Empty
        For wiy = 1 To Len(wStr)
            ' A delimiter that is empty after trimming never matches, because each tested piece is
            ' exactly one character.
            If Mid(wStr, (wiy), 1) = Ha Or Mid(wStr, wiy, 1) = Hc Then
                wstr2 = wstr2 & Mid(wStr, (wiy), 1)
            Else
                wix = 0
                wix = Asc(Mid(wStr, (wiy), 1))
                Select Case wix
                    ' --- 0 1 2 3 4 5 6 7 8 9
                    Case 48 To 57
                        wstr2 = wstr2 & Mid(wStr, (wiy), 1)
                        ' --- A B . . . . . . Z
                    Case 65 To 90
                        wstr2 = wstr2 & Mid(wStr, (wiy), 1)
                        ' --- a b . . . . . . z
                    Case 97 To 122
                        wstr2 = wstr2 & Mid(wStr, (wiy), 1)
                        ' --- _
                    Case 95
                        wstr2 = wstr2 & Mid(wStr, (wiy), 1)
                    Case Else
                End Select
            End If
        Next
        Return wstr2
    End Function

    ''' <summary>
    ''' Puts a database identifier in the quote characters of the session's RDBMS: double quotes for
    ''' Informix and Oracle, backticks for MySql, square brackets for the rest. CSV sessions get the
    ''' text back unchanged. Examples with brackets: "order date" becomes "[order date]", "1st"
    ''' becomes "[1st]", "Amount_1" stays as it is.
    ''' </summary>
    Public Function ExpQuadre(ByVal oStm As oStmType, _
                              ByRef wStr As String, _
                              Optional ByRef ClearChars As Boolean = False _
                             ) As String '12/05/2010
        '
        On Error Resume Next
        '
        Dim wl As Integer, lStr As String, wix As Integer, wi As Integer
        Dim HQa As String, HQc As String
        Dim wQuote As Boolean
        '
        wStr = Trim(wStr)
        If oStm.SessionDTB.oCon.RDBMStype = RDBMStype.CSV Then
            lStr = wStr
        Else
            '
            Select Case oStm.SessionDTB.oCon.RDBMStype
                ' For these two engines the identifier is uppercased, and the caller's variable
                ' changes too because wStr is ByRef.
                Case RDBMStype.Informix, RDBMStype.Oracle
                    HQa = """"
                    HQc = """"
                    wStr = UCase(wStr)
                Case RDBMStype.MySql
                    HQa = "`"
                    HQc = "`"
                Case Else
                    HQa = "["
                    HQc = "]"
            End Select
            If ClearChars Then wStr = ExpClear(wStr, HQa, HQc) '26/10/2014
            wl = Len(wStr)
            If wl = 0 Then
                lStr = wStr
            Else
                ' Text already wrapped in the engine's delimiters is left unquoted.
                If Left(wStr, 1) = HQa And Right(wStr, 1) = HQc Then
                    wQuote = False
                Else
                    ' An identifier that starts with a digit is always quoted.
                    wix = Asc(Mid(wStr, 1, 1))
                    Select Case wix
                        ' --- 0 1 2 3 4 5 6 7 8 9
                        Case 48 To 57
                            wQuote = True
                        Case Else
                            ' wQuote is set to True before each character and cleared for allowed
                            ' ones; the first character outside letters, digits, underscore and
                            ' the delimiters ends the loop with wQuote still True.
                            For wi = 1 To wl
                                wix = 0
                                wix = Asc(Mid(wStr, wi, 1))
                                wQuote = True
                                Select Case wix
                                    ' --- 0 1 2 3 4 5 6 7 8 9
                                    Case 48 To 57
                                        wQuote = False
                                    Case Asc(HQa), Asc(HQc)
                                        wQuote = False
                                    Case 65 To 90
                                        wQuote = False
                                    Case 97 To 122
                                        wQuote = False
                                    Case 95
                                        wQuote = False
                                End Select
                                If wQuote Then Exit For
                            Next
                    End Select
                End If
                If wQuote Then '08/10/2010
                    lStr = HQa & wStr & HQc
                Else '07/02/2011
                    lStr = wStr
                End If
            End If
        End If
        Return lStr
    End Function

    ''' <summary>
    ''' Removes one trailing occurrence of wChr, if there is one, and writes the result back to the
    ''' caller's variable. Example: "a,b," with "," gives "a,b". An empty wChr leaves the text
    ''' unchanged.
    ''' </summary>
    Public Function NoLastChars(ByRef wStr As String, ByVal wChr As String) As String
        Dim wl As Integer, wC As Integer
        '
        On Error Resume Next
        '
        wl = Len(wStr)
        wC = Len(wChr)
        If (wl >= wC) Then
            If Right(wStr, wC) = wChr Then wStr = Left(wStr, wl - wC)
        End If
        Return wStr
    End Function

    ''' <summary>
    ''' Splits text on CRLF into wCMD, starting at index 1; index 0 is left empty. Text after the
    ''' last CRLF is not stored, so input must end with CRLF to keep its final line.
    ''' </summary>
    Public Sub ParseCommands(ByRef wCMD() As String, _
                             ByVal wText As String, _
                             Optional ByRef ZeroValid As Boolean = False, _
                             Optional ByRef RTrimOnly As Boolean = False _
                            )
        Dim wix As Short, wiy As Int16
        '
        On Error Resume Next
        ReDim wCMD(300)
        wix = InStr(wText, vbCrLf)
        wiy = 0
        ' CShort(True) is -1, so with ZeroValid the test is wix > 0 and empty lines are kept.
        ' Otherwise the test is wix > 1, and the first empty line ends the split.
        Do While wix > 1 + CShort(ZeroValid)
            wiy = wiy + 1
            ' Starts with 301 slots and grows by 100 at a time; the final ReDim trims the array to
            ' the lines found.
            If wiy > UBound(wCMD) Then ReDim Preserve wCMD(UBound(wCMD) + 100)
            If RTrimOnly Then
                wCMD(wiy) = RTrim(Mid(wText, 1, wix - 1)) '08/01/2011
            Else
                wCMD(wiy) = Trim(Mid(wText, 1, wix - 1)) '08/01/2011
            End If
            ' Skips the line text and its two-character CRLF.
            wText = Mid(wText, wix + 2)
            wix = InStr(wText, vbCrLf)
        Loop
        If wiy < UBound(wCMD) Then ReDim Preserve wCMD(wiy)
        '
    End Sub

    ''' <summary>
    ''' Same split as ParseCommands but fills wCMD from index 0. When no line is found, the final
    ''' ReDim to -1 leaves an empty array.
    ''' </summary>
    Public Sub ParseCommandsZeroBase(ByRef wCMD() As String, _
                                     ByVal wText As String, _
                                     Optional ByRef ZeroValid As Boolean = False, _
                                     Optional ByRef RTrimOnly As Boolean = False _
                                    )
        Dim wix As Short, wiy As Int16
        '
        On Error Resume Next
        ReDim wCMD(300)
        wix = InStr(wText, vbCrLf)
        wiy = 0
        Do While wix > 1 + CShort(ZeroValid)
            If wiy > UBound(wCMD) Then ReDim Preserve wCMD(UBound(wCMD) + 100)
            If RTrimOnly Then
                wCMD(wiy) = RTrim(Mid(wText, 1, wix - 1)) '08/01/2011
            Else
                wCMD(wiy) = Trim(Mid(wText, 1, wix - 1)) '08/01/2011
            End If
            wText = Mid(wText, wix + 2)
            wix = InStr(wText, vbCrLf)
            wiy = wiy + 1
        Loop
        If wiy - 1 < UBound(wCMD) Then ReDim Preserve wCMD(wiy - 1)
        '
    End Sub

    ''' <summary>
    ''' Turns a null string into an empty string; otherwise it trims trailing spaces.
    ''' </summary>
    Public Function RTrimT1(ByRef TX As String) As String
        If IsNothing(TX) Then '12/03/2010
            RTrimT1 = String.Empty
        Else
            RTrimT1 = RTrim(TX)
        End If
    End Function

    ''' <summary>
    ''' Stores the file as an entry of a per-variable archive and reports in T3 whether the BLOB is
    ''' present (1) or not (0). Entry names are the page index in 10 digits and f in 6 digits, so
    ''' pagIdx 42 and f 3 give "0000000042.000003.obj".
    ''' </summary>
    Public Sub SetThisBLOB(ByVal oStm As oStmType, _
                           ByVal oDDv As DDvType, _
                           ByVal pagIdx As Integer, _
                           ByVal f As Int16, _
                           ByRef T3 As Byte, _
                           ByRef FileName As String _
                          ) '08/01/2011
        '
        T3 = -CShort(Not String.IsNullOrEmpty(FileName)) '12/12/2012 - 30/07/2013
        If T3 = 1 Then '06/12/2012
            Try
                If FileExists(FileName) Then
                    '22/02/2014 - 26/06/2015
                    Call DBZipper.WriteInZip(Format(pagIdx, "0000000000") + "." + Format(f, "000000") + ".obj", _
                                                oStm.oDtb.pathDbNam + oDDv.nam + _
                                                Format(oDDv.ver, "0000") + ".bmb", _
                                                FileName)
                Else
                    ' A name pointing to no file clears the flag and removes any old entry, so the
                    ' archive does not keep a stale BLOB.
                    T3 = False
                    Try
                        Call DBZipper.DeleteInZip(oStm.oDtb.pathDbNam + oDDv.nam + _
                                                    Format(oDDv.ver, "0000") + ".bmb", _
                                                    Format(pagIdx, "0000000000") + "." + Format(f, "000000") + ".obj")
                    Catch ex As Exception
                        Err().Clear()
                    End Try
                End If
            Catch ex As Exception
                ' A failed write also removes the entry, which may be partial; errors during that
                ' removal are ignored.
                T3 = False '06/12/2012
                Try
                    Call DBZipper.DeleteInZip(oStm.oDtb.pathDbNam + oDDv.nam + _
                                                Format(oDDv.ver, "0000") + ".bmb", _
                                                Format(pagIdx, "0000000000") + "." + Format(f, "000000") + ".obj")
                Catch ex2 As Exception
                    Err().Clear()
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes or deletes one BLOB entry for a cell and returns False on any failure. The archive
    ''' path comes from BLOBType.DDv split into a 3-digit and a 4-digit part: DDv 120003 gives
    ''' "V0120003.bmb" under the database's ".hbmp" folder.
    ''' </summary>
    Public Function SetThisBLOB(ByVal ThisBLOB As BoardSharedStructures.BLOBFileWriteInfo, _
                                ByVal ThisBLOBType As BLOBType) As Boolean
        Dim wBmbPath As String = pathBASE + "\Database\" + DirectCast(ThisBLOB.Request, ClientRequest).DbName + ".hbmp\V" + _
                                Format(ThisBLOBType.DDv \ 10000, "000") + Format(ThisBLOBType.DDv Mod 10000, "0000") + ".bmb"
        '
        Dim isAppending As Boolean
        Try
            ' A new value of 1 or -1 writes the stream; any other value deletes the entry.
            If Math.Abs(ThisBLOB.Cell.NewValue) = 1 Then '18/07/2017: ulteriore distinguo tra fa e fb
                Call DBZipper.WriteInZip(ThisBLOB.Stream, _
                                         wBmbPath, _
                                         Format(ThisBLOBType.pagf, "0000000000") + "." + Format(ThisBLOBType.f, "000000") + ".obj")
            Else
                isAppending = True
                Call DBZipper.DeleteInZip(wBmbPath, _
                                          Format(ThisBLOBType.pagf, "0000000000") + "." + Format(ThisBLOBType.f, "000000") + ".obj")
            End If
            ' 
            Return True
        Catch ex As Exception
            Try '24/01/2017
                ' Only a failed write is cleaned up by deleting the entry; when the delete itself
                ' failed, there is no retry.
                If Not isAppending Then DBZipper.DeleteInZip(wBmbPath, _
                                                             Format(ThisBLOBType.pagf, "0000000000") + "." + Format(ThisBLOBType.f, "000000") + ".obj")
            Catch ex2 As Exception
                Err().Clear()
            End Try
            '
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads an entry with the same path and name rules as SetThisBLOB, so both must change
    ''' together.
    ''' </summary>
    Public Function GetThisBLOB(ByVal DbNam As String, ByVal ThisBLOB As BLOBType) As IO.Stream
        Dim wBmbPath As String = pathBASE + "\Database\" + _
                                 DbNam + ".hbmp\" + _
                                 "V" + Format(ThisBLOB.DDv \ 10000, "000") + Format(ThisBLOB.DDv Mod 10000, "0000") + ".bmb"
        Return DBZipper.ReadFromZip(wBmbPath, Format(ThisBLOB.pagf, "0000000000") + "." + Format(ThisBLOB.f, "000000") + ".obj")
    End Function
    Public Function GetThisBLOB(ByVal FileName As String) As IO.Stream
        ' Opens the file for the caller, who owns the stream and must dispose it; a missing file
        ' raises FileNotFoundException.
        Return New FileStream(FileName, FileMode.Open)
    End Function

    ''' <summary>
    ''' Builds (dimension handle, 1-based coordinate) pairs for one cell. It first covers the cell's
    ''' combined (CNJ) dimensions and then the variable's own dimensions.
    ''' </summary>
    Private Function GetBLOBentities(ByVal oStm As oStmType, _
                                     ByVal oDDv As DDvType, _
                                     ByVal pos As Long, _
                                     ByVal SparCur As Integer, _
                                     ByVal LP As LayPropsType _
                                    ) As List(Of TypedPair(Of Integer, Integer))
        Dim L0 As New List(Of TypedPair(Of Integer, Integer))
        Dim dmh As Integer, dmd As Integer
        Dim wf As Int16
        Dim T0 As Int16, T1 As Decimal
        Dim S0 As Decimal, S1 As Decimal
        '
        T0 = oDDv.CNJ
        ' Without a combined dimension set, the first dimension's handle is paired directly with
        ' SparCur.
        If T0 = 0 Then '06/03/2017
            dmh = oDDv.Dims.dmh(1)
            dmd = SparCur
            Dim Couple As New TypedPair(Of Integer, Integer)(dmh, dmd)
            L0.Add(Couple)
        Else
            Dim nrd As Short = oStm.oDtb.DDj(T0).Dims.nrd
            ' Reads the packed combined key for SparCur from the jagged array chunks; SparCur
            ' 403205 falls in chunk 2 at offset 1.
            If oStm.oDtb.DDj(T0).EngineBit = EngineBit._128 Then
                S0 = LP.jarr128(SparCur \ K_JARR)(SparCur Mod K_JARR) '06/02/2014
            Else
                S0 = LP.jarr064(SparCur \ K_JARR)(SparCur Mod K_JARR) '06/02/2014
            End If
            ' Splits the key into mixed-radix digits, going from the last dimension to the first
            ' and using the dmk multipliers. Example: key 523 with dmk(2)=100 and dmk(1)=1 gives
            ' 523\100+1=6 for dimension 2, then the remainder 23 \ 1 + 1 = 24 for dimension 1.
            S1 = 0 : For wf = nrd To 1 Step -1
                dmh = oStm.oDtb.DDj(T0).Dims.dmh(wf)
                If S1 = 0 Then
                    T1 = Math.Truncate(S0 / oStm.oDtb.DDj(T0).Dims.dmk(wf)) + 1
                    S1 = oStm.oDtb.DDj(T0).Dims.dmk(wf)
                Else
                    T1 = Math.Truncate(S0 / S1)
                    T1 = S0 - (T1 * S1)
                    S1 = oStm.oDtb.DDj(T0).Dims.dmk(wf)
                    T1 = Math.Truncate(T1 / S1) + 1
                End If
                T1 = Math.Truncate(T1)
                dmd = T1
                Dim wCouple As New TypedPair(Of Integer, Integer)(dmh, dmd)
                L0.Add(wCouple)
            Next
        End If
        '
        If oDDv.EngineBit = EngineBit._128 Then
            S0 = oDDv.GetTPbyValue128(pos).Second
        Else
            S0 = oDDv.GetTPbyValue064(pos).Second
        End If
        ' Same decomposition, but it stops at dimension 2 and skips dimensions flagged in isj; a
        ' skipped dimension leaves S1 unchanged. Int rounds down and Truncate rounds toward zero,
        ' which agree for non-negative keys.
        S1 = 0 : For wf = oDDv.Dims.nrd To 2 Step -1
            If oDDv.Dims.isj(wf) Then Continue For '15/07/2016 - 08/03/2018
            dmh = oDDv.Dims.dmh(wf)
            If S1 = 0 Then
                T1 = Int(S0 / oDDv.Dims.dmk(wf)) + 1
                S1 = oDDv.Dims.dmk(wf)
            Else
                T1 = Int(S0 / S1)
                T1 = S0 - (T1 * S1)
                S1 = oDDv.Dims.dmk(wf)
                T1 = Int(T1 / S1) + 1
            End If
            T1 = Math.Truncate(T1)
            dmd = T1
            Dim wCouple As New TypedPair(Of Integer, Integer)(dmh, dmd)
            L0.Add(wCouple)
        Next wf
        Return L0
    End Function

    ''' <summary>
    ''' Adds one BLOB descriptor for the cell to the list held in ValN, or to a new list when ValN
    ''' is null, and returns that list. On any error, ValN is returned as it was.
    ''' </summary>
    Public Function RTrimT3(ByVal oStm As oStmType, _
                            ByVal ValN As Object, _
                            ByVal DDv As DDvType, _
                            ByVal pos As Long, _
                            ByVal pagIdx As Integer, _
                            ByVal f As Int16, _
                            ByVal SparCur As Integer, _
                            ByVal LP As LayPropsType _
                           ) As List(Of BLOBType) '28/05/2019 - Int32
        ' calcolo entità(parametri) del Sym da relazione fra indici master e indici associati
        '
        Try
            If IsNothing(LP) Then LP = oStm.oLay.LayProps '13/12/2013
            Dim ThisBLOB As New BLOBType() '18/11/2020
            ' The last three characters of the name, read as a number, times 10000 plus the
            ' version: a name ending in "012" with version 3 gives 120003.
            ThisBLOB.DDv = Val(Microsoft.VisualBasic.Right(DDv.nam, 3)) * 10000 + DDv.ver
            ThisBLOB.pagf = pagIdx
            ThisBLOB.f = f
            ThisBLOB.BLOBEntities = GetBLOBentities(oStm, DDv, pos, SparCur, LP)
            '
            Dim ThisList As List(Of BLOBType)
            If IsNothing(ValN) Then
                ThisList = New List(Of BLOBType)
            Else
                ThisList = DirectCast(ValN, List(Of BLOBType))
            End If
            '
            ThisList.Add(ThisBLOB)
            Return ThisList
        Catch ex As Exception
            RTrimT3 = ValN
            Err().Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Windows or system folder in uppercase. The buffer starts as 255 spaces so the
    ''' wrapper's length limit is 255; anything from the first null character on is cut off.
    ''' </summary>
    Public Function GetWinDir(ByRef wSystem As Boolean) As String
        '
        On Error Resume Next
        '
        Dim wDirTEMP As String
        Dim wLen As Int16
        '
        wDirTEMP = New String(Chr(32), 255)
        wLen = 255
        If wSystem Then
            GetSystemDirectory(wDirTEMP, wLen)
        Else
            GetWindowsDirectory(wDirTEMP, wLen)
        End If
        wDirTEMP = UCase(Trim(wDirTEMP))
        If InStr(wDirTEMP, Chr(0)) > 0 Then
            wDirTEMP = Left(wDirTEMP, InStr(wDirTEMP, Chr(0)) - 1)
        End If
        Return UCase(Trim(wDirTEMP))
    End Function

    ''' <summary>
    ''' Case-sensitive replace of every occurrence, built left to right in wTmp so replaced text is
    ''' never searched again.
    ''' </summary>
    Public Function ReplaceCase(ByVal wText As String, _
                                  ByVal wAnte As String, _
                                  ByRef wPost As String _
                                  ) As String '15/10/2014
        '
        Dim wStr As String, wTmp As String, wix As Integer
        Dim wl As Short
        '
        wl = Len(wAnte)
        wTmp = String.Empty
        wix = InStr(wText, wAnte)
        Do While wix > 0
            wStr = Left(wText, wix - 1)
            wText = Mid(wText, wix + wl)
            wTmp = "" & wTmp & wStr & wPost
            wix = InStr(wText, wAnte)
        Loop
        wTmp = wTmp + wText
        Return wTmp
    End Function

    ''' <summary>
    ''' Case-insensitive replace of every occurrence: it searches lowercased copies but copies the
    ''' original-case text around each match. Example: "Sum SUM sum" with "sum" and "x" gives "x x
    ''' x". Any exception returns the input unchanged.
    ''' </summary>
    Public Function ReplaceNoCase(ByVal wText As String, _
                              ByVal wAnte As String, _
                              ByVal wPost As String, _
                              Optional ByVal AddCommas As Boolean = False _
                              ) As String '15/10/2014
        '
        Dim wStr As String, wTmp As String, wix As Integer
        Dim wl As Short
        '
        Try
            ' InStr returns 0 when nothing is found, and 0 equals Nothing here, so the text is
            ' returned at once.
            If InStr(wText.ToLower, wAnte.ToLower) = Nothing Then
                Return wText
            End If
            wl = Len(wAnte)
            wAnte = LCase(wAnte) '24/10/2012
            If wl = Nothing Then
                Return wText
            End If
            ' With AddCommas, the replacement is wrapped in double quotes.
            If AddCommas Then wPost = """" & wPost & """" '29/11/2012
            wTmp = String.Empty
            wix = InStr(LCase(wText), wAnte)
            Do While wix > Nothing
                wStr = Left(wText, wix - 1)
                wText = Mid(wText, wix + wl)
                wTmp = "" & wTmp & wStr & wPost
                wix = InStr(LCase(wText), wAnte)
            Loop
            wTmp = wTmp + wText
            Return wTmp
        Catch ex As Exception
            Return wText
        End Try
    End Function

    ''' <summary>
    ''' Sorts xarray ascending by Vax, then writes the original indices into ndx from index 1.
    ''' Example: values 5, 2, 9 with indices 1, 2, 3 give ndx 2, 1, 3, or 3, 1, 2 when Descending.
    ''' ndx must reach index numEls, and xarray needs at least numEls items.
    ''' </summary>
    Public Sub NdxSortDoDbl(ByRef xarray() As NdxSortDblClass, _
                            ByRef ndx() As Int32, _
                            ByRef numEls As Int32, _
                            ByRef Descending As Boolean)
        '
        Dim jx As Integer
        '
        Array.Sort(xarray)
        If Descending Then
            For jx = 1 To numEls '1-12
                ndx(numEls - jx + 1) = xarray(jx - 1).ndx
            Next
        Else
            For jx = 1 To numEls '1 o più
                ndx(jx) = xarray(jx - 1).ndx
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same as NdxSortDoDbl for string keys.
    ''' </summary>
    Public Sub NdxSortDoStr(ByRef xarray() As NdxSortStrClass, _
                            ByRef ndx() As Int32, _
                            ByRef numEls As Int32, _
                            ByRef Descending As Boolean)
        '
        Dim jx As Integer
        '
        Array.Sort(xarray)
        If Descending Then
            For jx = 1 To numEls '1-12
                ndx(numEls - jx + 1) = xarray(jx - 1).ndx
            Next
        Else
            For jx = 1 To numEls '1 o più
                ndx(jx) = xarray(jx - 1).ndx
            Next
        End If
    End Sub

    ''' <summary>
    ''' Pairs a sort key with its original index; comparison uses only the key.
    ''' </summary>
    Public NotInheritable Class NdxSortDblClass
        Implements IComparable(Of NdxSortDblClass)
        Public Vax As Double
        Public ndx As Int32
        Public Sub New(ByVal _Vax As Double, ByVal _ndx As Int32)
            Vax = _Vax : ndx = _ndx
        End Sub
        Public Function CompareTo(ByVal obj As NdxSortDblClass) As Int32 Implements IComparable(Of NdxSortDblClass).CompareTo
            Return Vax.CompareTo(obj.Vax)
        End Function
    End Class
    ''' <summary>
    ''' The constructor accepts any object and converts it to String through late binding.
    ''' </summary>
    Public NotInheritable Class NdxSortStrClass 'Try2Case
        Implements IComparable(Of NdxSortStrClass)
        Public Vax As String
        Public ndx As Int32
        Public Sub New(ByVal _Vax As Object, ByVal _ndx As Int32) '19/06/2017: Try2Case
            Vax = _Vax : ndx = _ndx
        End Sub
        Public Function CompareTo(ByVal obj As NdxSortStrClass) As Int32 Implements IComparable(Of NdxSortStrClass).CompareTo
            ' String.CompareTo uses the current culture, so string order follows the locale.
            Return Vax.CompareTo(obj.Vax) '19/06/2017
        End Function
    End Class

    ''' <summary>
    ''' Parses a typed date into an OLE Automation day number, or into a yyyyMMdd-style number
    ''' chosen by tipo. Any other tipo returns 0. A WinData value outside the three known orders
    ''' leaves the parse string empty, and the DateValue exception reaches the caller.
    ''' </summary>
    Public Function LeggiData(ByRef datain As String, ByRef dataformat As String, ByRef ReturnDayNr As Int16, ByRef tipo As Int16) As Int32 '10/10/2007
        Dim wdata As String, wdatalong As String, wi As Int16
        Dim wdd As String, wmm As String, wyyyy As String
        Dim wy As Integer, wj As Integer
        '
        datain = Trim(datain)
        For wi = 1 To Len(datain)
            ' Spaces become "0" and digits are kept; every other character, separators included,
            ' is dropped.
            If Asc(Mid(datain, wi, 1)) = 32 Then 'spazio
                wdata = wdata + "0"
            ElseIf Asc(Mid(datain, wi, 1)) > 47 And Asc(Mid(datain, wi, 1)) < 58 Then
                wdata = wdata + Mid(datain, wi, 1)
            End If
        Next
        ' An odd digit count gets a leading zero, so "1032014" becomes "01032014".
        If Len(wdata) = 3 Or Len(wdata) = 5 Or Len(wdata) = 7 Then wdata = "0" + wdata '27/02/2014
        '
        wdd = Mid(wdata, 1, 2)
        wmm = Mid(wdata, 3, 2)
        wyyyy = Mid(wdata, 5, 4)
        '
        Select Case WinData
            Case "DMY" : wdatalong = wdd + "-" + wmm + "-" + wyyyy
            Case "MDY" : wdatalong = wmm + "-" + wdd + "-" + wyyyy
            Case "YMD" : wdatalong = wyyyy + "-" + wmm + "-" + wdd
        End Select

        'since julian day = day no longer starts from 01/01/-4712 but from 31/12/1899: 
        '  so ,the addition of a daynumber ,derived from a date picker value , to a board user date
        '  must be decreased by 12 to get the millenial daynumber as the user expects it (01/01/2000)
        wy = DateValue(wdatalong).ToOADate
        If Mid(dataformat, 1, 1) = "1" Then wy = wy - 12
        '
        If (ReturnDayNr <> 0) Then
            Return wy
        Else
            '
            wdatalong = Str(CDbl(Format(Date.FromOADate(wy), "yyyyMMdd")))
            wj = CInt(wdatalong)
            '
            Select Case tipo
                Case 1
                    Return wj \ 100
                Case 6
                    Return wj \ 10000
                Case 7 ' --- numero: completo data senza separatori
                    Return wj
                Case Else
            End Select
        End If
        '
    End Function

    ''' <summary> Spazio libero sul disco corrente  </summary>
    ''' <param name="wDsk">pathName completo da cui estrarre la root del drive</param>
    Public Function DiskSpaceFreeMb(ByVal wDsk As String) As Single '08/01/2007 - 29/02/2012: Single anzichè Currency
        ' Takes the drive root from the first three characters, such as "C:\", and returns free
        ' space in decimal megabytes. On any failure it returns 1000000, so callers treat the disk
        ' as having plenty of room.
        Dim wix As Integer, wiy As Integer, wiz As Integer, wil As Integer
        '
        On Error GoTo ErrorManager
        '
        wDsk = Left(wDsk, 3)
        If GetDiskFreeSpace(wDsk, wiy, wiz, wix, wil) = 0 Then GoTo ErrorManager
        ' free clusters / 1e6 × sectors per cluster × bytes per sector: 2000000 clusters, 8
        ' sectors and 512 bytes give 8192.
        DiskSpaceFreeMb = wix / 1000000 * wiy * wiz
        Exit Function

ErrorManager:
        Err().Clear()
        DiskSpaceFreeMb = 1000000

    End Function

    ''' <summary> Determina se un url è http:// o https:// </summary>
    ''' <param name="url">link url da valutare</param>
    Public Function IsHTTPaddress(ByVal url As String) As Boolean
        Dim Answer As Boolean
        Try
            If Left(url, 4).ToUpper = "HTTP" And InStr(url, "://") > 0 Then Answer = True
        Catch ex As Exception
            Answer = False
        End Try
        Return Answer
    End Function

End Module
