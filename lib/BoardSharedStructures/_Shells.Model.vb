' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardSharedStructures
    Public Class oCubeEst
    End Class
End Namespace
