' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardAdapters.DbTypes
End Namespace
Namespace Global.BoardAdapters.Utils
    Public Class BoardConnectorStreamReader
    End Class
    Public Class BoardConnectorUtils
    End Class
    Public Class BoardWebRequest
    End Class
End Namespace
