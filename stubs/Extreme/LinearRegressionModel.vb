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
                sse = ResidualSumOfSquares(columns, y)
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
        ''' The residual sum of squares of the least squares fit, solved by QR. Collinear columns throw.
        ''' </summary>
        Private Shared Function ResidualSumOfSquares(ByVal columns As List(Of Double()), ByVal y As Double()) As Double
            Dim p As Integer = columns.Count
            Dim n As Integer = y.Length
            If n < p Then Throw New InvalidOperationException("Too few observations (" & n & ") for " & p & " coefficients.")
            Dim x = MathNet.Numerics.LinearAlgebra.Matrix(Of Double).Build.DenseOfColumnArrays(columns)
            Dim yv = MathNet.Numerics.LinearAlgebra.Vector(Of Double).Build.DenseOfArray(y)
            Dim qr = x.QR()
            Dim diagonal = qr.R.Diagonal().PointwiseAbs()
            If diagonal.Minimum() <= diagonal.Maximum() * 0.000001 Then Throw New InvalidOperationException("The independent variables are collinear.")
            Dim residuals = yv - x * qr.Solve(yv)
            Return residuals.DotProduct(residuals)
        End Function

        Private Sub EnsureComputed()
            If Not _computed Then Compute()
        End Sub

    End Class

End Namespace
