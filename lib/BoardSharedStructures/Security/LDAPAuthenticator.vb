' Stand-in for the directory (LDAP) sign-in service, which can't be had here: it refuses every attempt.

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' Checks a user's password against a directory server. No directory client is referenced by
    ''' this library, so every attempt is refused.
    ''' </summary>
    Public Class LDAPAuthenticator
        Public Shared Sub LDAPAuthenticate(ByVal UserName As String, ByVal Password As String, ByVal BaseDN As String)
            Dim ex As New BoardSecurityException("Directory authentication is not available on this server", BoardErrorCodes.LoginNotAuthorized)
            ex.Username = UserName
            ex.ExtraMessage = "Base DN: " & BaseDN
            Throw ex
        End Sub
    End Class

End Namespace
