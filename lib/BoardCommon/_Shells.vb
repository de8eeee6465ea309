' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardCommon
    Public Class BoardStatsFunctions
    End Class
End Namespace
