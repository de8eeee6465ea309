' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardSilverlightSharedStructures
    Public Class EnumUtils
    End Class
End Namespace
