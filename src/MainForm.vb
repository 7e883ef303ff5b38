' Builds the main window of a function-study tool and runs a numerical study of the formula typed
' by the user. Analyze parses the formula into an ExpressionEngine, scans the chosen X range for
' zeros of f, f' and f'', and writes an Italian text report. ShowAnalytic and ShowSymbolic replace
' that text with the output of other engines. The last text shown is kept in report for HTML
' export, and the graph control is redrawn from the shared engine. The graph also holds a
' reference back to the form, whose public properties expose the range, the overlay toggles and
' the notable points.
Imports System.Drawing.Imaging
Imports System.Net
Imports System.Text

Public Class MainForm

    Private ReadOnly navy As Color = Color.FromArgb(9, 28, 49)
    Private ReadOnly panelBlue As Color = Color.FromArgb(18, 49, 78)
    Private ReadOnly gold As Color = Color.FromArgb(232, 181, 82)
    ''' <summary>
    ''' Set by each successful parse in Analyze and shared with the graph. F evaluates through it.
    ''' </summary>
    Private engine As ExpressionEngine
    ''' <summary>
    ''' Holds the text last written by Analyze, ShowAnalytic or ShowSymbolic, so SaveReport exports
    ''' whichever study ran last. Empty means nothing is exported.
    ''' </summary>
    Private report As String = ""
    ''' <summary>
    ''' Fixes the decimal separator to "." in Fmt, whatever the user's culture.
    ''' </summary>
    Private ReadOnly inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    Public Sub New()
        Text = "Function Study Studio 1.2 - Ing. Marco Bianchi"
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1080, 690)
        BackColor = navy
        ForeColor = Color.White
        Font = New Font("Segoe UI", 10)
        ' Controls must be laid out before Analyze reads input, the range boxes and graph. The
        ' sample formula then fills the report at startup.
        BuildUI()
        input.Text = "(x^2-4)/(x-1)" : Analyze()
    End Sub

    ''' <summary>
    ''' An accent button gets a gold background with navy text. Other buttons get a mid-blue
    ''' background with white text.
    ''' </summary>
    Private Function MakeButton(caption As String, handler As EventHandler, Optional accent As Boolean = False) As Button
        Dim b As New Button() : b.Text = caption : b.Height = 42 : b.Width = 210
        b.FlatStyle = FlatStyle.Flat : b.BackColor = If(accent, gold, Color.FromArgb(33, 79, 114))
        b.ForeColor = If(accent, navy, Color.White) : b.Font = New Font("Segoe UI", 10, FontStyle.Bold) : b.Margin = New Padding(5)
        b.FlatAppearance.BorderSize = 0
        AddHandler b.Click, handler
        Return b
    End Function

    Private Sub ShowAbout()
        MessageBox.Show("FUNCTION STUDY STUDIO 1.2" & Environment.NewLine &
                        "Studio analitico e simbolico delle funzioni" & Environment.NewLine & Environment.NewLine &
                        "Autore: Ing. Marco Bianchi" & Environment.NewLine &
                        "Sito: www.marcobianchi.example" & Environment.NewLine & Environment.NewLine &
                        "Software didattico: verificare sempre i risultati matematici.",
                        "Informazioni sul programma", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' The root grid has a 68 px title row and a 120 px wrapping toolbar row. The rest is a body
    ''' split 43/57 between the report text and the graph column.
    ''' </summary>
    Private Sub BuildUI()
        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .BackColor = navy, .Padding = New Padding(12)}
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 68)) : root.RowStyles.Add(New RowStyle(SizeType.Absolute, 120)) : root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Controls.Add(root)

        Dim title As New Label() With {.Text = "FUNCTION STUDY STUDIO 1.2     |     Studio di funzione", .Dock = DockStyle.Fill,
                                       .Font = New Font("Segoe UI", 19, FontStyle.Bold), .ForeColor = gold, .TextAlign = ContentAlignment.MiddleLeft}
        root.Controls.Add(title, 0, 0)

        Dim toolbar As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True, .AutoScroll = True, .BackColor = panelBlue, .Padding = New Padding(8)}
        root.Controls.Add(toolbar, 0, 1)
        toolbar.Controls.Add(New Label() With {.Text = "f(x) =", .ForeColor = gold, .AutoSize = True, .Margin = New Padding(8, 14, 4, 0), .Font = New Font("Segoe UI", 12, FontStyle.Bold)})
        input.Width = 320 : input.Font = New Font("Consolas", 12) : input.Margin = New Padding(3, 9, 10, 0) : toolbar.Controls.Add(input)
        toolbar.Controls.Add(MakeButton("STUDIO COMPLETO", Sub() Analyze(), True))
        toolbar.Controls.Add(MakeButton("STUDIO ANALITICO", Sub() ShowAnalytic(), True))
        toolbar.Controls.Add(MakeButton("PASSAGGI SIMBOLICI", Sub() ShowSymbolic()))
        toolbar.Controls.Add(MakeButton("SALVA RELAZIONE HTML", Sub() SaveReport()))
        toolbar.Controls.Add(MakeButton("SALVA GRAFICO PNG", Sub() SavePlot()))
        toolbar.Controls.Add(MakeButton("ESEMPI", Sub() ShowExamples()))
        toolbar.Controls.Add(MakeButton("AUTORE / INFO", Sub() ShowAbout()))

        Dim body As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .BackColor = navy}
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 43)) : body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57)) : root.Controls.Add(body, 0, 2)

        Dim textSide As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .Padding = New Padding(0, 8, 8, 0)}
        textSide.RowStyles.Add(New RowStyle(SizeType.Absolute, 58)) : textSide.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : body.Controls.Add(textSide, 0, 0)
        textSide.Controls.Add(New Label() With {.Text = "RISULTATI DELLO STUDIO", .Dock = DockStyle.Fill, .ForeColor = gold,
                              .Font = New Font("Segoe UI", 14, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        output.Dock = DockStyle.Fill : output.ReadOnly = True : output.BackColor = Color.FromArgb(14, 37, 59) : output.ForeColor = Color.FromArgb(226, 236, 246)
        output.Font = New Font("Consolas", 10) : output.BorderStyle = BorderStyle.None : output.WordWrap = True : textSide.Controls.Add(output, 0, 1)

        Dim graphSide As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .Padding = New Padding(6, 8, 0, 0)}
        graphSide.RowStyles.Add(New RowStyle(SizeType.Absolute, 58)) : graphSide.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : body.Controls.Add(graphSide, 1, 0)
        Dim checks As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
        graphSide.Controls.Add(checks, 0, 0)
        checks.Controls.Add(New Label() With {.Text = "X min", .AutoSize = True, .Margin = New Padding(3, 15, 2, 0), .ForeColor = gold})
        SetupNumeric(xminBox, -10) : checks.Controls.Add(xminBox)
        checks.Controls.Add(New Label() With {.Text = "X max", .AutoSize = True, .Margin = New Padding(8, 15, 2, 0), .ForeColor = gold})
        SetupNumeric(xmaxBox, 10) : checks.Controls.Add(xmaxBox)
        showD1.Text = "f'(x)" : showD2.Text = "f''(x)" : showNotable.Text = "Punti notevoli" : showNotable.Checked = True
        ' Ticking a box only repaints the graph. The text report is not rebuilt.
        For Each c In {showD1, showD2, showNotable}
            c.AutoSize = True : c.ForeColor = Color.White : c.Margin = New Padding(8, 13, 0, 0)
            AddHandler c.CheckedChanged, Sub() graph.Invalidate()
            checks.Controls.Add(c)
        Next
        graph.Dock = DockStyle.Fill : graph.BackColor = Color.White
        ' No engine is set until Analyze succeeds, so the graph starts without one.
        graph.Engine = Nothing
        graph.ParentFormRef = Me
        graphSide.Controls.Add(graph, 0, 1)
        ' Changing the range repaints the graph but does not rerun the study. NotablePoints and
        ' the report keep the values from the last Analyze until the user presses the full-study
        ' button again.
        AddHandler xminBox.ValueChanged, Sub() graph.Invalidate()
        AddHandler xmaxBox.ValueChanged, Sub() graph.Invalidate()
    End Sub

    ''' <summary>
    ''' Allows values from -100000 to 100000 with one decimal place, stepping by 1.
    ''' </summary>
    Private Sub SetupNumeric(n As NumericUpDown, initial As Decimal)
        n.Minimum = -100000 : n.Maximum = 100000 : n.DecimalPlaces = 1 : n.Increment = 1 : n.Value = initial : n.Width = 78 : n.Margin = New Padding(2, 9, 0, 0)
    End Sub

    ''' <summary>
    ''' These read-only views let code holding this form, such as the graph through ParentFormRef,
    ''' read the range and the toggles without touching the controls.
    ''' </summary>
    Public ReadOnly Property MinX As Double
        Get
            Return CDbl(xminBox.Value)
        End Get
    End Property
    Public ReadOnly Property MaxX As Double
        Get
            Return CDbl(xmaxBox.Value)
        End Get
    End Property
    Public ReadOnly Property ShowFirstDerivative As Boolean
        Get
            Return showD1.Checked
        End Get
    End Property
    Public ReadOnly Property ShowSecondDerivative As Boolean
        Get
            Return showD2.Checked
        End Get
    End Property
    Public ReadOnly Property ShowPoints As Boolean
        Get
            Return showNotable.Checked
        End Get
    End Property
    ''' <summary>
    ''' Zeros, stationary and inflection candidates of the last numerical study, which the plot
    ''' marks while Punti notevoli is checked.
    ''' </summary>
    Public ReadOnly Property NotablePoints As New List(Of Double)()

    ''' <summary>
    ''' Rejects NaN and both infinities. The scans, the formatting and the sign study all use it to
    ''' skip undefined samples.
    ''' </summary>
    Private Shared Function Finite(v As Double) As Boolean
        Return Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)
    End Function

    ''' <summary>
    ''' Any exception from Evaluate, including one for a point outside the domain, becomes NaN. The
    ''' derivatives and root scans therefore see a gap instead of an error.
    ''' </summary>
    Private Function F(x As Double) As Double
        Try : Return engine.Evaluate(x) : Catch : Return Double.NaN : End Try
    End Function

    ''' <summary>
    ''' Central difference whose step grows with |x|, so precision stays relative. At x=3 the step
    ''' is 0.00001; at x=1000 it is 0.01.
    ''' </summary>
    Public Function FirstDerivative(x As Double) As Double
        Dim h = Math.Max(0.00001, Math.Abs(x) * 0.00001)
        Return (F(x + h) - F(x - h)) / (2 * h)
    End Function

    ''' <summary>
    ''' Three-point second difference with a larger minimum step (0.001) than the first derivative.
    ''' Dividing by h² amplifies rounding, and a larger h keeps that in check.
    ''' </summary>
    Public Function SecondDerivative(x As Double) As Double
        Dim h = Math.Max(0.001, Math.Abs(x) * 0.0001)
        Return (F(x + h) - 2 * F(x) + F(x - h)) / (h * h)
    End Function

    ''' <summary>
    ''' Splits [lo, hi] into count equal cells and bisects each cell that may hold a root. With the
    ''' default 1600 cells on [-10, 10], each cell is 0.0125 wide.
    ''' </summary>
    Private Function FindZeros(fn As Func(Of Double, Double), lo As Double, hi As Double, Optional count As Integer = 1600) As List(Of Double)
        Dim results As New List(Of Double)()
        Dim [step] As Double = (hi - lo) / count
        For i = 0 To count - 1
            Dim a = lo + i * [step], b = a + [step], fa = fn(a), fb = fn(b)
            ' A cell is used only if both end values are finite and at most 1e6 in size. This
            ' drops cells that touch poles or undefined points.
            If Finite(fa) AndAlso Finite(fb) AndAlso Math.Abs(fa) <= 1000000 AndAlso Math.Abs(fb) <= 1000000 Then
                ' Cells whose ends share a sign are skipped unless the left value is already
                ' within 1e-6 of zero. That exception lets touching roots such as x^2 at 0 reach
                ' bisection.
                If fa * fb > 0 AndAlso Math.Abs(fa) > 0.000001 Then Continue For
                ' A sign change with a jump above 1000 between the ends is treated as a pole
                ' crossing, not a root, and is skipped.
                If fa * fb < 0 AndAlso Math.Abs(fa - fb) > 1000 Then Continue For
                Dim p As Double = a, q As Double = b, fp As Double = fa
                ' 43 halvings shrink a 0.0125 cell to about 1.4e-15, near double precision. The
                ' loop stops early if the midpoint is undefined.
                For j = 0 To 42
                    Dim m = (p + q) / 2, fm = fn(m)
                    If Not Finite(fm) Then Exit For
                    ' In the single-line If, ": fp = fm" belongs to the Else branch. The kept half
                    ' is always the one whose ends still bracket a sign change.
                    If fp * fm <= 0 Then q = m Else p = m : fp = fm
                Next
                Dim root = (p + q) / 2
                ' A candidate is accepted only if |fn(root)| < 0.001. It is also dropped when it
                ' lies within 1.8 cell widths (0.0225 in the default case) of a root already
                ' found, because neighbouring cells sharing an endpoint root would otherwise
                ' report it twice.
                If Finite(fn(root)) AndAlso Math.Abs(fn(root)) < 0.001 AndAlso Not results.Any(Function(v) Math.Abs(v - root) < [step] * 1.8) Then results.Add(root)
            End If
        Next
        Return results
    End Function

    ''' <summary>
    ''' Shows NaN and infinities as "non definito" and shows anything below 1e-7 in size as 0. Other
    ''' values get up to six decimals with a dot, so -3e-8 prints "0" and 1.23456789 prints
    ''' "1.234568".
    ''' </summary>
    Private Function Fmt(v As Double) As String
        If Not Finite(v) Then Return "non definito"
        If Math.Abs(v) < 0.0000001 Then v = 0
        Return v.ToString("0.######", inv)
    End Function

    ''' <summary>
    ''' Lists at most 16 points as (x; y) pairs, with y computed by fn. Analyze always passes F, so
    ''' stationary points and inflections show their function value.
    ''' </summary>
    Private Function PointsText(points As IEnumerable(Of Double), fn As Func(Of Double, Double)) As String
        Dim pts = points.Take(16).Select(Function(v) "(" & Fmt(v) & "; " & Fmt(fn(v)) & ")").ToList()
        Return If(pts.Count = 0, "Nessun punto individuato nell'intervallo.", String.Join("; ", pts))
    End Function

    Private Sub Analyze()
        Try
            ' Parsing comes first, so a bad formula throws into the Catch before any state
            ' changes. The graph gets the new engine at once, even if the range check below then
            ' fails.
            engine = New ExpressionEngine(input.Text)
            graph.Engine = engine
            NotablePoints.Clear()
            Dim a = MinX, b = MaxX
            If a >= b Then Throw New ArgumentException("X min deve essere minore di X max.")
            ' The three scans share one grid. Stationary points are zeros of the numerical f', and
            ' inflection candidates are zeros of f''.
            Dim zeros = FindZeros(AddressOf F, a, b)
            Dim stationary = FindZeros(AddressOf FirstDerivative, a, b)
            Dim inflections = FindZeros(AddressOf SecondDerivative, a, b)
            ' The plot marks all three lists together, and duplicates between lists are not
            ' merged.
            NotablePoints.AddRange(zeros.Concat(stationary).Concat(inflections))
            Dim st As New StringBuilder()
            st.AppendLine("FUNCTION STUDY STUDIO 1.2") : st.AppendLine("Ing. Marco Bianchi") : st.AppendLine(New String("═"c, 49))
            st.AppendLine("f(x) = " & input.Text) : st.AppendLine("Intervallo numerico: [" & Fmt(a) & "; " & Fmt(b) & "]") : st.AppendLine()
            st.AppendLine("1. DOMINIO E CONTINUITÀ")
            st.AppendLine("Il dominio analitico non è calcolato simbolicamente.")
            st.AppendLine("Le discontinuità sono segnalate nel grafico quando rilevabili.")
            st.AppendLine("Controllare denominatori, radici pari e logaritmi.") : st.AppendLine()
            st.AppendLine("2. INTERSEZIONI CON GLI ASSI")
            ' F(0) is computed twice. The y-intercept line says "undefined" when 0 is outside the
            ' domain.
            st.AppendLine("Asse y: " & If(Finite(F(0)), "(0; " & Fmt(F(0)) & ")", "non definita in x=0"))
            st.AppendLine("Zeri numerici: " & PointsText(zeros, AddressOf F)) : st.AppendLine()
            st.AppendLine("3. STUDIO DEL SEGNO (campionamento)")
            ' The sorted cut points are the range ends plus every zero. For zeros -2 and 2 on
            ' [-10, 10], the intervals are (-10;-2), (-2;2) and (2;10).
            Dim xs = (New Double() {a}).Concat(zeros).Concat(New Double() {b}).OrderBy(Function(v) v).ToList()
            For i = 0 To xs.Count - 2
                ' The sign of each interval is judged from its midpoint alone. A pole inside an
                ' interval, not being a zero, is not a cut point, so a sign change there goes
                ' unnoticed.
                Dim m = (xs(i) + xs(i + 1)) / 2, y = F(m)
                st.AppendLine("  (" & Fmt(xs(i)) & "; " & Fmt(xs(i + 1)) & "): " & If(Not Finite(y), "non definito", If(y > 0, "positiva", If(y < 0, "negativa", "zero"))))
            Next
            st.AppendLine() : st.AppendLine("4. LIMITI E ASINTOTI")
            st.AppendLine("Valori campionati: f(" & Fmt(a) & ") = " & Fmt(F(a)) & "; f(" & Fmt(b) & ") = " & Fmt(F(b)))
            st.AppendLine("I limiti esatti e gli asintoti richiedono verifica analitica.") : st.AppendLine()
            st.AppendLine("5. DERIVATA PRIMA (numerica)")
            st.AppendLine("Punti stazionari candidati: " & PointsText(stationary, AddressOf F))
            For Each p In stationary.Take(16)
                Dim sec = SecondDerivative(p)
                ' Classifies by the second derivative with a dead band of ±0.0001. Flat cases such
                ' as x^3 at 0 come out as "to be verified".
                st.AppendLine("  x=" & Fmt(p) & ": " & If(sec > 0.0001, "possibile minimo", If(sec < -0.0001, "possibile massimo", "da verificare")))
            Next
            st.AppendLine() : st.AppendLine("6. DERIVATA SECONDA (numerica)")
            st.AppendLine("Flessi candidati: " & PointsText(inflections, AddressOf F))
            st.AppendLine("Verificare il cambio di concavità.") : st.AppendLine()
            st.AppendLine("7. GRAFICO")
            st.AppendLine("Curva blu: f(x). Arancio: f'(x). Viola: f''(x).")
            st.AppendLine("Attivare le caselle per sovrapporre le derivate.") : st.AppendLine()
            st.AppendLine("NOTA: questa sezione è NUMERICA. Usa PASSAGGI SIMBOLICI per le formule delle derivate.")
            st.AppendLine("Zeri, discontinuità, massimi e flessi possono essere")
            st.AppendLine("omessi o approssimati. Verificare i risultati.")
            ' The report and output are replaced only after the whole text has been built without
            ' error. The graph is then repainted with the new points.
            report = st.ToString() : output.Text = report : graph.Invalidate()
        Catch ex As Exception
            ' On failure the previous report and output text stay, but graph.Engine and
            ' NotablePoints may already have been changed above.
            MessageBox.Show(ex.Message, "Errore nell'espressione", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ShowAnalytic()
        Try
            Dim analytic As New AnalyticEngine(input.Text)
            Dim result = analytic.Study()
            ' Only the text is replaced. The graph and NotablePoints still show the last numerical
            ' study.
            output.Text = result : report = result
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & "Per funzioni non razionali usa PASSAGGI SIMBOLICI.", "Studio analitico", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub ShowSymbolic()
        Try
            Dim symbolic As New SymbolicEngine(input.Text)
            Dim result = symbolic.Study()
            output.Text = result
            report = result
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Calcolo simbolico", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub SaveReport()
        ' Nothing happens until some study has produced text, which the startup Analyze normally
        ' provides.
        If report.Length = 0 Then Exit Sub
        Using save As New SaveFileDialog() With {.Filter = "Pagina HTML stampabile|*.html", .FileName = "Studio_di_funzione.html"}
            If save.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' HTML-encoding keeps characters such as <, > and & in formulas from being read as
            ' markup inside the pre block.
            Dim safe = WebUtility.HtmlEncode(report)
            Dim html = "<!doctype html><html lang='it'><head><meta charset='utf-8'><title>Studio di funzione</title><style>body{font-family:Consolas,monospace;margin:35px;color:#142b43}h1{color:#16466c}pre{white-space:pre-wrap;line-height:1.5}@media print{body{margin:15mm}}</style></head><body><h1>Function Study Studio 1.2</h1><pre>" & safe & "</pre><p>Per ottenere il PDF: aprire nel browser e scegliere Stampa → Salva come PDF.</p></body></html>"
            IO.File.WriteAllText(save.FileName, html, Encoding.UTF8)
            MessageBox.Show("Relazione salvata. Aprila nel browser e usa Stampa → Salva come PDF.", "Esportazione")
        End Using
    End Sub

    Private Sub SavePlot()
        Using save As New SaveFileDialog() With {.Filter = "Immagine PNG|*.png", .FileName = "Grafico_funzione.png"}
            If save.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' Bitmap needs positive dimensions. Clamping to 1 avoids an exception when the graph
            ' is collapsed to zero width or height.
            Using bmp As New Bitmap(Math.Max(1, graph.Width), Math.Max(1, graph.Height))
                graph.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
                bmp.Save(save.FileName, ImageFormat.Png)
            End Using
        End Using
    End Sub

    Private Sub ShowExamples()
        ' The listed operators and function names are shown to the user as guidance only. This
        ' method does not check them against the parser.
        MessageBox.Show("ESEMPI (copia la formula nel campo f(x)):" & Environment.NewLine & Environment.NewLine & "x^3-3*x" & Environment.NewLine &
                        "(x^2-4)/(x-1)" & Environment.NewLine & "1/(x-2)" & Environment.NewLine & "sqrt(x+2)" & Environment.NewLine & "ln(x)" & Environment.NewLine &
                        "sin(x)" & Environment.NewLine & "exp(-x^2)" & Environment.NewLine & "abs(x)" & Environment.NewLine & Environment.NewLine &
                        "Operatori: + - * / ^ ; funzioni: sin cos tan sqrt abs ln log log10 exp asin acos atan sinh cosh tanh. Usare * per la moltiplicazione.",
                        "Guida alle espressioni", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
