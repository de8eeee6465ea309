Imports System.Globalization

Namespace Global.EvalBEng

    ''' <summary>The expression syntaxes the evaluator reads.</summary>
    Public Enum eParserSyntax
        ''' <summary>
        ''' Visual Basic operators (+ - * / \ ^ Mod, = &lt;&gt; &lt; &gt; &lt;= &gt;=, And Or Not,
        ''' AndAlso OrElse) together with the grid's functions IF, IIF, AND, OR, NOT and ABS.
        ''' </summary>
        Vb = 0
    End Enum

    ''' <summary>A named variable of an evaluator, numeric.</summary>
    Public Class EvalVariable
        Public ReadOnly Property Name As String
        Friend Number As Double

        Public Sub New(ByVal name As String, ByVal value As Object, ByVal description As String, ByVal variableType As Type)
            Me.Name = name
            Me.Value = value
        End Sub

        Public Property Value As Object
            Get
                Return Number
            End Get
            Set(ByVal v As Object)
                Number = ToNumber(v)
            End Set
        End Property

        Friend Shared Function ToNumber(ByVal v As Object) As Double
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0.0#
            If TypeOf v Is Double Then Return DirectCast(v, Double)
            If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), 1.0#, 0.0#)
            If TypeOf v Is Date Then Return DirectCast(v, Date).ToOADate()
            If TypeOf v Is String Then
                Dim d As Double
                If Double.TryParse(DirectCast(v, String), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
                Return 0.0#
            End If
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' A parsed expression. Value computes it with the variables' current values; comparisons and
    ''' logical operators give 1 for true and 0 for false, any non-zero number counts as true, and
    ''' a division by zero gives 0.
    ''' </summary>
    Public MustInherit Class opCode
        Public ReadOnly Property Value As Double
            Get
                Return Eval()
            End Get
        End Property

        Friend MustOverride Function Eval() As Double
    End Class

    ''' <summary>
    ''' Parses expressions over named numeric variables into opCode trees. Variables are added
    ''' before Parse and their values set before reading an opCode's Value.
    ''' </summary>
    Public Class Evaluator

        Private ReadOnly _variables As Dictionary(Of String, EvalVariable)

        Public Sub New(ByVal syntax As eParserSyntax, ByVal caseSensitive As Boolean)
            _variables = New Dictionary(Of String, EvalVariable)(If(caseSensitive, StringComparer.Ordinal, StringComparer.OrdinalIgnoreCase))
        End Sub

        Public Sub AddVariable(ByVal variable As EvalVariable)
            _variables(variable.Name) = variable
        End Sub

        ''' <summary>Sets a variable's value; a name not yet known is added.</summary>
        Public Sub SetVariable(ByVal name As String, ByVal value As Object)
            Dim v As EvalVariable = Nothing
            If _variables.TryGetValue(name, v) Then
                v.Number = EvalVariable.ToNumber(value)
            Else
                _variables(name) = New EvalVariable(name, value, name, GetType(Double))
            End If
        End Sub

        ''' <summary>
        ''' Parses the expression; Nothing when it is not well formed or uses an unknown name. With foldConstants, parts without variables are computed once here.
        ''' </summary>
        Public Function Parse(ByVal expression As String, Optional ByVal foldConstants As Boolean = True) As opCode
            Try
                Dim p As New Parser(expression, _variables, foldConstants)
                Return p.ParseAll()
            Catch ex As EvalSyntaxException
                Return Nothing
            End Try
        End Function

    End Class

    Friend Class EvalSyntaxException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
