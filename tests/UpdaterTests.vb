''' <summary>
''' Runs the built updater under mono against a staged payload, a registry install path and an XML
''' file that stands in for the COM+ catalog. It watches the X window list until the updater's error
''' window appears or the process exits. It runs the updater twice: the first run installs the
''' resources, and the second backs up the changed resources before copying over them. It then
''' checks the installed files, the rewritten catalog and the unchanged registry version.
''' </summary>
Public Class UpdaterTests
    ''' <summary>
    ''' Returns the X server's full window tree as text, in which xwininfo prints window names
    ''' inside double quotes.
    ''' </summary>
    Private Shared Function Windows() As String
        Dim Info As New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using Lister As Process = Process.Start(Info)
            Return Lister.StandardOutput.ReadToEnd
        End Using
    End Function

    <Fact>
    Public Sub TheUpdateRunsUntilCOMPlusRegistrationAndShowsWhyItStopped()
        Host.Start()
        Dim Work As String = Path.Combine(Host.Root, "update")
        Dim Payload As String = Path.Combine(Work, "payload")
        ' The trailing "/" lets later paths be built by plain concatenation, such as Install &
        ' "resources/page.asp".
        Dim Install As String = Path.Combine(Work, "install") & "/"
        Directory.CreateDirectory(Path.Combine(Payload, "resources", "images"))
        Directory.CreateDirectory(Install)
        For Each Name As String In New String() {"NorleVioHexUpdater.exe", "NorleVioHexExternalUpdateCode.dll", "ComAdminStub.dll", "hex.dll", "hex.sql"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name), Path.Combine(Payload, Name))
        Next
        ' The built file's lower-case name is copied under the mixed-case name the updater expects
        ' in the payload.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "newssend.exe"), Path.Combine(Payload, "NewsSend.exe"))
        ' The release's other files are not part of this build.
        For Each Name As String In New String() {"interfaces.dll", "pht_hex.dll", "setup.exe", "hexdisk.exe", "hextask.exe", "intergration.exe", "updateTo1_0_1.sql", "updateTo1_1_0.sql", "updateTo1_1_1.sql", "Hex Release History.txt"}
            ' Each placeholder's content is its own file name, so a copy under another name shows
            ' where it came from, as reintergrate.exe does below.
            File.WriteAllText(Path.Combine(Payload, Name), Name)
        Next
        File.WriteAllText(Path.Combine(Payload, "resources", "page.asp"), "new page")
        File.WriteAllText(Path.Combine(Payload, "resources", "images", "logo.gif"), "logo")
        Host.SetRegistry("SOFTWARE\PW New Media\Helm Extensions", "Version", "1.1.0")
        Host.SetRegistry("SOFTWARE\PW New Media\HelmTools\Products", "Hex", Install)
        Dim Catalog As String = Path.Combine(Work, "complus.xml")
        ' The catalog starts with one Helm Extensions application that has a single role named
        ' Old.
        File.WriteAllText(Catalog, "<catalog><collection name='Applications'><object key='{1}'><value name='Name'>Helm Extensions</value><collection name='Roles'><object key='{2}'><value name='Name'>Old</value></object></collection></object></collection></catalog>")

        Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(Payload, "NorleVioHexUpdater.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Start.EnvironmentVariables("COMPLUS_CATALOG") = Catalog
        Start.EnvironmentVariables("MONO_REGISTRY_PATH") = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        Dim Run As Action = Sub()
                                Using Updater As Process = Process.Start(Start)
                                    Dim Shown As String = ""
                                    ' 300 polls at 100 ms each wait about 30 seconds at most.
                                    For I As Integer = 1 To 300
                                        Shown = Windows()
                                        ' The closing quote makes the match exact, so "Helm
                                        ' Extensions Update" does not also match the error
                                        ' window's title.
                                        If Shown.Contains("""Helm Extensions Update Error""") OrElse Updater.HasExited Then Exit For
                                        Threading.Thread.Sleep(100)
                                    Next
                                    ' The error dialog keeps the updater alive, so it is killed
                                    ' before the next run or the assertions.
                                    If Not Updater.HasExited Then Updater.Kill()
                                    Assert.Contains("""Helm Extensions Update Error""", Shown)
                                    Assert.Contains("""Helm Extensions Update""", Shown)
                                End Using
                            End Sub

        ' A first install has no resources folder yet; a second run backs up the old resources.
        Run()
        Assert.Equal("new page", File.ReadAllText(Install & "resources/page.asp"))
        File.WriteAllText(Install & "resources/page.asp", "old page")
        Run()
        Assert.True(File.Exists(Install & "hex.dll"))
        Assert.Equal("intergration.exe", File.ReadAllText(Install & "reintergrate.exe"))
        Assert.Equal("new page", File.ReadAllText(Install & "resources/page.asp"))
        Assert.Equal("logo", File.ReadAllText(Install & "resources/images/logo.gif"))
        ' A backup folder matching resources_* must hold the "old page" copy written between the
        ' two runs.
        Assert.Contains(Directory.GetDirectories(Install & "backups", "resources_*"), Function(Backup) File.Exists(Path.Combine(Backup, "page.asp")) AndAlso File.ReadAllText(Path.Combine(Backup, "page.asp")) = "old page")

        Dim Saved As New Xml.XmlDocument
        Saved.Load(Catalog)
        ' After two runs the catalog still has one application, so the updater did not add a
        ' duplicate.
        Assert.Equal(1, Saved.SelectNodes("//collection[@name='Applications']/object").Count)
        Assert.StartsWith("COM+ Application for Helm Extensions", Saved.SelectSingleNode("//value[@name='Description']").InnerText)
        ' The Old role is gone, and Control Panel and System are listed in that order.
        Assert.Equal("Control Panel|System", String.Join("|", (From Role As Xml.XmlNode In Saved.SelectNodes("//collection[@name='Roles']/object/value[@name='Name']") Select Role.InnerText)))
        Assert.Equal("HELM_WEB", Saved.SelectSingleNode("//collection[@name='UsersInRole']/object/value[@name='User']").InnerText)
        ' The run stopped before the registry step, which writes the new version.
        Assert.Equal("1.1.0", Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PW New Media\Helm Extensions", "Version", ""))
    End Sub
End Class
