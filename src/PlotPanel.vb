' Plots the user's function f(x) on a white panel, along with optional first and second
' derivatives and notable points, reading the x range and toggles from the parent form on every
' repaint. OnPaint samples f to choose a y range that ignores extreme values, then builds two
' mapping lambdas from world to pixel coordinates. It shares those lambdas with the grid, the
' axes, the dots and each DrawCurve call. DrawCurve breaks the line wherever sampling fails or
' jumps.
Imports System.Drawing.Drawing2D

Public Class PlotPanel
    Inherits Panel

    Public Property Engine As ExpressionEngine
    Public Property ParentFormRef As MainForm

    Public Sub New()
        ' Buffering plus redraw-on-resize makes every size change repaint the whole plot without
        ' flicker, because the y scale and rectangle depend on Width and Height.
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    ''' <summary>
    ''' Both NaN and ±Infinity count as unusable samples for scaling and drawing.
    ''' </summary>
    Private Shared Function Finite(v As Double) As Boolean
        Return Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.Clear(Color.White)
        ' Both references are needed to draw anything, so until they are set the panel shows only
        ' the cleared background.
        If Engine Is Nothing OrElse ParentFormRef Is Nothing Then Exit Sub

        Dim lo = ParentFormRef.MinX
        Dim hi = ParentFormRef.MaxX
        ' An empty or reversed range would make (hi - lo) zero or negative in px, so nothing is
        ' drawn.
        If hi <= lo Then Exit Sub

        ' Fixed margins leave room for the y labels on the left, the title on top and the x labels
        ' below, and each side is kept at least 20 pixels on tiny panels.
        Dim plot = New RectangleF(58, 25, Math.Max(20, Width - 85), Math.Max(20, Height - 80))
        Dim samples As New List(Of Double)
        ' 901 evenly spaced samples feed only the y scale; throwing, non-finite and huge (|y| ≥
        ' 100000) values are dropped so poles do not flatten the view.
        For i = 0 To 900
            Dim x = lo + (hi - lo) * i / 900.0
            Try
                Dim y = Engine.Evaluate(x)
                If Finite(y) AndAlso Math.Abs(y) < 100000 Then samples.Add(y)
            Catch
            End Try
        Next

        Dim minY As Double = -5
        Dim maxY As Double = 5
        If samples.Count > 5 Then
            samples.Sort()
            ' With 901 kept samples the indices are floor(900·0.05)=45 and floor(900·0.95)=855.
            ' For example, p5=-1 and p95=3 give span 4, so minY=-1.6 and maxY=3.6; zero always
            ' stays inside the range.
            Dim p5 = samples(CInt(Math.Floor((samples.Count - 1) * 0.05)))
            Dim p95 = samples(CInt(Math.Floor((samples.Count - 1) * 0.95)))
            Dim span = Math.Max(2.0, p95 - p5)
            minY = Math.Min(0.0, p5 - span * 0.15)
            maxY = Math.Max(0.0, p95 + span * 0.15)
            If maxY - minY < 0.001 Then minY -= 1 : maxY += 1
        End If

        ' px maps lo to plot.Left and hi to plot.Right, while py inverts y so minY sits at
        ' plot.Bottom.
        Dim px As Func(Of Double, Single) = Function(x As Double) CSng(plot.Left + (x - lo) / (hi - lo) * plot.Width)
        Dim py As Func(Of Double, Single) = Function(y As Double) CSng(plot.Bottom - (y - minY) / (maxY - minY) * plot.Height)

        Using backGrid As New Pen(Color.FromArgb(230, 235, 241), 1), axis As New Pen(Color.FromArgb(95, 110, 125), 1.4F)
            ' Eleven grid lines in each direction, but y labels go only on even steps, which gives
            ' six labels so they do not crowd.
            For i = 0 To 10
                Dim xv = lo + (hi - lo) * i / 10.0
                Dim xp = px(xv)
                g.DrawLine(backGrid, xp, plot.Top, xp, plot.Bottom)
                g.DrawString(xv.ToString("0.##"), Font, Brushes.DimGray, xp - 13, plot.Bottom + 5)

                Dim yv = minY + (maxY - minY) * i / 10.0
                Dim yp = py(yv)
                g.DrawLine(backGrid, plot.Left, yp, plot.Right, yp)
                If i Mod 2 = 0 Then g.DrawString(yv.ToString("0.##"), Font, Brushes.DimGray, 3, yp - 8)
            Next
            ' Axes are drawn only when zero falls within the visible range.
            If lo <= 0 AndAlso hi >= 0 Then g.DrawLine(axis, px(0), plot.Top, px(0), plot.Bottom)
            If minY <= 0 AndAlso maxY >= 0 Then g.DrawLine(axis, plot.Left, py(0), plot.Right, py(0))
        End Using

        ' Curves are drawn after the grid so they sit on top, and the derivatives come from
        ' callbacks on the parent form.
        DrawCurve(g, plot, lo, hi, minY, maxY, px, py, Function(x) Engine.Evaluate(x), Color.FromArgb(26, 95, 186), 2.5F)
        If ParentFormRef.ShowFirstDerivative Then DrawCurve(g, plot, lo, hi, minY, maxY, px, py, AddressOf ParentFormRef.FirstDerivative, Color.DarkOrange, 1.7F)
        If ParentFormRef.ShowSecondDerivative Then DrawCurve(g, plot, lo, hi, minY, maxY, px, py, AddressOf ParentFormRef.SecondDerivative, Color.MediumPurple, 1.7F)
        If ParentFormRef.ShowPoints Then
            ' Each notable point inside the range is a dot on the f(x) curve.
            For Each x In ParentFormRef.NotablePoints.Where(Function(v) v >= lo AndAlso v <= hi)
                Dim y = Engine.Evaluate(x)
                If Finite(y) Then g.FillEllipse(Brushes.Crimson, px(x) - 4, py(y) - 4, 8, 8)
            Next
        End If

        Using title As New SolidBrush(Color.FromArgb(25, 56, 88)), titleFont As New Font("Segoe UI", 10, FontStyle.Bold)
            g.DrawString("f(x) = " & EngineText(), titleFont, title, 62, 4)
        End Using
    End Sub

    Private Function EngineText() As String
        Return "curva blu"
    End Function

    Private Sub DrawCurve(g As Graphics, plot As RectangleF, lo As Double, hi As Double, minY As Double, maxY As Double, px As Func(Of Double, Single), py As Func(Of Double, Single), fn As Func(Of Double, Double), col As Color, thickness As Single)
        Using curvePen As New Pen(col, thickness)
            Dim have As Boolean = False
            Dim lastP As PointF = PointF.Empty
            ' Roughly 1.6 samples per pixel, with a minimum of 400; a 500-pixel-wide plot uses 800
            ' steps.
            Dim steps = Math.Max(400, CInt(plot.Width * 1.6))
            For i = 0 To steps
                Dim x = lo + (hi - lo) * i / steps
                Dim y As Double
                Try
                    y = fn(x)
                Catch
                    ' Clearing have stops the next valid point from joining across a failed
                    ' sample.
                    have = False
                    Continue For
                End Try
                ' Points up to 30% of the y span beyond either edge are still drawn, so lines run
                ' off the plot edges; points farther out break the curve.
                If Not Finite(y) OrElse y < minY - (maxY - minY) * 0.3 OrElse y > maxY + (maxY - minY) * 0.3 Then
                    have = False
                    Continue For
                End If
                Dim p = New PointF(px(x), py(y))
                ' A vertical jump of 45% or more of the plot height is treated as a discontinuity,
                ' such as an asymptote, and no line is drawn across it.
                If have AndAlso Math.Abs(p.Y - lastP.Y) < plot.Height * 0.45 Then g.DrawLine(curvePen, lastP, p)
                lastP = p
                have = True
            Next
        End Using
    End Sub
End Class
