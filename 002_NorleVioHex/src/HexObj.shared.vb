' Base class for serviced components that read a shared install configuration from the registry
' and enforce a licence check on construction. They log errors to a file, hand out one lazily
' opened SQL connection per instance, and wrap late-bound COM calls for domain, web-site and mail
' lookups. Subclasses call the constructor with False to run Go immediately, or with True to defer
' the check. Cfg is shared by every instance once loaded. The connection is released on Close,
' Deactivate or Dispose.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.XPath
Imports System.DirectoryServices

Public MustInherit Class HexObj
    Inherits System.EnterpriseServices.ServicedComponent

    ''' <summary>
    ''' Shared across all instances and loaded at most once by ReadConfig. Until it is set,
    ''' Connection, ModuleAvailable and SendEmail have nothing to read from.
    ''' </summary>
    Protected Shared Cfg As HexConfig
    Private _Connection As SqlConnection

    ''' <summary>
    ''' Maps True to "1" and False to "0".
    ''' </summary>
    Protected Function OneOrZero(ByVal A As Boolean) As String
        If A Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Builds Cfg from the registry path SOFTWARE, then the vendor key, then "Helm Extensions",
    ''' taking the "Location" value. Any failure is logged and swallowed, so Cfg stays Nothing and
    ''' Go decides what to do about it.
    ''' </summary>
    Private Sub ReadConfig()
        Dim masterkey As RegistryKey
        Dim softwarekey As RegistryKey
        Dim hexkey As RegistryKey


        Try
            If Not Cfg Is Nothing Then Exit Sub 'Already got the object from the object cache - just return it

            masterkey = Registry.LocalMachine.OpenSubKey("SOFTWARE")
            softwarekey = masterkey.OpenSubKey("PW New Media")
            hexkey = softwarekey.OpenSubKey("Helm Extensions")

            Cfg = New HexConfig(hexkey.GetValue("Location"))
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Protected Sub New(ByVal MainObj As Boolean)
        ' Fixes date and number formatting on the calling thread, including the timestamp written
        ' by WriteError.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-gb")

        ' With True the licence check is skipped here, and the subclass may call Go itself later.
        If MainObj = False Then Go(MainObj)
    End Sub

    ''' <summary>
    ''' For MainObj False, any of these three cases throws "Unlicenced": missing config, missing
    ''' licence, or a licence whose Licenced flag is False. For MainObj True, only ReadConfig runs
    ''' and nothing is thrown for licensing.
    ''' </summary>
    Protected Sub Go(ByVal MainObj As Boolean)
        Dim ex As Exception

        Try
            ReadConfig()

            If Cfg Is Nothing Then
                If MainObj = False Then
                    ex = New Exception("Unlicenced")
                    Throw ex
                End If
            Else
                If Cfg.TheLicence Is Nothing Then
                    If MainObj = False Then
                        ex = New Exception("Unlicenced")
                        Throw ex
                    End If
                Else
                    If MainObj = False And Cfg.TheLicence.Licenced = False Then
                        ex = New Exception("Unlicenced")
                        Throw ex
                    End If
                End If
            End If
        Catch ex1 As Exception
            ' The exception is logged before being rethrown, so the caller still sees the failure.
            WriteError(ex1)
            Throw ex1
        End Try
    End Sub

    ''' <summary>
    ''' Appends three lines to error.log: the current time, the exception text and a blank line.
    ''' Location is concatenated directly, so it must end with a path separator.
    ''' </summary>
    Protected Sub WriteError(ByVal E As Exception)
        Dim masterkey As RegistryKey
        Dim softwarekey As RegistryKey
        Dim hexkey As RegistryKey

        masterkey = Registry.LocalMachine.OpenSubKey("SOFTWARE")
        softwarekey = masterkey.OpenSubKey("PW New Media")
        hexkey = softwarekey.OpenSubKey("Helm Extensions")

        Try
            Dim w As New FileInfo(hexkey.GetValue("Location") & "error.log")
            Dim sw As StreamWriter = w.AppendText
            sw.WriteLine(System.DateTime.Now)
            sw.WriteLine(E.ToString)
            sw.WriteLine()
            sw.Close()
        Catch
            ' If the log cannot be written, the original exception text is surfaced in a new
            ' exception instead.
            Throw New Exception(E.ToString)
        End Try
    End Sub

    Protected Function ModuleAvailable(ByVal ModuleName As String) As Boolean
        Return Cfg.TheLicence.ModuleAvailable(ModuleName)
    End Function

    Public Sub Close()
        If Not _Connection Is Nothing Then
            _Connection.Close()
            _Connection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Created on first use from Cfg and reused by every later command on this instance until Close
    ''' sets it back to Nothing.
    ''' </summary>
    Protected ReadOnly Property Connection() As SqlConnection
        Get
            If _Connection Is Nothing Then
                _Connection = Cfg.NewConnection
            End If
            Return _Connection
        End Get
    End Property

    ''' <summary>
    ''' Called when the serviced component is deactivated, so the connection does not outlive the
    ''' activation.
    ''' </summary>
    Protected Overrides Sub Deactivate()
        Close()
    End Sub

    ''' <summary>
    ''' Walks the W3SVC children on ServerName and compares each web server's ServerComment with
    ''' DomainName, ignoring case. It returns the child's name, which is the site identifier. If
    ''' nothing matches, the loop ends and the function returns Nothing.
    ''' </summary>
    Protected Function GetIISSite(ByVal DomainName As String, ByVal ServerName As String) As String
        Dim WebService As DirectoryEntry
        Dim Child As DirectoryEntry
        Dim IISPath As String

        IISPath = "IIS://" & ServerName & "/W3SVC"
        WebService = New DirectoryEntry(IISPath)

        For Each Child In WebService.Children
            If Child.SchemaClassName = "IIsWebServer" Then

                Dim SiteEntry As New DirectoryEntry(IISPath & "/" & Child.Name)
                If CType(SiteEntry.Properties("ServerComment")(0), String).ToLower = DomainName.ToLower Then
                    Return Child.Name
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Looks the domain up by name through late-bound COM objects and uses the DomainId of the
    ''' current result row to ask for the site's IP. It has no declared return type, so it returns
    ''' Object.
    ''' </summary>
    Protected Function WebIP(ByVal DomainName As String)
        Dim Website As Object
        Dim WebsiteResults As Object
        Dim Domain As Object
        Dim DomainResults As Object

        Website = CreateObject("HELM.CWebSite")
        Domain = CreateObject("HELM.CDomain")

        DomainResults = Domain.SearchEx(, , , DomainName, , )
        WebsiteResults = Website.GetWebSiteIPEx(CInt(DomainResults("DomainId").Value))
        Return WebsiteResults
    End Function

    ''' <summary>
    ''' Same lookup as WebIP, but it returns the web server IP value rather than the site IP,
    ''' despite the function's name.
    ''' </summary>
    Protected Function ServerName(ByVal DomainName As String)
        Dim Website As Object
        Dim WebsiteResults As Object
        Dim Domain As Object
        Dim DomainResults As Object

        Website = CreateObject("HELM.CWebSite")
        Domain = CreateObject("HELM.CDomain")

        DomainResults = Domain.SearchEx(, , , DomainName, , )
        WebsiteResults = Website.GetWebServerIPEx(CInt(DomainResults("DomainId").Value))
        Return WebsiteResults
    End Function

    ''' <summary>
    ''' Same lookup as WebIP, but it returns the web server's name.
    ''' </summary>
    Protected Function ServerNetBiosName(ByVal DomainName As String)
        Dim Website As Object
        Dim WebsiteResults As Object
        Dim Domain As Object
        Dim DomainResults As Object

        Website = CreateObject("HELM.CWebSite")
        Domain = CreateObject("HELM.CDomain")

        DomainResults = Domain.SearchEx(, , , DomainName, , )
        WebsiteResults = Website.GetWebServerNameEx(CInt(DomainResults("DomainId").Value))
        Return WebsiteResults
    End Function

    ''' <summary>
    ''' Copies every HostDomain row that has no matching Hex_Domains entry into Hex_Domains,
    ''' starting with zero disk space to add and a fixed processed timestamp.
    ''' </summary>
    Protected Sub ProcessDomains()
        Dim FindCommand As SqlCommand
        Dim InsertCommand As SqlCommand
        Dim ToAdd As ArrayList
        Dim dr As IDataReader
        Dim row As Object()

        FindCommand = Connection.CreateCommand
        InsertCommand = Connection.CreateCommand

        FindCommand.CommandText = "SELECT * FROM HostDomain WHERE NOT EXISTS (SELECT * FROM Hex_Domains WHERE D_DomainName=DomainName)"
        dr = FindCommand.ExecuteReader
        ToAdd = New ArrayList
        ' All rows are buffered and the reader is closed before inserting, because the same
        ' connection cannot run the inserts while the reader is still open.
        Do Until dr.Read = False
            ToAdd.Add(New Object() {dr("PackageId"), dr("DomainName")})
        Loop
        dr.Close()

        For Each row In ToAdd
            InsertCommand.CommandText = "INSERT INTO Hex_Domains (D_PackageId, D_DomainName, D_DiskSpaceToAdd, D_DiskSpaceProcessed) VALUES (@PackageId,@DomainName,0,'2004-01-01 01:01:01')"
            InsertCommand.Parameters.Clear()
            InsertCommand.Parameters.AddWithValue("@PackageId", row(0))
            InsertCommand.Parameters.AddWithValue("@DomainName", row(1))
            InsertCommand.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Adds a Hex_Users row for each Account number not already present there, using the same
    ''' read-then-insert order as ProcessDomains.
    ''' </summary>
    Protected Sub ProcessUsers()
        Dim FindCommand As SqlCommand
        Dim InsertCommand As SqlCommand
        Dim ToAdd As ArrayList
        Dim dr As IDataReader
        Dim accNum As Object

        FindCommand = Connection.CreateCommand
        InsertCommand = Connection.CreateCommand

        FindCommand.CommandText = "SELECT * FROM Account WHERE NOT EXISTS (SELECT * FROM Hex_Users WHERE U_AccNum=AccountNumber)"
        dr = FindCommand.ExecuteReader
        ToAdd = New ArrayList
        Do Until dr.Read = False
            ToAdd.Add(dr("AccountNumber"))
        Loop
        dr.Close()

        For Each accNum In ToAdd
            InsertCommand.CommandText = "INSERT INTO Hex_Users (U_AccNum) VALUES (@AccNum)"
            InsertCommand.Parameters.Clear()
            InsertCommand.Parameters.AddWithValue("@AccNum", accNum)
            InsertCommand.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Returns True once Send completes. Any failure is logged and returns False rather than
    ''' throwing.
    ''' </summary>
    Friend Function SendEmail(ByVal ToAddress As String, ByVal FromAddress As String, ByVal Subject As String, ByVal BodyText As String, Optional ByVal HTML As Boolean = False) As Boolean
        Dim cdoMessage As Object
        Dim cdoConfig As Object

        Try
            cdoMessage = CreateObject("CDO.Message")
            cdoConfig = Cfg.CDOSYSConfig

            ' A configuration from Cfg overrides the defaults of the mail object only when one
            ' exists.
            If Not cdoConfig Is Nothing Then cdoMessage.Configuration = cdoConfig
            cdoMessage.From = FromAddress
            cdoMessage.To = ToAddress
            cdoMessage.Subject = Subject
            If HTML Then
                cdoMessage.HTMLBody = BodyText
            Else
                cdoMessage.TextBody = BodyText
            End If
            cdoMessage.Send()

            cdoMessage = Nothing
            Return True

        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like the simpler overload, but it also sets a CC recipient and a display name.
    ''' </summary>
    Friend Function SendEmail(ByVal ToAddress As String, ByVal CCAddress As String, ByVal FromAddress As String, ByVal FromName As String, ByVal Subject As String, ByVal BodyText As String, Optional ByVal HTML As Boolean = False) As Boolean
        Dim cdoMessage As Object
        Dim cdoConfig As Object

        Try
            cdoMessage = CreateObject("CDO.Message")
            cdoConfig = Cfg.CDOSYSConfig

            If Not cdoConfig Is Nothing Then cdoMessage.Configuration = cdoConfig
            ' Produces FromName directly followed by the address in angle brackets, with no space
            ' added between them.
            cdoMessage.From = FromName & "<" & FromAddress & ">"
            cdoMessage.To = ToAddress
            cdoMessage.Subject = Subject
            If HTML Then
                cdoMessage.HTMLBody = BodyText
            Else
                cdoMessage.TextBody = BodyText
            End If
            cdoMessage.CC = CCAddress
            cdoMessage.Send()
            cdoMessage = Nothing

            Return True

        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Close()
    End Sub


    ''' <summary>
    ''' Parses entries separated by Chr(4), each shaped as key|value. For example, "a|1" &amp;
    ''' Chr(4) &amp; "b|2" with PropertyName "B" gives "2". Keys match ignoring case, and the first
    ''' match wins.
    ''' </summary>
    Protected Function GetDataListValue(ByVal inData, ByVal PropertyName, ByVal DefaultValue)
        Dim i
        Dim Entries
        Dim Pair

        Entries = Split(inData, Chr(4))
        GetDataListValue = ""

        If UBound(Entries) >= 0 Then
            For i = LBound(Entries) To UBound(Entries)
                Pair = Split(Entries(i), "|")
                ' Entries without a pipe are skipped. With extra pipes only the text between the
                ' first and second is used, so "b|2|3" yields "2".
                If UBound(Pair) > 0 Then
                    If UCase(PropertyName) = UCase(Pair(0)) Then
                        GetDataListValue = Pair(1)
                        Exit For
                    End If
                End If
            Next
        End If

        ' An empty value and a missing key both fall back to DefaultValue.
        If Len(GetDataListValue) = 0 Then
            GetDataListValue = DefaultValue
        End If
    End Function
End Class
