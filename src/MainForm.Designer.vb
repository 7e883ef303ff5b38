Partial Class MainForm
    Inherits Form

    Private ReadOnly input As New TextBox()
    Private ReadOnly xminBox As New NumericUpDown()
    Private ReadOnly xmaxBox As New NumericUpDown()
    Private ReadOnly output As New RichTextBox()
    Private ReadOnly graph As New PlotPanel()
    Private ReadOnly showD1 As New CheckBox()
    Private ReadOnly showD2 As New CheckBox()
    Private ReadOnly showNotable As New CheckBox()
End Class
