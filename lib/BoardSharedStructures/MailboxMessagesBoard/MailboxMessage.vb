Namespace Global.BoardSharedStructures.MailboxMessagesBoard

    ''' <summary>A message left for a user, read by the client when it polls its mailbox.</summary>
    <Serializable()>
    Public Class MailboxMessage
        Public Id As Guid = Guid.NewGuid()
        Public Sender As String
        Public Text As String
        Public SentTime As Date = Date.Now
    End Class

End Namespace
