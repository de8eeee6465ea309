' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BeamForecasting2
    Public Interface IModelBuilder
    End Interface
    Public Class ModelBuilderFactory
    End Class
End Namespace
Namespace Global.BeamForecasting2.Naive
    Public Class ModelBuilder
    End Class
End Namespace
