Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.ServiceModel
Imports System.Text
Imports System.Threading

Imports BoardSharedStructures
Imports ValetSharedStructures.NewPassword
Imports BEng.NetTask

Module Z_Common
  Private Const K_DAYSEC As Integer = 60 * 60 * 24


  ''' <summary>
  ''' Verifica la validità di un nome di file
  ''' </summary>
  ''' <param name="FileName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function FilenameIsOK(FileName As String) As Boolean
    Try
      Return (Not Path.GetFileName(FileName).Intersect(Path.GetInvalidFileNameChars()).Any AndAlso
              Not Path.GetDirectoryName(FileName).Intersect(Path.GetInvalidPathChars()).Any())
    Catch ex As ArgumentException
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Elimina eventuali caratteri illegali dal nome del file
  ''' </summary>
  ''' <param name="FileName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function FileNameGetValidChars(FileName As String) As String
    ' GetInvalidFileNameChars includes both directory separators, so any path collapses into a
    ' single bare name.
    For Each byCh As Char In Path.GetInvalidFileNameChars()
      FileName = FileName.Replace(byCh, String.Empty)
    Next
    Return FileName
  End Function


  ' qui setto i tempi in NetElapsed se > 1 sec, in formato pct
  <SuppressMessage("Microsoft.Performance", "CA1806")>
  <SuppressMessage("Microsoft.Performance", "CA1023")>
  Public Sub ElapsedSet(CronoL As Integer, i As Int16, Optional KLSmode As Boolean = False)
    ' qui faccio una media: solo se dura > 1000 msec conto, e inserisco il valore solo quando ci sono piu' di 5 aggiornamenti
    If ElapsedLayoutRequestCount > 5 OrElse KLSmode Then
      ' Only requests that take more than 1000 ms count as slow; ElapsedCode(0, i) holds how many
      ' there were.
      If (GetTickCount - CronoL > 1000) Then
        ElapsedCode(0, i) += 1
      End If
    End If
    If ElapsedLayoutRequestCount > 5 OrElse KLSmode Then
      ' ElapsedCode(1, i) keeps the longest time seen in ms, whether or not the request was slow.
      ElapsedCode(1, i) = Math.Max(ElapsedCode(1, i), GetTickCount - CronoL)
    End If
  End Sub


#Region "Thread-safe"
  Public CommitLock As New ReaderWriterLockSlim

  Public Sub WAIT_JOIN_HERE(tLst As List(Of AutoResetEvent))
    For Each wTh As AutoResetEvent In tLst
      ' The events are waited on in list order, and each is disposed once signalled, so the list
      ' cannot be waited on again.
      wTh.WaitOne()
      wTh.Dispose()
    Next
  End Sub


  ''' <summary>
  ''' Get the managed id of the current thread
  ''' </summary>
  ''' <returns>managed thread id</returns>
  ''' <remarks></remarks>
  Public Function MyT() As Integer
    Return Thread.CurrentThread.ManagedThreadId
  End Function

  Public Function CurThreadString() As String
    ' The thread id is padded to ten digits, e.g. 42 gives "0000000042", so the width is fixed.
    Return Thread.CurrentThread.ManagedThreadId.ToString("0000000000")
  End Function

#End Region


#Region "Cube index"

  Public Function GetCubeNameFromIdx(oDtb As oDtbType, CubeIdx As Integer) As String
    Dim wStr As String = String.Empty

    ' Slots run from 1 to DDvNr, so slot 0 is never searched. The first match wins, and the match
    ' ignores case and outer blanks.
    For wk As Int32 = 1 To oDtb.DDvNr
      If Trim(UCase(oDtb.DDv(wk).idx)) = Trim(UCase(CubeIdx)) Then
        wStr = oDtb.DDv(wk).nam
        Exit For
      End If
    Next
    Return wStr
  End Function


  Public Function GetCubeIdxFromName(oDtb As oDtbType, CubeName As String) As Integer
    Dim tCub As Int32 = 0

    For wk As Int32 = 1 To oDtb.DDvNr
      If Trim(UCase(oDtb.DDv(wk).nam)) = Trim(UCase(CubeName)) Then
        tCub = oDtb.DDv(wk).idx
        Exit For
      End If
    Next
    ' When no cube matches, this returns 0.
    Return tCub
  End Function


  Public Function GetCubeTitleFromName(oDtb As oDtbType, CubeName As String) As String
    Dim wStr As String = String.Empty

    For wk As Int32 = 1 To oDtb.DDvNr
      If Trim(UCase(oDtb.DDv(wk).nam)) = Trim(UCase(CubeName)) Then
        wStr = Trim(oDtb.DDv(wk).est)
        Exit For
      End If
    Next
    Return wStr
  End Function

#End Region


#Region "Entity index"

  Public Function GetEntityIdxFromName(oStm As oStmType, EntityName As String) As Integer
    Dim tEnt As Int32 = 0
    With oStm.oDtb
      For wk As Int32 = 1 To .DDeNr
        If Trim(UCase(.DDe(wk).nam)) = Trim(UCase(EntityName)) Then
          tEnt = .DDe(wk).idx
          Exit For
        End If
      Next
    End With
    Return tEnt
  End Function


  Public Function GetEntityTitleFromName(oStm As oStmType, EntityName As String) As String
    ' When no entity matches, this returns "0", whereas GetCubeTitleFromName returns an empty
    ' string.
    Dim wStr As String = 0
    With oStm.oDtb
      For wk As Int32 = 1 To .DDeNr
        If Trim(UCase(.DDe(wk).nam)) = Trim(UCase(EntityName)) Then
          wStr = Trim(.DDe(wk).est)
          Exit For
        End If
      Next
    End With
    Return wStr
  End Function

#End Region


#Region "Windows API"

#End Region


#Region "Read buffer size"

  Public Function GetBufferSize(path As String) As Integer
    Dim bufferSize As Integer
    Try
      ' DriveInfo rejects UNC paths, so these, like any other failure, fall back to 1024 bytes.
      Dim di As New DriveInfo(path)
      If di.DriveType = DriveType.Network Then
        ' Network drives get a 16 MiB buffer and local drives 1 KiB.
        bufferSize = 16 * 1024 * 1024
      Else
        bufferSize = 1024
      End If
    Catch ex As Exception
      bufferSize = 1024
    End Try
    Return bufferSize
  End Function

#End Region


#Region "(Re) Dimension Array + Shift (insert/remove) value"

  Public Sub MyCopyMemory(Of T)(dest As T(), dest_i As Integer, from As T(), from_i As Integer, numEls As Integer)
    Array.Copy(from, from_i, dest, dest_i, numEls)
  End Sub


  Public Sub ArrayDeleteElement(Of T)(arr As T(), index As Integer)
    ' think of index = 0 and index = ubound(arr)
    Array.Copy(arr, index + 1, arr, index, UBound(arr) - index)
    ' The length stays the same and the freed last slot is reset to its default. For example
    ' {a,b,c,d} with index 1 becomes {a,c,d,Nothing}.
    arr(arr.Length - 1) = Nothing
  End Sub


  Public Sub ArrayInsertElement(Of T)(arr As T(), index As Integer, NewValue As T)
    ' think of index = 0 and index = ubound(arr)
    Array.Copy(arr, index, arr, index + 1, arr.Length - index - 1)
    ' The last element falls off the end. For example {a,b,c,d} with x at index 1 becomes
    ' {a,x,b,c}.
    arr(index) = NewValue
  End Sub


  ''' <summary>
  ''' Remove array element at Index
  ''' </summary>
  ''' <param name="arr">Array to be managed.</param>
  ''' <param name="index">Element index.</param>
  ''' <remarks></remarks>
  Public Sub ArrayDeleteElement2(arr As Array, index As Integer)
    ' think of index = 0 and index = ubound(arr)
    If arr.Rank = 1 Then
      ' Arrays of rank other than 1 are left unchanged without any error.
      Array.Copy(arr, index + 1, arr, index, UBound(arr) - index)
      Array.Clear(arr, arr.Length - 1, 1)
    End If
  End Sub


  ''' <summary>
  ''' Insert a new value in the Index position of the array
  ''' </summary>
  ''' <param name="arr">Array to be managed</param>
  ''' <param name="index">Element index.</param>
  ''' <param name="NewValue">The new value</param>
  ''' <remarks></remarks>
  Public Sub ArrayInsertElement2(arr As Array, index As Integer, NewValue As Object)
    ' think of index = 0 and index = ubound(arr)
    If arr.Rank = 1 Then
      Array.Copy(arr, index, arr, index + 1, arr.Length - index - 1)
      arr.SetValue(NewValue, index)
    End If
  End Sub

#End Region


  Public Sub M_box(ByRef wStr As String)
  End Sub


  ''' <summary>
  ''' Unify which to use: Means for formula, else "XYZ" for queries
  ''' (i.e. internal code of XYZ get SQLconst to ask server)
  ''' </summary>
  ''' <param name="wStr">the string like "[1,19]" i.e. Business Unit</param>
  ''' <returns></returns>
  ''' <remarks>0=wUDAGHOST</remarks>
  Public Function Means(ByRef wStr As String) As String
    Return wStr
  End Function


  ''' <summary>
  ''' ritorna l'UDA ENTEROT per una qualsiasi entità H/V
  ''' </summary>
  ''' <param name="oLay">Layout da analizzare</param>
  ''' <param name="ep">EntityDown. Numero entità correntemente gestita (parte da 0=TOTALE)</param>
  ''' <returns>stringa ENTEROT, TOT(ALE) oppure SUM(MARY) </returns>
  ''' <remarks></remarks>
  Public Function MeansTotalPartial(oLay As LayoutType, ep As Int32) As String
    Dim retVal As String
    ' Only the last entity down gets "Summary". Note the mixed case here, against upper case in
    ' MeansTotalFinal.
    If oLay.NexelSummaryInsteadTotal AndAlso ep = oLay.EntsDwnNr - 1 Then
      retVal = "Summary"
    Else
      retVal = "Total"
    End If
    Return retVal
  End Function


  ''' <summary>
  ''' ritorna l'UDA TOTAL o SUMMARY dell'entità sintetica
  ''' </summary>
  ''' <param name="oLay">Layout da analizzare</param>
  ''' <returns>stringa TOTAL o SUMMARY</returns>
  ''' <remarks></remarks>
  Public Function MeansTotalFinal(oLay As LayoutType) As String
    Dim retVal As String
    ' SUMMARY applies only when there is exactly one entity down.
    If oLay.NexelSummaryInsteadTotal AndAlso oLay.EntsDwnNr = 1 Then
      retVal = "SUMMARY"
    Else
      retVal = "TOTAL"
    End If
    Return retVal
  End Function


  ''' <summary>
  ''' NON USATA. ritorna la UDA per ogni cliente (UDA TOTALE)
  ''' </summary>
  ''' <returns>sempre "TOTAL"</returns>
  ''' <remarks></remarks>
  Public Function MeansTotalTOTAL() As String
    Return "TOTAL"
  End Function


  Public Sub BoardErr(oStm As oStmType, ByRef azione As Int16)
    Err.Clear()
  End Sub


  <SuppressMessage("Microsoft.Performance", "CA1026")>
  Public Sub TabDelimitedStringBuilder(wStrBuilder As StringBuilder, wStr As String)
    ' Nothing and "-7" are written as empty fields. Every value is followed by a tab, so a row
    ' ends with a trailing tab.
    If IsNothing(wStr) OrElse wStr = "-7" Then wStr = String.Empty
    wStrBuilder.AppendFormat("{0}{1}", wStr, ControlChars.Tab)
  End Sub


  Public Function FixedLenString(wStr As String, wLen As Int32) As String
    If wLen = 0 Then
      Return New String(" "c, wLen)
    End If
    ' The string is padded and then cut to wLen. For example "ab" with 5 gives "ab   ". A negative
    ' wLen makes New String throw.
    wStr = wStr + New String(" "c, wLen)
    Return Left(wStr, wLen)
  End Function


  Public Function TimeToString(tempoInt As Double) As String
    ' A negative value is taken as a midnight wrap and shifted forward one day.
    If tempoInt < 0 Then tempoInt += 86400
    Dim tempoStr As String = String.Empty
    tempoStr = Format(CType(tempoInt, Long) \ 3600, "00h")
    ' Taking the hours and the seconds away leaves a multiple of 60. For example 3725 gives
    ' 01h02m05s.
    tempoStr &= Format(CType(tempoInt - (CType(tempoInt, Long) \ 3600) * 3600 - tempoInt Mod 60, Long) \ 60, "00m")
    tempoStr &= Format(tempoInt Mod 60, "00s")
    Return tempoStr
  End Function

  ''' <summary>
  ''' A partire dall'istante assegnato, calcola e formatta il tempo trascorso in H:M:S
  ''' </summary>
  ''' <param name="TimerBegin">Timer con cui è stato fatto precedentemente "TimerBegin = Timer"</param>
  ''' <returns>formatted string</returns>
  ''' <remarks></remarks>
  Function TimeToStringFromBegin(TimerBegin As Double) As String
    ' Timer counts seconds since midnight, so a run that crosses midnight gives a negative
    ' difference; adding one day fixes it. For example begin 86390 and now 15 gives -86375 + 86400
    ' = 25, shown as "00h00m25s".
    Dim Tempo As Integer = CType(DateAndTime.Timer - TimerBegin, Integer)
    If Tempo < 0 Then Tempo += K_DAYSEC
    Dim tempoStr As String

    tempoStr = Format(Tempo \ 3600, "00h")
    tempoStr &= Format((Tempo - (Tempo \ 3600) * 3600 - Tempo Mod 60) \ 60, "00m")
    tempoStr &= Format(Tempo Mod 60, "00s")

    Return tempoStr
  End Function

  ''' <summary>
  ''' Imposta l'avanzamento percentuale dell'elaborazione
  ''' </summary>
  ''' <param name="oStm"></param>
  ''' <param name="Pct">Avanzamento (0..100)</param>
  ''' <param name="wStr">Descrizione dell'operazione</param>
  ''' <remarks></remarks>
  Public Sub ProgressGeneric(ByRef oStm As oStmType, Pct As Byte, Optional wStr As String = "")
    If Not IsMyComputer Then
      Try
        If Not IsNothing(oStm) Then
          oStm.oUsr.LastActivityTime = DateTime.Now
          If Not IsNothing(oStm.oDtb.LK_ExclusiveUser) Then
            oStm.oDtb.LK_ExclusiveLastActivityTime = DateTime.Now
          End If
        End If
        Dim x As BoardTaskInfo
        If BoardTaskList.TryGetValue(CurrentTaskGuid, x) Then
          With x
            .PercentCompleted = Pct
            .CurrentOperationDescription = wStr
          End With
        End If
      Catch ex As Exception
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Imposta l'avanzamento percentuale dell'elaborazione di dati con diversa priorità
  ''' </summary>
  ''' <param name="oStm"></param>
  ''' <param name="Pct">Avanzamento (0..100)</param>
  ''' <param name="wStr">Descrizione dell'operazione</param>
  ''' <remarks></remarks>
  Public Sub ProgressDataRead(ByRef oStm As oStmType, ByRef Pct As Byte, Optional ByRef wStr As String = "")
    If Not IsMyComputer Then
      Try
        oStm.oUsr.LastActivityTime = DateTime.Now
        If Not IsNothing(oStm.oDtb.LK_ExclusiveUser) Then
          oStm.oDtb.LK_ExclusiveLastActivityTime = DateTime.Now
        End If
        Dim x As BoardTaskInfo
        Dim wGuid As Guid
        ' Work running on another thread reports against the task that started it, not against
        ' CurrentTaskGuid.
        If oStm.DifferentThread Then
          wGuid = oStm.OriginalTaskGuid
        Else
          wGuid = CurrentTaskGuid
        End If
        If BoardTaskList.TryGetValue(wGuid, x) Then
          With x
            .PercentCompleted = Pct
            .CurrentOperationDescription = wStr
          End With
        End If
      Catch ex As Exception
      End Try
    End If
  End Sub


  ''' <summary>
  ''' Set new blkProgress with New Value in NetTask
  ''' </summary>
  ''' <param name="oStm"></param>
  ''' <param name="StepCur"></param>
  ''' <param name="StepMax"></param>
  ''' <param name="blkProgress"></param>
  ''' <param name="blkProgressNr"></param>
  <SuppressMessage("Microsoft.Performance", "CA1806")>
  Public Sub ProgressLayout(ByRef oStm As oStmType, ByRef StepCur As Int32, StepMax As Int32, blkProgress As Int16, blkProgressNr As Int16, Optional ThreadGuid As Guid = Nothing)
    ' While Beam runs, nothing is updated, not even the last activity time.
    If oStm.BeamRunning Then Exit Sub

    If IsMyComputer Then
      Exit Sub
    End If
    ' From here any failing statement is skipped and execution goes on, so a bad oStm member never
    ' stops the progress update.
    On Error Resume Next
    oStm.oUsr.LastActivityTime = DateTime.Now
    If Not IsNothing(oStm.oDtb.LK_ExclusiveUser) Then
      oStm.oDtb.LK_ExclusiveLastActivityTime = DateTime.Now
    End If
    ' While a job runs, the activity times above are still refreshed, but the task's progress
    ' entry is left untouched.
    If oStm.SessionDTB.oJob.JOBrunning Then
      Exit Sub
    End If
    Dim CurrGUID As Guid
    ' An omitted ThreadGuid arrives as Guid.Empty and means the current task.
    If ThreadGuid = Guid.Empty Then
      CurrGUID = CurrentTaskGuid
    Else
      CurrGUID = ThreadGuid
    End If
    Dim x As BoardTaskInfo
    If BoardTaskList.TryGetValue(CurrGUID, x) Then
      With x
        ' blkProgress is 1-based: finished blocks count whole, and the current block adds its
        ' share of StepCur/StepMax. For example blkProgress=2, blkProgressNr=4, StepCur=5,
        ' StepMax=10 gives 25 + 12.5 = 37.5, which CByte rounds to 38. Math.Min caps the value at
        ' 100.
        .PercentCompleted = CByte(Math.Min(100, ((blkProgress - 1) * 100 / blkProgressNr + StepCur * 100 / StepMax / blkProgressNr)))
        .CurrentOperationDescription = oStm.LayStepTitle
      End With
    End If
  End Sub

End Module
