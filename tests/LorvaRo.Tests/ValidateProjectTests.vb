' Exercises project validation, both through DossierApplication.Validate and through the validate
' and export commands run by Program.Main. Each test builds a fresh project in its own temp folder
' and breaks it in one way: an edited or deleted document file, a rewritten database row, a held
' writer lease, or a missing folder. It then checks the findings, outcome or exit code, and
' deletes the temp parent folder in Finally. The Validate helper opens and disposes a
' DossierApplication on every call, so repeated validations within one test read the current state
' on disk.
Imports System.Data.SQLite
Imports System.IO
Imports LorvaRo
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation

Public Class ValidateProjectTests
    ''' <summary>
    ''' Returning inside the Using block still disposes the application once Validate has produced
    ''' its result.
    ''' </summary>
    Private Shared Function Validate(projectPath As String, Optional checkHashes As Boolean = True) As DossierApplicationCall(Of ProjectValidationResult)
        Using application As New DossierApplication(AppContext.BaseDirectory)
            Return application.Validate(New ProjectValidationRequest With {.ProjectPath = projectPath, .CheckFileHashes = checkHashes})
        End Using
    End Function

    <Fact>
    Public Sub ValidateChecksEveryFileAndNamesTheBrokenOne()
        Dim projectPath = CreateWithTwoFiles()
        ' root is the project's temp parent folder, so deleting it removes everything the test
        ' created, including any export output.
        Dim root = Path.GetDirectoryName(projectPath)
        Try
            Dim clean = Validate(projectPath)
            Assert.Equal(DossierApplicationOutcome.Success, clean.Outcome)
            Assert.True(clean.Result.Valid, String.Join("; ", clean.Result.Findings.Select(Function(item) item.Kind & ": " & item.Details)))
            Assert.True(clean.Result.DatabaseValid)
            Assert.True(clean.Result.FileHashesChecked)
            Assert.Equal(2, clean.Result.CheckedFileCount)
            Assert.Equal(2, clean.Result.VerifiedFileCount)

            ' Appending text changes the first file's hash but leaves the file present, while
            ' deleting the second file produces a missing file. With both files broken,
            ' VerifiedFileCount falls from 2 to 0.
            File.AppendAllText(DocumentPath(projectPath, Documents(0)), "changed")
            File.Delete(DocumentPath(projectPath, Documents(1)))
            Dim broken = Validate(projectPath)
            ' Success stays true for an invalid project, because a completed validation run is
            ' reported separately from the project passing it.
            Assert.True(broken.Result.Success)
            Assert.False(broken.Result.Valid)
            Assert.Equal(0, broken.Result.VerifiedFileCount)
            Assert.Contains(broken.Result.Findings, Function(item) item.Kind = "hash-mismatch" AndAlso item.FileName = Documents(0) AndAlso item.Severity = "error")
            Assert.Contains(broken.Result.Findings, Function(item) item.Kind = "missing-file" AndAlso item.FileName = Documents(1))

            ' With hashing off, the edited file goes unnoticed but the deleted one is still
            ' reported, so file existence is checked independently of hashes.
            Dim skipped = Validate(projectPath, False)
            Assert.False(skipped.Result.FileHashesChecked)
            Assert.Equal(0, skipped.Result.VerifiedFileCount)
            Assert.DoesNotContain(skipped.Result.Findings, Function(item) item.Kind = "hash-mismatch")
            Assert.Contains(skipped.Result.Findings, Function(item) item.Kind = "missing-file" AndAlso item.FileName = Documents(1))
        Finally
            DeleteFolder(root)
        End Try
    End Sub

    ''' <summary>
    ''' The second document's row is changed: its path leaves the project (an error), or it takes the
    ''' first document's file and hashes (the same content twice is only a warning).
    ''' </summary>
    <Theory>
    <InlineData("FilePath='..\outside.pdf'", "external-file-path", False)>
    <InlineData("(FilePath, MD5LikeHash, Md5Hash, Sha1Hash, Sha256Hash)=(SELECT FilePath, MD5LikeHash, Md5Hash, Sha1Hash, Sha256Hash FROM TreeNodeData WHERE FileName='Cover letter.pdf')", "duplicate-content", True)>
    Public Sub ValidateJudgesStoredPathsAndContent(assignment As String, kind As String, valid As Boolean)
        Dim projectPath = CreateWithTwoFiles()
        Try
            Dim databasePath = Path.Combine(projectPath, "PRSYS", "ProjectDB.db")
            Using workspace As New ProjectDatabaseWorkspace()
                ' The assignment from InlineData is spliced into the SQL text, and exactly one row
                ' must be updated, which confirms that the WHERE clause matched the second
                ' document.
                Using command As New SQLiteCommand("UPDATE TreeNodeData SET " & assignment & " WHERE FileName='Quality summary.pdf';", workspace.Load(databasePath))
                    Assert.Equal(1, command.ExecuteNonQuery())
                End Using
                ' Saving back to the same path writes the edited database over the project's file
                ' before validation reads it.
                workspace.Save(databasePath, databasePath)
            End Using
            Dim validated = Validate(projectPath)
            Assert.True(validated.Result.Success)
            Assert.Equal(valid, validated.Result.Valid)
            Assert.Contains(validated.Result.Findings, Function(item) item.Kind = kind AndAlso item.FileName = Documents(1))
        Finally
            DeleteFolder(Path.GetDirectoryName(projectPath))
        End Try
    End Sub

    ''' <summary>A stand-in desktop holds the project's writer lease.</summary>
    <Theory>
    <InlineData("validate")>
    <InlineData("export")>
    Public Sub CommandIsRefusedWhileTheDesktopWrites(command As String)
        Dim projectPath = CreateWithTwoFiles()
        Dim root = Path.GetDirectoryName(projectPath)
        Try
            Directory.CreateDirectory(Path.Combine(projectPath, "TRANS"))
            ' The lease on TRANS is held while the command runs, so both commands must fail with
            ' exit code 3 and the PROJECT_OPEN_FOR_WRITE code.
            Using desktop = ProjectWriteSessionLease.Acquire(Path.Combine(projectPath, "TRANS"))
                Dim errorOutput As String = Nothing
                Dim args = If(command = "validate",
                              {"validate", "--path", projectPath},
                              {"export", "--path", projectPath, "--sequence", "0", "--output-dir", root})
                Assert.Equal(3, RunProgramFailure(errorOutput, args))
                Assert.Contains("""PROJECT_OPEN_FOR_WRITE""", errorOutput)
            End Using
            ' root was the export output directory, so finding no zip there shows that the refused
            ' export wrote nothing.
            Assert.Empty(Directory.GetFiles(root, "*.zip"))
        Finally
            DeleteFolder(root)
        End Try
    End Sub

    <Fact>
    Public Sub ValidateCommandReportsAMissingProject()
        Dim root = NewTempFolder()
        Try
            Dim errorOutput As String = Nothing
            ' A nonexistent path gives exit code 2, which is distinct from the 3 returned for a
            ' held write lease.
            Assert.Equal(2, RunProgramFailure(errorOutput, "validate", "--path", Path.Combine(root, "missing")))
            Assert.Contains("""PROJECT_NOT_FOUND""", errorOutput)
        Finally
            DeleteFolder(root)
        End Try
    End Sub
End Class
