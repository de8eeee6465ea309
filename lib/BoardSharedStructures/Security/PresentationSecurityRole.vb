Namespace Global.BoardSharedStructures.Security

    ''' <summary>A user's right on a presentation: seeing it, and with CanEdit changing it.</summary>
    <Serializable()>
    Public Class PresentationSecurityRole
        Public UserName As String
        Public CanEdit As Boolean
    End Class

End Namespace
