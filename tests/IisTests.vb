''' <summary>
''' Drives the web-site components through late-bound CreateObject calls against the Host fixture,
''' which seeds the database, replaces the simulated IIS metabase with Host.Metabase and reads it
''' back with Host.MetabaseValues. Parent paths, default documents and forwards each have two
''' stores. With the current panel version, calls with an empty site and server keep state in the
''' panel's tables. Inside Host.WithPanelVersion("3.2.8", ...), the same calls read and write the
''' site's metabase node, such as "7/Root". Temporary URLs, PHP mappings, site lookup and log-folder
''' permissions are checked once each.
''' </summary>
Public Class IisTests
    Public Sub New()
        ' xUnit builds a new instance for every test, so the licence is set before each one;
        ' MainTests shows an unlicensed component logging "Unlicenced" instead of working.
        Host.Licence()
    End Sub

    <Fact>
    Public Sub ParentPathsFollowThePanelOrTheMetabase()
        ' The returned domain Id is the key each parent-path call in this test takes as its last
        ' argument.
        Dim Id As Integer = Host.AddDomain("parent.example")
        Dim Paths As Object = CreateObject("NorleVio.Hex.ParentPaths")
        ' Empty site and server select the panel's own store, and a freshly added domain starts
        ' with parent paths off.
        Assert.False(Paths.Query("", "", Id))
        Assert.True(Paths.Enable("", "", Id))
        Assert.True(Paths.Query("", "", Id))
        ' Disable's result is not checked here; the query after it is what proves the change.
        Paths.Disable("", "", Id)
        Assert.False(Paths.Query("", "", Id))

        ' Site 7 is seeded with the flag on while the panel store was just set off, so the true
        ' result of the first Query below can only come from the metabase.
        Host.Metabase(Host.Site("7", "parent.example", "", Host.Values("AspEnableParentPaths", "True")))
        Host.WithPanelVersion("3.2.8", Sub()
                                           ' The object is created inside the block, so it exists
                                           ' under panel version 3.2.8.
                                           Dim Old As Object = CreateObject("NorleVio.Hex.ParentPaths")
                                           Assert.True(Old.Query("7", Host.WebServer, Id))
                                           Assert.True(Old.Disable("7", Host.WebServer, Id))
                                           ' The flag is written on the site's root node as a
                                           ' single string value.
                                           Assert.Equal(New String() {"False"}, Host.MetabaseValues("7/Root", "AspEnableParentPaths"))
                                           Assert.False(Old.Query("7", Host.WebServer, Id))
                                           Assert.True(Old.Enable("7", Host.WebServer, Id))
                                           Assert.True(Old.Query("7", Host.WebServer, Id))
                                           ' A site that IIS does not have takes the code's error path and nothing is written for it.
                                           Assert.False(Old.Enable("99", Host.WebServer, Id))
                                           Assert.Empty(Host.MetabaseValues("99/Root", "aspEnableParentPaths"))
                                       End Sub)
    End Sub

    <Fact>
    Public Sub DefaultDocumentsAreKeptByThePanel()
        Host.AddDomain("docs.example")
        ' An empty metabase means every list below comes from the panel store alone.
        Host.Metabase("")
        Dim Misc As Object = CreateObject("NorleVio.Hex.Misc")
        ' Resetting first gives a known start, the two-entry default list.
        Misc.ReturnToDefaultDocuments("docs.example", "", Host.WebServer)
        Assert.Equal("Default.htm,Default.asp", Misc.GetDefaultDocuments("docs.example", "", Host.WebServer))
        ' The last argument names the entry to insert before: index.php goes ahead of Default.asp,
        ' giving Default.htm,index.php,Default.asp.
        Misc.AddDocument("docs.example", "", Host.WebServer, "index.php", "Default.asp")
        ' none.htm is not in the list, so last.htm is appended at the end instead.
        Misc.AddDocument("docs.example", "", Host.WebServer, "last.htm", "none.htm")
        Assert.Equal("Default.htm,index.php,Default.asp,last.htm", Misc.GetDefaultDocuments("docs.example", "", Host.WebServer))
        ' True moves an entry one place up, so index.php swaps with Default.htm. False on the next
        ' line moves Default.htm one place down past Default.asp, which gives the list asserted
        ' below.
        Misc.MoveDocument("docs.example", "", Host.WebServer, "index.php", True)
        Misc.MoveDocument("docs.example", "", Host.WebServer, "Default.htm", False)
        Assert.Equal("index.php,Default.asp,Default.htm,last.htm", Misc.GetDefaultDocuments("docs.example", "", Host.WebServer))
        ' The name is given in lower case yet Default.asp is removed, so the match ignores case.
        Misc.RemoveDocument("docs.example", "", Host.WebServer, "default.asp")
        Assert.Equal("index.php,Default.htm,last.htm", Misc.GetDefaultDocuments("docs.example", "", Host.WebServer))
    End Sub

    <Fact>
    Public Sub DefaultDocumentsAreKeptInTheMetabaseBelowPanel329()
        ' Site 8 has no DefaultDoc value, so the 3.2.8 code starts from the default list.
        Host.Metabase(Host.Site("8", "olddocs.example", ""))
        Host.WithPanelVersion("3.2.8", Sub()
                                           Dim Misc As Object = CreateObject("NorleVio.Hex.Misc")
                                           Assert.Equal("Default.htm,Default.asp", Misc.GetDefaultDefaultDocuments("olddocs.example", Host.WebServer))
                                           Assert.Equal("Default.htm,Default.asp", Misc.GetDefaultDocuments("olddocs.example", "8", Host.WebServer))
                                           ' Inserting before Default.htm puts index.php first,
                                           ' and the whole list is stored as one comma-joined
                                           ' value on 8/Root.
                                           Misc.AddDocument("olddocs.example", "8", Host.WebServer, "index.php", "Default.htm")
                                           Assert.Equal(New String() {"index.php,Default.htm,Default.asp"}, Host.MetabaseValues("8/Root", "DefaultDoc"))
                                           ' Default.asp moves up one place past Default.htm, so
                                           ' index.php,Default.htm,Default.asp becomes
                                           ' index.php,Default.asp,Default.htm.
                                           Misc.MoveDocument("olddocs.example", "8", Host.WebServer, "Default.asp", True)
                                           Assert.Equal("index.php,Default.asp,Default.htm", Misc.GetDefaultDocuments("olddocs.example", "8", Host.WebServer))
                                           Misc.RemoveDocument("olddocs.example", "8", Host.WebServer, "index.php")
                                           Misc.RemoveDocument("olddocs.example", "8", Host.WebServer, "Default.asp")
                                           Misc.RemoveDocument("olddocs.example", "8", Host.WebServer, "Default.htm")
                                           ' Once all three entries are gone, the node holds this
                                           ' marker value instead of an empty list, and the getter
                                           ' reports it as "nd".
                                           Assert.Equal(New String() {"hex_nothing"}, Host.MetabaseValues("8/Root", "DefaultDoc"))
                                           Assert.Equal("nd", Misc.GetDefaultDocuments("olddocs.example", "8", Host.WebServer))
                                           ' Resetting removes the DefaultDoc value from the node
                                           ' altogether, after which the getter falls back to the
                                           ' default list again.
                                           Misc.ReturnToDefaultDocuments("olddocs.example", "8", Host.WebServer)
                                           Assert.Empty(Host.MetabaseValues("8/Root", "DefaultDoc"))
                                           Assert.Equal("Default.htm,Default.asp", Misc.GetDefaultDocuments("olddocs.example", "8", Host.WebServer))
                                       End Sub)
    End Sub

    <Fact>
    Public Sub TemporaryUrlsAddABindingARecordAndTheDomainsUrl()
        Dim Id As Integer = Host.AddDomain("temp-site.example")
        Dim TempId As Integer = Host.AddDomain("tempurls.example")
        Host.Exec("INSERT INTO IPAddress (IPAddress, IPMask) VALUES ('192.0.2.10', '192.0.2.10')")
        Host.Exec("INSERT INTO Hex_Settings (S_AccNum, S_ID, S_Value) VALUES ('admin','tempdomain','tempurls.example')")
        Host.Metabase(Host.Site("9", "temp-site.example", "", Host.Values("ServerBindings", "192.0.2.10:80:temp-site.example")))
        Dim Misc As Object = CreateObject("NorleVio.Hex.Misc")
        ' One call makes three changes, each checked below: the URL, a second binding on the same
        ' IP and port, and a DNS record in the tempurls.example zone.
        Assert.True(Misc.AddTempURL("temp-site.example"))
        Assert.Equal("http://temp-site.example.tempurls.example", Misc.GetTempURL("temp-site.example"))
        Assert.Equal(New String() {"192.0.2.10:80:temp-site.example", "192.0.2.10:80:temp-site.example.tempurls.example"}, Host.MetabaseValues("9", "ServerBindings"))
        ' The record sits in the parent zone (TempId), is named after the site's domain and points
        ' at the binding's IP address.
        Assert.Equal(New String() {"temp-site.example|192.0.2.10"}, Host.Column("SELECT HostName || '|' || RecordData FROM DNSRecord WHERE DomainId=@p0", TempId))

        ' Removal undoes all three: the URL is empty, only the original binding remains and the
        ' zone has no record.
        Assert.True(Misc.RemoveTempURL("temp-site.example"))
        Assert.Equal("", Misc.GetTempURL("temp-site.example"))
        Assert.Equal(New String() {"192.0.2.10:80:temp-site.example"}, Host.MetabaseValues("9", "ServerBindings"))
        Assert.Empty(Host.Column("SELECT HostName FROM DNSRecord WHERE DomainId=@p0", TempId))

        ' With skiptempurldns set to 1, AddTempURL still succeeds but no DNS record is created.
        Host.Exec("INSERT INTO Hex_Settings (S_AccNum, S_ID, S_Value) VALUES ('admin','skiptempurldns','1')")
        Assert.True(Misc.AddTempURL("temp-site.example"))
        Assert.Empty(Host.Column("SELECT HostName FROM DNSRecord WHERE DomainId=@p0", TempId))
        ' Every admin setting is deleted, so later tests see neither tempdomain nor
        ' skiptempurldns.
        Host.Exec("DELETE FROM Hex_Settings WHERE S_AccNum='admin'")
    End Sub

    <Fact>
    Public Sub PhpMappingsAreListedFoundAndApplied()
        Dim Id As Integer = Host.AddDomain("php.example")
        ' The PHP service is built by hand: a set of service type 3 holds the service and is bound
        ' to the domain, and the service's script processor path is the php4 executable.
        Dim PhpSet As Integer = Host.Insert("INSERT INTO ServiceSet (ServiceTypeId) VALUES (3)")
        Dim PhpService As Integer = Host.Insert("INSERT INTO Service (ServiceName, ServerId, ServiceTypeId, InterfaceId) VALUES ('PHP', @p0, 3, 0)", Host.ServerId)
        Host.Exec("INSERT INTO ServiceSet_Service (ServiceSetId, ServiceId) VALUES (@p0, @p1); INSERT INTO HostDomain_ServiceSet (DomainId, ServiceSetId) VALUES (@p2, @p0)", PhpSet, PhpService, Id)
        Host.Exec("INSERT INTO ServiceProperty (ServiceId, PropertyName, PropertyValue) VALUES (@p0, 'PHPScriptProcessor', 'C:\php4\php.exe')", PhpService)
        ' Site 11's .php map points at that same php4 path, which is what makes the default
        ' mapping current below.
        Host.Metabase(Host.Site("11", "php.example", "", Host.Values("ScriptMaps", ".asp,C:\asp.dll,1", ".php,C:\php4\php.exe,5,GET,POST")))

        Dim Php As Object = CreateObject("NorleVio.Hex.PHPChanger")
        ' A DEFAULT mapping for the server exists before any mapping is added.
        Assert.Equal(New String() {"Default PHP Version"}, Host.Column("SELECT P_Title FROM Hex_PHP WHERE P_Map='DEFAULT' AND P_Server=@p0", Host.ServerName))
        Assert.True(Php.AddMapping("PHP 5", "C:\php5\php-cgi.exe", Host.ServerName))
        ' ListMappingIDs fills a cursor that StartMappings, MoreMappings and the Mapping accessors
        ' walk; the loop keys each row's number by its script map path.
        Php.ListMappingIDs(Id)
        Dim Found As New Dictionary(Of String, Integer)
        Php.StartMappings()
        While Php.MoreMappings()
            ' Server names come back in upper case, hence the ToUpper in the comparison.
            If Php.MappingServerName() = Host.ServerName.ToUpper Then Found(Php.MappingScriptMap()) = Php.MappingNumber()
        End While
        ' The lookup returns the mapping number as a string. The map's php4 path equals the
        ' service's processor path, so DEFAULT is the match.
        Assert.Equal(CStr(Found("DEFAULT")), Php.FindCurrentMapping(Id, 11, Host.WebServer))

        ' Only the executable of the .php entry changes; its flags 5,GET,POST and the .asp entry
        ' stay as they were.
        Php.UpdateMap(Id, 11, Host.WebServer, Found("C:\php5\php-cgi.exe"))
        Assert.Equal(New String() {".asp,C:\asp.dll,1", ".php,C:\php5\php-cgi.exe,5,GET,POST"}, Host.MetabaseValues("11/Root", "ScriptMaps"))
        ' The change is also recorded as a property of the domain.
        Assert.Equal(New String() {"True"}, Host.Column("SELECT PropertyValue FROM HostDomainProperty WHERE DomainId=@p0 AND PropertyName='SiteSetting3'", Id))
        Php.ListMappingIDsA()
        Assert.Equal(CStr(Found("C:\php5\php-cgi.exe")), Php.FindCurrentMapping(Id, 11, Host.WebServer))

        ' After the php5 mapping is deleted the site still points at php5, so no listed mapping
        ' matches and the result is "0".
        Php.DeleteMapping(Found("C:\php5\php-cgi.exe"))
        Php.ListMappingIDs(Id)
        Assert.Equal("0", Php.FindCurrentMapping(Id, 11, Host.WebServer))

        ' A mapping to the default path is listed with the rest, and either one is found.
        Assert.True(Php.AddMapping("PHP 4", "C:\php4\php.exe", Host.ServerName))
        ' Pointing the site back at the DEFAULT number restores the php4 path, which now matches
        ' both DEFAULT and PHP 4; the test only requires that some mapping is found.
        Php.UpdateMap(Id, 11, Host.WebServer, Found("DEFAULT"))
        Php.ListMappingIDs(Id)
        Dim Titles As New List(Of String)
        Php.StartMappings()
        While Php.MoreMappings()
            Titles.Add(Php.MappingTitle())
        End While
        Assert.Contains("PHP 4", Titles)
        Assert.NotEqual("0", Php.FindCurrentMapping(Id, 11, Host.WebServer))
        Php.Close()
    End Sub

    <Fact>
    Public Sub ForwardsAreKeptByThePanelAndCountedAtEachLevel()
        ' fwcust is a level-2 account under reseller fwres, so the same forward can be counted at
        ' each level.
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, ResellerAccountNumber) VALUES ('fwcust', 2, 'fwres')")
        Dim Id As Integer = Host.AddDomain("forward.example", "fwcust", 41)
        Dim Other As Integer = Host.AddDomain("plain.example", "fwcust", 41)
        Dim Forwards As Object = CreateObject("NorleVio.Hex.Forwards")
        ' The arguments are URL, exact and permanent. 0 means success, and the comma is kept as
        ' part of the URL.
        Assert.Equal(0, Forwards.SetForwarding(Id, "http://target.example/a,b", True, True))
        Assert.True(Forwards.GetForwardInfo(Id))
        Assert.Equal("http://target.example/a,b", Forwards.ForwardURL())
        Assert.True(Forwards.ForwardExact())
        Assert.True(Forwards.ForwardPermanant())
        Assert.False(Forwards.GetForwardInfo(Other))
        ' Each pair is a level and the key at that level: 6 with no key, the reseller at 5, the
        ' account at 4, the domain Id at 3 and 41 at 1. Every one counts the single forward.
        For Each Level As Object() In New Object()() {New Object() {6, ""}, New Object() {5, "fwres"}, New Object() {4, "fwcust"}, New Object() {3, CStr(Id)}, New Object() {1, "41"}}
            Assert.Equal(1, Forwards.Usage(Level(0), Level(1)))
        Next
        Assert.Equal(0, Forwards.Usage(3, CStr(Other)))
        Assert.True(Forwards.ClearForwarding(Id))
        Assert.False(Forwards.GetForwardInfo(Id))
        ' Clearing the domain's forward drops the count at the reseller level back to zero.
        Assert.Equal(0, Forwards.Usage(5, "fwres"))
    End Sub

    <Fact>
    Public Sub ForwardsAreKeptInTheMetabaseBelowPanel329UpToTheLimit()
        Dim Id As Integer = Host.AddDomain("oldforward.example")
        Dim Package As Integer = CInt(Host.Scalar("SELECT PackageId FROM HostDomain WHERE DomainId=@p0", Id))
        ' A second domain is put straight into the same package, so both share the limit set next.
        Dim Second As Integer = Host.Insert("INSERT INTO HostDomain (DomainName, PackageId, ServerId) VALUES ('second.example', @p0, @p1)", Package, Host.ServerId)
        ' The package may hold only one web forward.
        Host.Exec("INSERT INTO PackageLimit (PackageId, LimitPropertyName, LimitValue) VALUES (@p0, 'MaxHexWebForwards', '1')", Package)
        Host.Metabase(Host.Site("12", "oldforward.example", "") & Host.Site("13", "second.example", ""))
        Host.WithPanelVersion("3.2.8", Sub()
                                           Dim Forwards As Object = CreateObject("NorleVio.Hex.Forwards")
                                           Assert.Equal(0, Forwards.SetForwarding(Id, "http://target.example/", False, True))
                                           ' Permanent is written as a suffix on the redirect
                                           ' value; exact false adds nothing to it.
                                           Assert.Equal(New String() {"http://target.example/, PERMANENT"}, Host.MetabaseValues("12/Root", "HttpRedirect"))
                                           Assert.True(Forwards.GetForwardInfo(Id))
                                           Assert.Equal("http://target.example/", Forwards.ForwardURL())
                                           Assert.False(Forwards.ForwardExact())
                                           Assert.True(Forwards.ForwardPermanant())
                                           ' The package already has its one forward, so the
                                           ' second domain is refused with 2.
                                           Assert.Equal(2, Forwards.SetForwarding(Second, "http://other.example/", False, False))
                                           ' Changing the domain that already forwards returns 0,
                                           ' so the limit only stops new forwards.
                                           Assert.Equal(0, Forwards.SetForwarding(Id, "http://changed.example/", True, False))
                                           ' Level 2 counts by package Id, and the change left one
                                           ' forward, not two.
                                           Assert.Equal(1, Forwards.Usage(2, CStr(Package)))
                                           Assert.True(Forwards.ClearForwarding(Id))
                                           Assert.Empty(Host.MetabaseValues("12/Root", "HttpRedirect"))
                                           Assert.Equal(0, Forwards.Usage(2, CStr(Package)))
                                       End Sub)
    End Sub

    <Fact>
    Public Sub SitesAndServersAreFoundForADomain()
        Host.AddDomain("found.example")
        ' Site 4 is stored as FOUND.example, so the lookup below shows that domain matching
        ' ignores case.
        Host.Metabase(Host.Site("3", "other.example", "") & Host.Site("4", "FOUND.example", ""))
        Dim Misc As Object = CreateObject("NorleVio.Hex.Misc")
        Assert.Equal("4", Misc.GetIISSite("found.example", Host.WebServer))
        ' A domain with no site gives Nothing rather than an empty string.
        Assert.Null(Misc.GetIISSite("missing.example", Host.WebServer))
        Assert.Equal(Host.WebServer, Misc.ServerName("found.example"))
        Assert.Equal(Host.ServerName, Misc.ServerNetBiosName("found.example"))
        ' The parent-path and PHP components also expose the same site and server lookups.
        Assert.Equal("4", CreateObject("NorleVio.Hex.ParentPaths").GetIISSite("found.example", Host.WebServer))
        Assert.Equal(Host.ServerName, CreateObject("NorleVio.Hex.PHPChanger").ServerNetBiosName("found.example"))
    End Sub

    <Fact>
    Public Sub LogFolderPermissionsAreResetForOneDomainOrAll()
        Host.AddDomain("logs-one.example")
        ' Runs is a shared list that records each ACL run as path|number; it is cleared because it
        ' persists across tests.
        Dim Runs As ArrayList = setacl_int.SetACLClass.Runs
        Runs.Clear()
        CreateObject("NorleVio.Hex.LogFiles").MSFTPFix("logs-one.example")
        ' One domain gives two runs on its log folder, 64 then 128, in that order.
        Assert.Equal(New Object() {"D:\logs\logs-one.example|64", "D:\logs\logs-one.example|128"}, Runs.ToArray)
        Runs.Clear()
        CreateObject("NorleVio.Hex.LogFiles").MSFTPFix()
        ' Without a domain, every HostDomain row is processed with two runs each.
        Assert.Equal(2 * CInt(Host.Scalar("SELECT COUNT(*) FROM HostDomain")), Runs.Count)
        Assert.Contains("D:\logs\logs-one.example|128", Runs.ToArray)
    End Sub
End Class
