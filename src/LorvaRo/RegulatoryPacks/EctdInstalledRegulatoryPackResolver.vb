' Resolves a caller's pinned pack reference (profile id, pack id, version and manifest SHA-256) to
' exactly one installed pack from the catalog snapshot. It then builds a resolved pack holding the
' evidence profile, the assets and a readiness level. ResolveExact normalizes the reference, finds
' the exact descriptor and walks its pinned dependency graph. Only then does it hand off to
' ResolveVerifiedDescriptor, which reads every metadata file through size and SHA-256 checks. File
' access goes through helpers that keep paths under the installation or content root and reject
' reparse points, and a mismatch throws RegulatoryContentPackException with a code.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Namespace RegulatoryPacks

    ''' <summary>
    ''' Resolves an exact installed regulatory pack into an eCTD evidence profile
    ''' without treating the logical pack as a regional dossier profile.
    ''' </summary>
    Public NotInheritable Class EctdInstalledRegulatoryPackResolver
        Public Const IchDtdAssetId As String = "ich-ectd-322-dtd"
        Public Const IchStylesheetAssetId As String = "ich-ectd-322-stylesheet"
        Public Const EuModule1DtdAssetId As String = "eu-m1-31-dtd"
        Public Const EuModule1EnvelopeAssetId As String = "eu-m1-31-envelope"
        Public Const EuModule1LeafAssetId As String = "eu-m1-31-leaf"
        Public Const EuModule1StylesheetAssetId As String = "eu-m1-31-stylesheet"
        ''' <summary>
        ''' The six asset ids a pack with the EU profile id must supply before readiness can reach
        ''' RegionalStructuralAssetsComplete. Lookups ignore case, and Friend access lets other code
        ''' in the assembly share the same set.
        ''' </summary>
        Friend Shared ReadOnly EuRuntimeAssetIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            IchDtdAssetId, IchStylesheetAssetId,
            EuModule1DtdAssetId, EuModule1EnvelopeAssetId, EuModule1LeafAssetId, EuModule1StylesheetAssetId
        }
        ''' <summary>
        ''' Cap of 1,048,576 bytes applied to each of profile.json, sources.json and evidence.json
        ''' before they are read into memory.
        ''' </summary>
        Private Const MaximumProfileMetadataBytes As Long = 1024L * 1024L
        ''' <summary>
        ''' Identifiers must start with a letter or digit and hold 1 to 128 characters from letters,
        ''' digits, dot, underscore and hyphen; for example "pack-1.0" passes while ".pack" or an
        ''' empty string fails.
        ''' </summary>
        Private Shared ReadOnly IdentifierExpression As New Regex("^[A-Za-z0-9][A-Za-z0-9._-]{0,127}$", RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Exactly 64 hex digits in either case, the text form of a SHA-256 digest; the anchors
        ''' stop a longer string from matching.
        ''' </summary>
        Private Shared ReadOnly Sha256Expression As New Regex("^[A-Fa-f0-9]{64}$", RegexOptions.CultureInvariant)
        Private ReadOnly _catalog As RegulatoryContentPackCatalog
        Private ReadOnly _profileLoader As EctdRegulatoryEvidenceProfileLoader

        Public Sub New(catalog As RegulatoryContentPackCatalog, Optional profileLoader As EctdRegulatoryEvidenceProfileLoader = Nothing)
            If catalog Is Nothing Then Throw New ArgumentNullException(NameOf(catalog))
            _catalog = catalog
            ' A null loader is replaced with a default instance, so callers only pass one to
            ' substitute loading behavior.
            _profileLoader = If(profileLoader, New EctdRegulatoryEvidenceProfileLoader())
        End Sub

        ''' <summary>
        ''' Resolves the exact installed pack identity.
        ''' The resolver never falls back to another profile, version, checksum, or
        ''' directory that resembles the requested pack.
        ''' </summary>
        Public Function ResolveExact(reference As EctdRegulatoryPackReference,
                                     Optional cancellationToken As Threading.CancellationToken = Nothing) As EctdResolvedRegulatoryPack
            ' Normalizing first means a malformed reference fails before the catalog is inspected
            ' on disk.
            Dim normalizedReference = NormalizeReference(reference)
            Dim snapshot = _catalog.InspectInstalled(cancellationToken)
            ' The lookup keys on pack id, version and manifest digest, all ignoring case. The
            ' profile id is not part of the match; it is compared exactly against the manifest
            ' later in ValidateProfileIdentity.
            Dim descriptor = snapshot.Packs.FirstOrDefault(
                Function(item) String.Equals(item.Manifest.PackId, normalizedReference.PackId, StringComparison.OrdinalIgnoreCase) AndAlso
                               String.Equals(item.Manifest.PackVersion, normalizedReference.PackVersion, StringComparison.OrdinalIgnoreCase) AndAlso
                               String.Equals(item.ManifestSha256, normalizedReference.ManifestSha256, StringComparison.OrdinalIgnoreCase))
            If descriptor Is Nothing Then
                Throw New RegulatoryContentPackException(
                    "PACK_NOT_INSTALLED",
                    "The exact regulatory pack is not installed or did not pass integrity checks: " &
                    normalizedReference.PackId & "@" & normalizedReference.PackVersion & "#" & normalizedReference.ManifestSha256)
            End If
            cancellationToken.ThrowIfCancellationRequested()
            ' Dependencies are checked against the same snapshot the descriptor came from, before
            ' any pack content is read.
            ValidateExactDependencies(descriptor, snapshot.Packs)
            Return ResolveVerifiedDescriptor(descriptor, normalizedReference, cancellationToken)
        End Function

        Public Shared Function CreateReference(descriptor As RegulatoryContentPackDescriptor) As EctdRegulatoryPackReference
            If descriptor Is Nothing OrElse descriptor.Manifest Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))
            ' Copies the manifest's identity and computed digest so the result can be passed back
            ' to ResolveExact. It still goes through NormalizeReference there, so values that fail
            ' the identifier pattern would be rejected at that point.
            Return New EctdRegulatoryPackReference() With {
                .ProfileId = descriptor.Manifest.ProfileId,
                .PackId = descriptor.Manifest.PackId,
                .PackVersion = descriptor.Manifest.PackVersion,
                .ManifestSha256 = descriptor.ManifestSha256
            }
        End Function

        Private Function ResolveVerifiedDescriptor(descriptor As RegulatoryContentPackDescriptor,
                                                   reference As EctdRegulatoryPackReference,
                                                   cancellationToken As Threading.CancellationToken) As EctdResolvedRegulatoryPack
            ' The whole installation tree is scanned once up front; the per-file checks later
            ' repeat the upward walk for each path they open.
            EnsureTreeContainsNoReparsePoints(descriptor.InstallationPath, cancellationToken)
            Dim manifestFiles As New Dictionary(Of String, RegulatoryContentPackFile)(StringComparer.OrdinalIgnoreCase)
            For Each manifestFile In descriptor.Manifest.Files
                ' Keys ignore case, so a manifest listing the same path twice, even with different
                ' casing, makes Add throw.
                manifestFiles.Add(manifestFile.Path, manifestFile)
            Next
            ' Guarantees the three indexer lookups below find their keys, so a missing metadata
            ' file surfaces as a coded exception instead of KeyNotFoundException.
            RequireDeclaredMetadata(manifestFiles)

            ' Each metadata file is read whole, then size-checked and digest-checked against its
            ' manifest entry before the loader sees the bytes; the content root is passed along
            ' with them.
            Dim evidenceProfile = _profileLoader.LoadFromBytes(
                ReadVerifiedContentBytes(descriptor, manifestFiles("content/profile.json"), MaximumProfileMetadataBytes, cancellationToken),
                ReadVerifiedContentBytes(descriptor, manifestFiles("content/sources.json"), MaximumProfileMetadataBytes, cancellationToken),
                ReadVerifiedContentBytes(descriptor, manifestFiles("content/evidence.json"), MaximumProfileMetadataBytes, cancellationToken),
                descriptor.ContentRootPath)
            ' Runs after loading and before assets are resolved, so a pack whose manifest and
            ' internal profile disagree never produces a result.
            ValidateProfileIdentity(descriptor, evidenceProfile, reference)
            Dim euModule1Policy As EctdEuModule1Policy = Nothing
            Dim euValidationCriteria As EctdEuValidationCriteriaCatalog = Nothing
            ' Only the EU profile id takes this branch. There, both the Module 1 authoring policy
            ' and the validation criteria catalog are mandatory. Each is read through the same
            ' verified path under its own loader's size cap. Each must name the manifest's profile
            ' id and the version the evidence profile records for its region.
            If String.Equals(evidenceProfile.Profile.ProfileId, "ectd-eu-3.2.2-m1-3.1.1", StringComparison.Ordinal) Then
                Dim policyFile As RegulatoryContentPackFile = Nothing
                If Not manifestFiles.TryGetValue("content/authoring/eu-m1-3.1.1.json", policyFile) Then
                    Throw New RegulatoryContentPackException("PACK_EU_POLICY_UNDECLARED",
                                                             "The verified EU pack does not declare its Module 1 authoring policy.")
                End If
                euModule1Policy = New EctdEuModule1PolicyLoader().LoadFromBytes(
                    ReadVerifiedContentBytes(descriptor, policyFile, EctdEuModule1PolicyLoader.MaximumPolicyBytes, cancellationToken))
                If Not String.Equals(euModule1Policy.ProfileId, descriptor.Manifest.ProfileId, StringComparison.Ordinal) OrElse
                   Not String.Equals(euModule1Policy.DtdVersion, evidenceProfile.Profile.Region.Module1DtdVersion, StringComparison.Ordinal) Then
                    Throw New RegulatoryContentPackException("PACK_EU_POLICY_IDENTITY_MISMATCH",
                                                             "The exact EU Module 1 authoring policy does not match the pack identity.")
                End If
                Dim validationFile As RegulatoryContentPackFile = Nothing
                If Not manifestFiles.TryGetValue("content/validation/eu-vc-8.2.json", validationFile) Then
                    Throw New RegulatoryContentPackException("PACK_EU_VALIDATION_CATALOG_UNDECLARED",
                                                             "The verified EU pack does not declare its Validation Criteria 8.2 coverage catalog.")
                End If
                euValidationCriteria = New EctdEuValidationCriteriaCatalogLoader().LoadFromBytes(
                    ReadVerifiedContentBytes(descriptor, validationFile, EctdEuValidationCriteriaCatalogLoader.MaximumCatalogBytes, cancellationToken))
                If Not String.Equals(euValidationCriteria.ProfileId, descriptor.Manifest.ProfileId, StringComparison.Ordinal) OrElse
                   Not String.Equals(euValidationCriteria.CriteriaVersion, evidenceProfile.Profile.Region.ValidationCriteriaVersion, StringComparison.Ordinal) Then
                    Throw New RegulatoryContentPackException(
                        "PACK_EU_VALIDATION_CATALOG_IDENTITY_MISMATCH",
                        "The exact EU validation criteria catalog does not match the pack identity.")
                End If
            End If

            Dim assets As New Dictionary(Of String, EctdResolvedRegulatoryAsset)(StringComparer.OrdinalIgnoreCase)
            Dim missingRequired As New List(Of String)

            ' Each source asset the profile lists is checked against the manifest. An undeclared
            ' content path is recorded in missingRequired by asset id and skipped. A declared path
            ' whose file is absent or escapes the content root throws from ResolveContentPath.
            For Each source In evidenceProfile.Sources.PackAssets
                cancellationToken.ThrowIfCancellationRequested()
                Dim manifestFile As RegulatoryContentPackFile = Nothing
                If Not manifestFiles.TryGetValue(source.ContentPath, manifestFile) Then
                    missingRequired.Add(source.AssetId)
                    Continue For
                End If

                Dim assetPath = ResolveContentPath(descriptor.ContentRootPath, source.ContentPath)
                EnsureNoReparsePoints(descriptor.InstallationPath, assetPath)
                Dim asset As New EctdResolvedRegulatoryAsset(source, manifestFile, assetPath)
                ' A second source with the same asset id, ignoring case, makes Add throw.
                assets.Add(asset.AssetId, asset)
            Next

            ' Readiness starts at EvidenceOnly. An EU-profile pack with all six EuRuntimeAssetIds
            ' and a loaded policy becomes RegionalStructuralAssetsComplete. An EU-profile pack
            ' missing any of them falls to the ElseIf, so it, like any other profile, becomes
            ' StructuralPreviewReady when the ICH DTD asset is present.
            Dim readiness = EctdRegulatoryPackReadiness.EvidenceOnly
            If String.Equals(evidenceProfile.Profile.ProfileId, "ectd-eu-3.2.2-m1-3.1.1", StringComparison.Ordinal) AndAlso
               EuRuntimeAssetIds.All(Function(assetId) assets.ContainsKey(assetId)) Then
                If Not euModule1Policy Is Nothing Then
                    readiness = EctdRegulatoryPackReadiness.RegionalStructuralAssetsComplete
                End If
            ElseIf assets.ContainsKey(IchDtdAssetId) Then
                readiness = EctdRegulatoryPackReadiness.StructuralPreviewReady
            End If

            Dim resolved As New EctdResolvedRegulatoryPack(
                descriptor, evidenceProfile, assets, missingRequired, readiness, euModule1Policy, euValidationCriteria)
            ' Fully validate each installed asset digest before a packager or
            ' preview can consume an exact pack identity.
            For Each asset In resolved.Assets.Values
                cancellationToken.ThrowIfCancellationRequested()
                ' The Using block has an empty body: the stream is opened only for the checks
                ' OpenVerifiedAsset performs and is disposed at once.
                Using resolved.OpenVerifiedAsset(asset.AssetId)
                End Using
            Next
            Return resolved
        End Function

        Private Shared Function NormalizeReference(reference As EctdRegulatoryPackReference) As EctdRegulatoryPackReference
            If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
            ' A null hash becomes empty and fails the pattern. Surrounding whitespace is trimmed
            ' and letters lowercased, so a padded uppercase 64-digit value is stored trimmed and
            ' in lowercase.
            Dim manifestHash = (If(reference.ManifestSha256, String.Empty)).Trim().ToLowerInvariant()
            If Not Sha256Expression.IsMatch(manifestHash) Then
                Throw New RegulatoryContentPackException("INVALID_PACK_REFERENCE",
                                                         "An exact 64-character regulatory pack manifest SHA-256 is required.")
            End If
            ' A new reference is returned instead of changing the caller's object; identifiers are
            ' trimmed but keep their case.
            Return New EctdRegulatoryPackReference() With {
                .ProfileId = RequiredIdentifier(reference.ProfileId, NameOf(reference.ProfileId)),
                .PackId = RequiredIdentifier(reference.PackId, NameOf(reference.PackId)),
                .PackVersion = RequiredIdentifier(reference.PackVersion, NameOf(reference.PackVersion)),
                .ManifestSha256 = manifestHash
            }
        End Function

        Private Shared Function RequiredIdentifier(rawValue As String, fieldName As String) As String
            ' Null is treated as empty, which the pattern rejects; the message carries the field
            ' name, not the value.
            Dim value = (If(rawValue, String.Empty)).Trim()
            If Not IdentifierExpression.IsMatch(value) Then
                Throw New RegulatoryContentPackException("INVALID_PACK_REFERENCE",
                                                         "The regulatory pack reference " & fieldName & " value is invalid.")
            End If
            Return value
        End Function

        Private Shared Sub ValidateProfileIdentity(descriptor As RegulatoryContentPackDescriptor,
                                                   evidenceProfile As EctdRegulatoryEvidenceProfile,
                                                   reference As EctdRegulatoryPackReference)
            Dim manifest = descriptor.Manifest
            Dim profile = evidenceProfile.Profile
            ' Rebuilds the manifest's combined version strings from the region fields: code X with
            ' guide version 2.0 gives "X-M1-2.0", and criteria version 3.1 gives "X-3.1", each
            ' compared exactly.
            Dim implementationGuideVersion = profile.Region.Code & "-M1-" & profile.Region.Module1ImplementationGuideVersion
            Dim validationRulesVersion = profile.Region.Code & "-" & profile.Region.ValidationCriteriaVersion
            ' Every comparison here is ordinal and case-sensitive, unlike the case-insensitive
            ' catalog lookup. The manifest, the profile and the caller's profile id must therefore
            ' agree character for character, and the creation timestamps must be equal.
            If Not String.Equals(reference.ProfileId, manifest.ProfileId, StringComparison.Ordinal) OrElse
               Not String.Equals(profile.ProfileId, manifest.ProfileId, StringComparison.Ordinal) OrElse
               Not String.Equals(profile.Pack.PackId, manifest.PackId, StringComparison.Ordinal) OrElse
               Not String.Equals(profile.Pack.PackVersion, manifest.PackVersion, StringComparison.Ordinal) OrElse
               profile.Pack.CreatedAtUtc <> manifest.CreatedAtUtc OrElse
               Not String.Equals(profile.Pack.MinimumApplicationVersion, manifest.MinimumApplicationVersion, StringComparison.Ordinal) OrElse
               Not String.Equals(profile.Pack.MaximumApplicationVersion, manifest.MaximumApplicationVersion, StringComparison.Ordinal) OrElse
               Not String.Equals(profile.Standard.Name, manifest.Standard, StringComparison.Ordinal) OrElse
               Not String.Equals(profile.Standard.Version, manifest.StandardVersion, StringComparison.Ordinal) OrElse
               Not String.Equals(profile.Region.Code, manifest.Region, StringComparison.Ordinal) OrElse
               Not String.Equals(implementationGuideVersion, manifest.RegionalModuleVersion, StringComparison.Ordinal) OrElse
               Not String.Equals(validationRulesVersion, manifest.ValidationRulesVersion, StringComparison.Ordinal) Then
                Throw New RegulatoryContentPackException("PACK_PROFILE_IDENTITY_MISMATCH",
                                                         "The pack manifest identity does not match its internal eCTD evidence profile.")
            End If
        End Sub

        Private Shared Sub RequireDeclaredMetadata(manifestFiles As IReadOnlyDictionary(Of String, RegulatoryContentPackFile))
            For Each relativePath In {"content/profile.json", "content/sources.json", "content/evidence.json"}
                If Not manifestFiles.ContainsKey(relativePath) Then
                    Throw New RegulatoryContentPackException("PACK_PROFILE_METADATA_UNDECLARED",
                                                             "The pack does not declare required eCTD profile metadata: " & relativePath)
                End If
            Next
        End Sub

        Private Shared Function ReadVerifiedContentBytes(descriptor As RegulatoryContentPackDescriptor,
                                                         manifestFile As RegulatoryContentPackFile,
                                                         maximumBytes As Long,
                                                         cancellationToken As Threading.CancellationToken) As Byte()
            ' Rejects an empty file, one above maximumBytes, or one too long for an array index;
            ' the last check keeps the CInt below from overflowing. Under the metadata cap, a
            ' declared length of 1,048,577 fails here.
            If manifestFile.Length <= 0 OrElse manifestFile.Length > maximumBytes OrElse manifestFile.Length > Integer.MaxValue Then
                Throw New RegulatoryContentPackException("PACK_PROFILE_METADATA_SIZE_INVALID",
                                                         "The eCTD profile metadata size is invalid: " & manifestFile.Path)
            End If

            Dim filePath = ResolveContentPath(descriptor.ContentRootPath, manifestFile.Path)
            ' Path resolution and the reparse walk both happen before the file is opened.
            EnsureNoReparsePoints(descriptor.InstallationPath, filePath)
            Try
                cancellationToken.ThrowIfCancellationRequested()
                Using stream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read,
                                              81920, FileOptions.SequentialScan)
                    ' The on-disk length must equal the manifest's before any bytes are read, so a
                    ' grown or truncated file fails without being hashed.
                    If stream.Length <> manifestFile.Length Then
                        Throw New RegulatoryContentPackException("PACK_PROFILE_METADATA_CHANGED",
                                                                 "The installed eCTD profile metadata length changed: " & manifestFile.Path)
                    End If
                    Dim bytes(CInt(stream.Length) - 1) As Byte
                    Dim offset = 0
                    ' Stream.Read can return fewer bytes than asked, so the loop continues until
                    ' the buffer is full; a zero read means the file ended early.
                    Do While offset < bytes.Length
                        cancellationToken.ThrowIfCancellationRequested()
                        Dim read = stream.Read(bytes, offset, bytes.Length - offset)
                        If read <= 0 Then Throw New EndOfStreamException("Unexpected end of regulatory profile metadata.")
                        offset += read
                    Loop
                    ' The digest is hex-encoded and compared ignoring case, so an uppercase
                    ' manifest value still matches.
                    Dim actualDigest = Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant()
                    If Not String.Equals(actualDigest, manifestFile.Sha256, StringComparison.OrdinalIgnoreCase) Then
                        Throw New RegulatoryContentPackException("PACK_PROFILE_METADATA_CHANGED",
                                                                 "The installed eCTD profile metadata SHA-256 changed: " & manifestFile.Path)
                    End If
                    Return bytes
                End Using
            Catch ex As RegulatoryContentPackException
                Throw
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Throw New RegulatoryContentPackException("PACK_PROFILE_METADATA_UNAVAILABLE",
                                                         "The installed eCTD profile metadata could not be read: " & manifestFile.Path, ex)
            End Try
        End Function

        Private Shared Sub ValidateExactDependencies(descriptor As RegulatoryContentPackDescriptor,
                                                     installedPacks As IReadOnlyCollection(Of RegulatoryContentPackDescriptor))
            ' verified holds identities whose whole subtree already passed, so shared dependencies
            ' are walked once; active holds the identities on the current recursion path.
            Dim verified As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim active As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ValidateExactDependenciesRecursive(descriptor, installedPacks, verified, active)
        End Sub

        Private Shared Sub ValidateExactDependenciesRecursive(descriptor As RegulatoryContentPackDescriptor,
                                                              installedPacks As IReadOnlyCollection(Of RegulatoryContentPackDescriptor),
                                                              verified As ISet(Of String),
                                                              active As ISet(Of String))
            ' The identity string has the form id@version#digest, the same shape used in the
            ' not-installed message.
            Dim identity = descriptor.Manifest.PackId & "@" & descriptor.Manifest.PackVersion & "#" & descriptor.ManifestSha256
            If verified.Contains(identity) Then Return
            ' Re-entering an identity still on the active path means a cycle. If A depends on B
            ' and B on A, both are active when A is reached again, so Add returns False.
            If Not active.Add(identity) Then
                Throw New RegulatoryContentPackException("PACK_DEPENDENCY_CYCLE",
                                                         "The exact regulatory pack dependency graph contains a cycle.")
            End If
            Try
                For Each dependency In descriptor.Manifest.Dependencies
                    ' Dependency digests are trimmed but not lowercased; the pattern accepts both
                    ' cases and the lookup below ignores case.
                    Dim dependencyHash = (If(dependency.ManifestSha256, String.Empty)).Trim()
                    If Not Sha256Expression.IsMatch(dependencyHash) Then
                        Throw New RegulatoryContentPackException("PACK_DEPENDENCY_UNPINNED",
                                                                 "Every eCTD regulatory pack dependency must include an exact manifest SHA-256: " &
                                                                 dependency.PackId & "@" & dependency.PackVersion)
                    End If
                    Dim installedDependency = installedPacks.FirstOrDefault(
                        Function(item) String.Equals(item.Manifest.PackId, dependency.PackId, StringComparison.OrdinalIgnoreCase) AndAlso
                                       String.Equals(item.Manifest.PackVersion, dependency.PackVersion, StringComparison.OrdinalIgnoreCase) AndAlso
                                       String.Equals(item.ManifestSha256, dependencyHash, StringComparison.OrdinalIgnoreCase))
                    If installedDependency Is Nothing Then
                        Throw New RegulatoryContentPackException("PACK_DEPENDENCY_NOT_INSTALLED",
                                                                 "An exact eCTD regulatory pack dependency is not installed: " &
                                                                 dependency.PackId & "@" & dependency.PackVersion & "#" & dependencyHash)
                    End If
                    ' The recursion comes before verified.Add, so a pack counts as verified only
                    ' after every transitive dependency has.
                    ValidateExactDependenciesRecursive(installedDependency, installedPacks, verified, active)
                Next
                verified.Add(identity)
            Finally
                ' Finally removes the identity from active even when a descendant throws.
                active.Remove(identity)
            End Try
        End Sub

        Private Shared Function ResolveContentPath(contentRoot As String, contentPath As String) As String
            ' The manifest path must use the literal forward-slash "content/" prefix, which is
            ' stripped before the rest is joined under the content root.
            If Not contentPath.StartsWith("content/", StringComparison.Ordinal) Then
                Throw New RegulatoryContentPackException("PACK_ASSET_PATH_INVALID",
                                                         "The regulatory asset path is outside content/: " & contentPath)
            End If
            Dim relativePath = contentPath.Substring("content/".Length)
            Dim fullRoot = Path.GetFullPath(contentRoot).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            ' GetFullPath collapses ".." segments, so "content/../x.json" resolves outside the
            ' root and fails the prefix test below. Appending the separator to the root stops a
            ' sibling such as "root2" from passing as "root".
            Dim fullPath = Path.GetFullPath(Path.Combine(fullRoot, relativePath.Replace("/"c, Path.DirectorySeparatorChar)))
            If Not fullPath.StartsWith(fullRoot & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) OrElse
               Not File.Exists(fullPath) Then
                Throw New RegulatoryContentPackException("PACK_ASSET_MISSING",
                                                         "A declared regulatory asset is missing or outside the installed content root: " & contentPath)
            End If
            Return fullPath
        End Function

        Friend Shared Sub EnsureNoReparsePoints(rootPath As String, targetPath As String)
            Dim fullRoot = Path.GetFullPath(rootPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim fullPath = Path.GetFullPath(targetPath)
            ' The target may equal the root itself or lie beneath it; anything else throws before
            ' any attributes are read.
            If Not String.Equals(fullPath, fullRoot, StringComparison.OrdinalIgnoreCase) AndAlso
               Not fullPath.StartsWith(fullRoot & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                Throw New RegulatoryContentPackException("PACK_PATH_OUTSIDE_INSTALLATION",
                                                         "The regulatory pack path is outside its verified installation directory.")
            End If

            ' Walks upward from the target to the root, checking each level including the root.
            ' For root R and target R\content\a.xml it checks a.xml, then R\content, then R, and
            ' stops. If the target is not an existing file, the walk starts at it as a directory.
            Dim current = fullPath
            If File.Exists(current) Then
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then
                    Throw New RegulatoryContentPackException("PACK_REPARSE_POINT_BLOCKED",
                                                             "Reparse points are not allowed in an installed regulatory pack.")
                End If
                current = Path.GetDirectoryName(current)
            End If
            Do While Not String.IsNullOrWhiteSpace(current)
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then
                    Throw New RegulatoryContentPackException("PACK_REPARSE_POINT_BLOCKED",
                                                             "Reparse points are not allowed in an installed regulatory pack.")
                End If
                If String.Equals(current, fullRoot, StringComparison.OrdinalIgnoreCase) Then Exit Do
                current = Path.GetDirectoryName(current)
            Loop
        End Sub

        Private Shared Sub EnsureTreeContainsNoReparsePoints(installationPath As String,
                                                             cancellationToken As Threading.CancellationToken)
            ' Depth-first walk using an explicit stack instead of recursion. Each directory's
            ' entries are checked, and only subdirectories are pushed. Any reparse point throws
            ' before it could be descended into.
            Dim root = Path.GetFullPath(installationPath)
            Dim pending As New Stack(Of String)
            pending.Push(root)
            Do While pending.Count > 0
                cancellationToken.ThrowIfCancellationRequested()
                Dim current = pending.Pop()
                ' The root is checked here when popped; other directories were already checked as
                ' children before being pushed, so they are tested twice.
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then
                    Throw New RegulatoryContentPackException("PACK_REPARSE_POINT_BLOCKED",
                                                             "Reparse points are not allowed in an installed regulatory pack.")
                End If
                For Each child In Directory.EnumerateFileSystemEntries(current)
                    cancellationToken.ThrowIfCancellationRequested()
                    Dim attributes = File.GetAttributes(child)
                    If (attributes And FileAttributes.ReparsePoint) <> 0 Then
                        Throw New RegulatoryContentPackException("PACK_REPARSE_POINT_BLOCKED",
                                                                 "Reparse points are not allowed in an installed regulatory pack.")
                    End If
                    If (attributes And FileAttributes.Directory) <> 0 Then
                        pending.Push(child)
                    End If
                Next
            Loop
        End Sub
    End Class
End Namespace
