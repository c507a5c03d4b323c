Imports System.Xml
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Public Class HexConfig
    ''' <summary>
    ''' Database connection string, built once in the constructor and reused by NewConnection for
    ''' every new connection.
    ''' </summary>
    Private ConnectionString As String
    Private _Licence As aLicence
    Private _LicenceKey As String
    Private Location As String
    Private _HelmDir As String
    Private _HexDir As String
    Private LicenceNode As XmlElement
    Private Doc As XmlDocument
    ''' <summary>
    ''' Proxy used only by HttpPost for licence-server requests. It stays Nothing when the config
    ''' has no usable proxy node or after SetProxy is given an empty host.
    ''' </summary>
    Private LicenceProxy As System.Net.WebProxy
    Friend ReadOnly Property TheLicence() As aLicence
        Get
            Return _Licence
        End Get
    End Property
    ''' <summary>
    ''' Returns a connection that is already open. The caller owns it and must close it.
    ''' </summary>
    Friend Function NewConnection() As SqlConnection
        NewConnection = New SqlConnection(ConnectionString)
        NewConnection.Open()
    End Function
    ''' <summary>
    ''' Gives an empty string when no proxy is set; otherwise the Integer port is converted to its
    ''' text form.
    ''' </summary>
    Public Function ProxyPort() As String
        If LicenceProxy Is Nothing Then Return ""
        Return LicenceProxy.Address.Port
    End Function
    Public Function ProxyHost() As String
        If LicenceProxy Is Nothing Then Return ""
        Return LicenceProxy.Address.Host
    End Function

    ''' <summary>
    ''' Location is a folder prefix that is joined directly to "config.xml", so it must end with a
    ''' path separator. The steps run in a fixed order: load the config, build and test the database
    ''' connection, load the licence, then read the version from the HELM.CSecurity COM object. Any
    ''' failure before the licence step throws out of the constructor.
    ''' </summary>
    Friend Sub New(ByVal Location As String)
        Dim Cns As SqlConnection
        Dim DBNode As XmlElement
        Dim HelmSecurity As Object
        Dim PathNode As XmlElement
        Dim ProxyNode As XmlElement
        Dim HelmNode As XmlElement
        Dim WindowsNode As XmlElement


        Me.Location = Location


        Doc = New XmlDocument
        Doc.Load(Location & "config.xml")

        DBNode = Doc.DocumentElement.SelectSingleNode("helmdb")
        PathNode = Doc.DocumentElement.SelectSingleNode("paths")
        LicenceNode = Doc.DocumentElement.SelectSingleNode("licence")
        HelmNode = Doc.DocumentElement.SelectSingleNode("helm")
        WindowsNode = Doc.DocumentElement.SelectSingleNode("windows")

        ' The proxy is optional. A missing node, a missing attribute or a non-numeric port all
        ' throw here and are swallowed, which leaves LicenceProxy as Nothing.
        Try
            ProxyNode = Doc.DocumentElement.SelectSingleNode("proxy")
            LicenceProxy = New System.Net.WebProxy(ProxyNode.GetAttribute("host"), Integer.Parse(ProxyNode.GetAttribute("port")))
        Catch
        End Try

        _HelmDir = PathNode.GetAttribute("helm")
        _HexDir = PathNode.GetAttribute("hex")


        ' Only "windows" (integrated security) and "sql" (user name plus a password decrypted by
        ' Encryption.DecryptText) are accepted. Any other type stops construction.
        Select Case DBNode.GetAttribute("type")
            Case "windows"
                ConnectionString = "Data Source=" & DBNode.GetAttribute("server") & ";" & _
                    "Initial Catalog=" & DBNode.GetAttribute("database") & ";" & _
                    "Integrated Security=SSPI"
            Case "sql"
                ConnectionString = "Data Source=tcp:" & DBNode.GetAttribute("server") & ";" & _
                    "Initial Catalog=" & DBNode.GetAttribute("database") & ";" & _
                    "User ID=" & DBNode.GetAttribute("username") & ";" & _
                    "Password=" & Encryption.DecryptText(DBNode.GetAttribute("password"))
            Case Else
                Throw New Exception("Invalid Database Type in Config File")
        End Select

        ' Opens and closes a connection once, so a bad connection string fails here instead of at
        ' the first later NewConnection call.
        Cns = New SqlClient.SqlConnection(ConnectionString)
        Cns.Open()
        If Not Cns.State = ConnectionState.Open Then Throw New Exception("Failed to Open Helm Database")
        Cns.Close()

        Call Licence()
        HelmSecurity = CreateObject("HELM.CSecurity")
        _Ver329 = GetVer329(HelmSecurity.Version)
    End Sub
    Private _Ver329 As Boolean = False
    Friend Function Ver329() As Boolean
        Return _Ver329
    End Function

    ''' <summary>
    ''' Splits a dotted version string and returns True for 3.2.9 or later within major version 3.
    ''' For example, "3.2.10" gives True, "3.2.8" gives False, "3.3.0" gives True, and "4.0.0" gives
    ''' False because only major version 3 qualifies.
    ''' </summary>
    Private Function GetVer329(ByVal Ver As String) As Boolean
        Dim Versions As String()
        Versions = Ver.Split(".")
        If Integer.Parse(Versions(0)) = 3 Then
            If Integer.Parse(Versions(1)) = 2 Then
                If Integer.Parse(Versions(2)) >= 9 Then Return True
                Return False
            ElseIf Integer.Parse(Versions(1)) > 2 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Replaces any existing proxy node and keeps the in-memory proxy in step with the file. An
    ''' empty Host removes the proxy from both the file and memory. The config is saved in both
    ''' cases.
    ''' </summary>
    Friend Sub SetProxy(ByVal Host As String, ByVal Port As Integer)
        Dim proxyNode As XmlElement
        proxyNode = Doc.DocumentElement.SelectSingleNode("proxy")
        If Not proxyNode Is Nothing Then Doc.DocumentElement.RemoveChild(proxyNode)
        If Host.Length > 0 Then
            proxyNode = Doc.CreateElement("proxy")
            proxyNode.SetAttribute("host", Host)
            proxyNode.SetAttribute("port", Port)
            Doc.DocumentElement.AppendChild(proxyNode)
            LicenceProxy = New System.Net.WebProxy(Host, Port)
        Else
            LicenceProxy = Nothing
        End If
        Doc.Save(Location & "config.xml")
    End Sub
    ''' <summary>
    ''' ImportNode makes a deep copy owned by this document, because a node from another XmlDocument
    ''' cannot be appended directly. The old licence node is then swapped out and the field is
    ''' pointed at the copy, so later key updates go to the node that was saved.
    ''' </summary>
    Friend Sub UpdateLicenceNode(ByVal Node As XmlElement)
        Node = Doc.ImportNode(Node, True)
        Doc.DocumentElement.RemoveChild(LicenceNode)
        Doc.DocumentElement.AppendChild(Node)
        LicenceNode = Node
        Doc.Save(Location & "config.xml")
    End Sub
    Friend Sub UpdateLicenceKey(ByVal Key As String)
        LicenceNode.SetAttribute("key", Key)
        Doc.Save(Location & "config.xml")
    End Sub
    Public ReadOnly Property HelmDir() As String
        Get
            Return _HelmDir
        End Get
    End Property
    Public ReadOnly Property HexDir() As String
        Get
            Return _HexDir
        End Get
    End Property

    ''' <summary>
    ''' Reads licence.a from HexDir and asks the server for it first if the file is missing. On any
    ''' error it logs the exception, ignores failures of the logging itself, and falls back to a
    ''' licence built from the config node alone; in that case it returns False.
    ''' GetLicenceFromServer calls back into this method, but only after it has written the file, so
    ''' the two methods do not keep calling each other.
    ''' </summary>
    Public Function Licence(Optional ByVal LicenceNode As XmlElement = Nothing) As Boolean
        Dim F As FileInfo
        Dim S As StreamReader
        Dim LicenceText As String

        If LicenceNode Is Nothing Then LicenceNode = Me.LicenceNode

        Try
            F = New FileInfo(HexDir & "licence.a")
            If Not F.Exists Then
                Call GetLicenceFromServer()
            End If
            S = New StreamReader(F.OpenRead())
            LicenceText = S.ReadToEnd
            S.Close()
            _Licence = New aLicence(LicenceText, Me, LicenceNode)
        Catch Ex As Exception
            Try
                WriteError(Ex)
            Catch
            End Try
            _Licence = New aLicence(LicenceNode)
            Return False
        End Try

        Return _Licence.Licenced
    End Function
    ''' <summary>
    ''' Walks the text from the end towards the start, so inserting "%xx" never shifts characters
    ''' that have not been checked yet. Letters and digits are kept and spaces become "+". For
    ''' example, "a b&amp;" becomes "a+b%26", because the code for "&amp;" is 38, which is hex 26.
    ''' </summary>
    Public Function URLEncode(ByVal Text As String) As String

        Dim I As Integer

        For I = Len(Text) To 1 Step -1
            Dim A As Integer = Asc(Mid(Text, I, 1))
            Select Case A
                Case 48 To 57
                    ' 0 - 9
                Case 65 To 90
                    ' A - Z
                Case 97 To 122
                    ' a - z
                Case 32
                    Mid(Text, I, 1) = "+"
                Case Else
                    Text = Left(Text, I - 1) & "%" & Conversion.Hex(A) & Mid(Text, I + 1)
            End Select
        Next I

        Return Text
    End Function

    ''' <summary>
    ''' Checks the key locally, posts the key, machine ID, name, organisation and product code to
    ''' the licence server, and then installs the licence text the server returns. The licence file
    ''' ends up holding either the new licence, the restored old one, or nothing at all if an
    ''' exception occurred.
    ''' </summary>
    Public Function GetLicenceFromServer(Optional ByVal LicenceNode As XmlElement = Nothing) As Boolean
        Dim Parts As Object
        Dim LicenceText As String
        Dim OLDF As FileInfo
        Dim NewF As FileInfo
        Dim NewS As StreamWriter
        Dim OldS As StreamReader
        Dim F As FileInfo
        Dim LicenceResult As Boolean
        If LicenceNode Is Nothing Then LicenceNode = Me.LicenceNode
        Try
            Dim Packet As String
            Dim LicenceKey As String
            Dim FullName As String
            Dim Organisation As String
            Dim Post As String
            Dim Versions As Collections.Specialized.ListDictionary
            Dim Version As ProductVersion
            Versions = New Collections.Specialized.ListDictionary
            ProductVersion.LoadVersions(Versions)
            Version = Versions(LicenceNode.GetAttribute("productcode"))

            LicenceKey = LicenceNode.GetAttribute("key")
            FullName = LicenceNode.GetAttribute("name")
            Organisation = LicenceNode.GetAttribute("company")

            If Not aLicence.CheckKeyEx(LicenceKey, Version) Then Throw New Exception("Invalid Licence Key")

            Post = "http://licensing.vendor.example/?OldActivationStyle=true"
            Packet = "LicenceKey=" & LicenceKey & _
                "&LicenceID=" & aLicence.GetMACAddressEx & _
                "&FullName=" & URLEncode(FullName) & _
                "&Organisation=" & URLEncode(Organisation) & _
                "&ProductID=" & Version.ProductCode

            Try
                Parts = Split(HttpPost(Encoding.ASCII.GetBytes(Packet), Post), vbCrLf)
            Catch Ex As Exception
                Throw New Exception("Unable to connect to licence server", Ex)
            End Try

            ' The reply is split on CRLF and must have exactly four parts. The first part must be
            ' the number 0, and the third part is the licence text.
            If Not UBound(Parts) = 3 Then Throw New Exception("Invalid Reply from Server (1)")

            If Not CLng(Parts(0)) = 0 Then Throw New Exception("Invalid Reply from Server (2) (" & Parts(0) & ", " & Parts(1) & ")")

            ' Keeps the current file contents so they can be written back if the new licence fails
            ' validation. If there was no readable file, an empty text is restored instead.
            LicenceText = ""

            Try
                OLDF = New FileInfo(HexDir & "licence.a")
                OldS = New StreamReader(OLDF.OpenRead())
                LicenceText = OldS.ReadToEnd
                OldS.Close()
            Catch
            End Try

            NewF = New FileInfo(HexDir & "licence.a")
            NewF.Delete()
            NewS = New StreamWriter(NewF.OpenWrite)
            NewS.Write(Parts(2))
            NewS.Close()

            ' Re-validates by going through Licence, which also replaces _Licence with the result
            ' built from the new file.
            LicenceResult = Licence(LicenceNode)


            If Not LicenceResult Then
                NewF = New FileInfo(HexDir & "licence.a")
                NewF.Delete()
                NewS = New StreamWriter(NewF.OpenWrite)
                NewS.Write(LicenceText)
                NewS.Close()
            End If

            Return LicenceResult

        Catch Ex As Exception
            ' This WriteError call has no Try around it, so if logging fails, the exception it
            ' raises leaves this method before the licence file is deleted.
            WriteError(Ex)
            F = New FileInfo(HexDir & "licence.a")
            F.Delete()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Appends a timestamp, the full exception text and a blank line to error.log in HexDir. If the
    ''' log cannot be written, it throws a new exception carrying the original error's text.
    ''' </summary>
    Public Function WriteError(ByVal E As Exception)
        Dim F As FileInfo
        Dim S As StreamWriter

        Try
            F = New FileInfo(HexDir & "error.log")
            S = F.AppendText

            S.WriteLine(Date.Now)
            S.WriteLine(E.ToString)
            S.WriteLine()
            S.Close()
        Catch
            Throw New Exception(E.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Sends the bytes as a form-encoded POST with a 5-second timeout, using the licence proxy when
    ''' one is set. The whole response body is returned as ASCII text.
    ''' </summary>
    Private Function HttpPost(ByVal Text As Byte(), ByVal Url As String) As String
        Dim Req As Net.HttpWebRequest
        Dim Stream As Stream
        Dim Resp As Net.HttpWebResponse
        Dim reader As StreamReader

        reader = Nothing

        Req = Net.WebRequest.Create(Url)
        Req.Method = "POST"
        Req.ContentType = "application/x-www-form-urlencoded"
        Req.ContentLength = Text.Length
        Req.KeepAlive = False
        Req.AllowAutoRedirect = True
        ' Write buffering is turned off, so ContentLength has to be set before the body is
        ' written, and it has to match the number of bytes written.
        Req.AllowWriteStreamBuffering = False
        Req.SendChunked = False
        Req.Timeout = 5000

        Req.Headers.Add("lastCached", CStr(Now))
        If Not LicenceProxy Is Nothing Then
            Req.Proxy = LicenceProxy
        End If

        Stream = Req.GetRequestStream
        Stream.Write(Text, 0, Text.Length)
        Stream.Close()

        Resp = Req.GetResponse()

        reader = New StreamReader(Resp.GetResponseStream(), Encoding.ASCII)

        HttpPost = reader.ReadToEnd

        reader.Close()

    End Function

    ''' <summary>
    ''' Builds a CDO configuration object from the Helm SMTP settings in the local machine registry.
    ''' Missing or empty values fall back to localhost and port 25, and "(local)" is mapped to
    ''' localhost. The fields only take effect after Update is called.
    ''' </summary>
    Friend Function CDOSYSConfig() As Object
        Dim HKLM As Microsoft.Win32.RegistryKey
        Dim SOFTWARE As Microsoft.Win32.RegistryKey
        Dim HAR As Microsoft.Win32.RegistryKey
        Dim HELM As Microsoft.Win32.RegistryKey
        Dim SSS As Microsoft.Win32.RegistryKey
        Dim SMTPServer As String
        Dim SMTPServerPort As String

        HKLM = Microsoft.Win32.Registry.LocalMachine
        SOFTWARE = HKLM.OpenSubKey("SOFTWARE")
        HAR = SOFTWARE.OpenSubKey("WebHostAutomation")
        HELM = HAR.OpenSubKey("Helm")
        SSS = HELM.OpenSubKey("SystemSettings")

        SMTPServer = SSS.GetValue("SMTPServer", "localhost")
        SMTPServerPort = SSS.GetValue("SMTPServerPort", "25")

        If SMTPServer = "(local)" Then SMTPServer = "localhost"
        If SMTPServer.Length = 0 Then SMTPServer = "localhost"
        If SMTPServerPort.Length = 0 Then SMTPServerPort = "25"

        CDOSYSConfig = CreateObject("CDO.Configuration")

        CDOSYSConfig.Fields("http://schemas.microsoft.com/cdo/configuration/smtpserver") = SMTPServer
        CDOSYSConfig.Fields("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = SMTPServerPort
        CDOSYSConfig.Fields("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
        CDOSYSConfig.Fields("http://schemas.microsoft.com/cdo/configuration/smtpconnectiontimeout") = 10

        CDOSYSConfig.Fields.Update()
    End Function

End Class
''' <summary>
''' Symmetric DES helpers for short ASCII strings; config passwords are read through DecryptText.
''' The same key bytes serve as both the key and the IV. When no key is passed, the shared theKey is
''' used.
''' </summary>
Friend Class Encryption
    Friend Shared ReadOnly Property theKey() As String
        Get
            Return "CHANGEME"
        End Get
    End Property

    Friend Shared Function EncryptText(ByVal InText As String, Optional ByVal theKey As String = "") As String
        If theKey = "" Then theKey = Encryption.theKey
        Dim DESp As DESCryptoServiceProvider
        Dim DESe As ICryptoTransform
        Dim DESs As CryptoStream
        Dim Tel As Integer
        Dim DataToEncrypt() As Byte
        Dim OutBytes() As Byte
        Dim DESms As IO.MemoryStream

        DataToEncrypt = ASCIIEncoding.ASCII.GetBytes(InText)
        DESms = New IO.MemoryStream
        DESp = New DESCryptoServiceProvider
        DESp.KeySize = 64
        DESp.Key = ASCIIEncoding.ASCII.GetBytes(theKey)
        DESp.IV = ASCIIEncoding.ASCII.GetBytes(theKey)
        DESe = DESp.CreateEncryptor
        DESs = New CryptoStream(DESms, DESe, CryptoStreamMode.Write)
        DESs.Write(DataToEncrypt, 0, DataToEncrypt.Length)
        DESs.FlushFinalBlock()
        ' GetBuffer returns the stream's whole backing array, which can be longer than the data
        ' written. Trailing zero bytes are cut off before Base64 encoding.
        OutBytes = DESms.GetBuffer
        For Tel = OutBytes.Length - 1 To 0 Step -1
            If Not OutBytes(Tel) = 0 Then Exit For
        Next
        EncryptText = Convert.ToBase64String(OutBytes, 0, Tel + 1)

    End Function
    Friend Shared Function DecryptText(ByVal InText As String, Optional ByVal theKey As String = "") As String
        If theKey = "" Then theKey = Encryption.theKey
        Dim DESp As DESCryptoServiceProvider
        Dim DESe As ICryptoTransform
        Dim DESs As CryptoStream
        Dim Tel As Integer
        Dim DataToDecrypt() As Byte
        Dim OutBytes() As Byte
        Dim DESms As IO.MemoryStream

        DataToDecrypt = Convert.FromBase64String(InText)

        DESms = New IO.MemoryStream
        DESp = New DESCryptoServiceProvider
        DESp.KeySize = 64
        DESp.Key = ASCIIEncoding.ASCII.GetBytes(theKey)
        DESp.IV = ASCIIEncoding.ASCII.GetBytes(theKey)
        DESe = DESp.CreateDecryptor
        DESs = New CryptoStream(DESms, DESe, CryptoStreamMode.Write)
        DESs.Write(DataToDecrypt, 0, DataToDecrypt.Length)
        DESs.FlushFinalBlock()
        ' The plaintext is taken only up to the first zero byte, or the whole buffer if none is
        ' found, which also drops any unused space at the end of the stream buffer.
        OutBytes = DESms.GetBuffer
        For Tel = 0 To OutBytes.Length - 1
            If OutBytes(Tel) = 0 Then Exit For
        Next
        DecryptText = Encoding.ASCII.GetString(OutBytes, 0, Tel)

    End Function
End Class

''' <summary>
''' A mutable pair of Double coordinates. Both coordinates are 0 unless the two-argument constructor
''' sets them.
''' </summary>
Friend Class Point
    Public Sub New(ByVal X As Double, ByVal Y As Double)
        Me.X = X
        Me.Y = Y
    End Sub
    Public Sub New()
    End Sub
    Public X As Double = 0
    Public Y As Double = 0
End Class
