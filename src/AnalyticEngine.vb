' Parses an expression in x into a ratio of two polynomials and writes an Italian-language study
' of that rational function as text. Polynomials are coefficient arrays where index i holds the
' coefficient of x^i. The constructor normalises the input; Study then resets the cursor and runs
' a recursive-descent parser (Expr, Term, Unary, Power, Atom) that shares the source and index
' fields. Rat arithmetic rests on polynomial Add and Mul. Study derives f' and f'' by the quotient
' rule, finds real roots numerically with RealRoots, and assembles domain, intercepts, sign
' tables, limits, asymptotes, extrema and inflections in a StringBuilder.
Imports System.Globalization
Imports System.Text

Public NotInheritable Class AnalyticEngine
    Private ReadOnly source As String
    ''' <summary>
    ''' Parser cursor into source. Eat, Skip and Atom only ever move it forward, and Study resets it
    ''' to 0 before each parse.
    ''' </summary>
    Private index As Integer
    ''' <summary>
    ''' Shared tolerance for dropping near-zero coefficients, detecting a zero denominator and
    ''' checking that an exponent is an integer.
    ''' </summary>
    Private Const Eps As Double = 0.00000001
    Private ReadOnly ci As CultureInfo = CultureInfo.InvariantCulture

    Public Sub New(ByVal expr As String)
        ' The comma becomes a decimal point, so "2,5" later parses as 2.5 under the invariant
        ' culture. Trim removes only outer whitespace; Skip steps over inner whitespace.
        source = expr.Replace("π", "pi").Replace("×", "*").Replace("÷", "/").Replace(",", ".").Trim()
    End Sub

    Private Sub Skip()
        Do While index < source.Length AndAlso Char.IsWhiteSpace(source(index))
            index += 1
        Loop
    End Sub

    ''' <summary>
    ''' Whitespace is skipped even when there is no match, so tokens may be separated by spaces. The
    ''' character itself is consumed only on a match.
    ''' </summary>
    Private Function Eat(ByVal ch As Char) As Boolean
        Skip()
        If index < source.Length AndAlso source(index) = ch Then
            index += 1
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Drops leading (highest-degree) coefficients below Eps but never index 0, so a zero
    ''' polynomial stays {0}. For example, {1, 2, 1e-10} becomes {1, 2}.
    ''' </summary>
    Private Shared Function Trim(ByVal p As Double()) As Double()
        Dim last As Integer = p.Length - 1
        Do While last > 0 AndAlso Math.Abs(p(last)) < Eps
            last -= 1
        Loop
        Return p.Take(last + 1).ToArray()
    End Function

    ''' <summary>
    ''' The result has the length of the longer operand. With sign = -1 it gives a − b, which Plus
    ''' and the quotient-rule numerators in Study rely on.
    ''' </summary>
    Private Shared Function Add(ByVal a As Double(), ByVal b As Double(), Optional ByVal sign As Double = 1) As Double()
        Dim r(Math.Max(a.Length, b.Length) - 1) As Double
        For i As Integer = 0 To a.Length - 1 : r(i) += a(i) : Next
        For i As Integer = 0 To b.Length - 1 : r(i) += sign * b(i) : Next
        Return Trim(r)
    End Function

    ''' <summary>
    ''' Coefficient convolution: degrees add, so the result length is a.Length + b.Length − 1, and
    ''' the guard caps that degree at 28. Example: {1,1}×{1,-1} gives r(0)=1, r(1)=1−1=0, r(2)=−1,
    ''' so (1+x)(1−x) = {1,0,−1}.
    ''' </summary>
    Private Shared Function Mul(ByVal a As Double(), ByVal b As Double()) As Double()
        If a.Length + b.Length > 30 Then Throw New NotSupportedException("Grado troppo elevato (massimo 28).")
        Dim r(a.Length + b.Length - 2) As Double
        For i As Integer = 0 To a.Length - 1
            For j As Integer = 0 To b.Length - 1
                r(i + j) += a(i) * b(j)
            Next
        Next
        Return Trim(r)
    End Function

    ''' <summary>
    ''' a/b ± c/d = (ad ± cb)/(bd) with no cancellation of common factors. Degrees therefore grow
    ''' with every operation, which is how the Mul cap can be reached.
    ''' </summary>
    Private Shared Function Plus(ByVal a As Rat, ByVal b As Rat, Optional ByVal sign As Double = 1) As Rat
        Return New Rat(Add(Mul(a.Numerator, b.Denominator), Mul(b.Numerator, a.Denominator), sign), Mul(a.Denominator, b.Denominator))
    End Function

    Private Shared Function Times(ByVal a As Rat, ByVal b As Rat) As Rat
        Return New Rat(Mul(a.Numerator, b.Numerator), Mul(a.Denominator, b.Denominator))
    End Function

    ''' <summary>
    ''' Multiplies by the reciprocal. The Rat constructor throws when b's numerator is a constant
    ''' near zero, because the new denominator then trims to a single near-zero coefficient.
    ''' </summary>
    Private Shared Function Divide(ByVal a As Rat, ByVal b As Rat) As Rat
        Return New Rat(Mul(a.Numerator, b.Denominator), Mul(a.Denominator, b.Numerator))
    End Function

    ''' <summary>
    ''' Lowest precedence. The loop makes + and − left-associative, so "1-2-3" is (1−2)−3.
    ''' </summary>
    Private Function Expr() As Rat
        Dim value As Rat = Term()
        Do
            If Eat("+"c) Then
                value = Plus(value, Term(), 1)
            ElseIf Eat("-"c) Then
                value = Plus(value, Term(), -1)
            Else
                Exit Do
            End If
        Loop
        Return value
    End Function

    ''' <summary>
    ''' Same left-associative loop for * and /, binding tighter than + and −.
    ''' </summary>
    Private Function Term() As Rat
        Dim value As Rat = Unary()
        Do
            If Eat("*"c) Then
                value = Times(value, Unary())
            ElseIf Eat("/"c) Then
                value = Divide(value, Unary())
            Else
                Exit Do
            End If
        Loop
        Return value
    End Function

    ''' <summary>
    ''' Unary minus multiplies by the constant −1. Because Unary wraps Power, "-x^2" is −(x^2).
    ''' </summary>
    Private Function Unary() As Rat
        If Eat("+"c) Then Return Unary()
        If Eat("-"c) Then Return Times(New Rat(New Double() {-1}, New Double() {1}), Unary())
        Return Power()
    End Function

    ''' <summary>
    ''' The exponent is read through Unary, so Power recurses and ^ is right-associative: x^2^3 is
    ''' x^8. The exponent must reduce to a constant whose value lies within Eps of an integer from 0
    ''' to 12. It is applied by repeated multiplication starting from 1, so x^0 gives 1.
    ''' </summary>
    Private Function Power() As Rat
        Dim result As Rat = Atom()
        If Eat("^"c) Then
            Dim exp As Rat = Unary()
            If exp.Numerator.Length <> 1 OrElse exp.Denominator.Length <> 1 Then Throw New NotSupportedException("Esponenti variabili non supportati dall'analisi razionale.")
            Dim n As Double = exp.Numerator(0) / exp.Denominator(0)
            If n < 0 OrElse n > 12 OrElse Math.Abs(n - Math.Round(n)) > Eps Then Throw New NotSupportedException("Sono ammessi esponenti interi da 0 a 12.")
            Dim acc As New Rat(New Double() {1}, New Double() {1})
            For i As Integer = 1 To CInt(n)
                acc = Times(acc, result)
            Next
            Return acc
        End If
        Return result
    End Function

    ''' <summary>
    ''' A number, x or a parenthesised expression. There is no implicit multiplication: in "2x",
    ''' Atom returns 2, nothing consumes the x, and Study then throws at its position.
    ''' </summary>
    Private Function Atom() As Rat
        If Eat("("c) Then
            Dim value As Rat = Expr()
            If Not Eat(")"c) Then Throw New ArgumentException("Parentesi chiusa mancante.")
            Return value
        End If
        Skip()
        Dim start As Integer = index
        ' Digits and dots are gathered greedily. A run such as "1.2.3" reaches Double.Parse as-is,
        ' and Double.Parse rejects it with a FormatException.
        Do While index < source.Length AndAlso (Char.IsDigit(source(index)) OrElse source(index) = "."c)
            index += 1
        Loop
        If index > start Then
            Dim number As Double = Double.Parse(source.Substring(start, index - start), ci)
            Return New Rat(New Double() {number}, New Double() {1})
        End If
        If index < source.Length AndAlso (source(index) = "x"c OrElse source(index) = "X"c) Then
            index += 1
            Return New Rat(New Double() {0, 1}, New Double() {1})
        End If
        Throw New NotSupportedException("Per lo studio analitico razionale usare solo x, numeri, parentesi e + - * / ^. Le funzioni trascendenti restano nella sezione simbolica.")
    End Function

    ''' <summary>
    ''' Power rule: coefficient i·p(i) moves to index i−1. A constant yields {0}. Example: {1,3,2}
    ''' (1+3x+2x²) gives {3,4}.
    ''' </summary>
    Private Shared Function Deriv(ByVal p As Double()) As Double()
        If p.Length <= 1 Then Return New Double(0) {}
        Dim r(p.Length - 2) As Double
        For i As Integer = 1 To p.Length - 1 : r(i - 1) = i * p(i) : Next
        Return Trim(r)
    End Function

    ''' <summary>
    ''' Horner's scheme from the highest coefficient down. Example: {1,3,2} at x=2 gives 2, then
    ''' 2·2+3=7, then 7·2+1=15.
    ''' </summary>
    Private Shared Function Eval(ByVal p As Double(), ByVal x As Double) As Double
        Dim y As Double = 0
        For i As Integer = p.Length - 1 To 0 Step -1
            y = y * x + p(i)
        Next
        Return y
    End Function

    ''' <summary>
    ''' Recursive: the roots of the derivative cut the line into pieces where p is monotone, each
    ''' holding at most one root, and bisection finds a root in each piece with a sign change. A
    ''' constant (even zero) returns no roots, and a linear polynomial returns its exact root.
    ''' Example x²−1: the derivative root is 0 and bound=2, so the intervals are [−2,0] and [0,2],
    ''' which bisect to −1 and 1.
    ''' </summary>
    Private Shared Function RealRoots(ByVal p() As Double) As List(Of Double)
        p = Trim(p)
        If p.Length <= 1 Then Return New List(Of Double)()
        If p.Length = 2 Then Return New List(Of Double) From {-p(0) / p(1)}
        Dim crit As List(Of Double) = RealRoots(Deriv(p))
        Dim bound As Double = 1
        For i As Integer = 0 To p.Length - 2
            ' Bound of the form 1 + max|a_i/a_n|, used as the search limit, then clamped to 1e6.
            bound = Math.Max(bound, 1 + Math.Abs(p(i) / p(p.Length - 1)))
        Next
        bound = Math.Min(bound, 1000000)
        Dim points As New List(Of Double) From {-bound}
        points.AddRange(crit.Where(Function(v) v > -bound AndAlso v < bound))
        points.Add(bound)
        points.Sort()
        Dim out As New List(Of Double)()
        For Each v As Double In crit
            ' Critical points where p is nearly zero (relative to |p(0)|, at least 1) are also
            ' roots. This catches double roots that touch zero without a sign change.
            If Math.Abs(Eval(p, v)) < 0.000001 * Math.Max(1, Math.Abs(p(0))) Then out.Add(v)
        Next
        For i As Integer = 0 To points.Count - 2
            Dim a As Double = points(i), b As Double = points(i + 1)
            Dim fa As Double = Eval(p, a), fb As Double = Eval(p, b)
            ' Only intervals with a strict sign change are bisected; NaN endpoints are skipped.
            If Double.IsNaN(fa) OrElse Double.IsNaN(fb) OrElse fa * fb >= 0 Then Continue For
            ' Ninety halvings shrink the interval by 2^−90, finer than double precision for these
            ' magnitudes.
            For iter As Integer = 1 To 90
                Dim m As Double = (a + b) / 2
                Dim fm As Double = Eval(p, m)
                If fm = 0 Then
                    a = m : b = m : Exit For
                End If
                ' fa follows a, so the comparison always uses the sign at the current left end.
                If Math.Sign(fm) = Math.Sign(fa) Then a = m : fa = fm Else b = m
            Next
            out.Add((a + b) / 2)
        Next
        out.Sort()
        Dim unique As New List(Of Double)()
        ' Roots within a relative 1e-5 of the previous kept root count as the same root. This
        ' merges a critical-point root that bisection found again.
        For Each x As Double In out
            If unique.Count = 0 OrElse Math.Abs(x - unique(unique.Count - 1)) > 0.00001 * Math.Max(1, Math.Abs(x)) Then unique.Add(x)
        Next
        Return unique
    End Function

    ''' <summary>
    ''' N(v)/D(v) in floating point. At a pole this gives infinity, or NaN when both are zero.
    ''' </summary>
    Private Function F(ByVal v As Double, ByVal r As Rat) As Double
        Return Eval(r.Numerator, v) / Eval(r.Denominator, v)
    End Function

    Private Function Fmt(ByVal v As Double) As String
        ' At most six decimals with trailing zeros dropped, using a point separator: 2.5 gives
        ' "2.5", and 1/3 gives "0.333333".
        Return v.ToString("0.######", ci)
    End Function

    ''' <summary>
    ''' Writes terms from the highest degree down and omits a coefficient of 1 except on the
    ''' constant. The first term takes its sign directly; later terms join with " + " or " - ".
    ''' Example: {1,0,−2} gives "-2x^2 + 1", and an all-zero array gives "0".
    ''' </summary>
    Private Function Poly(ByVal p() As Double) As String
        Dim parts As New List(Of String)
        For i As Integer = p.Length - 1 To 0 Step -1
            If Math.Abs(p(i)) < Eps Then Continue For
            Dim c As Double = Math.Abs(p(i))
            Dim coeff As String = If(i > 0 AndAlso Math.Abs(c - 1) < Eps, "", Fmt(c))
            Dim v As String
            Select Case i
                Case 0
                    v = ""
                Case 1
                    v = "x"
                Case Else
                    v = "x^" & i.ToString()
            End Select
            Dim termText As String = coeff & v
            parts.Add(If(parts.Count = 0, If(p(i) < 0, "-", "") & termText, If(p(i) < 0, " - ", " + ") & termText))
        Next
        If parts.Count = 0 Then Return "0"
        Return String.Concat(parts)
    End Function

    Private Function RootsText(ByVal roots As IEnumerable(Of Double)) As String
        Dim l As List(Of Double) = roots.ToList()
        If l.Count = 0 Then Return "nessuna radice reale"
        Return String.Join("; ", l.Select(Function(x) Fmt(x)))
    End Function

    ''' <summary>
    ''' cuts must be sorted and de-duplicated, which Merge provides. Each row gives the sign of n/d
    ''' at one sample point between consecutive cuts, including the two infinite ends.
    ''' </summary>
    Private Sub Table(ByVal sb As StringBuilder, ByVal title As String, ByVal n() As Double, ByVal d() As Double, ByVal cuts As List(Of Double), ByVal excluded As List(Of Double))
        sb.AppendLine(title)
        Dim bounds As New List(Of Double) From {Double.NegativeInfinity}
        bounds.AddRange(cuts)
        bounds.Add(Double.PositiveInfinity)
        For i As Integer = 0 To bounds.Count - 2
            Dim a As Double = bounds(i), b As Double = bounds(i + 1)
            ' Each interval is sampled at its midpoint, or one step of max(1, 10% of the cut)
            ' beyond an outer cut, or at 0 when there is no cut. Cuts -2 and 3 sample -3, 0.5 and 4.
            Dim t As Double = If(Double.IsNegativeInfinity(a), If(Double.IsPositiveInfinity(b), 0, b - Math.Max(1, Math.Abs(b) * 0.1)), If(Double.IsPositiveInfinity(b), a + Math.Max(1, Math.Abs(a) * 0.1), (a + b) / 2))
            Dim den As Double = Eval(d, t)
            Dim y As Double = Eval(n, t) / den
            Dim sign As String = If(y > 0, "+", If(y < 0, "-", "0"))
            sb.AppendLine("  (" & If(Double.IsNegativeInfinity(a), "-∞", Fmt(a)) & "; " & If(Double.IsPositiveInfinity(b), "+∞", Fmt(b)) & ") : " & sign)
        Next
        If excluded.Count > 0 Then sb.AppendLine("  Punti esclusi dal dominio: " & RootsText(excluded))
    End Sub

    ''' <summary>
    ''' Concatenates and sorts all groups, then keeps a value only if it lies more than a relative
    ''' 1e-5 from the last kept one. The smallest of a cluster survives.
    ''' </summary>
    Private Shared Function Merge(ByVal ParamArray groups As List(Of Double)()) As List(Of Double)
        Dim l As List(Of Double) = groups.SelectMany(Function(g) g).OrderBy(Function(x) x).ToList()
        Dim out As New List(Of Double)()
        For Each x As Double In l
            If out.Count = 0 OrElse Math.Abs(x - out(out.Count - 1)) > 0.00001 * Math.Max(1, Math.Abs(x)) Then out.Add(x)
        Next
        Return out
    End Function

    ''' <summary>
    ''' Uses the same relative 1e-5 tolerance as Merge, so numeric roots that coincide with a pole
    ''' are treated as that pole.
    ''' </summary>
    Private Function IsExcluded(ByVal x As Double, ByVal poles As List(Of Double)) As Boolean
        Return poles.Any(Function(p) Math.Abs(p - x) < 0.00001 * Math.Max(1, Math.Abs(x)))
    End Function

    ''' <summary>
    ''' Evaluates f at steps h = 10^−3 … 10^−8 scaled by max(1,|x|) on the chosen side. The reported
    ''' value comes from the last, smallest step. A magnitude above 1e5 is reported as an infinite
    ''' limit.
    ''' </summary>
    Private Function SideLimit(ByVal r As Rat, ByVal x As Double, ByVal direction As Double) As String
        Dim value As Double = 0
        For i As Integer = 3 To 8
            Dim h As Double = Math.Pow(10, -i) * Math.Max(1, Math.Abs(x))
            value = F(x + direction * h, r)
        Next
        If Double.IsNaN(value) Then Return "indeterminato (verificare)"
        If Math.Abs(value) > 100000 Then Return If(value > 0, "+∞ (stima)", "-∞ (stima)")
        Return Fmt(value) & " (stima numerica)"
    End Function

    ''' <summary>
    ''' Polynomial long division keeping only the quotient; the remainder is discarded. A
    ''' lower-degree numerator gives {0}. Example: (x²+1)/x, n={1,0,1}, d={0,1}: q1=1 leaves
    ''' r={1,0,0}, then q0=0, so q={0,1}, meaning y=x.
    ''' </summary>
    Private Shared Function Quotient(ByVal n() As Double, ByVal d() As Double) As Double()
        If n.Length < d.Length Then Return New Double(0) {}
        Dim r As Double() = CType(n.Clone(), Double())
        Dim q(n.Length - d.Length) As Double
        For i As Integer = n.Length - d.Length To 0 Step -1
            q(i) = r(i + d.Length - 1) / d(d.Length - 1)
            For j As Integer = 0 To d.Length - 1
                r(i + j) -= q(i) * d(j)
            Next
        Next
        Return Trim(q)
    End Function

    Public Function Study() As String
        ' Resetting index lets Study be called again on the same instance. Any unconsumed text
        ' afterward is an error, reported as a 1-based position.
        index = 0
        Dim rational As Rat = Expr()
        Skip()
        If index <> source.Length Then Throw New ArgumentException("Espressione non riconosciuta dalla posizione " & (index + 1).ToString())
        Dim sb As New StringBuilder()
        Dim nums As List(Of Double) = RealRoots(rational.Numerator)
        Dim dens As List(Of Double) = RealRoots(rational.Denominator)
        ' Numerator of f' = (N'D − ND')/D².
        Dim fp() As Double = Add(Mul(Deriv(rational.Numerator), rational.Denominator), Mul(rational.Numerator, Deriv(rational.Denominator)), -1)
        Dim den2() As Double = Mul(rational.Denominator, rational.Denominator)
        ' The quotient rule applied again to fp/D² gives the numerator fp'·D² − fp·(D²)'. Its
        ' denominator is (D²)², held in den3.
        Dim fpp() As Double = Add(Mul(Deriv(fp), den2), Mul(fp, Deriv(den2)), -1)
        Dim den3() As Double = Mul(den2, den2)
        ' Roots of the derivative numerators that fall on a pole of f are dropped, since f is
        ' undefined there.
        Dim critici As List(Of Double) = RealRoots(fp).Where(Function(x) Not IsExcluded(x, dens)).ToList()
        Dim flessi As List(Of Double) = RealRoots(fpp).Where(Function(x) Not IsExcluded(x, dens)).ToList()
        sb.AppendLine("FUNCTION STUDY STUDIO 1.2 — STUDIO ANALITICO RAZIONALE")
        sb.AppendLine("f(x) = (" & Poly(rational.Numerator) & ") / (" & Poly(rational.Denominator) & ")")
        sb.AppendLine("Coefficienti trattati algebricamente; radici reali calcolate numericamente (≈).")
        sb.AppendLine()
        sb.AppendLine("1. DOMINIO")
        sb.AppendLine("Condizione: " & Poly(rational.Denominator) & " ≠ 0")
        sb.AppendLine("D = ℝ" & If(dens.Count = 0, "", " \ {" & RootsText(dens) & "}"))
        sb.AppendLine("I punti esclusi restano esclusi anche se numeratore e denominatore si semplificano.")
        sb.AppendLine()
        sb.AppendLine("2. INTERSEZIONI CON GLI ASSI")
        sb.AppendLine("Asse x: " & Poly(rational.Numerator) & " = 0 → x ≈ " & RootsText(nums.Where(Function(x) Not IsExcluded(x, dens))))
        sb.AppendLine("Asse y: " & If(IsExcluded(0, dens), "non presente (x=0 escluso)", "(0; " & Fmt(F(0, rational)) & ")"))
        sb.AppendLine()
        sb.AppendLine("3. STUDIO DEL SEGNO")
        sb.AppendLine("Si studia il segno di N(x)/D(x) separando zeri e punti esclusi:")
        Table(sb, "Tabella del segno (− / +):", rational.Numerator, rational.Denominator, Merge(nums, dens), dens)
        sb.AppendLine()
        sb.AppendLine("4. LIMITI E ASINTOTI")
        For Each a As Double In dens
            sb.AppendLine("x → " & Fmt(a) & "⁻: " & SideLimit(rational, a, -1))
            sb.AppendLine("x → " & Fmt(a) & "⁺: " & SideLimit(rational, a, 1))
            ' A nonzero numerator at a pole means a vertical asymptote. A near-zero one suggests a
            ' factor shared with the denominator, because the fraction is never reduced.
            If Math.Abs(Eval(rational.Numerator, a)) > 0.00001 Then sb.AppendLine("  Asintoto verticale: x = " & Fmt(a))
            If Math.Abs(Eval(rational.Numerator, a)) <= 0.00001 Then sb.AppendLine("  Possibile discontinuità eliminabile o polo di ordine inferiore: verificare")
        Next
        Dim q() As Double = Quotient(rational.Numerator, rational.Denominator)
        ' A constant quotient gives a horizontal asymptote and a degree-1 quotient an oblique one.
        ' Higher degree has no straight-line asymptote.
        If q.Length = 1 Then
            sb.AppendLine("Asintoto orizzontale per x→±∞: y = " & Poly(q))
        ElseIf q.Length = 2 Then
            sb.AppendLine("Asintoto obliquo per x→±∞: y = " & Poly(q))
        Else
            sb.AppendLine("Comportamento per x→±∞: parte polinomiale " & Poly(q))
            sb.AppendLine("Nessun asintoto rettilineo all'infinito se il grado della parte polinomiale è ≥2.")
        End If
        sb.AppendLine()
        sb.AppendLine("5. DERIVATA PRIMA, CRESCENZA ED ESTREMI")
        sb.AppendLine("Regola del quoziente: f' = (N'D − ND')/D²")
        sb.AppendLine("N' = " & Poly(Deriv(rational.Numerator)) & "; D' = " & Poly(Deriv(rational.Denominator)))
        sb.AppendLine("f'(x) = (" & Poly(fp) & ") / (" & Poly(den2) & ")")
        sb.AppendLine("Punti critici nel dominio: x ≈ " & RootsText(critici))
        Table(sb, "Segno di f': + crescente, − decrescente", fp, den2, Merge(critici, dens), dens)
        For Each cx As Double In critici
            ' Classifies each critical point by the sign of f' a relative 1e-4 step to each side:
            ' − then + is a minimum, + then − a maximum.
            Dim h As Double = 0.0001 * Math.Max(1, Math.Abs(cx))
            Dim left As Double = Eval(fp, cx - h) / Eval(den2, cx - h)
            Dim right As Double = Eval(fp, cx + h) / Eval(den2, cx + h)
            Dim tipo As String = If(left < 0 AndAlso right > 0, "MINIMO locale", If(left > 0 AndAlso right < 0, "MASSIMO locale", "punto stazionario (non estremo)"))
            sb.AppendLine("  x≈" & Fmt(cx) & "; f(x)≈" & Fmt(F(cx, rational)) & " → " & tipo)
        Next
        sb.AppendLine()
        sb.AppendLine("6. DERIVATA SECONDA, CONCAVITÀ E FLESSI")
        sb.AppendLine("f''(x) = (" & Poly(fpp) & ") / (" & Poly(den3) & ")")
        sb.AppendLine("Candidati a flesso: x ≈ " & RootsText(flessi))
        Table(sb, "Segno di f'': + concavità verso l'alto, − verso il basso", fpp, den3, Merge(flessi, dens), dens)
        For Each fx As Double In flessi
            Dim h As Double = 0.0001 * Math.Max(1, Math.Abs(fx))
            Dim left As Double = Eval(fpp, fx - h) / Eval(den3, fx - h)
            Dim right As Double = Eval(fpp, fx + h) / Eval(den3, fx + h)
            ' A candidate is reported as an inflection only when f'' changes sign across it.
            If left * right < 0 Then sb.AppendLine("  FLESSO: (" & Fmt(fx) & "; " & Fmt(F(fx, rational)) & ") ≈")
        Next
        sb.AppendLine()
        sb.AppendLine("7. VERIFICA")
        sb.AppendLine("Analisi dedicata a funzioni razionali. Le radici, i punti notevoli e i limiti laterali sono approssimati.")
        sb.AppendLine("Le espressioni f' e f'' derivano dalle regole algebriche; non sono semplificate per fattori comuni.")
        sb.AppendLine("Per ln, sqrt, sin, exp e altre funzioni usa PASSAGGI SIMBOLICI e lo studio numerico.")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Holds numerator and denominator coefficient arrays, both trimmed on construction. It rejects
    ''' only a denominator that is identically zero, and never cancels common factors.
    ''' </summary>
    Private NotInheritable Class Rat
        Public ReadOnly Numerator() As Double, Denominator() As Double
        Public Sub New(ByVal a() As Double, ByVal b() As Double)
            Numerator = Trim(a) : Denominator = Trim(b)
            If Denominator.Length = 1 AndAlso Math.Abs(Denominator(0)) < Eps Then Throw New ArgumentException("Denominatore identicamente nullo.")
        End Sub
    End Class
End Class
