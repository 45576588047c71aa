Public Class ProgramStartTests
    <Fact>
    Public Sub HelpPrintsUsageAndExitsZero()
        Dim output As String = Nothing
        Assert.Equal(0, TestProjects.RunProgram(output, "help"))
        Assert.Contains("create-project", output)
    End Sub
End Class
