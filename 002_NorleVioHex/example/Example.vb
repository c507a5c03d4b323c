''' <summary>
''' Plays the control panel's part: hex.dll is loaded by the panel's pages through COM, and a page
''' creates the classes by ProgID. "install" makes hex.dll's tables, as the installer does.
''' </summary>
Module Example
    Sub Main(ByVal Args As String())
        If Args.Length > 0 AndAlso Args(0) = "install" Then
            Dim Functions As Object = CreateObject("NorleVio.Hex.SystemFunctions")
            Functions.CreateDatabaseStructure()
            Functions.Close()
            Return
        End If

        Dim Hex As Object = CreateObject("NorleVio.Hex.Main")
        Hex.Go()
        Hex.SetInfo("ADMIN", 0, "")
        Console.WriteLine("Hex " & Hex.Version())
        Console.WriteLine("Licence: " & Hex.LicenceInfo() & If(Hex.Licenced(), " (licensed)", " (not licensed)"))
        Console.WriteLine("support_mail setting: " & Hex.HexSetting("support_mail", False))
        For Each Icon As String In New String() {"main", "parent", "space"}
            Console.WriteLine("Icon " & Icon & ": " & If(Hex.HexIconOK(Icon, False), "shown", "hidden"))
        Next
        Hex.Close()
    End Sub
End Module
