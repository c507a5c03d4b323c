' Stand-in for CDO (Collaboration Data Objects for Windows), which is not on this machine: only
' the members that hex.dll calls. Message.Send delivers the mail over SMTP (System.Net.Mail) to
' the server and port that its Configuration's fields name.
Imports System.Net.Mail

Namespace CDO

    Public Class Configuration
        Private ReadOnly _Fields As New Fields

        Public ReadOnly Property Fields() As Fields
            Get
                Return _Fields
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(ByVal Name As String) As Object
            Get
                Dim Value As Object = Nothing
                Values.TryGetValue(Name, Value)
                Return Value
            End Get
            Set(ByVal Value As Object)
                Values(Name) = Value
            End Set
        End Property

        ''' <summary>
        ''' This is empty here, because fields apply as soon as they are set, whereas CDO keeps
        ''' field changes pending until Update is called.
        ''' </summary>
        Public Sub Update()
        End Sub
    End Class

    Public Class Message
        Private Const Schema As String = "http://schemas.microsoft.com/cdo/configuration/"
        Public From As String
        Public [To] As String
        Public CC As String
        Public Subject As String
        Public TextBody As String
        Public HTMLBody As String
        Public Configuration As Configuration = New Configuration

        Public Sub Send()
            Using Mail As New MailMessage
                Mail.From = Address(From)
                ' Only one address is taken here; CDO also accepts comma-separated lists in To and
                ' CC, which this stub treats as a single address.
                Mail.To.Add(Address([To]))
                If Not String.IsNullOrEmpty(CC) Then Mail.CC.Add(Address(CC))
                Mail.Subject = Subject
                Mail.IsBodyHtml = HTMLBody IsNot Nothing
                Mail.Body = If(HTMLBody, TextBody)
                Dim Server As String = CStr(If(Configuration.Fields(Schema & "smtpserver"), "localhost"))
                Dim Port As Integer = CInt(If(Configuration.Fields(Schema & "smtpserverport"), 25))
                Using Client As New SmtpClient(Server, Port)
                    Dim Timeout As Object = Configuration.Fields(Schema & "smtpconnectiontimeout")
                    If Timeout IsNot Nothing Then Client.Timeout = CInt(Timeout) * 1000
                    Client.Send(Mail)
                End Using
            End Using
        End Sub

        ''' <summary>"address", or "Name<address>" with or without a space, as CDO takes them.</summary>
        Private Shared Function Address(ByVal Text As String) As MailAddress
            Dim Open As Integer = Text.LastIndexOf("<"c)
            If Open < 0 Then Return New MailAddress(Text.Trim)
            Return New MailAddress(Text.Substring(Open + 1).TrimEnd(">"c, " "c), Text.Substring(0, Open).Trim)
        End Function
    End Class

End Namespace
