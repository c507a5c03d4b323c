' Reads and switches the ASP parent-paths setting of one web site. When Cfg.Ver329 is true, Query,
' Enable and Disable go through the CWebsite object by HelmDomainId. Otherwise they read or write
' aspEnableParentPaths on the site root through ADSI, using DomainId as the IIS site number.
' Construction fails unless the "parent" module is available.
Imports NorleVio.Hex.HexObj
Imports System.DirectoryServices
Imports System.Reflection


<Microsoft.VisualBasic.ComClass("0D4ACF2E-CB78-4749-85CF-16575F82D5A2")> Public Class ParentPaths
    Inherits Hex.HexObj

    ''' <summary>
    ''' Created once in New and shared by every later call.
    ''' </summary>
    Private oWebsite As Object
    Sub New()
        MyBase.New(False)
        If Not ModuleAvailable("parent") Then
            Throw New Exception("Module Unavailable")
        End If
        oWebsite = CreateObject("HELM.CWebsite")
    End Sub
    Public Overloads Sub Close()
        MyBase.Close()
    End Sub

    Public Overloads Function GetIISSite(ByVal DomainName As String, ByVal ServerName As String) As String
        Return MyBase.GetIISSite(DomainName, ServerName)
    End Function
    Public Overloads Function ServerName(ByVal DomainName As String)
        Return MyBase.ServerName(DomainName)
    End Function

    Public Function Query(ByVal DomainId As String, ByVal ServerName As String, ByVal HelmDomainId As Integer)
        If Cfg.Ver329() Then
            ' Passes "False" as the third argument; the result is True only when the value is
            ' exactly the string "True".
            Return GetDataListValue(oWebsite.GetSiteConfigurationEx(HelmDomainId, "PARENTPATHS"), "ParentPathsEnabled", "False") = "True"
        End If

        ' DomainId is the IIS site number, so server WEB1 and site 1 give IIS://WEB1/W3SVC/1/Root.
        Dim ADSIEntry As String = "IIS://" & ServerName & "/W3SVC/" & DomainId & "/Root"
        'ADSI requires that domain objects be in the form:
        'IIS://ServerName/W3SVC/1/root
        'Our servers just use /1

        Dim obEntry As New System.DirectoryServices.DirectoryEntry(ADSIEntry)
        ' Has no Try, so ADSI errors reach the caller; only the first value of the property is
        ' read.
        Return CBool(obEntry.Properties("aspEnableParentPaths")(0))

    End Function
    Public Function Enable(ByVal DomainId As String, ByVal ServerName As String, ByVal HelmDomainId As Integer)
        If Cfg.Ver329() Then
            ' Returns True without checking the result of the configuration call.
            oWebsite.SetSiteConfigurationEx(HelmDomainId, "PARENTPATHS", True)
            Return True
        End If

        Try


            Dim ADSIEntry As String = "IIS://" & ServerName & "/W3SVC/" & DomainId & "/Root"
            'ADSI requires that domain objects be in the form:
            'IIS://ServerName/W3SVC/1/root
            'Our servers just use /1

            Dim obEntry As New System.DirectoryServices.DirectoryEntry(ADSIEntry)
            ' Sets the first property value; CommitChanges writes it. Any failure is logged and
            ' returns False.
            obEntry.Properties("aspEnableParentPaths")(0) = True
            obEntry.CommitChanges()
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Mirrors Enable, writing False through the same two paths.
    ''' </summary>
    Public Function Disable(ByVal DomainId As String, ByVal ServerName As String, ByVal HelmDomainId As Integer)
        If Cfg.Ver329() Then
            oWebsite.SetSiteConfigurationEx(HelmDomainId, "PARENTPATHS", False)
            Return True
        End If
        Try
            Dim ADSIEntry As String = "IIS://" & ServerName & "/W3SVC/" & DomainId & "/Root"
            'ADSI requires that domain objects be in the form:
            'IIS://ServerName/W3SVC/1/root
            'Our servers just use /1

            Dim obEntry As New System.DirectoryServices.DirectoryEntry(ADSIEntry)
            obEntry.Properties("aspEnableParentPaths")(0) = False
            obEntry.CommitChanges()
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try

        Return True

    End Function


End Class
