' Tests installing regulatory content packs into a store folder and reading them back. The packs
' are .arspack zip files built by BuildPack, with a manifest listing each file's UTF-8 length and
' SHA-256. RegulatoryPackManagerBackend takes an application version, a store path, and optionally
' size limits and a bundled-packs folder. Install checks a pack and copies it in, while ReadState
' re-verifies installed and bundled packs and reports broken ones as issues instead of packs. The
' last test chains install, catalog resolution, pack selection for an eCTD draft sequence,
' binding, freezing, building a zip and publishing.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports LorvaRo.Ectd
Imports LorvaRo.RegulatoryPacks

Public Class RegulatoryPackTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp root, which Dispose removes.
    ''' </summary>
    Private ReadOnly _root As String = TestProjects.NewTempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        TestProjects.DeleteFolder(_root)
    End Sub

    ''' <summary>
    ''' Writes a .arspack holding manifest.json, content/notes.txt and any extra content files (path,
    ''' text). declaredSha256 overrides the hash written into the manifest.
    ''' </summary>
    Private Function BuildPack(fileName As String, packVersion As String, content As String, Optional declaredSha256 As String = Nothing,
                               Optional extraFiles As Dictionary(Of String, String) = Nothing) As String
        ' The extra files are copied in first and notes.txt is added after them, so an extra entry
        ' with the same key throws on the duplicate add.
        Dim files As New Dictionary(Of String, String)(If(extraFiles, New Dictionary(Of String, String)())) From {{"content/notes.txt", content}}
        ' The manifest declares a minimum application version of 1.0, which the version-range test
        ' depends on.
        Dim manifest As New RegulatoryContentPackManifest With {
            .PackId = "test-pack", .PackVersion = packVersion, .ProfileId = "test-profile",
            .Standard = "eCTD", .StandardVersion = "3.2.2", .MinimumApplicationVersion = "1.0",
            .Region = "EU", .RegionalModuleVersion = "EU-M1-3.1.1", .ValidationRulesVersion = "EU-8.2",
            .CreatedAtUtc = New DateTimeOffset(2026, 1, 1, 0, 0, 0, TimeSpan.Zero)}
        For Each item In files
            Dim bytes = Encoding.UTF8.GetBytes(item.Value)
            ' Length is the UTF-8 byte count, so "hello" declares 5 bytes. A declaredSha256
            ' replaces the computed hash on every listed file, not only on notes.txt.
            manifest.Files.Add(New RegulatoryContentPackFile With {
                .Path = item.Key, .Length = bytes.Length,
                .Sha256 = If(declaredSha256, Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant())})
        Next
        Dim packagePath = Path.Combine(_root, fileName)
        Using archive = ZipFile.Open(packagePath, ZipArchiveMode.Create)
            ' manifest.json is written as the first zip entry, followed by the content files under
            ' their manifest paths.
            Using stream = archive.CreateEntry("manifest.json").Open()
                JsonSerializer.Serialize(stream, manifest)
            End Using
            For Each item In files
                Using stream = archive.CreateEntry(item.Key).Open()
                    stream.Write(Encoding.UTF8.GetBytes(item.Value))
                End Using
            Next
        End Using
        Return packagePath
    End Function

    <Fact>
    Public Sub InstalledPackIsListedUntilItsContentChanges()
        Dim storage = Path.Combine(_root, "store")
        Dim backend As New RegulatoryPackManagerBackend(New Version(1, 2), storage)
        Dim packagePath = BuildPack("good.arspack", "1.0", "hello")

        Dim first = backend.Install(packagePath)
        Assert.False(first.AlreadyInstalled)
        ' Installing the same package again is reported as already installed instead of adding a
        ' second copy, and the catalog still holds a single pack.
        Assert.True(backend.Install(packagePath).AlreadyInstalled)

        Dim state = backend.ReadState()
        Dim listed = Assert.Single(state.Packs)
        Assert.Empty(state.Issues)
        Assert.Equal(first.Descriptor.ManifestSha256, listed.ManifestSha256)
        Assert.Equal("test-pack", listed.Manifest.PackId)
        ' Installed content lands under the pack's ContentRootPath without the content/ prefix.
        Assert.True(File.Exists(Path.Combine(listed.ContentRootPath, "notes.txt")))

        ' A changed installed file drops the pack from the catalog and reports why.
        File.WriteAllText(Path.Combine(listed.ContentRootPath, "notes.txt"), "HELLO")
        ' ReadState hashes the installed files again on each call, which is how the edit made on
        ' disk is caught here.
        state = backend.ReadState()
        Assert.Empty(state.Packs)
        Assert.Equal("PACK_FILE_HASH_MISMATCH", Assert.Single(state.Issues).ErrorCode)
    End Sub

    <Fact>
    Public Sub PacksBreakingAHashALimitOrTheVersionRangeAreRefused()
        Dim storage = Path.Combine(_root, "store")
        Dim backend As New RegulatoryPackManagerBackend(New Version(1, 2), storage)
        ' Sixty-four "a" characters form a well-shaped but wrong SHA-256, so the install fails on
        ' the hash comparison.
        Dim badHash = BuildPack("bad-hash.arspack", "1.0", "hello", New String("a"c, 64))
        Assert.Equal("PACK_FILE_HASH_MISMATCH", Assert.Throws(Of RegulatoryContentPackException)(Sub() backend.Install(badHash)).ErrorCode)

        ' A 4-byte cap refuses "hello", which is 5 bytes.
        Dim tight As New RegulatoryPackManagerBackend(New Version(1, 2), storage, New RegulatoryContentPackLimits With {.MaximumSingleContentFileBytes = 4})
        Dim large = BuildPack("large.arspack", "1.1", "hello")
        Assert.Equal("PACK_FILE_TOO_LARGE", Assert.Throws(Of RegulatoryContentPackException)(Sub() tight.Install(large)).ErrorCode)

        ' This backend uses the default limits, so the same pack is not too large here. Only the
        ' application version 0.9, below the manifest's minimum of 1.0, rejects it.
        Dim old As New RegulatoryPackManagerBackend(New Version(0, 9), storage)
        Assert.Equal("PACK_APPLICATION_VERSION_UNSUPPORTED", Assert.Throws(Of RegulatoryContentPackException)(Sub() old.Install(large)).ErrorCode)

        ' Nothing refused was left behind, staging folders included.
        Assert.Empty(Directory.GetFileSystemEntries(storage))
    End Sub

    <Fact>
    Public Sub BundledPacksInstallAndBrokenOnesBecomeIssues()
        Dim bundled = Path.Combine(_root, "bundled")
        Directory.CreateDirectory(bundled)
        ' Packs are built in the root and then moved into the bundled folder. a.arspack is valid
        ' and b.arspack declares a wrong hash.
        File.Move(BuildPack("a.arspack", "1.0", "one"), Path.Combine(bundled, "a.arspack"))
        File.Move(BuildPack("b.arspack", "2.0", "two", New String("b"c, 64)), Path.Combine(bundled, "b.arspack"))
        ' Passing Nothing keeps the default limits, and the fourth argument is the bundled folder
        ' that ReadState scans.
        Dim backend As New RegulatoryPackManagerBackend(New Version(1, 0), Path.Combine(_root, "store"), Nothing, bundled)

        Dim state = backend.ReadState()

        ' The valid bundled pack is listed without any explicit Install. The broken one becomes an
        ' issue whose installation path names the bundled file.
        Assert.Equal("1.0", Assert.Single(state.Packs).Manifest.PackVersion)
        Dim issue = Assert.Single(state.Issues)
        Assert.Equal("BUNDLED_PACK_FILE_HASH_MISMATCH", issue.ErrorCode)
        Assert.EndsWith("b.arspack", issue.InstallationPath)
    End Sub

    <Fact>
    Public Sub PackHoldingItsIchDtdIsStructuralPreviewReadyAndBindsADraftSequenceThatFreezes()
        Dim dtd = "<!ELEMENT ectd:ectd ANY>"
        ' The DTD hash is computed from the same UTF-8 bytes that BuildPack writes, so the asset
        ' checksum in sources.json matches the packed file.
        Dim dtdSha256 = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(dtd))).ToLowerInvariant()
        ' profile.json, sources.json and evidence.json all share this identity fragment.
        Dim identity = "'schemaVersion':1,'profileId':'test-profile','snapshotDate':'2026-01-01'"
        ' Each JSON text is written with single quotes and becomes valid JSON when Replace swaps
        ' them for double quotes. The asset's contentPath points at the DTD entry added last.
        Dim files As New Dictionary(Of String, String) From {
            {"content/profile.json", ("{" & identity & ",'displayName':'Test','scopeStatus':'test'," &
                "'pack':{'packId':'test-pack','packVersion':'1.0','createdAtUtc':'2026-01-01T00:00:00Z','minimumApplicationVersion':'1.0'}," &
                "'standard':{'name':'eCTD','version':'3.2.2','maintainer':'ICH'}," &
                "'region':{'code':'EU','module1ImplementationGuideVersion':'3.1.1','module1DtdVersion':'3.1','validationCriteriaVersion':'8.2','effectiveFrom':'2025-12-01'}," &
                "'studyTaggingFile':{'specificationVersion':'2.6.1','dtdVersion':'2.2','stylesheetVersion':'2.2','validValuesVersion':'6.0'}}").Replace("'"c, """"c)},
            {"content/sources.json", ("{" & identity & ",'sources':[{'sourceId':'ich','publisher':'ICH','title':'eCTD 3.2.2'," &
                "'url':'https://www.ich.org/','licenseId':'ich','downloadPolicy':'pinned-optional'}]," &
                "'packAssets':[{'assetId':'ich-ectd-322-dtd','sourceId':'ich','downloadUrl':'https://www.ich.org/ectd.zip'," &
                "'contentPath':'content/assets/ich-ectd-3-2.dtd','checksum':{'algorithm':'SHA256','value':'" & dtdSha256 & "','claimUrl':'https://www.ich.org/'}}]}").Replace("'"c, """"c)},
            {"content/evidence.json", ("{" & identity & ",'claims':[{'evidenceId':'ich','topic':'ich','status':'verified'," &
                "'statement':'eCTD 3.2.2','sourceIds':['ich'],'locator':'spec'}]}").Replace("'"c, """"c)},
            {"content/assets/ich-ectd-3-2.dtd", dtd}}
        Dim storage = Path.Combine(_root, "store")
        Dim manager As New RegulatoryPackManagerBackend(New Version(1, 2), storage)
        Dim installed = manager.Install(BuildPack("ectd.arspack", "1.0", "notes", extraFiles:=files)).Descriptor
        ' The resolver reads the same store through its own catalog and verifier, using the same
        ' application version, so it sees the pack that Install just put there.
        Dim resolver = New EctdInstalledRegulatoryPackResolver(New RegulatoryContentPackCatalog(New RegulatoryContentPackVerifier(New Version(1, 2), Nothing), storage))
        Dim selection As New EctdRegulatoryPackSelectionBackend(manager, resolver)
        Dim project = Path.Combine(_root, "project")
        ' The draft sequence holds one PDF-like payload, and the project it creates is where
        ' selection and binding are read and written.
        Dim draft = TestProjects.CreateEctdDraftSequence(project, Encoding.ASCII.GetBytes("%PDF-1.4 quality overall summary"))

        ' With its DTD present and the hash matching, the single candidate is rated
        ' StructuralPreviewReady and is eligible for binding.
        Dim candidate = Assert.Single(selection.ReadState(project).Candidates)
        Assert.Equal(EctdRegulatoryPackReadiness.StructuralPreviewReady, candidate.Readiness)
        Assert.True(candidate.Eligible)
        Dim binding = selection.BindSequence(project, draft.SequenceId, EctdInstalledRegulatoryPackResolver.CreateReference(installed), Nothing)
        Assert.Equal(installed.ManifestSha256, binding.Pack.ManifestSha256)

        ' The bound sequence can now freeze.
        draft = EctdLifecycleAuthoringService.ReadSnapshot(project).Sequences.Single()
        Dim frozen = EctdLifecycleAuthoringService.TransitionSequence(project, draft.SequenceId, draft.Revision, EctdAuthoringSequenceStatus.Frozen)
        ' The frozen sequence is built to a zip through the same resolver, and the artifact
        ' receipt from that build is passed to the publish transition.
        Dim built = New EctdBoundSequencePackageService(resolver).Build(New EctdBoundSequencePackageRequest With {
            .ProjectFolder = project, .SequenceId = frozen.SequenceId, .DestinationPath = Path.Combine(_root, "package.zip"), .OutputMode = EctdSequencePackageOutputMode.Zip})
        Assert.Equal(EctdAuthoringSequenceStatus.Published,
                     EctdLifecycleAuthoringService.TransitionSequence(project, frozen.SequenceId, frozen.Revision, EctdAuthoringSequenceStatus.Published, built.PackageResult.ArtifactReceipt).Status)
    End Sub
End Class
