' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardSAMLUtils
    Public Class SAMLAuthenticationRequest
    End Class
    Public Class SAMLSettings
    End Class
    Public Class SAMLSettingsUtils
    End Class
    Public Class SAMLUtils
    End Class
End Namespace
