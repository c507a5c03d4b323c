''' <summary>
''' Checks the tasks cursor: GetTasks loads only the given domain's rows, MoveNext returns -1 while
''' it lands on a row and 0 once it runs past the end, and Count reads 0 after the end.
''' </summary>
Public Class TasksTests
    Public Sub New()
        Host.Licence()
    End Sub

    <Fact>
    Public Sub ADomainsTasksAreWalkedOnce()
        ' Domain 901 gets its own task so the count of 2 shows that the filter on domain 900
        ' holds.
        Host.Exec("INSERT INTO Hex_Tasks (T_DomainId, T_Title, T_Enabled) VALUES (900, 'Backup', 1), (900, 'Stats', 0), (901, 'Other', 1)")
        Dim Tasks As Object = CreateObject("NorleVio.Hex.Tasks")
        Assert.True(Tasks.GetTasks(900))
        Assert.Equal(2, Tasks.Count())
        Assert.Equal(-1, Tasks.MoveNext())
        Assert.Equal("Backup", Tasks.Title())
        Assert.True(Tasks.Enabled())
        Dim FirstId As String = Tasks.Id()
        Assert.Equal(-1, Tasks.MoveNext())
        Assert.Equal("Stats", Tasks.Title())
        Assert.False(Tasks.Enabled())
        Assert.NotEqual(FirstId, Tasks.Id())
        Assert.Equal(0, Tasks.MoveNext())
        Assert.Equal(0, Tasks.Count())
        Tasks.Close()
    End Sub
End Class
