' Manages newsletters, their subscriptions and queued sends in the SQL tables Hex_Newsletters,
' Hex_Subscriptions, Hex_Messages and Hex_Send. The read methods fill a queue of NewsletterEntry
' rows, which callers step through with MoveNext and then read through the Current* functions.
' SendNewsletter stores one Hex_Messages row and one Hex_Send row per recipient, then starts
' newssend.exe. RunSend processes Hex_Send rows, mailing and messaging each user through one
' cached Message per message ID; that Message's counter deletes the message and reports once its
' last row is handled. Subscriptions are seeded when a newsletter is created, or for one user from
' the newsletters of that user's reseller. Several methods open a second connection so that a
' reader and another command can run at the same time.
Imports System.Data.SqlClient

''' <summary>
''' ComClass exposes this class to COM callers under the given class GUID.
''' </summary>
<ComClass("353EBB06-F8DA-4067-B03E-51AAED51EBF9")> _
Public Class Newsletter
    Inherits HexObj

    ''' <summary>
    ''' Set only by MoveNext; the Current* functions dereference it, so they throw until MoveNext
    ''' has returned True at least once.
    ''' </summary>
    Private CurrentItem As NewsletterEntry
    ''' <summary>
    ''' Filled by GetNewsletters and never cleared here, so a second Get* call appends its rows
    ''' behind any entries not yet consumed.
    ''' </summary>
    Private Items As New Queue
    ''' <summary>
    ''' Caches Message objects keyed by message ID so that all Hex_Send rows of one message share
    ''' one counter and one delivery log; entries are never removed.
    ''' </summary>
    Private Messages As New Specialized.ListDictionary

    Public Sub New()
        MyBase.New(False)
    End Sub

    ''' <summary>
    ''' Replaces Nothing with an empty string so AddWithValue always receives a value, e.g. a
    ''' missing Forward is stored as ''; DBNull values pass through unchanged.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As SqlCommand, ByVal Name As String, ByVal Value As Object)
        If Value Is Nothing Then Value = ""
        cmd.Parameters.AddWithValue(Name, Value)
    End Sub


    '// Build Subscribers
    Public Sub BuildSubscribers(ByVal ID As String, ByVal UserAccNum As String, ByVal Mail As Boolean, ByVal msg As Boolean)
        ' Subscribes each account returned by the COM user search to newsletter ID, giving every
        ' one the same Mail and Msg flags. ADMIN searches with 1 as the fourth argument and no
        ' account; any other caller passes 2 and its own account number. Unlike BuildSubsForUser,
        ' no check for existing rows is made.
        Dim cmd As SqlCommand = Connection.CreateCommand
        Dim AboveUsers As Object = CreateObject("HELM.CUser")
        Dim rs As Object

        With AboveUsers
            If UserAccNum = "ADMIN" Then
                rs = .SearchEx(, , , 1)
            Else
                rs = .SearchEx(, , , 2, UserAccNum)
            End If
            While Not rs.EOF
                ' The same command is reused for every row, so its parameters are cleared first;
                ' otherwise AddWithValue would add a second @ID and @AccNum.
                cmd.Parameters.Clear()
                AddParameter(cmd, "@ID", ID)
                AddParameter(cmd, "@AccNum", rs("AccountNumber").Value)
                cmd.CommandText = "INSERT INTO Hex_Subscriptions (S_ID, S_AccNum, S_Mail, S_Msg) VALUES (@ID,@AccNum," & OneOrZero(Mail) & "," & OneOrZero(msg) & ")"
                cmd.ExecuteNonQuery()
                rs.MoveNext()
            End While
            rs.Close()
        End With

    End Sub


    ' // Build subscribers for user
    Public Sub BuildSubsForUser(ByVal UserAccNum As String)
        Dim AboveUsers As Object = CreateObject("HELM.CUser")
        Dim rs As Object
        Dim NewsReader As SqlDataReader
        Dim cmd As SqlCommand
        Dim cmd2 As SqlCommand
        Dim cnA As SqlConnection
        Dim ResellerAccNum As Object

        With AboveUsers
            ' The user's reseller account decides whose newsletters apply; a DBNull or empty
            ' reseller falls back to ADMIN.
            rs = .SearchEx(UserAccNum)
            ResellerAccNum = rs("ResellerAccountNumber").Value
        End With

        If TypeOf (ResellerAccNum) Is DBNull Then ResellerAccNum = "ADMIN"
        If ResellerAccNum = "" Then ResellerAccNum = "ADMIN"

        ' A second connection is needed because NewsReader keeps Connection busy until it is
        ' closed, and cmd2 must run while it is still open.
        cnA = HexObj.Cfg.NewConnection
        cmd = Connection.CreateCommand()

        AddParameter(cmd, "@AccNum", ResellerAccNum)
        cmd.CommandText = "SELECT * FROM Hex_Newsletters WHERE N_AccNum=@AccNum"
        NewsReader = cmd.ExecuteReader

        While NewsReader.Read
            cmd2 = cnA.CreateCommand
            AddParameter(cmd2, "@UserAccNum", UserAccNum)
            AddParameter(cmd2, "@ID", NewsReader("N_ID"))
            cmd2.CommandText = "SELECT COUNT(*) FROM Hex_Subscriptions WHERE S_AccNum=@UserAccNum AND S_ID=@ID"
            ' Only missing user/newsletter pairs are inserted, so calling this again for the same
            ' user adds nothing new.
            If cmd2.ExecuteScalar = 0 Then
                ' Reuses the @ID and @UserAccNum parameters already bound for the count query; the
                ' new subscription takes the newsletter's own N_Mail and N_Msg defaults.
                cmd2.CommandText = "INSERT INTO Hex_Subscriptions (S_ID, S_AccNum, S_Mail, S_Msg) VALUES (@ID,@UserAccNum," & OneOrZero(NewsReader("N_Mail")) & "," & OneOrZero(NewsReader("N_Msg")) & ")"
                cmd2.ExecuteNonQuery()
            End If
        End While

        NewsReader.Close()
        rs.Close()

        cnA.Close()
    End Sub

    Public Overloads Sub Close()
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Counts only entries still queued; after GetNewsletter has called MoveNext, this is one less
    ''' than the number of rows read.
    ''' </summary>
    Public Function Count() As Integer
        Return Items.Count
    End Function
    Public Function CurrentTitle() As String
        Return CurrentItem.Title
    End Function
    Public Function CurrentId() As String
        Return CurrentItem.ID
    End Function
    Public Function CurrentMailCount() As Integer
        Return CurrentItem.MailCount
    End Function
    Public Function CurrentMsgCount() As Integer
        Return CurrentItem.MsgCount
    End Function
    ''' <summary>
    ''' CInt of a Boolean yields -1 for True and 0 for False, so callers see -1 rather than 1.
    ''' </summary>
    Public Function CurrentMailDefault() As Integer
        Return CurrentItem.MailDefault
    End Function
    Public Function CurrentMsgDefault() As Integer
        Return CurrentItem.MsgDefault
    End Function
    Public Function CurrentForward() As String
        Return CurrentItem.Forward
    End Function
    Public Function CurrentLocked() As Boolean
        Return CurrentItem.Locked
    End Function
    Public Function CurrentHTML() As Boolean
        Return CurrentItem.HTML
    End Function
    Public Function CurrentSubMsg() As Boolean
        Return CurrentItem.SubMsg
    End Function
    Public Function CurrentSubMail() As Boolean
        Return CurrentItem.SubMail
    End Function

    ''' <summary>
    ''' Returns False on an empty queue and leaves CurrentItem at the previously dequeued entry.
    ''' </summary>
    Public Function MoveNext() As Boolean
        MoveNext = Items.Count > 0

        If MoveNext Then
            CurrentItem = CType(Items.Dequeue, NewsletterEntry)
        End If
    End Function

    Public Function NewsletterExists(ByVal User As String, ByVal Title As String) As Boolean
        Dim command As SqlCommand = Connection.CreateCommand()

        AddParameter(command, "@User", User)
        ' Quotes in the title are doubled to keep the literal intact, e.g. it's becomes it''s.
        command.CommandText = "SELECT N_Id FROM Hex_Newsletters WHERE N_AccNum=@User AND N_Title='" & Title.Replace("'", "''") & "'"

        ' ExecuteScalar returns Nothing when no row matches, so any matching row gives True.
        Return Not command.ExecuteScalar Is Nothing
    End Function
    ''' <summary>
    ''' Only the row whose ID and owner both match is updated; when none matches, the method still
    ''' returns True. Errors are logged and return False.
    ''' </summary>
    Public Function EditNewsletter(ByVal ID As String, ByVal User As String, ByVal Title As String, ByVal Mail As Boolean, ByVal Msg As Boolean, ByVal Forward As String, ByVal Locked As Boolean, ByVal HTML As Boolean) As Boolean
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand()
            AddParameter(cmd, "@Forward", Forward)
            AddParameter(cmd, "@ID", ID)
            AddParameter(cmd, "@User", User)
            cmd.CommandText = "UPDATE Hex_Newsletters SET N_Title='" & Title.Replace("'", "''") & "', N_Mail=" & OneOrZero(Mail) & ", N_Msg=" & OneOrZero(Msg) & ", N_Forward=@Forward, N_Locked=" & OneOrZero(Locked) & ", N_HTML=" & OneOrZero(HTML) & " WHERE N_ID=@ID AND N_AccNum=@User"
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function
    Public Function CreateNewsletter(ByVal User As String, ByVal Title As String, ByVal Mail As Boolean, ByVal Msg As Boolean, ByVal Forward As String, ByVal Locked As Boolean, ByVal HTML As Boolean) As Boolean
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand()
            Dim ID As String

            AddParameter(cmd, "@User", User)
            AddParameter(cmd, "@Forward", Forward)
            cmd.CommandText = "INSERT INTO Hex_Newsletters (N_Title, N_AccNum, N_Mail, N_Msg, N_Forward, N_Locked, N_HTML) VALUES ('" & Title.Replace("'", "''") & "',@User," & OneOrZero(Mail) & "," & OneOrZero(Msg) & ",@Forward," & OneOrZero(Locked) & "," & OneOrZero(HTML) & ")"
            cmd.ExecuteNonQuery()

            ' The new ID is read back as the largest N_ID for this owner and title, so the newest
            ' of several same-titled letters is taken.
            cmd.CommandText = "SELECT MAX(N_ID) FROM Hex_Newsletters WHERE N_AccNum=@User AND N_Title='" & Title.Replace("'", "''") & "'"
            ID = cmd.ExecuteScalar

            ' New newsletters are pushed to the accounts beneath the owner, and each subscription
            ' copies the newsletter's Mail and Msg flags.
            BuildSubscribers(ID, User, Mail, Msg)

            Return True
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function

    Public Sub GetMyNewsletters(ByVal UserName As String)
        Try
            Dim Sql As String
            ' The LEFT JOIN keeps newsletters without subscribers; their SUMs are NULL, which
            ' NewsletterEntry's swallowed cast leaves as 0. @p0 matches the positional names
            ' GetNewsletters binds.
            Sql = "SELECT N_ID,N_Title, N_Forward, N_Locked, N_HTML, " & _
                "SUM(CAST (S_Mail as Int)) AS MailCount, SUM(CAST (S_Msg as Int)) AS MsgCount " & _
                "FROM Hex_Newsletters LEFT JOIN Hex_Subscriptions ON Hex_Newsletters.N_ID = Hex_Subscriptions.S_ID " & _
                "WHERE N_AccNum=@p0 GROUP BY N_ID, N_Title, N_Forward, N_Locked, N_HTML ORDER BY N_Title"

            GetNewsletters(Sql, UserName)
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Public Sub GetNewsletter(ByVal UserName As String, ByVal ID As String)
        Try
            Dim Sql As String

            ' The SELECT * row has no MailCount or MsgCount, so those stay 0 in the entry.
            Sql = "SELECT * FROM Hex_Newsletters WHERE N_AccNum=@p0 AND N_ID=@p1"
            GetNewsletters(Sql, UserName, ID)
            ' Advances at once so Current* reflect the loaded row; when no row matches, MoveNext
            ' returns False and CurrentItem is unchanged.
            MoveNext()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Public Sub GetSubscriptions(ByVal Username As String, ByVal AboveUser As String)
        Try
            ' Lists the unlocked newsletters owned by AboveUser alongside this user's S_Mail and
            ' S_Msg; S_AccNum IS NULL keeps newsletters that have no subscription rows at all.
            Dim Sql As String = "SELECT * FROM Hex_Newsletters LEFT JOIN Hex_Subscriptions ON Hex_Newsletters.N_ID=Hex_Subscriptions.S_ID " & _
                "WHERE (S_AccNum=@p0 Or S_AccNum IS NULL) AND N_Locked=0 AND N_AccNum=@p1 ORDER BY N_Title"

            GetNewsletters(Sql, Username, AboveUser)
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Public Sub UpdateSubscription(ByVal Username As String, ByVal AboveUser As String, ByVal ID As String, ByVal Mail As Boolean, ByVal Msg As Boolean)
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand()

            AddParameter(cmd, "@Username", Username)
            AddParameter(cmd, "@ID", ID)
            ' Delete and then insert replaces the user's row, so the method works whether or not a
            ' subscription already existed.
            cmd.CommandText = "DELETE FROM Hex_Subscriptions WHERE S_AccNum=@Username AND S_ID=@ID"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "INSERT INTO Hex_Subscriptions (S_AccNum, S_ID, S_Mail, S_Msg) VALUES (@Username,@ID," & OneOrZero(Mail) & "," & OneOrZero(Msg) & ")"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Public Function DeleteNewsletter(ByVal ID As String, ByVal Username As String) As Boolean
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand()
            AddParameter(cmd, "@ID", ID)
            AddParameter(cmd, "@Username", Username)
            cmd.CommandText = "DELETE FROM Hex_Newsletters WHERE N_ID=@ID AND N_AccNum=@Username"
            ' Subscriptions are removed only when the newsletter row was actually deleted, so a
            ' wrong owner deletes nothing and gets False.
            If cmd.ExecuteNonQuery > 0 Then
                cmd.CommandText = "DELETE FROM Hex_Subscriptions WHERE S_ID=@ID"
                cmd.ExecuteNonQuery()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try

    End Function

    Private Sub GetNewsletters(ByVal Sql As String, ByVal ParamArray Values() As Object)
        Dim cmd As SqlCommand = Connection.CreateCommand()

        cmd.CommandText = Sql
        For i As Integer = 0 To Values.Length - 1
            AddParameter(cmd, "@p" & i, Values(i))
        Next

        Dim Reader As IDataReader = cmd.ExecuteReader()

        While Reader.Read
            Items.Enqueue(New NewsletterEntry(CType(Reader, SqlDataReader)))
        End While

        Reader.Close()
    End Sub

    Public Function SendNewsletter(ByVal Username As String, ByVal UserAccessLevel As Integer, ByVal AboveUser As String, ByVal Subject As String, ByVal Body As String, ByVal Ids As String, ByVal Test As Boolean, ByVal HTML As Boolean, Optional ByVal isSub As Boolean = False) As Boolean
        ' The send runs on its own connection, so nested calls and open readers leave the shared
        ' Connection untouched.
        Dim aCn As SqlConnection = Cfg.NewConnection

        Try
            Dim aCmd As SqlCommand
            Dim MailText As String
            Dim FromAddress As String
            Dim FromName As String
            Dim msgText As String
            Dim Newsletter As Main
            Dim MsgId As Integer
            Dim IdText As String

            Try
                aCmd = aCn.CreateCommand
                AddParameter(aCmd, "@Username", Username)

                ' Prepare Messages
                Newsletter = New Main
                Newsletter.Go()
                Newsletter.SetInfo(Username, UserAccessLevel, AboveUser)
                ' Mail and message texts wrap the same Body in separate configured headers and
                ' footers, joined by CRLF.
                MailText = Newsletter.HexSetting("newsletters_header_mail", True, False) & vbCrLf & Body & vbCrLf & Newsletter.HexSetting("newsletters_footer_mail", True, False)
                msgText = Newsletter.HexSetting("newsletters_header_msg", True, False) & vbCrLf & Body & vbCrLf & Newsletter.HexSetting("newsletters_footer_msg", True, False)
                FromAddress = Newsletter.HexSetting("newsletters_mail", True, False)
                FromName = Newsletter.HexSetting("newsletters_name", True, False)

                ' Set To and from adddres 
                If FromAddress Is Nothing Then
                    FromAddress = ""
                End If
                If FromName Is Nothing Then
                    FromName = ""
                End If
                ' With no configured sender address, the AboveUser's SupportContactEmail property
                ' is used, and an empty sender name falls back to the address.
                If FromAddress = "" Then
                    Dim rs As Object = CreateObject("HELM.CUserProperty")
                    FromAddress = rs.SearchEx(AboveUser, "SupportContactEmail")
                End If
                If FromName = "" Then
                    FromName = FromAddress
                End If
                aCmd.CommandText = "INSERT INTO Hex_Messages (M_Subject, M_FromAddress, M_FromName, M_MessageMsg, M_MessageMail, M_AccNum, M_Test, M_HTML) VALUES ('" & Subject.Replace("'", "''") & "','" & FromAddress.Replace("'", "''") & "','" & FromName.Replace("'", "''") & "','" & msgText.Replace("'", "''") & "','" & MailText.Replace("'", "''") & "',@Username, " & OneOrZero(Test) & ", " & OneOrZero(HTML) & ")"
                aCmd.ExecuteNonQuery()
                ' The message ID is taken as the highest M_ID for this account, meaning the row
                ' just inserted.
                aCmd.CommandText = "SELECT MAX(M_ID) FROM Hex_Messages WHERE M_AccNum=@Username"
                MsgId = aCmd.ExecuteScalar

                ' A test send queues one row for the sender with both flags set, then processes
                ' every queued test message in-process through RunSend.
                If Test = True Then
                    aCmd.CommandText = "INSERT INTO Hex_Send (S_MsgID, S_Msg, S_Mail, S_AccNum) VALUES (" & MsgId & ",1,1,@Username)"
                    aCmd.ExecuteNonQuery()

                    ' Create send
                    RunSend(-1, True)
                ElseIf Ids.Trim.Length > 0 Then
                    Dim Parts() As String
                    Dim rs As SqlDataReader
                    Dim nCn As SqlConnection
                    Dim nCmd As SqlCommand
                    Dim l As Integer
                    Dim subAccNum As String

                    ' Builds an SQL list from pipe-separated IDs, e.g. " 12 | 34" becomes
                    ' "(-1,12,34)". Integer.Parse throws on a non-numeric part, which the Catch
                    ' below logs, returning False.
                    IdText = "(-1,"

                    ' Format: 123 | 345 | 567
                    Parts = Ids.Split("|"c)
                    For l = LBound(Parts) To UBound(Parts)
                        Parts(l) = Integer.Parse(Parts(l).Trim).ToString
                    Next
                    IdText &= String.Join(",", Parts) & ")"

                    ' Check User is not trying to sub another users newletter
                    aCmd.CommandText = "SELECT COUNT(*) FROM Hex_Newsletters WHERE N_ID IN " & IdText & " AND (N_AccNum<>@Username OR N_HTML <> " & OneOrZero(HTML) & ")"
                    If aCmd.ExecuteScalar > 0 Then
                        Throw New Exception("Trying to access another users newsletter(s) or wrong format!")
                    End If

                    ' Run subs for newsletters that are being subbed to. A forwarded send (isSub)
                    ' forwards no further and a letter is not forwarded to itself, so letters that
                    ' forward to each other are each sent once.
                    aCmd.CommandText = "SELECT * FROM Hex_Newsletters WHERE N_HTML=" & OneOrZero(HTML) & " AND N_Forward IN " & IdText & " AND N_ID NOT IN " & IdText
                    rs = aCmd.ExecuteReader
                    While Not isSub AndAlso rs.Read
                        subAccNum = rs("N_AccNum")
                        ' Each newsletter that forwards to a selected one is sent as its own
                        ' owner, with AboveUser set to this sender, access level 1 and Test off;
                        ' each nested call stores its own message row and starts the sender
                        ' process.
                        SendNewsletter(subAccNum, 1, Username, Subject, Body, rs("N_ID"), False, HTML, True)
                    End While
                    rs.Close()


                    If HTML Then
                        ' MAX merges a user subscribed to several selected letters into one row,
                        ' e.g. Mail 1 on one and 0 on another gives Mail 1. HTML sends force Msg
                        ' to 0, so they go out by e-mail only.
                        aCmd.CommandText = "SELECT S_AccNum AS AccNum, 0 AS Msg, Max(CAST (S_Mail as Int)) AS Mail, S_AccNum FROM Hex_Subscriptions WHERE S_ID IN " & IdText & " GROUP BY S_AccNum"
                    Else
                        aCmd.CommandText = "SELECT S_AccNum AS AccNum, Max(CAST (S_Msg as Int)) AS Msg, Max(CAST (S_Mail as Int)) AS Mail, S_AccNum FROM Hex_Subscriptions WHERE S_ID IN " & IdText & " GROUP BY S_AccNum"
                    End If
                    rs = aCmd.ExecuteReader

                    ' rs still holds aCn open, so the inserts need another connection.
                    nCn = Cfg.NewConnection
                    nCmd = nCn.CreateCommand

                    While rs.Read
                        ' Add users to send list
                        nCmd.Parameters.Clear()
                        AddParameter(nCmd, "@AccNum", rs("AccNum"))
                        nCmd.CommandText = "INSERT INTO Hex_Send (S_MsgID, S_Msg, S_Mail, S_AccNum) VALUES (" & MsgId & "," & rs("Msg") & "," & rs("Mail") & ",@AccNum)"
                        nCmd.ExecuteNonQuery()
                    End While
                    rs.Close()

                    nCn.Close()
                End If

                aCn.Close()
                ' HexDir is concatenated directly with the file name, so it must end with a path
                ' separator.
                Process.Start(Cfg.HexDir & "newssend.exe")
                Return True
            Catch ex As Exception
                WriteError(ex)
                Return False
            End Try

        Finally
            aCn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Holds one Hex_Messages row while RunSend delivers it; the delivery logs are pipe-separated
    ''' strings written back after every delivery.
    ''' </summary>
    Private Class Message
        Public ID As String
        Public MailText As String
        Public MsgText As String
        Public FromAddress As String
        Public FromName As String
        Public AccNum As String
        Public Subject As String
        Public HTML As Boolean

        Public EMails As String     ' Users that have been successfully e-mailed
        Public Msgs As String       ' Users that have been successfully messaged
        Public isTest As Boolean    ' Is Message a Test
        Public MsgCount As Integer  ' Number of users message has been sent to

        Public Connection As SqlConnection
        Public Obj As HexObj

        ''' <summary>
        ''' Loads the row and counts its pending Hex_Send rows; a message with none is finished at
        ''' once. When no row has this ID, Read returns False and the first field access throws.
        ''' </summary>
        Public Sub New(ByVal Id As String, ByVal Connection As SqlConnection, ByVal Obj As HexObj)
            Me.Connection = Connection
            Me.Obj = Obj

            Dim cmd As SqlCommand = Connection.CreateCommand
            AddParameter(cmd, "@ID", Id)
            cmd.CommandText = "SELECT *, (SELECT COUNT(*) FROM Hex_Send WHERE S_MsgID=M_ID) AS MsgCount FROM Hex_Messages WHERE M_ID=@ID"
            Dim rs As SqlDataReader = cmd.ExecuteReader
            rs.Read()

            Me.ID = rs("M_ID")
            AccNum = rs("M_AccNum")
            FromName = rs("M_FromName")
            FromAddress = rs("M_FromAddress")
            MsgText = rs("M_MessageMsg")
            MailText = rs("M_MessageMail")
            Subject = rs("M_Subject")
            MsgCount = rs("MsgCount")
            EMails = rs("M_LogMail")
            Msgs = rs("M_LogMsg")
            isTest = rs("M_Test")
            HTML = rs("M_HTML")

            rs.Close()

            If MsgCount = 0 Then
                Finish()
            End If
        End Sub

        Public Sub SentMsg(ByVal Username As Object)
            ' Appends with a pipe separator, e.g. "" becomes "u1" and then "u1|u2"; the whole log
            ' is rewritten each time.
            If Msgs.Length > 0 Then
                Msgs &= "|"
            End If
            Msgs += Username

            ' Do not interfere with the current connection if its open
            Dim close As Boolean
            ' GetMessage closes this connection after construction, so it is normally opened here
            ' and closed again afterwards.
            If Connection.State = ConnectionState.Open Then
                close = False
            Else
                close = True
                Connection.Open()
            End If

            Dim cmd As SqlCommand = Connection.CreateCommand
            AddParameter(cmd, "@Log", Msgs)
            AddParameter(cmd, "@ID", ID)
            cmd.CommandText = "UPDATE Hex_Messages SET M_LogMsg = @Log WHERE M_ID=@ID"
            cmd.ExecuteNonQuery()

            If close Then
                Connection.Close()
            End If
        End Sub
        Public Sub SentMail(ByVal Username As Object)
            If EMails.Length > 0 Then
                EMails &= "|"
            End If
            EMails += Username

            ' Do not interfere with the current connection if its open
            Dim close As Boolean
            If Connection.State = ConnectionState.Open Then
                close = False
            Else
                close = True
                Connection.Open()
            End If

            Dim cmd As SqlCommand = Connection.CreateCommand
            AddParameter(cmd, "@Log", EMails)
            AddParameter(cmd, "@ID", ID)
            cmd.CommandText = "UPDATE Hex_Messages SET M_LogMail = @Log WHERE M_ID=@ID"
            cmd.ExecuteNonQuery()

            If close Then
                Connection.Close()
            End If
        End Sub
        ''' <summary>
        ''' Called once for each Hex_Send row processed; when the count from the constructor reaches
        ''' 0, the message is finished.
        ''' </summary>
        Public Sub RemoveCount()
            MsgCount -= 1

            If MsgCount = 0 Then
                Finish()
            End If
        End Sub
        Public Sub Finish()
            ' This Message has finished sending - update the logs and DB
            ' Do not interfere with the current connection if its open
            Dim close As Boolean
            ' Same open-or-reuse rule as SentMsg: a connection that was already open is left open.
            If Connection.State = ConnectionState.Open Then
                close = False
            Else
                close = True
                Connection.Open()
            End If

            Dim cmd As SqlCommand = Connection.CreateCommand
            AddParameter(cmd, "@ID", ID)
            ' Deleting the message row is the only record that it finished; queued Hex_Send rows
            ' are removed separately by RunSend.
            cmd.CommandText = "DELETE FROM Hex_Messages WHERE M_ID=@ID"
            cmd.ExecuteNonQuery()

            If close Then
                Connection.Close()
            End If

            ' Send report to admin
            If Not isTest Then
                Dim HelmUser As Object = CreateObject("HELM.CUser")

                With HelmUser
                    Dim userinfo As Object
                    userinfo = .SearchEx(AccNum)

                    ' Split on an empty log returns one empty element, so the count would be 1;
                    ' the checks below reset it to 0 when the joined text is empty.
                    Dim saMsgs() As String = Split(Msgs, "|")
                    Dim sMsgs As String = String.Join(ControlChars.NewLine, saMsgs)
                    Dim iMsgCount As Integer = saMsgs.Length

                    Dim saMAils() As String = Split(EMails, "|")
                    Dim sEMails As String = String.Join(ControlChars.NewLine, saMAils)
                    Dim iEMailCount As Integer = saMAils.Length

                    If sEMails = "" Then iEMailCount = 0
                    If sMsgs = "" Then iMsgCount = 0

                    Obj.SendEmail(userinfo("PrimaryEMail").value, "", FromAddress, FromName, "Finished Sending Newsletter: " & Subject, "The newsletter you sent has been successfully sent to the people listed below." & vbNewLine & "Subject: " & Subject & vbNewLine & "For User: " & AccNum & vbNewLine & "Sent E-Mails: " & iEMailCount & vbNewLine & "Sent Helm Messages: " & iMsgCount & vbNewLine & vbNewLine & "--- EMAILS ---" & vbNewLine & sEMails & vbNewLine & vbNewLine & "--- HELM MESSAGES ---" & vbNewLine & sMsgs & vbNewLine & vbNewLine & "--- ORIGINAL MESSAGE ---" & vbNewLine & MailText, False)
                End With
            End If
        End Sub
    End Class

    Private Class NewsletterEntry
        ''' <summary>
        ''' Snapshot of one result row, read through the Current* functions of the outer class.
        ''' </summary>
        Private _Title, _Forward, _Id As String
        Private _MailCount As Integer = 0
        Private _MsgCount As Integer = 0
        Private _MailDefault, _Locked, _HTML, _MsgDefault, _SubMail, _SubMsg As Boolean

        Public ReadOnly Property SubMail() As Boolean
            Get
                Return _SubMail
            End Get
        End Property
        Public ReadOnly Property SubMsg() As Boolean
            Get
                Return _SubMsg
            End Get
        End Property
        Public ReadOnly Property Locked() As Boolean
            Get
                Return _Locked
            End Get
        End Property
        Public ReadOnly Property HTML() As Boolean
            Get
                Return _HTML
            End Get
        End Property
        Public ReadOnly Property MailCount() As Integer
            Get
                Return _MailCount
            End Get
        End Property
        Public ReadOnly Property MailDefault() As Integer
            Get
                Return CInt(_MailDefault)
            End Get
        End Property
        Public ReadOnly Property MsgDefault() As Integer
            Get
                Return CInt(_MsgDefault)
            End Get
        End Property
        Public ReadOnly Property MsgCount() As Integer
            Get
                Return _MsgCount
            End Get
        End Property
        Public ReadOnly Property ID() As String
            Get
                Return _Id
            End Get
        End Property
        Public ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property
        Public ReadOnly Property Forward() As String
            Get
                Return _Forward
            End Get
        End Property

        Public Sub New(ByVal Reader As SqlDataReader)
            ' Each optional column has its own Try, so a column absent from the query or a cast
            ' failure on DBNull leaves the default; GetNewsletter's row, for example, keeps both
            ' counts at 0.
            Try
                _MailCount = CInt(Reader.Item("MailCount"))
            Catch
            End Try
            Try
                _MsgCount = CInt(Reader.Item("MsgCount"))
            Catch
            End Try
            Try
                _MsgDefault = CBool(Reader.Item("N_Msg"))
            Catch
            End Try
            Try
                _MailDefault = CBool(Reader.Item("N_Mail"))
            Catch
            End Try
            Try
                _SubMail = CBool(Reader.Item("S_Mail"))
            Catch
            End Try
            Try
                _SubMsg = CBool(Reader.Item("S_Msg"))
            Catch
            End Try
            Try
                _Locked = CBool(Reader.Item("N_Locked"))
            Catch
            End Try
            Try
                _HTML = CBool(Reader.Item("N_HTML"))
            Catch
            End Try

            ' These three columns are read without a Try, so they must be present and non-null in
            ' every query that feeds GetNewsletters.
            _Title = CStr(Reader.Item("N_Title"))
            _Forward = CStr(Reader.Item("N_Forward"))
            _Id = CStr(Reader.Item("N_ID"))
        End Sub
    End Class

    ''' <summary>
    ''' Loads every message with no queued sends through GetMessage; the Message constructor sees a
    ''' count of 0 and finishes each one, deleting it and reporting.
    ''' </summary>
    Public Sub CheckOrphans()
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand()
            Dim rs As SqlDataReader

            cmd.CommandText = "SELECT M_ID FROM Hex_Messages WHERE NOT EXISTS (SELECT * FROM Hex_Send WHERE S_MsgID=M_ID)"
            rs = cmd.ExecuteReader

            While rs.Read
                GetMessage(rs("M_ID"))
            End While

            rs.Close()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached Message when present. A new one gets a fresh connection that is closed
    ''' after construction and reopened by its methods when needed.
    ''' </summary>
    Private Function GetMessage(ByVal Id As String) As Message
        If Messages.Contains(Id) Then
            Return CType(Messages.Item(Id), Message)
        Else
            Dim connection As SqlConnection = Cfg.NewConnection

            GetMessage = New Message(Id, connection, Me)
            Messages.Add(Id, GetMessage)

            connection.Close()
        End If

    End Function

    ''' <summary>
    ''' Number limits the rows processed through TOP; any negative value processes all queued rows.
    ''' </summary>
    Public Function RunSend(ByVal Number As Integer) As Boolean
        Return RunSend(Number, False)
    End Function
    Private Function RunSend(ByVal Number As Integer, ByVal Test As Boolean) As Boolean
        Try
            Dim cmd As SqlCommand = Connection.CreateCommand()
            Dim rs As SqlDataReader
            Dim IDs As String = "0"
            Dim CurrentUser As Object
            Dim SubUser As Object
            Dim UserAccNum As String
            Dim Message As Message
            Dim SecEMail As Object
            Dim MsgText As String
            Dim Where As String

            If Test Then
                Number = -1

                ' Set IDs to include all test messages
                Where = " WHERE S_MsgID IN (0"
                cmd.CommandText = "SELECT * FROM Hex_Messages WHERE M_Test=1"
                rs = cmd.ExecuteReader
                While rs.Read
                    Where += "," & rs("M_ID")
                End While
                rs.Close()
                cmd.CommandText = Where & ")"
            Else
                cmd.CommandText = ""
            End If

            If Number < 0 Then
                cmd.CommandText = "SELECT * FROM Hex_Send" & cmd.CommandText
            Else
                ' A Number of 0 gives TOP 0, so no rows are read and the method returns False.
                cmd.CommandText = "SELECT TOP " & Number & " * FROM Hex_Send" & cmd.CommandText
            End If
            rs = cmd.ExecuteReader
            ' Both COM objects are created once and reused for every row.
            CurrentUser = CreateObject("HELM.CUser")
            SubUser = CreateObject("HELM.CMessage")
            While rs.Read
                Message = GetMessage(rs("S_MsgID"))
                ' Collects each processed S_ID after the seed "0"; all of them are deleted in one
                ' statement after the loop, even when a delivery failed, since per-user errors are
                ' only logged.
                IDs += "," & rs("S_ID")

                UserAccNum = rs("S_AccNum")
                ' Send Essential Mail
                If rs("S_Mail") Then
                    Try
                        With CurrentUser
                            Dim UserInfo As Object
                            UserInfo = .SearchEx(UserAccNum)
                            SecEMail = UserInfo("SecondaryEMail").value
                            If TypeOf (SecEMail) Is DBNull Then SecEMail = ""
                            SendEmail(UserInfo("PrimaryEMail").value, SecEMail, Message.FromAddress, Message.FromName, Message.Subject, Message.MailText, Message.HTML)
                            ' The log entry names both addresses, e.g. "a@x & b@y", or just the
                            ' primary one.
                            If SecEMail.Length > 0 Then SecEMail = " & " & SecEMail
                            Message.SentMail(UserInfo("PrimaryEMail").value & SecEMail)
                            UserInfo.Close()
                        End With
                    Catch ex As Exception
                        WriteError(ex)
                        WriteError(New Exception("Error above thrown at newsletter send stage 1 for user " & UserAccNum))
                    End Try

                End If

                ' Send Helm Message
                If rs("S_Msg") Then
                    Try
                        MsgText = Message.MsgText

                        ' Longer texts are cut to 4900 characters plus a notice, e.g. 6000
                        ' characters become the first 4900 and the suffix.
                        If MsgText.Length > 4900 Then MsgText = MsgText.Substring(0, 4900) & " [Message Truncuated. See E-Mail for full newsletter]"

                        With SubUser
                            ' The message is sent under the sender name and the owner's account,
                            ' expiring one year from now.
                            .SendMessageEx(Message.FromName, Message.AccNum, DateAdd(DateInterval.Year, 1, Now), Message.Subject, MsgText, UserAccNum.Trim, False, False)
                        End With
                        Message.SentMsg(UserAccNum)
                    Catch ex As Exception
                        WriteError(ex)
                        WriteError(New Exception("Error above thrown at newsletter send stage 2 for user " & UserAccNum))
                    End Try
                End If

                ' Runs for every row whatever the delivery outcome, so a message still finishes
                ' after failed deliveries.
                Message.RemoveCount()
            End While
            rs.Close()

            cmd.CommandText = "DELETE FROM Hex_Send WHERE S_ID IN (" & IDs & ")"
            cmd.ExecuteNonQuery()

            ' True means at least one Hex_Send row was processed in this run.
            Return Not IDs.Equals("0")
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function

End Class
