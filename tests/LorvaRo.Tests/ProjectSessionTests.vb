' Tests project reading and write ownership against a two-file export project that is built fresh
' for each test instance and deleted in Dispose. ReadProject drives the read-project command
' through a JSON input file and captures standard error, so failures can be parsed as JSON just
' like results. The session tests go through DossierApplication and
' HeadlessProjectOperationSessionManager and confirm each holder through ProjectStatusService.
' They check one writer at a time, readers alongside it, and a status that returns to "closed"
' once the write holder is released.
Imports System.IO
Imports System.Text.Json
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation

Public Class ProjectSessionTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own project copy.
    ''' </summary>
    Private ReadOnly _projectPath As String = ExportTestProject.CreateWithTwoFiles()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The project is created inside its own temp folder, so removing the parent removes
        ' everything the test wrote, read.json included.
        TestProjects.DeleteFolder(Path.GetDirectoryName(_projectPath))
    End Sub

    ''' <summary>Runs read-project; output is stdout, or stderr where failures go.</summary>
    Private Function ReadProject(json As String, ByRef output As String) As Integer
        ' The input file is rewritten on every call, so successive calls within one test do not
        ' interfere.
        Dim inputPath = Path.Combine(Path.GetDirectoryName(_projectPath), "read.json")
        File.WriteAllText(inputPath, json)
        Dim errors As New StringWriter()
        Dim original = Console.Error
        ' Console.Error is process-wide, so the original writer is restored in Finally even when
        ' the run throws.
        Console.SetError(errors)
        Try
            Return TestProjects.RunProgram(output, "read-project", "--input", inputPath)
        Finally
            Console.SetError(original)
            ' When the command printed nothing to standard output, the captured error text becomes
            ' the output, so callers parse the error JSON from the same variable.
            If output = String.Empty Then output = errors.ToString()
        End Try
    End Function

    Private Function Status() As ProjectStatusResult
        Return ProjectStatusService.GetStatus(_projectPath)
    End Function

    <Fact>
    Public Sub ReadProjectListsSectionsAndFiltersFiles()
        Dim output As String = Nothing
        Assert.Equal(0, ReadProject("{""projectPath"":" & JsonSerializer.Serialize(_projectPath) & "}", output))
        Dim all = JsonDocument.Parse(output).RootElement
        Dim items = all.GetProperty("items").EnumerateArray().Select(Function(item) item.GetProperty("nodeId").GetString()).ToList()
        ' The section with code 01000 is the one the two files sit under, and its dossierPath is
        ' the prefix checked below.
        Dim letterSection = all.GetProperty("items").EnumerateArray().First(Function(item) item.GetProperty("documentCode").GetString() = "01000")
        Assert.False(String.IsNullOrEmpty(letterSection.GetProperty("nodeId").GetString()))

        Assert.Equal(0, ReadProject("{""projectPath"":" & JsonSerializer.Serialize(_projectPath) & ",""filesOnly"":true}", output))
        Dim files = JsonDocument.Parse(output).RootElement.GetProperty("items").EnumerateArray().ToList()
        ' With filesOnly set, only file items remain, in the same order as
        ' ExportTestProject.Documents.
        Assert.Equal(ExportTestProject.Documents, files.Select(Function(item) item.GetProperty("fileName").GetString()))
        Assert.All(files, Sub(item)
                              ' 64 characters is the length of a SHA-256 digest written as hex.
                              Assert.Equal(64, item.GetProperty("sha256").GetString().Length)
                              Assert.True(item.GetProperty("existsOnDisk").GetBoolean())
                              Assert.StartsWith(letterSection.GetProperty("dossierPath").GetString() & "/", item.GetProperty("dossierPath").GetString())
                          End Sub)

        Assert.Equal(0, ReadProject("{""projectPath"":" & JsonSerializer.Serialize(_projectPath) & ",""offset"":1,""limit"":2}", output))
        Dim page = JsonDocument.Parse(output).RootElement
        ' totalCount counts every item before paging. Offset 1 with limit 2 therefore keeps the
        ' full count while returning only the second and third node ids.
        Assert.Equal(items.Count, page.GetProperty("totalCount").GetInt32())
        Assert.Equal(items.Skip(1).Take(2), page.GetProperty("items").EnumerateArray().Select(Function(item) item.GetProperty("nodeId").GetString()))

        Assert.Equal(0, ReadProject("{""projectPath"":" & JsonSerializer.Serialize(_projectPath) & ",""search"":""quality summary""}", output))
        Assert.Equal(1, JsonDocument.Parse(output).RootElement.GetProperty("totalCount").GetInt32())

        ' The command returns exit code 4 for a zero limit, for depth 1 and for a missing project.
        ' The missing project also produces an error object with code PROJECT_NOT_FOUND.
        Assert.Equal(4, ReadProject("{""projectPath"":" & JsonSerializer.Serialize(_projectPath) & ",""limit"":0}", output))
        Assert.Equal(4, ReadProject("{""projectPath"":" & JsonSerializer.Serialize(_projectPath) & ",""depth"":1}", output))
        Assert.Equal(4, ReadProject("{""projectPath"":" & JsonSerializer.Serialize(_projectPath & "-missing") & "}", output))
        Assert.Equal("PROJECT_NOT_FOUND", JsonDocument.Parse(output).RootElement.GetProperty("error").GetProperty("code").GetString())
    End Sub

    <Fact>
    Public Sub WriteSessionHoldsProjectUntilClosed()
        Using application As New DossierApplication(AppContext.BaseDirectory)
            Dim writer = application.OpenProject(New OpenProjectRequest With {.ProjectPath = _projectPath, .ReadOnly = False})
            Assert.True(writer.Result.Success)
            Dim writerId = writer.Result.Session.SessionId
            ' Opening for write shows in the status with the writer's session id as owner.
            Assert.Equal("open-write", Status().State)
            Assert.Equal(writerId, Status().Owner.SessionId)

            ' A second writer on the same project is refused as a conflict while the first one is
            ' open.
            Dim second = application.OpenProject(New OpenProjectRequest With {.ProjectPath = _projectPath, .ReadOnly = False})
            Assert.Equal("PROJECT_OPEN_FOR_WRITE", second.Result.ErrorInfo.Code)
            Assert.Equal(DossierApplicationOutcome.Conflict, second.Outcome)

            ' A reader still opens the saved database, and cannot save.
            Dim reader = application.OpenProject(New OpenProjectRequest With {.ProjectPath = _projectPath})
            Assert.Equal(writer.Result.Properties.ProjectGuid, reader.Result.Session.ProjectGuid)
            Dim refused = application.SaveProject(New SaveProjectRequest With {.SessionId = reader.Result.Session.SessionId})
            Assert.Equal("SESSION_READ_ONLY", refused.Result.ErrorInfo.Code)
            Assert.True(application.SaveProject(New SaveProjectRequest With {.SessionId = writerId}).Result.Success)

            ' Closing is idempotent: the first close reports AlreadyClosed False and the second
            ' reports True.
            Assert.False(application.CloseProjectSession(New CloseProjectSessionRequest With {.SessionId = writerId}).Result.AlreadyClosed)
            Assert.True(application.CloseProjectSession(New CloseProjectSessionRequest With {.SessionId = writerId}).Result.AlreadyClosed)
            Assert.Equal("closed", Status().State)
            ' After the writer closes, only the read-only session is still listed. Disposing the
            ' application ends it.
            Assert.Single(application.GetProjectSessions().Result.Sessions)
        End Using
    End Sub

    <Fact>
    Public Sub ExclusiveOperationKeepsOtherWritersOutUntilDisposed()
        Dim context = DossierOperationContext.Create(DossierOperationKind.RegulatoryExport)
        ' The exclusive headless session takes the same write lock a desktop writer would, which
        ' is why the status reads "open-write".
        Dim session = HeadlessProjectOperationSessionManager.AcquireExclusive(context, _projectPath)
        Try
            Assert.Contains(HeadlessProjectOperationSessionManager.GetActiveSessions(), Function(s) s.SessionId = session.SessionId)
            Assert.Equal("open-write", Status().State)
            ' A second headless operation and a desktop writer both see lock contention.
            Dim second = Assert.ThrowsAny(Of IOException)(Function() HeadlessProjectOperationSessionManager.AcquireExclusive(context, _projectPath))
            Assert.Equal(ProjectWriteLockFailureKind.Contention, ProjectWriteLockErrorPolicy.ClassifyProjectWriteLockFailure(second))
            ' The desktop lease is taken on the TRANS path inside the project, and its failure
            ' must classify as file lock contention.
            Dim desktop = Assert.ThrowsAny(Of IOException)(Function() ProjectWriteSessionLease.Acquire(Path.Combine(_projectPath, "TRANS")))
            Assert.True(FileLockErrorPolicy.IsFileLockContention(desktop))
        Finally
            ' Dispose in Finally releases the lock even if an assertion above fails, so the folder
            ' can be deleted afterwards.
            session.Dispose()
        End Try

        Assert.DoesNotContain(HeadlessProjectOperationSessionManager.GetActiveSessions(), Function(s) s.SessionId = session.SessionId)
        Assert.Equal("closed", Status().State)
    End Sub
End Class
