''' <summary>
''' Late-binds a COM component by ProgID to update the database structure from the given file, then
''' runs its limit check.
''' </summary>
Public Class ExternalUpdate

    Public Shared Sub DBUpdate(ByVal Filename As String)
        Dim _systemFunctions As Object = CreateObject("NorleVio.Hex.SystemFunctions", "")
        _systemFunctions.UpdateDatabaseStructure(Filename)
        _systemFunctions.CheckLimits()
    End Sub

End Class
