' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.KeyFileSupporter
    Public Class DtbTimePropertiesClass
    End Class
End Namespace
