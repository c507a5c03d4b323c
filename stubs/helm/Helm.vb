' Stand-in for the hosting control panel's COM objects (HELM.*), which are not to be had here.
' Only the members that hex.dll calls. The panel's data lives in the panel's own tables
' (helm.sql beside this file) in the database that the environment setting HELM_CONNECTION
' names, so what hex.dll reads from those tables and what these objects answer agree. The
' panel's version comes from the setting HELM_VERSION (3.2.9 when unset).
Imports System.Data.SqlClient

Namespace HELM

    ''' <summary>The panel's record sets: EOF, MoveNext, Close, RecordCount and rs("Column").Value.</summary>
    Public Class RecordSet
        Private ReadOnly Rows As New List(Of Dictionary(Of String, Object))
        Private Position As Integer

        Friend Sub New(ByVal Sql As String, ByVal Values As Object())
            Using Cn As SqlConnection = Panel.Open(), Cmd As SqlCommand = Panel.Command(Cn, Sql, Values), Reader As SqlDataReader = Cmd.ExecuteReader
                While Reader.Read
                    Dim Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For I As Integer = 0 To Reader.FieldCount - 1
                        Row(Reader.GetName(I)) = Reader.GetValue(I)
                    Next
                    Rows.Add(Row)
                End While
            End Using
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As String) As Field
            Get
                If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return New Field(Rows(Position)(Name))
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount() As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Field
        Private ReadOnly _Value As Object

        Friend Sub New(ByVal Value As Object)
            _Value = Value
        End Sub

        Public ReadOnly Property Value() As Object
            Get
                Return _Value
            End Get
        End Property
    End Class

    Friend Module Panel
        Friend Function Open() As SqlConnection
            Open = New SqlConnection(Environment.GetEnvironmentVariable("HELM_CONNECTION"))
            Open.Open()
        End Function

        Friend Function Command(ByVal Cn As SqlConnection, ByVal Sql As String, ByVal Values As Object()) As SqlCommand
            Command = Cn.CreateCommand
            Command.CommandText = Sql
            For I As Integer = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & I, If(Values(I), DBNull.Value))
            Next
        End Function

        Friend Function Execute(ByVal Sql As String, ByVal ParamArray Values As Object()) As Integer
            Using Cn As SqlConnection = Open(), Cmd As SqlCommand = Command(Cn, Sql, Values)
                Return Cmd.ExecuteNonQuery
            End Using
        End Function

        Friend Function Scalar(ByVal Sql As String, ByVal ParamArray Values As Object()) As Object
            Using Cn As SqlConnection = Open(), Cmd As SqlCommand = Command(Cn, Sql, Values)
                Return Cmd.ExecuteScalar
            End Using
        End Function

        ''' <summary>A search: each given filter (not missing, not Nothing, not empty) adds "column=value".</summary>
        Friend Function Search(ByVal Sql As String, ByVal Columns As String(), ByVal Filters As Object()) As RecordSet
            Dim Where As New List(Of String)
            Dim Values As New List(Of Object)
            For I As Integer = 0 To Columns.Length - 1
                If Given(Filters(I)) Then
                    Where.Add(Columns(I) & "=@p" & Values.Count)
                    Values.Add(Filters(I))
                End If
            Next
            If Where.Count > 0 Then Sql &= " WHERE " & String.Join(" AND ", Where)
            Return New RecordSet(Sql, Values.ToArray)
        End Function

        Friend Function Given(ByVal Value As Object) As Boolean
            Return Value IsNot Nothing AndAlso Not TypeOf Value Is Reflection.Missing AndAlso Not TypeOf Value Is DBNull AndAlso CStr(Value) <> ""
        End Function
    End Module

    Public Class CSecurity
        Public ReadOnly Property Version() As String
            Get
                Return If(Environment.GetEnvironmentVariable("HELM_VERSION"), "3.2.9")
            End Get
        End Property
    End Class

    Public Class CDomain
        Public Function SearchEx(Optional ByVal DomainId As Object = Nothing, Optional ByVal AccountNumber As Object = Nothing, Optional ByVal ResellerAccountNumber As Object = Nothing, Optional ByVal DomainName As Object = Nothing, Optional ByVal PackageId As Object = Nothing, Optional ByVal Unused As Object = Nothing) As RecordSet
            Return Search("SELECT HostDomain.*, Package.AccountNumber, Account.ResellerAccountNumber FROM HostDomain LEFT JOIN Package ON Package.PackageId=HostDomain.PackageId LEFT JOIN Account ON Account.AccountNumber=Package.AccountNumber", _
                New String() {"HostDomain.DomainId", "Package.AccountNumber", "Account.ResellerAccountNumber", "HostDomain.DomainName", "HostDomain.PackageId"}, _
                New Object() {DomainId, AccountNumber, ResellerAccountNumber, DomainName, PackageId})
        End Function
    End Class

    Public Class CWebSite
        Private Shared Function Domain(ByVal DomainId As Object, ByVal Column As String) As Object
            Domain = Scalar("SELECT " & Column & " FROM HostDomain LEFT JOIN Server ON Server.ServerId=HostDomain.ServerId WHERE DomainId=@p0", DomainId)
            If TypeOf Domain Is DBNull Then Domain = ""
        End Function

        ''' <summary>The web server's address, as IIS paths name the server.</summary>
        Public Function GetWebServerIPEx(ByVal DomainId As Object) As String
            Return CStr(Domain(DomainId, "Server.IPAddress"))
        End Function

        Public Function GetWebServerNameEx(ByVal DomainId As Object) As String
            Return CStr(Domain(DomainId, "Server.ServerNetBiosName"))
        End Function

        Public Function GetWebSiteIPEx(ByVal DomainId As Object) As String
            Return CStr(Domain(DomainId, "SiteIP"))
        End Function

        Public Function GetWebPhysicalPathEx(ByVal DomainId As Object) As String
            Return CStr(Domain(DomainId, "PhysicalPath"))
        End Function

        Public Function GetLogFilePathEx(ByVal DomainId As Object) As String
            Return CStr(Domain(DomainId, "LogFilePath"))
        End Function

        Private Shared Function PropertyName(ByVal Key As String) As String
            Select Case UCase(Key)
                Case "PARENTPATHS" : Return "ParentPathsEnabled"
                Case "DEFAULTDOCS" : Return "DefaultDocs"
                Case "WEBFORWARDING" : Return "WebForwardingURL"
            End Select
            Throw New ArgumentException("Unknown site configuration " & Key)
        End Function

        ''' <summary>"name|value" entries separated by Chr(4).</summary>
        Public Function GetSiteConfigurationEx(ByVal DomainId As Object, ByVal Key As String) As String
            Dim Value As Object = Scalar("SELECT PropertyValue FROM HostDomainProperty WHERE DomainId=@p0 AND PropertyName=@p1", DomainId, PropertyName(Key))
            Return PropertyName(Key) & "|" & If(TypeOf Value Is String, CStr(Value), "") & Chr(4)
        End Function

        Public Sub SetSiteConfigurationEx(ByVal DomainId As Object, ByVal Key As String, ByVal Value As Object)
            SetProperty(DomainId, PropertyName(Key), CStr(Value))
        End Sub

        Public Sub SetSiteSettingsEx(ByVal DomainId As Object, ByVal Setting As Object, ByVal Value As Boolean)
            SetProperty(DomainId, "SiteSetting" & CStr(Setting), CStr(Value))
        End Sub

        Private Shared Sub SetProperty(ByVal DomainId As Object, ByVal Name As String, ByVal Value As String)
            If Execute("UPDATE HostDomainProperty SET PropertyValue=@p2 WHERE DomainId=@p0 AND PropertyName=@p1", DomainId, Name, Value) = 0 Then
                Execute("INSERT INTO HostDomainProperty (DomainId, PropertyName, PropertyValue) VALUES (@p0,@p1,@p2)", DomainId, Name, Value)
            End If
        End Sub
    End Class

    Public Class CServer
        Public Function SearchEx(Optional ByVal ServerId As Object = Nothing) As RecordSet
            Return Search("SELECT * FROM Server", New String() {"ServerId"}, New Object() {ServerId})
        End Function
    End Class

    Public Class CService
        Public Function SearchEx(Optional ByVal ServiceId As Object = Nothing, Optional ByVal Unused1 As Object = Nothing, Optional ByVal Unused2 As Object = Nothing, Optional ByVal ServerId As Object = Nothing, Optional ByVal Unused3 As Object = Nothing, Optional ByVal ServiceTypeId As Object = Nothing) As RecordSet
            Return Search("SELECT Service.*, ServiceSet_Service.ServiceSetId FROM Service LEFT JOIN ServiceSet_Service ON ServiceSet_Service.ServiceId=Service.ServiceId", _
                New String() {"Service.ServiceId", "Service.ServerId", "Service.ServiceTypeId"}, New Object() {ServiceId, ServerId, ServiceTypeId})
        End Function
    End Class

    Public Class CServiceSet
        Public Function SearchEx() As RecordSet
            Return Search("SELECT * FROM ServiceSet", New String() {}, New Object() {})
        End Function
    End Class

    Public Class CServiceProperty
        Public Function SearchValueEx(ByVal ServiceId As Object, ByVal Name As String, Optional ByVal Unused As Object = Nothing, Optional ByVal DefaultValue As Object = "", Optional ByVal Decrypt As Boolean = False) As String
            Dim Value As Object = Scalar("SELECT PropertyValue FROM ServiceProperty WHERE ServiceId=@p0 AND PropertyName=@p1", ServiceId, Name)
            If Not Given(Value) Then Return If(Given(DefaultValue), CStr(DefaultValue), "")
            Return CStr(Value)
        End Function
    End Class

    Public Class CPackage
        Public Function SearchEx(Optional ByVal PackageId As Object = Nothing, Optional ByVal AccountNumber As Object = Nothing, Optional ByVal ResellerAccountNumber As Object = Nothing, Optional ByVal Unused1 As Object = Nothing, Optional ByVal Unused2 As Object = Nothing, Optional ByVal PlanId As Object = Nothing) As RecordSet
            Return Search("SELECT Package.*, Account.ResellerAccountNumber FROM Package LEFT JOIN Account ON Account.AccountNumber=Package.AccountNumber", _
                New String() {"Package.PackageId", "Package.AccountNumber", "Account.ResellerAccountNumber", "Package.PlanId"}, New Object() {PackageId, AccountNumber, ResellerAccountNumber, PlanId})
        End Function
    End Class

    Public Class CUser
        Public Function SearchEx(Optional ByVal AccountNumber As Object = Nothing, Optional ByVal Unused1 As Object = Nothing, Optional ByVal Unused2 As Object = Nothing, Optional ByVal UserLevel As Object = Nothing, Optional ByVal ResellerAccountNumber As Object = Nothing) As RecordSet
            Return Search("SELECT * FROM Account", New String() {"AccountNumber", "UserLevel", "ResellerAccountNumber"}, New Object() {AccountNumber, UserLevel, ResellerAccountNumber})
        End Function
    End Class

    Public Class CUserProperty
        Public Function SearchEx(ByVal AccountNumber As Object, ByVal Name As String) As String
            Return CStr(If(Scalar("SELECT PropertyValue FROM UserProperty WHERE AccountNumber=@p0 AND PropertyName=@p1", AccountNumber, Name), ""))
        End Function
    End Class

    Public Class CMessage
        Public Sub SendMessageEx(ByVal FromName As String, ByVal FromAccount As String, ByVal Expires As Date, ByVal Subject As String, ByVal Text As String, ByVal ToAccount As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean)
            Execute("INSERT INTO Message (FromName, FromAccount, Expires, Subject, MessageText, ToAccount) VALUES (@p0,@p1,@p2,@p3,@p4,@p5)", FromName, FromAccount, Expires, Subject, Text, ToAccount)
        End Sub
    End Class

    Public Class CLimit
        ''' <summary>"limit||usage" for a package (level 2): its own limit, else the property's default.</summary>
        Public Function Usage(ByVal Level As Integer, ByVal Id As Object, ByVal LimitName As String) As String
            If Level <> 2 Then Throw New NotSupportedException("Limit level " & Level)
            Dim Limit As Object = Scalar("SELECT LimitValue FROM PackageLimit WHERE PackageId=@p0 AND LimitPropertyName=@p1", Id, LimitName)
            If Not Given(Limit) Then Limit = Scalar("SELECT LimitPropertyDefault FROM LimitProperty WHERE LimitPropertyName=@p0", LimitName)
            Dim Used As Object = Scalar("SELECT SUM(CurrentDiskSpaceUsage) FROM HostDomain WHERE PackageId=@p0", Id)
            Return CStr(If(Given(Limit), Limit, 0)) & "||" & CStr(If(Given(Used) AndAlso LimitName = "MaxDiskSpace", Used, 0))
        End Function
    End Class

    Public Class CPOP3Account
        Public Function SearchPOP3AccountEx(Optional ByVal POP3AccountId As Object = Nothing, Optional ByVal DomainId As Object = Nothing) As RecordSet
            Return Search("SELECT * FROM POP3Account", New String() {"POP3AccountId", "DomainId"}, New Object() {POP3AccountId, DomainId})
        End Function
    End Class

    Public Class CDatabase
        Public Function SearchDatabaseEx(Optional ByVal DatabaseId As Object = Nothing, Optional ByVal DomainId As Object = Nothing, Optional ByVal DBType As Object = Nothing) As RecordSet
            Return Search("SELECT * FROM UserDatabase", New String() {"DatabaseId", "DomainId", "DBType"}, New Object() {DatabaseId, DomainId, DBType})
        End Function
    End Class

    Public Class CIPAddress
        Public Function SearchEx(ByVal IP As Object) As RecordSet
            Return Search("SELECT * FROM IPAddress", New String() {"IPAddress"}, New Object() {IP})
        End Function
    End Class

    Public Class cDNS
        Public Sub CreateARecordEx(ByVal DomainId As Object, ByVal HostName As String, ByVal IP As String, ByVal Flag As Boolean)
            Execute("INSERT INTO DNSRecord (DomainId, HostName, RecordType, RecordData) VALUES (@p0,@p1,'A',@p2)", DomainId, HostName, IP)
        End Sub

        Public Sub RemoveARecordEx(ByVal DomainId As Object, ByVal HostName As String, ByVal IP As String, ByVal Flag As Boolean)
            Execute("DELETE FROM DNSRecord WHERE DomainId=@p0 AND HostName=@p1 AND RecordType='A' AND RecordData=@p2", DomainId, HostName, IP)
        End Sub
    End Class

End Namespace
