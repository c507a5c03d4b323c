Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml


Namespace NorleVio.HEX.DiskSpace
Class hMailServer
    Implements iDiskSpaceMail
    Private Config As HexConfig
    Private Dirs(5) As String
    Private oMailAccounts As Object
    Private _Autodetect As Boolean
    Private Function EnsureSlash(ByVal Text As String) As String
        Text = Trim(Text)
        Text = Text.Replace("/", "\")
        If Right(Text, 1) <> "\" Then
            Text += "\"
        End If
        Return Text
    End Function

    ''' <summary>
    ''' Returns the total mailbox KB for the domain, or 0 when the module is not licensed. In each
    ''' Point, X is size in KB and Y is message count. Breakdown 2 writes one row per account, 1
    ''' writes one total row.
    ''' </summary>
    Public Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As SqlCommand, ByVal BreakdownType As Integer) As Decimal Implements iDiskSpace.GetUse
        Dim myPoint As New Point
        If Config.TheLicence.ModuleAvailable("space_hmail") = True Then
            Dim myRecordSet As Object
            Dim myRecord As Integer
            Dim myPointRow As New Point
            Dim myField As Integer
            Dim myDirectory As DirectoryInfo
            Dim myDirSize As Point
            myRecordSet = oMailAccounts.SearchPOP3AccountEx(, DomainId.ToString)
            For myRecord = 1 To myRecordSet.RecordCount
                ' Reset for each account so its breakdown row holds only that account's size and
                ' count, while myPoint keeps the domain total.
                myPointRow = New Point()
                For myField = 0 To 4
                    ' Blank locations and missing account folders are skipped, so an account with
                    ' no folder still gets a row of size 0.
                    If Dirs(myField).Trim.Length > 0 Then
                        myDirectory = New DirectoryInfo(EnsureSlash(Dirs(myField)) & DomainName & "\" & myRecordSet("POP3Username").Value & "\")
                        If myDirectory.Exists = True Then
                            myDirSize = FolderSize(myDirectory)
                            myPoint.X += myDirSize.X
                            myPoint.Y += myDirSize.Y
                            myPointRow.X += myDirSize.X
                            myPointRow.Y += myDirSize.Y
                        End If
                    End If
                Next
                If BreakdownType = dBreakdownType.ADVANCED Then
                    InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (@PackageId,@DomainName,'mail',@ItemId,@ItemTitle,@Size,@Count,1)"
                    InsertCommand.Parameters.Clear()
                    InsertCommand.Parameters.AddWithValue("@PackageId", PackageId)
                    InsertCommand.Parameters.AddWithValue("@DomainName", DomainName)
                    InsertCommand.Parameters.AddWithValue("@ItemId", myRecordSet("POP3AccountId").Value)
                    InsertCommand.Parameters.AddWithValue("@ItemTitle", myRecordSet("POP3UserName").Value)
                    InsertCommand.Parameters.AddWithValue("@Size", myPointRow.X)
                    InsertCommand.Parameters.AddWithValue("@Count", myPointRow.Y)
                    InsertCommand.ExecuteNonQuery()
                End If
                myRecordSet.MoveNext()
            Next
            myRecordSet.Close()
            If BreakdownType = dBreakdownType.STANDARD Then
                ' The total row stores count 0; message counts are kept only on per-account rows.
                InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (@PackageId,@DomainName,'mail','','',@Size,0,1)"
                InsertCommand.Parameters.Clear()
                InsertCommand.Parameters.AddWithValue("@PackageId", PackageId)
                InsertCommand.Parameters.AddWithValue("@DomainName", DomainName)
                InsertCommand.Parameters.AddWithValue("@Size", myPoint.X)
                InsertCommand.ExecuteNonQuery()
            End If

        End If
        Return myPoint.X
    End Function
    Private Function FolderSize(ByVal Folder As DirectoryInfo) As Point
        Dim LoopDir As DirectoryInfo
        Dim LoopFile As FileInfo
        Dim myPoint As New Point(0, 0)
        For Each LoopDir In Folder.GetDirectories
            myPoint.X += FolderSize(LoopDir).X
            myPoint.Y += FolderSize(LoopDir).Y
        Next
        For Each LoopFile In Folder.GetFiles
            ' Only .eml files count, in any letter case. Other files add neither size nor count.
            If LoopFile.Extension.ToUpper = ".EML" Then
                ' X is a Double, so each file adds its exact KB: 1,536 bytes adds 1.5.
                myPoint.X += LoopFile.Length / 1024
                myPoint.Y += 1
            End If
        Next
        Return myPoint
    End Function
    Public Sub New(ByVal Config As HexConfig, ByVal ConfigNode As XmlElement)
        Me.Config = Config
        If ConfigNode Is Nothing = True Then
            Dirs(0) = ""
            Dirs(1) = ""
            Dirs(2) = ""
            Dirs(3) = ""
            Dirs(4) = ""
        Else
            If ConfigNode.GetAttribute("autodetect") = "1" Then
                Dim myObjectProperty As Object
                Dim myIP As String
                myObjectProperty = CreateObject("HELM.CServiceProperty")
                ' The idc attribute must be an integer or CType throws. The IP read here is used
                ' both as the remote registry host and as the share server.
                myIP = myObjectProperty.SearchValueEx(CType(ConfigNode.GetAttribute("idc"), Integer), "MailServerIP", , , False)
                Dim myRoot As String
                Dim myRegBase As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, myIP)
                Dim SK1 As Microsoft.Win32.RegistryKey = myRegBase.OpenSubKey("SOFTWARE")

                Dim SK4 As Microsoft.Win32.RegistryKey = SK1.OpenSubKey("hMailServer")
                myRoot = SK4.GetValue("InstallLocation", "")
                _Autodetect = True
                Dirs(0) = EnsureSlash(myRoot) & "Data\"
                ' Example: install location "C:\Program Files\hMailServer" on SRV1 gives
                ' "\\SRV1\C$\Program Files\hMailServer\Data\".
                Dirs(0) = "\\" & myIP & "\" & EnsureSlash(Replace(Dirs(0), ":", "$"))
                Dirs(1) = ""
                Dirs(2) = ""
                Dirs(3) = ""
                Dirs(4) = ""
            Else
                ' accesspath is required. Without it, SelectSingleNode returns Nothing and this
                ' line throws out of the constructor.
                Dirs(0) = ConfigNode.SelectSingleNode("accesspath").InnerText
                Dirs(1) = ""
                Dirs(2) = ""
                Dirs(3) = ""
                Dirs(4) = ""
                ' The extra paths are optional. The first missing node throws and is caught, so
                ' that path and all later ones stay blank.
                Try
                    Dirs(1) = ConfigNode.SelectSingleNode("accesspath2").InnerText
                    Dirs(2) = ConfigNode.SelectSingleNode("accesspath3").InnerText
                    Dirs(3) = ConfigNode.SelectSingleNode("accesspath4").InnerText
                    Dirs(4) = ConfigNode.SelectSingleNode("accesspath5").InnerText
                Catch
                End Try
                _Autodetect = False
            End If
        End If

        oMailAccounts = CreateObject("HELM.CPOP3Account")
    End Sub

    Public ReadOnly Property Title() As String Implements iDiskSpace.Title
        Get
            Return "hmailserver"
        End Get
    End Property
    Public ReadOnly Property Location1() As String Implements iDiskSpaceMail.Location1
        Get
            Return Dirs(0)
        End Get
    End Property
    Public ReadOnly Property Location2() As String Implements iDiskSpaceMail.Location2
        Get
            Return Dirs(1)
        End Get
    End Property
    Public ReadOnly Property Location3() As String Implements iDiskSpaceMail.Location3
        Get
            Return Dirs(2)
        End Get
    End Property
    Public ReadOnly Property Location4() As String Implements iDiskSpaceMail.Location4
        Get
            Return Dirs(3)
        End Get
    End Property
    Public ReadOnly Property Location5() As String Implements iDiskSpaceMail.Location5
        Get
            Return Dirs(4)
        End Get
    End Property
    Public ReadOnly Property AutoDetect() As Boolean Implements iDiskSpace.AutoDetect
        Get
            Return _Autodetect
        End Get
    End Property
    ''' <summary>
    ''' Locations must not be Nothing, since GetUse trims each one; pass "" for unused slots.
    ''' </summary>
    Public Sub SetConfig(ByVal Autodetect As Boolean, ByVal Location1 As String, ByVal Location2 As String, ByVal Location3 As String, ByVal Location4 As String, ByVal Location5 As String) Implements iDiskSpaceMail.SetConfig
        _Autodetect = Autodetect
        Dirs(0) = Location1
        Dirs(1) = Location2
        Dirs(2) = Location3
        Dirs(3) = Location4
        Dirs(4) = Location5
    End Sub
End Class
End Namespace
