Namespace Global.BeamTSL

    ''' <summary>Which components an exponential smoothing model has.</summary>
    Friend Enum HoltWintersKind
        Level = 0
        Trend = 1
        Seasonal = 2
    End Enum

    ''' <summary>
    ''' Additive exponential smoothing of a series: simple (level), Holt (level and slope) and
    ''' Holt-Winters (level, slope and season). A model is fitted with given smoothing weights,
    ''' or the weights and the kind are chosen by least one-step error with a penalty per
    ''' parameter. The fitted model gives forecasts, prediction interval half-widths, errors by
    ''' horizon measured on the history, and outlying periods.
    ''' </summary>
    Friend NotInheritable Class HoltWinters
        Public Kind As HoltWintersKind
        Public Alpha As Double
        Public Beta As Double
        Public Gamma As Double
        Public Season As Integer
        ''' <summary>First period with a one-step forecast.</summary>
        Public FitStart As Integer
        ''' <summary>One-step forecasts of the history; NaN before FitStart.</summary>
        Public Fitted As Double()
        Public SSE As Double
        Public Sigma As Double

        Private ReadOnly Y As Double()
        Private LevelHist As Double()
        Private TrendHist As Double()
        Private SeasonHist As Double()

        Private Shared ReadOnly Grid As Double() = {0.05, 0.2, 0.35, 0.5, 0.65, 0.8, 0.95}

        Private Sub New(ByVal Y As Double(), ByVal Kind As HoltWintersKind, ByVal Season As Integer, ByVal Alpha As Double, ByVal Beta As Double, ByVal Gamma As Double)
            Me.Y = Y
            Me.Kind = Kind
            Me.Season = If(Kind = HoltWintersKind.Seasonal, Season, 1)
            Me.Alpha = Alpha
            Me.Beta = If(Kind = HoltWintersKind.Level, 0, Beta)
            Me.Gamma = If(Kind = HoltWintersKind.Seasonal, Gamma, 0)
        End Sub

        Public Shared Function CanFit(ByVal N As Integer, ByVal Kind As HoltWintersKind, ByVal Season As Integer) As Boolean
            Select Case Kind
                Case HoltWintersKind.Level : Return N >= 1
                Case HoltWintersKind.Trend : Return N >= 3
                Case Else : Return Season > 1 AndAlso N >= 2 * Season
            End Select
        End Function

        ''' <summary>Runs the smoothing with fixed weights.</summary>
        Public Shared Function Fit(ByVal Y As Double(), ByVal Kind As HoltWintersKind, ByVal Season As Integer, ByVal Alpha As Double, ByVal Beta As Double, ByVal Gamma As Double) As HoltWinters
            Dim Model As New HoltWinters(Y, Kind, Season, Alpha, Beta, Gamma)
            Model.Run()
            Return Model
        End Function

        ''' <summary>
        ''' Chooses the kind and the weights. A weight above 0 is kept as given; the others are
        ''' searched on a grid and refined. Kinds are compared on the same periods by
        ''' n * ln(SSE / n) + 2 * (number of smoothing weights); the starting states
        ''' are taken from the first periods, not fitted.
        ''' </summary>
        Public Shared Function Best(ByVal Y As Double(), ByVal Season As Integer, ByVal FixedAlpha As Double, ByVal FixedBeta As Double, ByVal FixedGamma As Double,
                                    Optional ByVal OnlyKind As Integer = -1) As HoltWinters
            Dim N As Integer = Y.Length
            If N = 0 Then Return Nothing
            Dim Kinds As New List(Of HoltWintersKind)
            For Each k As HoltWintersKind In {HoltWintersKind.Level, HoltWintersKind.Trend, HoltWintersKind.Seasonal}
                If (OnlyKind < 0 OrElse OnlyKind = k) AndAlso CanFit(N, k, Season) Then Kinds.Add(k)
            Next
            If Kinds.Count = 0 Then Kinds.Add(HoltWintersKind.Level)
            Dim CommonStart As Integer = If(Kinds.Contains(HoltWintersKind.Seasonal), Season, If(N > 1, 1, 0))

            Dim Chosen As HoltWinters = Nothing
            Dim ChosenScore As Double = Double.MaxValue
            For Each k As HoltWintersKind In Kinds
                Dim Model As HoltWinters = Search(Y, k, Season, FixedAlpha, FixedBeta, FixedGamma)
                Dim Sse As Double = 0, Count As Integer = 0
                For t As Integer = CommonStart To N - 1
                    If Double.IsNaN(Model.Fitted(t)) Then Continue For
                    Sse += (Y(t) - Model.Fitted(t)) ^ 2
                    Count += 1
                Next
                Dim Weights As Integer = 1 + If(k = HoltWintersKind.Level, 0, 1) + If(k = HoltWintersKind.Seasonal, 1, 0)
                Dim Score As Double
                If Count = 0 Then
                    Score = Double.MaxValue / 2
                ElseIf Sse <= 0 Then
                    Score = Double.MinValue / 2 + Weights
                Else
                    Score = Count * Math.Log(Sse / Count) + 2 * Weights
                End If
                If IsNothing(Chosen) OrElse Score < ChosenScore Then
                    Chosen = Model
                    ChosenScore = Score
                End If
            Next
            Return Chosen
        End Function

        Private Shared Function Search(ByVal Y As Double(), ByVal Kind As HoltWintersKind, ByVal Season As Integer, ByVal FixedAlpha As Double, ByVal FixedBeta As Double, ByVal FixedGamma As Double) As HoltWinters
            Dim Alphas As Double() = If(FixedAlpha > 0, {FixedAlpha}, Grid)
            Dim Betas As Double() = If(Kind = HoltWintersKind.Level, {0.0}, If(FixedBeta > 0, {FixedBeta}, Grid))
            Dim Gammas As Double() = If(Kind <> HoltWintersKind.Seasonal, {0.0}, If(FixedGamma > 0, {FixedGamma}, Grid))
            Dim BestModel As HoltWinters = SearchGrid(Y, Kind, Season, Alphas, Betas, Gammas)
            ' Refines around the best grid point, in steps of 0.025.
            Dim Around = Function(Value As Double, Fixed As Double, Used As Boolean) As Double()
                             If Not Used OrElse Fixed > 0 Then Return {Value}
                             Dim Steps As New List(Of Double)
                             For d As Integer = -3 To 3
                                 Dim v As Double = Value + d * 0.025
                                 If v > 0.001 AndAlso v < 0.999 Then Steps.Add(v)
                             Next
                             Return Steps.ToArray()
                         End Function
            Dim Refined As HoltWinters = SearchGrid(Y, Kind, Season, Around(BestModel.Alpha, FixedAlpha, True),
                                                    Around(BestModel.Beta, FixedBeta, Kind <> HoltWintersKind.Level),
                                                    Around(BestModel.Gamma, FixedGamma, Kind = HoltWintersKind.Seasonal))
            If Refined.SSE < BestModel.SSE Then BestModel = Refined
            Return BestModel
        End Function

        Private Shared Function SearchGrid(ByVal Y As Double(), ByVal Kind As HoltWintersKind, ByVal Season As Integer, ByVal Alphas As Double(), ByVal Betas As Double(), ByVal Gammas As Double()) As HoltWinters
            Dim BestModel As HoltWinters = Nothing
            For Each a As Double In Alphas
                For Each b As Double In Betas
                    For Each g As Double In Gammas
                        Dim Model As HoltWinters = Fit(Y, Kind, Season, a, b, g)
                        If IsNothing(BestModel) OrElse Model.SSE < BestModel.SSE Then BestModel = Model
                    Next
                Next
            Next
            Return BestModel
        End Function

        Private Sub Run()
            Dim N As Integer = Y.Length
            Dim m As Integer = Season
            ReDim Fitted(N - 1), LevelHist(N - 1), TrendHist(N - 1), SeasonHist(N - 1)
            For t As Integer = 0 To N - 1
                Fitted(t) = Double.NaN
            Next
            Dim Level As Double, Trend As Double = 0
            Dim Seasonals(Math.Max(m, 1) - 1) As Double
            Select Case Kind
                Case HoltWintersKind.Seasonal
                    Dim First As Double = 0, Second As Double = 0
                    For j As Integer = 0 To m - 1
                        First += Y(j)
                        Second += Y(m + j)
                    Next
                    First /= m : Second /= m
                    Level = First
                    Trend = (Second - First) / m
                    For j As Integer = 0 To m - 1
                        Seasonals(j) = Y(j) - (First + (j - (m - 1) / 2.0) * Trend)
                        SeasonHist(j) = Seasonals(j)
                    Next
                    ' The level stands at the last period of the first season.
                    Level = First + ((m - 1) / 2.0) * Trend
                    FitStart = m
                Case HoltWintersKind.Trend
                    Level = Y(0)
                    Trend = Y(1) - Y(0)
                    FitStart = 1
                Case Else
                    Level = Y(0)
                    FitStart = If(N > 1, 1, 0)
                    If N = 1 Then Fitted(0) = Y(0)
            End Select
            If FitStart > 0 Then
                LevelHist(FitStart - 1) = Level
                TrendHist(FitStart - 1) = Trend
            End If
            SSE = 0
            Dim Count As Integer = 0
            For t As Integer = FitStart To N - 1
                If FitStart = 0 Then Exit For
                Dim s As Double = If(Kind = HoltWintersKind.Seasonal, Seasonals(t Mod m), 0)
                Fitted(t) = Level + Trend + s
                Dim e As Double = Y(t) - Fitted(t)
                SSE += e * e
                Count += 1
                Dim NewLevel As Double = Alpha * (Y(t) - s) + (1 - Alpha) * (Level + Trend)
                If Kind <> HoltWintersKind.Level Then Trend = Beta * (NewLevel - Level) + (1 - Beta) * Trend
                If Kind = HoltWintersKind.Seasonal Then
                    Seasonals(t Mod m) = Gamma * (Y(t) - NewLevel) + (1 - Gamma) * s
                    SeasonHist(t) = Seasonals(t Mod m)
                End If
                Level = NewLevel
                LevelHist(t) = Level
                TrendHist(t) = Trend
            Next
            Sigma = If(Count > 0, Math.Sqrt(SSE / Count), 0)
        End Sub

        ''' <summary>The forecast of period Target made at the end of period Origin.</summary>
        Private Function ForecastFrom(ByVal Origin As Integer, ByVal Target As Integer) As Double
            Dim Steps As Integer = Target - Origin
            Dim Value As Double = LevelHist(Origin) + Steps * TrendHist(Origin)
            If Kind = HoltWintersKind.Seasonal Then
                ' The latest seasonal state of the same slot known at Origin.
                Dim k As Integer = CInt(Math.Ceiling(Steps / CDbl(Season)))
                Value += SeasonHist(Target - k * Season)
            End If
            Return Value
        End Function

        ''' <summary>Forecasts of the Horizon periods after the history.</summary>
        Public Function Forecast(ByVal Horizon As Integer) As Double()
            Dim Result(Math.Max(Horizon, 0) - 1) As Double
            Dim N As Integer = Y.Length
            If N = 0 Then Return Result
            Dim Last As Integer = N - 1
            If FitStart = 0 Then
                For i As Integer = 0 To Horizon - 1
                    Result(i) = Y(0)
                Next
                Return Result
            End If
            For i As Integer = 1 To Horizon
                Result(i - 1) = ForecastFrom(Last, Last + i)
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Half-widths of the prediction intervals at ConfidencePct (two-sided), from the
        ''' one-step error and the additive model's error growth with the horizon.
        ''' </summary>
        Public Function IntervalOffsets(ByVal Horizon As Integer, ByVal ConfidencePct As Double) As Double()
            Dim Result(Math.Max(Horizon, 0) - 1) As Double
            Dim Pct As Double = If(ConfidencePct > 0 AndAlso ConfidencePct < 100, ConfidencePct, 95)
            Dim z As Double = MathNet.Numerics.Distributions.Normal.InvCDF(0, 1, 1 - (1 - Pct / 100) / 2)
            Dim Variance As Double = 1
            For h As Integer = 1 To Horizon
                If h > 1 Then
                    Dim j As Integer = h - 1
                    Dim c As Double = Alpha * (1 + j * Beta)
                    If Kind = HoltWintersKind.Seasonal AndAlso j Mod Season = 0 Then c += Gamma * (1 - Alpha)
                    Variance += c * c
                End If
                Result(h - 1) = z * Sigma * Math.Sqrt(Variance)
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Errors by horizon measured on the history: for each h the forecasts made h periods
        ''' ahead from every origin are compared with what was observed. MASE scales the mean
        ''' absolute error by that of the seasonal naive forecast (the naive one without season).
        ''' A horizon the history is too short for takes the last value measured.
        ''' </summary>
        Public Sub HorizonErrors(ByVal Horizon As Integer, ByRef MAE As Double(), ByRef MAPE As Double(), ByRef MASE As Double())
            Dim N As Integer = Y.Length
            ReDim MAE(Math.Max(Horizon, 0) - 1), MAPE(Math.Max(Horizon, 0) - 1), MASE(Math.Max(Horizon, 0) - 1)
            Dim Lag As Integer = If(Kind = HoltWintersKind.Seasonal, Season, 1)
            Dim Scale As Double = 0, ScaleCount As Integer = 0
            For t As Integer = Lag To N - 1
                Scale += Math.Abs(Y(t) - Y(t - Lag))
                ScaleCount += 1
            Next
            Scale = If(ScaleCount > 0 AndAlso Scale > 0, Scale / ScaleCount, 1)
            Dim LastMae As Double = Double.NaN, LastMape As Double = Double.NaN
            For h As Integer = 1 To Horizon
                Dim SumAbs As Double = 0, SumPct As Double = 0
                Dim Count As Integer = 0, PctCount As Integer = 0
                If FitStart > 0 Then
                    For Origin As Integer = FitStart - 1 To N - 1 - h
                        Dim e As Double = Math.Abs(Y(Origin + h) - ForecastFrom(Origin, Origin + h))
                        SumAbs += e
                        Count += 1
                        If Y(Origin + h) <> 0 Then
                            SumPct += e / Math.Abs(Y(Origin + h)) * 100
                            PctCount += 1
                        End If
                    Next
                End If
                If Count > 0 Then LastMae = SumAbs / Count
                If PctCount > 0 Then LastMape = SumPct / PctCount
                MAE(h - 1) = LastMae
                MAPE(h - 1) = LastMape
                MASE(h - 1) = LastMae / Scale
            Next
        End Sub

        ''' <summary>
        ''' Periods whose one-step error exceeds Threshold standard errors, grouped into runs of
        ''' consecutive periods.
        ''' </summary>
        Public Function OutlierRuns(ByVal Threshold As Double) As List(Of List(Of Integer))
            Dim Runs As New List(Of List(Of Integer))
            If Sigma <= 0 Then Return Runs
            Dim Current As List(Of Integer) = Nothing
            For t As Integer = FitStart To Y.Length - 1
                If Not Double.IsNaN(Fitted(t)) AndAlso Math.Abs(Y(t) - Fitted(t)) > Threshold * Sigma Then
                    If IsNothing(Current) Then
                        Current = New List(Of Integer)
                        Runs.Add(Current)
                    End If
                    Current.Add(t)
                Else
                    Current = Nothing
                End If
            Next
            Return Runs
        End Function

        ''' <summary>Periods per year of a sampling, the season length (1 for none).</summary>
        Public Shared Function SeasonOf(ByVal Sampling As BoardSharedStructures.TsSamplingEnum) As Integer
            Select Case Sampling
                Case BoardSharedStructures.TsSamplingEnum.Month : Return 12
                Case BoardSharedStructures.TsSamplingEnum.Quarter, BoardSharedStructures.TsSamplingEnum.Trimester : Return 4
                Case BoardSharedStructures.TsSamplingEnum.Semester : Return 2
                Case BoardSharedStructures.TsSamplingEnum.Week : Return 52
                Case Else : Return 1
            End Select
        End Function
    End Class

End Namespace
