' Builds an eCTD sequence package against the exact regulatory pack frozen into the sequence's
' binding. It refuses to continue if the installed pack differs in identity, targets another
' standard, or lacks structural assets. Build reads the frozen binding, resolves the pack by its
' reference, and copies the verified DTD assets into a fresh temporary workspace. It then passes a
' request pointing at that workspace to EctdSequencePackageService.Build, whose registrar callback
' runs VerifyAndRecordCanonicalPackage to check the produced archive before it is recorded. Files
' and directories created in the workspace are tracked in lists, so the Finally block removes
' exactly those.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports LorvaRo.RegulatoryPacks

Namespace Ectd

''' <summary>
''' The only instance state is the resolver; everything else is a local of Build, so two builds on
''' one instance share nothing but the resolver.
''' </summary>
Public NotInheritable Class EctdBoundSequencePackageService
    ''' <summary>
    ''' Every asset ContentPath must begin with this prefix once backslashes become slashes;
    ''' LogicalContentPath strips it, so "content/ich/a.dtd" becomes "ich/a.dtd".
    ''' </summary>
    Private Const ContentPrefix As String = "content/"
    Private ReadOnly _resolver As EctdInstalledRegulatoryPackResolver

    Public Sub New(resolver As EctdInstalledRegulatoryPackResolver)
        If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))
        _resolver = resolver
    End Sub

    ''' <summary>
    ''' The result pairs the inner build's result with the binding's pack snapshot rather than the
    ''' resolved pack, so callers see the identity that was frozen. Each failed precondition throws
    ''' EctdSequencePackageException with a BOUND_-prefixed code.
    ''' </summary>
    Public Function Build(
        request As EctdBoundSequencePackageRequest,
        Optional operationContext As DossierOperationContext = Nothing
    ) As EctdBoundSequencePackageResult
        If request Is Nothing Then Throw PackageError("REQUEST_REQUIRED", "A bound sequence package request is required.")
        ' Without a caller context, a new EctdSequencePublish context is created, so cancellation
        ' and progress still flow through one object for the whole build.
        Dim context = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdSequencePublish, Nothing))
        context.ThrowIfCancellationRequested()
        context.Report("ectd-bound-package.resolve", 0L, 0L, "")
        ' The pack comes from the binding stored in the project folder, not from the request, so a
        ' caller cannot choose a different pack for an already bound sequence.
        Dim frozen = EctdRegulatoryPackBindingService.ReadFrozenSequenceBinding(request.ProjectFolder, request.SequenceId, context)
        Dim binding = frozen.Binding
        ' This one reference drives resolution, the inner request and the manifest check in
        ' VerifyAndRecordCanonicalPackage, so all three stages compare against the same four
        ' identity values.
        Dim reference As New RegulatoryPacks.EctdRegulatoryPackReference With {
            .ProfileId = binding.Pack.ProfileId,
            .PackId = binding.Pack.PackId,
            .PackVersion = binding.Pack.PackVersion,
            .ManifestSha256 = binding.Pack.ManifestSha256
        }
        Dim pack As RegulatoryPacks.EctdResolvedRegulatoryPack
        Try
            pack = _resolver.ResolveExact(reference, context.CancellationToken)
        Catch ex As RegulatoryPacks.RegulatoryContentPackException
            ' The resolver's code is appended to BOUND_PACK_, so a resolver code X surfaces as
            ' BOUND_PACK_X, with the original kept as the inner exception.
            Throw New EctdSequencePackageException("BOUND_PACK_" & ex.ErrorCode, "The exact regulatory pack bound to the sequence is unavailable or invalid: " & ex.Message, Nothing, ex)
        End Try
        ' ResolveExact receives only four identity fields; EnsureSameIdentity also compares the
        ' standard, region, regional module and validation rules versions held in the snapshot.
        EnsureSameIdentity(binding.Pack, pack)
        EnsurePublisherCompatibility(pack)
        If Not pack.IsStructuralPreviewReady Then
            Throw PackageError("BOUND_PACK_STRUCTURAL_ASSETS_MISSING", "The bound regulatory pack does not contain the verified ICH DTD assets required for structural packaging.")
        End If
        ' tempParent is kept so DeleteWorkspace can confirm the workspace is still a direct child
        ' of the temp directory before it deletes anything.
        Dim tempParent = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath()))
        Dim workspace = Path.Combine(tempParent, "welromex-ectd-bound-assets-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(workspace)
        Dim createdFiles As New List(Of String)()
        ' The workspace is seeded here so cleanup removes it last: as the shortest path, it sorts
        ' after all of its subdirectories.
        Dim createdDirectories As New List(Of String) From {workspace}
        Try
            context.Report("ectd-bound-package.materialize-assets", 0L, 0L, "")
            Dim assets = MaterializeStructuralAssets(pack, workspace, createdFiles, createdDirectories, context)
            ' AssetRootPath makes the inner build read DTDs from the extracted copies.
            ' ExpectedAssetReceipts carries the manifest hash and size of each copy, keyed by its
            ' workspace-relative path. The registrar lambda captures the project folder,
            ' reference, frozen binding and context, so the inner service only has to supply its
            ' result and the canonical stream.
            Dim internalRequest As New EctdSequencePackageRequest With {
                .ProjectFolder = request.ProjectFolder,
                .SequenceId = request.SequenceId,
                .DestinationPath = request.DestinationPath,
                .OutputMode = request.OutputMode,
                .AssetRootPath = workspace,
                .IchDtdRelativePath = assets.MainDtdRelativePath,
                .WhitelistedAssetRelativePaths = assets.AdditionalRelativePaths,
                .RegulatoryPackReference = reference,
                .ExpectedAssetReceipts = assets.ExpectedReceipts,
                .EuModule1Policy = pack.EuModule1Policy,
                .CanonicalArtifactRegistrar = Sub(candidateResult, canonicalInput) VerifyAndRecordCanonicalPackage(request.ProjectFolder, candidateResult, canonicalInput, reference, frozen, context)
            }
            Dim result = EctdSequencePackageService.Build(internalRequest, context)
            Return New EctdBoundSequencePackageResult(result, binding.Pack)
        Finally
            ' Runs on success, failure or cancellation, so the temporary assets never outlive the
            ' call.
            DeleteWorkspace(tempParent, workspace, createdFiles, createdDirectories)
        End Try
    End Function

    ''' <summary>
    ''' Picks assets in one of two modes, then sorts them ordinally by ContentPath for a stable
    ''' order. In EU mode it takes the ids listed in EuRuntimeAssetIds and flattens each to its file
    ''' name. Otherwise it takes the base DTD plus everything beneath its directory, keeping paths
    ''' relative to that directory. For example, a base of content/ich/dtd/a.dtd and an asset
    ''' content/ich/dtd/mod/x.mod yield a.dtd and mod/x.mod.
    ''' </summary>
    Private Shared Function MaterializeStructuralAssets(
        pack As RegulatoryPacks.EctdResolvedRegulatoryPack,
        workspace As String,
        createdFiles As List(Of String),
        createdDirectories As List(Of String),
        context As DossierOperationContext
    ) As MaterializedAssets
        Dim base = pack.RequireAsset("ich-ectd-322-dtd")
        Dim baseLogical = LogicalContentPath(base.ContentPath)
        Dim baseDirectory = LogicalDirectory(baseLogical)
        ' EU mode needs both regional-complete readiness and a non-null EU policy; either one
        ' alone falls back to the ICH directory selection.
        Dim euRuntimeComplete = pack.Readiness = RegulatoryPacks.EctdRegulatoryPackReadiness.RegionalStructuralAssetsComplete AndAlso pack.EuModule1Policy IsNot Nothing
        Dim assets = If(euRuntimeComplete,
            pack.Assets.Values.Where(Function(item) RegulatoryPacks.EctdInstalledRegulatoryPackResolver.EuRuntimeAssetIds.Contains(item.AssetId)).OrderBy(Function(item) item.ContentPath, StringComparer.Ordinal).ToList(),
            pack.Assets.Values.Where(Function(item)
                                         Dim itemLogical = LogicalContentPath(item.ContentPath)
                                         Return String.Equals(itemLogical, baseLogical, StringComparison.Ordinal) OrElse itemLogical.StartsWith(baseDirectory & "/", StringComparison.Ordinal)
                                     End Function).OrderBy(Function(item) item.ContentPath, StringComparer.Ordinal).ToList())
        Dim relativePaths As New List(Of String)()
        Dim receipts As New Dictionary(Of String, EctdExpectedPackageAssetReceipt)(StringComparer.OrdinalIgnoreCase)
        Dim mainDtd = String.Empty
        For Each asset In assets
            context.ThrowIfCancellationRequested()
            Dim logical = LogicalContentPath(asset.ContentPath)
            ' When the base DTD sits directly under content/, baseDirectory is empty and the whole
            ' logical path is used; otherwise the directory and its trailing slash are cut off.
            Dim relative = If(euRuntimeComplete,
                Path.GetFileName(logical),
                If(baseDirectory.Length = 0, logical, logical.Substring(baseDirectory.Length + 1)))
            ' Any ".." substring is rejected, even inside a name such as "a..b"; the prefix check
            ' below catches whatever else would resolve outside.
            If relative.Length = 0 OrElse relative.Contains("..", StringComparison.Ordinal) Then Throw PackageError("BOUND_PACK_ASSET_PATH_INVALID", "A bound pack asset path is invalid.")
            Dim extractedPath = Path.GetFullPath(Path.Combine(workspace, relative.Replace("/"c, Path.DirectorySeparatorChar)))
            ' The trailing separator stops a sibling directory whose name merely starts with the
            ' workspace name from passing the prefix test.
            Dim workspacePrefix = Path.TrimEndingDirectorySeparator(Path.GetFullPath(workspace)) & Path.DirectorySeparatorChar
            If Not extractedPath.StartsWith(workspacePrefix, StringComparison.OrdinalIgnoreCase) Then
                Throw PackageError("BOUND_PACK_ASSET_PATH_INVALID", "A bound pack asset escaped its isolated workspace.")
            End If
            EnsureWorkspaceDirectory(workspace, Path.GetDirectoryName(extractedPath), createdDirectories)
            ' The path is recorded before the file is opened, so a partly written file from a
            ' failed or cancelled copy is still deleted.
            createdFiles.Add(extractedPath)
            Using input = pack.OpenVerifiedAsset(asset.AssetId)
                ' CreateNew fails if the file already exists, so two EU assets that share a file
                ' name fail here rather than one silently overwriting the other.
                Using output As New FileStream(extractedPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    CopyVerifiedStream(input, output, context)
                End Using
            End Using
            ' Receipts are keyed case-insensitively, and Add throws on a repeated key. Hash and
            ' size come from the asset record, not from the written file.
            receipts.Add(relative, New EctdExpectedPackageAssetReceipt With {.Sha256 = asset.ManifestSha256, .Size = asset.Length})
            ' The base asset is found by a case-insensitive id match; it becomes the main DTD, and
            ' every other asset goes into the additional paths.
            If String.Equals(asset.AssetId, base.AssetId, StringComparison.OrdinalIgnoreCase) Then
                mainDtd = relative
            Else
                relativePaths.Add(relative)
            End If
        Next
        ' In EU mode the base DTD is extracted only if its id is among the EU runtime ids;
        ' otherwise nothing sets mainDtd and this throws.
        If mainDtd.Length = 0 Then Throw PackageError("BOUND_PACK_STRUCTURAL_ASSETS_MISSING", "The verified ICH DTD was not materialized.")
        Return New MaterializedAssets(mainDtd, relativePaths, receipts)
    End Function


    ''' <summary>
    ''' Unlike the workspace extraction, this writes four fixed placements under a caller-supplied
    ''' sequence root. It does not track the files it creates. After each write, it reads the file
    ''' back and compares its length and SHA-256 with the asset record, throwing
    ''' BOUND_ASSET_SHA256_MISMATCH on any difference.
    ''' </summary>
    Friend Shared Sub MaterializeEuModule1Assets(pack As RegulatoryPacks.EctdResolvedRegulatoryPack, sequenceRoot As String, context As DossierOperationContext)
        If pack Is Nothing OrElse pack.Readiness <> RegulatoryPacks.EctdRegulatoryPackReadiness.RegionalStructuralAssetsComplete OrElse pack.EuModule1Policy Is Nothing Then
            Throw PackageError("BOUND_PACK_EU_MODULE1_ASSETS_MISSING", "The exact pack does not contain the complete verified EU Module 1 runtime.")
        End If
        ' Each pair is an asset id and its destination relative to sequenceRoot, written with
        ' forward slashes that are converted for the platform below.
        Dim placements = New (String, String)() {
            ("eu-m1-31-dtd", "util/dtd/eu-regional.dtd"),
            ("eu-m1-31-envelope", "util/dtd/eu-envelope.mod"),
            ("eu-m1-31-leaf", "util/dtd/eu-leaf.mod"),
            ("eu-m1-31-stylesheet", "util/style/eu-regional.xsl")
        }
        For Each placement In placements
            context.ThrowIfCancellationRequested()
            Dim asset = pack.RequireAsset(placement.Item1)
            Dim destinationPath = Path.GetFullPath(Path.Combine(sequenceRoot, placement.Item2.Replace("/"c, Path.DirectorySeparatorChar)))
            ' The destination is confined to sequenceRoot before any directory is created.
            If Not EctdSequencePackageService.IsStrictlyInside(sequenceRoot, destinationPath) Then
                Throw PackageError("BOUND_PACK_ASSET_PATH_INVALID", "An EU Module 1 asset escaped its preflight workspace.")
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(destinationPath))
            Using input = pack.OpenVerifiedAsset(asset.AssetId)
                Using output As New FileStream(destinationPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    CopyVerifiedStream(input, output, context)
                    ' The data is flushed through to disk, and the stream is closed before the
                    ' length and hash are read back from the file.
                    output.Flush(flushToDisk:=True)
                End Using
            End Using
            ' The hash comparison ignores case, so the manifest may store either hex case.
            If New FileInfo(destinationPath).Length <> asset.Length OrElse
               Not String.Equals(EctdSequencePackageService.ComputeSha256(destinationPath, context), asset.ManifestSha256, StringComparison.OrdinalIgnoreCase) Then
                Throw PackageError("BOUND_ASSET_SHA256_MISMATCH", "A verified EU Module 1 asset changed during preflight materialization.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' New Byte(81919) gives an 81920-byte buffer. Cancellation is checked before each read, so a
    ''' cancel takes effect between chunks. The final Flush does not force data to disk.
    ''' </summary>
    Private Shared Sub CopyVerifiedStream(input As Stream, output As Stream, context As DossierOperationContext)
        Dim buffer As Byte() = New Byte(81919) {}
        While True
            context.ThrowIfCancellationRequested()
            Dim read = input.Read(buffer, 0, buffer.Length)
            If read = 0 Then Exit While
            output.Write(buffer, 0, read)
        End While
        output.Flush()
    End Sub

    ''' <summary>
    ''' A null value is treated as empty and then rejected. The prefix match is case-sensitive, so
    ''' "Content/a.dtd" fails, while "content\ich\a.dtd" becomes "ich/a.dtd".
    ''' </summary>
    Private Shared Function LogicalContentPath(value As String) As String
        Dim normalized = If(value, String.Empty).Replace("\"c, "/"c)
        If Not normalized.StartsWith(ContentPrefix, StringComparison.Ordinal) Then
            Throw PackageError("BOUND_PACK_ASSET_PATH_INVALID", "A bound pack asset is outside content/.")
        End If
        Return normalized.Substring(ContentPrefix.Length)
    End Function

    ''' <summary>
    ''' "ich/dtd/a.dtd" gives "ich/dtd"; a path with no slash, such as "a.dtd", gives an empty
    ''' string, meaning the content root.
    ''' </summary>
    Private Shared Function LogicalDirectory(value As String) As String
        Dim separator = value.LastIndexOf("/"c)
        Return If(separator >= 0, value.Substring(0, separator), String.Empty)
    End Function

    ''' <summary>
    ''' All fields are compared ordinally except the manifest hash, which ignores case so hex casing
    ''' differences do not cause a mismatch.
    ''' </summary>
    Friend Shared Sub EnsureSameIdentity(expected As EctdRegulatoryPackSnapshot, actual As RegulatoryPacks.EctdResolvedRegulatoryPack)
        If Not String.Equals(expected.ProfileId, actual.ProfileId, StringComparison.Ordinal) OrElse
           Not String.Equals(expected.PackId, actual.PackId, StringComparison.Ordinal) OrElse
           Not String.Equals(expected.PackVersion, actual.PackVersion, StringComparison.Ordinal) OrElse
           Not String.Equals(expected.ManifestSha256, actual.ManifestSha256, StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(expected.Standard, actual.Standard, StringComparison.Ordinal) OrElse
           Not String.Equals(expected.StandardVersion, actual.StandardVersion, StringComparison.Ordinal) OrElse
           Not String.Equals(expected.Region, actual.Region, StringComparison.Ordinal) OrElse
           Not String.Equals(expected.RegionalModuleVersion, actual.RegionalModuleVersion, StringComparison.Ordinal) OrElse
           Not String.Equals(expected.ValidationRulesVersion, actual.ValidationRulesVersion, StringComparison.Ordinal) Then
            Throw PackageError("BOUND_PACK_IDENTITY_MISMATCH", "The installed regulatory pack does not match the sequence binding.")
        End If
    End Sub

    ''' <summary>
    ''' The standard and version must equal "eCTD" and "3.2.2" exactly, case included. Region and
    ''' the two versions only need to be non-blank; any value is accepted.
    ''' </summary>
    Private Shared Sub EnsurePublisherCompatibility(pack As RegulatoryPacks.EctdResolvedRegulatoryPack)
        If Not String.Equals(pack.Standard, "eCTD", StringComparison.Ordinal) OrElse
           Not String.Equals(pack.StandardVersion, "3.2.2", StringComparison.Ordinal) OrElse
           String.IsNullOrWhiteSpace(pack.Region) OrElse
           String.IsNullOrWhiteSpace(pack.RegionalModuleVersion) OrElse
           String.IsNullOrWhiteSpace(pack.ValidationRulesVersion) Then
            Throw PackageError("BOUND_PACK_PUBLISHER_INCOMPATIBLE", "The bound regulatory pack is not compatible with the ICH eCTD 3.2.2 structural publisher.")
        End If
    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: path check, byte-for-byte receipt check, manifest parse and
    ''' comparison, and recording last. The artifact is recorded only after every check passes,
    ''' together with the lowercase hex SHA-256 of the exact manifest bytes.
    ''' </summary>
    Private Shared Sub VerifyAndRecordCanonicalPackage(
        projectFolder As String,
        result As EctdSequencePackageResult,
        canonicalInput As Stream,
        reference As RegulatoryPacks.EctdRegulatoryPackReference,
        frozenBinding As EctdFrozenSequencePackBinding,
        context As DossierOperationContext
    )
        Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(projectFolder))
        ' The receipt's relative path must resolve, ignoring case, to
        ' ECTD/PUBLISHED/<sequenceId>/<sequenceNumber>.zip under the project root; for example,
        ' sequence S1 numbered 0001 must be ECTD/PUBLISHED/S1/0001.zip.
        Dim expectedPath = Path.GetFullPath(Path.Combine(root, result.ArtifactReceipt.ProjectRelativePath.Replace("/"c, Path.DirectorySeparatorChar)))
        Dim canonicalPath = Path.Combine(root, "ECTD", "PUBLISHED", result.SequenceId, result.SequenceNumber & ".zip")
        If Not String.Equals(expectedPath, Path.GetFullPath(canonicalPath), StringComparison.OrdinalIgnoreCase) Then
            Throw PackageError("BOUND_PACKAGE_CANONICAL_PATH_INVALID", "The bound package receipt is not canonical.")
        End If
        VerifyCanonicalReceipt(canonicalInput, result.ArtifactReceipt, context)
        Dim manifestShaValue As String
        Try
            ' VerifyCanonicalReceipt leaves the stream at its end, so it is rewound here.
            ' leaveOpen keeps the caller's stream open after the archive is disposed.
            canonicalInput.Position = 0
            Using archive As New ZipArchive(canonicalInput, ZipArchiveMode.Read, leaveOpen:=True)
                Dim manifests = archive.Entries.Where(Function(item) String.Equals(item.FullName, "package-manifest.json", StringComparison.Ordinal)).ToArray()
                ' There must be exactly one entry with this exact name, with a declared
                ' uncompressed size from 1 to 1048576 bytes. The cap keeps the CInt conversion and
                ' buffer allocation within Integer range.
                If manifests.Length <> 1 OrElse manifests(0).Length <= 0 OrElse manifests(0).Length > 1048576 Then
                    Throw PackageError("BOUND_PACKAGE_MANIFEST_INVALID", "The canonical package manifest is missing or invalid.")
                End If
                Dim buffer = New Byte(CInt(manifests(0).Length) - 1) {}
                Using manifestStream = manifests(0).Open()
                    Dim offset = 0
                    ' Read may return fewer bytes than requested, so the loop runs until the
                    ' buffer is full. A zero read before then means the entry is shorter than
                    ' declared.
                    While offset < buffer.Length
                        Dim read = manifestStream.Read(buffer, offset, buffer.Length - offset)
                        If read = 0 Then Throw PackageError("BOUND_PACKAGE_MANIFEST_INVALID", "The canonical package manifest is truncated.")
                        offset += read
                    End While
                    ' A byte left after the declared length means the entry is longer than its
                    ' header claims.
                    If manifestStream.ReadByte() <> -1 Then Throw PackageError("BOUND_PACKAGE_MANIFEST_INVALID", "The canonical package manifest length is invalid.")
                End Using
                Using document = JsonDocument.Parse(New ReadOnlyMemory(Of Byte)(buffer))
                    Dim manifest = document.RootElement
                    ' JsonEquals treats a non-object root, a missing property or a non-string
                    ' value as a mismatch, so any of these fails the whole check.
                    If Not JsonEquals(manifest, "scopeStatus", "structural-preview-not-full-eu-vc-8.2") OrElse
                       Not JsonEquals(manifest, "dossierStandard", "ectd") OrElse
                       Not JsonEquals(manifest, "standardVersion", "3.2.2") OrElse
                       Not JsonEquals(manifest, "sequenceId", result.SequenceId) OrElse
                       Not JsonEquals(manifest, "sequenceNumber", result.SequenceNumber) OrElse
                       Not JsonEquals(manifest, "regulatoryProfileId", reference.ProfileId) OrElse
                       Not JsonEquals(manifest, "regulatoryPackId", reference.PackId) OrElse
                       Not JsonEquals(manifest, "regulatoryPackVersion", reference.PackVersion) OrElse
                       Not JsonEquals(manifest, "regulatoryPackManifestSha256", reference.ManifestSha256) Then
                        Throw PackageError("BOUND_PACKAGE_MANIFEST_MISMATCH", "The canonical package manifest does not match its sequence and bound pack.")
                    End If
                    manifestShaValue = Convert.ToHexString(SHA256.HashData(buffer)).ToLowerInvariant()
                End Using
            End Using
        Catch ex As EctdSequencePackageException
            Throw
        Catch ex As JsonException
            Throw New EctdSequencePackageException("BOUND_PACKAGE_MANIFEST_INVALID", "The canonical package manifest is not valid JSON.", Nothing, ex)
        Catch ex As InvalidDataException
            Throw New EctdSequencePackageException("BOUND_PACKAGE_ARCHIVE_INVALID", "The canonical bound package is not a valid ZIP archive.", Nothing, ex)
        End Try
        ' A cancel that arrives during verification stops the call before anything is recorded.
        context.ThrowIfCancellationRequested()
        ' The revisions are the ones read at the start of Build, not re-read here, so the record
        ' refers to the binding state that the package was built from.
        EctdRegulatoryPackBindingService.RecordBoundPackageArtifact(
            projectFolder,
            result.SequenceId,
            frozenBinding.SequenceRevision,
            frozenBinding.Binding.Revision,
            frozenBinding.Binding.Pack.ManifestSha256,
            result.ArtifactReceipt,
            manifestShaValue,
            context)
    End Sub


    ''' <summary>
    ''' The stream must be readable and seekable, and its length must equal the receipt size before
    ''' any hashing. The hash is compared as lowercase hex with an ordinal match, so it matches only
    ''' a lowercase receipt value. Both failure paths raise the same code.
    ''' </summary>
    Private Shared Sub VerifyCanonicalReceipt(input As Stream, receipt As EctdArtifactReceipt, context As DossierOperationContext)
        If input Is Nothing OrElse Not input.CanRead OrElse Not input.CanSeek OrElse input.Length <> receipt.Size Then
            Throw PackageError("BOUND_PACKAGE_RECEIPT_MISMATCH", "The canonical package no longer matches its immutable receipt.")
        End If
        input.Position = 0
        Using hasher = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
            Dim buffer As Byte() = New Byte(81919) {}
            While True
                context.ThrowIfCancellationRequested()
                Dim read = input.Read(buffer, 0, buffer.Length)
                If read = 0 Then Exit While
                hasher.AppendData(buffer, 0, read)
            End While
            If Not String.Equals(Convert.ToHexString(hasher.GetHashAndReset()).ToLowerInvariant(), receipt.Sha256, StringComparison.Ordinal) Then
                Throw PackageError("BOUND_PACKAGE_RECEIPT_MISMATCH", "The canonical package no longer matches its immutable receipt.")
            End If
        End Using
    End Sub

    Private Shared Function JsonEquals(root As JsonElement, propertyName As String, expected As String) As Boolean
        Dim value As JsonElement
        Return root.ValueKind = JsonValueKind.Object AndAlso root.TryGetProperty(propertyName, value) AndAlso value.ValueKind = JsonValueKind.String AndAlso String.Equals(value.GetString(), expected, StringComparison.Ordinal)
    End Function


    ''' <summary>
    ''' Walks up from directoryPath to the workspace root, pushing each level, then pops so that
    ''' parents are created before children. Each level is recorded once for cleanup. A
    ''' directoryPath equal to the root creates nothing.
    ''' </summary>
    Private Shared Sub EnsureWorkspaceDirectory(workspace As String, directoryPath As String, createdDirectories As List(Of String))
        Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(workspace))
        Dim current = Path.TrimEndingDirectorySeparator(Path.GetFullPath(directoryPath))
        If Not String.Equals(current, root, StringComparison.OrdinalIgnoreCase) AndAlso Not current.StartsWith(root & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw PackageError("BOUND_PACK_ASSET_PATH_INVALID", "A bound pack asset directory escaped its workspace.")
        Dim missing As New Stack(Of String)()
        While Not String.Equals(current, root, StringComparison.OrdinalIgnoreCase)
            missing.Push(current)
            current = Path.GetDirectoryName(current)
        End While
        While missing.Count > 0
            Dim pendingDirectory = missing.Pop()
            Directory.CreateDirectory(pendingDirectory)
            If Not createdDirectories.Contains(pendingDirectory, StringComparer.OrdinalIgnoreCase) Then createdDirectories.Add(pendingDirectory)
        End While
    End Sub

    ''' <summary>
    ''' Does nothing unless the workspace is still a direct child of the temp directory. Files are
    ''' deleted in reverse creation order. Directories are deleted longest path first and
    ''' non-recursively, so a directory holding anything unrecorded stays in place. Each error is
    ''' swallowed, so cleanup never replaces the exception that ended Build.
    ''' </summary>
    Private Shared Sub DeleteWorkspace(parentPath As String, workspace As String, createdFiles As IEnumerable(Of String), createdDirectories As IEnumerable(Of String))
        Dim safeParent = Path.TrimEndingDirectorySeparator(Path.GetFullPath(parentPath))
        Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(workspace))
        If Not String.Equals(Path.GetDirectoryName(root), safeParent, StringComparison.OrdinalIgnoreCase) Then Return
        For Each filePath In createdFiles.Reverse()
            Try
                If File.Exists(filePath) AndAlso ExistingPathChainHasNoReparsePoints(root, filePath) Then File.Delete(filePath)
            Catch
            End Try
        Next
        For Each createdDirectory In createdDirectories.Distinct(StringComparer.OrdinalIgnoreCase).OrderByDescending(Function(item) item.Length)
            Try
                If Directory.Exists(createdDirectory) AndAlso ExistingPathChainHasNoReparsePoints(root, createdDirectory) Then Directory.Delete(createdDirectory, recursive:=False)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns false if the target resolves outside the root, or if any component from the root
    ''' down is missing or is a reparse point. For root W and target W/mod/x.mod, it checks W, W/mod
    ''' and W/mod/x.mod in that order.
    ''' </summary>
    Private Shared Function ExistingPathChainHasNoReparsePoints(rootPath As String, targetPath As String) As Boolean
        Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(rootPath))
        Dim target = Path.GetFullPath(targetPath)
        Dim relative = Path.GetRelativePath(root, target)
        If relative = ".." OrElse relative.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) OrElse Path.IsPathRooted(relative) Then Return False
        Dim current = root
        If PathExistsAsReparsePoint(current) Then Return False
        For Each part In relative.Split(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
            current = Path.Combine(current, part)
            If Not File.Exists(current) AndAlso Not Directory.Exists(current) Then Return False
            If PathExistsAsReparsePoint(current) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' GetAttributes throws for a missing path; in DeleteWorkspace that exception is caught and the
    ''' entry is skipped.
    ''' </summary>
    Private Shared Function PathExistsAsReparsePoint(pathValue As String) As Boolean
        Return CInt(File.GetAttributes(pathValue) And FileAttributes.ReparsePoint) <> 0
    End Function

    ''' <summary>
    ''' These errors carry no details object and no inner exception, unlike the rewrapped resolver,
    ''' JSON and ZIP errors.
    ''' </summary>
    Private Shared Function PackageError(code As String, message As String) As EctdSequencePackageException
        Return New EctdSequencePackageException(code, message, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' ExpectedReceipts includes the main DTD, while AdditionalRelativePaths leaves it out; both
    ''' use the same workspace-relative keys.
    ''' </summary>
    Private NotInheritable Class MaterializedAssets
        Public Sub New(mainDtdRelativePath As String, additionalRelativePaths As List(Of String), expectedReceipts As IReadOnlyDictionary(Of String, EctdExpectedPackageAssetReceipt))
            Me.MainDtdRelativePath = mainDtdRelativePath
            Me.AdditionalRelativePaths = additionalRelativePaths
            Me.ExpectedReceipts = expectedReceipts
        End Sub

        Public ReadOnly Property MainDtdRelativePath As String
        Public ReadOnly Property AdditionalRelativePaths As List(Of String)
        Public ReadOnly Property ExpectedReceipts As IReadOnlyDictionary(Of String, EctdExpectedPackageAssetReceipt)
    End Class

End Class

End Namespace
