' Every test drives Windows Forms, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives a MainForm the way a user does: types into f(x), clicks buttons by caption, reads the
''' results box and draws the plot panel to a bitmap.
''' </summary>
Module Ui
    ''' <summary>A button clicks only on a shown form, as it does for the user.</summary>
    Public Function Open() As MainForm
        Dim form As New MainForm()
        form.Show()
        Return form
    End Function

    Public Iterator Function All(Of T As Control)(root As Control) As IEnumerable(Of T)
        For Each c As Control In root.Controls
            If TypeOf c Is T Then Yield DirectCast(c, T)
            For Each inner In All(Of T)(c) : Yield inner : Next
        Next
    End Function

    Public Function Study(form As MainForm, formula As String, caption As String) As String
        All(Of TextBox)(form).First(Function(t) TypeOf t.Parent Is FlowLayoutPanel).Text = formula
        All(Of Button)(form).Single(Function(b) b.Text = caption).PerformClick()
        Return All(Of RichTextBox)(form).Single().Text
    End Function

    Public Function Check(form As MainForm, caption As String) As CheckBox
        Return All(Of CheckBox)(form).Single(Function(c) c.Text = caption)
    End Function

    Public Function Plot(form As MainForm) As Bitmap
        Dim graph = All(Of PlotPanel)(form).Single()
        Dim bmp As New Bitmap(graph.Width, graph.Height)
        graph.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
        Return bmp
    End Function

    Public Function SameImage(a As Bitmap, b As Bitmap) As Boolean
        For x = 0 To a.Width - 1
            For y = 0 To a.Height - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function
End Module
