' COM-visible component whose constructor passes False, so creating it throws "Unlicenced" unless
' the licence check passes. MSFTPFix walks either every domain or only those matching DomainName,
' and applies two permission actions to each domain's log file path.
Option Explicit On

Imports setacl_int


<ComClass("4F32DD4A-3454-4303-B6CA-4E1189E76335")> _
Public Class LogFiles
    Inherits HexObj
    Public Sub New()
        MyBase.New(False)
    End Sub

    Public Overloads Sub Close()
        MyBase.Close()
    End Sub

    Public Sub MSFTPFix(Optional ByVal DomainName As String = Nothing)
        Dim Domains As Object
        Dim Domain As Object
        Dim Website As Object
        Dim DomainId As Integer
        Dim LogPath As String
        Dim Acl As SetACL

        'Get list of domains
        Domain = CreateObject("HELM.CDomain")
        Website = CreateObject("HELM.CWebsite")
        If DomainName Is Nothing Then
            Domains = Domain.SearchEx
        Else
            Domains = Domain.SearchEx(, , , DomainName)
        End If

        Do Until Domains.EOF
            DomainId = Domains("DomainId").Value
            LogPath = Website.GetLogFilePathEx(DomainId)

            ' A new object per domain, configured on the log path; it runs once with one action,
            ' then again after the action is switched.
            Acl = New SetACLClass
            Acl.SetObject(LogPath, 1)
            Acl.SetAction(64)
            Acl.SetObjectFlags(1, 0, False, False)
            Acl.Run()

            Acl.SetAction(128)
            Acl.Run()

            Domains.MoveNext()
        Loop

        Domains.Close()
    End Sub
End Class
