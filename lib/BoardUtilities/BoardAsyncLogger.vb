Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace Global.BoardUtilities

    ''' <summary>
    ''' Appends lines to log files from a background queue, so that callers never wait on the disk.
    ''' Each Log call is one line. Reads and deletes first wait for the lines already queued.
    ''' With dailyFile True the file name takes the date: "X.log" becomes "X_yyyyMMdd.log".
    ''' </summary>
    Public NotInheritable Class BoardAsyncLogger

        Private NotInheritable Class Entry
            Public FileName As String
            Public Text As String
            Public Done As ManualResetEventSlim
        End Class

        Private Shared ReadOnly Queue As New BlockingCollection(Of Entry)()
        Private Shared ReadOnly DiskLock As New Object
        Private Shared ReadOnly Worker As Thread = StartWorker()

        Private Sub New()
        End Sub

        Private Shared Function StartWorker() As Thread
            Dim th As New Thread(AddressOf Run)
            th.IsBackground = True
            th.Name = "BoardAsyncLogger"
            th.Start()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) FlushAll()
            Return th
        End Function

        Private Shared Sub Run()
            Dim batch As New List(Of Entry)
            For Each first As Entry In Queue.GetConsumingEnumerable()
                batch.Clear()
                batch.Add(first)
                Dim more As Entry = Nothing
                While batch.Count < 1000 AndAlso Queue.TryTake(more)
                    batch.Add(more)
                End While
                Write(batch)
            Next
        End Sub

        Private Shared Sub Write(ByVal batch As List(Of Entry))
            SyncLock DiskLock
                Dim i As Integer = 0
                While i < batch.Count
                    Dim e As Entry = batch(i)
                    If e.Done IsNot Nothing Then
                        e.Done.Set() : i += 1 : Continue While
                    End If
                    ' Consecutive lines for the same file are written with one open.
                    Dim j As Integer = i
                    Try
                        FileUtil.EnsureFolder(e.FileName)
                        Using sw As New StreamWriter(e.FileName, True, New UTF8Encoding(False))
                            While j < batch.Count AndAlso batch(j).Done Is Nothing AndAlso String.Equals(batch(j).FileName, e.FileName, StringComparison.OrdinalIgnoreCase)
                                sw.WriteLine(batch(j).Text)
                                j += 1
                            End While
                        End Using
                    Catch ex As Exception
                        ' A log that cannot be written is dropped; logging never stops the engine.
                        Trace.WriteLine("BoardAsyncLogger: " & e.FileName & ": " & ex.Message)
                        If j = i Then j = i + 1
                    End Try
                    i = j
                End While
            End SyncLock
        End Sub

        ''' <summary>The file that a log name is written to.</summary>
        Public Shared Function DetermineFileName(ByVal fileName As String, Optional ByVal dailyFile As Boolean = False) As String
            If Not dailyFile Then Return fileName
            Dim ext As String = Path.GetExtension(fileName)
            Return fileName.Substring(0, fileName.Length - ext.Length) & "_" & Date.Now.ToString("yyyyMMdd") & ext
        End Function

        ''' <summary>Queues one line.</summary>
        Public Shared Sub Log(ByVal fileName As String, ByVal text As String, Optional ByVal dailyFile As Boolean = False)
            If String.IsNullOrEmpty(fileName) Then Exit Sub
            Queue.Add(New Entry With {.FileName = DetermineFileName(fileName, dailyFile), .Text = If(text, String.Empty)})
        End Sub

        ''' <summary>Queues one line made of the fields separated by tabs.</summary>
        Public Shared Sub Log(ByVal fileName As String, ByVal ParamArray fields As String())
            Log(fileName, If(fields Is Nothing, String.Empty, String.Join(vbTab, fields)), False)
        End Sub

        ''' <summary>Waits until every line queued so far is on disk.</summary>
        Public Shared Sub FlushLog(ByVal fileName As String, Optional ByVal dailyFile As Boolean = False)
            FlushAll()
        End Sub

        Private Shared Sub FlushAll()
            If Thread.CurrentThread Is Worker Then Exit Sub
            Using done As New ManualResetEventSlim(False)
                Queue.Add(New Entry With {.Done = done})
                done.Wait(TimeSpan.FromSeconds(60))
            End Using
        End Sub

        Public Shared Function LogFileExists(ByVal fileName As String, Optional ByVal dailyFile As Boolean = False) As Boolean
            FlushAll()
            Return File.Exists(DetermineFileName(fileName, dailyFile))
        End Function

        ''' <summary>Deletes the log file once the lines already queued for it are written.</summary>
        Public Shared Sub KillLogFile(ByVal fileName As String, Optional ByVal dailyFile As Boolean = False)
            FlushAll()
            Dim target As String = DetermineFileName(fileName, dailyFile)
            SyncLock DiskLock
                If File.Exists(target) Then File.Delete(target)
            End SyncLock
        End Sub

        ''' <summary>The whole log text, or an empty string when there is no such log.</summary>
        Public Shared Function GetLogText(ByVal fileName As String, Optional ByVal dailyFile As Boolean = False) As String
            FlushAll()
            Dim target As String = DetermineFileName(fileName, dailyFile)
            SyncLock DiskLock
                If Not File.Exists(target) Then Return String.Empty
                Return File.ReadAllText(target, Encoding.UTF8)
            End SyncLock
        End Function

        ''' <summary>The log lines, or none when there is no such log.</summary>
        Public Shared Function GetLogLines(ByVal fileName As String, Optional ByVal dailyFile As Boolean = False) As String()
            FlushAll()
            Dim target As String = DetermineFileName(fileName, dailyFile)
            SyncLock DiskLock
                If Not File.Exists(target) Then Return New String() {}
                Return File.ReadAllLines(target, Encoding.UTF8)
            End SyncLock
        End Function

    End Class

End Namespace
