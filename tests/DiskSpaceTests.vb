''' <summary>
''' One panel domain with a web folder and a service of every kind that DiskSpace measures, each in
''' a service set of its own; the files sit where each server keeps them, under this run's folder.
''' </summary>
Public Class DiskPanel
    Public Shared DomainId As Integer
    Public Shared Services As New Dictionary(Of String, Integer)
    Public Shared MailRoots As New Dictionary(Of String, String)

    Private Shared Sub Write(ByVal FilePath As String, ByVal Bytes As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        File.WriteAllBytes(FilePath, New Byte(Bytes - 1) {})
    End Sub

    Public Shared Sub Make()
        Host.Licence()
        If DomainId <> 0 Then Return
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, ResellerAccountNumber) VALUES ('diskres',1,'ADMIN'),('diskcust',2,'diskres')")
        DomainId = Host.AddDomain("disk.example", "diskcust")
        Host.Exec("INSERT INTO POP3Account (DomainId, POP3Username) VALUES (@p0, 'joe')", DomainId)
        Dim Web As String = Path.Combine(Host.Root, "WEB1", "D$", "sites", "disk.example")
        Write(Path.Combine(Web, "logs", "ex.log"), 2048)
        Write(Path.Combine(Web, "db", "shop.mdb"), 1024)
        Write(Path.Combine(Web, "wwwroot", "index.htm"), 4096)
        Write(Path.Combine(Web, "cgi-bin", "run.cgi"), 1024)
        Write(Path.Combine(Web, "readme.txt"), 1024)

        Dim Mail As String = Path.Combine(Host.Root, "mail")
        Write(Path.Combine(Mail, "me", "disk.example", "MAILROOT", "joe", "1.MAI"), 2048)
        Write(Path.Combine(Mail, "me", "disk.example", "MAILROOT", "joe", "note.txt"), 1024)
        Write(Path.Combine(Mail, "md", "disk.example", "joe", "1.msg"), 1024)
        Write(Path.Combine(Mail, "hm", "disk.example", "joe", "1.eml"), 3072)
        Write(Path.Combine(Mail, "mk", "disk.example", "joe", "1.tmp"), 1024)
        Write(Path.Combine(Mail, "mk", "disk.example", "joe", "1.imap"), 1536)
        Write(Path.Combine(Mail, "im", "disk.example", "Users", "joe", "box"), 2048)
        Write(Path.Combine(Mail, "sm", "disk.example", "Users", "joe", "1.eml"), 1024)
        Write(Path.Combine(Mail, "sm", "disk.example", "Users", "joe", "1.grp"), 1024)
        For Each Kind As String In New String() {"me", "md", "hm", "mk", "im", "sm"}
            MailRoots(Kind) = Path.Combine(Mail, Kind)
        Next

        Dim FbServer As Integer = Host.Insert("INSERT INTO Server (ServerNetBiosName, IPAddress) VALUES ('FB', @p0)", Host.Root.TrimStart("/"c).Replace("/", "\") & "\FB")
        Write(Path.Combine(Host.Root, "FB", "C$", "Program Files", "Firebird", "Firebird_1_5", "Data", "diskdb_f.fdb"), 4096)
        Write(Path.Combine(Host.Root, "sql", "diskdb_s.mdf"), 16384)
        Write(Path.Combine(Host.Root, "sql", "diskdb_s_log.ldf"), 8192)
        Write(Path.Combine(Host.Root, "sql", "diskdb_t.mdf"), 8192)
        Host.MariaDbExec("CREATE DATABASE diskdb_a", "CREATE TABLE diskdb_a.t (id int PRIMARY KEY) ENGINE=InnoDB", "CREATE VIEW diskdb_a.v AS SELECT id FROM diskdb_a.t", "CREATE DATABASE diskdb_b", "CREATE TABLE diskdb_b.t (id int PRIMARY KEY) ENGINE=InnoDB")

        ' kind, interface, service type, server, database name, database type
        For Each Item As Object() In New Object()() {
                New Object() {"me", 7, 2, Host.ServerId, Nothing, 0}, New Object() {"md", 50, 2, Host.ServerId, Nothing, 0},
                New Object() {"hm", 60, 2, Host.ServerId, Nothing, 0}, New Object() {"mk", 10, 2, Host.ServerId, Nothing, 0},
                New Object() {"im", 8, 2, Host.ServerId, Nothing, 0}, New Object() {"sm", 28, 2, Host.ServerId, Nothing, 0},
                New Object() {"mysql351", 18, 4, Host.ServerId, "diskdb_a", 18}, New Object() {"mysql5", 70, 4, Host.ServerId, "diskdb_b", 70},
                New Object() {"mssql", 22, 5, Host.ServerId, "diskdb_s", 22}, New Object() {"fb", 50, 6, FbServer, "diskdb_f", 50}}
            Dim SetId As Integer = Host.Insert("INSERT INTO ServiceSet (ServiceTypeId, ServiceSetName) VALUES (@p0, @p1)", Item(2), Item(0))
            Dim ServiceId As Integer = Host.Insert("INSERT INTO Service (ServiceName, ServerId, ServiceTypeId, InterfaceId) VALUES (@p0, @p1, @p2, @p3)", "Disk " & CStr(Item(0)), Item(3), Item(2), Item(1))
            Host.Exec("INSERT INTO ServiceSet_Service (ServiceSetId, ServiceId) VALUES (@p0, @p1); INSERT INTO HostDomain_ServiceSet (DomainId, ServiceSetId) VALUES (@p2, @p0)", SetId, ServiceId, DomainId)
            If Item(4) IsNot Nothing Then Host.Exec("INSERT INTO UserDatabase (DomainId, DBType, DBName, ServiceSetId) VALUES (@p0, @p1, @p2, @p3)", DomainId, Item(5), Item(4), SetId)
            Services(CStr(Item(0))) = ServiceId
        Next
        Host.Exec("INSERT INTO ServiceProperty (ServiceId, PropertyName, PropertyValue) VALUES (@p0, 'DBODBCDriver', '3.51')", Services("mysql351"))
        ' A SQL Server database without a log file, and a Firebird one whose file is gone.
        Host.Exec("INSERT INTO UserDatabase (DomainId, DBType, DBName, ServiceSetId) SELECT DomainId, DBType, 'diskdb_t', ServiceSetId FROM UserDatabase WHERE DBName='diskdb_s'; INSERT INTO UserDatabase (DomainId, DBType, DBName, ServiceSetId) SELECT DomainId, DBType, 'diskdb_gone', ServiceSetId FROM UserDatabase WHERE DBName='diskdb_f'")
    End Sub

    ''' <summary>Enables every measurer through the COM class, as the configuration page does, and saves.</summary>
    Public Shared Sub Configure(ByVal Breakdown As Integer)
        Make()
        Dim Disk As Object = CreateObject("NorleVio.Hex.DiskSpace")
        Disk.ReadServices()
        For Each Kind As String In MailRoots.Keys
            Disk.SetMailInfo(CStr(Services(Kind)), True, False, MailRoots(Kind), "", "", "", "")
        Next
        Disk.SetDatabaseInfo(CStr(Services("mysql351")), True, False, "127.0.0.1", CStr(Host.MariaDb()), "hex", "secret")
        Disk.SetDatabaseInfo(CStr(Services("mysql5")), True, False, "127.0.0.1", CStr(Host.MariaDb()), "hex", "secret")
        Disk.SetDatabaseInfo(CStr(Services("mssql")), True, False, "127.0.0.1", CStr(Host.Port), "hex", "hexpass")
        Disk.SetDatabaseFileInfo(CStr(Services("fb")), True)
        Disk.SetBreakdown(Breakdown)
        Disk.SaveConfig()
        Disk.Close()
    End Sub

    ''' <summary>Size per item type of the domain's Hex_DiskSpace rows, "type=size" in type order.</summary>
    Public Shared Function Rows() As String()
        Return Host.Column("SELECT D_ItemType || '=' || CAST(SUM(D_Size) AS INT) || '/' || COUNT(*) FROM Hex_DiskSpace WHERE D_DomainName='disk.example' GROUP BY D_ItemType ORDER BY D_ItemType")
    End Function
End Class

Public Class DiskSpaceTests
    Public Sub New()
        DiskPanel.Make()
    End Sub

    <Fact>
    Public Sub ServicesAreConfiguredSavedAndReadBack()
        Dim Disk As Object = CreateObject("NorleVio.Hex.DiskSpace")
        Disk.ReadServices()
        Dim Seen As New Dictionary(Of String, String)
        Disk.FirstService()
        While Disk.NextService()
            If CStr(Disk.ServiceTitle()).StartsWith("Disk ") Then Seen(Disk.ServiceTitle()) = Disk.ServiceType() & "/" & Disk.ServiceTypeName() & "/" & Disk.ServiceAvailable()
        End While
        Assert.Equal(10, Seen.Count)
        Assert.Equal("mail/mailenable/True", Seen("Disk me"))
        Assert.Equal("db/mysql/True", Seen("Disk mysql5"))
        Assert.Equal("dbfile/fb/True", Seen("Disk fb"))

        DiskPanel.Configure(2)
        Dim Saved As New Xml.XmlDocument
        Saved.Load(Host.HexDir & "diskspace.xml")
        Assert.Equal("2", CType(Saved.SelectSingleNode("/diskspace/settings"), Xml.XmlElement).GetAttribute("breakdown"))
        Assert.NotEqual("secret", CType(Saved.SelectSingleNode("//service[@idc='" & DiskPanel.Services("mysql5") & "']/auth"), Xml.XmlElement).GetAttribute("password"))

        Disk = CreateObject("NorleVio.Hex.DiskSpace")
        Assert.Equal(2, Disk.ReadBreakdownType())
        Assert.True(Disk.MailEnabled())
        Assert.True(Disk.MySQLEnabled())
        Assert.True(Disk.MSSQLEnabled())
        Assert.True(Disk.FirebirdEnabled())
        Disk.ReadServices()
        Disk.GetService(CStr(DiskPanel.Services("im")))
        Assert.True(Disk.ServiceEnabled())
        Assert.Equal(DiskPanel.MailRoots("im"), Disk.MailServiceLocation1())
        Disk.GetService(CStr(DiskPanel.Services("mysql5")))
        Assert.Equal("STOPLOOKINGATTHIS", Disk.DatabaseServicePassword())
        Disk.SetDatabaseInfo(CStr(DiskPanel.Services("mysql5")), True, False, "127.0.0.1", "3307", "other", "STOPLOOKINGATTHIS")
        Disk.GetService(CStr(DiskPanel.Services("mysql5")))
        Assert.Equal("3307", Disk.DatabaseServicePort())
        Assert.Equal("other", Disk.DatabaseServiceUsername())
        Disk.SetDatabaseFileInfo(CStr(DiskPanel.Services("fb")), False)
        Disk.SetMailInfo(CStr(DiskPanel.Services("me")), False, False, "", "", "", "", "")
        Disk.SaveConfig()

        Disk = CreateObject("NorleVio.Hex.DiskSpace")
        Assert.False(Disk.FirebirdEnabled())
        Disk.ReadServices()
        Disk.GetService(CStr(DiskPanel.Services("me")))
        Assert.False(Disk.ServiceEnabled())
        Disk.GetService(CStr(DiskPanel.Services("mysql5")))
        Assert.Equal(DiskPanel.Services("mysql5"), Disk.ServiceID())
        Assert.True(Disk.ServiceEnabled())
        Assert.Equal("other", Disk.DatabaseServiceUsername())
    End Sub

    <Fact>
    Public Sub ASetWithEnabledDisabledAndNewServicesKeepsEachAcrossReadsAndSaves()
        Dim SetId As Integer = Host.Insert("INSERT INTO ServiceSet (ServiceTypeId, ServiceSetName) VALUES (2, 'shared')")
        Dim Ids As New Dictionary(Of String, Integer)
        For Each Item As Object() In New Object()() {New Object() {"me", 7}, New Object() {"mk", 10}, New Object() {"hm", 60}}
            Ids(CStr(Item(0))) = Host.Insert("INSERT INTO Service (ServiceName, ServerId, ServiceTypeId, InterfaceId) VALUES (@p0, @p1, 2, @p2)", "Shared " & CStr(Item(0)), Host.ServerId, Item(1))
            Host.Exec("INSERT INTO ServiceSet_Service (ServiceSetId, ServiceId) VALUES (@p0, @p1)", SetId, Ids(CStr(Item(0))))
        Next
        Dim Disk As Object = CreateObject("NorleVio.Hex.DiskSpace")
        Disk.MailEnabled()
        Disk.ReadServices()
        Dim Listed As New List(Of String)
        Disk.FirstService()
        While Disk.NextService()
            Listed.Add(Disk.ServiceTitle())
        End While
        Assert.Contains("Shared me", Listed)
        Assert.Contains("Shared mk", Listed)

        ' MailEnable enabled and Merak disabled in one panel set; hMailServer stays unconfigured.
        Disk.SetMailInfo(CStr(Ids("me")), True, False, "D:\me", "", "", "", "")
        Disk.SetMailInfo(CStr(Ids("mk")), False, False, "D:\merak", "", "", "", "")
        Disk.SaveConfig()
        Disk = CreateObject("NorleVio.Hex.DiskSpace")
        Disk.ReadServices()
        Disk.GetService(CStr(Ids("mk")))
        Assert.False(Disk.ServiceEnabled())
        Assert.Equal("D:\merak", Disk.MailServiceLocation1())
        ' Saving back the settings that were read leaves the enabled service enabled.
        Disk.GetService(CStr(Ids("me")))
        Disk.SetMailInfo(CStr(Ids("me")), Disk.ServiceEnabled(), False, Disk.MailServiceLocation1(), "", "", "", "")
        Disk.SaveConfig()
        Disk = CreateObject("NorleVio.Hex.DiskSpace")
        Disk.ReadServices()
        Disk.GetService(CStr(Ids("me")))
        Assert.True(Disk.ServiceEnabled())
        Assert.Equal("D:\me", Disk.MailServiceLocation1())
        Host.Exec("DELETE FROM ServiceSet_Service WHERE ServiceSetId=@p0; DELETE FROM Service WHERE ServiceName LIKE 'Shared %'; DELETE FROM ServiceSet WHERE ServiceSetId=@p0", SetId)
    End Sub

    <Fact>
    Public Sub ADomainIsMeasuredByEveryMeasurerInEachBreakdown()
        DiskPanel.Configure(2)
        Dim Disk As Object = CreateObject("NorleVio.Hex.DiskSpace")
        Disk.ProcessDomains()
        Dim Use As Object = Disk.CalculateDiskspaceUse(DiskPanel.DomainId)
        Assert.Equal(80.5D, CDec(Use.Additional))
        Assert.Equal(89.5D, CDec(Use.Total))
        Assert.Equal(New String() {"access=1/1", "fb=4/2", "logs=2/1", "mail=12/6", "mysql=32/2", "other=2/1", "sql2000=24/2", "sql2000_log=8/2", "wwwroot=4/1"}, DiskPanel.Rows())
        Assert.Equal(New String() {"5"}, Host.Column("SELECT SUM(D_Count) FROM Hex_DiskSpace WHERE D_DomainName='disk.example' AND D_ItemType='mail'"))
        Assert.Equal(New String() {"80"}, Host.Column("SELECT CAST(D_DiskSpaceToAdd AS INT) FROM Hex_Domains WHERE D_DomainName='disk.example'"))
        Disk.Close()

        DiskPanel.Configure(1)
        Disk = CreateObject("NorleVio.Hex.DiskSpace")
        Assert.Equal(80.5D, CDec(Disk.CalculateDiskspaceUse(DiskPanel.DomainId).Total))
        Assert.Equal(New String() {"fb=4/1", "mail=12/6", "mysql=32/2", "sql2000=24/1", "sql2000_log=8/1"}, DiskPanel.Rows())
        Assert.True(Disk.ManuallyCalculateDiskspaceUse(DiskPanel.DomainId))
        Assert.Equal(New String() {"fb=4/1", "helm=9/1", "mail=12/6", "mysql=32/2", "sql2000=24/1", "sql2000_log=8/1"}, DiskPanel.Rows())
        Assert.Equal(New String() {"89"}, Host.Column("SELECT CAST(CurrentDiskSpaceUsage AS INT) FROM HostDomain WHERE DomainId=@p0", DiskPanel.DomainId))
        Disk.Close()

        DiskPanel.Configure(0)
        Disk = CreateObject("NorleVio.Hex.DiskSpace")
        Assert.Equal(80.5D, CDec(Disk.CalculateDiskspaceUse(DiskPanel.DomainId).Total))
        Assert.Equal(New String() {"fb=4/1", "helm=9/1", "mail=12/6", "mysql=32/2", "sql2000=24/1", "sql2000_log=8/1"}, DiskPanel.Rows())
        Disk.Close()

        ' A SQL Server port corrected through SetDatabaseInfo is used by the same object at once.
        Disk = CreateObject("NorleVio.Hex.DiskSpace")
        Disk.ReadServices()
        Disk.SetDatabaseInfo(CStr(DiskPanel.Services("mssql")), True, False, "127.0.0.1", "1", "hex", "hexpass")
        Disk.SaveConfig()
        Disk.Close()
        Disk = CreateObject("NorleVio.Hex.DiskSpace")
        Disk.ReadServices()
        Disk.SetDatabaseInfo(CStr(DiskPanel.Services("mssql")), True, False, "127.0.0.1", CStr(Host.Port), "hex", "hexpass")
        Assert.Equal(80.5D, CDec(Disk.CalculateDiskspaceUse(DiskPanel.DomainId).Total))
        Disk.Close()
    End Sub

    <Fact>
    Public Sub TheDiskTaskMergesEveryDomainIntoTheServersLogs()
        DiskPanel.Configure(1)
        Host.AddDomain("unlogged.example")
        Host.Exec("INSERT INTO Service (ServiceName, ServerId, ServiceTypeId, InterfaceId) VALUES ('Web', @p0, 3, 1)", Host.ServerId)
        Dim Logs As String = Path.Combine(Host.Root, "WEB1", "C$", "Program Files", "WebHost Automation", "Helm", "System")
        Directory.CreateDirectory(Logs)
        File.WriteAllText(Path.Combine(Logs, "hd20261215.xml"), "<xml xmlns:s='uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882' xmlns:dt='uuid:C2F41010-65B3-11d1-A29F-00AA00C14882' xmlns:rs='urn:schemas-microsoft-com:rowset' xmlns:z='#RowsetSchema'><rs:data><rs:insert><z:row DomainName='DISK.example' LogType='3' UsageDateTime='2026-12-15 1:00:00' UsageKBytes='2048'/></rs:insert></rs:data></xml>")
        CreateObject("NorleVio.Hex.SystemFunctions").DiskSpaceTask()
        Dim Log As New Xml.XmlDocument
        Log.Load(Path.Combine(Logs, "hd20261215.xml"))
        Dim Names As New Xml.XmlNamespaceManager(Log.NameTable)
        Names.AddNamespace("z", "#RowsetSchema")
        Assert.Equal("2128.5", CType(Log.SelectSingleNode("//z:row[@DomainName='DISK.example']", Names), Xml.XmlElement).GetAttribute("UsageKBytes"))
        Assert.Equal("0", CType(Log.SelectSingleNode("//z:row[@DomainName='unlogged.example']", Names), Xml.XmlElement).GetAttribute("UsageKBytes"))
        Assert.Contains("helm=2128/1", DiskPanel.Rows())

        ' Calls on a thread whose decimal separator is a comma, as a COM+ call's thread can be.
        Dim Disk As Object = CreateObject("NorleVio.Hex.DiskSpace")
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Disk.ReadAllDiskUse()
            Disk.ProcessLogFile(Path.Combine(Logs, "hd20261215.xml"))
            Assert.True(Disk.ManuallyCalculateDiskspaceUse(DiskPanel.DomainId))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        Log.Load(Path.Combine(Logs, "hd20261215.xml"))
        Assert.Equal("2209", CType(Log.SelectSingleNode("//z:row[@DomainName='DISK.example']", Names), Xml.XmlElement).GetAttribute("UsageKBytes"))
        Assert.Equal(New String() {"89.5"}, Host.Column("SELECT CurrentDiskSpaceUsage FROM HostDomain WHERE DomainId=@p0", DiskPanel.DomainId))
    End Sub

    <Fact>
    Public Sub UsageIsListedForAccountsAndDomains()
        Dim Id As Integer = Host.AddDomain("usage.example", "usecust")
        Dim Package As Integer = CInt(Host.Scalar("SELECT PackageId FROM HostDomain WHERE DomainId=@p0", Id))
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, ResellerAccountNumber) VALUES ('useres',1,'ADMIN'),('usecust',2,'useres')")
        Host.Exec("INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count) VALUES (@p0,'usage.example','mail','7','joe',300,4),(@p0,'usage.example','mail','8','ann',100,2),(@p0,'usage.example','wwwroot',' ',' ',50,0)", Package)
        Host.Exec("INSERT INTO Hex_Domains (D_PackageId, D_DomainName, D_DiskSpaceProcessed) VALUES (@p0,'usage.example','2026-12-01 10:30:00')", Package)
        Dim Disk As Object = CreateObject("NorleVio.Hex.DiskSpace")

        Disk.GetDomainDiskUsage("usage.example")
        Assert.Equal("E-Mail||mail||400||6||||", Disk.NextItem())
        Assert.Equal("Web Files (/wwwroot)||wwwroot||50||0||||", Disk.NextItem())
        Assert.False(Disk.HasMore())
        Assert.Equal(450D, CDec(Disk.TotalSpace()))
        Assert.Equal(New Date(2026, 12, 1, 10, 30, 0), Disk.LastUpdate())

        Disk.GetDomainSpecificDiskUsage("usage.example", "mail")
        Assert.Equal("E-Mail||mail||300||4||joe||7", Disk.NextItem())
        Assert.True(Disk.HasMore())

        For Each Level As Object() In New Object()() {New Object() {"useres", 1}, New Object() {"usecust", 2}}
            Disk.GetAccountDiskUsage(Level(0), Level(1))
            Assert.Equal("E-Mail||mail||400||6||||", Disk.NextItem())
            Assert.Equal(450D, CDec(Disk.TotalSpace()))
        Next
        Disk.GetAccountDiskUsage("", 0)
        Assert.True(CDec(Disk.TotalSpace()) >= 450D)

        Disk.GetAccountSpecificDiskUsage("usecust", 2, "mail")
        Assert.Equal("E-Mail||mail||300||4||joe||7||usage.example||" & Id, Disk.NextItem())
        Assert.Equal("E-Mail||mail||100||2||ann||8||usage.example||" & Id, Disk.NextItem())
        Assert.Equal("MS SQL Log Files", Disk.UsageTypeName("sql2000_log"))
        Assert.Equal("custom", Disk.UsageTypeName("custom"))
    End Sub
End Class
