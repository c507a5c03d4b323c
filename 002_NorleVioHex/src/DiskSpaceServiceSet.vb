' Builds a set of disk-space services from a configuration XML element, sums their usage for a
' domain, and writes them back out as XML. The XML constructor reads each "service" child and
' picks an implementation by its "type" attribute. It stores that implementation under the child's
' numeric "idc", while the set's own id comes from the parent's "idc". GetUse asks every stored
' service in turn and adds up the results. GetXML rebuilds the element tree, adding extra child
' nodes for mail and database services, and the *Enabled functions report whether any stored
' service is of a given kind.
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports NorleVio.Hex.NorleVio.HEX.DiskSpace

Public Class DiskSpaceServiceSet
    ''' <summary>
    ''' Maps an Integer service id to its iDiskSpace object.
    ''' </summary>
    Private Services As New ListDictionary
    ''' <summary>
    ''' Only stored and exposed through Enabled; nothing in this class reads it.
    ''' </summary>
    Private _Enabled As Boolean
    Private _Id As String

    ReadOnly Property Id() As String
        Get
            Return _Id
        End Get
    End Property

    ReadOnly Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
    End Property

    Function Contains(ByVal Key As Integer)
        Return Services.Contains(Key)
    End Function

    Sub Remove(ByVal Key As Integer)
        Services.Remove(Key)
    End Sub

    Sub Add(ByVal Key As Integer, ByVal Service As iDiskSpace)
        ' ListDictionary.Add throws ArgumentException if the key already exists, so a duplicate id
        ' must be removed first.
        Services.Add(Key, Service)
    End Sub

    Function ServiceClass(ByVal Key As Integer) As iDiskSpace
        ' Returns Nothing for an absent key, because the ListDictionary indexer returns null
        ' rather than throwing.
        Return Services(Key)
    End Function

    Sub New(ByVal Id As String, ByVal Enabled As Boolean)
        Me._Id = Id
        Me._Enabled = Enabled
    End Sub

    Sub New(ByVal Config As HexConfig, ByVal ConfigXML As Xml.XmlElement, ByVal Enabled As Boolean)
        _Enabled = Enabled

        Dim ElServ As Xml.XmlElement
        ' Besides naming the set in GetXML, this id is passed on to the mysql, sql2000 and fb
        ' services.
        Dim MajorId As String = ConfigXML.GetAttribute("idc")
        _Id = MajorId
        For Each ElServ In ConfigXML.SelectNodes("service")
            ' Integer.Parse throws if the service's "idc" attribute is missing or not numeric,
            ' which aborts the whole constructor.
            Dim Service As Integer = Integer.Parse(ElServ.GetAttribute("idc"))
            Dim ServiceClass As iDiskSpace = Nothing
            ' Type names are matched lowercased, so "MDaemon" and "mdaemon" pick the same class;
            ' an unknown type leaves ServiceClass as Nothing, and that entry is skipped below.
            Select Case ElServ.GetAttribute("type").ToLower
                Case "mailenable"
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.MailEnable(Config, ElServ)
                Case "mdaemon"
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.MD(Config, ElServ)
                Case "hmailserver"
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.hMailServer(Config, ElServ)
                Case "merak"
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.Merak(Config, ElServ)
                Case "mysql"
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.MySqlServer(Config, ElServ, MajorId)
                Case "sql2000"
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.SqlServer(Config, ElServ, MajorId)
                Case "imail"
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.IMail(Config, ElServ)
                Case "sm"
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.SmarterMail(Config, ElServ)
                Case "fb"
                    ' Late-bound COM lookup: the service record for this id gives a ServerId, and
                    ' that server's record supplies the IP address handed to Firebird.
                    Dim HelmService As Object = CreateObject("HELM.CService")
                    Dim HelmServiceRec As Object = HelmService.SearchEx(Service)

                    Dim HelmServer As Object = CreateObject("HELM.CServer")
                    Dim HelmServerRec As Object = HelmServer.SearchEx(CInt(HelmServiceRec("ServerId").Value))
                    ServiceClass = New Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.Firebird(HelmServerRec("IPAddress").Value, MajorId, Config)
                    ' Both records are closed only after the Firebird object has been built from
                    ' their values.
                    HelmServerRec.Close()
                    HelmServiceRec.Close()
            End Select
            ' Add throws on a repeated "idc", so two service elements with the same number stop
            ' construction.
            If ServiceClass IsNot Nothing Then Services.Add(Service, ServiceClass)
        Next
    End Sub

    Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As System.Data.SqlClient.SqlCommand, ByVal BreakdownType As Integer) As Decimal
        Dim Service As iDiskSpace
        For Each Service In Services.Values
            ' The function's return variable starts at 0, so an empty set yields 0; with services
            ' returning 1.5 and 2.25 the total is 3.75. Every service receives the same
            ' InsertCommand and BreakdownType.
            GetUse = GetUse + Service.GetUse(DomainId, PackageId, DomainName, InsertCommand, BreakdownType)
        Next
    End Function

    Function GetXML(ByVal Doc As Xml.XmlDocument) As Xml.XmlElement
        ' An empty set produces no element at all, so callers must handle Nothing.
        If Services.Count = 0 Then Return Nothing
        Dim Item As DictionaryEntry

        Dim ElSet As Xml.XmlElement = Doc.CreateElement("serviceset")
        ElSet.SetAttribute("idc", _Id)

        For Each Item In Services
            Dim Service As iDiskSpace = Item.Value
            Dim ElService As Xml.XmlElement = Doc.CreateElement("service")
            ElService.SetAttribute("idc", Item.Key)
            ElService.SetAttribute("type", Service.Title)
            ' The Boolean is written as "1" or "0" via OneOrZero.
            ElService.SetAttribute("autodetect", OneOrZero(Service.AutoDetect))

            ' The mail and database checks are independent, so a service implementing both
            ' interfaces gets both groups of child elements.
            If TypeOf Service Is iDiskSpaceMail Then
                'Path
                Dim Mail As iDiskSpaceMail = Service

                ' All five access path elements are written for a mail service, even when a
                ' location is empty.
                Dim ElLocation1 As Xml.XmlElement = Doc.CreateElement("accesspath")
                Dim ElLocation2 As Xml.XmlElement = Doc.CreateElement("accesspath2")
                Dim ElLocation3 As Xml.XmlElement = Doc.CreateElement("accesspath3")
                Dim ElLocation4 As Xml.XmlElement = Doc.CreateElement("accesspath4")
                Dim ElLocation5 As Xml.XmlElement = Doc.CreateElement("accesspath5")
                ElLocation1.InnerText = Mail.Location1
                ElLocation2.InnerText = Mail.Location2
                ElLocation3.InnerText = Mail.Location3
                ElLocation4.InnerText = Mail.Location4
                ElLocation5.InnerText = Mail.Location5

                ElService.AppendChild(ElLocation1)
                ElService.AppendChild(ElLocation2)
                ElService.AppendChild(ElLocation3)
                ElService.AppendChild(ElLocation4)
                ElService.AppendChild(ElLocation5)
            End If

            If TypeOf Service Is iDiskSpaceDatabase Then
                'Auth
                Dim Database As iDiskSpaceDatabase = Service

                Dim ElAuth As Xml.XmlElement = Doc.CreateElement("auth")
                Dim ElServer As Xml.XmlElement = Doc.CreateElement("server")

                ElAuth.SetAttribute("username", Database.AuthName)
                ' Only the password passes through Encryption.EncryptText; the user name, host and
                ' port are written as held.
                ElAuth.SetAttribute("password", Encryption.EncryptText(Database.AuthPassword, ""))
                ElServer.SetAttribute("host", Database.ServerHost)
                ElServer.SetAttribute("port", Database.ServerPort)

                ElService.AppendChild(ElAuth)
                ElService.AppendChild(ElServer)
            End If

            ElSet.AppendChild(ElService)
        Next

        Return ElSet
    End Function

    Function OneOrZero(ByVal cIn As Boolean) As Integer
        If cIn = True Then Return 1
        Return 0
    End Function

    Function MailEnabled() As Boolean
        ' Returns True at the first match, and the check is by interface, so any iDiskSpaceMail
        ' implementation counts.
        For Each Service As iDiskSpace In Services.Values
            If TypeOf Service Is iDiskSpaceMail Then Return True
        Next
        Return False
    End Function

    Function MySQLEnabled() As Boolean
        For Each Service As iDiskSpace In Services.Values
            ' This and the next two checks test concrete classes, so subclasses of them also
            ' match.
            If TypeOf Service Is Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.MySqlServer Then Return True
        Next
        Return False
    End Function

    Function MSSQLEnabled() As Boolean
        For Each Service As iDiskSpace In Services.Values
            If TypeOf Service Is Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.SqlServer Then Return True
        Next
        Return False
    End Function

    Function FirebirdEnabled() As Boolean
        For Each Service As iDiskSpace In Services.Values
            If TypeOf Service Is Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.Firebird Then Return True
        Next
        Return False
    End Function
End Class
