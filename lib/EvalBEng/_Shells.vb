' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.EvalBEng
    Public Class Evaluator
    End Class
    Public Class EvalVariable
    End Class
    Public Class opCode
    End Class
End Namespace
