''' <summary>
''' Covers the newsletter component from creation to delivery. CreateNewsletter subscribes the
''' owner's users, and SendNewsletter queues the send in Hex_Send and Hex_Messages. Host.NewsSend
''' then delivers it, mailing and messaging subscribers and reporting to the owner. Get calls load
''' rows that MoveNext and the Current accessors read. A newsletter can name another as its forward,
''' so one send reaches both sets of subscribers, with each owner queued once even when two letters
''' forward to each other.
''' </summary>
Public Class NewsletterTests
    Public Sub New()
        Host.Licence()
    End Sub

    Private Shared Function Latest(ByVal Owner As String) As String
        ' MAX(N_ID) gives an owner's newest newsletter Id, returned as a string for the component
        ' calls.
        Return CStr(Host.Scalar("SELECT MAX(N_ID) FROM Hex_Newsletters WHERE N_AccNum=@p0", Owner))
    End Function

    <Fact>
    Public Sub NewslettersAreCreatedListedEditedAndDeleted()
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, ResellerAccountNumber) VALUES ('nres',1,'ADMIN'),('nuser1',2,'nres'),('nuser2',2,'nres')")
        Dim Letters As Object = CreateObject("NorleVio.Hex.Newsletter")
        ' The flags after the title are mail default, message default, forward target, locked and
        ' HTML, as the edit below shows; "0" means no forward.
        Assert.True(Letters.CreateNewsletter("nres", "Weekly", True, False, "0", False, False))
        Dim Id As String = Latest("nres")
        Assert.True(Letters.NewsletterExists("nres", "Weekly"))
        Assert.False(Letters.NewsletterExists("nres", "Monthly"))

        Letters.GetMyNewsletters("nres")
        Assert.Equal(1, Letters.Count())
        Assert.True(Letters.MoveNext())
        Assert.Equal("Weekly", Letters.CurrentTitle())
        ' Both users under nres were subscribed by mail on creation, and none by message, since
        ' that default was false.
        Assert.Equal(2, Letters.CurrentMailCount())
        Assert.Equal(0, Letters.CurrentMsgCount())
        Assert.Equal("0", Letters.CurrentForward())

        Letters.GetSubscriptions("nuser1", "nres")
        Assert.True(Letters.MoveNext())
        Assert.True(Letters.CurrentSubMail())
        Assert.False(Letters.CurrentSubMsg())
        ' The arguments after the Id are mail and message, stored as False|True.
        Letters.UpdateSubscription("nuser1", "nres", Id, False, True)
        Assert.Equal(New String() {"False|True"}, Host.Column("SELECT CASE S_Mail WHEN 1 THEN 'True' ELSE 'False' END || '|' || CASE S_Msg WHEN 1 THEN 'True' ELSE 'False' END FROM Hex_Subscriptions WHERE S_AccNum='nuser1'"))

        Assert.True(Letters.EditNewsletter(Id, "nres", "Weekly News", False, True, "0", True, True))
        Letters.GetNewsletter("nres", Id)
        Assert.Equal("Weekly News", Letters.CurrentTitle())
        ' Defaults come back as integers: -1 for true and 0 for false.
        Assert.Equal(-1, Letters.CurrentMsgDefault())
        Assert.Equal(0, Letters.CurrentMailDefault())
        Assert.True(Letters.CurrentLocked())
        Assert.True(Letters.CurrentHTML())
        Letters.GetSubscriptions("nuser1", "nres")
        ' After the edit, nuser1's subscription list is empty.
        Assert.False(Letters.MoveNext())

        ' Only the owner can delete, and deletion also removes the letter's subscriptions.
        Assert.False(Letters.DeleteNewsletter(Id, "nuser1"))
        Assert.True(Letters.DeleteNewsletter(Id, "nres"))
        Assert.Equal(0, CInt(Host.Scalar("SELECT COUNT(*) FROM Hex_Subscriptions WHERE S_ID=@p0", Id)))
        Letters.Close()
    End Sub

    <Fact>
    Public Sub ASendIsQueuedAndNewssendDeliversMailMessagesAndTheReport()
        Dim Mail As New Mailbox
        ' sres has two users, suser1 also with a secondary address; fres has one user, fuser.
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, ResellerAccountNumber, PrimaryEmail, SecondaryEmail) VALUES ('sres',1,'ADMIN','sres@example.com',NULL),('suser1',2,'sres','u1@example.com','u1b@example.com'),('suser2',2,'sres','u2@example.com',NULL),('fres',1,'ADMIN','fres@example.com',NULL),('fuser',2,'fres','fu@example.com',NULL)")
        Host.Exec("INSERT INTO Hex_Settings (S_AccNum, S_ID, S_Value) VALUES ('sres','newsletters_mail','news@sres.example'),('sres','newsletters_name','Sres News')")
        Host.Exec("INSERT INTO UserProperty (AccountNumber, PropertyName, PropertyValue) VALUES ('sres','SupportContactEmail','support@sres.example')")
        Dim Letters As Object = CreateObject("NorleVio.Hex.Newsletter")
        Letters.CreateNewsletter("sres", "Letter", True, True, "0", False, False)
        Dim Id As String = Latest("sres")
        ' fres's letter names sres's letter as its forward, which is how fuser receives sres's
        ' send below.
        Letters.CreateNewsletter("fres", "Forwarded", True, False, Id, False, False)

        Dim Mark As Long = Host.ErrorMark()
        Assert.True(Letters.SendNewsletter("sres", 1, "ADMIN", "Hello", "The body", Id, False, False))
        ' The send is only queued at this point; three rows wait in Hex_Send.
        Assert.Equal(3, CInt(Host.Scalar("SELECT COUNT(*) FROM Hex_Send")))
        ' newssend.exe is started from the hex folder; in its own process it meets the licence
        ' check (logged), so its delivery runs here, behind the check.
        For I As Integer = 1 To 100
            If Host.ErrorsSince(Mark).Contains("Unlicenced") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("Unlicenced", Host.ErrorsSince(Mark))
        ' Runs the delivery in this process after the wait above.
        Host.NewsSend()
        Dim Received As List(Of String) = Mail.WaitFor(5)
        Assert.Equal(5, Received.Count)
        ' suser1's secondary address is copied as Cc.
        Assert.Single(Received.FindAll(Function(M) M.Contains("To: u1@example.com") AndAlso M.Contains("Cc: u1b@example.com") AndAlso M.Contains("Subject: Hello")))
        ' fuser's mail carries sres's support address, that of the owner whose letter was sent.
        Assert.Single(Received.FindAll(Function(M) M.Contains("To: fu@example.com") AndAlso M.Contains("<support@sres.example>")))
        Dim Report As String = Received.Find(Function(M) M.Contains("To: sres@example.com"))
        Assert.Contains("Finished Sending Newsletter: Hello", Report)
        Assert.Contains("Sent E-Mails: 2", Report)
        Assert.Contains("Sent Helm Messages: 2", Report)
        ' Messages go only to sres's users, because fres's letter was created with message
        ' delivery off.
        Assert.Equal(New String() {"suser1", "suser2"}, Host.Column("SELECT ToAccount FROM Message WHERE Subject='Hello' ORDER BY ToAccount"))
        ' Delivery empties both queue tables.
        Assert.Equal(0, CInt(Host.Scalar("SELECT COUNT(*) FROM Hex_Send")))
        Assert.Equal(0, CInt(Host.Scalar("SELECT COUNT(*) FROM Hex_Messages")))

        ' A newsletter of another owner is refused.
        Assert.False(Letters.SendNewsletter("sres", 1, "ADMIN", "Theirs", "x", Latest("fres"), False, False))
        ' The last flag asks for HTML; this letter was created without it, and the send is
        ' refused.
        Assert.False(Letters.SendNewsletter("sres", 1, "ADMIN", "As HTML", "x", Id, False, True))
        ' The trial flag with no Id sends one mail to the sender's own address.
        Assert.True(Letters.SendNewsletter("sres", 1, "ADMIN", "Trial", "x", "", True, False))
        Assert.Contains("Subject: Trial", Mail.WaitFor(6)(5))
        Assert.Contains("To: sres@example.com", Mail.Messages(5))
        ' Two letters that forward to each other are each sent once.
        Letters.EditNewsletter(Id, "sres", "Letter", True, True, Latest("fres"), False, False)
        ' Each letter forwards to the other, yet each owner gets exactly one queued message.
        Assert.True(Letters.SendNewsletter("sres", 1, "ADMIN", "Circle", "x", Id, False, False))
        Assert.Equal(New String() {"fres", "sres"}, Host.Column("SELECT M_AccNum FROM Hex_Messages WHERE M_Subject='Circle' ORDER BY M_AccNum"))
        Letters.Close()
    End Sub

    <Fact>
    Public Sub CheckOrphansFinishesAMessageWithNothingLeftToSend()
        Dim Mail As New Mailbox
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, PrimaryEmail) VALUES ('ores',1,'ores@example.com')")
        ' A message row with nothing queued for it in Hex_Send.
        Host.Exec("INSERT INTO Hex_Messages (M_Subject, M_FromAddress, M_FromName, M_MessageMsg, M_MessageMail, M_AccNum, M_LogMail) VALUES ('Orphan','news@example.com','News','m','mail text','ores','a@example.com')")
        Dim Letters As Object = CreateObject("NorleVio.Hex.Newsletter")
        ' The orphan is finished at once: its row is deleted and a report is mailed.
        Letters.CheckOrphans()
        Assert.Equal(0, CInt(Host.Scalar("SELECT COUNT(*) FROM Hex_Messages WHERE M_Subject='Orphan'")))
        Dim Report As String = Mail.WaitFor(1)(0)
        Assert.Contains("Sent E-Mails: 1", Report)
        Assert.Contains("Sent Helm Messages: 0", Report)
    End Sub

    <Fact>
    Public Sub UpdateNewslettersSubscribesActiveAccountsAndDropsThoseThatLeft()
        ' The three accounts have statuses 0 for the reseller, 3 for uuser and 2 for ugone.
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, ResellerAccountNumber, AccountStatus) VALUES ('ures',1,'ADMIN',0),('uuser',2,'ures',3),('ugone',2,'ures',2)")
        Host.Exec("INSERT INTO Hex_Newsletters (N_Title, N_AccNum, N_Mail, N_Msg) VALUES ('Ures news','ures',1,0)")
        Host.Exec("INSERT INTO Hex_Users (U_AccNum, U_Newsletters) VALUES ('uuser',0),('ugone',1)")
        Host.Exec("INSERT INTO Hex_Subscriptions (S_ID, S_AccNum, S_Mail, S_Msg) VALUES (999,'ugone',1,1)")
        ' uuser is subscribed to ures's letter and flagged as subscribed; ugone loses every
        ' subscription, including Id 999, and its flag is cleared.
        CreateObject("NorleVio.Hex.SystemFunctions").UpdateNewsletters()
        Assert.Equal(New String() {Latest("ures")}, Host.Column("SELECT S_ID FROM Hex_Subscriptions WHERE S_AccNum='uuser'"))
        Assert.Empty(Host.Column("SELECT S_ID FROM Hex_Subscriptions WHERE S_AccNum='ugone'"))
        ' Descending order puts uuser first.
        Assert.Equal(New String() {"True", "False"}, Host.Column("SELECT CASE U_Newsletters WHEN 1 THEN 'True' ELSE 'False' END FROM Hex_Users WHERE U_AccNum IN ('uuser','ugone') ORDER BY U_AccNum DESC"))
    End Sub
End Class
