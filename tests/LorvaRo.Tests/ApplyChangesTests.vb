' These tests drive project editing end to end: once through the command-line program and
' otherwise through a DossierApplication facade, checking results against the saved TreeNodeData
' table. The first test chains single-change requests on the nodes that the first batch returns,
' each under its own request id. The second test checks batch rules: dry runs, rollback of a
' partly invalid batch, a write lock, source checks, backups and idempotent replay after a
' restart. EditTestData builds the source PDFs and change requests and reads the tree back as
' dictionaries keyed by NodeId.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation

Public Class ApplyChangesTests
    <Fact>
    Public Sub ScenarioEditsFilesAndRecordsSequenceStatuses()
        ' CreateProject returns a "project" folder inside a fresh temp folder; the parent is what
        ' Finally deletes, which also removes the PDFs and the request file written beside the
        ' project.
        Dim projectPath = TestProjects.CreateProject()
        Dim folder = Path.GetDirectoryName(projectPath)
        Try
            Dim guid = EditTestData.ProjectGuid(projectPath)
            ' Section throws unless exactly one section row carries the code, so a template change
            ' that drops or duplicates a section fails here.
            Dim section01000 = EditTestData.Section(projectPath, "01000")
            Dim section02300 = EditTestData.Section(projectPath, "02300")
            Dim section03210 = EditTestData.Section(projectPath, "03210")
            ' The PDFs are written beside the project as sources to be copied in; each has
            ' distinct text, so the files differ in content and the duplicate-content rule does
            ' not reject them.
            Dim pdfA = EditTestData.WritePdf(folder, "a.pdf", "first")
            Dim pdfB = EditTestData.WritePdf(folder, "b.pdf", "second")
            Dim pdfC = EditTestData.WritePdf(folder, "c.pdf", "third")

            ' The first batch runs as the program runs it: apply-changes --input request.json.
            Dim input = Path.Combine(folder, "request.json")
            ' The sequence is created first in the same batch, ahead of the two adds that name
            ' sequence 0.
            File.WriteAllText(input, JsonSerializer.Serialize(New ProjectChangesRequest With {
                .ProjectPath = projectPath, .ProjectGuid = guid, .RequestId = "r1",
                .Changes = New List(Of ProjectChange) From {
                    New ProjectChange With {.Kind = "create-sequence", .SequenceNumber = 0, .CountryCode = "KZ"},
                    EditTestData.AddChange(pdfA, Section01000),
                    EditTestData.AddChange(pdfB, Section02300)
                }}, AutomationContract.CreateJsonSerializerOptions()))
            ' RunProgram fills output through ByRef after restoring Console.Out.
            Dim output As String = Nothing
            Assert.Equal(0, TestProjects.RunProgram(output, "apply-changes", "--input", input))
            ' Items are read by position, so index 1 and 2 are taken to be the results of the two
            ' adds, in the order they appear in Changes.
            Dim items = JsonDocument.Parse(output).RootElement.GetProperty("items")
            Dim nodeA = items(1).GetProperty("nodeId").GetString()
            Dim nodeB = items(2).GetProperty("nodeId").GetString()
            Dim tree = EditTestData.ReadTree(projectPath)
            ' The added file takes its registration document code from the parent section it was
            ' added under.
            Assert.Equal("01000", tree(nodeA)("MainDrugRegistrationDocCode"))
            ' In a VB string the regex needs "\\" for one literal backslash. The stored path is
            ' relative and backslash-separated, under the same "0000" folder that the dry run in
            ' the second test must not create.
            Assert.Matches("^0000\\FILES\\[0-9a-f]+\.pdf$", tree(nodeA)("FilePath"))
            Assert.True(File.Exists(EditTestData.StoredFile(projectPath, tree(nodeA)("FilePath"))))

            Using application As New DossierApplication(AppContext.BaseDirectory)
                ' Each call sends one change with its own request id and blocks on Result. Reusing
                ' an id with a different change would return REQUEST_ID_CONFLICT, as the second
                ' test shows.
                Dim apply = Function(requestId As String, change As ProjectChange) application.ApplyChanges(New ProjectChangesRequest With {
                    .ProjectPath = projectPath, .ProjectGuid = guid, .RequestId = requestId, .Changes = New List(Of ProjectChange) From {change}}).Result

                Assert.True(apply("r2", New ProjectChange With {.Kind = "rename", .NodeId = nodeA, .Name = "Cover letter"}).Success)
                ' After the move, the node takes both the new MainNodeID and the new section's
                ' document code, as checked below.
                Assert.True(apply("r3", New ProjectChange With {.Kind = "move", .NodeId = nodeA, .ParentNodeId = Section03210}).Success)
                Assert.True(apply("r4", New ProjectChange With {.Kind = "attributes", .NodeId = nodeA,
                    .Attributes = New Dictionary(Of String, String) From {{"ActiveSubstanceName", "Paracetamol"}}}).Success)
                ' A properties change carries no NodeId; it edits the project itself, and the
                ' result is read back through GetStatus, not the tree.
                Assert.True(apply("r5", New ProjectChange With {.Kind = "properties",
                    .Properties = New Dictionary(Of String, String) From {{"productName", "Renamed product"}}}).Success)
                tree = EditTestData.ReadTree(projectPath)
                Assert.Equal("Cover letter", tree(nodeA)("FileName"))
                Assert.Equal(Section03210, tree(nodeA)("MainNodeID"))
                Assert.Equal("03210", tree(nodeA)("MainDrugRegistrationDocCode"))
                Assert.Equal("Paracetamol", tree(nodeA)("ActiveSubstanceName"))
                Assert.Equal("Renamed product", application.GetStatus(projectPath).Result.Properties.ProductName)

                ' The result item's NodeId is the new node made from pdfC, and TargetNodeId is the
                ' node it replaces.
                Dim replaced = apply("r6", New ProjectChange With {.Kind = "replace", .NodeId = nodeB, .SourcePath = pdfC, .SequenceNumber = 0, .CountryCode = "KZ"})
                ' The second argument is the failure message, so error details show up if the
                ' replace fails.
                Assert.True(replaced.Success, replaced.ErrorInfo?.Details)
                Dim nodeC = replaced.Items(0).NodeId
                Assert.Equal(nodeB, replaced.Items(0).TargetNodeId)
                Assert.Equal("18", EditTestData.ReadTree(projectPath)(nodeB)("ImageIndex"))

                ' Image indexes are compared as raw text; exclude followed by cancel-exclusion
                ' must return the node to its earlier value.
                Assert.True(apply("r7", New ProjectChange With {.Kind = "exclude", .NodeId = nodeA}).Success)
                Assert.Equal("8", EditTestData.ReadTree(projectPath)(nodeA)("ImageIndex"))
                Assert.True(apply("r8", New ProjectChange With {.Kind = "cancel-exclusion", .NodeId = nodeA}).Success)
                Assert.Equal("4", EditTestData.ReadTree(projectPath)(nodeA)("ImageIndex"))

                ' Cancelling the replacement clears ReplacedNodeID on the new node and restores
                ' the old node's index; only after that is the draft node removed.
                Assert.True(apply("r9", New ProjectChange With {.Kind = "cancel-replacement", .NodeId = nodeC}).Success)
                tree = EditTestData.ReadTree(projectPath)
                Assert.Equal("4", tree(nodeB)("ImageIndex"))
                Assert.Equal("", tree(nodeC)("ReplacedNodeID"))
                Assert.True(apply("r10", New ProjectChange With {.Kind = "remove-draft", .NodeId = nodeC}).Success)
                Assert.False(EditTestData.ReadTree(projectPath).ContainsKey(nodeC))

                ' A desktop save stores an empty operation cell as NULL; the file still turns active below.
                Using workspace As New ProjectDatabaseWorkspace()
                    Dim databasePath = Path.Combine(projectPath, "PRSYS", "ProjectDB.db")
                    Using command As New System.Data.SQLite.SQLiteCommand("UPDATE TreeNodeData SET FileOperationType=NULL WHERE NodeId=@NodeId;", workspace.Load(databasePath))
                        command.Parameters.AddWithValue("@NodeId", nodeA)
                        command.ExecuteNonQuery()
                    End Using
                    workspace.Save(databasePath, databasePath)
                End Using
                ' Only the status value varies between calls; sequence, country and submission
                ' date stay fixed.
                Dim status = Function(requestId As String, value As String) apply(requestId, New ProjectChange With {
                    .Kind = "set-sequence-status", .SequenceNumber = 0, .CountryCode = "KZ", .SequenceStatus = value, .SubmissionDate = "2024-03-01"})
                Dim validated = status("r11", "N3")
                Assert.True(validated.Success)
                ' The response reports the status the sequence held before this change.
                Assert.Equal("N0", validated.Items(0).PreviousSequenceStatus)
                Assert.Equal("6", EditTestData.ReadTree(projectPath)(nodeA)("ImageIndex"))
                ' Failed requests return ErrorInfo rather than throwing, so the code can be read
                ' straight off the result.
                Assert.Equal("SEQUENCE_STATUS_DOWNGRADE", status("r12", "draft").ErrorInfo.Code)
                Assert.True(status("r13", "rejected").Success)
                ' Once "rejected" has been accepted, a further status change is refused as final.
                Assert.Equal("SEQUENCE_STATUS_FINAL", status("r14", "N5").ErrorInfo.Code)
                ' Single also checks that exactly one sequence has number 0.
                Dim sequence = application.GetStatus(projectPath).Result.Sequences.Single(Function(item) item.SequenceNumber = 0)
                Assert.Equal("N4", sequence.SequenceStatus)
                ' StartsWith lets the stored submission date hold more after the date itself.
                Assert.StartsWith("2024-03-01", sequence.SubmissionDate)
            End Using
        Finally
            ' DeleteFolder swallows IO and access errors, so cleanup never fails the test.
            TestProjects.DeleteFolder(folder)
        End Try
    End Sub

    <Fact>
    Public Sub BatchRulesKeepTheProjectConsistent()
        Dim projectPath = TestProjects.CreateProject()
        Dim folder = Path.GetDirectoryName(projectPath)
        Try
            Dim guid = EditTestData.ProjectGuid(projectPath)
            Dim section01000 = EditTestData.Section(projectPath, "01000")
            Dim section02300 = EditTestData.Section(projectPath, "02300")
            Dim pdf = EditTestData.WritePdf(folder, "a.pdf", "rules")
            Dim databasePath = Path.Combine(projectPath, "PRSYS", "ProjectDB.db")
            Using application As New DossierApplication(AppContext.BaseDirectory)
                ' Unlike apply in the first test, this lambda exposes the dry-run flag and the
                ' project GUID, so mismatches can be sent.
                Dim run = Function(requestId As String, dryRun As Boolean, projectGuid As String, changes As ProjectChange()) application.ApplyChanges(New ProjectChangesRequest With {
                    .ProjectPath = projectPath, .ProjectGuid = projectGuid, .RequestId = requestId, .DryRun = dryRun, .Changes = changes.ToList()}).Result

                Dim before = File.ReadAllBytes(databasePath)
                Dim preview = run("dry", True, guid, {EditTestData.AddChange(pdf, Section01000, -1)})
                Assert.True(preview.Success, preview.ErrorInfo?.Code & " " & preview.ErrorInfo?.Details)
                ' A dry run still returns one previewed item. It leaves the database byte-for-byte
                ' unchanged and creates no storage folder, so it neither writes rows nor copies
                ' files.
                Assert.False(preview.Persisted)
                Assert.Single(preview.Items)
                Assert.Equal(before, File.ReadAllBytes(databasePath))
                Assert.False(Directory.Exists(Path.Combine(projectPath, "0000")))

                ' The first change is valid and the second is not. The whole batch fails, the
                ' details name the failing change by its index, the database is unchanged and no
                ' backup is reported, so the valid first change was not applied either.
                Dim invalidSecond = run("bad", False, guid, {EditTestData.AddChange(pdf, Section01000, -1), New ProjectChange With {.Kind = "rename", .NodeId = "no-such-node", .Name = "x"}})
                Assert.Equal("NODE_NOT_FOUND", invalidSecond.ErrorInfo.Code)
                Assert.StartsWith("changes[1]", invalidSecond.ErrorInfo.Details)
                Assert.Equal(before, File.ReadAllBytes(databasePath))
                Assert.Equal("", invalidSecond.BackupPath)

                ' A writable session blocks ApplyChanges with PROJECT_OPEN_FOR_WRITE. It is closed
                ' at once, or every later case would fail on the lock instead.
                Dim writer = application.OpenProject(New OpenProjectRequest With {.ProjectPath = projectPath, .ReadOnly = False}).Result
                Assert.True(writer.Success)
                Assert.Equal("PROJECT_OPEN_FOR_WRITE", run("locked", False, guid, {EditTestData.AddChange(pdf, Section01000, -1)}).ErrorInfo.Code)
                application.CloseProjectSession(New CloseProjectSessionRequest With {.SessionId = writer.Session.SessionId})

                ' Source checks run before anything is copied: a missing file, a non-PDF, and an
                ' expected hash that differs from the file's.
                Dim missing = run("missing", False, guid, {EditTestData.AddChange(Path.Combine(folder, "none.pdf"), Section01000, -1)})
                Assert.Equal("SOURCE_NOT_FOUND", missing.ErrorInfo.Code)
                Dim text = Path.Combine(folder, "note.txt")
                File.WriteAllText(text, "not a PDF")
                Assert.Equal("NOT_PDF", run("txt", False, guid, {EditTestData.AddChange(text, Section01000, -1)}).ErrorInfo.Code)
                Dim wrongHash = EditTestData.AddChange(pdf, Section01000, -1)
                wrongHash.ExpectedSha256 = New String("0"c, 64)
                Assert.Equal("SHA256_MISMATCH", run("hash", False, guid, {wrongHash}).ErrorInfo.Code)
                ' A random GUID never matches the project's own, so the request is refused before
                ' any change is checked.
                Assert.Equal("PROJECT_GUID_MISMATCH", run("guid", False, System.Guid.NewGuid().ToString(), {EditTestData.AddChange(pdf, Section01000, -1)}).ErrorInfo.Code)

                ' This is the first batch to persist. Every earlier case left the database
                ' untouched, so the backup must equal the bytes captured at the start.
                Dim applied = run("once", False, guid, {EditTestData.AddChange(pdf, Section01000, -1)})
                Assert.True(applied.Persisted)
                Assert.True(File.Exists(applied.BackupPath))
                Assert.Equal(before, File.ReadAllBytes(applied.BackupPath))
                ' The same PDF under a new request id is refused because its content is already
                ' stored.
                Assert.Equal("DUPLICATE_CONTENT", run("dup", False, guid, {EditTestData.AddChange(pdf, Section01000, -1)}).ErrorInfo.Code)
            End Using

            ' A new facade stands for a restart: the receipt comes from the project itself.
            Using application As New DossierApplication(AppContext.BaseDirectory)
                ' With the same request id and the same change, the call succeeds as a replay
                ' without adding a second file. The same id with a different parent is refused as
                ' a conflict.
                Dim replay = application.ApplyChanges(New ProjectChangesRequest With {
                    .ProjectPath = projectPath, .ProjectGuid = guid, .RequestId = "once", .Changes = New List(Of ProjectChange) From {EditTestData.AddChange(pdf, Section01000, -1)}}).Result
                Assert.True(replay.IdempotentReplay)
                Assert.True(replay.Success)
                Dim conflict = application.ApplyChanges(New ProjectChangesRequest With {
                    .ProjectPath = projectPath, .ProjectGuid = guid, .RequestId = "once", .Changes = New List(Of ProjectChange) From {EditTestData.AddChange(pdf, Section02300, -1)}}).Result
                Assert.Equal("REQUEST_ID_CONFLICT", conflict.ErrorInfo.Code)
            End Using
            ' Exactly one row holds a file, so the replay added nothing. Section rows have an
            ' empty FilePath, which is also how Section picks them out.
            Assert.Single(EditTestData.ReadTree(projectPath).Values, Function(row) row("FilePath") <> "")
        Finally
            TestProjects.DeleteFolder(folder)
        End Try
    End Sub
End Class

''' <summary>Small PDFs, change requests and a reader of the saved tree for the editing tests.</summary>
Friend Module EditTestData
    Public Function ProjectGuid(projectPath As String) As String
        Return ProjectStatusService.GetStatus(projectPath).Properties.ProjectGuid
    End Function

    ''' <summary>A minimal valid one-page PDF whose content stream carries the text.</summary>
    Public Function WritePdf(folder As String, name As String, content As String) As String
        ' The /Length written below uses stream.Length, a character count, which equals the byte
        ' count because the file is saved as ASCII.
        Dim stream = "BT /F1 12 Tf 72 720 Td (" & content & ") Tj ET"
        ' Objects are numbered 1 to 5 by array position, and the "n 0 R" references depend on that
        ' order.
        Dim objects = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
            "<< /Length " & stream.Length & " >>" & vbLf & "stream" & vbLf & stream & vbLf & "endstream",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)()
        For index = 0 To objects.Length - 1
            ' Each offset is taken before the object header is appended. In ASCII one character is
            ' one byte, so the builder length is the byte offset; "%PDF-1.4" plus LF is 9
            ' characters, so object 1 sits at offset 9.
            offsets.Add(pdf.Length)
            pdf.Append(index + 1).Append(" 0 obj" & vbLf).Append(objects(index)).Append(vbLf & "endobj" & vbLf)
        Next
        Dim xref = pdf.Length
        ' The subsection starts at object 0 and holds 6 entries: the free entry, then one per
        ' object. Each entry is exactly 20 bytes, a 10-digit offset, " 00000 n " and LF.
        pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset In offsets
            pdf.Append(offset.ToString("D10")).Append(" 00000 n " & vbLf)
        Next
        ' Size counts object 0 as well, Root points to the catalog, and startxref gives the byte
        ' offset of the xref keyword saved above.
        pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Dim filePath = Path.Combine(folder, name)
        File.WriteAllText(filePath, pdf.ToString(), Encoding.ASCII)
        Return filePath
    End Function

    ''' <summary>
    ''' Every add uses country KZ and a fixed document date; the sequence defaults to 0.
    ''' </summary>
    Public Function AddChange(sourcePath As String, sectionNodeId As String, Optional sequenceNumber As Integer = 0) As ProjectChange
        Return New ProjectChange With {.Kind = "add", .SourcePath = sourcePath, .ParentNodeId = sectionNodeId, .SequenceNumber = sequenceNumber, .CountryCode = "KZ", .DocumentDate = "2024-02-01"}
    End Function

    ''' <summary>The NodeId of the section with this registration document code.</summary>
    Public Function Section(projectPath As String, documentCode As String) As String
        Return ReadTree(projectPath).Values.Single(Function(row) row("EaesDocCode") = documentCode AndAlso row("FilePath") = "")("NodeId")
    End Function

    ''' <summary>
    ''' Stored paths use backslashes, which are turned into the platform separator before joining.
    ''' </summary>
    Public Function StoredFile(projectPath As String, storedPath As String) As String
        Return Path.Combine(projectPath, storedPath.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    ''' <summary>The saved tree table, by NodeId.</summary>
    Public Function ReadTree(projectPath As String) As Dictionary(Of String, Dictionary(Of String, String))
        ' Rows are keyed by NodeId, with case-insensitive column names. NULL cells read as "", so
        ' the NULL written in the first test appears as an empty value.
        Dim rows As New Dictionary(Of String, Dictionary(Of String, String))()
        Using workspace As New ProjectDatabaseWorkspace()
            Dim connection = workspace.Load(Path.Combine(projectPath, "PRSYS", "ProjectDB.db"))
            Using command As New System.Data.SQLite.SQLiteCommand("SELECT * FROM TreeNodeData;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For index = 0 To reader.FieldCount - 1
                            ' Invariant culture keeps numbers such as ImageIndex in a fixed text
                            ' form for the string comparisons.
                            row(reader.GetName(index)) = If(reader.IsDBNull(index), "", Convert.ToString(reader.GetValue(index), Globalization.CultureInfo.InvariantCulture))
                        Next
                        rows(row("NodeId")) = row
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function
End Module
