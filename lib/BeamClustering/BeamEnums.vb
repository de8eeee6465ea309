Namespace Global.BeamClustering

    ''' <summary>
    ''' What a predictive output cube receives. Some names are older names of the same output and
    ''' share its value: Forecasts is ValueForecast, Statistic01999 the lower interval,
    ''' OutliersOLSbounds the upper interval, MASEoverall the MASE by period and SmoothPrevious the
    ''' outliers.
    ''' </summary>
    Public Enum BeamOutputType
        ValueForecast = 0
        Forecasts = 0
        IntervalLower = 1
        Statistic01999 = 1
        IntervalUpper = 2
        OutliersOLSbounds = 2
        ErrorMeanAbsolutePercentage = 3
        MASEoverall = 3
        Outliers = 4
        SmoothPrevious = 4
        SmoothComponent = 5
        Statistic99 = 6
        Statistic90 = 7
        Statistic95 = 8
        Statistic99999 = 9
        MAR = 10
        ValueBase = 11
        ValueLevel = 12
        ValueSlope = 13
        ValueSeasonal = 14
        ErrorAbsolute = 15
        ErrorPercentage = 16
    End Enum

    ''' <summary>How the forecasts of the levels of a hierarchy are made to agree.</summary>
    Public Enum BeamGlobalMethod
        StochasticOptimization = 0
        TrueBottomUp = 1
        TrueTopDown = 2
    End Enum

End Namespace
