' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.ExpressionEvaluator.BEng_calc
    Public Class TimeFrequency
    End Class
End Namespace
