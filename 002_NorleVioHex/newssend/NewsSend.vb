''' <summary>
''' Started by Newsletter.SendNewsletter and SystemFunctions.UpdateNewsletters from the hex folder:
''' delivers the queued newsletters, finishing first the messages that have nothing left to send.
''' </summary>
Module NewsSend
    Sub Main()
        Dim Letters As Object = CreateObject("NorleVio.Hex.Newsletter")
        Letters.CheckOrphans()
        Letters.RunSend(-1)
        Letters.Close()
    End Sub
End Module
