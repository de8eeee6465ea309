Imports System.Runtime.CompilerServices
Imports BoardSharedStructures

Namespace Global.BeamCommon

    ''' <summary>What a series looks like, as labeling found it.</summary>
    Friend Enum TsLabel
        TooShort = 0
        Constant = 1
        Intermittent = 2
        Level = 3
        Trend = 4
        Seasonal = 5
    End Enum

    ''' <summary>
    ''' Labels series by their shape (too short, constant, mostly zero, level, trend, seasonal),
    ''' so that a model suited to the shape is built for them. Labels are kept with the series
    ''' objects for as long as they live.
    ''' </summary>
    Public NotInheritable Class LabelingTS

        Private Shared ReadOnly Labels As New ConditionalWeakTable(Of SimpleSeries, StrongBox(Of TsLabel))

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Labels the series; one already labeled keeps its label unless Relabel is set.
        ''' </summary>
        Public Shared Sub Label(ByVal Series As SimpleSeries, ByVal Relabel As Boolean)
            If IsNothing(Series) Then Exit Sub
            Dim Existing As StrongBox(Of TsLabel) = Nothing
            If Labels.TryGetValue(Series, Existing) Then
                If Not Relabel Then Exit Sub
                Labels.Remove(Series)
            End If
            Labels.Add(Series, New StrongBox(Of TsLabel)(Compute(Series)))
        End Sub

        ''' <summary>The series' label, labeling it first when needed.</summary>
        Friend Shared Function GetLabel(ByVal Series As SimpleSeries) As TsLabel
            Dim Existing As StrongBox(Of TsLabel) = Nothing
            If IsNothing(Series) Then Return TsLabel.TooShort
            If Not Labels.TryGetValue(Series, Existing) Then
                Label(Series, False)
                Labels.TryGetValue(Series, Existing)
            End If
            Return Existing.Value
        End Function

        Private Shared Function Compute(ByVal Series As SimpleSeries) As TsLabel
            Dim Y As Double() = SeriesReader.Values(Series)
            If Y.Length < 3 Then Return TsLabel.TooShort
            If Y.All(Function(v) v = Y(0)) Then Return TsLabel.Constant
            If Y.Count(Function(v) v = 0) * 2 > Y.Length Then Return TsLabel.Intermittent
            Dim Model As BeamTSL.HoltWinters = BeamTSL.HoltWinters.Best(Y, SeriesReader.SeasonLength(Series), 0, 0, 0)
            Select Case Model.Kind
                Case BeamTSL.HoltWintersKind.Seasonal : Return TsLabel.Seasonal
                Case BeamTSL.HoltWintersKind.Trend : Return TsLabel.Trend
                Case Else : Return TsLabel.Level
            End Select
        End Function
    End Class

End Namespace
