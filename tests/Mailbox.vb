Imports System.Net.Sockets

''' <summary>
''' A small SMTP listener on 127.0.0.1 that keeps each message it receives; the panel's
''' SystemSettings point hex.dll's mail at it.
''' </summary>
Public Class Mailbox
    ''' <summary>
    ''' Holds each DATA body as one string with its lines joined by newlines; Serve and WaitFor
    ''' share it under SyncLock Messages.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Port 0 lets the system pick a free port, which the constructor reads back.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(Net.IPAddress.Loopback, 0)

    Public Sub New()
        Listener.Start()
        ' The port is known only after Start. Writing it to the registry is what sends the tested
        ' code's mail here.
        Host.SetRegistry("SOFTWARE\WebHostAutomation\Helm\SystemSettings", "SMTPServerPort", CStr(CType(Listener.LocalEndpoint, Net.IPEndPoint).Port))
        Dim Worker As New Threading.Thread(AddressOf Serve)
        ' A background thread does not keep the test process alive while Serve's endless loop
        ' waits.
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    ''' <summary>
    ''' Serves one client at a time and never returns; a session ends on QUIT or when the client
    ''' closes the stream.
    ''' </summary>
    Private Sub Serve()
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream(), Reader As New StreamReader(Stream), Writer As New StreamWriter(Stream)
                Writer.NewLine = vbCrLf
                Writer.AutoFlush = True
                Writer.WriteLine("220 localhost")
                Do
                    Dim Line As String = Reader.ReadLine()
                    If Line Is Nothing OrElse Line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then Exit Do
                    If Line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                        Writer.WriteLine("354 go ahead")
                        Dim Text As New Text.StringBuilder
                        Do
                            Line = Reader.ReadLine()
                            ' A line holding only a dot ends the body and is not stored.
                            If Line = "." Then Exit Do
                            Text.AppendLine(Line)
                        Loop
                        SyncLock Messages
                            Messages.Add(Text.ToString)
                        End SyncLock
                    End If
                    ' Every command other than QUIT, and the end of each body, gets 250 OK.
                    Writer.WriteLine("250 OK")
                Loop
                Writer.WriteLine("221 bye")
            End Using
        Loop
    End Sub

    ''' <summary>Waits until Count messages have come, or ten seconds.</summary>
    Public Function WaitFor(ByVal Count As Integer) As List(Of String)
        For I As Integer = 1 To 100
            SyncLock Messages
                ' A copy is returned, so the caller can read it while Serve keeps adding.
                If Messages.Count >= Count Then Return New List(Of String)(Messages)
            End SyncLock
            Threading.Thread.Sleep(100)
        Next
        ' On time-out whatever arrived is returned, even if fewer than Count; callers assert the
        ' number themselves.
        Return New List(Of String)(Messages)
    End Function
End Class
