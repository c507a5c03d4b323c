''' <summary>
''' Tests the system maintenance object against a database that Host.Start prepares before each
''' test: rebuilding a dropped table, running a named SQL update script, deduplicating a limit row,
''' and copying new panel accounts and domains into the extension's own tables. Failures that the
''' code logs rather than throws are checked by taking Host.ErrorMark before the call and reading
''' Host.ErrorsSince afterwards.
''' </summary>
Public Class SystemFunctionsTests
    Public Sub New()
        Host.Start()
    End Sub

    <Fact>
    Public Sub CreateDatabaseStructureMakesTheMissingTables()
        ' Only this table is missing, so every other CREATE in the structure script hits a table
        ' that already exists.
        Host.Exec("DROP TABLE Hex_Forwards")
        Dim Functions As Object = CreateObject("NorleVio.Hex.SystemFunctions")
        Dim Mark As Long = Host.ErrorMark()
        Functions.CreateDatabaseStructure()
        Assert.Equal(0, CInt(Host.Scalar("SELECT COUNT(*) FROM Hex_Forwards")))
        ' The "already exists" errors are logged and do not stop the run, which still creates the
        ' dropped table.
        Assert.Contains("already exists", Host.ErrorsSince(Mark))
    End Sub

    <Fact>
    Public Sub DBUpdateRunsTheNamedScriptThenChecksTheLimits()
        ' The script has CRLF line endings and lone GO lines between batches, and DBUpdate is
        ' given the name without ".sql".
        File.WriteAllText(Host.HexDir & "updateToTest.sql", "CREATE TABLE Hex_Probe (" & vbCrLf & " X int)" & vbCrLf & "GO" & vbCrLf & "INSERT INTO Hex_Probe VALUES (7)" & vbCrLf & "GO" & vbCrLf)
        ' The limit is removed so that the check which runs after the script must add it back with
        ' default 0.
        Host.Exec("DELETE FROM LimitProperty WHERE LimitPropertyName='MaxHexWebForwards'")
        Global.NorleVio.Hex.ExternalUpdateCode.ExternalUpdate.DBUpdate("updateToTest")
        Assert.Equal(New String() {"7"}, Host.Column("SELECT X FROM Hex_Probe"))
        Assert.Equal(New String() {"0"}, Host.Column("SELECT LimitPropertyDefault FROM LimitProperty WHERE LimitPropertyName='MaxHexWebForwards'"))

        Dim Mark As Long = Host.ErrorMark()
        CreateObject("NorleVio.Hex.SystemFunctions").UpdateDatabaseStructure("noSuchScript")
        ' The missing script is reported by its file name with ".sql" appended.
        Assert.Contains("noSuchScript.sql", Host.ErrorsSince(Mark))
    End Sub

    <Fact>
    Public Sub CheckLimitsKeepsOneForwardLimit()
        ' Three duplicate rows go in, and after CheckLimits exactly one remains.
        Host.Exec("INSERT INTO LimitProperty (LimitPropertyName, LimitPropertyDefault) VALUES ('MaxHexWebForwards','1'),('MaxHexWebForwards','2'),('MaxHexWebForwards','3')")
        CreateObject("NorleVio.Hex.SystemFunctions").CheckLimits()
        Assert.Single(Host.Column("SELECT LimitPropertyId FROM LimitProperty WHERE LimitPropertyName='MaxHexWebForwards'"))
    End Sub

    <Fact>
    Public Sub UpdateUsersAndDomainsAddWhatThePanelHasNew()
        Host.Exec("INSERT INTO Account (AccountNumber, UserLevel) VALUES ('newuser', 2)")
        Host.Exec("INSERT INTO HostDomain (DomainName, PackageId) VALUES ('updated.example', 5)")
        Dim Functions As Object = CreateObject("NorleVio.Hex.SystemFunctions")
        Functions.UpdateUsers()
        ' The second call checks that a repeat run adds no second row for the same account; the
        ' single-element assertion below depends on this.
        Functions.UpdateUsers()
        Functions.UpdateDomains()
        Assert.Equal(New String() {"newuser"}, Host.Column("SELECT U_AccNum FROM Hex_Users WHERE U_AccNum='newuser'"))
        Assert.Equal(New String() {"5"}, Host.Column("SELECT D_PackageId FROM Hex_Domains WHERE D_DomainName='updated.example'"))
    End Sub
End Class
