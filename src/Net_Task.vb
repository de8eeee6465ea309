' Lets a client stop, read or list the tasks kept in BoardTaskList. The caller must pass
' PreStreamIN as Authorized, and then sees a task only as an administrator or when the task's
' UserName matches theirs ignoring case, so "alice" owns tasks of "ALICE".
Imports BEng.NetTask
Public NotInheritable Class Net_Task


#Region "Tasks"
    ''' <summary>
    ''' Stops a task given the GUID of the task 
    ''' </summary>
    Public Shared Sub TSK_TaskStop(ByVal Request As BoardSharedStructures.ClientRequest, ByVal TaskGuid As System.Guid)

        Dim TaskInfo As BoardSharedStructures.BoardTaskInfo
        Dim oU As COMMON_TYPES_NET.oUsrType
        Dim TaskFound As Boolean = BoardTaskList.TryGetValue(TaskGuid, TaskInfo)
        ' Because AndAlso short-circuits, PreStreamIN runs only when the GUID is in BoardTaskList;
        ' an unknown GUID is rejected without authorizing the caller at all.
        Dim Allowed As Boolean = TaskFound AndAlso PreStreamIN(oU) = InnedModeEnum.Authorized AndAlso Not IsNothing(oU) AndAlso (oU.SecProfile.IsAdmin Or (UCase(TaskInfo.UserName) = UCase(oU.UserName)))
        ' PreStreamIN stopped the idle timer; it counts again from this request.
        If TaskFound AndAlso Not IsNothing(TimerBoardIdle) Then TimerBoardIdle.Start()
        If Allowed Then
            ' A stop is carried out only while the task's owner is still a key in oUsrList, and a
            ' task with no FullMethodName is never stopped; both cases return without any signal
            ' to the caller.
            If (oUsrList.ContainsKey(TaskInfo.UserName)) Then
                If Not IsNothing(TaskInfo.FullMethodName) Then

                    If (IsSoftKill(TaskInfo.FullMethodName)) Then
                        TaskInfo.IsStopRequested = True
                    Else
                        TaskKill(TaskGuid)
                    End If

                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Gets TaskInformation of a given task given the GUID of the task
    ''' </summary>
    Public Shared Function TSK_GetTask(ByVal Request As BoardSharedStructures.ClientRequest, ByVal TaskGuid As System.Guid) As BoardSharedStructures.BoardTaskInfo
        Dim taskInfo As BoardSharedStructures.BoardTaskInfo
        Dim oU As COMMON_TYPES_NET.oUsrType
        Dim TaskFound As Boolean = BoardTaskList.TryGetValue(TaskGuid, taskInfo)
        Dim Allowed As Boolean = TaskFound AndAlso PreStreamIN(oU) = InnedModeEnum.Authorized AndAlso Not IsNothing(oU) AndAlso (oU.SecProfile.IsAdmin Or (UCase(taskInfo.UserName) = UCase(oU.UserName)))
        ' The restart condition matches exactly the cases in which PreStreamIN ran above,
        ' including callers who are then denied.
        If TaskFound AndAlso Not IsNothing(TimerBoardIdle) Then TimerBoardIdle.Start()
        If Allowed Then
            Return taskInfo
        Else
            ' An unknown GUID and a denied caller both yield Nothing, so callers cannot tell them
            ' apart.
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Returns all the tasks in the login endpoint
    ''' </summary>
    Public Shared Function TSK_GetAllTasks(ByVal Request As BoardSharedStructures.ClientRequest) As List(Of BoardSharedStructures.BoardTaskInfo)

        Dim lstTasks As New List(Of BoardSharedStructures.BoardTaskInfo)
        Dim oU As COMMON_TYPES_NET.oUsrType
        ' A caller that is not authorized gets an empty list rather than Nothing.
        If PreStreamIN(oU) = InnedModeEnum.Authorized Then
            For Each Item As KeyValuePair(Of System.Guid, BoardSharedStructures.BoardTaskInfo) In BoardTaskList
                If IsNothing(Item) Then : Exit For : End If
                Dim TaskInfo As BoardSharedStructures.BoardTaskInfo = Item.Value
                If (oU.SecProfile.IsAdmin Or (UCase(TaskInfo.UserName) = UCase(oU.UserName))) Then
                    lstTasks.Add(TaskInfo)
                End If
            Next
        End If

        Return lstTasks

    End Function


#End Region

End Class
