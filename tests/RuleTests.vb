''' <summary>
''' The rules the studies rest on: parsing and precedence, the analytic engine's refusals and the
''' symbolic domain conditions.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub ExpressionEngineKeepsPrecedenceAndDecimalComma()
        ' Unary minus binds looser than ^, so -x^2 at 3 is -(3^2) = -9.
        Assert.Equal(-9.0, New ExpressionEngine("-x^2").Evaluate(3))
        ' ^ groups to the right: 2^(3^2) = 512, whereas (2^3)^2 would be 64.
        Assert.Equal(512.0, New ExpressionEngine("2^3^2").Evaluate(0))
        ' A signed exponent is accepted: 2^-1 = 0.5.
        Assert.Equal(0.5, New ExpressionEngine("2^-1").Evaluate(0))
        Assert.Equal(7.0, New ExpressionEngine("1+2*x").Evaluate(3))
        ' A comma is read as the decimal separator.
        Assert.Equal(2.5, New ExpressionEngine("2,5").Evaluate(0))
    End Sub

    <Theory>
    <InlineData("", "Inserire una funzione.")>
    <InlineData("foo(x)", "Funzione non riconosciuta: foo")>
    <InlineData("(x+1", "Parentesi chiusa mancante.")>
    <InlineData("sin x", "La funzione 'sin' richiede parentesi.")>
    <InlineData("x+", "Espressione non valida in posizione 3")>
    <InlineData("x)", "Simbolo non riconosciuto in posizione 2")>
    Public Sub ExpressionEngineRejectsBadInput(formula As String, message As String)
        ' Parsing happens in the constructor, and positions count from 1: in "x+" position 3 lies
        ' just past the end, and in "x)" position 2 is the stray parenthesis.
        Assert.Equal(message, Assert.Throws(Of ArgumentException)(Function() New ExpressionEngine(formula)).Message)
    End Sub

    <Theory>
    <InlineData("x^13", "Sono ammessi esponenti interi da 0 a 12.")>
    <InlineData("x^x", "Esponenti variabili non supportati dall'analisi razionale.")>
    <InlineData("sin(x)", "Per lo studio analitico razionale usare solo x, numeri, parentesi e + - * / ^. Le funzioni trascendenti restano nella sezione simbolica.")>
    Public Sub AnalyticEngineRefusesWhatIsNotRational(formula As String, message As String)
        ' These refusals come from Study, not from the constructor, and as NotSupportedException
        ' rather than ArgumentException.
        Assert.Equal(message, Assert.Throws(Of NotSupportedException)(Function() New AnalyticEngine(formula).Study()).Message)
    End Sub

    <Fact>
    Public Sub AnalyticEngineRejectsAZeroDenominatorAndTrailingText()
        ' x-x is zero for every x, so the denominator is identically zero.
        Assert.Throws(Of ArgumentException)(Function() New AnalyticEngine("1/(x-x)").Study())
        ' Implicit multiplication is not read, so parsing of "2x" stops after the 2.
        Assert.Equal("Espressione non riconosciuta dalla posizione 2", Assert.Throws(Of ArgumentException)(Function() New AnalyticEngine("2x").Study()).Message)
    End Sub

    <Fact>
    Public Sub AnalyticSignTableSamplesTheWholeLine()
        ' x^2+1 has no real roots, so the whole line is one interval with sign +.
        Assert.Contains("Tabella del segno (− / +):" & Environment.NewLine & "  (-∞; +∞) : +", New AnalyticEngine("x^2+1").Study())
    End Sub

    <Fact>
    Public Sub SymbolicEngineListsDomainConditions()
        Dim text = New SymbolicEngine("ln(x)+sqrt(x-1)+1/(x-2)").Study()
        ' Each subterm adds its own condition: ln needs x > 0, sqrt a non-negative argument and a
        ' division a non-zero denominator, while a plain polynomial adds none.
        Assert.Contains("  x > 0", text)
        Assert.Contains("  (x-1) ≥ 0", text)
        Assert.Contains("  (x-2) ≠ 0", text)
        Assert.Contains("Nessuna restrizione elementare", New SymbolicEngine("x^2").Study())
    End Sub
End Class
