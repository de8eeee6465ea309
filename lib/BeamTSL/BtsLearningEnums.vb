Namespace Global.BeamTSL.BtsLearning

    ''' <summary>
    ''' The outputs a learning run was asked for. Each has the value of the BeamOutputType it
    ''' stands for, so a value passed from one enum to the other keeps its meaning.
    ''' </summary>
    Public Enum BeamWriteToEnum
        Statistic01999 = BeamClustering.BeamOutputType.Statistic01999
        OLSbounds = BeamClustering.BeamOutputType.OutliersOLSbounds
        MASEoverall = BeamClustering.BeamOutputType.MASEoverall
        OutliersAndOLSbounds = BeamClustering.BeamOutputType.SmoothPrevious
        SmoothComponent = BeamClustering.BeamOutputType.SmoothComponent
        Statistic99 = BeamClustering.BeamOutputType.Statistic99
    End Enum

    ''' <summary>How the forecasts of the levels of a hierarchy are made to agree.</summary>
    Public Enum BtsGlobalMethodEnum
        StochasticOptimization = 0
        TrueBottomUp = 1
        TrueTopDown = 2
    End Enum

    ''' <summary>Treatment of negative forecasts; 0 leaves them as they are.</summary>
    Public Enum eForecastNegativeValuesMode
        ''' <summary>Negative forecasts and lower bounds become 0.</summary>
        Zero = 1
    End Enum

End Namespace
