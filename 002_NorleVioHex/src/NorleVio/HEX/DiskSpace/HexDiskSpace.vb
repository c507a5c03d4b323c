' Measures the disk space each domain uses on a mail server and on a SQL Server instance,
' returning the total and writing rows to Hex_DiskSpace through a SqlCommand the caller supplies.
' SmarterMail finds each POP3 account's folder under up to five root paths and adds up its .EML
' and .GRP files. SqlServer adds up the sysfiles pages of each of the domain's databases that has
' a matching type and service set, split into log and data. Both constructors read their settings
' from an XML node, either directly or, when autodetect is "1", from a COM service-property object
' keyed by the node's idc attribute; SetConfig can replace those settings later. GetUse does
' nothing unless its licence module is available, and the breakdown type picks per-item rows
' (ADVANCED), summary rows (STANDARD) or none.
Option Explicit On

Imports System.Data.SqlClient
Imports Microsoft.Win32

Namespace NorleVio.HEX.DiskSpace
    Friend Class SmarterMail : Implements iDiskSpaceMail
        Private Config As HexConfig
        ''' <summary>
        ''' Declared with upper bound 5, so it holds six strings, but only indices 0 to 4 are read
        ''' or written, one for each Location property.
        ''' </summary>
        Private Dirs(5) As String
        ''' <summary>
        ''' Late-bound COM object created at the end of the constructor; GetUse asks it for the
        ''' domain's POP3 account records.
        ''' </summary>
        Private oMailAccounts As Object
        ''' <summary>
        ''' Only reported through AutoDetect; GetUse never reads it, so changing it alters no
        ''' measurement.
        ''' </summary>
        Private _Autodetect As Boolean
        ''' <summary>
        ''' Lets a root be joined directly to a folder name: " C:/Mail " becomes "C:\Mail\", and an
        ''' empty string becomes "\".
        ''' </summary>
        Private Function EnsureSlash(ByVal Text As String) As String
            Text = Trim(Text)
            Text = Text.Replace("/", "\")
            If Right(Text, 1) <> "\" Then Text &= "\"
            Return Text
        End Function
        ''' <summary>
        ''' Size is in KB in X and the message count in Y. tSize totals every account and Size is
        ''' reset for each account, so a per-account row never includes earlier accounts. When the
        ''' module is unavailable, nothing is written and 0 is returned.
        ''' </summary>
        Public Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As SqlCommand, ByVal BreakdownType As Integer) As Decimal Implements iDiskSpace.GetUse
            Dim tSize As New Point()
            If Config.TheLicence.ModuleAvailable("space_sm") Then
                ' The first argument is left out and the domain id is passed as a string; the
                ' result is a recordset read by field name and walked with MoveNext.
                Dim PostOfficeAccountManager As Object = oMailAccounts.SearchPOP3AccountEx(, DomainId.ToString)
                Dim i As Integer
                For i = 1 To PostOfficeAccountManager.RecordCount
                    Dim Size As New Point()
                    Dim J As Integer
                    For J = 0 To 4
                        ' Blank roots are skipped, and the account's folder is added from every
                        ' root where it exists: 100 KB under each of two roots gives 200 KB for
                        ' that account.
                        If Dirs(J).Trim.Length > 0 Then
                            ' The folder path is <root>\<DomainName>\Users\<POP3Username>\; a
                            ' missing folder adds nothing rather than failing.
                            Dim FolderAccess As New System.IO.DirectoryInfo(EnsureSlash(Dirs(J)) & DomainName & "\Users\" & PostOfficeAccountManager("POP3Username").Value & "\")
                            If FolderAccess.Exists Then
                                Dim CPoint As Point = FolderSize(FolderAccess)
                                tSize.X += CPoint.X : tSize.Y += CPoint.Y
                                Size.X += CPoint.X : Size.Y += CPoint.Y
                            End If
                        End If
                    Next
                    ' ADVANCED writes one 'mail' row per account, holding that account's KB and
                    ' message count.
                    If BreakdownType = dBreakdownType.ADVANCED Then
                        InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (@PackageId,@DomainName,'mail',@ItemId,@ItemTitle,@Size,@Count,1)"
                        ' The same command is reused for every insert, so the previous insert's
                        ' parameters must go before new ones are added.
                        InsertCommand.Parameters.Clear()
                        InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                        ' Appending "" turns a Nothing domain name into an empty string, so the
                        ' parameter always gets a string.
                        InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                        InsertCommand.Parameters.Add(New SqlParameter("@ItemId", PostOfficeAccountManager("POP3AccountId").Value & ""))
                        InsertCommand.Parameters.Add(New SqlParameter("@ItemTitle", PostOfficeAccountManager("POP3UserName").Value & ""))
                        InsertCommand.Parameters.Add(New SqlParameter("@Size", Size.X))
                        InsertCommand.Parameters.Add(New SqlParameter("@Count", Size.Y))
                        InsertCommand.ExecuteNonQuery()
                    End If
                    ' The loop counts to RecordCount instead of testing for the end, so MoveNext
                    ' must run once per pass, including for accounts with no folders.
                    PostOfficeAccountManager.MoveNext()
                Next
                ' The recordset is closed before any summary insert, and it is not closed if an
                ' earlier step throws.
                PostOfficeAccountManager.Close()
                ' STANDARD writes a single summary row with the total KB, empty item id and title,
                ' and a count fixed at 0.
                If BreakdownType = dBreakdownType.STANDARD Then
                    InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (@PackageId,@DomainName,'mail','','',@Size,0,1)"
                    InsertCommand.Parameters.Clear()
                    InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                    InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                    InsertCommand.Parameters.Add(New SqlParameter("@Size", tSize.X))
                    InsertCommand.ExecuteNonQuery()
                End If
            End If
            ' Only the KB total is returned; the message count reaches only ADVANCED rows.
            Return tSize.X
        End Function
        ''' <summary>
        ''' Walks the tree depth first and returns KB in X and .EML message count in Y for the
        ''' folder and everything below it.
        ''' </summary>
        Private Function FolderSize(ByVal Folder As IO.DirectoryInfo) As Point
            Dim Size As New Point(0, 0)
            Dim FSubFolder As IO.DirectoryInfo
            Dim FFile As IO.FileInfo
            Dim FFiles() As IO.FileInfo
            For Each FSubFolder In Folder.GetDirectories
                ' Each subfolder's result is computed twice, once for X and once for Y, and the
                ' two results are added separately.
                Size.X += FolderSize(FSubFolder).X
                Size.Y += FolderSize(FSubFolder).Y
            Next
            ' GetFiles lists only this folder's own files, since subfolders were handled above;
            ' nothing here catches exceptions, so an unreadable folder ends the whole GetUse call.
            FFiles = Folder.GetFiles
            For Each FFile In FFiles
                ' Only .EML and .GRP files are counted, and only .EML message files add to the
                ' count. X is a Double, so each file adds its exact KB: 1536 bytes adds 1.5.
                If FFile.Extension.ToUpper = ".EML" Then Size.X += FFile.Length / 1024 : Size.Y += 1
                ' The extension is upper-cased before comparing, so ".eml" and ".Grp" match too.
                If FFile.Extension.ToUpper = ".GRP" Then Size.X += FFile.Length / 1024
            Next
            Return Size
        End Function
        ''' <summary>
        ''' A Nothing node leaves all five roots empty, so GetUse then skips every root and returns
        ''' 0.
        ''' </summary>
        Sub New(ByVal Config As HexConfig, ByVal ConfigNode As Xml.XmlElement)
            Me.Config = Config
            If ConfigNode Is Nothing Then
                Me.Dirs(0) = "" : Me.Dirs(1) = "" : Me.Dirs(2) = "" : Me.Dirs(3) = "" : Me.Dirs(4) = ""
            Else
                If ConfigNode.GetAttribute("autodetect") = "1" Then
                    Me._Autodetect = True
                    Dim ServiceProperty As Object = CreateObject("HELM.CServiceProperty")
                    ' Autodetect fills only the first root, built from the mail server's root
                    ' directory and address in the service properties.
                    Me.Dirs(0) = ServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "RootMailDirectory", , , False)
                    Dim ServerIp As String = ServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "MailServerIP", , , False)
                    ' The drive colon becomes an administrative share: "D:\Mail" on server
                    ' "mailhost" gives "\\mailhost\D$\Mail\".
                    Me.Dirs(0) = "\\" & ServerIp & "\" & EnsureSlash(Replace(Me.Dirs(0), ":", "$"))
                    Me.Dirs(1) = "" : Me.Dirs(2) = "" : Me.Dirs(3) = "" : Me.Dirs(4) = ""
                Else
                    ' accesspath is required; if it is missing, SelectSingleNode returns Nothing
                    ' and reading InnerText throws outside the Try below.
                    Me.Dirs(0) = ConfigNode.SelectSingleNode("accesspath").InnerText : Me.Dirs(1) = "" : Me.Dirs(2) = "" : Me.Dirs(3) = "" : Me.Dirs(4) = ""
                    ' The extra roots are read in order, and the first missing element throws and
                    ' is ignored. With accesspath2 and accesspath4 present but accesspath3 absent,
                    ' only Dirs(1) is set and accesspath4 is never read.
                    Try
                        Me.Dirs(1) = ConfigNode.SelectSingleNode("accesspath2").InnerText
                        Me.Dirs(2) = ConfigNode.SelectSingleNode("accesspath3").InnerText
                        Me.Dirs(3) = ConfigNode.SelectSingleNode("accesspath4").InnerText
                        Me.Dirs(4) = ConfigNode.SelectSingleNode("accesspath5").InnerText
                    Catch
                    End Try
                    Me._Autodetect = False
                End If
            End If
            ' The account object is created in every mode, including when the node is Nothing.
            Me.oMailAccounts = CreateObject("HELM.CPOP3Account")
        End Sub
        Public ReadOnly Property Title() As String Implements iDiskSpace.Title
            Get
                Return "sm"
            End Get
        End Property
        ''' <summary>
        ''' In autodetect mode only this location is non-empty, and it holds the UNC path built in
        ''' the constructor.
        ''' </summary>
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
                Return Me._Autodetect
            End Get
        End Property
        ''' <summary>
        ''' The paths are stored as given; EnsureSlash is applied only when GetUse joins them.
        ''' Passing True does not query the service properties again.
        ''' </summary>
        Public Sub SetConfig(ByVal Autodetect As Boolean, ByVal Location1 As String, ByVal Location2 As String, ByVal Location3 As String, ByVal Location4 As String, ByVal Location5 As String) Implements iDiskSpaceMail.SetConfig
            Me._Autodetect = Autodetect
            Me.Dirs(0) = Location1
            Me.Dirs(1) = Location2
            Me.Dirs(2) = Location3
            Me.Dirs(3) = Location4
            Me.Dirs(4) = Location5
        End Sub
    End Class
    Friend Class SqlServer : Implements iDiskSpaceDatabase
        Private Config As HexConfig
        ''' <summary>
        ''' Created only when GetUse opens the connection, and reused for every sysfiles query.
        ''' </summary>
        Private Cmd As SqlCommand
        Private oDatabase As Object
        Private ServiceSetId As String
        ''' <summary>
        ''' Built by the constructor only when a config node is given, and rebuilt by SetConfig;
        ''' with a Nothing node it stays Nothing until SetConfig runs.
        ''' </summary>
        Private SQLConn As SqlConnection
        Private _Autodetect As Boolean
        Private _AuthName As String
        Private _AuthPassword As String
        Private _ServerHost As String
        Private _ServerPort As String
        ''' <summary>
        ''' Only autodetect sets this; when it is non-empty, the connection names host\instance and
        ''' the port is not used.
        ''' </summary>
        Private _InstanceName As String = ""
        ''' <summary>
        ''' Sizes are in KB, because sysfiles.size counts 8 KB pages: 1280 pages gives 10240 KB.
        ''' </summary>
        Public Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As SqlCommand, ByVal Breakdown As Integer) As Decimal Implements iDiskSpace.GetUse
            Dim tSize As Integer = 0
            Dim tLDFSize As Integer = 0
            Dim DBCount As Integer = 0
            If Config.TheLicence.ModuleAvailable("space_sql2000") Then
                ' The connection is opened on the first call and left open, so later calls reuse
                ' it along with the Cmd created here.
                If SQLConn.State <> ConnectionState.Open Then 'open connection if closed
                    SQLConn.Open()
                    Cmd = SQLConn.CreateCommand
                End If
                oDatabase = CreateObject("HELM.CDatabase")
                Dim Databases As Object = oDatabase.SearchDatabaseEx(, DomainId)
                Dim i As Integer
                For i = 1 To Databases.RecordCount()
                    ' Only records whose DBType is 22 or 55 are measured; the rest are skipped but
                    ' still advanced by MoveNext.
                    If CDbl(Databases("DBType").Value.ToString) = 22 Or CDbl(Databases("DBType").Value.ToString) = 55 Then
                        ' The database must also belong to the service set given to the
                        ' constructor, compared after trimming.
                        If CStr(Databases("ServiceSetId").Value).Trim = Me.ServiceSetId Then
                            ' Any ']' in the name is doubled so the name stays inside the bracket
                            ' quotes: a]b becomes [a]]b].
                            Cmd.CommandText = "SELECT (SUM(Size)*8) from [" & Replace(Databases("DBName").Value & "", "]", "]]") & "].dbo.sysfiles"
                            Dim GrandSize As Double = CDbl(Cmd.ExecuteScalar)
                            Dim LDFSize As Double = 0
                            ' Every matched database is counted, whatever the breakdown type.
                            DBCount += 1
                            If Breakdown > 0 Then
                                ' Log size is taken from files whose name contains ".ldf", 0 when
                                ' none does. With Breakdown 0 this query is skipped, LDFSize stays
                                ' 0, and the whole file size is counted as data.
                                Cmd.CommandText = "SELECT COALESCE(SUM(Size)*8, 0) from [" & Replace(Databases("DBName").Value & "", "]", "]]") & "].dbo.sysfiles WHERE filename LIKE '%.ldf%'"
                                LDFSize = Cmd.ExecuteScalar
                            End If
                            ' ADVANCED writes two rows per database: 'sql2000_log' with the log
                            ' size and 'sql2000' with the total minus the log, each with a count
                            ' of 1.
                            If Breakdown = dBreakdownType.ADVANCED Then
                                InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_AddOn, D_Count) VALUES (@PackageId,@DomainName,'sql2000_log',@ItemId,@ItemTitle,@Size, 1,1)"
                                InsertCommand.Parameters.Clear()
                                InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                                InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@ItemId", Databases("DatabaseId").Value & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@ItemTitle", Databases("DBName").Value & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@Size", LDFSize))
                                InsertCommand.ExecuteNonQuery()
                                InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_AddOn, D_Count) VALUES (@PackageId,@DomainName,'sql2000',@ItemId,@ItemTitle,@Size, 1,1)"
                                InsertCommand.Parameters.Clear()
                                InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                                InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@ItemId", Databases("DatabaseId").Value & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@ItemTitle", Databases("DBName").Value & ""))
                                InsertCommand.Parameters.Add(New SqlParameter("@Size", GrandSize - LDFSize))
                                InsertCommand.ExecuteNonQuery()
                            End If
                            ' Data and log are kept as separate totals, so the STANDARD rows can
                            ' report them apart.
                            tLDFSize += LDFSize
                            tSize += GrandSize - LDFSize
                        End If
                    End If
                    Databases.MoveNext()
                Next
                Databases.Close()
                ' STANDARD writes two summary rows, data and then log, and both carry the number
                ' of matched databases.
                If Breakdown = dBreakdownType.STANDARD Then
                    InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_AddOn, D_Count) VALUES (@PackageId,@DomainName,'sql2000','','',@Size,1, @Count)"
                    InsertCommand.Parameters.Clear()
                    InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                    InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                    InsertCommand.Parameters.Add(New SqlParameter("@Size", tSize))
                    InsertCommand.Parameters.Add(New SqlParameter("@Count", DBCount))
                    InsertCommand.ExecuteNonQuery()
                    InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_AddOn, D_Count) VALUES (@PackageId,@DomainName,'sql2000_log','','',@Size,1, @Count)"
                    InsertCommand.Parameters.Clear()
                    InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                    InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                    InsertCommand.Parameters.Add(New SqlParameter("@Size", tLDFSize))
                    InsertCommand.Parameters.Add(New SqlParameter("@Count", DBCount))
                    InsertCommand.ExecuteNonQuery()
                End If
            End If
            ' The sum is every matched database's full file size in KB, and it is 0 when the
            ' module is unavailable.
            Return tLDFSize + tSize
        End Function
        ''' <summary>
        ''' Autodetect reads the host, port, login, password and instance name from the service
        ''' properties. Otherwise they come from the server and auth elements, with the password
        ''' passed through Encryption.DecryptText, and the instance name stays "".
        ''' </summary>
        Sub New(ByVal Config As HexConfig, ByVal ConfigNode As Xml.XmlElement, ByVal ServiceSetId As String)
            Me.Config = Config
            Me.ServiceSetId = ServiceSetId
            If ConfigNode Is Nothing Then
                Me._ServerHost = ""
                Me._ServerPort = ""
                Me._AuthName = ""
                Me._AuthPassword = ""
            Else
                If ConfigNode.GetAttribute("autodetect") = "1" Then
                    Me._Autodetect = True
                    Dim ServiceProperty As Object = CreateObject("HELM.CServiceProperty")
                    Me._ServerHost = ServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBServerIP", , , False)
                    Me._ServerPort = ServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBServerPort", , , False)
                    Me._AuthName = ServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBLoginUser", , , False)
                    Me._AuthPassword = ServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "DBLoginPassword", , , True)
                    Me._InstanceName = ServiceProperty.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "SQLInstanceName", , , True)
                Else
                    Me._Autodetect = False
                    Dim Server As Xml.XmlElement = ConfigNode.SelectSingleNode("server")
                    Dim Auth As Xml.XmlElement = ConfigNode.SelectSingleNode("auth")
                    Me._ServerHost = Server.GetAttribute("host")
                    Me._ServerPort = Server.GetAttribute("port")
                    Me._AuthName = Auth.GetAttribute("username")
                    Me._AuthPassword = Encryption.DecryptText(Auth.GetAttribute("password"), "")
                End If
                ' With an instance name the port is ignored: host "db1" and instance "SQLX" give
                ' "Data Source=tcp:db1\SQLX".
                If Me._InstanceName.Length > 0 Then
                    Me.SQLConn = New Data.SqlClient.SqlConnection("Data Source=tcp:" & Me._ServerHost & "\" & Me._InstanceName & ";User ID=" & Me._AuthName & ";Password=" & Me._AuthPassword)
                Else
                    ' The tcp: prefix forces TCP/IP, and "host,port" is the SqlClient form for a fixed
                    ' TCP port.
                    Me.SQLConn = New Data.SqlClient.SqlConnection("Data Source=tcp:" & Me._ServerHost & "," & Me._ServerPort & ";User ID=" & Me._AuthName & ";Password=" & Me._AuthPassword)
                End If
            End If
        End Sub
        Public ReadOnly Property Title() As String Implements iDiskSpace.Title
            Get
                Return "sql2000"
            End Get
        End Property
        Public ReadOnly Property ServerHost() As String Implements iDiskSpaceDatabase.ServerHost
            Get
                Return Me._ServerHost
            End Get
        End Property
        Public ReadOnly Property ServerPort() As String Implements iDiskSpaceDatabase.ServerPort
            Get
                Return Me._ServerPort
            End Get
        End Property
        Public ReadOnly Property AuthName() As String Implements iDiskSpaceDatabase.AuthName
            Get
                Return Me._AuthName
            End Get
        End Property
        Public ReadOnly Property AuthPassword() As String Implements iDiskSpaceDatabase.AuthPassword
            Get
                Return Me._AuthPassword
            End Get
        End Property
        Public ReadOnly Property AutoDetect() As Boolean Implements iDiskSpace.AutoDetect
            Get
                Return Me._Autodetect
            End Get
        End Property
        ''' <summary>
        ''' The instance name is not a parameter, so one found by autodetect is kept and still takes
        ''' the place of the new port.
        ''' </summary>
        Public Sub SetConfig(ByVal Autodetect As Boolean, ByVal ServerHost As String, ByVal ServerPort As String, ByVal AuthName As String, ByVal AuthPassword As String) Implements iDiskSpaceDatabase.SetConfig
            Me._Autodetect = Autodetect
            Me._ServerHost = ServerHost
            Me._ServerPort = ServerPort
            Me._AuthName = AuthName
            Me._AuthPassword = AuthPassword
            ' GetUse connects with the new settings, as the constructor would build them.
            Me.SQLConn = New Data.SqlClient.SqlConnection("Data Source=tcp:" & Me._ServerHost & If(Me._InstanceName.Length > 0, "\" & Me._InstanceName, "," & Me._ServerPort) & ";User ID=" & Me._AuthName & ";Password=" & Me._AuthPassword)
        End Sub
    End Class
End Namespace
