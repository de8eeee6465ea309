Imports BoardSharedStructures

Namespace Global.BeamCommon

    ''' <summary>
    ''' Reads a SimpleSeries: its values, its sampling as a season length and its sign rule.
    ''' </summary>
    Friend Module SeriesReader

        Friend Function Values(ByVal Series As SimpleSeries) As Double()
            If IsNothing(Series) OrElse IsNothing(Series.Values) Then Return New Double() {}
            Return Series.Values
        End Function

        Friend Function PositiveValues(ByVal Series As SimpleSeries) As Boolean
            Return Not IsNothing(Series) AndAlso Series.PositiveValues
        End Function

        ''' <summary>Periods per year of the series' sampling, 1 when it has no season.</summary>
        Friend Function SeasonLength(ByVal Series As SimpleSeries) As Integer
            If IsNothing(Series) Then Return 1
            Select Case Series.Sampling
                Case SamplingEnum.MONTHLY : Return 12
                Case SamplingEnum.QUARTERLY : Return 4
                Case SamplingEnum.WEEKLY : Return 52
                Case SamplingEnum.DAILY : Return 7
                Case Else : Return 1
            End Select
        End Function

    End Module

End Namespace
