Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports LorvaRo.RegulatoryPacks

Public Class RegulatoryPackTests
    Implements IDisposable

    Private ReadOnly _root As String = TestProjects.NewTempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        TestProjects.DeleteFolder(_root)
    End Sub

    ''' <summary>
    ''' Writes a .arspack holding manifest.json and one content file. declaredSha256 overrides the
    ''' hash written into the manifest.
    ''' </summary>
    Private Function BuildPack(fileName As String, packVersion As String, content As String, Optional declaredSha256 As String = Nothing) As String
        Dim bytes = Encoding.UTF8.GetBytes(content)
        Dim manifest As New RegulatoryContentPackManifest With {
            .PackId = "test-pack", .PackVersion = packVersion, .ProfileId = "test-profile",
            .Standard = "eCTD", .StandardVersion = "3.2.2", .MinimumApplicationVersion = "1.0",
            .CreatedAtUtc = New DateTimeOffset(2026, 1, 1, 0, 0, 0, TimeSpan.Zero)}
        manifest.Files.Add(New RegulatoryContentPackFile With {
            .Path = "content/notes.txt", .Length = bytes.Length,
            .Sha256 = If(declaredSha256, Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant())})
        Dim packagePath = Path.Combine(_root, fileName)
        Using archive = ZipFile.Open(packagePath, ZipArchiveMode.Create)
            Using stream = archive.CreateEntry("manifest.json").Open()
                JsonSerializer.Serialize(stream, manifest)
            End Using
            Using stream = archive.CreateEntry("content/notes.txt").Open()
                stream.Write(bytes, 0, bytes.Length)
            End Using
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
        Assert.True(backend.Install(packagePath).AlreadyInstalled)

        Dim state = backend.ReadState()
        Dim listed = Assert.Single(state.Packs)
        Assert.Empty(state.Issues)
        Assert.Equal(first.Descriptor.ManifestSha256, listed.ManifestSha256)
        Assert.Equal("test-pack", listed.Manifest.PackId)
        Assert.True(File.Exists(Path.Combine(listed.ContentRootPath, "notes.txt")))

        ' A changed installed file drops the pack from the catalog and reports why.
        File.WriteAllText(Path.Combine(listed.ContentRootPath, "notes.txt"), "HELLO")
        state = backend.ReadState()
        Assert.Empty(state.Packs)
        Assert.Equal("PACK_FILE_HASH_MISMATCH", Assert.Single(state.Issues).ErrorCode)
    End Sub

    <Fact>
    Public Sub PacksBreakingAHashALimitOrTheVersionRangeAreRefused()
        Dim storage = Path.Combine(_root, "store")
        Dim backend As New RegulatoryPackManagerBackend(New Version(1, 2), storage)
        Dim badHash = BuildPack("bad-hash.arspack", "1.0", "hello", New String("a"c, 64))
        Assert.Equal("PACK_FILE_HASH_MISMATCH", Assert.Throws(Of RegulatoryContentPackException)(Sub() backend.Install(badHash)).ErrorCode)

        Dim tight As New RegulatoryPackManagerBackend(New Version(1, 2), storage, New RegulatoryContentPackLimits With {.MaximumSingleContentFileBytes = 4})
        Dim large = BuildPack("large.arspack", "1.1", "hello")
        Assert.Equal("PACK_FILE_TOO_LARGE", Assert.Throws(Of RegulatoryContentPackException)(Sub() tight.Install(large)).ErrorCode)

        Dim old As New RegulatoryPackManagerBackend(New Version(0, 9), storage)
        Assert.Equal("PACK_APPLICATION_VERSION_UNSUPPORTED", Assert.Throws(Of RegulatoryContentPackException)(Sub() old.Install(large)).ErrorCode)

        ' Nothing refused was left behind, staging folders included.
        Assert.Empty(Directory.GetFileSystemEntries(storage))
    End Sub

    <Fact>
    Public Sub BundledPacksInstallAndBrokenOnesBecomeIssues()
        Dim bundled = Path.Combine(_root, "bundled")
        Directory.CreateDirectory(bundled)
        File.Move(BuildPack("a.arspack", "1.0", "one"), Path.Combine(bundled, "a.arspack"))
        File.Move(BuildPack("b.arspack", "2.0", "two", New String("b"c, 64)), Path.Combine(bundled, "b.arspack"))
        Dim backend As New RegulatoryPackManagerBackend(New Version(1, 0), Path.Combine(_root, "store"), Nothing, bundled)

        Dim state = backend.ReadState()

        Assert.Equal("1.0", Assert.Single(state.Packs).Manifest.PackVersion)
        Dim issue = Assert.Single(state.Issues)
        Assert.Equal("BUNDLED_PACK_FILE_HASH_MISMATCH", issue.ErrorCode)
        Assert.EndsWith("b.arspack", issue.InstallationPath)
    End Sub
End Class
