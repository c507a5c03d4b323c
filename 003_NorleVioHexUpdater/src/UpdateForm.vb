''' <summary>The updater's window: the update's progress, run once the window is shown.</summary>
Public Class UpdateForm
    Inherits Form

    Private ReadOnly Progress As New ListBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Helm Extensions Update"
        Width = 640
        Height = 400
        Controls.Add(Progress)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        Call New RunUpdate(Progress).Execute()
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Application.Run(New UpdateForm)
    End Sub
End Class
