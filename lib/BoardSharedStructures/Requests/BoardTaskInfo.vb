Imports System.Threading

Namespace Global.BoardSharedStructures

    ''' <summary>Raised when a task ends or is removed from the task list.</summary>
    Public Delegate Sub BoardTaskTerminatedDelegate(ByVal TaskGuid As Guid)

    ''' <summary>A running client call: who runs it, what it does, how far it is, and its thread.</summary>
    <Serializable()>
    Public Class BoardTaskInfo
        Public TaskGuid As Guid
        Public UserName As String
        Public TaskDescription As String
        Public FullMethodName As String
        Public StartTime As Date
        Public PercentCompleted As Byte
        Public CurrentOperationDescription As String
        ''' <summary>Set when the task was asked to stop at its next check.</summary>
        Public Property IsStopRequested As Boolean
        <NonSerialized()>
        Public RunningThread As Thread

        ''' <summary>Asks the task to stop and aborts its thread.</summary>
        Public Sub Kill()
            IsStopRequested = True
            Dim t As Thread = RunningThread
            RunningThread = Nothing
            If t IsNot Nothing AndAlso t.IsAlive Then
                Try
                    t.Abort()
                Catch ex As Exception
                    ' The thread may end or refuse the abort on its own; the stop request stays set.
                End Try
            End If
        End Sub
    End Class

End Namespace
