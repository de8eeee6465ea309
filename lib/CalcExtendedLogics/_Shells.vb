' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.CalcExtendedLogics
    Public Class CalcEXlogicClass
    End Class
End Namespace
