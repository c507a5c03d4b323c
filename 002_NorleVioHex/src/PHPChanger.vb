Imports System.Data.SqlClient
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Reflection
Imports System.DirectoryServices


<Microsoft.VisualBasic.ComClass("5AF83588-D36F-4fca-B5B7-E653D2523124")> Public Class PHPChanger
    Inherits Hex.HexObj

    ''' <summary>
    ''' One Hex_PHP row as held in MappingList; ScriptMap keeps the raw P_Map value, so DEFAULT rows
    ''' carry the text "DEFAULT" here, not the path they resolve to.
    ''' </summary>
    Private Class Mapping
        Public Id As Integer
        Public Title As String
        Public ScriptMap As String
        Public Sub New(ByVal Id As Integer, ByVal title As String, ByVal ScriptMap As String)
            Me.Id = Id
            Me.Title = title
            Me.ScriptMap = ScriptMap
        End Sub
    End Class
    ''' <summary>
    ''' Mappings keys "SERVER__path" to P_ID, MappingPaths maps P_ID to path, MappingServers maps
    ''' P_ID to upper-case server; all are rebuilt by ListMappingInternal.
    ''' </summary>
    Private Mappings As ListDictionary
    Private MappingServers As ListDictionary
    Private MappingPaths As ListDictionary
    ''' <summary>
    ''' Rows in reader order, read by the cursor methods.
    ''' </summary>
    Private MappingList As ArrayList
    ''' <summary>
    ''' -1 means before the first row, so MoreMappings must be called before any accessor.
    ''' </summary>
    Private MappingPos As Integer = -1

    Sub New()
        MyBase.New(False)
        If Not ModuleAvailable("php") Then
            Throw New Exception("Module Unavailable")
        End If
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand
            ' Picks each Server row that has no DEFAULT row for its ServerNetBiosName, so running
            ' this again adds nothing for servers that are already seeded.
            cmd.CommandText = "SELECT * FROM Server WHERE NOT EXISTS (SELECT * FROM Hex_PHP WHERE P_Map='DEFAULT' AND P_Server=ServerNetBiosName)"
            Dim r As SqlDataReader = cmd.ExecuteReader
            While r.Read
                ' Each insert runs on its own connection from Cfg.NewConnection while the reader
                ' on Connection is still open, and that connection is closed after its single
                ' insert.
                Dim bCn As SqlConnection = Cfg.NewConnection
                Dim bCmd As SqlCommand = bCn.CreateCommand
                bCmd.CommandText = "INSERT INTO Hex_PHP (P_Server, P_Map, P_Title) VALUES (@Server,'DEFAULT','Default PHP Version')"
                bCmd.Parameters.Add(New SqlParameter("@Server", r("ServerNetBiosName")))
                bCmd.ExecuteNonQuery()
                bCn.Close()
            End While
            r.Close()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Public Overloads Sub Close()
        MyBase.Close()
    End Sub
    ''' <summary>
    ''' Throws if the cursor is not on a row, for example before MoreMappings is called or after it
    ''' has returned False.
    ''' </summary>
    Public Function MappingNumber() As Integer
        Return DirectCast(MappingList(MappingPos), Mapping).Id
    End Function
    Public Sub StartMappings()
        MappingPos = -1
    End Sub
    ''' <summary>
    ''' Increments before testing, so a While MoreMappings loop visits each row once, and an empty
    ''' list returns False on the first call.
    ''' </summary>
    Public Function MoreMappings() As Boolean
        MappingPos += 1
        Return MappingPos < MappingList.Count
    End Function
    Public Function MappingTitle() As String
        Return DirectCast(MappingList(MappingPos), Mapping).Title
    End Function
    Public Function MappingScriptMap() As String
        Return DirectCast(MappingList(MappingPos), Mapping).ScriptMap
    End Function

    Public Function MappingServerName() As String
        Return MappingServers(MappingNumber)
    End Function

    ''' <summary>
    ''' Has no error handling, so database errors reach the caller.
    ''' </summary>
    Public Sub DeleteMapping(ByVal ID As String)
        Dim cmd As SqlCommand = Connection.CreateCommand
        cmd.CommandText = "DELETE FROM Hex_PHP WHERE P_ID=@ID"
        cmd.Parameters.Add(New SqlParameter("@ID", ID))
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Any exception becomes False and is not logged; nothing checks for a duplicate title or path.
    ''' </summary>
    Public Function AddMapping(ByVal Title As String, ByVal ScriptMap As String, ByVal Server As String) As Boolean
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand
            cmd.CommandText = "INSERT INTO Hex_PHP (P_Title, P_Map, P_Server) VALUES (@Title,@ScriptMap,@Server)"
            cmd.Parameters.Add(New SqlParameter("@Title", Title))
            cmd.Parameters.Add(New SqlParameter("@ScriptMap", ScriptMap))
            cmd.Parameters.Add(New SqlParameter("@Server", Server))
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function ListMappingIDsA()
        Try
            ' The literal "DEFAULT" is used as the path, so DEFAULT rows are keyed as
            ' "SERVER__DEFAULT".
            ListMappingInternal("DEFAULT")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function

    Public Function ListMappingIDs(ByVal DomainId)
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand
            cmd.CommandText = "SELECT Service.ServiceID FROM HostDomain_ServiceSet INNER JOIN ServiceSet ON ServiceSet.ServiceSetID = HostDomain_ServiceSet.ServiceSetID INNER JOIN ServiceSet_Service ON ServiceSet_Service.ServiceSetId=ServiceSet.ServiceSetId INNER JOIN Service ON Service.ServiceID=ServiceSet_Service.ServiceID  WHERE DomainId=@DomainId AND ServiceSet.ServiceTypeID=3"
            cmd.Parameters.Add(New SqlParameter("@DomainId", DomainId))
            ' Takes the first ServiceID of the domain's type-3 service set. With no row,
            ' ExecuteScalar gives Nothing, CStr turns that into "", and Int32.Parse throws; the
            ' error is logged and the earlier lookup tables stay as they were.
            Dim PHPID As Integer = Int32.Parse(CStr(cmd.ExecuteScalar))
            Dim oProp As Object = CreateObject("HELM.CServiceProperty")
            ' The resolved path becomes the path that every DEFAULT row stands for;
            ' "C:\php\php.exe" is passed as the fourth argument.
            Dim PHPPath As String = oProp.SearchValueEx(PHPID, "PHPScriptProcessor", , "C:\php\php.exe")

            ListMappingInternal(PHPPath)

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function

    Private Function ListMappingInternal(ByVal PHPPath As String)
        ' All four structures are replaced on every call. For example, server web1 with P_Map
        ' DEFAULT, P_ID 4 and PHPPath C:\php\php.exe gives Mappings("WEB1__C:\php\php.exe") = 4
        ' and MappingPaths(4) = C:\php\php.exe.
        Mappings = New ListDictionary
        MappingPaths = New ListDictionary
        MappingServers = New ListDictionary
        MappingList = New ArrayList
        Dim cmd As SqlCommand = Connection.CreateCommand
        ' Rows for server 'all' are never loaded. Of two rows with the same server and path, for
        ' example a DEFAULT row and an explicit row with the default path, the later one is found.
        cmd.CommandText = "SELECT * FROM Hex_PHP WHERE P_Server<>'all'"
        Dim r As SqlDataReader = cmd.ExecuteReader
        While r.Read
            If CStr(r("P_Map")) = "DEFAULT" Then
                Mappings(CStr(r("P_Server")).ToUpper & "__" & PHPPath) = CInt(r("P_ID"))
                MappingPaths.Add(CInt(r("P_ID")), PHPPath)
                MappingServers.Add(CInt(r("P_ID")), CStr(r("P_Server")).ToUpper)

            Else
                Mappings(CStr(r("P_Server")).ToUpper & "__" & CStr(r("P_Map"))) = CInt(r("P_ID"))
                MappingPaths.Add(CInt(r("P_ID")), CStr(r("P_Map")))
                MappingServers.Add(CInt(r("P_ID")), CStr(r("P_Server")).ToUpper)

            End If
            MappingList.Add(New Mapping(CInt(r("P_ID")), CStr(r("P_Title")), CStr(r("P_Map"))))
        End While
        r.Close()
    End Function


    'Returns the ID
    Public Function FindCurrentMapping(ByVal DomainId As Integer, ByVal SiteID As Integer, ByVal ServerName As String) As String
        Try
            Dim oSite As Object = CreateObject("HELM.CWebSite")
            ' The lookup key is built from this name, not from the ServerName argument, which only
            ' addresses the ADSI entry.
            Dim siteName As String = oSite.GetWebServerNameEx(DomainId)

            Dim ADSIEntry As String = "IIS://" & ServerName & "/W3SVC/" & CStr(SiteID) & "/Root"
            'ADSI requires that domain objects be in the form:
            'IIS://ServerName/W3SVC/1/root
            'Our servers just use /1

            Dim obEntry As New System.DirectoryServices.DirectoryEntry(ADSIEntry)
            Dim ScriptMaps As PropertyValueCollection = obEntry.Properties("scriptmaps")
            Dim ScriptMap As String
            Dim id As Integer = 0
            For Each ScriptMap In ScriptMaps
                ' Field 0 is the extension and field 1 is the executable path.
                Dim Fields() As String = Split(ScriptMap, ",")
                If Fields(0) = ".php" Then
                    ' For example, siteName "web1" with entry ".php,C:\php\php.exe,5" looks up
                    ' "WEB1__C:\php\php.exe". On a server match the loop stops with that ID;
                    ' otherwise id is reset to 0 and the search continues.
                    If Mappings.Contains(siteName.ToUpper & "__" & Fields(1)) Then
                        id = Mappings(siteName.ToUpper & "__" & Fields(1))
                        If Trim(UCase(MappingServers(id))) = Trim(UCase(siteName)) Or Trim(UCase(MappingServers(id))) = "ALL" Then Exit For
                        id = 0
                    End If
                End If
            Next
            ' Returns "0" when no .php entry matches; after an exception the error is logged and
            ' the function returns Nothing.
            Return id
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Setting 3 is always switched off first, and only a value above 0 switches it back on and
    ''' rewrites the map. The value must be a P_ID loaded by the last ListMapping call.
    ''' </summary>
    Public Function UpdateMap(ByVal DomainId As Integer, ByVal SiteID As Integer, ByVal servername As String, ByVal value As Integer)
        Try
            Dim oWebSite As Object = CreateObject("HELM.CWebSite")
            oWebSite.SetSiteSettingsEx(DomainId, 3, False)

            If value > 0 Then

                oWebSite.SetSiteSettingsEx(DomainId, 3, True)
                ' Need to rebuild the scriptmap, ugh

                Dim ADSIEntry As String = "IIS://" & servername & "/W3SVC/" & CStr(SiteID) & "/Root"
                Dim obEntry As New System.DirectoryServices.DirectoryEntry(ADSIEntry)
                Dim ScriptMaps As PropertyValueCollection = obEntry.Properties("scriptMaps")
                Dim newMaps As New ArrayList
                Dim i As Integer
                ' Every entry is copied in order, and only .php entries are altered.
                For i = 0 To ScriptMaps.Count - 1
                    Dim Fields() As String = Split(ScriptMaps(i), ",")
                    If Fields(0) = ".php" Then
                        ' Only the path field of .php entries changes:
                        ' ".php,C:\php\php.exe,5,GET,POST" with MappingPaths(value)
                        ' "C:\php5\php-cgi.exe" becomes ".php,C:\php5\php-cgi.exe,5,GET,POST".
                        Fields(1) = MappingPaths(value)
                        newMaps.Add(Join(Fields, ","))
                    Else
                        newMaps.Add(ScriptMaps(i))
                    End If
                Next

                ' The whole list replaces the property, and CommitChanges writes it to the
                ' metabase.
                obEntry.Properties("scriptMaps").Value = newMaps.ToArray
                obEntry.CommitChanges()
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Function
    Public Overloads Function GetIISSite(ByVal DomainName As String, ByVal ServerName As String) As String
        ' Passes straight through to HexObj, as do ServerName and ServerNetBiosName.
        Return MyBase.GetIISSite(DomainName, ServerName)
    End Function

    Public Overloads Function ServerName(ByVal DomainName As String)
        Return MyBase.ServerName(DomainName)
    End Function
    Public Overloads Function ServerNetBiosName(ByVal DomainName As String)
        Return MyBase.ServerNetBiosName(DomainName)
    End Function

End Class
