''' <summary>
''' Checks the main component's licence state, proxy setting, version rule, layered settings, icon
''' switches and domain import, each through a late-bound object created after Host.Start. Most
''' tests call Go on a new object first. SetInfo then fixes the account, its level and the account
''' above before settings or icons are read. Host.Reload and Host.Licence change what a new object
''' sees, and tests that change them restore them at the end.
''' </summary>
Public Class MainTests
    Public Sub New()
        ' xUnit makes a new instance per test, so the host is started before each one.
        Host.Start()
    End Sub

    <Fact>
    Public Sub UnlicensedMainReportsItsStateAndRefusesABadKey()
        ' After a plain reload, the new object reports no licence.
        Host.Reload()
        Dim Main As Object = CreateObject("NorleVio.Hex.Main")
        Main.Go()
        Assert.False(Main.Licenced())
        Assert.Equal("UNLICENCED", Main.LicenceInfo())
        Assert.True(Main.LicenceNeedsUpdate())
        Assert.NotEqual("Never", Main.UpdatedOn())
        ' The mark lets ErrorsSince return only the error-log lines written after this point.
        Dim Mark As Long = Host.ErrorMark()
        ' The bad key is refused, and the reason is logged rather than returned.
        Assert.False(Main.UpdateLicenceInformation("ABCD-EFGH-IJKL-MNOP-QRST", "HPPROD1011", "Owner", "Company"))
        Assert.Contains("Invalid Licence Key", Host.ErrorsSince(Mark))
        Assert.False(Main.UpdateLicence())
        ' Go raises "Unlicenced" from the constructor; Mono's activation of a ServicedComponent
        ' drops an exception thrown there, so the refusal is seen in error.log.
        Mark = Host.ErrorMark()
        CreateObject("NorleVio.Hex.Tasks")
        Assert.Contains("Unlicenced", Host.ErrorsSince(Mark))
    End Sub

    <Fact>
    Public Sub ProxyIsKeptInConfig()
        Dim Main As Object = CreateObject("NorleVio.Hex.Main")
        Main.Go()
        ' The proxy is stored in config.xml as a proxy element with host and port attributes; the
        ' port comes back as a string.
        Main.SetProxy("proxy.example", 3128)
        Assert.Equal("proxy.example", Main.ProxyHost())
        Assert.Equal("3128", Main.ProxyPort())
        Assert.Contains("<proxy host=""proxy.example"" port=""3128""", File.ReadAllText(Host.HexDir & "config.xml"))
        ' An empty host with port 0 removes the element rather than writing empty values.
        Main.SetProxy("", 0)
        Assert.Equal("", Main.ProxyHost())
        Assert.DoesNotContain("<proxy", File.ReadAllText(Host.HexDir & "config.xml"))
    End Sub

    <Fact>
    Public Sub VersionAndThePanelVersionRule()
        Dim Main As Object = CreateObject("NorleVio.Hex.Main")
        Assert.Equal("v1.1.2 22nd January 2006", Main.Version())
        ' Each pair is a panel version and the expected Ver329 result: true for 3.2.9 and 3.3.0,
        ' false for 3.2.8 and 3.1.9, and also false for 4.0.0.
        For Each Item As String() In New String()() {New String() {"3.2.9", "True"}, New String() {"3.2.8", "False"}, New String() {"3.3.0", "True"}, New String() {"3.1.9", "False"}, New String() {"4.0.0", "False"}}
            ' Reload sets the version, and a new object is created after it for each check.
            Host.Reload(Item(0))
            Assert.Equal(Boolean.Parse(Item(1)), CreateObject("NorleVio.Hex.Main").Ver329())
        Next
        ' Restores the default environment for later tests.
        Host.Reload()
    End Sub

    <Fact>
    Public Sub SettingsLayerTheAccountAboveOverTheDefaults()
        Host.Exec("INSERT INTO Hex_Settings (S_AccNum, S_ID, S_Value) VALUES ('default','colour','blue'),('ADMIN','colour','red'),('default','size','10')")
        Dim Reseller As Object = CreateObject("NorleVio.Hex.Main")
        Reseller.Go()
        Reseller.SetInfo("res1", 1, "")
        ' res1 has no row, so ADMIN's red wins over the default blue, and the key matches despite
        ' the capital C.
        Assert.Equal("red", Reseller.HexSetting("Colour", False))
        ' size exists only under default, so 10 comes from there.
        Assert.Equal("10", Reseller.HexSetting("size", False))
        Reseller.SetHexSetting("Colour", "green")
        ' The second write replaces the first, leaving one row for res1.
        Reseller.SetHexSetting("colour", "yellow")
        ' With True, only the account's own row is read.
        Assert.Equal("yellow", Reseller.HexSetting("colour", True))
        Assert.Equal(New String() {"yellow"}, Host.Column("SELECT S_Value FROM Hex_Settings WHERE S_AccNum='res1'"))
        ' The third argument skips the account's own row and reads from the level above, so red
        ' comes back.
        Assert.Equal("red", Reseller.HexSetting("colour", True, True))

        Dim User As Object = CreateObject("NorleVio.Hex.Main")
        User.Go()
        User.SetInfo("user1", 2, "res1")
        ' user1 has no row, so its reseller res1's yellow wins over ADMIN's red.
        Assert.Equal("yellow", User.HexSetting("colour", False))
        ' With no row of its own, the own-only read gives Nothing.
        Assert.Null(User.HexSetting("colour", True))
        Assert.Null(User.HexSetting("missing", False))
    End Sub

    <Fact>
    Public Sub IconsFollowTheLicenceTheAdminAndTheDefaults()
        Host.Licence()
        Dim Admin As Object = CreateObject("NorleVio.Hex.Main")
        Admin.Go()
        Admin.SetInfo("helmadmin", 0, "")
        Assert.True(Admin.HexIconOK("main", False))
        Assert.True(Admin.HexIconOK("parent", False))
        ' Values written with the third argument True are read back by HexIconOK called with True,
        ' True.
        Admin.SetHexIcon("parent", True, True)
        Admin.SetHexIcon("php", False, True)
        Assert.True(Admin.HexIconOK("parent", True, True))
        Assert.False(Admin.HexIconOK("php", True, True))
        ' Without the third argument, the value lands in Hex_Icons under ADMIN.
        Admin.SetHexIcon("parent", True)
        Assert.Equal(New String() {"True"}, Host.Column("SELECT I_Value FROM Hex_Icons WHERE I_AccNum='ADMIN' AND I_ID='parent'"))

        Dim User As Object = CreateObject("NorleVio.Hex.Main")
        User.Go()
        User.SetInfo("user2", 2, "res2")
        ' The user sees parent on and php off, as the admin set them; an icon no one set is off.
        Assert.True(User.HexIconOK("parent", False))
        Assert.False(User.HexIconOK("php", False))
        Assert.False(User.HexIconOK("unknown-icon", False))
        Assert.True(User.ModuleAvailable("forward"))

        ' A different licence key turns off the parent module and its icon, even though the admin
        ' enabled the icon.
        Host.Licence("HPPROD1010")
        Dim Free As Object = CreateObject("NorleVio.Hex.Main")
        Free.Go()
        Free.SetInfo("user2", 2, "res2")
        Assert.False(Free.ModuleAvailable("parent"))
        Assert.False(Free.HexIconOK("parent", False))
        ' Restores the full licence for later tests.
        Host.Licence()
    End Sub

    <Fact>
    Public Sub ProcessDomainsAddsTheNewPanelDomains()
        ' The domain exists only in the panel's own table.
        Host.Exec("INSERT INTO HostDomain (DomainName, PackageId) VALUES ('new-domain.example', 77)")
        Dim Main As Object = CreateObject("NorleVio.Hex.Main")
        Main.Go()
        Main.ProcessDomains()
        ' A second run adds no second row, since the query expects exactly one.
        Main.ProcessDomains()
        Assert.Equal(New String() {"77"}, Host.Column("SELECT D_PackageId FROM Hex_Domains WHERE D_DomainName='new-domain.example'"))
    End Sub
End Class
