''' <summary>
''' One test a job, through MainForm as the program builds it.
''' </summary>
Public Class JobTests
    <Fact>
    Public Sub StartStudiesTheSampleFunction()
        Using form = Open()
            Dim text = All(Of RichTextBox)(form).Single().Text
            Assert.Contains("f(x) = (x^2-4)/(x-1)", text)
            Assert.Contains("Asse y: (0; 4)", text)
            Assert.Contains("Zeri numerici: (-2; 0); (2; 0)", text)
        End Using
    End Sub

    <Fact>
    Public Sub StudioCompletoFindsStationaryAndInflectionPoints()
        Using form = Open()
            Dim text = Study(form, "x^3-3*x", "STUDIO COMPLETO")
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
            Assert.False(SameImage(withD1, Plot(form)))
        End Using
    End Sub
End Class
