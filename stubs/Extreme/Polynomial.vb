' Stand-in for the Extreme.Mathematics.Curves polynomial returned by the regressions: value and slope at a point.
Namespace Global.Extreme.Mathematics.Curves

    <Serializable()>
    Public Class Polynomial

        Private ReadOnly _coefficients As Double()

        ''' <summary>
        ''' Coefficients from the constant term up: {a, b} is a + b * x.
        ''' </summary>
        Public Sub New(ByVal ParamArray coefficients As Double())
            If coefficients Is Nothing OrElse coefficients.Length = 0 Then
                _coefficients = New Double() {0.0}
            Else
                _coefficients = CType(coefficients.Clone(), Double())
            End If
        End Sub

        Public Function ValueAt(ByVal x As Double) As Double
            ' Horner's rule from the highest power down.
            Dim result As Double = 0.0
            For i = _coefficients.Length - 1 To 0 Step -1
                result = result * x + _coefficients(i)
            Next
            Return result
        End Function

        ''' <summary>
        ''' The first derivative at x.
        ''' </summary>
        Public Function SlopeAt(ByVal x As Double) As Double
            Dim result As Double = 0.0
            For i = _coefficients.Length - 1 To 1 Step -1
                result = result * x + i * _coefficients(i)
            Next
            Return result
        End Function

    End Class

End Namespace
