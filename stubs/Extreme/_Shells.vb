' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.Extreme.Mathematics.Curves
    Public Class Polynomial
    End Class
End Namespace
Namespace Global.Extreme.Statistics
    Public Class LinearRegressionModel
    End Class
    Public Class NumericalVariable
    End Class
    Public Class SimpleRegressionModel
    End Class
    Public Class Stats
    End Class
End Namespace
