' Tracks board tasks and users in shared, process-wide concurrent dictionaries keyed by task Guid
' and by case-insensitive user name. Each thread records its own task Guid, and IsBreakASAP checks
' that Guid against the task list so that work can stop once its task is removed, killed or asked
' to stop. TaskRemove and the user-wide removal raise TaskTerminated for each task they remove,
' while TaskKill calls Kill without raising it. CurrentTaskGuid must be set on the worker thread
' before that thread polls IsBreakASAP.
Imports System.Collections.Concurrent
Imports BoardSharedStructures

Public NotInheritable Class NetTask

    ''' <summary>
    ''' ThreadStatic gives every thread its own copy, so the value must be set on the thread that
    ''' runs the task.
    ''' </summary>
    <ThreadStatic()> Private Shared m_CurrentTaskGuid As Guid

    Public Shared Property CurrentTaskGuid As Guid
        Get
            Return m_CurrentTaskGuid
        End Get
        Set(value As Guid)
            m_CurrentTaskGuid = value
        End Set
    End Property

    ''' <summary>
    ''' When DifferentThread is True this returns False without looking anything up, because the
    ''' thread-static Guid read here would belong to the caller rather than to the task.
    ''' </summary>
    Public Shared ReadOnly Property IsBreakASAP(Optional DifferentThread As Boolean = False) As Boolean
        Get
            IsBreakASAP = False
            If (Not DifferentThread) Then
                ' Returns True when the current task is no longer in the list, for
                ' example after TaskRemove or TaskKill.
                Dim CurTask As BoardTaskInfo = Nothing
                If BoardTaskList.TryGetValue(CurrentTaskGuid, CurTask) Then
                    IsBreakASAP = CurTask.IsStopRequested()
                Else
                    IsBreakASAP = True
                End If
            End If
        End Get
    End Property

    Private Shared m_BoardTaskList As New ConcurrentDictionary(Of Guid, BoardTaskInfo)

    Public Shared Property BoardTaskList As ConcurrentDictionary(Of Guid, BoardTaskInfo)
        Get
            ' Recreates the dictionary if it was set to Nothing, so callers never get Nothing
            ' back.
            If IsNothing(m_BoardTaskList) Then
                m_BoardTaskList = New ConcurrentDictionary(Of Guid, BoardTaskInfo)
            End If
            Return m_BoardTaskList
        End Get
        Set(value As ConcurrentDictionary(Of Guid, BoardTaskInfo))
            m_BoardTaskList = value
        End Set
    End Property

    Private Shared m_oUsrList As New ConcurrentDictionary(Of String, COMMON_TYPES_NET.oUsrType)(StringComparer.InvariantCultureIgnoreCase)
    Public Shared Property oUsrList As ConcurrentDictionary(Of String, COMMON_TYPES_NET.oUsrType)
        Get
            If IsNothing(m_oUsrList) Then
                ' The recreated dictionary keeps the case-insensitive comparer used by the
                ' initializer.
                m_oUsrList = New ConcurrentDictionary(Of String, COMMON_TYPES_NET.oUsrType)(StringComparer.InvariantCultureIgnoreCase)
            End If
            Return m_oUsrList
        End Get
        Set(value As ConcurrentDictionary(Of String, COMMON_TYPES_NET.oUsrType))
            m_oUsrList = value
        End Set
    End Property

    Public Shared Function UserHasTasksRunning(UserName As String) As Boolean
        UserHasTasksRunning = False
        Dim Pair As KeyValuePair(Of Guid, BoardTaskInfo)
        Dim BoardEnumerator = BoardTaskList.GetEnumerator
        ' ConcurrentDictionary enumeration does not throw when entries change during the loop,
        ' though it may or may not see those changes.
        While (BoardEnumerator.MoveNext AndAlso Not IsNothing(BoardEnumerator.Current))
            Pair = BoardEnumerator.Current
            ' Comparing ToUpper forms makes the user name match case-insensitive, in line with
            ' oUsrList.
            If Pair.Value.UserName.ToUpper = UserName.ToUpper Then
                Return True
            End If
        End While
    End Function

    Public Shared Sub UserRemoveAlongWithAllHisTasks(UserName As String)
        oUsrList.TryRemove(UserName, Nothing)
        Dim Pair As KeyValuePair(Of Guid, BoardTaskInfo)
        Dim BoardEnumerator = BoardTaskList.GetEnumerator
        While (BoardEnumerator.MoveNext AndAlso Not IsNothing(BoardEnumerator.Current))
            Pair = BoardEnumerator.Current
            Dim CurTask As BoardTaskInfo = Pair.Value
            If CurTask.UserName.ToUpper = UserName.ToUpper Then
                BoardTaskList.TryRemove(CurTask.TaskGuid, Nothing)
                ' TaskTerminated is raised once for each task removed here.
                RaiseEvent TaskTerminated(CurTask.TaskGuid)
            End If
        End While
    End Sub

    Public Shared Sub UserRemove(UserName As String, TskID As Guid)
        oUsrList.TryRemove(UserName, Nothing)
        TaskRemove(TskID)
    End Sub
    Public Shared Sub UserRemove(UserName As String)
        oUsrList.TryRemove(UserName, Nothing)
    End Sub

    Public Shared Sub TaskRemove(TaskGuid As Guid)
        Dim ObjToRemove As BoardTaskInfo
        If BoardTaskList.TryRemove(TaskGuid, ObjToRemove) Then
            ' Clears the removed task's thread reference.
            ObjToRemove.RunningThread = Nothing
        End If
        ' Raised even when the Guid was not in the list.
        RaiseEvent TaskTerminated(TaskGuid)
    End Sub

    Public Shared Sub TaskKill(TaskGuid As Guid)
        Dim TaskToKill As BoardTaskInfo
        If (BoardTaskList.TryRemove(TaskGuid, TaskToKill)) Then
            ' Kill runs only if this call removed the task, so two concurrent kills cannot both
            ' run it.
            TaskToKill.Kill()
        End If
    End Sub

    Public Shared Event TaskTerminated As BoardTaskTerminatedDelegate

End Class
