''' <summary>Installs the add-on's panel files into the control panel's folder.</summary>
Class Intergrators

    Public Event OutputText(ByVal Text As String)

    ''' <summary>Copies each of Locs from the install's resources folder to the same place under PanelPath.</summary>
    Public Sub Install(ByVal PanelPath As String, ByVal Locs As String())
        RaiseEvent OutputText("Integrating with Helm")
        For Each Loc As String In Locs
            RaiseEvent OutputText("    ... " & Loc)
            Dim Target As String = PanelPath & Loc
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Target))
            System.IO.File.Copy(Installdata.getdata("path") & "resources\" & Loc, Target, True)
        Next
    End Sub

End Class
