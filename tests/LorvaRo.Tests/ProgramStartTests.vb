Public Class ProgramStartTests
    <Fact>
    Public Sub HelpPrintsUsageAndExitsZero()
        Dim output As New IO.StringWriter()
        Dim original = Console.Out
        Console.SetOut(output)
        Try
            Assert.Equal(0, Program.Main({"help"}))
        Finally
            Console.SetOut(original)
        End Try
        Assert.Contains("create-project", output.ToString())
    End Sub
End Class
