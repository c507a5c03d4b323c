' Measures how much disk space each domain's mailboxes use, for two mail server folder layouts,
' and records the results in the Hex_DiskSpace table. Each class keeps up to five root folders in
' Dirs. Its constructor fills them from an XML node, either read directly or detected from the
' mail server, and SetConfig can replace them later. GetUse is the entry point: it checks a
' licence module, asks a late-bound COM account object for the domain's POP3 accounts, and sizes
' each account's folder under every non-empty root with the recursive FolderSize. It then writes
' rows through the caller's SqlCommand.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports Microsoft.Win32
Imports NorleVio.Hex.NorleVio.HEX

Namespace NorleVio.HEX.DiskSpace

    Friend Class MailEnable
        Implements iDiskSpaceMail

        Private Config As HexConfig
        ''' <summary>
        ''' Only indexes 0 to 4 are written or read, and Location1 to Location5 expose them in that
        ''' order. An empty entry means that root is skipped by GetUse.
        ''' </summary>
        Private Dirs(5) As String
        ''' <summary>
        ''' Late-bound account object created as the constructor's last step; GetUse calls
        ''' SearchPOP3AccountEx on it for every domain it measures.
        ''' </summary>
        Private oMailAccounts As Object


        ''' <summary>
        ''' Trims the text, turns forward slashes into backslashes and adds one trailing backslash
        ''' if missing, so " D:/Mail " becomes "D:\Mail\". An empty string becomes "\", which is why
        ''' GetUse skips empty roots before calling it.
        ''' </summary>
        Private Function EnsureSlash(ByVal Text As String) As String
            Text = Trim(Text)
            Text = Text.Replace("/", "\")
            If Not Right(Text, 1) = "\" Then
                Text = Text & "\"
            End If
            Return Text
        End Function

        ''' <summary>
        ''' Returns the domain's total size in KB summed over all roots and accounts, and writes
        ''' rows depending on BreakdownType. The caller owns InsertCommand, including its connection
        ''' and any transaction.
        ''' </summary>
        Public Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As System.Data.SqlClient.SqlCommand, ByVal BreakdownType As Integer) As System.Decimal Implements iDiskSpace.GetUse
            Dim subTotal As New Point
            Dim ItemTotal As Point
            ' Without the licence module the method writes nothing and returns 0.
            If Config.TheLicence.ModuleAvailable("space_me") Then
                Dim oAccountList As Object
                oAccountList = oMailAccounts.SearchPOP3AccountEx(, DomainId.ToString)
                Dim i As Integer
                ' The account list is walked like a recordset: RecordCount iterations, with
                ' MoveNext at the end of each one, so the field reads inside always refer to the
                ' current account.
                For i = 1 To oAccountList.RecordCount
                    ' ItemTotal is reset for every account, while subTotal keeps growing across
                    ' all accounts of the domain.
                    ItemTotal = New Point
                    Dim AccessPathIndex As Integer
                    For AccessPathIndex = 0 To 4
                        ' Every Dirs entry from 0 to 4 must be a string, not Nothing, because Trim
                        ' is called on it; SetConfig can pass Nothing.
                        If Dirs(AccessPathIndex).Trim.Length > 0 Then
                            ' Root "\\SRV\C$\Mail\", domain "example.com" and user "bob" give
                            ' "\\SRV\C$\Mail\example.com\MAILROOT\bob\". An account whose folder
                            ' is missing under every root adds nothing but still gets a row in
                            ' ADVANCED mode.
                            Dim oAccessPath As New DirectoryInfo(EnsureSlash(Dirs(AccessPathIndex)) & DomainName & "\MAILROOT\" & oAccountList("POP3Username").Value & "\")
                            If oAccessPath.Exists Then
                                Dim TempSize As Point = FolderSize(oAccessPath)
                                subTotal.X += TempSize.X
                                subTotal.Y += TempSize.Y
                                ItemTotal.X += TempSize.X
                                ItemTotal.Y += TempSize.Y
                            End If
                        End If
                    Next
                    ' ADVANCED writes one row per account, with its KB total as D_Size and its
                    ' counted file total as D_Count.
                    If BreakdownType = dBreakdownType.ADVANCED Then
                        'Insert mail box usage here ()
                        InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (@PackageId,@DomainName,'mail',@ItemId,@ItemTitle,@Size,@Count,1)"
                        ' The command is shared, so its parameters are cleared before being added
                        ' and cleared again afterwards, leaving it empty for the next caller.
                        InsertCommand.Parameters.Clear()
                        InsertCommand.Parameters.AddWithValue("@PackageId", PackageId)
                        InsertCommand.Parameters.AddWithValue("@DomainName", DomainName & "")
                        InsertCommand.Parameters.AddWithValue("@ItemId", oAccountList("POP3AccountId").Value & "")
                        InsertCommand.Parameters.AddWithValue("@ItemTitle", oAccountList("POP3UserName").Value & "")
                        InsertCommand.Parameters.AddWithValue("@Size", ItemTotal.X)
                        InsertCommand.Parameters.AddWithValue("@Count", ItemTotal.Y)
                        InsertCommand.ExecuteNonQuery()
                        InsertCommand.Parameters.Clear()
                    End If
                    oAccountList.MoveNext()
                Next
                ' Closing the account list after the loop releases the recordset before any
                ' domain-level row is written.
                oAccountList.Close()
                ' STANDARD writes a single domain row with empty item id and title and a count of
                ' 0. Any other BreakdownType writes no rows, but the total is still returned.
                If BreakdownType = dBreakdownType.STANDARD Then
                    InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (@PackageId,@DomainName,'mail','','',@Size,0,1)"
                    InsertCommand.Parameters.Clear()
                    InsertCommand.Parameters.AddWithValue("@PackageId", PackageId)
                    InsertCommand.Parameters.AddWithValue("@DomainName", DomainName & "")
                    InsertCommand.Parameters.AddWithValue("@Size", subTotal.X)
                    InsertCommand.ExecuteNonQuery()
                    InsertCommand.Parameters.Clear()
                End If
            End If
            ' Example: two accounts of 3.5 KB and 1.5 KB give a result of 5.
            Return subTotal.X
        End Function

        ''' <summary>
        ''' Recursively adds up a folder tree: X accumulates size in KB and Y the number of files
        ''' counted. Subfolders are summed before the folder's own files.
        ''' </summary>
        Private Function FolderSize(ByVal Folder As DirectoryInfo) As Point
            Dim TotalSize As New Point(0, 0)
            For Each oFolder As DirectoryInfo In Folder.GetDirectories
                TotalSize.X += FolderSize(oFolder).X
                TotalSize.Y += FolderSize(oFolder).Y
            Next
            For Each oFile As FileInfo In Folder.GetFiles()
                ' Only message files count here; ToUpper makes the extension check ignore case, so
                ' "x.mai" and "X.MAI" both count and "x.txt" does not.
                If oFile.Extension.ToUpper = ".MAI" Then
                    ' X is a Double, so each file adds its exact KB: 1,536 bytes adds 1.5.
                    TotalSize.X += oFile.Length / 1024
                    TotalSize.Y += 1
                End If
            Next
            Return TotalSize
        End Function

        ''' <summary>
        ''' Either leaves all roots empty when no node is given, detects one root from the mail
        ''' server, or reads up to five roots from child elements.
        ''' </summary>
        Public Sub New(ByVal Config As HexConfig, ByVal ConfigNode As XmlElement)
            Me.Config = Config
            If ConfigNode Is Nothing Then
                Dirs(0) = ""
                Dirs(1) = ""
                Dirs(2) = ""
                Dirs(3) = ""
                Dirs(4) = ""
            Else
                ' Only the exact attribute value "1" selects detection; any other value, including
                ' a missing attribute, reads the roots from child elements.
                If ConfigNode.GetAttribute("autodetect") = "1" Then
                    _Autodetect = True
                    Dim DefaultHelmService As Object
                    DefaultHelmService = CreateObject("HELM.CServiceProperty")
                    ' The idc attribute is converted with CType, so a missing or non-numeric value
                    ' throws InvalidCastException and the object is not created.
                    Dirs(0) = DefaultHelmService.SearchValueEx(CType(ConfigNode.GetAttribute("idc"), Integer), "RootMailDirectory", , , False)
                    Dim IPToConnect As String = DefaultHelmService.SearchValueEx(CType(ConfigNode.GetAttribute("idc"), Integer), "MailServerIP", , , False)
                    ' A local root is turned into an administrative share path on the server:
                    ' "C:\Mail" with server "SRV" becomes "\\SRV\C$\Mail\".
                    Dirs(0) = "\\" & IPToConnect & "\" & EnsureSlash(Replace(Dirs(0), ":", "$"))
                    Dirs(1) = ""
                    Dirs(2) = ""
                    Dirs(3) = ""
                    Dirs(4) = ""
                Else
                    ' The accesspath element is required; if it is missing, SelectSingleNode
                    ' returns Nothing and InnerText throws.
                    Dirs(0) = ConfigNode.SelectSingleNode("accesspath").InnerText
                    Dirs(1) = ""
                    Dirs(2) = ""
                    Dirs(3) = ""
                    Dirs(4) = ""
                    ' The extra roots are read in order, and the first missing element stops the
                    ' rest. With accesspath2 and accesspath4 present but accesspath3 absent, only
                    ' Dirs(1) is filled and Dirs(3) stays empty.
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
            ' Created after the roots are set, so a failure earlier in the constructor never
            ' reaches this COM call.
            oMailAccounts = CreateObject("HELM.CPOP3Account")
        End Sub

        Public ReadOnly Property Title() As String Implements iDiskSpace.Title
            Get
                Return "mailenable"
            End Get
        End Property

        Public ReadOnly Property Location1() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location1
            Get
                Return Dirs(0)
            End Get
        End Property

        Public ReadOnly Property Location2() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location2
            Get
                Return Dirs(1)
            End Get
        End Property

        Public ReadOnly Property Location3() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location3
            Get
                Return Dirs(2)
            End Get
        End Property

        Public ReadOnly Property Location4() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location4
            Get
                Return Dirs(3)
            End Get
        End Property

        Public ReadOnly Property Location5() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location5
            Get
                Return Dirs(4)
            End Get
        End Property

        Private _Autodetect As Boolean
        Public ReadOnly Property AutoDetect() As Boolean Implements iDiskSpace.AutoDetect
            Get
                Return _Autodetect
            End Get
        End Property

        ''' <summary>
        ''' Replaces the flag and all five roots without running detection again. GetUse uses the
        ''' new roots on its next call.
        ''' </summary>
        Public Sub SetConfig(ByVal Autodetect As Boolean, ByVal Location1 As String, ByVal Location2 As String, ByVal Location3 As String, ByVal Location4 As String, ByVal Location5 As String) Implements HEX.DiskSpace.iDiskSpaceMail.SetConfig
            _Autodetect = Autodetect
            Dirs(0) = Location1
            Dirs(1) = Location2
            Dirs(2) = Location3
            Dirs(3) = Location4
            Dirs(4) = Location5
        End Sub

    End Class


    ''' <summary>
    ''' Follows the same licence, account and insert flow as the class above, with its own licence
    ''' module, a different folder layout and registry-based detection.
    ''' </summary>
    Friend Class MD
        Implements iDiskSpaceMail
        Private Config As HexConfig
        Private Dirs(5) As String
        Private oMailAccounts As Object

        Private Function EnsureSlash(ByVal Text As String) As String
            Text = Trim(Text)
            Text = Text.Replace("/", "\")
            If Not Right(Text, 1) = "\" Then
                Text = Text & "\"
            End If
            Return Text
        End Function

        ''' <summary>
        ''' Differs from the other class only in the licence module and in the account path, which
        ''' has no MAILROOT level.
        ''' </summary>
        Public Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As System.Data.SqlClient.SqlCommand, ByVal BreakdownType As Integer) As System.Decimal Implements iDiskSpace.GetUse
            Dim subTotal As New Point
            Dim ItemTotal As Point
            If Config.TheLicence.ModuleAvailable("space_md") Then
                Dim oAccountList As Object
                oAccountList = oMailAccounts.SearchPOP3AccountEx(, DomainId.ToString)
                Dim i As Integer
                For i = 1 To oAccountList.RecordCount
                    ItemTotal = New Point
                    Dim AccessPathIndex As Integer
                    For AccessPathIndex = 0 To 4
                        If Dirs(AccessPathIndex).Trim.Length > 0 Then
                            ' Root "\\SRV\C$\Mail\Domains\", domain "example.com" and user "bob"
                            ' give "\\SRV\C$\Mail\Domains\example.com\bob\".
                            Dim oAccessPath As New DirectoryInfo(EnsureSlash(Dirs(AccessPathIndex)) & DomainName & "\" & oAccountList("POP3Username").Value & "\")
                            If oAccessPath.Exists Then
                                Dim TempSize As Point = FolderSize(oAccessPath)
                                subTotal.X += TempSize.X
                                subTotal.Y += TempSize.Y
                                ItemTotal.X += TempSize.X
                                ItemTotal.Y += TempSize.Y
                            End If
                        End If
                    Next
                    If BreakdownType = dBreakdownType.ADVANCED Then
                        'Insert mail box usage here ()
                        InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (@PackageId,@DomainName,'mail',@ItemId,@ItemTitle,@Size,@Count,1)"
                        InsertCommand.Parameters.Clear()
                        InsertCommand.Parameters.AddWithValue("@PackageId", PackageId)
                        InsertCommand.Parameters.AddWithValue("@DomainName", DomainName & "")
                        InsertCommand.Parameters.AddWithValue("@ItemId", oAccountList("POP3AccountId").Value & "")
                        InsertCommand.Parameters.AddWithValue("@ItemTitle", oAccountList("POP3UserName").Value & "")
                        InsertCommand.Parameters.AddWithValue("@Size", ItemTotal.X)
                        InsertCommand.Parameters.AddWithValue("@Count", ItemTotal.Y)
                        InsertCommand.ExecuteNonQuery()
                        InsertCommand.Parameters.Clear()
                    End If
                    oAccountList.MoveNext()
                Next
                oAccountList.Close()
                If BreakdownType = dBreakdownType.STANDARD Then
                    InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (@PackageId,@DomainName,'mail','','',@Size,0,1)"
                    InsertCommand.Parameters.Clear()
                    InsertCommand.Parameters.AddWithValue("@PackageId", PackageId)
                    InsertCommand.Parameters.AddWithValue("@DomainName", DomainName & "")
                    InsertCommand.Parameters.AddWithValue("@Size", subTotal.X)
                    InsertCommand.ExecuteNonQuery()
                    InsertCommand.Parameters.Clear()
                End If
            End If
            Return subTotal.X
        End Function

        ''' <summary>
        ''' Unlike the other class, every file in the tree is counted, whatever its extension.
        ''' </summary>
        Private Function FolderSize(ByVal Folder As DirectoryInfo) As Point
            Dim TotalSize As New Point(0, 0)
            For Each oFolder As DirectoryInfo In Folder.GetDirectories
                TotalSize.X += FolderSize(oFolder).X
                TotalSize.Y += FolderSize(oFolder).Y
            Next
            For Each oFile As FileInfo In Folder.GetFiles()
                ' X is a Double, so each file adds its exact KB: 1,536 bytes adds 1.5.
                TotalSize.X += oFile.Length / 1024
                TotalSize.Y += 1
            Next
            Return TotalSize
        End Function

        Public Sub New(ByVal Config As HexConfig, ByVal ConfigNode As XmlElement)
            Me.Config = Config
            If ConfigNode Is Nothing Then
                Dirs(0) = ""
                Dirs(1) = ""
                Dirs(2) = ""
                Dirs(3) = ""
                Dirs(4) = ""
            Else
                If ConfigNode.GetAttribute("autodetect") = "1" Then
                    'Try to detect the dir
                    Dim DefaultHelmService As Object
                    DefaultHelmService = CreateObject("HELM.CServiceProperty")
                    Dim IPToConnect As String = DefaultHelmService.SearchValueEx(CType(ConfigNode.GetAttribute("idc"), Integer), "MailServerIP", , , False)
                    ' Reads the mail server's registry remotely under HKEY_LOCAL_MACHINE\SOFTWARE.
                    ' If any subkey in the chain is missing, OpenSubKey returns Nothing and the
                    ' next call throws.
                    Dim RegKey As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, IPToConnect).OpenSubKey("SOFTWARE")
                    RegKey = RegKey.OpenSubKey("Alt-N Technologies")
                    RegKey = RegKey.OpenSubKey("MDaemon")
                    ' A missing AppPath value yields "", which passes through EnsureSlash as "\".
                    Dim Path As String = RegKey.GetValue("AppPath", "")
                    _Autodetect = True
                    ' String.Replace is case-sensitive and changes every "APP" in the path:
                    ' "C:\Mail\APP" becomes "C:\Mail\APP\", then "C:\Mail\Domains\", and finally
                    ' "\\SRV\C$\Mail\Domains\".
                    Dirs(0) = EnsureSlash(Path).Replace("APP", "Domains")
                    Dirs(0) = "\\" & IPToConnect & "\" & EnsureSlash(Replace(Dirs(0), ":", "$"))
                    Dirs(1) = ""
                    Dirs(2) = ""
                    Dirs(3) = ""
                    Dirs(4) = ""
                Else
                    ' The accesspath element is required here too; only accesspath2 to accesspath5
                    ' may be missing.
                    Dirs(0) = ConfigNode.SelectSingleNode("accesspath").InnerText
                    Dirs(1) = ""
                    Dirs(2) = ""
                    Dirs(3) = ""
                    Dirs(4) = ""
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
                Return "mdaemon"
            End Get
        End Property

        Public ReadOnly Property Location1() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location1
            Get
                Return Dirs(0)
            End Get
        End Property

        Public ReadOnly Property Location2() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location2
            Get
                Return Dirs(1)
            End Get
        End Property

        Public ReadOnly Property Location3() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location3
            Get
                Return Dirs(2)
            End Get
        End Property

        Public ReadOnly Property Location4() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location4
            Get
                Return Dirs(3)
            End Get
        End Property

        Public ReadOnly Property Location5() As String Implements HEX.DiskSpace.iDiskSpaceMail.Location5
            Get
                Return Dirs(4)
            End Get
        End Property

        Private _Autodetect As Boolean
        Public ReadOnly Property AutoDetect() As Boolean Implements iDiskSpace.AutoDetect
            Get
                Return _Autodetect
            End Get
        End Property

        Public Sub SetConfig(ByVal Autodetect As Boolean, ByVal Location1 As String, ByVal Location2 As String, ByVal Location3 As String, ByVal Location4 As String, ByVal Location5 As String) Implements HEX.DiskSpace.iDiskSpaceMail.SetConfig
            _Autodetect = Autodetect
            Dirs(0) = Location1
            Dirs(1) = Location2
            Dirs(2) = Location3
            Dirs(3) = Location4
            Dirs(4) = Location5
        End Sub
    End Class
End Namespace
