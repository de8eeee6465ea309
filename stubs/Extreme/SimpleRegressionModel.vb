' Stand-in for the Extreme.Statistics simple (one variable) least squares regression.
Namespace Global.Extreme.Statistics

    Public Class SimpleRegressionModel

        Private ReadOnly _y As Double()
        Private ReadOnly _x As Double()
        Private _computed As Boolean
        Private _intercept As Double
        Private _slope As Double
        Private _rSquared As Double

        ''' <summary>
        ''' Fits y = a + b * x over the paired observations (y first, as the callers pass them).
        ''' </summary>
        Public Sub New(ByVal yData As Double(), ByVal xData As Double())
            If yData Is Nothing Then Throw New ArgumentNullException(NameOf(yData))
            If xData Is Nothing Then Throw New ArgumentNullException(NameOf(xData))
            If yData.Length <> xData.Length Then Throw New ArgumentException("The dependent and the independent data differ in length.")
            _y = CType(yData.Clone(), Double())
            _x = CType(xData.Clone(), Double())
        End Sub

        ''' <summary>
        ''' True fits the line through the origin (no constant term).
        ''' </summary>
        Public Property NoIntercept As Boolean

        Public Sub Compute()
            Dim n As Integer = _y.Length
            If n < If(NoIntercept, 1, 2) Then Throw New InvalidOperationException("Too few observations for a regression line: " & n & ".")
            If NoIntercept Then
                Dim sxy, sxx As Double
                For i = 0 To n - 1
                    sxy += _x(i) * _y(i)
                    sxx += _x(i) * _x(i)
                Next
                If sxx = 0 Then Throw New InvalidOperationException("The independent variable is all zero.")
                _intercept = 0.0
                _slope = sxy / sxx
            Else
                Dim xMean As Double = _x.Average()
                Dim yMean As Double = _y.Average()
                Dim sxy, sxx As Double
                For i = 0 To n - 1
                    sxy += (_x(i) - xMean) * (_y(i) - yMean)
                    sxx += (_x(i) - xMean) * (_x(i) - xMean)
                Next
                If sxx = 0 Then Throw New InvalidOperationException("The independent variable is constant.")
                _slope = sxy / sxx
                _intercept = yMean - _slope * xMean
            End If
            ' R squared = 1 - SSE / SST, SST about the mean (about zero without a constant term).
            Dim yBar As Double = If(NoIntercept, 0.0, _y.Average())
            Dim sse, sst As Double
            For i = 0 To n - 1
                Dim r As Double = _y(i) - (_intercept + _slope * _x(i))
                sse += r * r
                sst += (_y(i) - yBar) * (_y(i) - yBar)
            Next
            _rSquared = If(sst > 0, 1.0 - sse / sst, Double.NaN)
            _computed = True
        End Sub

        Public Function GetRegressionLine() As Extreme.Mathematics.Curves.Polynomial
            EnsureComputed()
            Return New Extreme.Mathematics.Curves.Polynomial(_intercept, _slope)
        End Function

        Public ReadOnly Property RSquared As Double
            Get
                EnsureComputed()
                Return _rSquared
            End Get
        End Property

        Private Sub EnsureComputed()
            If Not _computed Then Compute()
        End Sub

    End Class

End Namespace
