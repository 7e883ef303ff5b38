' Parses and evaluates a one-variable arithmetic expression by recursive descent straight over the
' source string, without building tokens or a tree. The constructor normalizes symbols and does a
' trial parse to reject bad syntax early. Evaluate then parses again from the start for each value
' of x. The pos and x fields are shared by every parse method, so concurrent calls on one instance
' would interfere.
Imports System.Globalization

Public NotInheritable Class ExpressionEngine
    Private ReadOnly source As String
    Private pos As Integer
    Private x As Double

    Public Sub New(expression As String)
        ' Commas become decimal points, so "1,5" reads as 1.5, and no function can take more than
        ' one argument.
        source = expression.Replace("π", "pi").Replace("×", "*").Replace("÷", "/").Replace(",", ".").Trim()
        If source.Length = 0 Then Throw New ArgumentException("Inserire una funzione.")
        ' The sample value only lets the trial parse run; domain errors give NaN or infinity
        ' rather than throwing.
        x = 1.234
        ParseExpression()
        SkipSpaces()
        If pos <> source.Length Then Throw New ArgumentException("Simbolo non riconosciuto in posizione " & (pos + 1).ToString())
    End Sub

    Public Function Evaluate(value As Double) As Double
        ' The reset is needed because the constructor's trial parse leaves pos at the end.
        pos = 0
        x = value
        Dim result = ParseExpression()
        SkipSpaces()
        If pos <> source.Length Then Throw New ArgumentException("Espressione non valida.")
        Return result
    End Function

    Private Sub SkipSpaces()
        While pos < source.Length AndAlso Char.IsWhiteSpace(source(pos))
            pos += 1
        End While
    End Sub

    Private Function Accept(ch As Char) As Boolean
        SkipSpaces()
        If pos < source.Length AndAlso source(pos) = ch Then
            pos += 1
            Return True
        End If
        Return False
    End Function

    Private Function ParseExpression() As Double
        Dim result = ParseTerm()
        While True
            If Accept("+"c) Then
                result += ParseTerm()
            ElseIf Accept("-"c) Then
                result -= ParseTerm()
            Else
                Return result
            End If
        End While
    End Function

    Private Function ParseTerm() As Double
        Dim result = ParseUnary()
        While True
            If Accept("*"c) Then
                result *= ParseUnary()
            ElseIf Accept("/"c) Then
                result /= ParseUnary()
            Else
                Return result
            End If
        End While
    End Function

    Private Function ParseUnary() As Double
        ' Sign binds looser than ^, so -2^2 gives -(2^2) = -4.
        If Accept("+"c) Then Return ParseUnary()
        If Accept("-"c) Then Return -ParseUnary()
        Return ParsePower()
    End Function

    Private Function ParsePower() As Double
        Dim result = ParseAtom()
        ' The exponent goes through ParseUnary, which makes ^ right-associative (2^3^2 = 2^9 =
        ' 512) and allows 2^-1 = 0.5.
        If Accept("^"c) Then result = Math.Pow(result, ParseUnary())
        Return result
    End Function

    Private Function ParseAtom() As Double
        If Accept("("c) Then
            Dim value = ParseExpression()
            If Not Accept(")"c) Then Throw New ArgumentException("Parentesi chiusa mancante.")
            Return value
        End If

        SkipSpaces()
        Dim start = pos

        ' There is no exponent notation, and a run such as "1.2.3" is scanned whole and then
        ' rejected by TryParse.
        While pos < source.Length AndAlso (Char.IsDigit(source(pos)) OrElse source(pos) = "."c)
            pos += 1
        End While

        If pos > start Then
            Dim number As Double
            If Not Double.TryParse(source.Substring(start, pos - start), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                Throw New ArgumentException("Numero non valido.")
            End If
            Return number
        End If

        start = pos
        ' Digits are allowed after the first letter, so "log10" is one name; "2x" stops after 2
        ' and fails the trailing-position check.
        While pos < source.Length AndAlso (Char.IsLetter(source(pos)) OrElse (pos > start AndAlso Char.IsDigit(source(pos))))
            pos += 1
        End While

        If pos = start Then Throw New ArgumentException("Espressione non valida in posizione " & (pos + 1).ToString())

        ' Lowercasing makes "SIN" and "Pi" valid.
        Dim name = source.Substring(start, pos - start).ToLowerInvariant()
        If name = "x" Then Return x
        If name = "pi" Then Return Math.PI
        If name = "e" Then Return Math.E
        If Not Accept("("c) Then Throw New ArgumentException("La funzione '" & name & "' richiede parentesi.")
        ' The argument is parsed before the name is checked, so an unknown name is reported only
        ' after its parentheses parse.
        Dim arg = ParseExpression()
        If Not Accept(")"c) Then Throw New ArgumentException("Parentesi chiusa mancante.")

        Select Case name
            Case "sin" : Return Math.Sin(arg)
            Case "cos" : Return Math.Cos(arg)
            Case "tan" : Return Math.Tan(arg)
            Case "asin" : Return Math.Asin(arg)
            Case "acos" : Return Math.Acos(arg)
            Case "atan" : Return Math.Atan(arg)
            Case "sqrt" : Return Math.Sqrt(arg)
            Case "abs" : Return Math.Abs(arg)
            ' Both spellings give the natural logarithm; sqrt(-1) and ln(0) return NaN and
            ' negative infinity instead of throwing.
            Case "ln", "log" : Return Math.Log(arg)
            Case "log10" : Return Math.Log10(arg)
            Case "exp" : Return Math.Exp(arg)
            Case "sinh" : Return Math.Sinh(arg)
            Case "cosh" : Return Math.Cosh(arg)
            Case "tanh" : Return Math.Tanh(arg)
            Case Else
                Throw New ArgumentException("Funzione non riconosciuta: " & name)
        End Select
    End Function
End Class
