''' <summary>
''' Sends support requests through the Misc component to the Mailbox listener and checks how the
''' recipient is chosen. A support_mail setting on the account above wins; without one, that
''' account's SupportContactEmail property is used. The sender is the requesting account's primary
''' email, and the mail carries its name, subject and domain.
''' </summary>
Public Class MiscSupportTests
    Public Sub New()
        Host.Licence()
    End Sub

    <Fact>
    Public Sub SupportRequestsGoToTheSettingOrElseTheAccountAbove()
        Dim Mail As New Mailbox
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel, PrimaryEmail) VALUES ('muser',2,'muser@example.com')")
        Host.Exec("INSERT INTO UserProperty (AccountNumber, PropertyName, PropertyValue) VALUES ('mres2','SupportContactEmail','contact@mres2.example')")
        Host.Exec("INSERT INTO Hex_Settings (S_AccNum, S_ID, S_Value) VALUES ('mres1','support_mail','help@mres1.example')")
        Dim Misc As Object = CreateObject("NorleVio.Hex.Misc")
        Assert.True(Misc.RequestSupport("muser", 2, "mres1", "muser.example", "Broken", "It is broken"))
        Assert.True(Misc.RequestSupport("muser", 2, "mres2", "muser.example", "Still", "Still broken"))
        ' Mailbox serves one connection at a time, so the two messages arrive in send order.
        Dim Received As List(Of String) = Mail.WaitFor(2)
        Assert.Contains("To: help@mres1.example", Received(0))
        Assert.Contains("Subject: Support Request from muser: Broken", Received(0))
        Assert.Contains("From: muser@example.com", Received(0))
        Assert.Contains("Domain Name: muser.example", Received(0))
        Assert.Contains("To: contact@mres2.example", Received(1))
    End Sub
End Class
