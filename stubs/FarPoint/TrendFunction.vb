' Part of the stand-in for the FarPoint Spread sheet model: the TREND sheet function (least squares line through known y and x values, read at a new x), which NPOI's formula evaluator lacks and gets registered with it.
Imports NPOI.SS.Formula.Eval

Namespace Global.FarPoint.Win.Spread.Model

    ''' <summary>
    ''' TREND(known_y, [known_x], [new_x], [const]) for one independent variable and one new x;
    ''' known_x defaults to 1..n, new_x to n + 1, const (fit a constant term) to TRUE.
    ''' </summary>
    Friend NotInheritable Class TrendFunction
        Implements NPOI.SS.Formula.Functions.Function

        Private Shared ReadOnly _registered As Boolean = Register()

        ''' <summary>
        ''' Makes sure TREND is known to the evaluator; True when it is.
        ''' </summary>
        Friend Shared Function EnsureRegistered() As Boolean
            Return _registered
        End Function

        Private Shared Function Register() As Boolean
            Try
                NPOI.SS.Formula.WorkbookEvaluator.RegisterFunction("TREND", New TrendFunction())
                Return True
            Catch ex As ArgumentException
                ' A later NPOI that implements TREND itself refuses a second one.
                Return False
            End Try
        End Function

        Public Function Evaluate(args As ValueEval(), srcRowIndex As Integer, srcColumnIndex As Integer) As ValueEval Implements NPOI.SS.Formula.Functions.Function.Evaluate
            Try
                If args.Length < 1 OrElse args.Length > 4 Then Return ErrorEval.VALUE_INVALID
                Dim ys As Double() = Numbers(args(0))
                Dim n As Integer = ys.Length
                Dim xs As Double()
                If args.Length >= 2 AndAlso Not TypeOf args(1) Is MissingArgEval Then
                    xs = Numbers(args(1))
                    If xs.Length <> n Then Return ErrorEval.REF_INVALID
                Else
                    xs = Enumerable.Range(1, n).Select(Function(i) CDbl(i)).ToArray()
                End If
                Dim newX As Double = n + 1
                If args.Length >= 3 AndAlso Not TypeOf args(2) Is MissingArgEval Then
                    Dim nx As Double() = Numbers(args(2))
                    If nx.Length <> 1 Then Return ErrorEval.VALUE_INVALID
                    newX = nx(0)
                End If
                Dim withConstant As Boolean = True
                If args.Length = 4 AndAlso Not TypeOf args(3) Is MissingArgEval Then
                    withConstant = OperandResolver.CoerceValueToBoolean(OperandResolver.GetSingleValue(args(3), srcRowIndex, srcColumnIndex), False)
                End If
                If n = 0 Then Return ErrorEval.VALUE_INVALID

                Dim slope, intercept As Double
                If withConstant Then
                    Dim xMean As Double = xs.Average()
                    Dim yMean As Double = ys.Average()
                    Dim sxy, sxx As Double
                    For i = 0 To n - 1
                        sxy += (xs(i) - xMean) * (ys(i) - yMean)
                        sxx += (xs(i) - xMean) * (xs(i) - xMean)
                    Next
                    ' All x equal: the best line is flat at the mean.
                    slope = If(sxx = 0, 0.0, sxy / sxx)
                    intercept = yMean - slope * xMean
                Else
                    Dim sxy, sxx As Double
                    For i = 0 To n - 1
                        sxy += xs(i) * ys(i)
                        sxx += xs(i) * xs(i)
                    Next
                    If sxx = 0 Then Return ErrorEval.DIV_ZERO
                    slope = sxy / sxx
                End If
                Return New NumberEval(intercept + slope * newX)
            Catch ex As EvaluationException
                Return ex.GetErrorEval()
            End Try
        End Function

        ''' <summary>
        ''' The numbers of a range, a reference or a single value; text or blank cells in a range
        ''' make the arguments invalid.
        ''' </summary>
        Private Shared Function Numbers(ByVal arg As ValueEval) As Double()
            Dim result As New List(Of Double)
            If TypeOf arg Is AreaEval Then
                Dim area As AreaEval = CType(arg, AreaEval)
                For r = 0 To area.Height - 1
                    For c = 0 To area.Width - 1
                        result.Add(ToNumber(area.GetRelativeValue(r, c)))
                    Next
                Next
            ElseIf TypeOf arg Is RefEval Then
                Dim ref As RefEval = CType(arg, RefEval)
                result.Add(ToNumber(ref.GetInnerValueEval(ref.FirstSheetIndex)))
            Else
                result.Add(ToNumber(arg))
            End If
            Return result.ToArray()
        End Function

        Private Shared Function ToNumber(ByVal v As ValueEval) As Double
            If TypeOf v Is NumberEval Then Return CType(v, NumberEval).NumberValue
            If TypeOf v Is ErrorEval Then Throw New EvaluationException(CType(v, ErrorEval))
            If TypeOf v Is StringEval Then
                Dim d As Double? = OperandResolver.ParseDouble(CType(v, StringEval).StringValue)
                If d.HasValue Then Return d.Value
            End If
            Throw EvaluationException.InvalidValue()
        End Function

    End Class

End Namespace
