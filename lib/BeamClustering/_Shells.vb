' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BeamClustering
    Public Enum BeamGlobalMethod
        [StochasticOptimization]
        [TrueBottomUp]
        [TrueTopDown]
    End Enum
    Public Enum BeamOutputType
        [ErrorAbsolute]
        [ErrorMeanAbsolutePercentage]
        [ErrorPercentage]
        [Forecasts]
        [IntervalLower]
        [IntervalUpper]
        [MAR]
        [MASEoverall]
        [Outliers]
        [OutliersOLSbounds]
        [SmoothComponent]
        [SmoothPrevious]
        [Statistic01999]
        [Statistic90]
        [Statistic95]
        [Statistic99]
        [Statistic99999]
        [ValueBase]
        [ValueForecast]
        [ValueLevel]
        [ValueSeasonal]
        [ValueSlope]
    End Enum
    Public Class BeamTSE
    End Class
    Public Class Clustering
    End Class
End Namespace
