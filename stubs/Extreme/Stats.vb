' Stand-in for the Extreme.Statistics descriptive statistics used by the engine: the median.
Namespace Global.Extreme.Statistics

    Public NotInheritable Class Stats

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Median of the values; an empty array gives NaN.
        ''' </summary>
        Public Shared Function Median(ByVal data As Double()) As Double
            If data Is Nothing OrElse data.Length = 0 Then Return Double.NaN
            Dim sorted As Double() = CType(data.Clone(), Double())
            Array.Sort(sorted)
            Dim mid As Integer = sorted.Length \ 2
            If sorted.Length Mod 2 = 1 Then Return sorted(mid)
            Return (sorted(mid - 1) + sorted(mid)) / 2.0
        End Function

    End Class

End Namespace
