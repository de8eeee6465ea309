Namespace Global.BeamTSL

    ''' <summary>
    ''' Forecast of one series by exponential smoothing, for the periods that follow its history.
    ''' The values already standing at those periods are the base the deltas are measured from.
    ''' </summary>
    Public Class BtsForecast
        Private ReadOnly History As Double()
        Private ReadOnly BaseValues As Double()
        Private ReadOnly SeasonLength As Integer

        ''' <summary>One value per forecast period.</summary>
        Public ForecastValues As Double()
        ''' <summary>Forecast minus the base value, per forecast period.</summary>
        Public ForecastDelta As Double()

        ''' <summary>ConfidencePct is the level the caller works at; this class gives no intervals.</summary>
        Public Sub New(ByVal History As Double(), ByVal BaseValues As Double(), ByVal SeasonLength As Integer, ByVal ConfidencePct As Double)
            Me.History = If(History, New Double() {})
            Me.BaseValues = If(BaseValues, New Double() {})
            Me.SeasonLength = SeasonLength
        End Sub

        ''' <summary>
        ''' Fits the model and forecasts. TrendOnly restricts the model to level and slope, with
        ''' no season; otherwise the kind is chosen from the history.
        ''' </summary>
        Public Sub Exec(ByVal TrendOnly As Boolean)
            Dim Horizon As Integer = BaseValues.Length
            ReDim ForecastValues(Horizon - 1), ForecastDelta(Horizon - 1)
            If History.Length > 0 Then
                Dim Model As HoltWinters
                If TrendOnly AndAlso HoltWinters.CanFit(History.Length, HoltWintersKind.Trend, SeasonLength) Then
                    Model = HoltWinters.Best(History, SeasonLength, 0, 0, 0, HoltWintersKind.Trend)
                Else
                    Model = HoltWinters.Best(History, SeasonLength, 0, 0, 0)
                End If
                ForecastValues = Model.Forecast(Horizon)
            End If
            For i As Integer = 0 To Horizon - 1
                ForecastDelta(i) = ForecastValues(i) - BaseValues(i)
            Next
        End Sub
    End Class

End Namespace
