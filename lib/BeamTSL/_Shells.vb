' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BeamTSL
    Public Class BtsForecast
    End Class
End Namespace
Namespace Global.BeamTSL.BtsLearning
    Public Enum BeamWriteToEnum
        [MASEoverall]
        [OLSbounds]
        [OutliersAndOLSbounds]
        [SmoothComponent]
        [Statistic01999]
        [Statistic99]
    End Enum
    Public Enum BtsGlobalMethodEnum
        [StochasticOptimization]
        [TrueBottomUp]
        [TrueTopDown]
    End Enum
    Public Class BtsLearningCls
    End Class
    Public Enum eForecastNegativeValuesMode
        [Zero]
    End Enum
    Public Class NodeCls
    End Class
    Public Class TsCls
    End Class
End Namespace
