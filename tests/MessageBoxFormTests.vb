''' <summary>
''' Sets the caption, text and two gradient colours on a message box form, then checks the label
''' texts, the colours at the panel's left and right edges, and that its button disposes the form.
''' </summary>
Public Class MessageBoxFormTests

    <Fact>
    Public Sub MessageBox_ShowsCaptionTextAndGradientAndOkCloses()
        Dim Box As New MessageBoxDemo.MessageBoxForm()
        Box.MessageBoxCaption = "Caption"
        Box.MessageBoxText = "Some text"
        Box.MessageBoxGradientBegin = Color.Red
        Box.MessageBoxGradientEnd = Color.Blue
        Box.Show()

        ' The first child control is taken as the panel that holds the labels, paints the gradient
        ' and owns the single button.
        Dim Panel As Control = Box.Controls(0)
        Dim Shown As New Bitmap(Panel.Width, Panel.Height)
        Panel.DrawToBitmap(Shown, New Rectangle(0, 0, Panel.Width, Panel.Height))
        Dim Texts As String() = Panel.Controls.OfType(Of Label).Select(Function(l) l.Text).ToArray()

        Assert.Contains("Caption", Texts)
        Assert.Contains("Some text", Texts)
        ' The gradient runs from the begin colour on the left to the end colour on the right.
        Assert.Equal(Color.Red.ToArgb(), Shown.GetPixel(0, Panel.Height - 1).ToArgb())
        ' The right column is checked with a tolerance of 5 per channel because a linear
        ' gradient's last pixel need not land exactly on Blue (B 255, R 0).
        Assert.InRange(Shown.GetPixel(Panel.Width - 1, Panel.Height - 1).B, 250, 255)
        Assert.InRange(Shown.GetPixel(Panel.Width - 1, Panel.Height - 1).R, 0, 5)

        Panel.Controls.OfType(Of Button).Single().PerformClick()
        Assert.True(Box.IsDisposed)
    End Sub

End Class
