Imports System.IO
Imports System.Data.SqlClient

Namespace NorleVio.HEX.DiskSpace

    Friend Class Merak
        Implements iDiskSpaceMail

#Region "Member Variables"
        Private Config As HexConfig
        ''' <summary>
        ''' Holds the mail root paths. Only indexes 0 to 4 are ever filled, read by GetUse and
        ''' exposed as Location1 to Location5. GetUse skips an entry that is empty or all spaces.
        ''' </summary>
        Private Dirs(5) As String

        ' Merak specific
        Private oMailAccounts As Object
        ''' <summary>
        ''' True when the paths came from the autodetect lookup. It is reported through AutoDetect
        ''' and overwritten by SetConfig.
        ''' </summary>
        Private _Autodetect As Boolean

        ''' <summary>
        ''' Normalises a root so a domain folder can be appended directly. For example, " D:/Mail "
        ''' becomes "D:\Mail\", and a path that already ends in a backslash gets no second one.
        ''' </summary>
        Private Function EnsureSlash(ByVal Text As String) As String
            Text = Trim(Text)
            Text = Text.Replace("/", "\")
            If Right(Text, 1) <> "\" Then Text = Text & "\"
            Return Text
        End Function

        ''' <summary>
        ''' Returns 0 without the space_merak module, and then nothing is written. ADVANCED writes
        ''' one row per account that has at least one existing folder. STANDARD writes a single
        ''' domain row, and only when some folder was found. The caller owns InsertCommand and its
        ''' connection, and each insert replaces the command's text and parameters.
        ''' </summary>
        Public Function GetUse(ByVal DomainId As Integer, ByVal PackageId As String, ByVal DomainName As String, ByVal InsertCommand As SqlCommand, ByVal BreakdownType As Integer) As Decimal Implements iDiskSpaceMail.GetUse

            Dim DomainMailSpace As New Point
            ' Set once any account folder exists under any root. It gates the STANDARD row, so a
            ' domain with no folders writes nothing.
            Dim InsertIt As Boolean

            If Config.TheLicence.ModuleAvailable("space_merak") Then

                ' The accounts come back as a recordset filtered by domain id. It is walked by
                ' position and closed after the loop.
                Dim oMailAccount As Object = oMailAccounts.SearchPOP3AccountEx(, DomainId.ToString)

                For i As Integer = 1 To oMailAccount.RecordCount

                    Dim AccountSpace As New Point()
                    Dim AccountHasDir As Boolean = False

                    For ic As Integer = 0 To 4

                        If Dirs(ic).Trim.Length > 0 Then

                            ' With root D:\Mail, domain example.com and user info, this checks
                            ' D:\Mail\example.com\info\. Folders under several roots all add to
                            ' the same account.
                            Dim MailDirInfo As New System.IO.DirectoryInfo(EnsureSlash(Dirs(ic)) & DomainName & "\" & oMailAccount("POP3Username").Value & "\")

                            If MailDirInfo.Exists Then

                                ' POP3 Account has Mail Dir
                                Dim DirSpace As Point = FolderSize(MailDirInfo)

                                DomainMailSpace.X += DirSpace.X
                                DomainMailSpace.Y += DirSpace.Y

                                AccountSpace.X += DirSpace.X
                                AccountSpace.Y += DirSpace.Y

                                InsertIt = True
                                AccountHasDir = True
                            End If
                        End If
                    Next
                    ' D_Size gets the account's kilobytes and D_Count its number of .TMP files, as
                    ' counted by FolderSize.
                    If BreakdownType = dBreakdownType.ADVANCED And AccountHasDir Then
                        InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (" & _
                                                    "@PackageId, @DomainName, 'mail', @ItemId, @ItemTitle, @Size, @Count, 1)"
                        InsertCommand.Parameters.Clear()
                        InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                        InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                        InsertCommand.Parameters.Add(New SqlParameter("@ItemId", oMailAccount("POP3AccountId").Value & ""))
                        InsertCommand.Parameters.Add(New SqlParameter("@ItemTitle", oMailAccount("POP3UserName").Value & ""))
                        InsertCommand.Parameters.Add(New SqlParameter("@Size", AccountSpace.X))
                        InsertCommand.Parameters.Add(New SqlParameter("@Count", AccountSpace.Y))
                        InsertCommand.ExecuteNonQuery()
                    End If
                    ' Runs on every pass, including for accounts without folders, so the loop
                    ' never reads the same record twice.
                    oMailAccount.MoveNext()
                Next
                oMailAccount.Close()

                ' The domain row stores the summed kilobytes with a count of 0 and a blank item id
                ' and title.
                If BreakdownType = dBreakdownType.STANDARD And InsertIt Then
                    InsertCommand.CommandText = "INSERT INTO Hex_DiskSpace (D_PackageId, D_DomainName, D_ItemType, D_ItemId, D_ItemTitle, D_Size, D_Count, D_AddOn) VALUES (" & _
                        "@PackageId, @DomainName, 'mail', '', '', @Size, 0, 1)"
                    InsertCommand.Parameters.Clear()
                    InsertCommand.Parameters.Add(New SqlParameter("@PackageId", PackageId))
                    InsertCommand.Parameters.Add(New SqlParameter("@DomainName", DomainName & ""))
                    InsertCommand.Parameters.Add(New SqlParameter("@Size", DomainMailSpace.X))
                    InsertCommand.ExecuteNonQuery()
                End If
            End If
            ' Only the size is returned. The file count in Y is used just for the ADVANCED rows.
            Return DomainMailSpace.X
        End Function

        ''' <summary>
        ''' Recursively totals a folder, with X in kilobytes and Y a file count. Only files ending
        ''' .TMP or .IMAP, in any case, add to the size, and only .TMP files add to the count. Each
        ''' length is divided by 1024 before adding, so a 3072-byte .TMP file adds 3 to X and 1 to
        ''' Y, and a 2048-byte .IMAP file adds 2 to X only.
        ''' </summary>
        Private Function FolderSize(ByVal Folder As System.IO.DirectoryInfo) As Point
            Dim FolderSpace As New Point(0, 0)   ' X = Size Y = Count
            ' Do the sub folders
            For Each DirInfo As System.IO.DirectoryInfo In Folder.GetDirectories
                With FolderSpace
                    .X += FolderSize(DirInfo).X
                    .Y += FolderSize(DirInfo).Y
                End With
            Next

            ' Do the files now
            For Each FileInfo As System.IO.FileInfo In Folder.GetFiles
                If FileInfo.Extension.ToUpper = ".TMP" Then
                    With FolderSpace
                        .X += FileInfo.Length / 1024
                        .Y += 1
                    End With
                End If
                If FileInfo.Extension.ToUpper = ".IMAP" Then
                    With FolderSpace
                        .X += FileInfo.Length / 1024
                    End With
                End If
            Next
            Return FolderSpace
        End Function

        ''' <summary>
        ''' With no config node all five paths are empty, so GetUse finds no folders. The COM
        ''' account object is created in every case.
        ''' </summary>
        Sub New(ByVal Config As HexConfig, ByVal ConfigNode As System.Xml.XmlElement)
            Me.Config = Config

            If ConfigNode Is Nothing Then
                ' No Merak config def
                Dirs(0) = ""
                Dirs(1) = ""
                Dirs(2) = ""
                Dirs(3) = ""
                Dirs(4) = ""
            Else
                ' Merak config node exists
                If ConfigNode.GetAttribute("autodetect") = "1" Then
                    _Autodetect = True
                    Dim oMerak As Object = CreateObject("HELM.CServiceProperty")

                    ' Autodetect sets only the first path, looking up the root directory and
                    ' server address by the idc attribute.
                    Dirs(0) = oMerak.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "RootMailDirectory", , , False)
                    Dim MerakServer As String = oMerak.SearchValueEx(CInt(ConfigNode.GetAttribute("idc")), "MailServerIP", , , False)

                    ' The drive colon becomes an administrative share. For example, server
                    ' mailhost with root D:\Mail gives \\mailhost\D$\Mail\.
                    Dirs(0) = "\\" & MerakServer & "\" & EnsureSlash(Replace(Dirs(0), ":", "$"))
                    Dirs(1) = ""
                    Dirs(2) = ""
                    Dirs(3) = ""
                    Dirs(4) = ""
                Else
                    ' The first accesspath element must exist. It sits outside the Try, so its
                    ' absence throws from the constructor.
                    Dirs(0) = ConfigNode.SelectSingleNode("accesspath").InnerText
                    Dirs(1) = ""
                    Dirs(2) = ""
                    Dirs(3) = ""
                    Dirs(4) = ""
                    ' A missing element makes SelectSingleNode return Nothing and InnerText throw.
                    ' The empty Catch stops there, so a later path is read only if every earlier
                    ' one exists, and the rest stay empty.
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

#End Region

#Region "Public Properties and Methods"
        Public ReadOnly Property Title() As String Implements Global.NorleVio.Hex.NorleVio.HEX.DiskSpace.iDiskSpaceMail.Title
            Get
                Return "merak"
            End Get
        End Property

        ''' <summary>
        ''' Location1 to Location5 return the paths as stored. GetUse applies EnsureSlash only when
        ''' building folder paths.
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

        Public ReadOnly Property AutoDetect() As Boolean Implements iDiskSpaceMail.AutoDetect
            Get
                Return _Autodetect
            End Get
        End Property
        ''' <summary>
        ''' Replaces the flag and all five paths directly, with no lookup. An empty location turns
        ''' that root off in GetUse.
        ''' </summary>
        Public Sub SetConfig(ByVal Autodetect As Boolean, _
            ByVal Location1 As String, _
            ByVal Location2 As String, _
            ByVal Location3 As String, _
            ByVal Location4 As String, _
            ByVal Location5 As String) Implements iDiskSpaceMail.SetConfig
            _Autodetect = Autodetect
            Dirs(0) = Location1
            Dirs(1) = Location2
            Dirs(2) = Location3
            Dirs(3) = Location4
            Dirs(4) = Location5
        End Sub
#End Region

    End Class
End Namespace
