' Makes naive forecasts. Init reads the values, horizon, season length and sign rule from the
' series, and Train returns this same object as its model. Forecast repeats either the last value
' or the last full season. The covariate overload ignores its inputs and gives the same result.
Imports BoardSharedStructures

Namespace Global.BeamForecasting2.Naive

    ''' <summary>
    ''' Naive forecasts: every period repeats the last observed value or, when Seasonal, the
    ''' value observed one season earlier.
    ''' </summary>
    Public Class ModelBuilder
        Implements IModelBuilder, IModel

        Private ReadOnly Seasonal As Boolean
        Private Y As Double() = New Double() {}
        Private Horizon As Integer
        Private SeasonLength As Integer = 1
        Private PositiveOnly As Boolean

        Public Sub New(ByVal Seasonal As Boolean)
            Me.Seasonal = Seasonal
        End Sub

        Public Sub Init(ByVal Series As SimpleSeries, ByVal Horizon As Integer, ByVal AutoTune As Boolean) Implements IModelBuilder.Init
            Y = BeamCommon.SeriesReader.Values(Series)
            ' A negative horizon becomes 0, so Forecast returns an empty series.
            Me.Horizon = Math.Max(Horizon, 0)
            SeasonLength = BeamCommon.SeriesReader.SeasonLength(Series)
            PositiveOnly = BeamCommon.SeriesReader.PositiveValues(Series)
        End Sub

        Public Function Train() As IModel Implements IModelBuilder.Train
            Return Me
        End Function

        Public Function Forecast(ByVal Confidence As Double) As ForecastSeries Implements IModel.Forecast
            Dim Values(Horizon - 1) As Double
            Dim n As Integer = Y.Length
            For i As Integer = 0 To Horizon - 1
                ' A series with no values forecasts zeros.
                If n = 0 Then
                    Values(i) = 0
                ElseIf Seasonal AndAlso SeasonLength > 1 AndAlso n >= SeasonLength Then
                    ' Cycles through the last full season. With 10 values and season 4, period 0
                    ' takes Y(6), period 3 takes Y(9) and period 4 takes Y(6) again.
                    Values(i) = Y(n - SeasonLength + (i Mod SeasonLength))
                Else
                    ' Also used when the series is shorter than one season or has no season, and
                    ' whenever Seasonal is False, as ModelBuilderFactory creates it.
                    Values(i) = Y(n - 1)
                End If
            Next
            Return ModelBuilderFactory.ToForecastSeries(Values, PositiveOnly)
        End Function

        ''' <summary>The naive model uses no covariate.</summary>
        Public Function Forecast(ByVal FutureCovariates As SimpleCovariate(), ByVal PastValues As Double(), ByVal Confidence As Double) As ForecastSeries Implements IModel.Forecast
            Return Forecast(Confidence)
        End Function
    End Class

End Namespace
