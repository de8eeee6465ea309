Imports System.Collections.Concurrent
Imports BoardSharedStructures.MailboxMessagesBoard

Namespace Global.BoardSharedStructures

    ''' <summary>Tells the client that its session is gone and it must sign in again.</summary>
    <Serializable()>
    Public Class DisconnectMessage
        Inherits MailboxMessage

        Public Sub New()
            Text = "The session has ended: sign in again."
        End Sub
    End Class

    ''' <summary>The users' mailboxes, kept in memory while the server runs (user names ignore case).</summary>
    Public Class BoardMailboxManager
        Private Shared ReadOnly Boxes As New ConcurrentDictionary(Of String, List(Of MailboxMessage))(StringComparer.OrdinalIgnoreCase)

        Public Shared Sub PostMessage(ByVal UserName As String, ByVal Message As MailboxMessage)
            Dim box = Boxes.GetOrAdd(UserName, Function(k) New List(Of MailboxMessage))
            SyncLock box
                box.Add(Message)
            End SyncLock
        End Sub

        ''' <summary>A copy of the user's messages, oldest first.</summary>
        Public Shared Function GetMessages(ByVal UserName As String) As List(Of MailboxMessage)
            Dim box As List(Of MailboxMessage) = Nothing
            If Not Boxes.TryGetValue(UserName, box) Then Return New List(Of MailboxMessage)
            SyncLock box
                Return New List(Of MailboxMessage)(box)
            End SyncLock
        End Function

        Public Shared Sub DeleteMessage(ByVal MessageId As Guid, ByVal UserName As String)
            Dim box As List(Of MailboxMessage) = Nothing
            If Not Boxes.TryGetValue(UserName, box) Then Return
            SyncLock box
                box.RemoveAll(Function(m) m.Id = MessageId)
            End SyncLock
        End Sub
    End Class

End Namespace
