' Checks that a ZIP exported from one project imports into a fresh project through an
' import-package change. ExportedDossier builds the source: a project with sequence 0 for KZ, one
' readable PDF in 01000 and one unreadable PDF in 01200, exported to a ZIP, with the document ids
' and node ids of the added files kept. The test imports with a section mapping for the first
' document only. It then checks the document ids, the mapped section, the stored file, the N0
' status, and that a protected sequence refuses a second import.
Imports System.IO
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation

Public Class ImportPackageTests
    <Fact>
    Public Sub ExportedZipImportsIntoNewProjectAsN0WithSameDocIds()
        Dim source = ExportedDossier.Create()
        Dim targetPath = TestProjects.CreateProject()
        Try
            Dim guid = EditTestData.ProjectGuid(targetPath)
            Dim section02300 = EditTestData.Section(targetPath, "02300")
            Using application As New DossierApplication(AppContext.BaseDirectory)
                ' The import is a lambda so that the same request can be sent again later under
                ' another request id, once the sequence is protected.
                Dim import = Function(requestId As String) application.ApplyChanges(New ProjectChangesRequest With {
                    .ProjectPath = targetPath, .ProjectGuid = guid, .RequestId = requestId,
                    .Changes = New List(Of ProjectChange) From {New ProjectChange With {
                        .Kind = "import-package", .SourcePath = source.ZipPath,
                        .SectionMappings = New Dictionary(Of String, String) From {{source.DocIds(0), Section02300}}}}}).Result

                Dim imported = import("import-1")
                Assert.True(imported.Success, imported.ErrorInfo?.Code & " " & imported.ErrorInfo?.Details)
                Dim documents = imported.Items(0).Items
                ' Imported documents keep the source DossierFileId values; both sides are sorted
                ' because import order isn't asserted.
                Assert.Equal(source.DocIds.OrderBy(Function(id) id), documents.Select(Function(item) EditTestData.ReadTree(targetPath)(item.NodeId)("DossierFileId")).OrderBy(Function(id) id))
                ' The import succeeds while still reporting, as a warning, that a PDF was
                ' preserved.
                Assert.Contains(imported.Items(0).Warnings, Function(warning) warning.Contains("PDF preserved"))

                Dim tree = EditTestData.ReadTree(targetPath)
                ' Only DocIds(0) was mapped, to 02300, so its row must sit under that section and
                ' its FilePath must resolve to a file on disk.
                Dim mapped = tree.Values.Single(Function(row) row("DossierFileId") = source.DocIds(0))
                Assert.Equal(Section02300, mapped("MainNodeID"))
                Assert.True(File.Exists(EditTestData.StoredFile(targetPath, mapped("FilePath"))))
                Dim sequence = application.GetStatus(targetPath).Result.Sequences.Single(Function(item) item.SequenceNumber = 0)
                ' The sequence created by the import is reported with status N0.
                Assert.Equal("N0", sequence.SequenceStatus)

                Assert.True(application.ApplyChanges(New ProjectChangesRequest With {
                    .ProjectPath = targetPath, .ProjectGuid = guid, .RequestId = "protect",
                    .Changes = New List(Of ProjectChange) From {New ProjectChange With {.Kind = "set-sequence-status", .SequenceNumber = 0, .CountryCode = "KZ", .SequenceStatus = "protected"}}}).Result.Success)
                ' With sequence 0 protected, the same import is refused with SEQUENCE_PROTECTED.
                Assert.Equal("SEQUENCE_PROTECTED", import("import-2").ErrorInfo.Code)
            End Using
        Finally
            ' Both cleanups run whether or not assertions fail; the target folder goes first, then
            ' Dispose removes the source project folder.
            TestProjects.DeleteFolder(Path.GetDirectoryName(targetPath))
            source.Dispose()
        End Try
    End Sub
End Class

''' <summary>
''' A project with sequence 0 for KZ holding one readable and one unreadable PDF, exported to a ZIP.
''' </summary>
Friend NotInheritable Class ExportedDossier
    Implements IDisposable

    Public Property ProjectPath As String
    Public Property ProjectGuid As String
    Public Property ZipPath As String
    ''' <summary>
    ''' DocIds and NodeIds are parallel lists in the order the files were added: index 0 is the
    ''' readable PDF and index 1 the unreadable one.
    ''' </summary>
    Public Property DocIds As New List(Of String)
    Public Property NodeIds As New List(Of String)

    Public Shared Function Create() As ExportedDossier
        Dim dossier As New ExportedDossier With {.ProjectPath = TestProjects.CreateProject()}
        Dim folder = Path.GetDirectoryName(dossier.ProjectPath)
        dossier.ProjectGuid = EditTestData.ProjectGuid(dossier.ProjectPath)
        Dim section01000 = EditTestData.Section(dossier.ProjectPath, "01000")
        Dim section01200 = EditTestData.Section(dossier.ProjectPath, "01200")
        Dim readable = EditTestData.WritePdf(folder, "readable.pdf", "exported")
        Dim unreadable = Path.Combine(folder, "unreadable.pdf")
        ' The text starts with a PDF header but has no real PDF structure, which gives the tests
        ' an unreadable PDF.
        File.WriteAllText(unreadable, "%PDF-1.7 not really a PDF")
        Using application As New DossierApplication(AppContext.BaseDirectory)
            Dim created = application.ApplyChanges(New ProjectChangesRequest With {
                .ProjectPath = dossier.ProjectPath, .ProjectGuid = dossier.ProjectGuid, .RequestId = "setup",
                .Changes = New List(Of ProjectChange) From {
                    New ProjectChange With {.Kind = "create-sequence", .SequenceNumber = 0, .CountryCode = "KZ"},
                    EditTestData.AddChange(readable, Section01000),
                    EditTestData.AddChange(unreadable, Section01200)}}).Result
            If Not created.Success Then Throw New InvalidOperationException(created.ErrorInfo.Code & ": " & created.ErrorInfo.Details)
            Dim tree = EditTestData.ReadTree(dossier.ProjectPath)
            ' The create-sequence change comes first in the request, so skipping the first result
            ' leaves the two add results in request order.
            For Each item In created.Items.Skip(1)
                dossier.NodeIds.Add(item.NodeId)
                ' The document id is read from the stored tree row of each new node.
                dossier.DocIds.Add(tree(item.NodeId)("DossierFileId"))
            Next
            Dim exported = application.Export(New RegulatoryExportRequest With {
                .ProjectPath = dossier.ProjectPath, .SequenceNumber = 0, .CountryCode = "KZ", .OutputDirectory = folder}).Result
            If Not exported.Success Then Throw New InvalidOperationException(exported.ErrorInfo.Code & ": " & exported.ErrorInfo.Details)
            ' The first artifact is taken as the sequence ZIP.
            dossier.ZipPath = exported.Artifacts(0).Path
        End Using
        Return dossier
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        TestProjects.DeleteFolder(Path.GetDirectoryName(ProjectPath))
    End Sub
End Class
