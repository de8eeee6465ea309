Option Strict Off
Imports BoardSharedStructures
Imports BoardUtilities
Imports BoardAdapters
Imports System.Windows.Forms

Partial Module ImportBudget2013

    ''' <summary>
    ''' Reports import check ERR-20-l through BCverr with this method's tag and code line, returning
    ''' its result.
    ''' </summary>
    Friend Function BCverr20L_ValidityCheck(ByVal ErrMsg As String, ByVal WithSharedUtilities As Boolean, ByVal CodeLine As Integer) As Boolean
        Const _methodTag As String = "BCverr20L_ValidityCheck"

        Return BCverr("ERR-20-l", _methodTag, ErrMsg, WithSharedUtilities, CodeLine)

    End Function

    ''' <summary>
    ''' Result of an import check: True when the check found nothing (ErrMsg empty). A failed check
    ''' is written as one line (time, code, method and code line, message) to the import log under
    ''' Dataset\Log, through the shared background logger when WithSharedUtilities is set, directly
    ''' otherwise.
    ''' </summary>
    Friend Function BCverr(ByVal ErrCode As String, ByVal MethodTag As String, ByVal ErrMsg As String, ByVal WithSharedUtilities As Boolean, ByVal CodeLine As Integer) As Boolean
        If String.IsNullOrEmpty(ErrMsg) Then Return True

        Dim LogFile As String = BEng_DB.pathBASE & "\Dataset\Log\ImportBudget2013.log"
        Dim LogLine As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & ErrCode & vbTab & MethodTag & ":" & CodeLine & vbTab & ErrMsg
        Try
            If WithSharedUtilities Then
                BoardAsyncLogger.Log(LogFile, LogLine, False)
            Else
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(LogFile))
                System.IO.File.AppendAllText(LogFile, LogLine & vbCrLf)
            End If
        Catch ex As Exception
            Trace.WriteLine(LogLine)
        End Try
        Return False
    End Function

End Module
