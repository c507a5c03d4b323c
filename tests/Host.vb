Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the control panel's machine holds for hex.dll, made once per test run in a folder of its
''' own: Mono's registry, the SQL Server stand-in with the panel's and hex.dll's tables, config.xml
''' and the hex folder. Licensed state is put into the process by reflection, behind the check.
''' </summary>
Public Module Host
    Public Root As String
    Public HexDir As String
    Public Port As Integer
    ''' <summary>The web server's NetBIOS name: its admin shares fall under Root (MONO_IOMAP).</summary>
    Public ServerName As String
    Public Const WebServer As String = "127.0.0.1"
    Public ServerId As Integer
    Private Server As Process
    Private ReadOnly Hex As Assembly = GetType(Global.NorleVio.Hex.Main).Assembly

    Public Sub Start()
        SyncLock Hex
            If Root IsNot Nothing Then Return
            Root = Path.Combine(Path.GetTempPath(), "hex-" & Guid.NewGuid.ToString("N").Substring(0, 8))
            Directory.CreateDirectory(Root)
            ' Programs that hex.dll starts see the environment that this process was started with.
            If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
            ServerName = Root.TrimStart("/"c).Replace("/", "\") & "\WEB1"
            Dim Free As New TcpListener(Net.IPAddress.Loopback, 0)
            Free.Start()
            Port = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
            Free.Stop()
            Server = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStub.exe"), Port & " " & Path.Combine(Root, "sql")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Server.Kill()
            Environment.SetEnvironmentVariable("HELM_CONNECTION", ConnectionString("helm"))
            Environment.SetEnvironmentVariable("HELM_VERSION", "3.2.9")
            Environment.SetEnvironmentVariable("IIS_METABASE", Path.Combine(Root, "metabase.xml"))
            For Try_ As Integer = 1 To 100
                Try
                    Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "helm.sql")))
                    Exit For
                Catch ex As SqlException When Try_ < 100
                    Threading.Thread.Sleep(100)
                End Try
            Next

            HexDir = Path.Combine(Root, "hex") & "/"
            Directory.CreateDirectory(HexDir)
            For Each Item As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
                If Item.EndsWith(".dll") OrElse Item.EndsWith(".exe") OrElse Item.EndsWith(".sql") Then File.Copy(Item, HexDir & Path.GetFileName(Item))
            Next
            Dim Config As New Xml.XmlDocument
            Config.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.xml"))
            CType(Config.SelectSingleNode("/config/helmdb"), Xml.XmlElement).SetAttribute("server", "127.0.0.1," & Port)
            CType(Config.SelectSingleNode("/config/paths"), Xml.XmlElement).SetAttribute("helm", Path.Combine(Root, "helm") & "/")
            CType(Config.SelectSingleNode("/config/paths"), Xml.XmlElement).SetAttribute("hex", HexDir)
            Config.Save(HexDir & "config.xml")
            SetRegistry("SOFTWARE\PW New Media\Helm Extensions", "Location", HexDir)
            SetRegistry("SOFTWARE\WebHostAutomation\Helm\SystemSettings", "SMTPServer", "127.0.0.1")

            CreateObject("NorleVio.Hex.SystemFunctions").CreateDatabaseStructure()
            ServerId = Insert("INSERT INTO Server (ServerNetBiosName, IPAddress) VALUES (@p0, @p1)", ServerName, WebServer)
        End SyncLock
    End Sub

    ''' <summary>Sets a value under HKLM; closing the key writes it out for the programs hex.dll starts.</summary>
    Public Sub SetRegistry(ByVal Key As String, ByVal Name As String, ByVal Value As String)
        Using Opened As RegistryKey = Registry.LocalMachine.CreateSubKey(Key)
            Opened.SetValue(Name, Value)
        End Using
    End Sub

    Public Function ConnectionString(ByVal Catalog As String) As String
        Return "Data Source=tcp:127.0.0.1," & Port & ";Initial Catalog=" & Catalog & ";User ID=hex;Password=hexpass"
    End Function

    ''' <summary>Runs SQL on the panel's database; values are @p0, @p1, ...</summary>
    Public Function Exec(ByVal Sql As String, ByVal ParamArray Values As Object()) As Integer
        Using Cn As New SqlConnection(ConnectionString("helm")), Cmd As SqlCommand = Command(Cn, Sql, Values)
            Return Cmd.ExecuteNonQuery
        End Using
    End Function

    Public Function Scalar(ByVal Sql As String, ByVal ParamArray Values As Object()) As Object
        Using Cn As New SqlConnection(ConnectionString("helm")), Cmd As SqlCommand = Command(Cn, Sql, Values)
            Return Cmd.ExecuteScalar
        End Using
    End Function

    ''' <summary>The first column of every row, as text.</summary>
    Public Function Column(ByVal Sql As String, ByVal ParamArray Values As Object()) As String()
        Dim List As New List(Of String)
        Using Cn As New SqlConnection(ConnectionString("helm")), Cmd As SqlCommand = Command(Cn, Sql, Values), Reader As SqlDataReader = Cmd.ExecuteReader
            While Reader.Read
                List.Add(Convert.ToString(Reader(0), Globalization.CultureInfo.InvariantCulture))
            End While
        End Using
        Return List.ToArray
    End Function

    Private Function Command(ByVal Cn As SqlConnection, ByVal Sql As String, ByVal Values As Object()) As SqlCommand
        Cn.Open()
        Command = Cn.CreateCommand
        Command.CommandText = Sql
        For I As Integer = 0 To Values.Length - 1
            Command.Parameters.AddWithValue("@p" & I, If(Values(I), DBNull.Value))
        Next
    End Function

    ''' <summary>Inserts a row and returns its identity.</summary>
    Public Function Insert(ByVal Sql As String, ByVal ParamArray Values As Object()) As Integer
        Return CInt(Scalar(Sql & "; SELECT last_insert_rowid()", Values))
    End Function

    ''' <summary>A panel domain on the web server, in a package of its own; returns its DomainId.</summary>
    Public Function AddDomain(ByVal Name As String, Optional ByVal Account As String = "owner", Optional ByVal PlanId As Integer = 0) As Integer
        Dim Package As Integer = Insert("INSERT INTO Package (AccountNumber, PackageTypeId, PlanId, FriendlyName, WebEnabled) VALUES (@p0, 1, @p1, @p2, 1)", Account, PlanId, Name & " package")
        Return Insert("INSERT INTO HostDomain (DomainName, PackageId, ServerId, SiteIP, PhysicalPath, LogFilePath) VALUES (@p0, @p1, @p2, '192.0.2.10', @p3, @p4)", Name, Package, ServerId, "D:\sites\" & Name, "D:\logs\" & Name)
    End Function

    ''' <summary>Writes IIS's metabase: the web server's W3SVC with its DefaultDoc and the given site keys.</summary>
    Public Sub Metabase(ByVal Sites As String)
        File.WriteAllText(Environment.GetEnvironmentVariable("IIS_METABASE"), "<metabase><key name='" & WebServer & "'><key name='W3SVC'>" & Values("DefaultDoc", "Default.htm,Default.asp") & Sites & "</key></key></metabase>")
    End Sub

    ''' <summary>A site key with its ServerComment, its own properties and a Root holding RootProperties.</summary>
    Public Function Site(ByVal Id As String, ByVal DomainName As String, ByVal RootProperties As String, Optional ByVal SiteProperties As String = "") As String
        Return "<key name='" & Id & "' class='IIsWebServer'>" & Values("ServerComment", DomainName) & SiteProperties & "<key name='Root' class='IIsWebVirtualDir'>" & RootProperties & "</key></key>"
    End Function

    ''' <summary>A metabase property with these values.</summary>
    Public Function Values(ByVal Name As String, ByVal ParamArray Items As String()) As String
        Values = "<property name='" & Name & "'>"
        For Each Item As String In Items
            Values &= "<value>" & Security.SecurityElement.Escape(Item) & "</value>"
        Next
        Values &= "</property>"
    End Function

    ''' <summary>The values of a metabase property at a path below the web server's W3SVC.</summary>
    Public Function MetabaseValues(ByVal KeyPath As String, ByVal Name As String) As String()
        Dim Doc As New Xml.XmlDocument
        Doc.Load(Environment.GetEnvironmentVariable("IIS_METABASE"))
        Dim XPath As String = "/metabase/key[@name='" & WebServer & "']/key[@name='W3SVC']"
        For Each Part As String In KeyPath.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            XPath &= "/key[@name='" & Part & "']"
        Next
        Dim List As New List(Of String)
        For Each Node As Xml.XmlNode In Doc.SelectNodes(XPath & "/property[@name='" & Name & "']/value")
            List.Add(Node.InnerText)
        Next
        Return List.ToArray
    End Function

    ''' <summary>Runs Body with hex.dll reading the panel's version as Version, licensed; then 3.2.9 again.</summary>
    Public Sub WithPanelVersion(ByVal Version As String, ByVal Body As Action)
        Reload(Version)
        Licence()
        Try
            Body()
        Finally
            Reload()
            Licence()
        End Try
    End Sub

    ''' <summary>hex.dll's shared configuration, HexObj.Cfg.</summary>
    Private ReadOnly Property CfgField() As FieldInfo
        Get
            Return Hex.GetType("NorleVio.Hex.HexObj").GetField("Cfg", BindingFlags.Static Or BindingFlags.NonPublic)
        End Get
    End Property

    ''' <summary>Drops hex.dll's shared configuration, so the next object reads config.xml anew (unlicensed).</summary>
    Public Sub Reload(Optional ByVal PanelVersion As String = "3.2.9")
        Start()
        Environment.SetEnvironmentVariable("HELM_VERSION", PanelVersion)
        CfgField.SetValue(Nothing, Nothing)
        CreateObject("NorleVio.Hex.Main").Go()
    End Sub

    ''' <summary>Puts the licensed state of an edition into the process (tests begin behind the licence check).</summary>
    Public Sub Licence(Optional ByVal ProductCode As String = "HPPROD1011")
        Start()
        Dim Cfg As Object = CfgField.GetValue(Nothing)
        If Cfg Is Nothing Then
            CreateObject("NorleVio.Hex.Main").Go()
            Cfg = CfgField.GetValue(Nothing)
        End If
        Dim LicenceType As Type = Hex.GetType("NorleVio.Hex.aLicence")
        Dim Node As Xml.XmlElement = New Xml.XmlDocument().CreateElement("licence")
        Dim Licence As Object = Activator.CreateInstance(LicenceType, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {Node}, Nothing)
        Dim Versions As New Specialized.ListDictionary
        Hex.GetType("NorleVio.Hex.ProductVersion").GetMethod("LoadVersions", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, New Object() {Versions})
        Dim Modules As Object = LicenceType.GetField("AvailableModules", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Licence)
        Versions(ProductCode).GetType().GetMethod("SetModules", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Versions(ProductCode), New Object() {Modules})
        LicenceType.GetField("_Licenced", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Licence, True)
        Cfg.GetType().GetField("_Licence", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Cfg, Licence)
    End Sub

    Private MariaDbPort As Integer

    ''' <summary>A MariaDB server of this run's own on 127.0.0.1 (any login); returns its port.</summary>
    Public Function MariaDb() As Integer
        If MariaDbPort <> 0 Then Return MariaDbPort
        Dim Data As String = Path.Combine(Root, "mariadb")
        Process.Start(New ProcessStartInfo("mariadb-install-db", "--no-defaults --user=root --datadir=" & Data) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}).WaitForExit()
        Dim Free As New TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Dim Server As Process = Process.Start(New ProcessStartInfo("mariadbd", "--no-defaults --user=root --skip-grant-tables --bind-address=127.0.0.1 --port=" & Port & " --datadir=" & Data & " --socket=" & Data & ".sock --pid-file=" & Data & ".pid") With {.UseShellExecute = False, .RedirectStandardError = True})
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Server.Kill()
        For Try_ As Integer = 1 To 100
            Try
                Using Cn As New Data.Odbc.OdbcConnection("Driver={mySQL};Server=127.0.0.1;Port=" & Port & ";Uid=root")
                    Cn.Open()
                End Using
                Exit For
            Catch ex As Data.Odbc.OdbcException When Try_ < 100
                Threading.Thread.Sleep(100)
            End Try
        Next
        MariaDbPort = Port
        Return Port
    End Function

    ''' <summary>Runs statements on the MariaDB server.</summary>
    Public Sub MariaDbExec(ByVal ParamArray Statements As String())
        Using Cn As New Data.Odbc.OdbcConnection("Driver={mySQL};Server=127.0.0.1;Port=" & MariaDb() & ";Uid=root"), Cmd As Data.Odbc.OdbcCommand = Cn.CreateCommand
            Cn.Open()
            For Each Statement As String In Statements
                Cmd.CommandText = Statement
                Cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>Runs newssend.exe's start in this process, where the licensed state is.</summary>
    Public Sub NewsSend()
        Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "newssend.exe")).GetType("NorleVio.Hex.NewsSend.NewsSend").GetMethod("Main", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>The text hex.dll has written to error.log since Mark.</summary>
    Public Function ErrorsSince(ByVal Mark As Long) As String
        If Not File.Exists(HexDir & "error.log") Then Return ""
        Dim Text As String = File.ReadAllText(HexDir & "error.log")
        Return Text.Substring(CInt(Math.Min(Mark, Text.Length)))
    End Function

    Public Function ErrorMark() As Long
        If Not File.Exists(HexDir & "error.log") Then Return 0
        Return File.ReadAllText(HexDir & "error.log").Length
    End Function
End Module
