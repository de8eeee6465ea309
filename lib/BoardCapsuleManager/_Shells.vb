' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardCapsuleManager
    Public Class CapsuleGlobalizationUtils
    End Class
End Namespace
