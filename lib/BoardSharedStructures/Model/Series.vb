Namespace Global.BoardSharedStructures

    ''' <summary>A time series to forecast, with its sampling and covariates.</summary>
    <Serializable()>
    Public Class SimpleSeries

        Public Property Values As Double()
        Public Property Sampling As SamplingEnum
        Public Property PositiveValues As Boolean
        Public Property Covariates As New List(Of SimpleCovariate)

        Public Sub New()
        End Sub

        Public Sub New(Values As Double(), Sampling As SamplingEnum, PositiveValues As Boolean)
            Me.Values = Values
            Me.Sampling = Sampling
            Me.PositiveValues = PositiveValues
        End Sub

        Public Sub AddCovariate(Covariate As SimpleCovariate)
            Covariates.Add(Covariate)
        End Sub

    End Class

    ''' <summary>A covariate of a series: its values, the lags tried, and whether it is forced in.</summary>
    <Serializable()>
    Public Class SimpleCovariate

        Public Property Values As Double()
        Public Property MinLag As Integer
        Public Property Offset As Integer
        Public Property Forced As Boolean
        Public Property MaxLag As Integer

        Public Sub New()
        End Sub

        Public Sub New(Values As Double(), MinLag As Integer, Offset As Integer, Forced As Boolean, MaxLag As Integer)
            Me.Values = Values
            Me.MinLag = MinLag
            Me.Offset = Offset
            Me.Forced = Forced
            Me.MaxLag = MaxLag
        End Sub

    End Class

    ''' <summary>The result of a forecast: the forecast values, one per period ahead.</summary>
    <Serializable()>
    Public Class ForecastSeries

        Public Property Forecasted As New List(Of Double)

    End Class

End Namespace
