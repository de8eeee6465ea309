' Builds a Holt-Winters model for a series. Init stores the series' values, horizon, season length
' and sign rule. Train asks HoltWinters.Best for the best-fitting kind, and Forecast projects that
' model over the horizon. Train must run before Forecast, or the forecast is all zeros.
Imports BoardSharedStructures

Namespace Global.BeamForecasting2.Smoothing

    ''' <summary>
    ''' Exponential smoothing forecasts (level, trend or Holt-Winters season, whichever fits the
    ''' series best). Without AutoTune the weights are 0.3 (level), 0.1 (slope), 0.1 (season).
    ''' </summary>
    Friend Class ModelBuilder
        Implements IModelBuilder, IModel

        Private Y As Double() = New Double() {}
        Private Horizon As Integer
        Private SeasonLength As Integer = 1
        Private PositiveOnly As Boolean
        Private AutoTune As Boolean
        Private Model As BeamTSL.HoltWinters

        Public Sub Init(ByVal Series As SimpleSeries, ByVal Horizon As Integer, ByVal AutoTune As Boolean) Implements IModelBuilder.Init
            Y = BeamCommon.SeriesReader.Values(Series)
            ' A negative horizon becomes 0, which gives an empty forecast.
            Me.Horizon = Math.Max(Horizon, 0)
            SeasonLength = BeamCommon.SeriesReader.SeasonLength(Series)
            PositiveOnly = BeamCommon.SeriesReader.PositiveValues(Series)
            Me.AutoTune = AutoTune
        End Sub

        Public Function Train() As IModel Implements IModelBuilder.Train
            ' An empty series leaves Model unset, so Forecast returns Horizon zeros.
            If Y.Length > 0 Then
                If AutoTune Then
                    ' With AutoTune all three weights are passed as 0, leaving Best to choose
                    ' them; otherwise level 0.3, slope 0.1 and season 0.1 are fixed.
                    Model = BeamTSL.HoltWinters.Best(Y, SeasonLength, 0, 0, 0)
                Else
                    Model = BeamTSL.HoltWinters.Best(Y, SeasonLength, 0.3, 0.1, 0.1)
                End If
            End If
            Return Me
        End Function

        Public Function Forecast(ByVal Confidence As Double) As ForecastSeries Implements IModel.Forecast
            Dim Values As Double()
            If IsNothing(Model) Then
                ReDim Values(Horizon - 1)
            Else
                Values = Model.Forecast(Horizon)
            End If
            ' Negative forecasts are set to 0 for series flagged as positive-only.
            Return ModelBuilderFactory.ToForecastSeries(Values, PositiveOnly)
        End Function

        ''' <summary>Smoothing uses no covariate.</summary>
        Public Function Forecast(ByVal FutureCovariates As SimpleCovariate(), ByVal PastValues As Double(), ByVal Confidence As Double) As ForecastSeries Implements IModel.Forecast
            Return Forecast(Confidence)
        End Function
    End Class

End Namespace
