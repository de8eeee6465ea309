' Turns an expression string into an opCode tree in two passes. The constructor first splits the
' whole text into tokens, ending with an EndOfText token. ParseAll then walks them with one method
' per precedence level: OrExpr (loosest), AndExpr, NotExpr, the Binary levels, Unary, Power and
' Primary (tightest). Each level moves the shared cursor _i past what it consumes and hands its
' node up to its caller. Composite nodes pass through Make, which folds all-constant operands into
' a ConstNode when folding is on. A syntax error throws EvalSyntaxException carrying a 1-based
' position, and Evaluator.Parse turns that into Nothing.
Imports System.Globalization

Namespace Global.EvalBEng

    Friend Enum TokKind
        Number
        Name
        Op
        LParen
        RParen
        Comma
        EndOfText
    End Enum

    ''' <summary>
    ''' Pos is the 0-based index of the token's first character; error messages add 1 to it. Number
    ''' is set only for Number tokens.
    ''' </summary>
    Friend Structure Token
        Public Kind As TokKind
        Public Text As String
        Public Number As Double
        Public Pos As Integer
    End Structure

    ''' <summary>Recursive-descent parser of the Visual Basic expression syntax.</summary>
    Friend Class Parser

        Private ReadOnly _tokens As New List(Of Token)
        ''' <summary>
        ''' Index of the current token. Nothing consumes the final EndOfText token, so the index
        ''' never moves past it and Cur stays in range.
        ''' </summary>
        Private _i As Integer
        ''' <summary>
        ''' The evaluator's own dictionary: names resolve with its comparer, so case sensitivity
        ''' follows the Evaluator's setting.
        ''' </summary>
        Private ReadOnly _vars As Dictionary(Of String, EvalVariable)
        Private ReadOnly _fold As Boolean

        Public Sub New(ByVal text As String, ByVal vars As Dictionary(Of String, EvalVariable), ByVal fold As Boolean)
            _vars = vars
            _fold = fold
            Tokenize(If(text, String.Empty))
        End Sub

        Private Sub Tokenize(ByVal s As String)
            Dim i As Integer = 0
            ' A leading "=", as in "=a+1", is skipped so formula-style text parses as "a+1"; any
            ' later "=" stays the comparison operator.
            If s.TrimStart().StartsWith("=") Then i = s.IndexOf("="c) + 1
            While i < s.Length
                Dim c As Char = s(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                    Dim start As Integer = i
                    ' Digits and dots are gathered freely, so "1.2.3" is read as one token and
                    ' then refused by TryParse below.
                    While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                        i += 1
                    End While
                    ' An exponent is taken only when digits follow: "2e3" is 2000, while in "2e"
                    ' the "e" is left to become a Name token.
                    If i < s.Length AndAlso (s(i) = "E"c OrElse s(i) = "e"c) Then
                        Dim j As Integer = i + 1
                        If j < s.Length AndAlso (s(j) = "+"c OrElse s(j) = "-"c) Then j += 1
                        If j < s.Length AndAlso Char.IsDigit(s(j)) Then
                            i = j
                            While i < s.Length AndAlso Char.IsDigit(s(i))
                                i += 1
                            End While
                        End If
                    End If
                    Dim d As Double
                    If Not Double.TryParse(s.Substring(start, i - start), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                        Throw New EvalSyntaxException("Bad number at " & (start + 1).ToString())
                    End If
                    _tokens.Add(New Token With {.Kind = TokKind.Number, .Number = d, .Text = s.Substring(start, i - start), .Pos = start})
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Dim start As Integer = i
                    While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c)
                        i += 1
                    End While
                    _tokens.Add(New Token With {.Kind = TokKind.Name, .Text = s.Substring(start, i - start), .Pos = start})
                ElseIf c = "("c Then
                    _tokens.Add(New Token With {.Kind = TokKind.LParen, .Text = "(", .Pos = i}) : i += 1
                ElseIf c = ")"c Then
                    _tokens.Add(New Token With {.Kind = TokKind.RParen, .Text = ")", .Pos = i}) : i += 1
                ElseIf c = ","c OrElse c = ";"c Then
                    ' A semicolon is read as a comma, that is, as an argument separator.
                    _tokens.Add(New Token With {.Kind = TokKind.Comma, .Text = ",", .Pos = i}) : i += 1
                ElseIf c = "<"c OrElse c = ">"c Then
                    Dim op As String = c
                    ' The only two-character operators are "<=", ">=" and "<>"; "=<" and "><"
                    ' become two separate tokens.
                    If i + 1 < s.Length AndAlso (s(i + 1) = "="c OrElse (c = "<"c AndAlso s(i + 1) = ">"c)) Then op &= s(i + 1)
                    _tokens.Add(New Token With {.Kind = TokKind.Op, .Text = op, .Pos = i}) : i += op.Length
                ElseIf "+-*/\^=".IndexOf(c) >= 0 Then
                    _tokens.Add(New Token With {.Kind = TokKind.Op, .Text = c, .Pos = i}) : i += 1
                Else
                    Throw New EvalSyntaxException("Unexpected '" & c & "' at " & (i + 1).ToString())
                End If
            End While
            ' This sentinel lets every parsing method read Cur without a bounds check.
            _tokens.Add(New Token With {.Kind = TokKind.EndOfText, .Text = String.Empty, .Pos = s.Length})
        End Sub

        Private ReadOnly Property Cur As Token
            Get
                Return _tokens(_i)
            End Get
        End Property

        Private Function IsOp(ByVal text As String) As Boolean
            Return Cur.Kind = TokKind.Op AndAlso Cur.Text = text
        End Function

        Private Function IsWord(ByVal word As String) As Boolean
            ' After an operand, "Or (" and "And (" are the infix operators; at the start of an
            ' operand, AND( and OR( are read as functions by Primary.
            Return Cur.Kind = TokKind.Name AndAlso String.Equals(Cur.Text, word, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Sub Expect(ByVal kind As TokKind, ByVal what As String)
            If Cur.Kind <> kind Then Throw New EvalSyntaxException("Expected " & what & " at " & (Cur.Pos + 1).ToString())
            _i += 1
        End Sub

        Public Function ParseAll() As opCode
            If Cur.Kind = TokKind.EndOfText Then Throw New EvalSyntaxException("Empty expression")
            Dim n As opCode = OrExpr()
            ' Leftover tokens, as in "a b" or "a)", are rejected rather than ignored.
            If Cur.Kind <> TokKind.EndOfText Then Throw New EvalSyntaxException("Unexpected '" & Cur.Text & "' at " & (Cur.Pos + 1).ToString())
            Return n
        End Function

        ''' <summary>
        ''' Folding example: in "2*3+a" the "*" node has two constants and becomes ConstNode(6),
        ''' while the "+" node has a VarNode operand and stays as it is.
        ''' </summary>
        Private Function Make(ByVal n As opCode) As opCode
            If _fold AndAlso Nodes.AllConstant(n) Then Return New ConstNode(n.Eval())
            Return n
        End Function

        Private Function OrExpr() As opCode
            Dim left As opCode = AndExpr()
            ' Or and OrElse both build the same short-circuiting LogicNode; Xor builds a BinNode
            ' that evaluates both sides. The loop makes these operators left-associative, so a Or
            ' b Xor c is (a Or b) Xor c.
            While IsWord("Or") OrElse IsWord("OrElse") OrElse IsWord("Xor")
                Dim isXor As Boolean = String.Equals(Cur.Text, "Xor", StringComparison.OrdinalIgnoreCase)
                _i += 1
                Dim right As opCode = AndExpr()
                left = Make(If(isXor, CType(New BinNode("xor", left, right), opCode), New LogicNode(False, {left, right})))
            End While
            Return left
        End Function

        Private Function AndExpr() As opCode
            Dim left As opCode = NotExpr()
            ' And and AndAlso build the same node, and it binds tighter than Or, so a Or b And c
            ' means a Or (b And c).
            While IsWord("And") OrElse IsWord("AndAlso")
                _i += 1
                Dim right As opCode = NotExpr()
                left = Make(New LogicNode(True, {left, right}))
            End While
            Return left
        End Function

        Private Function NotExpr() As opCode
            ' Not sits above the comparisons, so Not a = b means Not (a = b). It may repeat, as in
            ' Not Not a.
            If IsWord("Not") Then
                _i += 1
                Return Make(New UnaryNode("not", NotExpr()))
            End If
            Return Binary(0)
        End Function

        ''' <summary>The binary operators below Not, one level a row, from the loosest binding on.</summary>
        Private Shared ReadOnly Levels As String()() = {
            New String() {"=", "<>", "<", ">", "<=", ">="},
            New String() {"+", "-"},
            New String() {"Mod"},
            New String() {"\"},
            New String() {"*", "/"}}

        ''' <summary>
        ''' Each level first parses the next tighter level, then loops while one of its own
        ''' operators follows, which gives left association: 8 - 3 - 2 is (8 - 3) - 2 = 3. Past the
        ''' last level it drops to Unary.
        ''' </summary>
        Private Function Binary(ByVal level As Integer) As opCode
            If level = Levels.Length Then Return Unary()
            Dim left As opCode = Binary(level + 1)
            Dim op As String = LevelOp(level)
            While op IsNot Nothing
                _i += 1
                left = Make(New BinNode(op, left, Binary(level + 1)))
                op = LevelOp(level)
            End While
            Return left
        End Function

        ''' <summary>The operator of the level at the current token (a word in lower case), or Nothing.</summary>
        Private Function LevelOp(ByVal level As Integer) As String
            ' Symbols match through IsOp and "Mod" through IsWord in any case; the word comes back
            ' lower-cased to match BinNode's "mod".
            For Each op As String In Levels(level)
                If IsOp(op) Then Return op
                If IsWord(op) Then Return op.ToLowerInvariant()
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Unary minus sits below the binary levels, so -a * b is (-a) * b, and above Power, so -2
        ''' ^ 2 is -(2 ^ 2) = -4. A unary plus adds no node.
        ''' </summary>
        Private Function Unary() As opCode
            If IsOp("-") Then
                _i += 1
                Return Make(New UnaryNode("-", Unary()))
            End If
            If IsOp("+") Then
                _i += 1
                Return Unary()
            End If
            Return Power()
        End Function

        Private Function Power() As opCode
            Dim left As opCode = Primary()
            ' Powers associate to the left, so 2 ^ 3 ^ 2 is (2 ^ 3) ^ 2 = 64. A sign after "^"
            ' goes through Unary, so 2 ^ -1 gives 0.5.
            While IsOp("^")
                _i += 1
                Dim right As opCode
                If IsOp("-") OrElse IsOp("+") Then
                    right = Unary()
                Else
                    right = Primary()
                End If
                left = Make(New BinNode("^", left, right))
            End While
            Return left
        End Function

        Private Function Primary() As opCode
            Dim t As Token = Cur
            Select Case t.Kind
                Case TokKind.Number
                    _i += 1
                    Return New ConstNode(t.Number)
                Case TokKind.LParen
                    _i += 1
                    Dim inner As opCode = OrExpr()
                    Expect(TokKind.RParen, "')'")
                    ' The inner node is returned without Make because it was already built, and
                    ' folded where possible, inside.
                    Return inner
                Case TokKind.Name
                    _i += 1
                    ' A name followed by "(" is always a function call; this is checked before
                    ' constants and variables.
                    If Cur.Kind = TokKind.LParen Then Return FunctionCall(t)
                    ' True and False are constants even when a variable with that name has been
                    ' added.
                    If String.Equals(t.Text, "True", StringComparison.OrdinalIgnoreCase) Then Return New ConstNode(1.0#)
                    If String.Equals(t.Text, "False", StringComparison.OrdinalIgnoreCase) Then Return New ConstNode(0.0#)
                    Dim v As EvalVariable = Nothing
                    If _vars.TryGetValue(t.Text, v) Then Return New VarNode(v)
                    Throw New EvalSyntaxException("Unknown name '" & t.Text & "' at " & (t.Pos + 1).ToString())
            End Select
            Throw New EvalSyntaxException("Unexpected '" & t.Text & "' at " & (t.Pos + 1).ToString())
        End Function

        Private Function FunctionCall(ByVal name As Token) As opCode
            Expect(TokKind.LParen, "'('")
            Dim args As New List(Of opCode)
            ' Arguments are full expressions, so IF(a > 1 Or b, 2, 3) is allowed; "()" gives an
            ' empty list.
            If Cur.Kind <> TokKind.RParen Then
                args.Add(OrExpr())
                While Cur.Kind = TokKind.Comma
                    _i += 1
                    args.Add(OrExpr())
                End While
            End If
            Expect(TokKind.RParen, "')'")
            ' Names match in any case. The arguments are parsed before the name is checked, so an
            ' unknown function is reported only after its list parses.
            Select Case name.Text.ToUpperInvariant()
                Case "IF", "IIF"
                    If args.Count < 2 OrElse args.Count > 3 Then Throw ArgCount(name)
                    ' With two arguments the false branch is 0: IF(a > 1, 5) gives 0 when a is 1.
                    Return Make(New IfNode(args(0), args(1), If(args.Count = 3, args(2), New ConstNode(0.0#))))
                Case "AND"
                    If args.Count = 0 Then Throw ArgCount(name)
                    Return Make(New LogicNode(True, args.ToArray()))
                Case "OR"
                    If args.Count = 0 Then Throw ArgCount(name)
                    Return Make(New LogicNode(False, args.ToArray()))
                Case "NOT"
                    If args.Count <> 1 Then Throw ArgCount(name)
                    Return Make(New UnaryNode("not", args(0)))
                Case "ABS"
                    If args.Count <> 1 Then Throw ArgCount(name)
                    Return Make(New UnaryNode("abs", args(0)))
            End Select
            Throw New EvalSyntaxException("Unknown function '" & name.Text & "' at " & (name.Pos + 1).ToString())
        End Function

        ''' <summary>
        ''' Returns the exception instead of throwing it, so each caller can write Throw
        ''' ArgCount(name).
        ''' </summary>
        Private Shared Function ArgCount(ByVal name As Token) As EvalSyntaxException
            Return New EvalSyntaxException("Wrong number of arguments to " & name.Text.ToUpperInvariant())
        End Function

    End Class

End Namespace
