''' <summary>Shows what stopped the update.</summary>
Class ExceptionDisplay
    Inherits Form

    Public Sub New(ByVal ex As Exception)
        Text = "Helm Extensions Update Error"
        Width = 640
        Height = 400
        Dim OK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        ' The text box is added before the bottom-docked button, so the button is laid out first
        ' and the text box fills only the space that remains.
        Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = ex.ToString})
        Controls.Add(OK)
        AcceptButton = OK
    End Sub
End Class
