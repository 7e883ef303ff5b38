' Parses a one-variable expression in x into a tree, differentiates it twice by rule, and returns
' an Italian text report with domain conditions, the rules applied and both derivatives. Study is
' the entry point: it resets the shared cursor pos and the steps log, then runs the
' recursive-descent parser Expr, Term, Unary, Power and Atom over src. It then calls Diff and
' Simplify, and finally Conditions on the parsed tree. Diff appends a rule description to steps as
' it recurses, so Study copies and clears that list between the first and the second derivative.
' Derivative trees reuse nodes of the tree they came from rather than copying them.
Imports System.Globalization, System.Text

''' <summary>
''' Motore simbolico per derivazioni esatte con log delle regole.
''' Non è un risolutore di equazioni o limiti.
''' </summary>
Public NotInheritable Class SymbolicEngine
  ''' <summary>
  ''' Operation is "num", "var", "neg", "func" or a binary operator symbol; Val holds the literal,
  ''' the variable name or the function name. The "neg" and "func" nodes use only Left.
  ''' </summary>
  Private NotInheritable Class ExpressionNode
    Public Operation, Val As String
    Public Left, Right As ExpressionNode
    Public Sub New(kind As String, Optional left As ExpressionNode = Nothing, Optional right As ExpressionNode = Nothing, Optional literal As String = "")
      Operation = kind : Me.Left = left : Me.Right = right : Val = literal
    End Sub
    Public Overrides Function ToString() As String
      Select Case Operation
        Case "num", "var" : Return Val
        Case "neg" : Return "(-" & Left.ToString & ")"
        Case "func" : Return Val & "(" & Left.ToString & ")"
        ' Every binary node is fully parenthesised, so x*2+1 prints as ((x*2)+1).
        Case Else : Return "(" & Left.ToString & Operation & Right.ToString & ")"
      End Select
    End Function
  End Class
  Private ReadOnly src As String
  ''' <summary>
  ''' Parser cursor into src, shared by all parsing methods and reset only by Study.
  ''' </summary>
  Private pos As Integer
  Private ReadOnly steps As New List(Of String)

  Public Sub New(expression As String)
    ' Normalises symbols before parsing, so "2,5" reads as 2.5. Functions take a single argument,
    ' so the comma is never needed as a separator.
    src = expression.Replace("π", "pi").Replace("×", "*").Replace("÷", "/").Replace(",", ".").Trim
  End Sub
  Private Sub Spaces()
    While pos < src.Length AndAlso Char.IsWhiteSpace(src(pos)) : pos += 1 : End While
  End Sub
  ''' <summary>
  ''' Skips whitespace first, then consumes the character only if it matches.
  ''' </summary>
  Private Function Eat(ch As Char) As Boolean
    Spaces() : If pos < src.Length AndAlso src(pos) = ch Then pos += 1 : Return True
    Return False
  End Function
  ''' <summary>
  ''' The loop builds left-associative trees, so a-b-c becomes ((a-b)-c); Term does the same for *
  ''' and /.
  ''' </summary>
  Private Function Expr() As ExpressionNode
    Dim n = Term()
    Do
      If Eat("+"c) Then
        n = New ExpressionNode("+", n, Term())
      ElseIf Eat("-"c) Then
        n = New ExpressionNode("-", n, Term())
      Else
        Exit Do
      End If
    Loop
    Return n
  End Function
  Private Function Term() As ExpressionNode
    Dim n = Unary()
    Do
      If Eat("*"c) Then
        n = New ExpressionNode("*", n, Unary())
      ElseIf Eat("/"c) Then
        n = New ExpressionNode("/", n, Unary())
      Else
        Exit Do
      End If
    Loop
    Return n
  End Function
  Private Function Unary() As ExpressionNode
    If Eat("+"c) Then Return Unary()
    ' Unary minus wraps Power, so -x^2 parses as neg(x^2), not (-x)^2.
    If Eat("-"c) Then Return New ExpressionNode("neg", Unary())
    Return Power()
  End Function
  Private Function Power() As ExpressionNode
    Dim n = Atom()
    ' The exponent is read through Unary, so x^-1 is accepted and 2^3^2 nests as 2^(3^2).
    If Eat("^"c) Then n = New ExpressionNode("^", n, Unary())
    Return n
  End Function
  Private Function Atom() As ExpressionNode
    If Eat("("c) Then
      Dim n = Expr() : If Not Eat(")"c) Then Throw New ArgumentException("Parentesi mancante")
      Return n
    End If
    Spaces()
    Dim start = pos
    ' A run of digits and dots forms a number. In "2x" only 2 is taken; the leftover x then makes
    ' Study throw.
    While pos < src.Length AndAlso (Char.IsDigit(src(pos)) OrElse src(pos) = "."c) : pos += 1 : End While
    If pos > start Then Return New ExpressionNode("num", literal:=src.Substring(start, pos - start))
    start = pos
    While pos < src.Length AndAlso Char.IsLetterOrDigit(src(pos)) : pos += 1 : End While
    If pos = start Then Throw New ArgumentException("Espressione non valida alla posizione " & (pos + 1).ToString)
    Dim name = src.Substring(start, pos - start).ToLowerInvariant
    If name = "x" Then Return New ExpressionNode("var", literal:="x")
    ' Names are lowercased. The constants pi and e become num nodes whose Val does not parse as a
    ' number, so IsNum and constant folding leave them symbolic.
    If name = "pi" OrElse name = "e" Then Return New ExpressionNode("num", literal:=name)
    ' Any other name must be followed by a parenthesised argument. Unknown names still parse, and
    ' Diff rejects them later.
    If Not Eat("("c) Then Throw New ArgumentException("Manca ( dopo " & name)
    Dim arg = Expr() : If Not Eat(")"c) Then Throw New ArgumentException("Manca ) dopo " & name)
    Return New ExpressionNode("func", arg, literal:=name)
  End Function

  Private Shared Function Num(v As String) As ExpressionNode
    Return New ExpressionNode("num", literal:=v)
  End Function
  Private Shared Function Bin(op As String, a As ExpressionNode, b As ExpressionNode) As ExpressionNode
    Return New ExpressionNode(op, a, b)
  End Function
  ''' <summary>
  ''' Matches only num nodes whose literal parses, with the invariant culture, to exactly v; "pi"
  ''' and "e" never match.
  ''' </summary>
  Private Shared Function IsNum(n As ExpressionNode, v As Double) As Boolean
    If n.Operation <> "num" Then Return False
    Dim x As Double
    Return Double.TryParse(n.Val, NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso x = v
  End Function

  ''' <summary>
  ''' Simplifies bottom-up into new nodes. Diff builds results from nodes of the tree it
  ''' differentiates, so those shared subtrees are left as they are.
  ''' </summary>
  Private Shared Function Simplify(n As ExpressionNode) As ExpressionNode
    If n Is Nothing Then Return Nothing
    If n.Operation = "num" OrElse n.Operation = "var" Then Return n
    ' Rebuilds the node from simplified children. For neg and func nodes Right is Nothing, which
    ' Simplify returns unchanged.
    n = New ExpressionNode(n.Operation, Simplify(n.Left), Simplify(n.Right), n.Val)
    If n.Operation = "neg" Then
      If IsNum(n.Left, 0) Then Return Num("0")
      If n.Left.Operation = "neg" Then Return n.Left.Left
    End If
    ' Identity rules are tried in order before any folding. For example, x^0 becomes 1 without
    ' checking whether x can be 0.
    If n.Right IsNot Nothing Then
      If n.Operation = "+" AndAlso IsNum(n.Left, 0) Then Return n.Right
      If n.Operation = "+" AndAlso IsNum(n.Right, 0) Then Return n.Left
      If n.Operation = "-" AndAlso IsNum(n.Right, 0) Then Return n.Left
      If n.Operation = "*" AndAlso (IsNum(n.Left, 0) OrElse IsNum(n.Right, 0)) Then Return Num("0")
      If n.Operation = "*" AndAlso IsNum(n.Left, 1) Then Return n.Right
      If n.Operation = "*" AndAlso IsNum(n.Right, 1) Then Return n.Left
      If n.Operation = "/" AndAlso IsNum(n.Left, 0) Then Return Num("0")
      If n.Operation = "/" AndAlso IsNum(n.Right, 1) Then Return n.Left
      If n.Operation = "^" AndAlso IsNum(n.Right, 0) Then Return Num("1")
      If n.Operation = "^" AndAlso IsNum(n.Right, 1) Then Return n.Left
    End If
    Dim u, v, r As Double
    ' Folds only binary nodes with two numeric literals, formatting the result as G12: 2^3 becomes
    ' "8" and 1/3 becomes "0.333333333333". A zero divisor, or a NaN or infinite result such as
    ' (1-2)^0.5 giving NaN, leaves the node unfolded.
    If n.Left.Operation = "num" AndAlso n.Right IsNot Nothing AndAlso n.Right.Operation = "num" _
       AndAlso Double.TryParse(n.Left.Val, NumberStyles.Float, CultureInfo.InvariantCulture, u) _
       AndAlso Double.TryParse(n.Right.Val, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then
      Select Case n.Operation
        Case "+" : r = u + v
        Case "-" : r = u - v
        Case "*" : r = u * v
        Case "/"
          If v = 0 Then Return n
          r = u / v
        Case "^" : r = u ^ v
        Case Else : Return n
      End Select
      If Not Double.IsNaN(r) AndAlso Not Double.IsInfinity(r) Then Return Num(r.ToString("G12", CultureInfo.InvariantCulture))
    End If
    Return n
  End Function

  Private Function Diff(n As ExpressionNode) As ExpressionNode
    ' Each case calls Diff on its children and simplifies its own result. Rule cases also log one
    ' entry to steps.
    Dim u = n.Left, v = n.Right, du As ExpressionNode, dv As ExpressionNode, r As ExpressionNode
    Select Case n.Operation
      Case "num" : Return Num("0")
      Case "var" : Return Num("1")
      Case "neg" : Return Simplify(New ExpressionNode("neg", Diff(u)))
      Case "+", "-" : Return Simplify(Bin(n.Operation, Diff(u), Diff(v)))
      Case "*"
        ' For x*x this builds ((1*x)+(x*1)), which Simplify reduces to (x+x).
        du = Diff(u) : dv = Diff(v) : r = Bin("+", Bin("*", du, v), Bin("*", u, dv))
        steps.Add("Prodotto: (u·v)' = u'·v + u·v' per " & n.ToString) : Return Simplify(r)
      Case "/"
        du = Diff(u) : dv = Diff(v) : r = Bin("/", Bin("-", Bin("*", du, v), Bin("*", u, dv)), Bin("^", v, Num("2")))
        steps.Add("Quoziente: (u/v)' = (u'·v-u·v')/v² per " & n.ToString) : Return Simplify(r)
      Case "^"
        Dim k As Double
        ' Only a literal numeric exponent uses the power rule. For x^3 the built tree (3*(x^2))*1
        ' simplifies to (3*(x^2)). Exponents such as pi or -2, which parses as a neg node, fall
        ' through to the general rule.
        If v.Operation = "num" AndAlso Double.TryParse(v.Val, NumberStyles.Float, CultureInfo.InvariantCulture, k) Then
          r = Bin("*", Bin("*", Num(v.Val), Bin("^", u, Num((k - 1).ToString("G12", CultureInfo.InvariantCulture)))), Diff(u))
          steps.Add("Potenza: (u^n)' = n·u^(n-1)·u' per " & n.ToString) : Return Simplify(r)
        End If
        ' Reuses n itself as the u^v factor. For 2^x the tree reduces, via 1*ln(2), 0/2 → 0 and
        ' x*0 → 0, to ((2^x)*ln(2)).
        r = Bin("*", n, Bin("+", Bin("*", Diff(v), New ExpressionNode("func", u, literal:="ln")), Bin("*", v, Bin("/", Diff(u), u))))
        steps.Add("Potenza generale: (u^v)' = u^v·[v' ln(u)+v u'/u]") : Return Simplify(r)
      Case "func"
        ' Chain rule: r is the outer derivative evaluated at u, and it is multiplied by du below.
        du = Diff(u)
        Select Case n.Val
          Case "sin" : r = New ExpressionNode("func", u, literal:="cos")
          Case "cos" : r = New ExpressionNode("neg", New ExpressionNode("func", u, literal:="sin"))
          Case "tan" : r = Bin("/", Num("1"), Bin("^", New ExpressionNode("func", u, literal:="cos"), Num("2")))
          ' "log" is differentiated as the natural logarithm.
          Case "ln", "log" : r = Bin("/", Num("1"), u)
          ' ln(10) stays symbolic because Simplify never evaluates functions.
          Case "log10" : r = Bin("/", Num("1"), Bin("*", u, New ExpressionNode("func", Num("10"), literal:="ln")))
          Case "exp" : r = New ExpressionNode("func", u, literal:="exp")
          Case "sqrt" : r = Bin("/", Num("1"), Bin("*", Num("2"), New ExpressionNode("func", u, literal:="sqrt")))
          Case "asin" : r = Bin("/", Num("1"), New ExpressionNode("func", Bin("-", Num("1"), Bin("^", u, Num("2"))), literal:="sqrt"))
          Case "acos" : r = New ExpressionNode("neg", Bin("/", Num("1"), New ExpressionNode("func", Bin("-", Num("1"), Bin("^", u, Num("2"))), literal:="sqrt")))
          Case "atan" : r = Bin("/", Num("1"), Bin("+", Num("1"), Bin("^", u, Num("2"))))
          Case "sinh" : r = New ExpressionNode("func", u, literal:="cosh")
          Case "cosh" : r = New ExpressionNode("func", u, literal:="sinh")
          Case "tanh" : r = Bin("/", Num("1"), Bin("^", New ExpressionNode("func", u, literal:="cosh"), Num("2")))
          ' Written as u/abs(u), which is undefined where u is 0.
          Case "abs" : r = Bin("/", u, New ExpressionNode("func", u, literal:="abs"))
          Case Else : Throw New NotSupportedException("Derivata simbolica non supportata per " & n.Val)
        End Select
        steps.Add("Catena: [" & n.Val & "(u)]' = [" & n.Val & "]'(u)·u', con u=" & u.ToString)
        Return Simplify(Bin("*", r, du))
    End Select
    ' Reached only for an Operation value that none of the cases handles.
    Throw New NotSupportedException("Operatore non supportato")
  End Function

  ''' <summary>
  ''' Walks the tree in pre-order, adding a readable restriction for each division, power,
  ''' logarithm, root, arcsine or arccosine and tangent it finds. Repeats are removed later by
  ''' Study.
  ''' </summary>
  Private Sub Conditions(n As ExpressionNode, items As List(Of String))
    If n Is Nothing Then Return
    Select Case n.Operation
      Case "/" : items.Add(n.Right.ToString & " ≠ 0")
      Case "^"
        Dim k As Double
        ' Only a literal exponent is checked. x^0.5 adds "x ≥ 0" and x^-1 is a neg node, so it
        ' adds nothing; x^(1/2) is a "/" node and also adds nothing.
        If n.Right.Operation = "num" AndAlso Double.TryParse(n.Right.Val, NumberStyles.Float, CultureInfo.InvariantCulture, k) Then
          If k < 0 Then items.Add(n.Left.ToString & " ≠ 0")
          If k <> Math.Truncate(k) Then items.Add(n.Left.ToString & " ≥ 0 (verificare esponente)")
        End If
      Case "func"
        Select Case n.Val
          Case "ln", "log", "log10" : items.Add(n.Left.ToString & " > 0")
          Case "sqrt" : items.Add(n.Left.ToString & " ≥ 0")
          Case "asin", "acos" : items.Add("-1 ≤ " & n.Left.ToString & " ≤ 1")
          Case "tan" : items.Add("cos(" & n.Left.ToString & ") ≠ 0")
        End Select
    End Select
    Conditions(n.Left, items) : Conditions(n.Right, items)
  End Sub
  ''' <summary>Restituisce f(x), condizioni, f', f'' con i passaggi di calcolo.</summary>
  Public Function Study() As String
    ' Resetting here lets Study run again on the same instance.
    pos = 0 : steps.Clear()
    Dim fx = Expr() : Spaces()
    ' The whole input must be consumed; any trailing text is rejected.
    If pos <> src.Length Then Throw New ArgumentException("Espressione non riconosciuta")
    ' The steps list is copied and then cleared, so the second derivative logs only its own rules.
    Dim d1 = Simplify(Diff(fx)), diffSteps = steps.ToList() : steps.Clear()
    ' Differentiates the already simplified first derivative, so the second-derivative steps
    ' describe that reduced tree.
    Dim d2 = Simplify(Diff(d1))
    ' Conditions are collected from f only, not from the derivatives.
    Dim domainItems As New List(Of String) : Conditions(fx, domainItems)

    Dim sb As New StringBuilder
    sb.AppendLine("STUDIO SIMBOLICO - REGOLE E PASSAGGI")
    sb.AppendLine("f(x) = " & fx.ToString) : sb.AppendLine()
    sb.AppendLine("1. CONDIZIONI NECESSARIE DI DOMINIO")
    If domainItems.Count = 0 Then
      sb.AppendLine("Nessuna restrizione elementare individuata (verificare il dominio reale).")
    Else
      ' Distinct keeps the first occurrence of each entry in order.
      For Each v In domainItems.Distinct() : sb.AppendLine("  " & v) : Next
    End If
    sb.AppendLine("Le condizioni vanno risolte e intersecate; non sono il dominio già risolto.") : sb.AppendLine()
    sb.AppendLine("2. DERIVATA PRIMA")
    For Each v In diffSteps.Distinct() : sb.AppendLine("  • " & v) : Next
    sb.AppendLine("f'(x) = " & d1.ToString) : sb.AppendLine()
    sb.AppendLine("3. DERIVATA SECONDA")
    ' Second-derivative steps are capped at 18 distinct entries; first-derivative steps are not
    ' capped.
    For Each v In steps.Distinct().Take(18) : sb.AppendLine("  • " & v) : Next
    sb.AppendLine("f''(x) = " & d2.ToString) : sb.AppendLine()
    sb.AppendLine("4. PASSAGGI SUCCESSIVI DELLO STUDIO")
    sb.AppendLine("  • Risolvere f(x)=0 per le intersezioni con l'asse x.")
    sb.AppendLine("  • Risolvere f'(x)=0 e studiarne il segno per crescenza ed estremi.")
    sb.AppendLine("  • Risolvere f''(x)=0 e studiarne il segno per concavità e flessi.")
    sb.AppendLine("  • Calcolare i limiti ai confini del dominio per gli asintoti.")
    sb.AppendLine("NOTA: derivazione simbolica esatta come formula, semplificazione parziale.")
    sb.AppendLine("Non sono implementati un risolutore simbolico di equazioni e limiti.")
    sb.AppendLine("Per abs(u), la derivata non è definita dove u=0; verificare anche altre singolarità.")
    Return sb.ToString
  End Function
End Class
