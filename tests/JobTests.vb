''' <summary>
''' One test a job, through MainForm as the program builds it.
''' </summary>
Public Class JobTests
    <Fact>
    Public Sub StartStudiesTheSampleFunction()
        ' Open shows the form without any click, so the results box must already hold a study of
        ' the sample function.
        Using form = Open()
            Dim text = All(Of RichTextBox)(form).Single().Text
            Assert.Contains("f(x) = (x^2-4)/(x-1)", text)
            ' At x=0 the sample gives (0-4)/(0-1) = 4, and the numerator x^2-4 vanishes at -2 and
            ' 2, where the denominator stays non-zero.
            Assert.Contains("Asse y: (0; 4)", text)
            Assert.Contains("Zeri numerici: (-2; 0); (2; 0)", text)
        End Using
    End Sub

    <Fact>
    Public Sub StudioCompletoFindsStationaryAndInflectionPoints()
        Using form = Open()
            Dim text = Study(form, "x^3-3*x", "STUDIO COMPLETO")
            ' For x^3-3*x the derivative 3x^2-3 vanishes at ±1, with f(-1)=2 and f(1)=-2; the
            ' second derivative 6x is negative at -1, positive at 1 and zero at 0.
            Assert.Contains("Punti stazionari candidati: (-1; 2); (1; -2)", text)
            Assert.Contains("x=-1: possibile massimo", text)
            Assert.Contains("x=1: possibile minimo", text)
            Assert.Contains("Flessi candidati: (0; 0)", text)
        End Using
    End Sub

    <Fact>
    Public Sub StudioAnaliticoFindsAsymptotes()
        Using form = Open()
            Dim text = Study(form, "(x^2-1)/(x^2-4)", "STUDIO ANALITICO")
            ' The denominator x^2-4 vanishes at ±2 while the numerator there is 3, hence two
            ' vertical asymptotes; equal degrees with leading coefficients 1 and 1 give y = 1.
            Assert.Contains("D = ℝ \ {-2; 2}", text)
            Assert.Contains("Asintoto verticale: x = -2", text)
            Assert.Contains("Asintoto verticale: x = 2", text)
            Assert.Contains("Asintoto orizzontale per x→±∞: y = 1", text)
        End Using
    End Sub

    <Fact>
    Public Sub PassaggiSimboliciDerivesWithTheRules()
        Using form = Open()
            Dim text = Study(form, "sin(x)*x^2", "PASSAGGI SIMBOLICI")
            Assert.Contains("f'(x) = ((cos(x)*(x^2))+(sin(x)*(2*x)))", text)
            Assert.Contains("Prodotto: (u·v)' = u'·v + u·v'", text)
            Assert.Contains("Catena: [sin(u)]' = [sin]'(u)·u', con u=x", text)
        End Using
    End Sub

    <Fact>
    Public Sub DerivativeBoxesAddCurvesToThePlot()
        Using form = Open()
            Dim plain = Plot(form)
            Check(form, "f'(x)").Checked = True
            Dim withD1 = Plot(form)
            Assert.False(SameImage(plain, withD1))
            Check(form, "f'(x)").Checked = False
            Check(form, "f''(x)").Checked = True
            Assert.False(SameImage(plain, Plot(form)))
            ' The f'' curve must differ from the f' curve too, so each box draws a curve of its
            ' own.
            Assert.False(SameImage(withD1, Plot(form)))
        End Using
    End Sub

    <Fact>
    Public Sub PuntiNotevoliMarksThePointsOfTheLastStudy()
        Using form = Open()
            ' The markers come from this study, so it must run before either plot is captured.
            Study(form, "x^3-3*x", "STUDIO COMPLETO")
            Dim marked = Plot(form)
            Check(form, "Punti notevoli").Checked = False
            Dim plain = Plot(form)
            ' PlotPanel maps [-10; 10] onto the columns from 58 to Width - 27.
            Dim differs = Function(x As Double)
                              ' For a 485-pixel-wide panel, x=-1 maps to 58 + 9/20 · 400 = 238.
                              Dim column = CInt(58 + (x + 10) / 20 * (marked.Width - 85))
                              Return Enumerable.Range(0, marked.Height).Any(Function(y) marked.GetPixel(column, y) <> plain.GetPixel(column, y))
                          End Function
            Assert.True(differs(-1))
            Assert.True(differs(0))
            ' x=-1 is a stationary point and x=0 the inflection of x^3-3*x, while nothing notable
            ' lies at x=5, so that column must not change.
            Assert.False(differs(5))
            Check(form, "Punti notevoli").Checked = True
            ' Checking the box again must restore the marked image pixel for pixel.
            Assert.True(SameImage(marked, Plot(form)))
        End Using
    End Sub
End Class
