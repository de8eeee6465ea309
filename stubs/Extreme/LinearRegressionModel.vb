' Stand-in for the Extreme.Statistics multiple linear regression (ordinary least squares).
Imports System.Collections.ObjectModel

Namespace Global.Extreme.Statistics

    Public Class LinearRegressionModel

        Private ReadOnly _dependent As NumericalVariable
        Private ReadOnly _independent As ReadOnlyCollection(Of NumericalVariable)
        Private _computed As Boolean
        Private _standardError As Double
        Private _rSquared As Double
        Private _adjustedRSquared As Double

        ''' <summary>
        ''' Fits the dependent variable on the independent ones; with none, only the constant term
        ''' is fitted.
        ''' </summary>
        Public Sub New(ByVal dependentVariable As NumericalVariable, ByVal ParamArray independentVariables As NumericalVariable())
            If dependentVariable Is Nothing Then Throw New ArgumentNullException(NameOf(dependentVariable))
            Dim vars As New List(Of NumericalVariable)
            If independentVariables IsNot Nothing Then
                For Each v In independentVariables
                    If v Is Nothing Then Throw New ArgumentNullException(NameOf(independentVariables))
                    If v.Data.Length <> dependentVariable.Data.Length Then
                        Throw New ArgumentException("Variable '" & v.Name & "' has " & v.Data.Length & " observations, the dependent variable " & dependentVariable.Data.Length & ".")
                    End If
                    vars.Add(v)
                Next
            End If
            _dependent = dependentVariable
            _independent = vars.AsReadOnly()
            Standardize = True
        End Sub

        Public ReadOnly Property IndependentVariables As ReadOnlyCollection(Of NumericalVariable)
            Get
                Return _independent
            End Get
        End Property

        ''' <summary>
        ''' True fits without a constant term.
        ''' </summary>
        Public Property NoIntercept As Boolean

        ''' <summary>
        ''' True centres and scales each independent variable to unit standard deviation before
        ''' the fit. The fit statistics do not change with it.
        ''' </summary>
        Public Property Standardize As Boolean

        Public Sub Compute()
            Dim y As Double() = _dependent.Data
            Dim n As Integer = y.Length
            Dim columns As New List(Of Double())
            If Not NoIntercept Then
                Dim ones(n - 1) As Double
                For i = 0 To n - 1
                    ones(i) = 1.0
                Next
                columns.Add(ones)
            End If
            For Each v In _independent
                Dim col As Double() = CType(v.Data.Clone(), Double())
                If Standardize AndAlso n > 1 Then
                    Dim mean As Double = col.Average()
                    Dim ss As Double = 0.0
                    For i = 0 To n - 1
                        ss += (col(i) - mean) * (col(i) - mean)
                    Next
                    Dim sd As Double = Math.Sqrt(ss / (n - 1))
                    If sd > 0 Then
                        For i = 0 To n - 1
                            col(i) = (col(i) - mean) / sd
                        Next
                    End If
                End If
                columns.Add(col)
            Next
            Dim p As Integer = columns.Count

            Dim sse As Double
            If p = 0 Then
                For i = 0 To n - 1
                    sse += y(i) * y(i)
                Next
            Else
                Dim beta As Double() = SolveNormalEquations(columns, y)
                For i = 0 To n - 1
                    Dim r As Double = y(i)
                    For j = 0 To p - 1
                        r -= beta(j) * columns(j)(i)
                    Next
                    sse += r * r
                Next
            End If

            ' Total sum of squares about the mean with a constant term, about zero without one.
            Dim sst As Double
            Dim yMean As Double = If(n > 0, y.Average(), 0.0)
            For i = 0 To n - 1
                Dim d As Double = If(NoIntercept, y(i), y(i) - yMean)
                sst += d * d
            Next

            Dim dfResidual As Integer = n - p
            _standardError = If(dfResidual > 0, Math.Sqrt(sse / dfResidual), Double.NaN)
            _rSquared = If(sst > 0, 1.0 - sse / sst, Double.NaN)
            Dim dfTotal As Integer = If(NoIntercept, n, n - 1)
            _adjustedRSquared = If(dfResidual > 0 AndAlso sst > 0, 1.0 - (1.0 - _rSquared) * dfTotal / dfResidual, Double.NaN)
            _computed = True
        End Sub

        ''' <summary>
        ''' The standard error of the regression: the root of the residual sum of squares over the
        ''' residual degrees of freedom. With only the constant term it is the sample standard
        ''' deviation of the dependent variable.
        ''' </summary>
        Public ReadOnly Property StandardError As Double
            Get
                EnsureComputed()
                Return _standardError
            End Get
        End Property

        Public ReadOnly Property AdjustedRSquared As Double
            Get
                EnsureComputed()
                Return _adjustedRSquared
            End Get
        End Property

        ''' <summary>
        ''' Least squares coefficients from (X'X) b = X'y, by Gaussian elimination with partial
        ''' pivoting. Collinear columns throw.
        ''' </summary>
        Private Shared Function SolveNormalEquations(ByVal columns As List(Of Double()), ByVal y As Double()) As Double()
            Dim p As Integer = columns.Count
            Dim n As Integer = y.Length
            If n < p Then Throw New InvalidOperationException("Too few observations (" & n & ") for " & p & " coefficients.")
            Dim a(p - 1, p) As Double
            For r = 0 To p - 1
                For c = 0 To p - 1
                    Dim s As Double = 0.0
                    For i = 0 To n - 1
                        s += columns(r)(i) * columns(c)(i)
                    Next
                    a(r, c) = s
                Next
                Dim sy As Double = 0.0
                For i = 0 To n - 1
                    sy += columns(r)(i) * y(i)
                Next
                a(r, p) = sy
            Next
            Dim scale As Double = 0.0
            For r = 0 To p - 1
                scale = Math.Max(scale, Math.Abs(a(r, r)))
            Next
            For k = 0 To p - 1
                Dim pivot As Integer = k
                For r = k + 1 To p - 1
                    If Math.Abs(a(r, k)) > Math.Abs(a(pivot, k)) Then pivot = r
                Next
                If Math.Abs(a(pivot, k)) <= scale * 0.000000000001 Then Throw New InvalidOperationException("The independent variables are collinear.")
                If pivot <> k Then
                    For c = k To p
                        Dim t As Double = a(k, c) : a(k, c) = a(pivot, c) : a(pivot, c) = t
                    Next
                End If
                For r = k + 1 To p - 1
                    Dim f As Double = a(r, k) / a(k, k)
                    For c = k To p
                        a(r, c) -= f * a(k, c)
                    Next
                Next
            Next
            Dim b(p - 1) As Double
            For r = p - 1 To 0 Step -1
                Dim s As Double = a(r, p)
                For c = r + 1 To p - 1
                    s -= a(r, c) * b(c)
                Next
                b(r) = s / a(r, r)
            Next
            Return b
        End Function

        Private Sub EnsureComputed()
            If Not _computed Then Compute()
        End Sub

    End Class

End Namespace
