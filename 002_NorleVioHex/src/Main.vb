' Exposes HexObj to COM clients as a facade with two jobs. It answers licence and proxy queries by
' delegating to Cfg, and it reads and writes per-account settings and icon switches in the SQL
' tables Hex_Settings and Hex_Icons. SetInfo should be called first, because every database lookup
' picks its account from Username, UserAccessLevel and AboveUser. Values are layered so that rows
' for the 'default' account load first and account-specific rows then overwrite them by key. The
' merged results are cached in four ListDictionary fields, and setting a field to Nothing forces a
' reload on its next use.
Imports System.Data.SqlClient

''' <summary>
''' The ComClass attribute exposes the public members to COM clients under this class identifier.
''' </summary>
<ComClass("0A9256EC-669E-46de-926A-6B101D221CFB")> _
Public Class Main
    Inherits HexObj

#Region "SETUP"

    'Variables
    Dim Username As String
    ''' <summary>
    ''' Holds the value cast from the integer given to SetInfo, and decides which account
    ''' ReadSettings and HexIconOK query.
    ''' </summary>
    Dim UserAccessLevel As UserLevel
    ''' <summary>
    ''' Holds the account one level up, set by SetInfo: "SYSTEM" for admins, "ADMIN" for resellers,
    ''' or the caller-supplied value for users.
    ''' </summary>
    Dim AboveUser As String
    ''' <summary>
    ''' Holds the merged icon values for the top-level path of HexIconOK; Nothing means reload from
    ''' Hex_Icons on the next lookup.
    ''' </summary>
    Dim Icons As Specialized.ListDictionary
    ''' <summary>
    ''' Holds the merged default and Username icon values for sub-icon lookups in HexIconOK, which
    ''' SetHexIcon updates in place.
    ''' </summary>
    Dim SubIcons As Specialized.ListDictionary
    ''' <summary>
    ''' Holds the settings cache for non-sub lookups; HexHetting fills it through
    ''' ReadSettings(False, ...).
    ''' </summary>
    Dim Settings As Specialized.ListDictionary
    ''' <summary>
    ''' Holds the sub-setting cache that HexSetting and SetHexSetting share; SetHexSetting writes
    ''' changes into it after the database write.
    ''' </summary>
    Dim SubSettings As Specialized.ListDictionary
#End Region

#Region "Init()"

    Public Function Version() As String
        Return "v1.1.2 22nd January 2006"
    End Function

    ''' <summary>
    ''' Returns an empty string rather than failing when no configuration or licence is loaded.
    ''' </summary>
    Public Overloads Function LicenceInfo() As String
        If Cfg Is Nothing Then Return ""
        If Cfg.TheLicence Is Nothing Then Return ""

        Return Cfg.TheLicence.LicenceName

    End Function

    Public Function LicenceType() As String
        Return Cfg.TheLicence.LicenceType
    End Function

    Public Function UpdateLicenceInformation(ByVal Key As String, _
                                        ByVal ProductCode As String, _
                                        ByVal Name As String, _
                                        ByVal Company As String) As Boolean

        'Open up the config file
        Dim x As New Xml.XmlDocument

        'Update the licence from server
        Dim NewNode As Xml.XmlElement = x.CreateElement("licence")
        ' The element comes from x only as a factory and is never attached to that document; it
        ' carries the four values to Cfg.GetLicenceFromServer.
        NewNode.SetAttribute("key", Key)
        NewNode.SetAttribute("productcode", ProductCode)
        NewNode.SetAttribute("name", Name)
        NewNode.SetAttribute("company", Company)

        If Cfg.GetLicenceFromServer(NewNode) Then
            ' On success the key attribute is replaced with the key now held by Cfg.TheLicence, so
            ' the stored node gets the server's key instead of the one passed in.
            NewNode.SetAttribute("key", Cfg.TheLicence.LicenceKey)
            Cfg.UpdateLicenceNode(NewNode)
            Return True
        Else
            ' A failed server call leaves the stored licence node untouched.
            Return False
        End If

    End Function

    Public Function LicenceName() As String
        Return Cfg.TheLicence.Owner
    End Function

    Public Function LicenceCompany() As String
        Return Cfg.TheLicence.Company
    End Function

    Public Overloads Function LicenceKey() As String
        If Cfg Is Nothing Then Return ""
        If Cfg.TheLicence Is Nothing Then Return ""
        Return Cfg.TheLicence.LicenceKey
    End Function

    ''' <summary>
    ''' Reports not licenced when the configuration or licence object is missing.
    ''' </summary>
    Public Overloads Function Licenced() As Boolean
        If Cfg Is Nothing Then Return False
        If Cfg.TheLicence Is Nothing Then Return False
        Return Cfg.TheLicence.Licenced
    End Function

    Public Function ProxyHost() As String
        Return Cfg.ProxyHost
    End Function

    Public Function ProxyPort() As String
        Return Cfg.ProxyPort
    End Function

    Public Sub SetProxy(ByVal Host As String, ByVal Port As Integer)
        Cfg.SetProxy(Host, Port)
    End Sub

    Public Function LicenceNeedsUpdate() As Boolean
        ' Treats a missing configuration or licence as needing an update, so callers are prompted
        ' to fetch one.
        If Cfg Is Nothing Then Return True
        If Cfg.TheLicence Is Nothing Then Return True
        Return Cfg.TheLicence.NeedsUpdate
    End Function

    Public Function UpdatedOn() As String
        If Cfg Is Nothing Then Return "Never"
        If Cfg.TheLicence Is Nothing Then Return "Never"

        ' Joins the long date and the long time with a space; FormatDateTime follows the current
        ' regional settings.
        Return FormatDateTime(Cfg.TheLicence.UpdatedOn, DateFormat.LongDate) & " " & _
               FormatDateTime(Cfg.TheLicence.UpdatedOn, DateFormat.LongTime)
    End Function


    Public Sub New()
        MyBase.New(True)
    End Sub

    ''' <summary>
    ''' Parameterless overload for COM callers; it forwards to the inherited Go with True.
    ''' </summary>
    Public Overloads Sub Go()
        Go(True)
    End Sub

#End Region

#Region "Set Info"

    ''' <summary>
    ''' For admins the stored Username is forced to "ADMIN" whatever was passed, so admin
    ''' sub-settings and sub-icons use the ADMIN account. A level matching none of the three cases
    ''' leaves AboveUser as it was.
    ''' </summary>
    Public Sub SetInfo(ByVal iUsername As String, ByVal iUserAccessLevel As Integer, ByVal iAboveUser As String)
        'Set the Username
        Username = iUsername
        UserAccessLevel = CType(iUserAccessLevel, UserLevel)
        Select Case iUserAccessLevel
            Case UserLevel.ACL_ADMIN
                AboveUser = "SYSTEM"
                Username = "ADMIN"
            Case UserLevel.ACL_RESELLER
                AboveUser = "ADMIN"
            Case UserLevel.ACL_USER
                AboveUser = iAboveUser
        End Select
    End Sub

#End Region

#Region "Hex Setting"

    ''' <summary>
    ''' Setting names are lowercased here and in ReadSettings, so lookups ignore case. With
    ''' AdminSetting the list is re-read for the ADMIN account, used once, and then the cache is
    ''' cleared so the next normal call reloads the caller's own values. On any error WriteError is
    ''' called and the function falls through, returning Nothing; a name that is not in the list
    ''' also yields Nothing.
    ''' </summary>
    Public Function HexSetting(ByVal SettingName As String, ByVal SubSetting As Boolean, Optional ByVal AdminSetting As Boolean = False) As String
        Try
            SettingName = SettingName.ToLower

            'If the settings are not loaded, load them
            Dim theList As Specialized.ListDictionary
            If SubSetting Then
                If SubSettings Is Nothing Or AdminSetting Then SubSettings = ReadSettings(SubSetting, AdminSetting)
                theList = SubSettings
                If AdminSetting Then SubSettings = Nothing
            Else
                If Settings Is Nothing Or AdminSetting Then Settings = ReadSettings(SubSetting, AdminSetting)
                theList = Settings
                If AdminSetting Then Settings = Nothing
            End If

            Return CType(theList(SettingName), String)

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the merged settings in two passes: every 'default' row first, then the rows of the
    ''' chosen account, overwriting keys they share. For example, default theme=blue and account
    ''' theme=red yields theme=red.
    ''' </summary>
    Private Function ReadSettings(ByVal SubSetting As Boolean, _
        ByVal AdminSetting As Boolean) As Specialized.ListDictionary

        'Read from the database, determine which account to use
        Dim NewSettings As New Specialized.ListDictionary
        Dim X_AccNum As String
        ' Account choice: admin sub-settings use Username (always "ADMIN" after SetInfo), and
        ' admin settings use SYSTEM. Reseller sub-settings use Username, and reseller settings use
        ' ADMIN. User settings use AboveUser, and users asking for sub-settings get an exception
        ' before any query runs.
        Select Case UserAccessLevel
            Case UserLevel.ACL_ADMIN
                If SubSetting Then
                    X_AccNum = Username
                Else
                    X_AccNum = "SYSTEM"
                End If
            Case UserLevel.ACL_RESELLER
                If SubSetting Then
                    X_AccNum = Username
                Else
                    X_AccNum = "ADMIN"
                End If
            Case UserLevel.ACL_USER
                If SubSetting Then
                    Throw New Exception("Users do not have sub settings")
                Else
                    X_AccNum = AboveUser
                End If
        End Select

        ' AdminSetting overrides the choice above, but it comes after the user case has already
        ' thrown.
        If AdminSetting Then X_AccNum = "ADMIN"

        Dim theCmd As SqlClient.SqlCommand = Connection.CreateCommand
        theCmd.CommandText = "SELECT * FROM Hex_Settings WHERE S_AccNum='default'"
        Dim theData As SqlClient.SqlDataReader = theCmd.ExecuteReader
        Do While theData.Read
            NewSettings(CStr(theData("S_ID")).ToLower) = CStr(theData("S_Value"))
        Loop
        theData.Close()

        Dim theCmd2 As SqlClient.SqlCommand = Connection.CreateCommand
        theCmd2.CommandText = "SELECT * FROM Hex_Settings WHERE S_AccNum=@AccNum"
        ' An unmatched access level leaves X_AccNum as Nothing, so an empty account is queried and
        ' only the defaults survive.
        theCmd2.Parameters.AddWithValue("@AccNum", If(X_AccNum, String.Empty))
        Dim theData2 As SqlClient.SqlDataReader = theCmd2.ExecuteReader
        Do While theData2.Read
            NewSettings(CStr(theData2("S_ID")).ToLower) = CStr(theData2("S_Value"))
        Loop
        theData2.Close()

        Return NewSettings
    End Function


#End Region

#Region "SetHexIcon"
#Region "Delete"

    'Sets an icon in the hex setup table
    Public Function SetHexIcon(ByVal IconName As String, ByVal IconValue As Boolean, Optional ByVal DefaultOnly As Boolean = False)
        ' The record is replaced by delete-then-insert; the same command and its two parameters
        ' are reused for both statements.
        Try

            'Determine which account to use
            Dim theAccount As String
            If DefaultOnly Then
                ' Writing with DefaultOnly targets the shared default rows that every lookup
                ' layers under account values.
                theAccount = "DEFAULT"
            Else
                theAccount = Username
            End If

            '------------------
            'Delete any records for this username and this icon
            Dim theCmd As SqlClient.SqlCommand = Connection.CreateCommand
            theCmd.CommandText = "DELETE FROM Hex_Icons WHERE I_AccNum = @AccNum AND I_ID=@ID"
            theCmd.Parameters.AddWithValue("@AccNum", If(theAccount, String.Empty))
            theCmd.Parameters.AddWithValue("@ID", IconName)
            theCmd.ExecuteNonQuery()
            ' This call runs after the delete, so if SubIcons is Nothing it is loaded from the
            ' database without the old row; the entry is then removed from the cache.
            If HexIconOK(IconName, True, False, False) Then
                SubIcons.Remove(IconName)
            End If
            '------------------

            'Insert a record into the database
            theCmd.CommandText = "INSERT INTO Hex_Icons (I_AccNum, I_ID, I_Value) VALUES (@AccNum, @ID, " & OneOrZero(IconValue) & ")"
            theCmd.ExecuteNonQuery()

            'Update the cache
            If Not DefaultOnly Then
                ' A per-user change only patches the sub-icon cache; Icons is left as is.
                SubIcons(IconName) = IconValue
            Else
                'an Admin has updated the defaults, so, clear the cache
                SubIcons = Nothing
                Icons = Nothing
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function
#End Region

#Region "SetHexSetting()"
    ''' <summary>
    ''' Works as an upsert for the current Username: an UPDATE first, and an INSERT only when no row
    ''' matched. For ACL_USER the ReadSettings(True, False) call throws, so WriteError gets the
    ''' exception and nothing is written.
    ''' </summary>
    Public Function SetHexSetting(ByVal SettingName As String, ByVal SettingValue As String)
        Try
            SettingName = SettingName.ToLower
            'If we havent loaded the settings, then load them now
            If SubSettings Is Nothing Then SubSettings = ReadSettings(True, False)

            '------------------
            Dim theCmd As SqlClient.SqlCommand = Connection.CreateCommand
            theCmd.CommandText = "UPDATE Hex_Settings SET S_Value=@Value WHERE S_AccNum=@AccNum AND S_ID=@ID"
            theCmd.Parameters.AddWithValue("@Value", SettingValue)
            theCmd.Parameters.AddWithValue("@AccNum", If(Username, String.Empty))
            theCmd.Parameters.AddWithValue("@ID", SettingName)
            ' The INSERT reuses the three parameters already bound to the UPDATE command.
            If theCmd.ExecuteNonQuery = 0 Then
                theCmd.CommandText = "INSERT INTO Hex_Settings (S_AccNum, S_ID, S_Value) VALUES (@AccNum, @ID, @Value)"
                theCmd.ExecuteNonQuery()
            End If

            'Update the Cache
            SubSettings(SettingName) = SettingValue

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function
#End Region
#End Region

#Region "Hex Icon OK"
    ''' <summary>
    ''' Resolves whether an icon is switched on. The icon name is mapped to a licence module name,
    ''' and an unavailable module always gives False. A value missing from the lists gives False,
    ''' because CBool(Nothing) is False, and any exception also ends in False after WriteError.
    ''' NoDefault is honoured only for admins; for anyone else it is reset to False on the first
    ''' line.
    ''' </summary>
    Public Function HexIconOK(ByVal IconName As String, _
                            ByVal SubIcon As Boolean, _
                            Optional ByVal DefaultOnly As Boolean = False, _
                            Optional ByVal NoDefault As Boolean = False) As Boolean

        'Override Defaults
        If NoDefault And UserAccessLevel <> UserLevel.ACL_ADMIN Then NoDefault = False

        'We dont cache this part of the system as administrators can 
        'have actions AFTER actions have gone through....

        'Return a True if the User is an Administrator We treat ADMIN as special - special being a special ower who cant
        'who can lock himself out of a users icon settings.
        If UserAccessLevel = UserLevel.ACL_ADMIN And IconName = "main" And Not SubIcon Then Return True

        Try

            'Ok so, this currently DOES use the cache.

            Dim hexName As String

            ' Several icon names share one module: main, domain, reports and domainhome all check
            ' "main", and news_subs and news_mine check "news". Any other name checks "unknown".
            Select Case IconName
                Case "parent"
                    hexName = "parent"
                Case "space"
                    hexName = "space"
                Case "php"
                    hexName = "php"
                Case "main", "domain", "reports", "domainhome"
                    'Domain - Home page.
                    hexName = "main"
                Case "support"
                    'Support
                    hexName = "support"
                Case "tempurl"
                    'Temporary urls
                    hexName = "tempurl"
                Case "news_subs", "news_mine"
                    'News Options
                    hexName = "news"
                Case "defaultdocs"
                    hexName = "defaultdocs"
                Case "tasks"
                    hexName = "tasks"
                Case "forward"
                    hexName = "forward"
                Case Else
                    hexName = "unknown"
            End Select


            ' The top-level path is taken for non-sub icons, or whenever DefaultOnly is set, even
            ' for a sub-icon.
            If Not SubIcon Or DefaultOnly Then

                'Use the Parent User (ie, set available modules to this)
                If ModuleAvailable(hexName) Then
                    ' Admins asking a plain top-level question get True once the module is
                    ' licensed, without reading Hex_Icons.
                    If UserAccessLevel = UserLevel.ACL_ADMIN And Not DefaultOnly And Not SubIcon And Not NoDefault Then
                        Return True
                    Else
                        ' Icons is rebuilt when it is empty, or for a DefaultOnly or NoDefault
                        ' question; both of those return early and reset Icons to Nothing, so
                        ' one-off answers never stay in the cache.
                        If Icons Is Nothing Or DefaultOnly Or NoDefault Then
                            Icons = New Specialized.ListDictionary
                            '---
                            Dim theCmd As SQLClient.SQLCommand = Connection.CreateCommand
                            If Not NoDefault Then
                                If Not DefaultOnly Then
                                    ' Default rows are kept only for IDs that the ADMIN account
                                    ' has switched on (I_Value=1), so an icon that ADMIN disables
                                    ' drops out and reads as False.
                                    theCmd.CommandText = "SELECT HI1.I_ID AS theID, Hi1.I_Value as theValue " & _
                                        "FROM Hex_Icons AS HI1 " & _
                                        "WHERE HI1.I_AccNum='default' AND EXISTS (SELECT * FROM Hex_Icons AS HI2 " & _
                                        "WHERE HI2.I_AccNum='ADMIN' AND HI2.I_ID=HI1.I_ID AND HI2.I_Value=1)"
                                Else
                                    theCmd.CommandText = "SELECT HI1.I_ID AS theID, Hi1.I_Value as theValue " & _
                                        "FROM Hex_Icons AS HI1 " & _
                                        "WHERE HI1.I_AccNum='default'"
                                End If

                                Dim theData As SQLClient.SQLDataReader = theCmd.ExecuteReader
                                Do While theData.Read
                                    Icons(CStr(theData("theID"))) = CBool(theData("theValue"))
                                Loop
                                theData.Close()
                            End If

                            ' A DefaultOnly answer comes from the unfiltered default rows alone,
                            ' with no account rows layered on top.
                            If DefaultOnly Then
                                Dim ans As Object = Icons(IconName)
                                Icons = Nothing
                                Return CBool(ans)
                            End If

                            ' The parent account's rows overwrite the defaults, again limited to
                            ' IDs that ADMIN has enabled. Because NoDefault skips the default
                            ' pass, its answer comes from AboveUser's rows alone.
                            theCmd.CommandText = "SELECT HI1.I_ID AS theID, Hi1.I_Value as theValue " & _
                                "FROM Hex_Icons AS HI1 " & _
                                "WHERE HI1.I_AccNum=@AccNum AND EXISTS (SELECT * FROM Hex_Icons AS HI2 " & _
                                "WHERE HI2.I_AccNum='ADMIN' AND HI2.I_ID=HI1.I_ID AND HI2.I_Value=1)"
                            theCmd.Parameters.AddWithValue("@AccNum", If(AboveUser, String.Empty))
                            'And HI1.I_Value=1 - we only allow things to be turned off, so, we cant have it in
                            Dim theData2 As SQLClient.SQLDataReader = theCmd.ExecuteReader
                            Do While theData2.Read
                                Icons(CStr(theData2("theID"))) = CBool(theData2("theValue"))
                            Loop
                            theData2.Close()

                            If NoDefault Then
                                Dim ans2 As Object = Icons(IconName)
                                Icons = Nothing
                                Return CBool(ans2)
                            End If
                            '----
                        End If
                        Return CBool(Icons(IconName))
                    End If
                Else
                    Return False
                End If
            Else
                'Use the ORIGINAL username (its a SubIcon and Not a Default Setting (DefaultOnly)

                'ONLY ADMINS, RESELLERS AND USERS CAN USE icons (ALL OF THEM)
                If ModuleAvailable(hexName) Then
                    ' For an admin with NoDefault, only Username's own rows are read, and they are
                    ' not cached.
                    If NoDefault Then
                        Dim SubIcons_NoDefault As New Specialized.ListDictionary
                        Dim theCmd As SQLClient.SQLCommand = Connection.CreateCommand
                        theCmd.CommandText = "SELECT * FROM Hex_Icons WHERE I_AccNum=@AccNum"
                        theCmd.Parameters.AddWithValue("@AccNum", If(Username, String.Empty))
                        Dim theData As SQLClient.SQLDataReader = theCmd.ExecuteReader
                        Do While theData.Read
                            SubIcons_NoDefault(CStr(theData("I_ID"))) = theData("I_Value")
                        Loop
                        theData.Close()
                        Return CBool(SubIcons_NoDefault(IconName))
                    End If

                    ' The sub-icon cache merges the 'default' rows with Username's rows, which
                    ' overwrite shared IDs; it has no ADMIN filter. The second query reuses the
                    ' command and adds the parameter.
                    If SubIcons Is Nothing Then
                        SubIcons = New Specialized.ListDictionary
                        Dim theCmd As SQLClient.SQLCommand = Connection.CreateCommand
                        theCmd.CommandText = "SELECT * FROM Hex_Icons WHERE I_AccNum='default'"
                        Dim theData As SQLClient.SQLDataReader = theCmd.ExecuteReader
                        Do While theData.Read
                            SubIcons(CStr(theData("I_ID"))) = theData("I_Value")
                        Loop
                        theData.Close()
                        '------
                        theCmd.CommandText = "SELECT * FROM Hex_Icons WHERE I_AccNum=@AccNum"
                        theCmd.Parameters.AddWithValue("@AccNum", If(Username, String.Empty))
                        theData = theCmd.ExecuteReader
                        Do While theData.Read
                            SubIcons(CStr(theData("I_ID"))) = theData("I_Value")
                        Loop
                        theData.Close()
                    End If
                    Return CBool(SubIcons(IconName))
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
        'If there is a problem, turn it off.
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Refreshes the licence from the server with no new details, then has Cfg reload it; returns
    ''' False when the server call fails.
    ''' </summary>
    Public Overloads Function UpdateLicence() As Boolean

        'Update the licence from server
        If Cfg.GetLicenceFromServer(Nothing) Then
            Cfg.Licence(Nothing)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns False when no configuration or licence is loaded, so the base check only runs once a
    ''' licence object exists.
    ''' </summary>
    Public Overloads Function ModuleAvailable(ByVal ModName As String) As Boolean
        If Cfg Is Nothing Then Return False
        If Cfg.TheLicence Is Nothing Then Return False
        Return MyBase.ModuleAvailable(ModName)
    End Function

    Public Overloads Sub ProcessDomains()
        MyBase.ProcessDomains()
    End Sub

    Public Overloads Sub Close()
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Empty override: nothing runs on deactivation, and the base implementation is not called.
    ''' </summary>
    Protected Overrides Sub Deactivate()

    End Sub

    ''' <summary>
    ''' Empty override: disposal does nothing here, and the base Dispose is not called.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    End Sub

    Public Function Ver329() As Boolean
        Return Cfg.Ver329
    End Function
End Class
