' Writes two kinds of per-database logs under pathBASE\Dataset\Log, samples RAM figures into the
' session, and lists 32-bit ODBC data sources. MemoryStatusLog produces a fixed-width memory and
' timing trace and keeps module-level baseline and last-seen readings, so phase 0 must run first
' to set them. Later phases report deltas from the previous call or totals since phase 0.
' DtbLogSet appends one tab-delimited row per operation to a monthly file. ODBClist reads the data
' source names from odbc.ini through IniFile, and both logs are written through BoardAsyncLogger.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports KeyFileController
Imports BoardUtilities
#End Region

Module BEng_Utils
#Region "Log-Activities"
  ''' <summary>
  ''' Baseline readings are set only by phase 0 and read only by phase 9, so phase 9 totals cover
  ''' everything since the last phase 0.
  ''' </summary>
  Dim BaseApplicationMemory As Double
  Dim BaseWindowsMemory As Double
  Dim BaseVirtualMemory As Double
  Dim BaseActivityCRONO As Integer
  ''' <summary>
  ''' Last-seen readings are overwritten after every phase 1 or negative-phase row, so each such row
  ''' shows only the change since the previous row.
  ''' </summary>
  Dim LastApplicationMemory As Double
  Dim LastWindowsMemory As Double
  Dim LastVirtualMemory As Double
  Dim LastActivityCRONO As Integer

  ''' <summary>
  ''' Phase selects the action: 0 starts the trace, 1 logs a delta row, a negative value logs a
  ''' delta row for the data entry at index -Phase, 9 logs totals, and 3 and 4 time a layout without
  ''' writing to the log; any other value only samples memory.
  ''' </summary>
  Public Sub MemoryStatusLog(ByVal oStm As oStmType, ByVal Activity As String, ByVal Phase As Int16)
    Dim Riga As String
    Dim DiffApplicationMemory As Double
    Dim DiffWindowsMemory As Double
    Dim DiffVirtualMemory As Double
    Dim FileLenght As Double
    Dim DiffCRONO As Single
    ' The separator is 142 characters wide, matching a 30-character label column plus eight
    ' 14-character value columns (30 + 8 × 14 = 142).
    Dim sLineParam As String = New String("-").PadRight(142, "-")
    Dim LogPath As String = ""
    Dim CurrentApplicationMemory As Double
    Dim CurrentWindowsMemory As Double
    Dim CurrentVirtualMemory As Double
    LogPath = pathBASE + "\Dataset\Log\" & "HBMP_" & Trim(oStm.oDtb.DbNam) & "_InMemory.log"

    ' Dividing by 1073741824 (1024^3) gives gigabytes, e.g. a 2147483648-byte working set becomes
    ' 2.0.
    CurrentApplicationMemory = Process.GetCurrentProcess.WorkingSet64 / 1073741824
    CurrentWindowsMemory = (New Devices.ComputerInfo).AvailablePhysicalMemory / 1073741824
    CurrentVirtualMemory = (New Devices.ComputerInfo).TotalVirtualMemory / 1073741824
    Try
      Select Case Phase
        Case 0
          BaseApplicationMemory = CurrentApplicationMemory
          BaseWindowsMemory = CurrentWindowsMemory
          BaseVirtualMemory = CurrentVirtualMemory
          BaseActivityCRONO = GetTickCount
          LastApplicationMemory = CurrentApplicationMemory
          LastWindowsMemory = CurrentWindowsMemory
          LastVirtualMemory = CurrentVirtualMemory
          LastActivityCRONO = GetTickCount
          ' KillLogFile runs on the path before any header row is written, so the header block
          ' opens the trace.
          BoardAsyncLogger.KillLogFile(LogPath, False)
          ' The first header row names the columns and the second gives their units; the last four
          ' columns are filled only by negative phases.
          Riga = Left(oStm.oDtb.DbNam, 30).PadRight(30, "-") & New String("Process").PadLeft(14, "-") & New String("Available").PadLeft(14, "-") & New String("Virtual").PadLeft(14, "-") & New String("ElapsedTime").PadLeft(14, "-")
          Riga = Riga & New String("Files").PadLeft(14, "-") & New String("RAM/DSK").PadLeft(14, "-") & New String("sec/Gb").PadLeft(14, "-") & New String("sec/Gb").PadLeft(14, "-")
          BoardAsyncLogger.Log(LogPath, Riga, False)
          Riga = Left("[Gb]", 30).PadRight(30, " ") & New String("RAM").PadLeft(14, " ") & New String("RAM").PadLeft(14, " ") & New String("MEM").PadLeft(14, " ") & New String("[sec]").PadLeft(14, " ")
          Riga = Riga & New String("DSK").PadLeft(14, " ") & New String("Ratio").PadLeft(14, " ") & New String("RAM").PadLeft(14, " ") & New String("DSK").PadLeft(14, " ")
          BoardAsyncLogger.Log(LogPath, Riga, False)
          BoardAsyncLogger.Log(LogPath, "", False)
          ' The starting row shows absolute readings rather than deltas; Left(..., 30) cuts long
          ' labels so the columns stay aligned.
          Riga = Left("Starting Values " & "{" & Format(Today, "Short Date") & "}", 30).PadRight(30) & LastApplicationMemory.ToString("0.0").PadLeft(14) & LastWindowsMemory.ToString("0.0").PadLeft(14) & LastVirtualMemory.ToString("0.0").PadLeft(14)
          Riga = Riga & Format(TimeOfDay, "{HH:mm}").PadLeft(14)
          If Not BoardSharedStructures.ServerSettings.Default.MultiCore Then
            Riga = Riga
          End If
          BoardAsyncLogger.Log(LogPath, Riga, False)
          BoardAsyncLogger.Log(LogPath, "", False)
          BoardAsyncLogger.Log(LogPath, sLineParam, False)
          BoardAsyncLogger.Log(LogPath, "", False)
        Case 1
          ' Example: a working set that grows from 1.5 to 2.0 Gb logs 0.5, and 4500 ms between
          ' ticks logs 4.5 seconds.
          DiffApplicationMemory = CurrentApplicationMemory - LastApplicationMemory
          DiffWindowsMemory = CurrentWindowsMemory - LastWindowsMemory
          DiffVirtualMemory = CurrentVirtualMemory - LastVirtualMemory
          DiffCRONO = (GetTickCount - LastActivityCRONO) / 1000
          LastApplicationMemory = CurrentApplicationMemory
          LastWindowsMemory = CurrentWindowsMemory
          LastVirtualMemory = CurrentVirtualMemory
          LastActivityCRONO = GetTickCount
          Riga = Left(Activity, 30).PadRight(30) & DiffApplicationMemory.ToString("0.0").PadLeft(14) & DiffWindowsMemory.ToString("0.0").PadLeft(14) & DiffVirtualMemory.ToString("0.0").PadLeft(14) & DiffCRONO.ToString("0.0").PadLeft(14)
          BoardAsyncLogger.Log(LogPath, Riga, False)
        ' Phase -3 reads entry 3: with MultiCoreOnLoadingCubes the sizes of all .bm5 files listed
        ' in HDDv(3) are summed, otherwise only DDv(3)'s file is measured; the sum is converted to
        ' Gb after the loop.
        Case Is < 0
          If BoardSharedStructures.ServerSettings.Default.MultiCoreOnLoadingCubes Then
            For Each objDDV As DDvType In oStm.oDtb.HDDv(-Phase)
              FileLenght += Z_Users.FileLenght(oStm.oDtb.pathDbNam & objDDV.tbl & ".bm5")
            Next objDDV
            FileLenght /= 1073741824
          Else
            FileLenght = Z_Users.FileLenght(oStm.oDtb.pathDbNam & oStm.oDtb.DDv(-Phase).tbl & ".bm5") / 1073741824
          End If
          DiffApplicationMemory = CurrentApplicationMemory - LastApplicationMemory
          DiffWindowsMemory = CurrentWindowsMemory - LastWindowsMemory
          DiffVirtualMemory = CurrentVirtualMemory - LastVirtualMemory
          DiffCRONO = (GetTickCount - LastActivityCRONO) / 1000
          LastApplicationMemory = CurrentApplicationMemory
          LastWindowsMemory = CurrentWindowsMemory
          LastVirtualMemory = CurrentVirtualMemory
          LastActivityCRONO = GetTickCount
          Riga = Left(Activity, 30).PadRight(30) & DiffApplicationMemory.ToString("0.0").PadLeft(14) & DiffWindowsMemory.ToString("0.0").PadLeft(14) & DiffVirtualMemory.ToString("0.0").PadLeft(14) & DiffCRONO.ToString("0.0").PadLeft(14)
          ' The ratio columns are added only when a file size was found, so nothing is divided by
          ' a zero size. Example: 0.6 Gb growth over 6 seconds for a 2.0 Gb file gives a ratio of
          ' 0.3 and 3.0 sec/Gb.
          If FileLenght > 0 Then
            Riga = Riga & FileLenght.ToString("0.0").PadLeft(14) & (DiffApplicationMemory / FileLenght).ToString("0.0").PadLeft(14) & (DiffCRONO / DiffApplicationMemory).ToString("0.0").PadLeft(14) & (DiffCRONO / FileLenght).ToString("0.0").PadLeft(14)
          End If
          BoardAsyncLogger.Log(LogPath, Riga, False)
        ' Only the application column is a delta from the baseline; the available and virtual
        ' columns show current absolute values, and time is measured from phase 0. The Last*
        ' memory readings are left unchanged.
        Case 9
          DiffApplicationMemory = CurrentApplicationMemory - BaseApplicationMemory
          DiffWindowsMemory = CurrentWindowsMemory
          DiffVirtualMemory = CurrentVirtualMemory
          DiffCRONO = (GetTickCount - BaseActivityCRONO) / 1000
          BoardAsyncLogger.Log(LogPath, "", False)
          BoardAsyncLogger.Log(LogPath, sLineParam, False)
          Riga = Left(Activity, 30).PadRight(30) & DiffApplicationMemory.ToString("0.0").PadLeft(14) & DiffWindowsMemory.ToString("0.0").PadLeft(14) & DiffVirtualMemory.ToString("0.0").PadLeft(14) & DiffCRONO.ToString("0.0").PadLeft(14)
          BoardAsyncLogger.Log(LogPath, Riga, False)
          BoardAsyncLogger.Log(LogPath, sLineParam, False)
          LastActivityCRONO = GetTickCount
        ' Phases 3 and 4 time a layout on its own LayProps.BaseCRONO, separate from the trace
        ' timers.
        Case 3
          oStm.oLay.LayProps.BaseCRONO = GetTickCount
        Case 4
          If DB10params.ShowElapsedTime Then
            ' Example: 1234 ms since phase 3 appends " {1.234}" to the layout title.
            oStm.oLay.LayTitle = oStm.oLay.LayTitle & " {" & ((GetTickCount - oStm.oLay.LayProps.BaseCRONO) / 1000).ToString("0.000") & "}"
          End If
          LastActivityCRONO = GetTickCount
      End Select
    Catch ex As Exception
      ' A failure writes a single ERROR row, built from Err.Description, to the same log.
      Riga = "ERROR: " & Err.Description
      BoardAsyncLogger.Log(LogPath, Riga, False)
    End Try
  End Sub

  ''' <summary>
  ''' Works only when HBMPlogEvents is on and fills both session fields in megabytes, using 0 when a
  ''' read fails.
  ''' </summary>
  Public Sub MemoryStatusGet(ByVal oStm As oStmType)
    If DB10params.HBMPlogEvents Then
      Dim ReadingMemoryStatusWithLongCrono As Integer
      ' Static, so the flag persists across calls for the life of the process: once a single read
      ' takes more than 50 ms, every later call just sets both fields to 0 without reading memory.
      Static ReadingMemoryStatusWithLongCronoBool As Boolean = False
      If ReadingMemoryStatusWithLongCronoBool Then
        oStm.SessionDTB.RAMfree = 0
        oStm.SessionDTB.RAMprocess = 0
        Exit Sub
      End If
      ReadingMemoryStatusWithLongCrono = GetTickCount
      Try
        oStm.SessionDTB.RAMfree = CInt((New Devices.ComputerInfo).AvailablePhysicalMemory / 1.0485760E+06)  'Divide by 1024^2
        oStm.SessionDTB.RAMprocess = CInt(Process.GetCurrentProcess.WorkingSet64 / 1.0485760E+06) 'Divide by 1024^2
      Catch ex As Exception
        oStm.SessionDTB.RAMfree = 0
        oStm.SessionDTB.RAMprocess = 0
      Finally
        ' This check sits in Finally, so a slow read trips the flag even when it also throws.
        If GetTickCount - ReadingMemoryStatusWithLongCrono > 50 Then ReadingMemoryStatusWithLongCronoBool = True
      End Try
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Does nothing unless HBMPlogEvents is on and the database name is not blank. It builds one
  ''' tab-delimited row of fifteen fields and appends it to the database's monthly log. Any
  ''' exception is swallowed, so logging cannot interrupt the caller.
  ''' </summary>
  Public Sub DtbLogSet(ByVal oStm As oStmType, ByVal Code As String, ByVal OperationTitle As String, ByVal IsError As Boolean, Optional Target As String = "", Optional File As String = "", Optional ByVal Elapsed As Double = 0.0, Optional ByVal RecordNr As Integer = 0, Optional ByVal Validated As Integer = 0, Optional ByVal Rejected As Integer = 0, Optional MemStatus As String = "", Optional ByVal FLWmode As String = "")
    Dim LogFileName As String
    Dim DtbLocale As String
    Dim DtbLocaleNote As String
    Dim StrTodayDate As String
    Dim StrTimeOfDay As String
    Dim StrElapsed As String
    Dim sRec As New System.Text.StringBuilder
    Dim sHea As New System.Text.StringBuilder
    If DB10params.HBMPlogEvents Then
      If Trim(oStm.oDtb.DbNam) <> String.Empty Then
        Try
          Dim ErrorComment As String
          If IsError Then
            ErrorComment = "ERR "
          Else
            ErrorComment = "    "
          End If
          DtbLocale = Format(Today, "General Date")
          If oStm.oDtb.BeXmlHDR.DtbLocale <> WinLocale Or oStm.oDtb.BeXmlHDR.State >= 30000 Then
            DtbLocaleNote = "    " & "[DBaseLCID=" & oStm.oDtb.BeXmlHDR.DtbLocale & " ServerLCID=" & WinLocale & "]"
            If oStm.oDtb.BeXmlHDR.State >= 30000 Then
              DtbLocaleNote += "    [State=" & oStm.oDtb.BeXmlHDR.State & " {" & Trim(oStm.oDtb.BeXmlHDR.StateDesc) & "}]"
            End If
            DtbLocale += DtbLocaleNote
          End If

          StrTodayDate = Format(Today, "yyyyMMdd")
          StrTimeOfDay = Format(TimeOfDay, "HH:mm")
          ' An Elapsed of 0 means no duration was supplied, so the time since oStm.TimerBegin is
          ' logged instead.
          If Elapsed = 0.0 Then
            StrElapsed = TimeToStringFromBegin(oStm.TimerBegin)
          Else
            StrElapsed = TimeToString(Elapsed)
          End If
          ' The test uses the sum, so all three counts are written as -7 whenever they add up to
          ' zero, e.g. 5, -5 and 0 as well as 0, 0 and 0.
          If RecordNr + Validated + Rejected = 0 Then RecordNr = -7 : Validated = -7 : Rejected = -7
          ' Entity, cube and relation change codes also notify NetTransport; every other code is
          ' only logged.
          Select Case Code
            Case "ED" : NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.Entities)
            Case "CD" : NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.Cubes)
            Case "RR", "RD" : NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.Relation)
            Case Else 'do nothing
          End Select
          ' The field order here must match the header row built below, or the columns of the log
          ' will not line up with their titles.
          TabDelimitedStringBuilder(sRec, Code)
          TabDelimitedStringBuilder(sRec, StrTodayDate)
          TabDelimitedStringBuilder(sRec, StrTimeOfDay)
          TabDelimitedStringBuilder(sRec, oStm.oUsr.UserName)
          TabDelimitedStringBuilder(sRec, oStm.oDtb.DbNam)
          TabDelimitedStringBuilder(sRec, OperationTitle)
          TabDelimitedStringBuilder(sRec, FLWmode)
          TabDelimitedStringBuilder(sRec, Target)
          TabDelimitedStringBuilder(sRec, StrElapsed)
          TabDelimitedStringBuilder(sRec, File)
          TabDelimitedStringBuilder(sRec, RecordNr.ToString)
          TabDelimitedStringBuilder(sRec, Validated.ToString)
          TabDelimitedStringBuilder(sRec, Rejected.ToString)
          TabDelimitedStringBuilder(sRec, MemStatus)
          TabDelimitedStringBuilder(sRec, ErrorComment)

          ' The yyyyMM part of the name starts a new file each calendar month.
          LogFileName = pathBASE + "\Dataset\Log\" & "HBMP_" & Trim(oStm.oDtb.DbNam) & "_" & Format(Now, "yyyyMM") & ".log"
          If BoardAsyncLogger.LogFileExists(LogFileName, False) Then
            If Format(Today, "yyyyMMdd") <> Format(FileSystem.FileDateTime(LogFileName), "yyyyMMdd") Then
              'New day with existing log file
            End If
            If FileLenght(LogFileName) < 5 Then
              'Corrupt Log file 
            End If
          Else
            'file NOT exists

            TabDelimitedStringBuilder(sHea, "Action Code")
            TabDelimitedStringBuilder(sHea, "Date")
            TabDelimitedStringBuilder(sHea, "Time")
            TabDelimitedStringBuilder(sHea, "UserName")
            TabDelimitedStringBuilder(sHea, "DbName")
            TabDelimitedStringBuilder(sHea, "Operation-Title")
            TabDelimitedStringBuilder(sHea, "D.Flow Mode")
            TabDelimitedStringBuilder(sHea, "Target")
            TabDelimitedStringBuilder(sHea, "Elapsed")
            TabDelimitedStringBuilder(sHea, "File")
            TabDelimitedStringBuilder(sHea, "RecordNr")
            TabDelimitedStringBuilder(sHea, "Validated")
            TabDelimitedStringBuilder(sHea, "Rejected")
            TabDelimitedStringBuilder(sHea, "RAM Status")
            TabDelimitedStringBuilder(sHea, "ErrCode")
            ' The header is written only when the file does not exist yet, and it is flushed
            ' before the record row is queued.
            BoardAsyncLogger.Log(LogFileName, sHea.ToString, False)
            BoardAsyncLogger.FlushLog(LogFileName, False)

          End If

          BoardAsyncLogger.Log(LogFileName, sRec.ToString, False)

        Catch ex As Exception
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' Each name is prefixed with "#". The first name equal to wDefault, ignoring case and
  ''' surrounding spaces, is moved to index 0. Example: sources A, B, C with wDefault "b" give "#B",
  ''' "#A", "#C".
  ''' </summary>
  Public Function ODBClist(Optional ByRef wDefault As String = "") As String()
    'Returns the 32 bit ODBC data sources listed in odbc.ini
    'wDefault, when present, is listed first
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim u As Integer

    ' Any runtime error, as well as an empty section, ends in the single-element result "Empty".
    On Error GoTo NoCompatibleDriver

    Dim sSql() As String = IniFile.IniReadValue("odbc.ini", "ODBC 32 bit Data Sources")
    If sSql.Length = 0 Then GoTo NoCompatibleDriver

    Dim rArr(UBound(sSql)) As String
    ' A j of -1 means no default was found, so the second loop copies every name starting at index
    ' 0.
    j = -1
    k = 0
    For i = 0 To UBound(sSql)
      If Trim(UCase(sSql(i))) = Trim(UCase(wDefault)) Then
        rArr(0) = "#" & sSql(i)
        j = i
        k = 1
        Exit For
      End If
    Next
    u = k
    For i = 0 To UBound(sSql)
      If i <> j Then rArr(u) = "#" & sSql(i) : u += 1
    Next
    Return rArr
NoCompatibleDriver:
    ReDim rArr(0)
    rArr(0) = "Empty"
    Return rArr
  End Function

  ''' <summary>
  ''' Wraps the kernel32 GetPrivateProfileString call for reading INI sections.
  ''' </summary>
  Public NotInheritable Class IniFile

    <Runtime.InteropServices.DllImport("kernel32")>
    Private Shared Function GetPrivateProfileString(ByVal section As String, ByVal key As String, ByVal def As String, ByVal retVal As Byte(), ByVal size As Integer, ByVal filePath As String) As Integer
    End Function

    Public Shared Function IniReadValue(ByVal path As String, ByVal Section As String) As String()
      ' Passing Nothing as the key makes GetPrivateProfileString return every key name in the
      ' section rather than one value.
      Return IniReadValue(path, Section, Nothing)
    End Function
    Public Shared Function IniReadValue(ByVal path As String, ByVal Section As String, ByVal Key As String) As String()
      ' The buffer holds 1000 bytes, so longer key lists come back cut off at that size.
      Dim Buf As Byte() = New [Byte](999) {}
      Dim ByteCount As Integer = GetPrivateProfileString(Section, Key, "", Buf, Buf.GetLength(0), path)
      ' Names come back separated by NUL characters; splitting on NUL with RemoveEmptyEntries
      ' drops the empty pieces left by the terminating NULs.
      Return System.Text.Encoding.ASCII.GetString(Buf, 0, ByteCount - 0).Split(New Char() {ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
    End Function
  End Class

End Module
''' <summary>
''' Holds an Entity and a Status string as public fields, with no behavior of its own.
''' </summary>
Public NotInheritable Class TreeReplicationClass
  Public Entity As String
  Public Status As String
End Class
