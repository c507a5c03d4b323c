' Measures disk use per hosting domain and records it in the Hex_DiskSpace table, using a config
' file (diskspace.xml) that says which service sets are enabled or disabled. ReadServiceSets sorts
' the service sets into enabled, disabled and unknown dictionaries, and ReadServices wraps each
' whitelisted service in a ServiceObj that callers step through with FirstService/NextService and
' the accessor methods. CalculateDiskspaceUse sizes a domain's web folders over an admin share,
' writes breakdown rows and adds the usage reported by the domain's enabled service sets.
' ReadAllDiskUse runs that calculation for every domain and fills SpaceList and Packages, which
' ProcessLogFile and then CompleteLogFile merge into a rowset XML log, so that call order is
' required. The Get*DiskUsage methods query the table into a queue of "||"-joined lines, which are
' read back with HasMore and NextItem.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports NorleVio.Hex.NorleVio.HEX.DiskSpace
Imports System.IO
''' <summary>
''' Exposed to COM under the given class ID; nearly all state (service dictionaries, cursor, result
''' queue, SpaceList) lives in instance fields between calls, so a single instance carries one
''' caller's sequence of calls.
''' </summary>
<ComClass("D35E3D1F-D55F-4817-BDAC-07116A8175C7")> Public Class DiskSpace
    Inherits HexObj

    Sub New()
        MyBase.New(False)
        ' Construction throws when ModuleAvailable("space") is False, so no instance exists
        ' without that module.
        If Not ModuleAvailable("space") Then Throw New Exception("Module Unavailable")
    End Sub

    Public Sub Close()
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' ManuallyCalculateDiskspaceUse calls this before every manual calculation.
    ''' </summary>
    Public Sub ProcessDomains()
        MyBase.ProcessDomains()
    End Sub

    ''' <summary>
    ''' Becomes True only after ReadServiceSets completes without an exception and is never reset,
    ''' so diskspace.xml and the service set records are read at most once per instance; a failed
    ''' read leaves it False so the next caller retries.
    ''' </summary>
    Private HasReadServiceSets As Boolean
    ''' <summary>
    ''' Keyed by service set ID string. ReadServiceSets fills it from the "enabled" part of
    ''' diskspace.xml, SetEnabled moves services in, and CalculateDiskspaceUse only queries sets
    ''' found here.
    ''' </summary>
    Private EnabledServiceSets As New Collections.Specialized.ListDictionary
    Private DisabledServiceSets As New Collections.Specialized.ListDictionary
    ''' <summary>
    ''' Holds sets that exist in the service set records but appear in neither list in
    ''' diskspace.xml; SaveConfig writes only the enabled and disabled dictionaries, so these stay
    ''' unknown after a reload.
    ''' </summary>
    Private UnknownServiceSets As New Collections.Specialized.ListDictionary

    ''' <summary>
    ''' Keyed by integer ServiceID, holding ServiceObj values; ReadServices replaces it wholesale,
    ''' and GetService and the Set*Info methods look services up in it.
    ''' </summary>
    Private Services As New Collections.Specialized.ListDictionary
    ''' <summary>
    ''' Cursor shared by FirstService and NextService; NextService before any FirstService call
    ''' fails on a Nothing enumerator.
    ''' </summary>
    Private ServiceEnum As IDictionaryEnumerator
    ''' <summary>
    ''' The service every accessor below reads; it is set by NextService or GetService, and stays
    ''' Nothing (making accessors throw) until one of them succeeds.
    ''' </summary>
    Private CurrentValue As ServiceObj

    Public Sub FirstService()
        ' Only resets the cursor; CurrentValue keeps its old value until NextService returns True.
        ' If ReadServices runs afterwards, this enumerator keeps walking the old dictionary it was
        ' taken from.
        ServiceEnum = Services.GetEnumerator

    End Sub

    Public Function NextService() As Boolean
        ' Returns False once past the last entry, and CurrentValue is then left on the last
        ' service.
        NextService = ServiceEnum.MoveNext
        If NextService Then
            CurrentValue = ServiceEnum.Value()
        End If
    End Function

    Public Function MailServiceLocation1() As String
        ' MailService converts the stored iDiskSpace to iDiskSpaceMail at run time (Option Strict
        ' Off), so these five accessors throw InvalidCastException for a service that does not
        ' implement the mail interface.
        Return CurrentValue.MailService.Location1
    End Function

    Public Function MailServiceLocation2() As String
        Return CurrentValue.MailService.Location2
    End Function

    Public Function MailServiceLocation3() As String
        Return CurrentValue.MailService.Location3
    End Function

    Public Function MailServiceLocation4() As String
        Return CurrentValue.MailService.Location4
    End Function

    Public Function MailServiceLocation5() As String
        Return CurrentValue.MailService.Location5
    End Function

    Public Function DatabaseServiceHost() As String
        ' DatabaseService does the same run-time conversion to iDiskSpaceDatabase, so database
        ' accessors fail on mail services.
        Return CurrentValue.DatabaseService.ServerHost
    End Function

    Public Function DatabaseServicePort() As String
        Return CurrentValue.DatabaseService.ServerPort
    End Function

    Public Function DatabaseServiceUsername() As String
        Return CurrentValue.DatabaseService.AuthName
    End Function

    Public Function DatabaseServicePassword() As String
        ' The stored password is never returned: an empty result means none is stored, and
        ' otherwise the fixed string below comes back, which SetDatabaseInfo recognises on the way
        ' in.
        If CurrentValue.DatabaseService.AuthPassword = "" Then Return ""
        Return "STOPLOOKINGATTHIS"
    End Function

    Public Function ServiceID() As Integer
        ServiceID = CurrentValue.ID
    End Function

    Public Function ServiceEnabled() As Boolean
        ' False whenever the licence lacks the service's module, even if its set is enabled,
        ' because ServiceObj.Enabled checks Available first.
        ServiceEnabled = CurrentValue.Enabled
    End Function

    Public Function ServiceTitle() As String
        ServiceTitle = CurrentValue.Title
    End Function

    Public Function ServiceAutodetect() As String
        Return CurrentValue.Service.AutoDetect
    End Function

    Public Function ServiceType() As String
        Return CurrentValue.ServiceType
    End Function

    Public Function ServiceTypeName() As String
        Return CurrentValue.ServiceTypeName
    End Function

    Public Function ServiceAvailable() As Boolean
        Return CurrentValue.Available
    End Function

    Public Sub GetService(ByVal Key As String)
        ' Key must parse as an integer, otherwise FormatException; an unknown key makes
        ' ListDictionary.Item return Nothing, so CurrentValue becomes Nothing and later accessors
        ' throw.
        CurrentValue = CType(Services.Item(Integer.Parse(Key)), ServiceObj)
    End Sub

    ''' <summary>
    ''' Holds one of NONE, STANDARD or ADVANCED, which steers CalculateDiskspaceUse, ReadAllDiskUse
    ''' and ProcessLogFile; ReadServiceSets and ReadBreakdownType load it from the settings element
    ''' of diskspace.xml.
    ''' </summary>
    Private _BreakdownType As dBreakdownType
    Public Function BreakdownType() As Integer
        BreakdownType = _BreakdownType
    End Function

    Public Sub SetBreakdown(ByVal Breakdown As Integer)
        ' Any integer is accepted and cast without a range check; it is only persisted when
        ' SaveConfig runs afterwards.
        _BreakdownType = CType(Breakdown, dBreakdownType)
    End Sub

    Public Function MailEnabled() As Boolean
        ' Loads the service sets on first use, then answers True if any enabled set reports mail;
        ' with no enabled sets the answer is False. MySQLEnabled, MSSQLEnabled and FirebirdEnabled
        ' below follow the same pattern with their own flags.
        If Not HasReadServiceSets Then ReadServices()
        For Each Ser As DiskSpaceServiceSet In EnabledServiceSets.Values
            If Ser.MailEnabled Then Return True
        Next
        Return False
    End Function

    Public Function MySQLEnabled() As Boolean
        If Not HasReadServiceSets Then ReadServices()
        For Each Ser As DiskSpaceServiceSet In EnabledServiceSets.Values
            If Ser.MySQLEnabled Then Return True
        Next
        Return False
    End Function

    Public Function MSSQLEnabled() As Boolean
        If Not HasReadServiceSets Then ReadServices()
        For Each Ser As DiskSpaceServiceSet In EnabledServiceSets.Values
            If Ser.MSSQLEnabled Then Return True
        Next
        Return False
    End Function

    Public Function FirebirdEnabled() As Boolean
        If Not HasReadServiceSets Then ReadServices()
        For Each Ser As DiskSpaceServiceSet In EnabledServiceSets.Values
            If Ser.FirebirdEnabled Then Return True
        Next
        Return False
    End Function

    Public Sub SetMailInfo(ByVal ServiceID As String, ByVal Enabled As Boolean, ByVal Autodetect As Boolean, ByVal Location1 As String, ByVal Location2 As String, ByVal Location3 As String, ByVal Location4 As String, ByVal Location5 As String)
        Dim SObj As ServiceObj
        Try
            ' A non-numeric ServiceID throws at Parse, and an unknown one yields Nothing and fails
            ' at SetConfig; either way the error is logged and rethrown to the caller.
            SObj = CType(Services.Item(Integer.Parse(ServiceID)), ServiceObj)
            ' The new configuration is applied before the enable state, so a failure inside
            ' SetEnabled leaves the new locations in place; this method itself never calls
            ' SaveConfig.
            SObj.MailService.SetConfig(Autodetect, Location1, Location2, Location3, Location4, Location5)
            SetEnabled(SObj, Enabled)
        Catch ex As Exception
            WriteError(ex)
            Throw ex
        End Try
    End Sub

    Public Sub SetDatabaseInfo(ByVal ServiceID As String, ByVal Enabled As Boolean, ByVal AutoDetect As Boolean, ByVal Host As String, ByVal Port As String, ByVal Username As String, ByVal Password As String)
        Dim SObj As ServiceObj
        Try
            SObj = Services.Item(Integer.Parse(ServiceID))
            ' Receiving back exactly the text DatabaseServicePassword hands out means the caller
            ' did not change the password, so the stored one is passed to SetConfig again; any
            ' other value, including empty, replaces it.
            If Password = "STOPLOOKINGATTHIS" Then
                SObj.DatabaseService.SetConfig(AutoDetect, Host, Port, Username, SObj.DatabaseService.AuthPassword)
            Else
                SObj.DatabaseService.SetConfig(AutoDetect, Host, Port, Username, Password)
            End If
            SetEnabled(SObj, Enabled)
        Catch ex As Exception
            WriteError(ex)
            Throw ex
        End Try
    End Sub

    Public Sub SetDatabaseFileInfo(ByVal ServiceID As String, ByVal Enabled As Boolean)
        Dim SObj As ServiceObj
        Try
            ' Only the enable state changes here; the service's configuration is left as it is.
            SObj = Services.Item(Integer.Parse(ServiceID))
            SetEnabled(SObj, Enabled)
        Catch ex As Exception
            WriteError(ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Moves a service between set dictionaries while keeping its set ID. Enabled here is the
    ''' licence-aware ServiceObj.Enabled, so an unlicensed service counts as not enabled. Example:
    ''' service 12 sits in unknown set "4" and is disabled; it is removed from that set,
    ''' DisabledServiceSets gains a new set "4" if it had none, 12 is added there and its ServiceSet
    ''' is repointed. Disabling a service that is already disabled, or enabling one that is already
    ''' enabled, changes nothing.
    ''' </summary>
    Private Sub SetEnabled(ByVal Service As ServiceObj, ByVal Enabled As Boolean)
        ' The first branch covers services that are enabled now, or whose set ID is unknown while
        ' a disable is requested; only its disable path acts.
        If Service.Enabled Or (UnknownServiceSets.Contains(Service.ServiceSet.Id) And Not Enabled) Then
            If Not Enabled Then
                Service.ServiceSet.Remove(Service.ID)
                Dim NewSet As DiskSpaceServiceSet
                If Not DisabledServiceSets.Contains(Service.ServiceSet.Id) Then
                    NewSet = New DiskSpaceServiceSet(Service.ServiceSet.Id, False)
                    DisabledServiceSets.Add(Service.ServiceSet.Id, NewSet)
                End If
                NewSet = DisabledServiceSets.Item(Service.ServiceSet.Id)
                ' The same iDiskSpace object is carried into the new set, so its configuration
                ' survives the move.
                NewSet.Add(Service.ID, Service.Service)
                Service.ServiceSet = NewSet
            End If
        ElseIf Enabled Then
            Service.ServiceSet.Remove(Service.ID)
            Dim NewSet As DiskSpaceServiceSet
            If Not EnabledServiceSets.Contains(Service.ServiceSet.Id) Then
                NewSet = New DiskSpaceServiceSet(Service.ServiceSet.Id, True)
                EnabledServiceSets.Add(Service.ServiceSet.Id, NewSet)
            End If
            NewSet = EnabledServiceSets.Item(Service.ServiceSet.Id)
            NewSet.Add(Service.ID, Service.Service)
            Service.ServiceSet = NewSet
        End If
    End Sub

    ''' <summary>
    ''' Whitelist used by ReadServices; comparison is by exact string, so an ID with padding or
    ''' leading zeros is rejected and its service never reaches Services.
    ''' </summary>
    Private Function ValidService(ByVal InterfaceID As String) As Boolean
        If InterfaceID = "7" Then Return True 'me
        If InterfaceID = "10" Then Return True 'merak
        If InterfaceID = "18" Then Return True 'mysql
        If InterfaceID = "22" Then Return True 'sql2000
        If InterfaceID = "8" Then Return True 'imail
        If InterfaceID = "9" Then Return True 'imail
        If InterfaceID = "23" Then Return True 'imail
        If InterfaceID = "28" Then Return True 'sm
        If InterfaceID = "50" Then Return True 'msdaemon/firebird
        If InterfaceID = "55" Then Return True 'sql2005
        If InterfaceID = "60" Then Return True 'hmailserver
        If InterfaceID = "70" Then Return True 'mysql5
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds Services from every service record returned by the COM SearchEx. Services already
    ''' listed in a known set are wrapped with that set's object; other whitelisted ones get a newly
    ''' created monitor object stored in an unknown set for their service set ID. A record whose
    ''' module is not licensed gets no object and is left out. Per-record failures are logged and
    ''' skipped; failures outside the loop are logged and rethrown.
    ''' </summary>
    Public Sub ReadServices()
        Try
            ' Service sets must be loaded first, because the lookups below read the enabled,
            ' disabled and unknown dictionaries.
            If Not HasReadServiceSets Then ReadServiceSets()

            Services = New Collections.Specialized.ListDictionary

            Dim Com As Object = CreateObject("HELM.CService")
            Dim RS As Object = Com.SearchEx
            While Not (RS.EOF)

                Try
                    Dim ServiceSetID As String = RS("ServiceSetID").Value
                    ' Parsing uses the en-GB number format, so the result does not depend on the
                    ' thread's culture settings.
                    Dim ServiceID As Integer = Integer.Parse(RS("ServiceID").Value, System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").NumberFormat)
                    Dim ServiceTypeID As Integer = Integer.Parse(RS("ServiceTypeID").Value, System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").NumberFormat)
                    Dim InterfaceID As String = RS("InterfaceId").Value
                    If ValidService(InterfaceID) Then
                        Dim theServiceSet As DiskSpaceServiceSet = Nothing
                        Dim EnabledServiceSet As DiskSpaceServiceSet
                        Dim DisabledServiceSet As DiskSpaceServiceSet
                        If EnabledServiceSets.Contains(ServiceSetID) Then
                            EnabledServiceSet = EnabledServiceSets.Item(ServiceSetID)
                            If EnabledServiceSet.Contains(ServiceID) Then
                                theServiceSet = EnabledServiceSet
                            End If
                        End If
                        ' Checked after the enabled set, so a service listed in both the enabled
                        ' and disabled set with this ID ends up with the disabled one.
                        If DisabledServiceSets.Contains(ServiceSetID) Then
                            DisabledServiceSet = DisabledServiceSets.Item(ServiceSetID)
                            If DisabledServiceSet.Contains(ServiceID) Then
                                theServiceSet = DisabledServiceSet
                            End If
                        End If
                        If Not theServiceSet Is Nothing Then
                            Services.Add(ServiceID, New ServiceObj(theServiceSet, ServiceID, RS("ServiceName").Value, InterfaceID, Cfg.TheLicence))
                        Else
                            Dim NewService As iDiskSpace = Nothing
                            ' ReadServiceSets normally creates an unknown set for every service
                            ' set record that is in neither list; this covers an ID it did not
                            ' see.
                            If Not UnknownServiceSets.Contains(ServiceSetID) Then
                                UnknownServiceSets.Add(ServiceSetID, New DiskSpaceServiceSet(ServiceSetID, False))
                            End If
                            Dim UnknownServiceSet As DiskSpaceServiceSet = UnknownServiceSets.Item(ServiceSetID)
                            Select Case InterfaceID
                                Case "7"
                                    If ModuleAvailable("space_me") Then NewService = New NorleVio.HEX.DiskSpace.MailEnable(Cfg, Nothing)
                                Case "60"
                                    If ModuleAvailable("space_hmail") Then NewService = New NorleVio.HEX.DiskSpace.hMailServer(Cfg, Nothing)
                                Case "10"
                                    If ModuleAvailable("space_merak") Then NewService = New NorleVio.HEX.DiskSpace.Merak(Cfg, Nothing)
                                Case "18", "70"
                                    If ModuleAvailable("space_mysql") Then NewService = New NorleVio.HEX.DiskSpace.MySqlServer(Cfg, Nothing, ServiceSetID)
                                Case "22", "55"
                                    If ModuleAvailable("space_sql2000") Then NewService = New NorleVio.HEX.DiskSpace.SqlServer(Cfg, Nothing, ServiceSetID)
                                Case "8", "9", "23"
                                    If ModuleAvailable("space_imail") Then NewService = New NorleVio.HEX.DiskSpace.IMail(Cfg, Nothing)
                                Case "28"
                                    If ModuleAvailable("space_sm") Then NewService = New NorleVio.HEX.DiskSpace.SmarterMail(Cfg, Nothing)
                                Case "50"
                                    ' Interface "50" covers two service types: type 2 creates the
                                    ' MD object, type 6 looks up the service's server to pass its
                                    ' IP address to Firebird. Any other type ID leaves NewService
                                    ' Nothing, so the service is skipped.
                                    If ServiceTypeID = 2 And ModuleAvailable("space_md") Then NewService = New NorleVio.HEX.DiskSpace.MD(Cfg, Nothing)
                                    If ServiceTypeID = 6 And ModuleAvailable("space_fb") Then
                                        Dim Ser As Object = CreateObject("HELM.CService")
                                        Ser = Ser.SearchEx(ServiceID)
                                        Dim Serv As Object = CreateObject("HELM.CServer")
                                        Serv = Serv.SearchEx(CInt(Ser("ServerId").Value))
                                        NewService = New NorleVio.HEX.DiskSpace.Firebird(Serv("IPAddress").Value, ServiceSetID, Cfg)
                                        Serv.Close()
                                        Ser.Close()
                                    End If
                            End Select
                            If Not NewService Is Nothing Then
                                ' Unknown sets survive repeated ReadServices calls, so any object
                                ' left from an earlier call is removed first and the set holds the
                                ' newly created one for this ID.
                                UnknownServiceSet.Remove(ServiceID)
                                UnknownServiceSet.Add(ServiceID, NewService)
                                ' A second record with the same ServiceID makes ListDictionary.Add
                                ' throw; the inner Catch logs it and the loop continues.
                                Services.Add(ServiceID, New ServiceObj(UnknownServiceSet, ServiceID, RS("ServiceName").Value, InterfaceID, Cfg.TheLicence))
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Reading the ServiceID field may itself be what failed, so that message gets
                    ' its own guard and the original exception is still logged.
                    Try
                        WriteError(New Exception("Error occured reading service " & RS("ServiceID").Value))
                    Catch
                    End Try
                    WriteError(ex)
                End Try
                ' Sits outside the inner Try, so the recordset always advances past a bad record
                ' instead of stopping or looping on it.
                RS.MoveNext()
            End While

            RS.Close()
        Catch ex As Exception
            WriteError(ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the breakdown type stored in diskspace.xml and caches it in _BreakdownType. When the
    ''' file is missing, a STANDARD config is written first via SaveConfig, holding whatever sets
    ''' are in memory at that moment.
    ''' </summary>
    Public Function ReadBreakdownType() As Integer
        Dim XmlDoc As System.Xml.XmlDocument
        Try
            If Not File.Exists(Cfg.HexDir & "diskspace.xml") Then
                _BreakdownType = dBreakdownType.STANDARD
                SaveConfig()
            End If

            XmlDoc = New System.Xml.XmlDocument
            XmlDoc.Load(Cfg.HexDir & "diskspace.xml")
            Dim Settings As XmlElement = XmlDoc.DocumentElement.SelectSingleNode("settings")
            ' A missing breakdown attribute gives an empty string, which makes Parse throw and
            ' sends control to the STANDARD fallback.
            _BreakdownType = CType(Integer.Parse(Settings.GetAttribute("breakdown")), dBreakdownType)
            Return _BreakdownType
        Catch ex As Exception
            ' On any failure STANDARD is returned, which need not match _BreakdownType.
            WriteError(ex)
            Return dBreakdownType.STANDARD
        End Try
    End Function

    ''' <summary>
    ''' Reloads the three set dictionaries. Sets from the enabled and disabled lists in
    ''' diskspace.xml are parsed into temporary dictionaries keyed by their idc attribute, then kept
    ''' only if a matching record comes back from the COM service set search; entries with no record
    ''' are dropped. It has no Catch, so a duplicate idc (which makes ListDictionary.Add throw) or a
    ''' read error reaches the caller.
    ''' </summary>
    Private Sub ReadServiceSets()
        EnabledServiceSets = New Collections.Specialized.ListDictionary
        DisabledServiceSets = New Collections.Specialized.ListDictionary
        UnknownServiceSets = New Collections.Specialized.ListDictionary
        Dim EnabledTempSets As New Collections.Specialized.ListDictionary
        Dim DisabledTempSets As New Collections.Specialized.ListDictionary

        ' Runs after the dictionaries were just replaced with empty ones, so a missing file is
        ' recreated with no sets and the STANDARD breakdown.
        If Not File.Exists(Cfg.HexDir & "diskspace.xml") Then
            _BreakdownType = dBreakdownType.STANDARD
            SaveConfig()
        End If

        Dim XmlDoc As System.Xml.XmlDocument
        XmlDoc = New System.Xml.XmlDocument
        XmlDoc.Load(Cfg.HexDir & "diskspace.xml")
        Dim Settings As XmlElement = XmlDoc.DocumentElement.SelectSingleNode("settings")
        _BreakdownType = CType(Integer.Parse(Settings.GetAttribute("breakdown")), dBreakdownType)
        Dim Parent As XmlElement
        ' Paths are relative to the document element and match the enabled/disabled elements that
        ' SaveConfig writes.
        For Each Parent In XmlDoc.DocumentElement.SelectNodes("enabled/serviceset")
            EnabledTempSets.Add(Parent.GetAttribute("idc"), New DiskSpaceServiceSet(Cfg, Parent, True))
        Next Parent

        For Each Parent In XmlDoc.DocumentElement.SelectNodes("disabled/serviceset")
            DisabledTempSets.Add(Parent.GetAttribute("idc"), New DiskSpaceServiceSet(Cfg, Parent, False))
        Next Parent

        Dim ServiceSetObj As Object = CreateObject("HELM.CServiceSet")
        Dim ServiceSetRS As Object = ServiceSetObj.SearchEx
        Dim ServiceSetId As String
        While Not ServiceSetRS.EOF
            ServiceSetId = ServiceSetRS("ServiceSetId").Value
            ' A set listed under both enabled and disabled goes into both dictionaries; it is
            ' unknown only when neither lists it.
            If EnabledTempSets.Contains(ServiceSetId) Then
                EnabledServiceSets.Add(ServiceSetId, EnabledTempSets(ServiceSetId))
                EnabledTempSets.Remove(ServiceSetId)
            End If
            If DisabledTempSets.Contains(ServiceSetId) Then
                DisabledServiceSets.Add(ServiceSetId, DisabledTempSets(ServiceSetId))
                DisabledTempSets.Remove(ServiceSetId)
            End If
            If Not EnabledServiceSets.Contains(ServiceSetId) And Not DisabledServiceSets.Contains(ServiceSetId) Then
                UnknownServiceSets.Add(ServiceSetId, New DiskSpaceServiceSet(ServiceSetId, False))
            End If
            ServiceSetRS.MoveNext()
        End While

        ServiceSetRS.Close()
        ' Set only at the end, so any exception above leaves the flag False and the next lazy
        ' caller reads everything again.
        HasReadServiceSets = True
    End Sub

    ''' <summary>
    ''' Runs a manual calculation (Manual=True) for one domain and stores its total, in KB, in
    ''' HostDomain.CurrentDiskSpaceUsage. CalculateDiskspaceUse logs its own failures and returns
    ''' zeros, so such a failure still reaches the UPDATE with 0 and this returns True; False comes
    ''' only from errors raised here.
    ''' </summary>
    Public Function ManuallyCalculateDiskspaceUse(ByVal DomainId As Integer) As Boolean
        Try
            ProcessDomains()
            Dim Sum As Decimal = CalculateDiskspaceUse(DomainId, True).Total
            Dim Command As SqlClient.SqlCommand = Connection.CreateCommand
            Command.CommandText = "UPDATE HostDomain SET CurrentDiskSpaceUsage=@Sum WHERE DomainId=" & DomainId
            ' The sum goes in as a typed parameter, so no culture-dependent text formatting is
            ' involved.
            Command.Parameters.AddWithValue("@Sum", Sum)
            Command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a domain's usage in KB: Total covers the web folders and root files plus Additional,
    ''' which is the sum reported by the domain's enabled service sets. Row writing depends on the
    ''' breakdown type: ADVANCED writes logs, access, wwwroot and other rows. STANDARD alone only
    ''' clears the rows, and a manual STANDARD run writes one 'helm' row. NONE writes nothing, but a
    ''' manual NONE run writes folder rows without 'other'. On any error it logs the stage reached
    ''' and returns zeros, and rows already written stay.
    ''' </summary>
    Public Function CalculateDiskspaceUse(ByVal DomainId As Integer, Optional ByVal Manual As Boolean = False) As cDiskSpaceData
        ' Stage marker reported in the error message, so a log entry shows how far the calculation
        ' got.
        Dim lLine As Object = 0
        Try
            If Not HasReadServiceSets Then ReadServiceSets()
            Dim Command As SqlClient.SqlCommand = Connection.CreateCommand
            Dim ServiceSetReader As SqlClient.SqlDataReader
            CalculateDiskspaceUse = New cDiskSpaceData
            Dim HelmOtherSpace As Decimal = Decimal.Zero
            Dim HelmSpace As Decimal = Decimal.Zero
            Dim Package As Object
            Dim DomainAcc As Object
            Dim Domain As String
            Dim PackageId As String
            Dim HasWeb As Boolean
            Dim WebSite As Object = CreateObject("HELM.CWebSite")
            Dim Dom As Object = CreateObject("HELM.CDomain")
            Dim Pkg As Object = CreateObject("Helm.CPackage")
            lLine = 1
            DomainAcc = Dom.SearchEx(DomainId)
            Domain = DomainAcc("DomainName").Value
            PackageId = DomainAcc("PackageId").Value
            Command.Parameters.AddWithValue("@DomainName", Domain)
            Command.Parameters.AddWithValue("@PackageId", PackageId)

            lLine = 2
            ' ADVANCED and STANDARD both clear this domain's rows before rewriting them, and so
            ' does a manual run, which writes folder rows in NONE mode too; otherwise in NONE
            ' mode ReadAllDiskUse empties the whole table instead.
            If BreakdownType() = dBreakdownType.ADVANCED Or Manual Then
                Command.CommandText = "DELETE FROM Hex_DiskSpace WHERE D_DomainName=@DomainName AND D_PackageId=@PackageId"
                Command.ExecuteNonQuery()
            End If

            lLine = 3
            ' A manual STANDARD run also passed the previous DELETE, so the delete runs twice;
            ' only NONE without Manual reaches the scan with rows untouched.
            If BreakdownType() = dBreakdownType.STANDARD Then
                Command.CommandText = "DELETE FROM Hex_DiskSpace WHERE D_DomainName=@DomainName AND D_PackageId=@PackageId"
                Command.ExecuteNonQuery()
            End If

            lLine = 4
            Package = Pkg.SearchEx(PackageId)
            HasWeb = Package("WebEnabled").Value
            Package.Close()

            If HasWeb Then
                lLine = 5
                Dim WebPath As String = CStr(WebSite.GetWebPhysicalPathEx(DomainId))
                Dim Server As String = ServerNetBiosName(Domain)

                ' The local web path becomes an admin share path on the domain's server: with
                ' ServerNetBiosName giving SRV and WebPath "D:\sites\a", the folder read is
                ' \\SRV\D$\sites\a. If the folder is not found, no sizes are taken.
                Dim ItemInfo As DirectoryInfo = New DirectoryInfo("\\" & Server & "\" & Replace(WebPath, ":", "$"))

                ' The folder scan only runs for ADVANCED or manual runs, so a scheduled STANDARD
                ' or NONE run adds nothing for web files to Total.
                If ItemInfo.Exists And ((BreakdownType() = dBreakdownType.ADVANCED) Or Manual) Then
                    Dim SubDir As DirectoryInfo
                    Dim RootFile As FileInfo
                    Dim Size As Decimal
                    For Each SubDir In ItemInfo.GetDirectories()
                        Size = FolderSize(SubDir)
                        ' A manual STANDARD run folds every subfolder into one 'helm' figure
                        ' instead of per-folder rows.
                        If Manual And BreakdownType() = dBreakdownType.STANDARD Then
                            HelmSpace = HelmSpace + Size
                        Else
                            If SubDir.Name = "logs" Then
                                ' Size is formatted in the current culture and any comma becomes a
                                ' dot, so a value shown as 1234,5 enters the SQL text as 1234.5.
                                Command.CommandText = "INSERT INTO Hex_DiskSpace ( D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size) VALUES (@PackageId,@DomainName,'logs',' ',' '," & Size.ToString.Replace(",", ".") & ")"
                                Command.ExecuteNonQuery()
                            ElseIf SubDir.Name = "db" Then
                                Command.CommandText = "INSERT INTO Hex_DiskSpace ( D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size) VALUES (@PackageId,@DomainName,'access',' ',' '," & Size.ToString.Replace(",", ".") & ")"
                                Command.ExecuteNonQuery()
                            ElseIf SubDir.Name = "wwwroot" Then
                                Command.CommandText = "INSERT INTO Hex_DiskSpace ( D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size) VALUES (@PackageId,@DomainName,'wwwroot',' ',' '," & Size.ToString.Replace(",", ".") & ")"
                                Command.ExecuteNonQuery()
                            Else
                                ' Subfolders other than logs, db and wwwroot are pooled; only the
                                ' ADVANCED branch below writes that pool, as the 'other' row.
                                HelmOtherSpace = HelmOtherSpace + Size
                            End If
                        End If
                        CalculateDiskspaceUse.Total = CalculateDiskspaceUse.Total + Size
                    Next SubDir
                    For Each RootFile In ItemInfo.GetFiles
                        ' Root files are counted in KB in every scanning mode. Example in
                        ' ADVANCED: wwwroot 500, logs 200, a folder "cgi" of 30 and 2048 bytes of
                        ' root files give rows wwwroot 500, logs 200 and other 32, with Total 732
                        ' before Additional.
                        HelmOtherSpace = HelmOtherSpace + RootFile.Length / 1024
                        CalculateDiskspaceUse.Total = CalculateDiskspaceUse.Total + RootFile.Length / 1024
                        HelmSpace = HelmSpace + RootFile.Length / 1024
                    Next RootFile
                    lLine = 6
                    If BreakdownType() = dBreakdownType.ADVANCED Then
                        Command.CommandText = "INSERT INTO Hex_DiskSpace ( D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size) VALUES (@PackageId,@DomainName,'other',' ',' '," & HelmOtherSpace.ToString.Replace(",", ".") & ")"
                        Command.ExecuteNonQuery()
                    End If

                End If
                lLine = 7
                ' Inserted even when the share was not found, in which case the 'helm' row holds
                ' 0.
                If Manual And BreakdownType() = dBreakdownType.STANDARD Then
                    Command.CommandText = "INSERT INTO Hex_DiskSpace ( D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size) VALUES (@PackageId,@DomainName,'helm',' ',' '," & HelmSpace.ToString.Replace(",", ".") & ")"
                    Command.ExecuteNonQuery()
                End If

            End If
            lLine = 8
            ' Parameters are cleared because Command is handed to each set's GetUse below, which
            ' receives it with no parameters.
            Command.Parameters.Clear()
            ' A separate connection carries the reader, since the shared Connection keeps running
            ' commands (through GetUse) while the reader is still open.
            Dim MainCon As SqlClient.SqlConnection = Cfg.NewConnection
            Dim ServiceSetCmd As SqlClient.SqlCommand = MainCon.CreateCommand
            ServiceSetCmd.CommandText = "SELECT * FROM HostDomain_ServiceSet WHERE DomainId=" & DomainId
            ServiceSetReader = ServiceSetCmd.ExecuteReader
            lLine = 9
            While ServiceSetReader.Read
                Dim ServiceSetId As String = ServiceSetReader("ServiceSetId")
                ' Only sets in EnabledServiceSets are counted; disabled, unknown or unlisted sets
                ' linked to the domain add nothing.
                If EnabledServiceSets.Contains(ServiceSetId) Then
                    'this set is useful to us
                    Try
                        Dim ServiceSet As DiskSpaceServiceSet = EnabledServiceSets.Item(ServiceSetId)
                        ' Each set's failure is logged and skipped, so the other sets still
                        ' contribute to Additional.
                        CalculateDiskspaceUse.Additional = CalculateDiskspaceUse.Additional + ServiceSet.GetUse(DomainId, PackageId, Domain, Command, BreakdownType)
                    Catch ex As Exception
                        WriteError(ex)
                    End Try
                End If
            End While
            ServiceSetReader.Close()
            MainCon.Close()
            CalculateDiskspaceUse.Total = CalculateDiskspaceUse.Total + CalculateDiskspaceUse.Additional
            lLine = 10
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@DomainName", Domain)
            Command.Parameters.AddWithValue("@PackageId", PackageId)
            ' Records when the domain was processed together with Additional; GetDomainDiskUsage
            ' later reads that timestamp into LastUpdate.
            Command.CommandText = "UPDATE Hex_Domains SET D_DiskSpaceProcessed=CURRENT_TIMESTAMP, D_DiskSpaceToAdd=" & CalculateDiskspaceUse.Additional.ToString.Replace(",", ".") & " WHERE D_DomainName=@DomainName AND D_PackageId=@PackageId"
            Command.ExecuteNonQuery()
        Catch ex As Exception
            WriteError(New Exception("Unable to process disk space for DomainID:" & DomainId & ", reached stage " & lLine & " full error follows"))
            WriteError(ex)
            CalculateDiskspaceUse = New cDiskSpaceData
        End Try
    End Function

    ''' <summary>
    ''' Runs CalculateDiskspaceUse for every domain and records, keyed by lower-cased domain name,
    ''' the figure that ProcessLogFile will merge: Total under ADVANCED, otherwise Additional.
    ''' Packages keeps each domain's package ID for the rows ProcessLogFile inserts. Any error,
    ''' including a name that repeats apart from case (ListDictionary.Add throws), ends the loop and
    ''' leaves both lists partly filled.
    ''' </summary>
    Public Sub ReadAllDiskUse()
        Try
            If Not HasReadServiceSets Then ReadServiceSets()

            Dim Command As SqlClient.SqlCommand = Connection.CreateCommand

            ' In NONE mode CalculateDiskspaceUse deletes no rows itself, so the whole table is
            ' cleared up front; the longer timeout allows for a large table.
            If BreakdownType() = dBreakdownType.[NONE] Then
                Command.CommandTimeout = 90
                Command.CommandText = "DELETE FROM Hex_DiskSpace"
                Command.ExecuteNonQuery()
            End If

            Dim Dom As Object = CreateObject("HELM.CDomain")
            Dim Rset As Object = Dom.SearchEx(, , , , , )
            Dim DomainUse As Decimal

            SpaceList = New Collections.Specialized.ListDictionary
            Packages = New Collections.Specialized.ListDictionary
            While Not Rset.Eof
                ' CalculateDiskspaceUse runs its commands on this shared Connection, so it is
                ' reopened before each domain if found closed.
                If Command.Connection.State <> ConnectionState.Open Then Command.Connection.Open()
                Dim DomainKey As Object = LCase(Rset("DomainName").Value)
                If BreakdownType() = dBreakdownType.ADVANCED Then
                    DomainUse = CalculateDiskspaceUse(CLng(Rset("DomainId").Value)).Total
                Else
                    DomainUse = CalculateDiskspaceUse(CLng(Rset("DomainId").Value)).Additional
                End If
                SpaceList.Add(DomainKey, DomainUse)
                Packages.Add(DomainKey, Rset("PackageId").Value)
                Rset.MoveNext()
            End While
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Merges SpaceList into a rowset XML file (rs:data/rs:insert holding z:row elements) and saves
    ''' it in place. For a listed domain, ADVANCED replaces UsageKBytes with the calculated total;
    ''' other modes add Additional to the logged figure, insert a 'helm' row with the sum and write
    ''' the sum back. For example, a log value of 1500 plus 300 gives a row and attribute of 1800.
    ''' It needs ReadAllDiskUse first, otherwise SpaceList is Nothing and the error is logged with
    ''' the file left unsaved.
    ''' </summary>
    Public Sub ProcessLogFile(ByVal Filename As String)
        Try
            Dim XmlDoc As XmlDocument
            XmlDoc = New XmlDocument
            XmlDoc.Load(Filename)
            Dim nsm As XmlNamespaceManager = New XmlNamespaceManager(XmlDoc.NameTable)
            nsm.AddNamespace("rs", "urn:schemas-microsoft-com:rowset")
            nsm.AddNamespace("z", "#RowsetSchema")
            Dim RootNode As XmlElement = XmlDoc.DocumentElement.SelectSingleNode("rs:data/rs:insert", nsm)

            Dim ChildNode As XmlElement
            Dim DomainName As String
            Dim Command As SqlClient.SqlCommand

            Command = Connection.CreateCommand
            For Each ChildNode In RootNode.SelectNodes("z:row", nsm)
                DomainName = LCase(ChildNode.GetAttribute("DomainName"))
                If SpaceList.Contains(DomainName) Then
                    If BreakdownType() = dBreakdownType.ADVANCED Then
                        ChildNode.SetAttribute("UsageKBytes", CType(SpaceList.Item(DomainName), Decimal).ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").NumberFormat))
                    Else
                        If Not Command.Connection.State = ConnectionState.Open Then Command.Connection.Open()
                        Command.Parameters.Clear()
                        Command.Parameters.AddWithValue("@PackageId", Packages.Item(DomainName))
                        Command.Parameters.AddWithValue("@DomainName", DomainName)
                        ' The log's figure is read, and the sum written back, in the en-GB form
                        ' that the ADVANCED branch writes; the sum goes to the row as a number.
                        Dim Size As Double = CDbl(Decimal.Parse(ChildNode.GetAttribute("UsageKBytes"), System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").NumberFormat)) + CDbl(SpaceList.Item(DomainName))
                        Command.Parameters.AddWithValue("@Size", Size)
                        Command.CommandText = "INSERT INTO Hex_DiskSpace ( D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size) VALUES (@PackageId,@DomainName,'helm',' ',' ',@Size)"
                        Command.ExecuteNonQuery()
                        ChildNode.SetAttribute("UsageKBytes", Size.ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").NumberFormat))
                    End If
                    ' Each domain is handled once: later rows for the same domain are left as they
                    ' are, and only domains not found in the log remain for CompleteLogFile.
                    SpaceList.Remove(DomainName)
                    Packages.Remove(DomainName)
                End If
            Next ChildNode
            XmlDoc.Save(Filename)
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one z:row for each domain that ProcessLogFile did not match, stamped with LogType
    ''' "3" and the current local time, then saves the file. Outside ADVANCED these rows carry only
    ''' Additional, and no 'helm' row is inserted for them.
    ''' </summary>
    Public Sub CompleteLogFile(ByVal Filename As String)
        Try
            Dim XmlDoc As XmlDocument
            XmlDoc = New XmlDocument
            XmlDoc.Load(Filename)

            Dim DomainNode As DictionaryEntry
            Dim ChildNode As XmlElement
            Dim nsm As XmlNamespaceManager = New XmlNamespaceManager(XmlDoc.NameTable)
            nsm.AddNamespace("rs", "urn:schemas-microsoft-com:rowset")
            nsm.AddNamespace("z", "#RowsetSchema")
            Dim RootNode As XmlElement = XmlDoc.DocumentElement.SelectSingleNode("rs:data/rs:insert", nsm)
            For Each DomainNode In SpaceList
                ChildNode = XmlDoc.CreateElement("z", "row", "#RowsetSchema")
                ChildNode.SetAttribute("DomainName", CType(DomainNode.Key, String))
                ChildNode.SetAttribute("LogType", "3")
                ' The time parts are concatenated without zero padding, so a single-digit month,
                ' day, hour, minute or second appears as one digit.
                ChildNode.SetAttribute("UsageDateTime", Now.Year & "-" & Now.Month & "-" & Now.Day & " " & Now.Hour & ":" & Now.Minute & ":" & Now.Second)
                ChildNode.SetAttribute("UsageKBytes", CType(DomainNode.Value, Decimal).ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").NumberFormat))
                RootNode.AppendChild(ChildNode)
            Next DomainNode
            XmlDoc.Save(Filename)
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns bytes divided by 1024, which can be fractional: a 1536-byte folder gives 1.5.
    ''' Folder.Size from Scripting.FileSystemObject covers the whole subtree.
    ''' </summary>
    Private Function FolderSize(ByVal Folder As DirectoryInfo) As Decimal
        'returns in K
        Dim FS As Object
        FS = CreateObject("Scripting.FileSystemObject")
        Dim F As Object = FS.GetFolder(Folder.FullName)
        FolderSize = F.Size / 1024
    End Function

    Public ReadOnly Property HelmDir()
        Get
            HelmDir = Cfg.HelmDir
        End Get
    End Property

    ''' <summary>
    ''' Filled by PopulateSpace with one "||"-joined line per result row and drained by NextItem; it
    ''' stays Nothing until a Get*DiskUsage call reaches PopulateSpace, so HasMore before that
    ''' throws.
    ''' </summary>
    Private DiskSpaceData As Queue
    Private mTotalSpace As Decimal
    ''' <summary>
    ''' Replaced by ReadAllDiskUse and emptied entry by entry by ProcessLogFile; maps lower-cased
    ''' domain name to package ID.
    ''' </summary>
    Private Packages As New Collections.Specialized.ListDictionary
    ''' <summary>
    ''' Nothing until ReadAllDiskUse builds it; maps lower-cased domain name to the usage that the
    ''' log file methods merge.
    ''' </summary>
    Private SpaceList As Collections.Specialized.ListDictionary
    ''' <summary>
    ''' Returned by LastUpdate until a domain query finds a processed timestamp; it is never reset,
    ''' so a domain without a Hex_Domains row reports the previous value.
    ''' </summary>
    Private mLastDate As Date = #1/1/2004 1:01:01 AM#

    Public Function HasMore() As Boolean
        HasMore = (DiskSpaceData.Count > 0)

    End Function

    Public Function LastUpdate() As Date
        LastUpdate = mLastDate
    End Function
    Public Function NextItem() As String
        ' Queue.Dequeue throws InvalidOperationException on an empty queue, so callers check
        ' HasMore first.
        NextItem = DiskSpaceData.Dequeue
    End Function

    Public Function TotalSpace() As Decimal
        TotalSpace = mTotalSpace
    End Function

    ''' <summary>
    ''' Gathers the package IDs visible to the user as a comma list and queues one summed line per
    ''' item type across those packages. Admins see all packages, resellers see packages found under
    ''' each account number matching UName, and users see packages searched by UName. An access
    ''' level outside the three cases, or no packages, leaves an empty IN list whose query fails; by
    ''' then PopulateSpace has reset the queue and total, so HasMore returns False.
    ''' </summary>
    Public Sub GetAccountDiskUsage(ByVal UName As String, ByVal UserAccessLevel As Integer)
        Try
            Dim PackageList As String = ""

            Dim Resellers As Object
            Dim Pkg As Object
            Dim RS As Object
            Select Case UserAccessLevel
                Case UserLevel.ACL_ADMIN
                    Pkg = CreateObject("HELM.CPackage")
                    RS = Pkg.SearchEx
                    While Not RS.EOF
                        PackageList = PackageList & RS("PackageId").Value & ","
                        RS.MoveNext()
                    End While
                    RS.Close()
                Case UserLevel.ACL_RESELLER
                    Resellers = CreateObject("HELM.CUser")
                    RS = Resellers.SearchEx(, , , , UName)
                    Dim Resellerid As String
                    While Not RS.EOF
                        Resellerid = RS("AccountNumber").Value
                        Pkg = CreateObject("HELM.CPackage")
                        Dim PkgRs As Object = Pkg.SearchEx(, Resellerid)
                        While Not PkgRs.EOF
                            PackageList = PackageList & PkgRs("PackageId").Value & ","
                            PkgRs.MoveNext()
                        End While
                        PkgRs.Close()
                        RS.MoveNext()
                    End While
                    RS.Close()
                Case UserLevel.ACL_USER
                    Pkg = CreateObject("HELM.CPackage")
                    RS = Pkg.SearchEx(, UName)
                    While Not RS.EOF
                        PackageList = PackageList & RS("PackageId").Value & ","
                        RS.MoveNext()
                    End While
                    RS.Close()
            End Select
            ' Drops the trailing comma: a single package gives "5," (length 2), trimmed to "5".
            If Len(PackageList) > 1 Then
                PackageList = Left(PackageList, Len(PackageList) - 1)
            End If

            Dim Command = Connection.CreateCommand

            Command.CommandText = "SELECT '' AS theItemTitle, '' AS theItemID, D_ItemType, SUM(D_Size) AS theSize, SUM(D_Count) AS theCount FROM Hex_DiskSpace WHERE D_PackageId IN (" & PackageList & ") GROUP BY D_ItemType ORDER BY theSize DESC"
            PopulateSpace(Command)
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Public Sub GetDomainDiskUsage(ByVal DomainName As String)
        Try
            Dim Command = Connection.CreateCommand
            Command.CommandText = "SELECT '' AS theItemTitle, '' AS theItemID, D_ItemType, SUM(D_Size) AS theSize, SUM(D_Count) AS theCount FROM Hex_DiskSpace WHERE D_DomainName=@DomainName GROUP BY D_ItemType ORDER BY theSize DESC"
            ' If turns a Nothing name into an empty string, since AddWithValue with Nothing would
            ' leave the parameter without a value.
            Command.Parameters.AddWithValue("@DomainName", If(DomainName, ""))
            PopulateSpace(Command)

            Dim CommandSingleResult = Connection.CreateCommand

            CommandSingleResult.CommandText = "SELECT D_DiskSpaceProcessed FROM Hex_Domains WHERE D_DomainName=@DomainName"
            CommandSingleResult.Parameters.AddWithValue("@DomainName", If(DomainName, ""))
            Dim Processed As Object = CommandSingleResult.ExecuteScalar()

            ' ExecuteScalar returns Nothing when no row matches, which keeps the previous
            ' mLastDate; a NULL column arrives as DBNull, which fails the cast and is logged.
            If Not Processed Is Nothing Then
                mLastDate = CType(Processed, Date)
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Like GetDomainDiskUsage, but lists the individual rows of one item type with their titles
    ''' and IDs instead of grouping by type.
    ''' </summary>
    Public Sub GetDomainSpecificDiskUsage(ByVal DomainName As String, ByVal UsageType As String)
        Try
            Dim Command = Connection.CreateCommand
            Command.CommandText = "SELECT D_ItemTitle as theItemTitle, D_ItemID as theItemID, D_ItemID, D_ItemType, D_Size AS theSize, D_Count AS theCount FROM Hex_DiskSpace WHERE D_DomainName=@DomainName AND D_ItemType=@UsageType ORDER BY theSize DESC"
            Command.Parameters.AddWithValue("@DomainName", If(DomainName, ""))
            Command.Parameters.AddWithValue("@UsageType", If(UsageType, ""))
            PopulateSpace(Command)

            Dim CommandSingleResult = Connection.CreateCommand
            CommandSingleResult.CommandText = "SELECT D_DiskSpaceProcessed FROM Hex_Domains WHERE D_DomainName=@DomainName"
            CommandSingleResult.Parameters.AddWithValue("@DomainName", If(DomainName, ""))
            Dim Processed As Object = CommandSingleResult.ExecuteScalar()
            If Not Processed Is Nothing Then
                mLastDate = CType(Processed, Date)
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Public Sub GetAccountSpecificDiskUsage(ByVal UName As String, ByVal UserAccessLevel As Integer, ByVal UsageType As String)
        Try
            Dim RS As Object
            Dim Pkg As Object

            ' An access level outside these cases leaves RS Nothing, and the loop below fails and
            ' is logged; here the reseller search passes UName as the third argument.
            Select Case UserAccessLevel
                Case UserLevel.ACL_ADMIN
                    Pkg = CreateObject("HELM.CPackage")
                    RS = Pkg.SearchEx
                Case UserLevel.ACL_RESELLER
                    Pkg = CreateObject("HELM.CPackage")
                    RS = Pkg.SearchEx(, , UName)
                Case UserLevel.ACL_USER
                    Pkg = CreateObject("HELM.CPackage")
                    RS = Pkg.SearchEx(, UName)
            End Select

            Dim PackageList As String = ""
            While Not RS.EOF
                PackageList = PackageList & RS("PackageId").Value & ","
                RS.MoveNext()
            End While
            RS.Close()

            If Len(PackageList) > 1 Then
                PackageList = Left(PackageList, Len(PackageList) - 1)
            End If

            Dim Command = Connection.CreateCommand

            ' The join to HostDomain supplies the DomainId column, which PopulateSpace reads
            ' because DomainData is True.
            Command.CommandText = "SELECT DomainId, D_DomainName,D_ItemTitle as theItemTitle, D_ItemID as theItemID, D_ItemID, D_ItemType, D_Size AS theSize, D_Count AS theCount FROM Hex_DiskSpace  INNER JOIN HostDomain ON HostDomain.DomainName = Hex_DiskSpace.D_DomainName WHERE D_PackageId IN (" & PackageList & ") AND D_ItemType=@UsageType ORDER BY theSize DESC"
            Command.Parameters.AddWithValue("@UsageType", If(UsageType, ""))
            PopulateSpace(Command, True)
        Catch ex As Exception
            WriteError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the queue and resets the total before running Cmd, so any earlier results are gone
    ''' even if the query fails. Each row becomes "label||type||size||count||title||id", with
    ''' "||domain||domainid" added when DomainData is set; a wwwroot row of 500 with count 3 and
    ''' blank title and ID queues "Web Files (/wwwroot)||wwwroot||500||3||||". The total sums
    ''' theSize over all rows.
    ''' </summary>
    Private Sub PopulateSpace(ByVal Cmd As SqlClient.SqlCommand, Optional ByVal DomainData As Boolean = False)
        DiskSpaceData = New Queue
        mTotalSpace = 0

        Dim SpaceReader As SqlClient.SqlDataReader = Cmd.ExecuteReader

        While SpaceReader.Read
            ' D_ItemType is trimmed before the label lookup, but the untrimmed value goes into the
            ' second field.
            Dim Newline As String = UsageTypeName(CType(SpaceReader("D_ItemType"), String).Trim) & "||" & SpaceReader("D_ItemType") & "||" & CType(SpaceReader("theSize"), Double) & "||" & CType(SpaceReader("theCount"), Long) & "||" & SpaceReader("theItemTitle") & "||" & SpaceReader("theItemID")
            If DomainData Then
                Newline = Newline & "||" & CType(SpaceReader("D_DomainName"), String) & "||" & CType(SpaceReader("DomainID"), String)
            End If
            DiskSpaceData.Enqueue(Newline)
            mTotalSpace = mTotalSpace + CDbl(SpaceReader("theSize"))
        End While
        SpaceReader.Close()
    End Sub

    ''' <summary>
    ''' Maps the item type codes written to Hex_DiskSpace to display labels; any other code is
    ''' returned unchanged.
    ''' </summary>
    Public Function UsageTypeName(ByVal theType As String) As Object
        Select Case theType
            Case "wwwroot"
                UsageTypeName = "Web Files (/wwwroot)"
            Case "access"
                UsageTypeName = "Access DBs (/db)"
            Case "logs"
                UsageTypeName = "IIS Log Files (/logs)"
            Case "other"
                UsageTypeName = "Other Files"
            Case "mail"
                UsageTypeName = "E-Mail"
            Case "sql2000"
                UsageTypeName = "MS SQL Database"
            Case "sql2000_log"
                UsageTypeName = "MS SQL Log Files"
            Case "mysql"
                UsageTypeName = "MySQL Database"
            Case "fb"
                UsageTypeName = "Firebird Database"
            Case "helm"
                UsageTypeName = "Web Space"
            Case Else
                UsageTypeName = theType
        End Select
    End Function

    ''' <summary>
    ''' Wraps one service record for the cursor and accessors. Service is fetched once from its set
    ''' at construction; SetEnabled carries that same object into the new set, so configuration set
    ''' through it survives enable changes.
    ''' </summary>
    Private Class ServiceObj

        Public ServiceSet As DiskSpaceServiceSet
        Public ID As Integer
        Public Title As String
        Public Available As Boolean

        ''' <summary>
        ''' Licence availability overrides the set's state; an unavailable service is never enabled.
        ''' </summary>
        Public ReadOnly Property Enabled()
            Get
                If Available Then
                    Enabled = ServiceSet.Enabled
                Else
                    Enabled = False
                End If
            End Get
        End Property

        Public Service As iDiskSpace
        Public ReadOnly Property MailService() As iDiskSpaceMail
            Get
                MailService = Service
            End Get
        End Property
        Public ReadOnly Property DatabaseService() As iDiskSpaceDatabase
            Get
                DatabaseService = Service
            End Get
        End Property

        Public ServiceType As String
        Public ServiceTypeName As String

        Public Sub New(ByVal ServiceSet As DiskSpaceServiceSet, ByVal ID As Integer, ByVal Title As String, ByVal InterfaceId As String, ByVal Lic As aLicence)
            Me.ID = ID
            Me.Title = Title
            Me.ServiceSet = ServiceSet
            ' The monitor object comes from the set under this ID, so ReadServices must add it to
            ' the set before constructing this wrapper.
            Service = ServiceSet.ServiceClass(ID)
            ServiceTypeName = Service.Title
            ' Each case both labels the service as mail, db or dbfile and checks its licence
            ' module; every ID passed by ValidService has a case here.
            Select Case InterfaceId
                Case "7"
                    ServiceType = "mail"
                    Available = Lic.ModuleAvailable("space_me")
                Case "10"
                    ServiceType = "mail"
                    Available = Lic.ModuleAvailable("space_merak")
                Case "18", "70"
                    ServiceType = "db"
                    Available = Lic.ModuleAvailable("space_mysql")
                Case "22", "55"
                    ServiceType = "db"
                    Available = Lic.ModuleAvailable("space_sql2000")
                Case "8", "9", "23"
                    ServiceType = "mail"
                    Available = Lic.ModuleAvailable("space_imail")
                Case "28"
                    ServiceType = "mail"
                    Available = Lic.ModuleAvailable("space_sm")
                Case "60"
                    ServiceType = "mail"
                    Available = Lic.ModuleAvailable("space_hmail")
                Case "50"
                    ' Interface "50" needs a second record lookup for the service type; a type
                    ' other than 2 or 6 leaves ServiceType Nothing and Available False.
                    Dim HelmService As Object = CreateObject("HELM.CService")
                    Dim Res As Object = HelmService.SearchEx(ID)
                    Select Case Integer.Parse(Res("ServiceTypeId").Value)
                        Case 2
                            ServiceType = "mail"
                            Available = Lic.ModuleAvailable("space_md")
                        Case 6
                            ServiceType = "dbfile"
                            Available = Lic.ModuleAvailable("space_fb")
                    End Select
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Both figures are in KB: Additional comes from service sets only, and Total adds web folders
    ''' and root files to it.
    ''' </summary>
    Public Class cDiskSpaceData
        Public Additional As Decimal
        Public Total As Decimal
        Sub New()
            Additional = 0
            Total = 0
        End Sub

    End Class
    Public Sub SaveConfig()
        Try
            Dim XmlDoc As New System.Xml.XmlDocument
            XmlDoc.LoadXml("<diskspace />")
            Dim EnabledSets As XmlElement = XmlDoc.CreateElement("enabled")
            Dim DisabledSets As XmlElement
            Dim SetElement As XmlElement
            Dim SetObj As DiskSpaceServiceSet
            For Each SetObj In EnabledServiceSets.Values
                SetElement = SetObj.GetXML(XmlDoc)
                If Not SetElement Is Nothing Then EnabledSets.AppendChild(SetElement)
            Next SetObj

            DisabledSets = XmlDoc.CreateElement("disabled")
            For Each SetObj In DisabledServiceSets.Values
                SetElement = SetObj.GetXML(XmlDoc)
                If Not SetElement Is Nothing Then DisabledSets.AppendChild(SetElement)
            Next SetObj
            Dim Settings As XmlElement = XmlDoc.CreateElement("settings")
            ' The integer breakdown value is stored as text, and both readers turn it back with
            ' Integer.Parse.
            Settings.SetAttribute("breakdown", BreakdownType)
            XmlDoc.DocumentElement.AppendChild(Settings)

            XmlDoc.DocumentElement.AppendChild(EnabledSets)
            XmlDoc.DocumentElement.AppendChild(DisabledSets)
            XmlDoc.Save(Cfg.HexDir & "diskspace.xml")
        Catch ex As Exception
            WriteError(ex)
            Throw ex
        End Try
    End Sub
End Class
