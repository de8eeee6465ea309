' Holds the node kinds of a parsed expression tree and the helpers that convert between numbers
' and truth. Each node computes its value by calling Eval on its operands. ConstNode and VarNode
' are leaves, while UnaryNode, IfNode, LogicNode and BinNode are composite. AllConstant inspects a
' composite's operands so the parser can replace the node with a ConstNode. VarNode keeps the
' EvalVariable object itself, so values set on it after parsing are seen at every evaluation.
Namespace Global.EvalBEng

    Friend Module Nodes
        ''' <summary>
        ''' Zero and NaN are false; every other number, including negatives and infinities, is true.
        ''' </summary>
        Friend Function Truth(ByVal d As Double) As Boolean
            Return d <> 0.0# AndAlso Not Double.IsNaN(d)
        End Function

        ''' <summary>
        ''' Comparison and logical nodes turn their Boolean into 1 or 0 here, so their results can
        ''' feed arithmetic, e.g. (a &gt; 1) * 5 gives 5 or 0.
        ''' </summary>
        Friend Function Bool(ByVal b As Boolean) As Double
            Return If(b, 1.0#, 0.0#)
        End Function

        ''' <summary>Whether every operand of a composite node is a constant.</summary>
        Friend Function AllConstant(ByVal n As opCode) As Boolean
            Return Children(n).All(Function(k) TypeOf k Is ConstNode)
        End Function

        ''' <summary>
        ''' Only composite nodes may be passed: anything that is not a BinNode, UnaryNode or IfNode
        ''' is cast to LogicNode. The parser's Make passes only these four kinds.
        ''' </summary>
        Private Function Children(ByVal n As opCode) As opCode()
            If TypeOf n Is BinNode Then Return {DirectCast(n, BinNode).Left, DirectCast(n, BinNode).Right}
            If TypeOf n Is UnaryNode Then Return {DirectCast(n, UnaryNode).Operand}
            If TypeOf n Is IfNode Then Return {DirectCast(n, IfNode).Test, DirectCast(n, IfNode).WhenTrue, DirectCast(n, IfNode).WhenFalse}
            Return DirectCast(n, LogicNode).Items
        End Function
    End Module

    Friend NotInheritable Class ConstNode
        Inherits opCode
        Private ReadOnly _v As Double
        Public Sub New(ByVal v As Double)
            _v = v
        End Sub
        Friend Overrides Function Eval() As Double
            Return _v
        End Function
    End Class

    Friend NotInheritable Class VarNode
        Inherits opCode
        Private ReadOnly _var As EvalVariable
        Public Sub New(ByVal v As EvalVariable)
            _var = v
        End Sub
        Friend Overrides Function Eval() As Double
            ' Reads the variable's Number at each call, so the value set most recently through the
            ' Evaluator is used.
            Return _var.Number
        End Function
    End Class

    ''' <summary>A one-operand operator: "-" negates, "not" and "abs" as named.</summary>
    Friend NotInheritable Class UnaryNode
        Inherits opCode
        Public ReadOnly Op As String
        Public ReadOnly Operand As opCode
        Public Sub New(ByVal op As String, ByVal operand As opCode)
            Me.Op = op : Me.Operand = operand
        End Sub
        ''' <summary>
        ''' Any Op other than "-" and "not" is taken as abs; the parser builds only these three.
        ''' </summary>
        Friend Overrides Function Eval() As Double
            Dim a As Double = Operand.Eval()
            Select Case Op
                Case "-" : Return -a
                Case "not" : Return Bool(Not Truth(a))
            End Select
            Return Math.Abs(a)
        End Function
    End Class

    Friend NotInheritable Class IfNode
        Inherits opCode
        Public ReadOnly Test, WhenTrue, WhenFalse As opCode
        Public Sub New(ByVal test As opCode, ByVal whenTrue As opCode, ByVal whenFalse As opCode)
            Me.Test = test : Me.WhenTrue = whenTrue : Me.WhenFalse = whenFalse
        End Sub
        Friend Overrides Function Eval() As Double
            ' Only the chosen branch is evaluated; the other is never computed.
            Return If(Truth(Test.Eval()), WhenTrue.Eval(), WhenFalse.Eval())
        End Function
    End Class

    ''' <summary>AND (all true) or OR (any true) over its items, stopping at the first that decides.</summary>
    Friend NotInheritable Class LogicNode
        Inherits opCode
        Public ReadOnly IsAnd As Boolean
        Public ReadOnly Items As opCode()
        Public Sub New(ByVal isAnd As Boolean, ByVal items As opCode())
            Me.IsAnd = isAnd : Me.Items = items
        End Sub
        ''' <summary>
        ''' The result is always 1 or 0, never an item's own value: OR(0, 5) gives 1. With no items
        ''' AND would give 1 and OR 0, but the parser never builds an empty node.
        ''' </summary>
        Friend Overrides Function Eval() As Double
            For Each it As opCode In Items
                Dim t As Boolean = Truth(it.Eval())
                If IsAnd AndAlso Not t Then Return 0.0#
                If Not IsAnd AndAlso t Then Return 1.0#
            Next
            Return Bool(IsAnd)
        End Function
    End Class

    Friend NotInheritable Class BinNode
        Inherits opCode
        Public ReadOnly Op As String
        Public ReadOnly Left, Right As opCode
        Public Sub New(ByVal op As String, ByVal left As opCode, ByVal right As opCode)
            Me.Op = op : Me.Left = left : Me.Right = right
        End Sub
        ''' <summary>
        ''' Both operands are evaluated before the operator is chosen, unlike LogicNode and IfNode.
        ''' </summary>
        Friend Overrides Function Eval() As Double
            Dim a As Double = Left.Eval()
            Dim b As Double = Right.Eval()
            Select Case Op
                Case "+" : Return a + b
                Case "-" : Return a - b
                Case "*" : Return a * b
                Case "/" : Return If(b = 0.0#, 0.0#, a / b)
                ' Integer division rounds both operands first, so 7.6 \ 2.4 becomes 8 / 2 = 4, and
                ' 7 \ 2 gives Truncate(3.5) = 3. A divisor that rounds to 0, such as 0.4, gives 0.
                Case "\" : Return If(Math.Round(b) = 0.0#, 0.0#, Math.Truncate(Math.Round(a) / Math.Round(b)))
                ' The remainder keeps the sign of the dividend: 7 mod 3 = 7 - 3*2 = 1 and -7 mod 3
                ' = -7 - 3*(-2) = -1. Operands are not rounded, so 7.5 mod 2 gives 1.5.
                Case "mod" : Return If(b = 0.0#, 0.0#, a - b * Math.Truncate(a / b))
                Case "^" : Return Math.Pow(a, b)
                Case "=" : Return Bool(a = b)
                Case "<>" : Return Bool(a <> b)
                Case "<" : Return Bool(a < b)
                Case ">" : Return Bool(a > b)
                Case "<=" : Return Bool(a <= b)
                Case ">=" : Return Bool(a >= b)
                Case "xor" : Return Bool(Truth(a) Xor Truth(b))
            End Select
            Throw New InvalidOperationException("Unknown operator " & Op)
        End Function
    End Class

End Namespace
