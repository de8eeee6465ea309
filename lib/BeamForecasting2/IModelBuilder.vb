Imports BoardSharedStructures

Namespace Global.BeamForecasting2

    ''' <summary>Builds a forecasting model of a series.</summary>
    Public Interface IModelBuilder
        ''' <summary>Sets the series and the number of periods to forecast; AutoTune lets training choose the model's weights.</summary>
        Sub Init(ByVal Series As SimpleSeries, ByVal Horizon As Integer, ByVal AutoTune As Boolean)
        Function Train() As IModel
    End Interface

    ''' <summary>A trained model.</summary>
    Public Interface IModel
        ''' <summary>Forecast of the horizon; Confidence is a share (0.95 for 95%).</summary>
        Function Forecast(ByVal Confidence As Double) As ForecastSeries
        ''' <summary>Forecast with the future values of the covariates and past values of the response.</summary>
        Function Forecast(ByVal FutureCovariates As SimpleCovariate(), ByVal PastValues As Double(), ByVal Confidence As Double) As ForecastSeries
    End Interface

    ''' <summary>Chooses the model builder suited to a series' label.</summary>
    Public NotInheritable Class ModelBuilderFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Series too short, constant or mostly zero get a naive model; the others an
        ''' exponential smoothing model. Settings is not used by these builders.
        ''' </summary>
        Public Shared Function GetModelBuilder(ByVal Settings As Object, ByVal Series As SimpleSeries) As IModelBuilder
            Select Case BeamCommon.LabelingTS.GetLabel(Series)
                Case BeamCommon.TsLabel.TooShort, BeamCommon.TsLabel.Constant, BeamCommon.TsLabel.Intermittent
                    Return New Naive.ModelBuilder(False)
                Case Else
                    Return New Smoothing.ModelBuilder()
            End Select
        End Function

        ''' <summary>A ForecastSeries holding the forecasts; negative ones become 0 for positive series.</summary>
        Friend Shared Function ToForecastSeries(ByVal Values As Double(), ByVal PositiveOnly As Boolean) As ForecastSeries
            If PositiveOnly Then
                For i As Integer = 0 To Values.Length - 1
                    If Values(i) < 0 Then Values(i) = 0
                Next
            End If
            Return New ForecastSeries With {.Forecasted = New List(Of Double)(Values)}
        End Function
    End Class

End Namespace
