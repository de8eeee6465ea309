' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardProcedureRunner
    Public Class BoardProcedureRunner
    End Class
End Namespace
