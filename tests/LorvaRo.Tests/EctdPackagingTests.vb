' Covers the eCTD storage, authoring and packaging services against a project folder that each
' test creates and Dispose deletes. DTD resolution and workspace documents must stay inside the
' project and must not pass through symbolic links. A frozen sequence builds one canonical package
' shared by its folder and zip outputs, and a document changed after freezing is caught. EU Module
' 1 drafts carry revisions through validation, undo and the adding and removing of regional
' documents. Importing or creating a project must give one that the status, integrity and
' validation services accept.
Imports System.Data.SQLite
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports LorvaRo.Automation
Imports LorvaRo.Ectd
Imports LorvaRo.Ectd.Validation

Public Class EctdPackagingTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with its own empty project
    ''' folder.
    ''' </summary>
    Private ReadOnly _project As String = TestProjects.NewTempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        TestProjects.DeleteFolder(_project)
    End Sub

    Private Function Context() As DossierOperationContext
        Return DossierOperationContext.Create(DossierOperationKind.EctdValidation, Nothing)
    End Function

    <Fact>
    Public Sub DtdValidationRefusesALinkedUtilFolderAndAPathOutsideTheSequence()
        ' A minimal sequence whose index.xml names its DTD by the relative SYSTEM id
        ' util/dtd/test.dtd. The DTD declares only an empty root element, which is exactly what
        ' the index contains.
        Dim sequenceRoot = Path.Combine(_project, "ECTD", "SOURCES", "src", "0000")
        Directory.CreateDirectory(Path.Combine(sequenceRoot, "util", "dtd"))
        File.WriteAllText(Path.Combine(sequenceRoot, "util", "dtd", "test.dtd"), "<!ELEMENT root EMPTY>")
        File.WriteAllText(Path.Combine(sequenceRoot, "index.xml"), "<?xml version=""1.0""?><!DOCTYPE root SYSTEM ""util/dtd/test.dtd""><root/>")
        Dim sequence As New EctdStoredSequence With {.SequenceNumber = "0000", .SourceRootRelativePath = "0000",
                                                     .IndexXmlRelativePath = "0000/index.xml", .IchDtdSystemId = "util/dtd/test.dtd"}
        Dim snapshot As New EctdProjectSnapshot With {.ProjectFolder = _project, .SourceStoredRelativePath = "ECTD/SOURCES/src"}
        snapshot.Sequences.Add(sequence)

        ' With the DTD in a real folder inside the sequence, validation returns no findings.
        Assert.Empty(EctdImportedXmlDtdValidator.Validate(snapshot, False, Context()))

        ' The same DTD reached through a symbolic link is refused.
        Dim outside = Path.Combine(_project, "outside-dtd")
        ' Moving the folder out and linking it back keeps the same SYSTEM id resolving to the same
        ' content, so the link alone causes the refusal.
        Directory.Move(Path.Combine(sequenceRoot, "util", "dtd"), outside)
        Directory.CreateSymbolicLink(Path.Combine(sequenceRoot, "util", "dtd"), outside)
        Assert.Equal("INDEX_XML_DTD_RESOLUTION_BLOCKED", Assert.Single(EctdImportedXmlDtdValidator.Validate(snapshot, False, Context())).Code)

        ' An index path that climbs out of the source root gives exactly one finding,
        ' INDEX_XML_DTD_PATH_INVALID.
        sequence.IndexXmlRelativePath = "../outside/index.xml"
        Assert.Equal("INDEX_XML_DTD_PATH_INVALID", Assert.Single(EctdImportedXmlDtdValidator.Validate(snapshot, False, Context())).Code)
    End Sub

    <Fact>
    Public Sub WorkspaceDocumentsMustStayInsideTheProjectAndMatchTheirReceipt()
        Dim bytes = New Byte() {1, 2, 3, 4, 5}
        ' The digest is lowercase here and passed in uppercase below, so the hash comparison
        ' ignores case.
        Dim sha = Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant()
        Directory.CreateDirectory(Path.Combine(_project, "ECTD", "WORK"))
        File.WriteAllBytes(Path.Combine(_project, "ECTD", "WORK", "doc.pdf"), bytes)
        Dim snapshot As New EctdProjectSnapshot With {.ProjectFolder = _project}
        Dim leaf As New EctdStoredLeaf With {.WorkspaceRelativePath = "ECTD/WORK/doc.pdf"}

        Dim resolved = EctdWorkspaceStorage.ResolveImportedDocument(snapshot, leaf)
        EctdWorkspaceStorage.VerifyFile(resolved, sha.ToUpperInvariant(), bytes.Length, True)
        ' Without the SHA-256 pass only the length is compared.
        EctdWorkspaceStorage.VerifyFile(resolved, New String("0"c, 64), bytes.Length, False)
        ' With the hash check on, a wrong digest throws IOException. A wrong length throws even
        ' with the check off, and a missing file throws FileNotFoundException.
        Assert.Throws(Of IOException)(Sub() EctdWorkspaceStorage.VerifyFile(resolved, New String("0"c, 64), bytes.Length, True))
        Assert.Throws(Of IOException)(Sub() EctdWorkspaceStorage.VerifyFile(resolved, sha, bytes.Length + 1, False))
        Assert.Throws(Of FileNotFoundException)(Sub() EctdWorkspaceStorage.VerifyFile(resolved & ".missing", sha, bytes.Length, False))

        leaf.WorkspaceRelativePath = "../elsewhere/doc.pdf"
        ' A path that climbs out of the project throws IOException. So does a path through a
        ' symbolic link, even when the link points at a folder inside the project.
        Assert.Throws(Of IOException)(Function() EctdWorkspaceStorage.ResolveImportedDocument(snapshot, leaf))
        Directory.CreateSymbolicLink(Path.Combine(_project, "ECTD", "LINK"), Path.Combine(_project, "ECTD", "WORK"))
        leaf.WorkspaceRelativePath = "ECTD/LINK/doc.pdf"
        Assert.Throws(Of IOException)(Function() EctdWorkspaceStorage.ResolveImportedDocument(snapshot, leaf))
    End Sub

    ''' <summary>
    ''' A native project with one draft sequence bound to a pack: one ICH leaf with an attached
    ''' document. The pack evidence row is written directly, since resolving a real pack is not
    ''' what these tests are about.
    ''' </summary>
    Private Function CreateBoundDraftSequence(document As Byte()) As EctdAuthoringSequence
        Dim sequence = TestProjects.CreateEctdDraftSequence(_project, document)
        ' The manifest is serialized once; its SHA-256 is both the stored digest and the key the
        ' binding row refers to, so the stored bytes and the digest always agree.
        Dim manifest = JsonSerializer.SerializeToUtf8Bytes(New RegulatoryPacks.RegulatoryContentPackManifest With {
            .PackId = "pack", .PackVersion = "1", .ProfileId = "profile", .Standard = "eCTD", .StandardVersion = "3.2.2",
            .Region = "EU", .RegionalModuleVersion = "EU-M1-3.1", .ValidationRulesVersion = "EU-8.2"})
        Dim digest = Convert.ToHexString(SHA256.HashData(manifest)).ToLowerInvariant()
        Using connection As New SQLiteConnection("Data Source=" & Path.Combine(_project, "PRSYS", "ProjectDB.db") & ";Version=3;")
            connection.Open()
            ' Both inserts run in one command. The binding row points at the snapshot row through
            ' the same digest, and the literal columns repeat the values in the manifest.
            Using command As New SQLiteCommand("
INSERT INTO EctdRegulatoryPackSnapshots (ManifestSha256, PackId, PackVersion, ProfileId, Standard, StandardVersion, Region,
    RegionalModuleVersion, ValidationRulesVersion, ManifestBytes, CapturedAtUtc)
VALUES (@Digest, 'pack', '1', 'profile', 'eCTD', '3.2.2', 'EU', 'EU-M1-3.1', 'EU-8.2', @Bytes, @Now);
INSERT INTO EctdAuthoringSequencePackBindings (SequenceId, ManifestSha256, BindingOrigin, Revision, BoundAtUtc, UpdatedAtUtc)
VALUES (@SequenceId, @Digest, 'explicit-sequence', 1, @Now, @Now);", connection)
                command.Parameters.AddWithValue("@Digest", digest)
                command.Parameters.AddWithValue("@Bytes", manifest)
                ' Timestamps are stored as round-trip ("O") text in UTC.
                command.Parameters.AddWithValue("@Now", DateTimeOffset.UtcNow.ToString("O"))
                command.Parameters.AddWithValue("@SequenceId", sequence.SequenceId)
                command.ExecuteNonQuery()
            End Using
        End Using
        ' The sequence is read again after the direct inserts, and that fresh record is what the
        ' tests use.
        Return EctdLifecycleAuthoringService.ReadSnapshot(_project).Sequences.Single()
    End Function

    <Fact>
    Public Sub FrozenSequenceBuildsOneCanonicalPackageAndRefusesAChangedDocument()
        Dim document = Encoding.ASCII.GetBytes("%PDF-1.4 quality overall summary")
        Dim draft = CreateBoundDraftSequence(document)
        ' The draft is moved to Frozen, with its current revision given as the expected one,
        ' before any package is built.
        Dim sequence = EctdLifecycleAuthoringService.TransitionSequence(_project, draft.SequenceId, draft.Revision, EctdAuthoringSequenceStatus.Frozen)
        Dim assets = Path.Combine(_project, "assets")
        Directory.CreateDirectory(assets)
        ' The asset root only needs the ICH DTD file named by IchDtdRelativePath, here with a
        ' minimal declaration.
        File.WriteAllText(Path.Combine(assets, "ich-ectd-3-2.dtd"), "<!ELEMENT ectd:ectd ANY>")
        Dim output = Path.Combine(_project, "ECTD", "SOURCES")
        Directory.CreateDirectory(output)
        ' One builder, so the folder build and the zip build differ only in destination and output
        ' mode.
        Dim request = Function(target As String, mode As EctdSequencePackageOutputMode) New EctdSequencePackageRequest With {
            .ProjectFolder = _project, .SequenceId = sequence.SequenceId, .DestinationPath = Path.Combine(output, target),
            .OutputMode = mode, .AssetRootPath = assets, .IchDtdRelativePath = "ich-ectd-3-2.dtd"}

        Dim folder = EctdSequencePackageService.Build(request("folder", EctdSequencePackageOutputMode.Folder), Context())
        Dim zip = EctdSequencePackageService.Build(request("package.zip", EctdSequencePackageOutputMode.Zip), Context())

        ' Both outputs share one canonical artifact, stored once under ECTD/PUBLISHED.
        Assert.Equal(folder.ArtifactReceipt.Sha256, zip.ArtifactReceipt.Sha256)
        ' The canonical artifact path is built from the sequence id and number, whatever
        ' destination was requested.
        Assert.Equal("ECTD/PUBLISHED/" & sequence.SequenceId & "/" & sequence.SequenceNumber & ".zip", zip.ArtifactReceipt.ProjectRelativePath)
        ' The zip at the destination hashes to the receipt's SHA-256, so it holds the canonical
        ' artifact's bytes.
        Assert.Equal(zip.ArtifactReceipt.Sha256, Convert.ToHexString(SHA256.HashData(File.ReadAllBytes(zip.DestinationPath))).ToLowerInvariant())
        ' The folder output puts the sequence under its number, and its index has exactly one
        ' leaf.
        Dim index = XDocument.Load(Path.Combine(folder.DestinationPath, sequence.SequenceNumber, "index.xml"))
        Dim leaf = index.Descendants("leaf").Single()
        Dim href = leaf.Attributes().Single(Function(item) item.Name.LocalName = "href").Value
        Assert.Equal("m2/m2-3-quality-overall-summary/quality-summary.pdf", href)
        ' The leaf checksum is the lowercase hex MD5 of the attached document, and the file at
        ' href holds the same bytes.
        Assert.Equal(Convert.ToHexString(MD5.HashData(document)).ToLowerInvariant(), leaf.Attribute("checksum").Value)
        Assert.Equal(document, File.ReadAllBytes(Path.Combine(folder.DestinationPath, sequence.SequenceNumber, href)))
        ' The library's own validator accepts the stylesheet reference of the index it wrote (7.6).
        Dim packaged As New EctdProjectSnapshot With {.ProjectFolder = _project, .SourceStoredRelativePath = "ECTD/SOURCES/folder"}
        packaged.Sequences.Add(New EctdStoredSequence With {.SequenceNumber = sequence.SequenceNumber, .SourceRootRelativePath = sequence.SequenceNumber,
                                                            .IndexXmlRelativePath = sequence.SequenceNumber & "/index.xml"})
        Assert.Equal(EctdEuVc82AssetOutcome.Pass, EctdEuVc82BackboneValidator.Validate("7.6", packaged, Context()).Outcome)
        Using archive = ZipFile.OpenRead(zip.DestinationPath)
            Assert.Contains(archive.Entries, Function(item) item.FullName = "package-manifest.json")
            ' The zip holds every file of the folder output plus package-manifest.json, so it has
            ' Files.Count + 1 entries.
            Assert.Equal(folder.Files.Count + 1, archive.Entries.Count)
        End Using

        ' The attached document changes after freezing: same size, other bytes.
        Dim stored = Directory.GetFiles(Path.Combine(_project, "ECTD", "AUTHORING", "DRAFTS", sequence.SequenceId, "documents")).Single()
        ' Replacing the first byte keeps the length the same, so only the SHA-256 receipt check
        ' can notice the change.
        document(0) = AscW("#"c)
        File.WriteAllBytes(stored, document)
        Dim failure = Assert.Throws(Of EctdSequencePackageException)(Function() EctdSequencePackageService.Build(request("again", EctdSequencePackageOutputMode.Folder), Context()))
        Assert.Equal("DOCUMENT_RECEIPT_SHA256_MISMATCH", failure.ErrorCode)
    End Sub

    ''' <summary>
    ''' Builds EU Module 1 metadata with one envelope per identifier, all with country code de. It
    ''' returns the JSON and the SHA-256 of its UTF-8 bytes, the pair the draft store takes.
    ''' </summary>
    Private Shared Function RegionalData(ParamArray applicationIdentifiers As String()) As (Json As String, Sha256 As String)
        Dim metadata As New EctdEuModule1Metadata()
        For Each identifier In applicationIdentifiers
            metadata.Envelopes.Add(New EctdEuModule1Envelope With {.ApplicationIdentifier = identifier, .CountryCode = "de"})
        Next
        Dim json = JsonSerializer.Serialize(metadata)
        Return (json, Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(json))).ToLowerInvariant())
    End Function

    <Fact>
    Public Sub RegionalDraftValidationUndoAndUuidContinuity()
        Dim sequence = CreateBoundDraftSequence(Encoding.ASCII.GetBytes("%PDF-1.4 cover"))
        Dim first = RegionalData("0b5a1c4e-3f0d-4a8e-9c1b-2d3e4f5a6b7c")
        Using connection As New SQLiteConnection("Data Source=" & Path.Combine(_project, "PRSYS", "ProjectDB.db") & ";Version=3;")
            connection.Open()
            ' The draft row is written directly through the store for this sequence.
            EctdEuModule1DraftStore.Insert(connection, Nothing, sequence.SequenceId, first.Json, first.Sha256, DateTimeOffset.UtcNow)
        End Using
        ' The sequence is read again before its revision is used.
        sequence = EctdLifecycleAuthoringService.ReadSnapshot(_project).Sequences.Single()
        Dim draft = EctdEuModule1AuthoringService.ReadDraft(_project, sequence.SequenceId, Context())
        Assert.Equal("0b5a1c4e-3f0d-4a8e-9c1b-2d3e4f5a6b7c", draft.Metadata.Envelopes.Single().ApplicationIdentifier)
        ' A draft with a single application identifier passes the freeze check without throwing.
        EctdLifecycleAuthoringService.CheckDraftForFreeze(_project, sequence.SequenceId, sequence.Revision)

        ' Validation is recorded against the exact draft and binding, and names the new sequence revision.
        Dim binding = EctdRegulatoryPackBindingService.ReadBindings(_project).SequenceBindings.Single()
        ' MarkValidated takes the expected sequence and draft revisions, the draft hash and the
        ' binding. It moves the sequence to a new revision and records that revision in its
        ' result.
        Dim validated = EctdEuModule1AuthoringService.MarkValidated(_project, sequence.SequenceId, sequence.Revision, draft.Revision, draft.DataSha256, binding, Context())
        Assert.Equal(EctdLifecycleAuthoringService.ReadSnapshot(_project).Sequences.Single().Revision, validated.ValidatedSequenceRevision)
        ' Repeating the call with the old sequence revision throws REVISION_CONFLICT, because the
        ' first call moved the sequence on.
        Assert.Equal("REVISION_CONFLICT", Assert.Throws(Of EctdAuthoringException)(
            Function() EctdEuModule1AuthoringService.MarkValidated(_project, sequence.SequenceId, sequence.Revision, draft.Revision, draft.DataSha256, binding, Context())).ErrorCode)

        ' Two different application UUIDs cannot be frozen; undo restores the earlier draft and clears its validation.
        Dim checkpoint = EctdLifecycleAuthoringService.CaptureDraftEdit(_project, sequence.SequenceId)
        ' The update must name the validated draft's revision, and it returns True when applied.
        Dim mixed = RegionalData("0b5a1c4e-3f0d-4a8e-9c1b-2d3e4f5a6b7c", "1c6b2d5f-4a1e-4b9f-8d2c-3e4f5a6b7c8d")
        Using connection As New SQLiteConnection("Data Source=" & Path.Combine(_project, "PRSYS", "ProjectDB.db") & ";Version=3;")
            connection.Open()
            Assert.True(EctdEuModule1DraftStore.Update(connection, Nothing, sequence.SequenceId, validated.Revision, mixed.Json, mixed.Sha256, DateTimeOffset.UtcNow))
        End Using
        sequence = EctdLifecycleAuthoringService.ReadSnapshot(_project).Sequences.Single()
        ' With two different identifiers the freeze check throws EU_MODULE1_IDENTIFIER_INVALID.
        Assert.Equal("EU_MODULE1_IDENTIFIER_INVALID", Assert.Throws(Of EctdAuthoringException)(
            Sub() EctdLifecycleAuthoringService.CheckDraftForFreeze(_project, sequence.SequenceId, sequence.Revision)).ErrorCode)

        ' The restore takes the current sequence revision. Validation was marked before the
        ' checkpoint was taken, yet the restored draft has no ValidatedAtUtc.
        EctdLifecycleAuthoringService.RestoreDraftEdit(checkpoint, sequence.Revision, False)
        Dim restored = EctdEuModule1AuthoringService.ReadDraft(_project, sequence.SequenceId, Context())
        Assert.Equal(first.Sha256, restored.DataSha256)
        Assert.Null(restored.ValidatedAtUtc)
    End Sub

    <Fact>
    Public Sub ImportedProjectPassesIntegrityAndValidationAcceptsTheResult()
        ' The import copies the source to ECTD/SOURCES/<import id>/<name>, records it in the
        ' project database and writes its manifest to ECTD/MANIFESTS/<import id>.json.
        Dim original = Path.Combine(_project, "original")
        ' The tree from BuildSequence is the import source: one consistent sequence under
        ' original/ECTD/SOURCES/src.
        EctdBackboneCriteriaTests.BuildSequence(original)
        Dim projectPath = Path.Combine(_project, "dossier")
        Dim imported = EctdProjectImportService.Import(New EctdProjectImportRequest With {
            .SourcePath = Path.Combine(original, "ECTD", "SOURCES", "src"), .ProjectPath = projectPath})
        ' The stored path keeps the source folder's own name, src, under the import id.
        Assert.Equal("ECTD/SOURCES/" & imported.ImportId & "/src", imported.Snapshot.SourceStoredRelativePath)
        Assert.True(ProjectStatusService.GetStatus(projectPath).ProjectValid)

        Dim integrity = EctdProjectIntegrityService.Verify(projectPath)
        Assert.True(integrity.IsValid, String.Join(" | ", integrity.Findings.Select(Function(item) item.Code & " " & item.RelativePath)))
        ' Integrity checks exactly as many files as the import copied.
        Assert.Equal(imported.SourceFileCount, integrity.VerifiedFileCount)
        ' Validation accepts the result as belonging to this import.
        Dim snapshot = EctdProjectStore.ReadProject(projectPath)
        ' The integrity result comes from this same project; the test passes if Validate does not
        ' throw.
        EctdValidationEngine.Validate(New EctdValidationRuleSet With {.RuleSetId = "integrity", .Version = "1"},
                                      New EctdValidationContext(snapshot) With {.IntegrityResult = integrity}, Context())
    End Sub

    <Fact>
    Public Sub ImportOfAMissingSourceFolderIsRefusedAndLeavesNoProjectFolder()
        Dim projectPath = Path.Combine(_project, "dossier")
        ' A missing source throws InvalidDataException with ECTD_SOURCE_NOT_FOUND in its message,
        ' and no project folder is left behind.
        Dim refused = Assert.Throws(Of InvalidDataException)(Function() EctdProjectImportService.Import(New EctdProjectImportRequest With {
            .SourcePath = Path.Combine(_project, "missing"), .ProjectPath = projectPath}))
        Assert.Contains("ECTD_SOURCE_NOT_FOUND", refused.Message)
        Assert.False(Directory.Exists(projectPath))
    End Sub

    <Fact>
    Public Sub CreatedEmptyProjectIsAValidNativeProjectThatTakesAnAuthoringApplication()
        Dim projectPath = Path.Combine(_project, "empty")
        ' A project created from only a path and a product name has no sequences.
        Dim created = EctdProjectImportService.Create(New EctdProjectCreateRequest With {.ProjectPath = projectPath, .ProductName = "Demo"})
        Assert.Empty(created.Sequences)
        Dim status = ProjectStatusService.GetStatus(projectPath)
        Assert.True(status.ProjectValid, status.ValidationMessage)
        Assert.Equal("closed", status.State)
        Assert.True(EctdProjectIntegrityService.Verify(projectPath).IsValid)

        ' An authoring application can be created in the new project at once.
        EctdLifecycleAuthoringService.CreateApplication(projectPath, New EctdAuthoringApplicationCreateRequest With {.ApplicationCode = "APP"})
        Assert.Equal("APP", EctdLifecycleAuthoringService.ReadSnapshot(projectPath).Applications.Single().ApplicationCode)
    End Sub

    <Fact>
    Public Sub EuModule1DraftSavedAndARegionalCoverLetterAddedThenRemoved()
        Dim sequence = CreateBoundDraftSequence(Encoding.ASCII.GetBytes("%PDF-1.4 quality"))
        Dim metadata As New EctdEuModule1Metadata()
        metadata.Envelopes.Add(New EctdEuModule1Envelope With {.ApplicationIdentifier = "0b5a1c4e-3f0d-4a8e-9c1b-2d3e4f5a6b7c", .CountryCode = "de"})
        ' SaveDraft checks the expected sequence revision, and the draft it returns carries the
        ' revision that later calls must name.
        Dim draft = EctdEuModule1AuthoringService.SaveDraft(_project, New EctdEuModule1DraftSaveRequest With {
            .SequenceId = sequence.SequenceId, .ExpectedSequenceRevision = sequence.Revision, .Metadata = metadata})
        Dim none = Array.Empty(Of String)()
        ' A policy whose controlled-value lists are empty except one that holds de, with
        ' m1-0-cover as its only section policy, for the placement below.
        Dim policy As New RegulatoryPacks.EctdEuModule1Policy("ectd-eu-3.2.2-m1-3.1.1", "3.1", "http://europa.eu.int", "http://www.w3c.org/1999/xlink",
            "util/dtd/eu-regional.dtd", "util/style/eu-regional.xsl", New RegulatoryPacks.EctdEuModule1ControlledValues(none, {"de"}, none, none, none, none, none, none, none),
            {New RegulatoryPacks.EctdEuModule1SectionPolicy("m1-0-cover", none, 0, "specific")})
        Dim cover = Encoding.ASCII.GetBytes("%PDF-1.4 cover letter")
        Dim source = Path.Combine(_project, "cover.pdf")
        File.WriteAllBytes(source, cover)

        ' The expected sequence revision is read fresh instead of taken from the sequence captured
        ' earlier. The draft revision and metadata come from the saved draft.
        Dim added = EctdEuModule1AuthoringService.AddDocument(_project, New EctdEuModule1DocumentAddRequest With {
            .SequenceId = sequence.SequenceId, .ExpectedSequenceRevision = EctdLifecycleAuthoringService.ReadSnapshot(_project).Sequences.Single().Revision,
            .ExpectedDraftRevision = draft.Revision, .Metadata = draft.Metadata, .SourceFilePath = source, .Title = "Cover letter",
            .Operation = EctdLeafOperation.NewDocument, .Policy = policy,
            .Placement = New EctdEuModule1LeafPlacement With {.SectionCode = "m1-0-cover", .CountryCode = "de", .DocumentPath = "common/de-cover.pdf"}})
        ' A regional leaf of the sequence, its file under the draft's documents, placed in the draft at its revision.
        Dim leaf = EctdLifecycleAuthoringService.ReadSnapshot(_project).Leaves.Single(Function(item) item.BackboneRole = EctdAuthoringBackboneRoles.RegionalModule1)
        ' The leaf returned by AddDocument is the one regional leaf. Its file is an exact copy of
        ' the cover under the draft's documents folder, and the draft's single placement names
        ' that leaf and its revision.
        Assert.Equal(added.Leaf.LeafRecordId, leaf.LeafRecordId)
        Assert.StartsWith("ECTD/AUTHORING/DRAFTS/" & sequence.SequenceId & "/documents/", leaf.Document.ProjectRelativePath)
        Assert.Equal(cover, File.ReadAllBytes(Path.Combine(_project, leaf.Document.ProjectRelativePath)))
        Assert.Equal(leaf.LeafRecordId, added.Draft.Metadata.Placements.Single().LeafRecordId)
        Assert.Equal(leaf.Revision, added.Draft.Metadata.Placements.Single().ExpectedLeafRevision)

        ' RemoveDocument takes the sequence, draft and leaf revisions produced by AddDocument.
        Dim removed = EctdEuModule1AuthoringService.RemoveDocument(_project, New EctdEuModule1DocumentRemoveRequest With {
            .SequenceId = sequence.SequenceId, .ExpectedSequenceRevision = added.Sequence.Revision, .ExpectedDraftRevision = added.Draft.Revision,
            .Metadata = added.Draft.Metadata, .LeafRecordId = leaf.LeafRecordId, .ExpectedLeafRevision = leaf.Revision})
        ' The detached document is the one that was attached. The draft loses its placement, and
        ' the snapshot no longer has a regional leaf.
        Assert.Equal(leaf.Document.ProjectRelativePath, removed.DetachedDocument.ProjectRelativePath)
        Assert.Empty(removed.Draft.Metadata.Placements)
        Assert.DoesNotContain(EctdLifecycleAuthoringService.ReadSnapshot(_project).Leaves, Function(item) item.BackboneRole = EctdAuthoringBackboneRoles.RegionalModule1)

        ' The first draft revision is stale by now.
        Assert.Equal("REVISION_CONFLICT", Assert.Throws(Of EctdAuthoringException)(Function() EctdEuModule1AuthoringService.SaveDraft(_project,
            New EctdEuModule1DraftSaveRequest With {.SequenceId = sequence.SequenceId, .ExpectedSequenceRevision = removed.Sequence.Revision,
                                                    .ExpectedRevision = draft.Revision, .Metadata = metadata})).ErrorCode)
    End Sub
End Class
