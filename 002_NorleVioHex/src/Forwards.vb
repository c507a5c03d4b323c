' Manages web forwarding (HTTP redirects) for hosted domains. Cfg.Ver329 picks one of two storage
' paths. In one, the redirect string goes to a late-bound website object's site configuration. In
' the other, it is written to the HttpRedirect property of the domain's IIS site root through
' DirectoryServices and mirrored in the Hex_Forwards table. SetForwarding composes a URL with
' optional EXACT_DESTINATION and PERMANENT flags, and GetForwardInfo parses it back into three
' fields that the accessors return, so it must run before them. ClearForwarding removes a forward,
' and Usage counts forwards at one of six levels.
Option Strict Off
Option Explicit On

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports System.DirectoryServices

<ComClass("FD6A973D-3FE4-449b-9C68-5C644C5DB6B0")> Public Class Forwards
    Inherits HexObj

    ''' <summary>
    ''' Level codes for Usage's Select Case; DML_PACKAGE is also passed to the limit lookup in
    ''' SetForwarding.
    ''' </summary>
    Const DML_PLAN As Integer = 1
    Const DML_PACKAGE As Integer = 2
    Const DML_DOMAIN As Integer = 3
    Const DML_CUSTOMER As Integer = 4
    Const DML_RESELLER As Integer = 5
    Const DML_SYSTEM As Integer = 6

    ''' <summary>
    ''' Filled by GetForwardInfo, which resets all three before reading, and returned unchanged by
    ''' ForwardURL, ForwardExact and ForwardPermanant.
    ''' </summary>
    Private mForwardURL As String = ""
    Private mForwardExact As Boolean = False
    Private mForwardPermanant As Boolean = False

    ''' <summary>
    ''' Late-bound COM object created once per instance in New; only the Cfg.Ver329 branches call
    ''' it.
    ''' </summary>
    Private oWebsite As Object

    Public Sub New()
        MyBase.New(False)
        oWebsite = CreateObject("HELM.CWebsite")
    End Sub
#Region "  Public Interface  "
    Public Sub Close()
        MyBase.Close()
    End Sub
    Public Function ForwardURL() As String
        Return mForwardURL
    End Function
    Public Function ForwardExact() As Boolean
        Return mForwardExact
    End Function
    Public Function ForwardPermanant() As Boolean
        Return mForwardPermanant
    End Function

#End Region

    ''' <summary>
    ''' Returns True on success; errors are logged and reported as False rather than thrown.
    ''' </summary>
    Public Function ClearForwarding(ByVal DomainId As Integer) As Boolean
        If Cfg.Ver329 Then
            ' SetForwarding returns 0 on success, so this compares against 0. An empty URL with
            ' both flags False stores an empty forwarding string.
            Return (SetForwarding(DomainId, "", False, False) = 0)
        Else
            Dim cmd As SqlClient.SqlCommand

            Dim oRs As Object
            Dim oDomain As Object
            Dim DomainName As String
            Dim iis As DirectoryEntry
            Dim IISPATH As String
            Dim redirect As System.DirectoryServices.PropertyValueCollection
            Dim sServer As String
            Try
                oDomain = CreateObject("HELM.CDomain")
                oRs = oDomain.SearchEx(DomainId)
                DomainName = oRs("DomainName").Value
                oRs.Close()

                ' Path built below: IIS://<server>/W3SVC/<site>/Root, the root of the site that
                ' GetIISSite finds for this domain.
                sServer = ServerName(DomainName)
                IISPATH = GetIISSite(DomainName, sServer)
                IISPATH = "IIS://" & sServer & "/W3SVC/" & IISPATH & "/Root"
                iis = New DirectoryEntry(IISPATH)
                ' Clearing the collection and committing removes the redirect from the site root.
                ' This runs before the DELETE, so if the IIS step throws, the table row is kept
                ' and False is returned.
                redirect = iis.Properties("HttpRedirect")
                redirect.Clear()
                iis.CommitChanges()

                cmd = Connection.CreateCommand()
                cmd.CommandText = "DELETE FROM Hex_Forwards WHERE F_DomainId = " & DomainId
                cmd.ExecuteNonQuery()
                Return True

            Catch ex As Exception
                WriteError(ex)
                Return False
            End Try
        End If
    End Function


    ''' <summary>
    ''' Returns 0 on success, 2 when the package's forward limit is reached, and 1 when any step
    ''' throws (the error is logged).
    ''' </summary>
    Public Function SetForwarding(ByVal DomainId As Integer, ByVal URL As String, ByVal Exact As Boolean, ByVal Permanant As Boolean) As Integer
        Try
            Dim sFwrd As String

            If Cfg.Ver329 Then
                sFwrd = URL
                If Exact Then sFwrd &= ", EXACT_DESTINATION"
                If Permanant Then sFwrd &= ", PERMANENT"
                ' This branch does no limit check. It leaves the Try without a Return, so the
                ' function yields the Integer default 0.
                oWebsite.SetSiteConfigurationEx(DomainId, "WEBFORWARDING", sFwrd)
            Else
                Dim cmd As SqlClient.SqlCommand

                Dim oRs As Object
                Dim oDomain As Object
                Dim oLimit As Object
                Dim DomainName As String
                Dim PackageId As Integer
                Dim iis As DirectoryEntry
                Dim IISPATH As String
                Dim redirect As System.DirectoryServices.PropertyValueCollection
                Dim sServer As String
                oDomain = CreateObject("HELM.CDomain")
                oRs = oDomain.SearchEx(DomainId)
                DomainName = oRs("DomainName").Value
                PackageId = oRs("PackageId").Value
                oRs.Close()

                oLimit = CreateObject("HELM.CLimit")
                Dim Limit As String()

                ' The usage text is split on "||", and its first piece is parsed as the maximum
                ' number of forwards for the package. A non-numeric piece throws and gives 1.
                Limit = Split(oLimit.Usage(DML_PACKAGE, PackageId, "MaxHexWebForwards"), "||")

                cmd = Connection.CreateCommand()
                ' Counts forwards on the package's other domains, so re-setting this domain's own
                ' forward does not count against it. Example: limit 5 with 5 other forwarded
                ' domains returns 2, and nothing is changed.
                cmd.CommandText = "SELECT COUNT(*) FROM Hex_Forwards INNER JOIN HostDomain ON Hex_Forwards.F_DomainId = HostDomain.DomainId WHERE PackageId=" & PackageId & " AND DomainId <> " & DomainId
                If CInt(cmd.ExecuteScalar) >= Integer.Parse(Limit(0)) Then
                    Return 2
                End If

                sServer = ServerName(DomainName)
                IISPATH = GetIISSite(DomainName, sServer)
                IISPATH = "IIS://" & sServer & "/W3SVC/" & IISPATH & "/Root"
                iis = New DirectoryEntry(IISPATH)
                redirect = iis.Properties("HttpRedirect")
                ' Writes the first value of HttpRedirect, with flags appended in the same comma
                ' form as the other branch.
                redirect(0) = URL
                If Exact Then redirect(0) &= ", EXACT_DESTINATION"
                If Permanant Then redirect(0) &= ", PERMANENT"
                iis.CommitChanges()

                ' Deleting before inserting keeps at most one row per domain. The IIS change is
                ' already committed at this point, so a failing insert returns 1 with IIS and the
                ' table out of step.
                cmd.CommandText = "DELETE FROM Hex_Forwards WHERE F_DomainId = " & DomainId
                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT INTO Hex_Forwards (F_DomainId, F_URL, F_Exact, F_Permanant) VALUES (" & DomainId & ",@URL," & OneOrZero(Exact) & ", " & OneOrZero(Permanant) & ")"
                ' The URL goes in as a parameter, while the integer id and the 0/1 flags are
                ' concatenated.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@URL", URL))
                cmd.ExecuteNonQuery()
                Return 0
            End If
        Catch ex As Exception
            WriteError(ex)
            Return 1
        End Try
    End Function
    ''' <summary>
    ''' Returns True when a forward with a URL was found. Unlike the other methods, errors are
    ''' logged and then rethrown.
    ''' </summary>
    Public Function GetForwardInfo(ByVal DomainId As Integer) As Boolean
        Try
            Dim cmd As SqlClient.SqlCommand
            Dim dtr As SqlClient.SqlDataReader
            mForwardURL = ""
            mForwardExact = False
            mForwardPermanant = False
            If Cfg.Ver329 Then
                Dim i As Integer
                Dim sResponse() As String
                ' Reads WebForwardingURL from the site configuration, with "" as the default, and
                ' splits it on commas into tokens.
                sResponse = GetDataListValue(oWebsite.GetSiteConfigurationEx(DomainId, "WEBFORWARDING"), "WebForwardingURL", "").Split(",")
                For i = 0 To sResponse.GetUpperBound(0)
                    ' The Replace-and-compare-length test is a case-insensitive contains check. A
                    ' token holding PERMANENT sets only that flag, even if it also holds
                    ' EXACT_DESTINATION.
                    If sResponse(i).ToUpper.Replace("PERMANENT", "").Length <> sResponse(i).ToUpper.Length Then
                        mForwardPermanant = True
                    ElseIf sResponse(i).ToUpper.Replace("EXACT_DESTINATION", "").Length <> sResponse(i).ToUpper.Length Then
                        mForwardExact = True
                    Else
                        ' Tokens that are not flags are re-joined with commas, so a URL that
                        ' itself contains commas is rebuilt. Leading spaces on tokens are kept.
                        If mForwardURL.Length > 0 Then
                            mForwardURL &= ","
                        End If
                        mForwardURL &= sResponse(i)
                    End If
                Next
                Return mForwardURL.Length > 0
            Else
                cmd = Connection.CreateCommand()
                cmd.CommandText = "SELECT * FROM Hex_Forwards WHERE F_DomainId = " & DomainId
                dtr = cmd.ExecuteReader
                ' If several rows exist, the last one read wins. With no rows the function keeps
                ' its default False.
                While dtr.Read
                    mForwardURL = dtr("F_URL")
                    mForwardExact = dtr("F_Exact")
                    mForwardPermanant = dtr("F_Permanant")
                    GetForwardInfo = True
                End While
                dtr.Close()
            End If
        Catch ex As Exception
            WriteError(ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of forwards among the domains selected by Level and Item. Item is
    ''' converted to Integer for the domain, package and plan levels, so non-numeric text throws
    ''' there.
    ''' </summary>
    Public Function Usage(ByVal Level As Integer, ByVal Item As String) As Integer
        Try
            Dim cmd As SqlClient.SqlCommand
            Dim oRs As Object
            Dim DomainIdList As ArrayList
            Dim DomainIds As String()
            If Cfg.Ver329 Then
                DomainIdList = New ArrayList
                cmd = Connection.CreateCommand()

                Dim oDomain As Object = CreateObject("HELM.CDOmain")

                Select Case Level
                    Case DML_SYSTEM
                        ' The system level counts every domain whose WebForwardingURL property is
                        ' not empty, with no domain filter.
                        cmd.CommandText = "SELECT COUNT(*) AS Cnt FROM HostDomainProperty WHERE PropertyName = 'WebForwardingURL' AND PropertyValue NOT LIKE ''"
                        Return cmd.ExecuteScalar
                    Case DML_RESELLER
                        ' Each level passes Item in a different SearchEx argument position; every
                        ' case except system and plan leaves a recordset for the loop below.
                        oRs = oDomain.SearchEx(, , Item)
                    Case DML_CUSTOMER
                        oRs = oDomain.SearchEx(, Item)
                    Case DML_DOMAIN
                        oRs = oDomain.SearchEx(CInt(Item))
                    Case DML_PACKAGE
                        oRs = oDomain.SearchEx(, , , , CInt(Item))
                    Case DML_PLAN
                        Dim oPack As Object
                        Dim rsd As Object
                        Dim PackageId As Integer
                        Dim rs As Object
                        oPack = CreateObject("HELM.CPackage")
                        ' Lists the packages under plan Item, then gathers each package's
                        ' domains.
                        rsd = oPack.SearchEx(, , , , , CInt(Item))
                        While Not rsd.Eof
                            PackageId = rsd("PackageId").Value
                            rs = oDomain.SearchEx(, , , , PackageId)
                            While Not rs.Eof
                                DomainIdList.Add(rs("DomainId").Value.ToString)
                                rs.MoveNext()
                            End While
                            rs.Close()
                            rsd.MoveNext()
                        End While
                        rsd.Close()
                        ' With no domains the function returns 0 early, because joining an empty
                        ' list would produce "IN ()", which is not valid SQL.
                        DomainIds = DomainIdList.ToArray(GetType(String))
                        If DomainIds.Length = 0 Then Return 0
                        Dim PlanDomainIds As String = Join(DomainIds, ",")
                        cmd.CommandText = "SELECT COUNT(*) AS Cnt FROM HostDomainProperty WHERE PropertyName = 'WebForwardingURL' AND PropertyValue NOT LIKE '' AND DomainId IN (" & PlanDomainIds & ")"
                        Return cmd.ExecuteScalar
                End Select

                ' Collects the domain ids as strings so that Join can build the IN list.
                While Not oRs.Eof
                    DomainIdList.Add(oRs("DomainId").Value.ToString)
                    oRs.MoveNext()
                End While
                oRs.Close()

                DomainIds = DomainIdList.ToArray(GetType(String))
                If DomainIds.Length = 0 Then Return 0

                Dim DomainIdText As String = Join(DomainIds, ",")

                ' Example: domains 7 and 9 give "DomainId IN (7,9)", counting those that have a
                ' non-empty forwarding URL.
                cmd.CommandText = "SELECT COUNT(*) AS Cnt FROM HostDomainProperty WHERE PropertyName = 'WebForwardingURL' AND PropertyValue NOT LIKE '' AND DomainId IN (" & DomainIdText & ")"
                Return cmd.ExecuteScalar
            Else
                ' Same level handling as above, but counting rows in Hex_Forwards instead of
                ' configuration properties.
                DomainIdList = New ArrayList
                cmd = Connection.CreateCommand()

                Dim oDomain As Object = CreateObject("HELM.CDOmain")

                Select Case Level
                    Case DML_SYSTEM
                        cmd.CommandText = "SELECT COUNT(*) AS Cnt FROM Hex_Forwards"
                        Return cmd.ExecuteScalar
                    Case DML_RESELLER
                        oRs = oDomain.SearchEx(, , Item)
                    Case DML_CUSTOMER
                        oRs = oDomain.SearchEx(, Item)
                    Case DML_DOMAIN
                        oRs = oDomain.SearchEx(CInt(Item))
                    Case DML_PACKAGE
                        oRs = oDomain.SearchEx(, , , , CInt(Item))
                    Case DML_PLAN
                        Dim oPack As Object
                        Dim rsd As Object
                        Dim PackageId As Integer
                        Dim rs As Object
                        oPack = CreateObject("HELM.CPackage")
                        rsd = oPack.SearchEx(, , , , , CInt(Item))
                        While Not rsd.Eof
                            PackageId = rsd("PackageId").Value
                            rs = oDomain.SearchEx(, , , , PackageId)
                            While Not rs.Eof
                                DomainIdList.Add(rs("DomainId").Value.ToString)
                                rs.MoveNext()
                            End While
                            rs.Close()
                            rsd.MoveNext()
                        End While
                        rsd.Close()
                        DomainIds = DomainIdList.ToArray(GetType(String))
                        If DomainIds.Length = 0 Then Return 0
                        Dim PlanDomainIds As String = Join(DomainIds, ",")
                        cmd.CommandText = "SELECT COUNT(*) AS Cnt FROM Hex_Forwards WHERE F_DomainId IN (" & PlanDomainIds & ")"
                        Return cmd.ExecuteScalar
                End Select

                While Not oRs.Eof
                    DomainIdList.Add(oRs("DomainId").Value.ToString)
                    oRs.MoveNext()
                End While
                oRs.Close()

                DomainIds = DomainIdList.ToArray(GetType(String))
                If DomainIds.Length = 0 Then Return 0

                Dim DomainIdText As String = Join(DomainIds, ",")

                cmd.CommandText = "SELECT COUNT(*) AS Cnt FROM Hex_Forwards WHERE F_DomainId IN (" & DomainIdText & ")"
                Return cmd.ExecuteScalar
            End If
        Catch ex As Exception
            ' No value is returned after logging, so a failure makes Usage return 0.
            WriteError(ex)
        End Try
    End Function

End Class
