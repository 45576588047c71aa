' Exercises project creation through DossierApplication.CreateProject and through the program's
' command line, then reads the result back with the status command. The tests cover the properties
' status reports for a new project and a folder path that contains a semicolon. They also cover
' replay and conflict by request id, refusal of a non-empty target folder, and a bad argument that
' must be rejected before anything is written. Each test works in a temp folder that it deletes in
' Finally.
Imports System.IO
Imports System.Text.Json
Imports LorvaRo.ApplicationServices

Public Class CreateProjectTests
    <Fact>
    Public Sub CreatedProjectIsReportedValidAndClosedByStatus()
        ' Cleanup deletes the parent of the returned project path, not the project path itself.
        Dim projectPath = TestProjects.CreateProject("Paracetamol")
        Try
            Dim output As String = Nothing
            Assert.Equal(0, TestProjects.RunProgram(output, "status", "--path", projectPath))
            Dim status = JsonDocument.Parse(output).RootElement
            Assert.True(status.GetProperty("projectValid").GetBoolean())
            ' A new project is valid and has no open session, so status reports closed.
            Assert.Equal("closed", status.GetProperty("state").GetString())
            Dim properties = status.GetProperty("properties")
            Assert.Equal("Paracetamol", properties.GetProperty("productName").GetString())
            ' Only the product name is passed in; the medicine type and referent country are
            ' checked at the values the new project ends up with.
            Assert.Equal("generic", properties.GetProperty("medicineType").GetString())
            Assert.Equal("KZ", properties.GetProperty("referentCountryCode").GetString())
            Assert.True(Guid.TryParse(properties.GetProperty("projectGuid").GetString(), Nothing))
        Finally
            TestProjects.DeleteFolder(Path.GetDirectoryName(projectPath))
        End Try
    End Sub

    <Fact>
    Public Sub FolderNameWithASemicolonIsCreatedAndRead()
        Dim folder = TestProjects.NewTempFolder()
        ' The semicolon is in a folder name; semicolons also separate the parts of connection
        ' strings, such as the SQLite one used elsewhere in these tests. Both creating and reading
        ' the project through status must handle it.
        Dim projectPath = Path.Combine(folder, "a;b", "project")
        Try
            Using application As New DossierApplication(AppContext.BaseDirectory)
                Dim created = application.CreateProject(TestProjects.NewCreateRequest(projectPath))
                ' Any error details become the assertion message; ?. keeps a successful result
                ' without ErrorInfo from throwing.
                Assert.True(created.Result.Created, created.Result.ErrorInfo?.Details)
            End Using
            Dim output As String = Nothing
            Assert.Equal(0, TestProjects.RunProgram(output, "status", "--path", projectPath))
            Assert.True(JsonDocument.Parse(output).RootElement.GetProperty("projectValid").GetBoolean())
        Finally
            TestProjects.DeleteFolder(folder)
        End Try
    End Sub

    <Fact>
    Public Sub SameRequestIdReplaysAndAnotherConflicts()
        Dim folder = TestProjects.NewTempFolder()
        Dim projectPath = Path.Combine(folder, "project")
        Try
            Using application As New DossierApplication(AppContext.BaseDirectory)
                ' The same path and the same request id make the second call a replay. It returns
                ' the first project's GUID instead of creating the project again.
                Dim first = application.CreateProject(TestProjects.NewCreateRequest(projectPath, requestId:="req-1"))
                Assert.True(first.Result.Created)

                Dim replay = application.CreateProject(TestProjects.NewCreateRequest(projectPath, requestId:="req-1"))
                Assert.True(replay.Result.IdempotentReplay)
                Assert.Equal(first.Result.ProjectGuid, replay.Result.ProjectGuid)

                ' A different request id for an existing project is a Conflict with
                ' PROJECT_ALREADY_EXISTS, not a replay.
                Dim other = application.CreateProject(TestProjects.NewCreateRequest(projectPath, requestId:="req-2"))
                Assert.Equal("PROJECT_ALREADY_EXISTS", other.Result.ErrorInfo.Code)
                Assert.Equal(DossierApplicationOutcome.Conflict, other.Outcome)
            End Using
        Finally
            TestProjects.DeleteFolder(folder)
        End Try
    End Sub

    <Fact>
    Public Sub NonEmptyFolderIsRefusedAndLeftAlone()
        Dim folder = TestProjects.NewTempFolder()
        Try
            File.WriteAllText(Path.Combine(folder, "keep.txt"), "x")
            Using application As New DossierApplication(AppContext.BaseDirectory)
                ' The folder itself is the project path, and it already holds a file.
                Dim refused = application.CreateProject(TestProjects.NewCreateRequest(folder))
                Assert.Equal("DIRECTORY_NOT_EMPTY", refused.Result.ErrorInfo.Code)
                Assert.Equal(DossierApplicationOutcome.Conflict, refused.Outcome)
            End Using
            ' The folder must still contain only keep.txt, so a refused creation writes nothing
            ' into it.
            Assert.Equal({"keep.txt"}, Directory.GetFileSystemEntries(folder).Select(Function(entry) Path.GetFileName(entry)).ToArray())
        Finally
            TestProjects.DeleteFolder(folder)
        End Try
    End Sub

    <Fact>
    Public Sub BadMedicineTypeExitsWithTwoAndCreatesNothing()
        Dim folder = TestProjects.NewTempFolder()
        Dim projectPath = Path.Combine(folder, "project")
        Try
            Dim output As String = Nothing
            ' The bad medicine type gives exit code 2, and afterwards the project folder does not
            ' exist.
            Assert.Equal(2, TestProjects.RunProgram(output, "create-project", "--path", projectPath, "--medicine-type", "nonsense"))
            Assert.False(Directory.Exists(projectPath))
        Finally
            TestProjects.DeleteFolder(folder)
        End Try
    End Sub
End Class
