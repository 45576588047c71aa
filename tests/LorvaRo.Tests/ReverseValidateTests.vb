' Exports a dossier, then checks the reverse-validate command and service against the exported
' zip. It expects a full match first, then a hash mismatch after one stored project file is
' changed, then a refusal when the project GUID does not match.
Imports System.IO
Imports System.Text.Json
Imports LorvaRo.Automation

Public Class ReverseValidateTests
    <Fact>
    Public Sub ExportedZipMatchesUntilAProjectFileChanges()
        Using dossier = ExportedDossier.Create()
            Dim input = Path.Combine(Path.GetDirectoryName(dossier.ProjectPath), "reverse.json")
            File.WriteAllText(input, JsonSerializer.Serialize(New RegulatoryReverseValidationRequest With {
                .ProjectPath = dossier.ProjectPath, .ProjectGuid = dossier.ProjectGuid, .SourcePath = dossier.ZipPath}, AutomationContract.CreateJsonSerializerOptions()))
            Dim output As String = Nothing
            Assert.Equal(0, TestProjects.RunProgram(output, "reverse-validate", "--input", input))
            Dim report = JsonDocument.Parse(output).RootElement
            Assert.True(report.GetProperty("matches").GetBoolean(), output)
            Assert.Equal(2, report.GetProperty("expectedDocumentCount").GetInt32())
            Assert.Equal(2, report.GetProperty("matchedDocumentCount").GetInt32())

            Dim stored = EditTestData.ReadTree(dossier.ProjectPath)(dossier.NodeIds(0))("FilePath")
            ' Appending text changes the stored file's hash while the zip stays as it was
            ' exported.
            File.AppendAllText(EditTestData.StoredFile(dossier.ProjectPath, stored), "changed")
            Dim changed = RegulatoryReverseValidationService.Validate(New RegulatoryReverseValidationRequest With {
                .ProjectPath = dossier.ProjectPath, .ProjectGuid = dossier.ProjectGuid, .SourcePath = dossier.ZipPath}, AppContext.BaseDirectory)
            ' A content difference still counts as a successful run. Success stays True while
            ' Matches turns False, only one of the two documents counts as matched, and a
            ' difference names the first document id.
            Assert.True(changed.Success)
            Assert.False(changed.Matches)
            Assert.Equal(1, changed.MatchedDocumentCount)
            Assert.Contains(changed.Differences, Function(difference) difference.Contains(dossier.DocIds(0)) AndAlso difference.Contains("file hash"))

            Dim wrongGuid = RegulatoryReverseValidationService.Validate(New RegulatoryReverseValidationRequest With {
                .ProjectPath = dossier.ProjectPath, .ProjectGuid = Guid.NewGuid().ToString(), .SourcePath = dossier.ZipPath}, AppContext.BaseDirectory)
            ' A GUID mismatch is a failure of the run itself, not a difference.
            Assert.False(wrongGuid.Success)
            Assert.Equal("PROJECT_GUID_MISMATCH", wrongGuid.ErrorInfo.Code)
        End Using
    End Sub
End Class
