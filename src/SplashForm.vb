' Borderless splash screen that draws its own graphics and closes itself after a fixed delay. The
' timer is started in OnShown, so the 2.1-second countdown begins only once the form is visible.
' The tick stops the timer and sets an OK result, which ends the modal ShowDialog in the caller.
' OnPaint draws a gradient background, a frame, a grid, a sample cubic curve and text blocks in
' fixed pixel positions that assume the 660×350 client size.
Imports System.Drawing.Drawing2D

Partial Public Class SplashForm

    Private ReadOnly startupTimer As New Timer With {.Interval = 2100}

    Public Sub New()
        Text = "Function Study Studio 1.2"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        ClientSize = New Size(660, 350)
        BackColor = Color.FromArgb(9, 28, 49)
        DoubleBuffered = True
        AddHandler startupTimer.Tick, AddressOf OnTimerTick
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        startupTimer.Start()
    End Sub

    Private Sub OnTimerTick(sender As Object, e As EventArgs)
        ' Stopping first keeps a second tick from trying to close an already closing form.
        startupTimer.Stop()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using backGradient As New LinearGradientBrush(ClientRectangle, Color.FromArgb(9, 28, 49), Color.FromArgb(22, 65, 103), 20.0F)
            g.FillRectangle(backGradient, ClientRectangle)
        End Using

        Using framePen As New Pen(Color.FromArgb(232, 181, 82), 3)
            g.DrawRectangle(framePen, 2, 2, ClientSize.Width - 5, ClientSize.Height - 5)
        End Using

        Using gridPen As New Pen(Color.FromArgb(35, 95, 135), 1)
            ' Grid spans x 36–630 and y 45–252 in 36-pixel steps.
            For x = 36 To 630 Step 36
                g.DrawLine(gridPen, x, 45, x, 252)
            Next
            For y = 45 To 252 Step 36
                g.DrawLine(gridPen, 30, y, 630, y)
            Next
        End Using

        Dim pts As New List(Of PointF)
        For i = 0 To 200
            ' Plots y = x³ − 3x for x in [−3, 3], with x scaled by 73 and centred at pixel 330 and
            ' y scaled by 10 around 148. At x=−3, y=−18, which maps to pixel (111, 328).
            Dim x = -3.0 + 6.0 * i / 200.0
            Dim y = x * x * x - 3.0 * x
            pts.Add(New PointF(CSng(330.0 + x * 73.0), CSng(148.0 - y * 10.0)))
        Next

        Using curvePen As New Pen(Color.FromArgb(232, 181, 82), 3)
            g.DrawLines(curvePen, pts.ToArray())
        End Using

        Using title As New Font("Segoe UI", 23, FontStyle.Bold),
              subtitle As New Font("Segoe UI", 13, FontStyle.Regular),
              meta As New Font("Segoe UI", 11, FontStyle.Regular),
              shadow As New SolidBrush(Color.FromArgb(9, 28, 49)),
              accent As New SolidBrush(Color.FromArgb(255, 210, 120)),
              textBrush As New SolidBrush(Color.White)
            ' The dark block behind the text keeps it readable over the grid and curve.
            g.FillRectangle(shadow, 45, 90, 570, 114)
            g.DrawString("FUNCTION STUDY STUDIO", title, accent, 65, 99)
            g.DrawString("Studio analitico e simbolico delle funzioni", subtitle, textBrush, 68, 153)
            g.DrawString("Versione 1.2", subtitle, accent, 68, 216)
            g.DrawString("Ing. Marco Bellini", meta, textBrush, 68, 280)
            g.DrawString("www.studio-funzioni.example", meta, textBrush, 68, 307)
        End Using
    End Sub

End Class
