Namespace Global.BoardSharedStructures.MailboxMessagesBoard

    ''' <summary>A message left for a user, read by the client when it polls its mailbox.</summary>
    <Serializable()>
    Public Class MailboxMessage
        Public Id As Guid = Guid.NewGuid()
        Public Text As String
    End Class

End Namespace
