' Reads three JSON metadata documents for a regulatory evidence profile (the profile definition, a
' source catalog and an evidence catalog), checks them strictly and returns them bundled with the
' directory they came from. LoadFromDirectory finds the files and reads their bytes, and
' LoadFromBytes parses and validates them in a fixed order. Each validator writes trimmed and
' normalized values back into the deserialized objects, so later checks compare canonical values.
' When the profile id equals EuProfileId, extra rules pin versions, a workbook snapshot and a set
' of required claims. Every content failure is raised as a RegulatoryContentPackException built by
' InvalidProfile.
Imports System.Globalization
Imports System.Text.Json

Namespace RegulatoryPacks

    ''' <summary>Loads and validates the eCTD regulatory evidence profile.</summary>
    Public NotInheritable Class EctdRegulatoryEvidenceProfileLoader

        ''' <summary>
        ''' File names resolved either directly in the profile directory or in its profile/ and
        ''' evidence/ subfolders (see LoadFromDirectory).
        ''' </summary>
        Public Const ProfileFileName As String = "profile.json"
        Public Const SourcesFileName As String = "sources.json"
        Public Const EvidenceFileName As String = "evidence.json"
        ''' <summary>
        ''' Each of the three documents must declare exactly this schemaVersion;
        ''' RequireSchemaVersion rejects any other number.
        ''' </summary>
        Public Const CurrentSchemaVersion As Integer = 1
        ''' <summary>
        ''' Profile id that switches on the stricter asset rules in ValidateSources and the whole of
        ''' ValidateEuProfileCoherence; compared ordinally, so case must match exactly.
        ''' </summary>
        Public Const EuProfileId As String = "ectd-eu-3.2.2-m1-3.1.1"

        ''' <summary>
        ''' 1024 * 1024 = 1,048,576 bytes. The limit is checked on disk before reading and again on
        ''' the raw bytes, so LoadFromBytes callers are bound by it as well.
        ''' </summary>
        Private Const MaximumMetadataFileBytes As Long = 1024 * 1024

        ''' <summary>
        ''' One leading letter or digit followed by up to 127 letters, digits, dots, underscores or
        ''' hyphens, so identifiers are 1 to 128 characters; "pack-1.0" passes, ".pack" or "a b"
        ''' fail.
        ''' </summary>
        Private Shared ReadOnly IdentifierExpression As New System.Text.RegularExpressions.Regex(
            "^[A-Za-z0-9][A-Za-z0-9._-]{0,127}$", System.Text.RegularExpressions.RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Only checks the character set; the callers enforce the exact length (32 or 64)
        ''' separately.
        ''' </summary>
        Private Shared ReadOnly HexExpression As New System.Text.RegularExpressions.Regex(
            "^[A-Fa-f0-9]+$", System.Text.RegularExpressions.RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Shared by profile limitations and evidence claims; ordinal comparison makes "Verified"
        ''' invalid.
        ''' </summary>
        Private Shared ReadOnly AllowedEvidenceStatuses As New HashSet(Of String)(StringComparer.Ordinal) From {
            "verified", "in-progress", "blocked-tooling", "blocked-official-source", "separate-profile"
        }

        ''' <summary>
        ''' Ordinal, case-sensitive set; the policy also decides whether a source may carry snapshot
        ''' fields and whether pack assets may reference it.
        ''' </summary>
        Private Shared ReadOnly AllowedDownloadPolicies As New HashSet(Of String)(StringComparer.Ordinal) From {
            "pinned-optional", "metadata-only-unpinned", "metadata-only-pinned", "blocked-tooling", "blocked-official-source", "separate-profile"
        }

        ''' <summary>
        ''' Case-insensitive, so "content/assets/a.XSD" is accepted; a path with no extension yields
        ''' an empty extension and is rejected.
        ''' </summary>
        Private Shared ReadOnly AllowedAssetExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            ".dtd", ".mod", ".xml", ".xsd", ".xsl", ".xslt", ".rng", ".sch"
        }

        ''' <summary>
        ''' Property names are matched case-sensitively in camelCase and unknown properties are
        ''' disallowed, so a misspelled or extra field makes deserialization throw a JsonException,
        ''' which ReadJsonBytes reports as invalid JSON.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
            .PropertyNameCaseInsensitive = False,
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            .AllowTrailingCommas = False,
            .ReadCommentHandling = JsonCommentHandling.Disallow,
            .UnmappedMemberHandling = System.Text.Json.Serialization.JsonUnmappedMemberHandling.Disallow
        }

        ''' <summary>
        ''' Resolves the directory to a full path, picks one of two layouts, reads all three files
        ''' and hands their bytes to LoadFromBytes. Missing or empty path arguments raise framework
        ''' exceptions, while missing or oversized files raise RegulatoryContentPackException.
        ''' </summary>
        Public Function LoadFromDirectory(profileDirectory As String) As EctdRegulatoryEvidenceProfile
            Dim normalizedDirectory As String = NormalizeExistingDirectory(profileDirectory)
            Dim profilePath As String = System.IO.Path.Combine(normalizedDirectory, ProfileFileName)
            Dim sourcesPath As String = System.IO.Path.Combine(normalizedDirectory, SourcesFileName)
            Dim evidencePath As String = System.IO.Path.Combine(normalizedDirectory, EvidenceFileName)

            ' The layout is chosen only by whether profile.json sits directly in the directory; if
            ' it does not, all three files are expected as profile/profile.json,
            ' evidence/sources.json and evidence/evidence.json.
            If Not System.IO.File.Exists(profilePath) Then
                profilePath = System.IO.Path.Combine(normalizedDirectory, "profile", ProfileFileName)
                sourcesPath = System.IO.Path.Combine(normalizedDirectory, "evidence", SourcesFileName)
                evidencePath = System.IO.Path.Combine(normalizedDirectory, "evidence", EvidenceFileName)
            End If

            ' All three files are read before any parsing starts, so a missing evidence file is
            ' reported even when profile.json is malformed.
            Return LoadFromBytes(
                ReadMetadataBytes(profilePath, "profile"),
                ReadMetadataBytes(sourcesPath, "sources"),
                ReadMetadataBytes(evidencePath, "evidence"),
                normalizedDirectory)
        End Function

        ''' <summary>
        ''' Parses the three byte arrays and validates them. The order matters: ValidateProfile
        ''' normalizes ProfileId and SnapshotDate that the other documents are compared with,
        ''' ValidateSources returns the source ids that claims must reference, and the EU coherence
        ''' check relies on every earlier normalization.
        ''' </summary>
        Friend Function LoadFromBytes(
            profileBytes As Byte(),
            sourcesBytes As Byte(),
            evidenceBytes As Byte(),
            profileDirectory As String) As EctdRegulatoryEvidenceProfile

            Dim profile As EctdRegulatoryProfileDefinition = ReadJsonBytes(Of EctdRegulatoryProfileDefinition)(profileBytes, "profile")
            Dim sources As EctdRegulatorySourceCatalog = ReadJsonBytes(Of EctdRegulatorySourceCatalog)(sourcesBytes, "sources")
            Dim evidence As EctdRegulatoryEvidenceCatalog = ReadJsonBytes(Of EctdRegulatoryEvidenceCatalog)(evidenceBytes, "evidence")

            ValidateProfile(profile)
            Dim sourceIds As HashSet(Of String) = ValidateSources(sources, profile)
            ValidateEvidence(evidence, profile, sourceIds)
            ValidateEuProfileCoherence(profile, sources, evidence)

            Return New EctdRegulatoryEvidenceProfile() With {
                .Profile = profile,
                .Sources = sources,
                .Evidence = evidence,
                .ProfileDirectory = If(profileDirectory, String.Empty)
            }
        End Function

        ''' <summary>
        ''' Validates the profile definition in place, replacing each field with its trimmed or
        ''' canonical form; any failure throws immediately, leaving earlier fields already
        ''' rewritten.
        ''' </summary>
        Private Shared Sub ValidateProfile(profile As EctdRegulatoryProfileDefinition)
            If profile Is Nothing Then
                Throw InvalidProfile("The profile document is empty.")
            End If

            RequireSchemaVersion(profile.SchemaVersion, "profile")
            profile.ProfileId = RequireIdentifier(profile.ProfileId, "profileId")
            profile.DisplayName = RequireText(profile.DisplayName, "displayName", 256)

            ' The four identity sections are checked for presence together before any of their
            ' fields are read, which avoids a NullReferenceException deeper in the method.
            If profile.Pack Is Nothing OrElse
               profile.Standard Is Nothing OrElse
               profile.Region Is Nothing OrElse
               profile.StudyTaggingFile Is Nothing Then
                Throw InvalidProfile("The profile identity sections are required.")
            End If

            profile.Pack.PackId = RequireIdentifier(profile.Pack.PackId, "pack.packId")
            profile.Pack.PackVersion = RequireIdentifier(profile.Pack.PackVersion, "pack.packVersion")
            ' An absent timestamp deserializes to DateTimeOffset.MinValue and is rejected here, as
            ' is any value with a non-zero offset, e.g. one written with +02:00.
            If profile.Pack.CreatedAtUtc = DateTimeOffset.MinValue OrElse
               profile.Pack.CreatedAtUtc.Offset <> TimeSpan.Zero Then
                Throw InvalidProfile("pack.createdAtUtc must be a UTC timestamp.")
            End If
            ' Both bounds are optional; NormalizeVersion returns an empty string when absent or
            ' the canonical Version text, e.g. "1.02" becomes "1.2".
            profile.Pack.MinimumApplicationVersion = NormalizeVersion(profile.Pack.MinimumApplicationVersion, "pack.minimumApplicationVersion")
            profile.Pack.MaximumApplicationVersion = NormalizeVersion(profile.Pack.MaximumApplicationVersion, "pack.maximumApplicationVersion")
            ' The range is compared only when both bounds exist; a minimum of "2.0" with a maximum
            ' of "1.9" fails, while equal bounds pass.
            If profile.Pack.MinimumApplicationVersion.Length > 0 AndAlso
               profile.Pack.MaximumApplicationVersion.Length > 0 AndAlso
               System.Version.Parse(profile.Pack.MinimumApplicationVersion) >
               System.Version.Parse(profile.Pack.MaximumApplicationVersion) Then
                Throw InvalidProfile("The application compatibility range is invalid.")
            End If

            profile.Standard.Name = RequireText(profile.Standard.Name, "standard.name", 64)
            profile.Standard.Version = RequireText(profile.Standard.Version, "standard.version", 64)
            profile.Standard.Maintainer = RequireText(profile.Standard.Maintainer, "standard.maintainer", 128)

            profile.Region.Code = RequireIdentifier(profile.Region.Code, "region.code")
            profile.Region.Module1ImplementationGuideVersion = RequireText(profile.Region.Module1ImplementationGuideVersion, "region.module1ImplementationGuideVersion", 64)
            profile.Region.Module1DtdVersion = RequireText(profile.Region.Module1DtdVersion, "region.module1DtdVersion", 64)
            profile.Region.ValidationCriteriaVersion = RequireText(profile.Region.ValidationCriteriaVersion, "region.validationCriteriaVersion", 64)
            profile.Region.EffectiveFrom = RequireIsoDate(profile.Region.EffectiveFrom, "region.effectiveFrom")

            profile.StudyTaggingFile.SpecificationVersion = RequireText(profile.StudyTaggingFile.SpecificationVersion, "studyTaggingFile.specificationVersion", 64)
            profile.StudyTaggingFile.DtdVersion = RequireText(profile.StudyTaggingFile.DtdVersion, "studyTaggingFile.dtdVersion", 64)
            profile.StudyTaggingFile.StylesheetVersion = RequireText(profile.StudyTaggingFile.StylesheetVersion, "studyTaggingFile.stylesheetVersion", 64)
            profile.StudyTaggingFile.ValidValuesVersion = RequireText(profile.StudyTaggingFile.ValidValuesVersion, "studyTaggingFile.validValuesVersion", 64)

            profile.SnapshotDate = RequireIsoDate(profile.SnapshotDate, "snapshotDate")
            profile.ScopeStatus = RequireText(profile.ScopeStatus, "scopeStatus", 64)

            ' A missing limitations array is treated as an empty list, so no limitations is valid.
            If profile.Limitations Is Nothing Then
                profile.Limitations = New List(Of EctdRegulatoryLimitation)()
            End If

            ' Codes are unique case-insensitively, so "LIM-1" and "lim-1" count as duplicates.
            Dim limitationCodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each limitation As EctdRegulatoryLimitation In profile.Limitations
                If limitation Is Nothing Then
                    Throw InvalidProfile("The profile contains an empty limitation.")
                End If
                limitation.Code = RequireIdentifier(limitation.Code, "limitation.code")
                limitation.Status = RequireEvidenceStatus(limitation.Status, "limitation.status")
                limitation.Message = RequireText(limitation.Message, "limitation.message", 1024)
                If Not limitationCodes.Add(limitation.Code) Then
                    Throw InvalidProfile("Duplicate profile limitation: " & limitation.Code)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Validates the source catalog against the already-normalized profile and returns the set
        ''' of source ids for ValidateEvidence. Sources are processed before pack assets because
        ''' each asset looks up its source's download policy.
        ''' </summary>
        Private Shared Function ValidateSources(
            catalog As EctdRegulatorySourceCatalog,
            profile As EctdRegulatoryProfileDefinition) As HashSet(Of String)

            If catalog Is Nothing Then
                Throw InvalidProfile("The sources document is empty.")
            End If
            RequireSchemaVersion(catalog.SchemaVersion, "sources")
            RequireProfileIdentity(catalog.ProfileId, catalog.SnapshotDate, profile, "sources")

            ' At least one source is mandatory, while packAssets may be absent and becomes an
            ' empty list.
            If catalog.Sources Is Nothing OrElse catalog.Sources.Count = 0 Then
                Throw InvalidProfile("At least one regulatory source is required.")
            End If
            If catalog.PackAssets Is Nothing Then
                catalog.PackAssets = New List(Of EctdRegulatoryPackAsset)()
            End If

            ' Both collections are keyed case-insensitively, so a later lookup with different
            ' casing still finds the source.
            Dim sourceIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim sourcePolicies As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each source As EctdRegulatorySource In catalog.Sources
                If source Is Nothing Then
                    Throw InvalidProfile("The source catalog contains an empty source.")
                End If

                source.SourceId = RequireIdentifier(source.SourceId, "source.sourceId")
                source.Publisher = RequireText(source.Publisher, "source.publisher", 256)
                source.Title = RequireText(source.Title, "source.title", 512)
                source.Version = NormalizeText(source.Version, "source.version", 128)
                ' Published dates may be a year-month pair or a full date; effective dates must be
                ' empty or a full date.
                source.PublishedDate = NormalizePartialIsoDate(source.PublishedDate, "source.publishedDate")
                source.EffectiveFrom = NormalizeOptionalIsoDate(source.EffectiveFrom, "source.effectiveFrom")
                source.Url = RequireHttpsUrl(source.Url, "source.url")
                source.LicenseId = RequireIdentifier(source.LicenseId, "source.licenseId")
                source.DownloadPolicy = RequireText(source.DownloadPolicy, "source.downloadPolicy", 64)
                If Not AllowedDownloadPolicies.Contains(source.DownloadPolicy) Then
                    Throw InvalidProfile("Unsupported source download policy: " & source.DownloadPolicy)
                End If
                ' The hash is trimmed, limited to 64 characters and lowercased before the pinning
                ' rules compare it.
                source.SnapshotSha256 = NormalizeText(source.SnapshotSha256, "source.snapshotSha256", 64).ToLowerInvariant()
                ' Only metadata-only-pinned sources may carry snapshot data and they must carry
                ' both: 64 hex characters and a positive content length. Every other policy must
                ' leave the hash empty and the length at zero, so a negative length is also
                ' rejected.
                If source.DownloadPolicy = "metadata-only-pinned" Then
                    If source.SnapshotSha256.Length <> 64 OrElse
                       Not HexExpression.IsMatch(source.SnapshotSha256) OrElse
                       source.ContentLength <= 0 Then
                        Throw InvalidProfile("A metadata-only-pinned source requires a valid snapshotSha256 and contentLength.")
                    End If
                ElseIf source.SnapshotSha256.Length > 0 OrElse source.ContentLength <> 0 Then
                    Throw InvalidProfile("Only a metadata-only-pinned source may declare snapshotSha256 and contentLength.")
                End If

                If Not sourceIds.Add(source.SourceId) Then
                    Throw InvalidProfile("Duplicate sourceId: " & source.SourceId)
                End If
                ' Reached only after the duplicate check succeeded, so Add cannot throw on a
                ' repeated key.
                sourcePolicies.Add(source.SourceId, source.DownloadPolicy)
            Next

            Dim assetIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim contentPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Each asset must reference a known source whose policy is exactly "pinned-optional";
            ' sources with any other policy cannot supply downloadable assets.
            For Each asset As EctdRegulatoryPackAsset In catalog.PackAssets
                If asset Is Nothing OrElse asset.Checksum Is Nothing Then
                    Throw InvalidProfile("Every pack asset must have checksum provenance.")
                End If

                asset.AssetId = RequireIdentifier(asset.AssetId, "asset.assetId")
                asset.SourceId = RequireIdentifier(asset.SourceId, "asset.sourceId")
                If Not sourceIds.Contains(asset.SourceId) Then
                    Throw InvalidProfile("Pack asset references an unknown sourceId: " & asset.SourceId)
                End If
                ' The indexer is safe here because the previous check proved the id exists in the
                ' same case-insensitive key space.
                If Not String.Equals(sourcePolicies(asset.SourceId), "pinned-optional", StringComparison.Ordinal) Then
                    Throw InvalidProfile("Pack asset source is not approved for pinned optional download: " & asset.SourceId)
                End If
                asset.DownloadUrl = RequireHttpsUrl(asset.DownloadUrl, "asset.downloadUrl")
                ' The archive entry may be empty, but the content path runs through the same path
                ' rules and must also sit under content/assets/ with an allowed extension, so it
                ' can never be empty.
                asset.ArchiveEntry = NormalizeArchiveEntry(asset.ArchiveEntry)
                asset.ContentPath = NormalizeAssetContentPath(asset.ContentPath)
                asset.RuntimeRequirement = NormalizeText(asset.RuntimeRequirement, "asset.runtimeRequirement", 32)
                asset.SnapshotSha256 = NormalizeText(asset.SnapshotSha256, "asset.snapshotSha256", 64).ToLowerInvariant()
                ' For the EU profile every asset must state runtimeRequirement as exactly
                ' "required" or "optional" and carry a 64-character hex snapshot hash. Other
                ' profiles leave runtimeRequirement free up to 32 characters and only check the
                ' hash when one is given.
                If String.Equals(profile.ProfileId, EuProfileId, StringComparison.Ordinal) Then
                    If asset.RuntimeRequirement <> "required" AndAlso asset.RuntimeRequirement <> "optional" Then
                        Throw InvalidProfile("Every canonical EU asset must declare required or optional runtimeRequirement.")
                    End If
                    If asset.SnapshotSha256.Length <> 64 OrElse Not HexExpression.IsMatch(asset.SnapshotSha256) Then
                        Throw InvalidProfile("Every canonical EU asset must have a valid snapshotSha256.")
                    End If
                ElseIf asset.SnapshotSha256.Length > 0 Then
                    If asset.SnapshotSha256.Length <> 64 OrElse Not HexExpression.IsMatch(asset.SnapshotSha256) Then
                        Throw InvalidProfile("asset.snapshotSha256 is invalid.")
                    End If
                End If
                ' Rewrites the checksum fields in place; it runs after the null check at the top
                ' of the loop, so Checksum is never Nothing here.
                ValidateChecksum(asset.Checksum)

                ' Uniqueness is checked after normalization, so two assets whose content paths
                ' differ only by case or surrounding spaces collide.
                If Not assetIds.Add(asset.AssetId) Then
                    Throw InvalidProfile("Duplicate assetId: " & asset.AssetId)
                End If
                If Not contentPaths.Add(asset.ContentPath) Then
                    Throw InvalidProfile("Duplicate asset contentPath: " & asset.ContentPath)
                End If
            Next

            Return sourceIds
        End Function

        ''' <summary>
        ''' Validates evidence claims against the normalized profile identity and the source ids
        ''' returned by ValidateSources; the catalog must contain at least one claim.
        ''' </summary>
        Private Shared Sub ValidateEvidence(
            catalog As EctdRegulatoryEvidenceCatalog,
            profile As EctdRegulatoryProfileDefinition,
            sourceIds As HashSet(Of String))

            If catalog Is Nothing Then
                Throw InvalidProfile("The evidence document is empty.")
            End If
            RequireSchemaVersion(catalog.SchemaVersion, "evidence")
            RequireProfileIdentity(catalog.ProfileId, catalog.SnapshotDate, profile, "evidence")

            If catalog.Claims Is Nothing OrElse catalog.Claims.Count = 0 Then
                Throw InvalidProfile("At least one evidence claim is required.")
            End If

            Dim evidenceIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each claim As EctdRegulatoryEvidenceClaim In catalog.Claims
                If claim Is Nothing Then
                    Throw InvalidProfile("The evidence catalog contains an empty claim.")
                End If
                claim.EvidenceId = RequireIdentifier(claim.EvidenceId, "claim.evidenceId")
                claim.Topic = RequireIdentifier(claim.Topic, "claim.topic")
                claim.Status = RequireEvidenceStatus(claim.Status, "claim.status")
                claim.Statement = RequireText(claim.Statement, "claim.statement", 2048)
                claim.Locator = RequireText(claim.Locator, "claim.locator", 1024)

                If claim.SourceIds Is Nothing OrElse claim.SourceIds.Count = 0 Then
                    Throw InvalidProfile("Evidence claim has no source: " & claim.EvidenceId)
                End If
                ' Source ids inside a single claim must be distinct case-insensitively and all
                ' must exist in the catalog; the normalized ids are used for these checks only and
                ' are not written back to claim.SourceIds.
                Dim claimSourceIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each sourceId As String In claim.SourceIds
                    Dim normalizedSourceId As String = RequireIdentifier(sourceId, "claim.sourceId")
                    If Not sourceIds.Contains(normalizedSourceId) Then
                        Throw InvalidProfile("Evidence claim references an unknown sourceId: " & normalizedSourceId)
                    End If
                    If Not claimSourceIds.Add(normalizedSourceId) Then
                        Throw InvalidProfile("Evidence claim contains a duplicate sourceId: " & normalizedSourceId)
                    End If
                Next

                If Not evidenceIds.Add(claim.EvidenceId) Then
                    Throw InvalidProfile("Duplicate evidenceId: " & claim.EvidenceId)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Applies only to the profile whose id equals EuProfileId; for any other id it returns
        ''' without checking anything. It runs last because it compares against values the earlier
        ''' validators have already trimmed.
        ''' </summary>
        Private Shared Sub ValidateEuProfileCoherence(
            profile As EctdRegulatoryProfileDefinition,
            sources As EctdRegulatorySourceCatalog,
            evidence As EctdRegulatoryEvidenceCatalog)

            If Not String.Equals(profile.ProfileId, EuProfileId, StringComparison.Ordinal) Then
                Return
            End If

            ' Every normalized version field must equal its fixed literal exactly; a single
            ' differing value rejects the whole profile.
            If profile.Standard.Name <> "eCTD" OrElse
               profile.Standard.Version <> "3.2.2" OrElse
               profile.Standard.Maintainer <> "ICH" OrElse
               profile.Region.Code <> "EU" OrElse
               profile.Region.Module1ImplementationGuideVersion <> "3.1.1" OrElse
               profile.Region.Module1DtdVersion <> "3.1" OrElse
               profile.Region.ValidationCriteriaVersion <> "8.2" OrElse
               profile.Region.EffectiveFrom <> "2025-12-01" OrElse
               profile.StudyTaggingFile.ValidValuesVersion <> "6.0" Then
                Throw InvalidProfile("The canonical EU eCTD 3.2.2 profile versions are inconsistent.")
            End If

            ' Source ids are already unique case-insensitively, so at most one ordinal match
            ' exists and SingleOrDefault cannot throw for multiple matches.
            Dim vc82 = sources.Sources.SingleOrDefault(Function(item) String.Equals(item.SourceId, "eu-vc-82", StringComparison.Ordinal))
            ' The source must be pinned with the exact lowercase hash shown and a content length
            ' equal to the constant exposed by EctdEuValidationCriteriaCatalogLoader; a missing
            ' source fails the same way.
            If vc82 Is Nothing OrElse
               vc82.DownloadPolicy <> "metadata-only-pinned" OrElse
               vc82.SnapshotSha256 <> "0f64339496564d89abe9e96376f29805dce2302a56f54ce12858d083315d1fd9" OrElse
               vc82.ContentLength <> EctdEuValidationCriteriaCatalogLoader.OfficialWorkbookLength Then
                Throw InvalidProfile("The canonical EU Validation Criteria 8.2 workbook snapshot is not pinned correctly.")
            End If

            ' Seven claims must be present, each with its exact status; a required claim present
            ' with any other status fails just as a missing one does.
            RequireClaim(evidence, "ICH-ECTD-322", "verified")
            RequireClaim(evidence, "EU-M1-311", "verified")
            RequireClaim(evidence, "EU-VC-82", "verified")
            RequireClaim(evidence, "STF-VALID-VALUES-60", "verified")
            RequireClaim(evidence, "EU-VC-82-RULE-EXTRACTION", "in-progress")
            RequireClaim(evidence, "KUWAIT-OFFICIAL-SOURCE-GATE", "blocked-official-source")
            RequireClaim(evidence, "ECTD-V4-SEPARATE-PROFILE", "separate-profile")
        End Sub

        ''' <summary>
        ''' Looks up the claim case-insensitively by id but compares the status ordinally. Ids are
        ''' unique after ValidateEvidence, so FirstOrDefault finds the only candidate.
        ''' </summary>
        Private Shared Sub RequireClaim(
            evidence As EctdRegulatoryEvidenceCatalog,
            evidenceId As String,
            expectedStatus As String)

            Dim claim = evidence.Claims.FirstOrDefault(Function(item) String.Equals(item.EvidenceId, evidenceId, StringComparison.OrdinalIgnoreCase))
            If claim Is Nothing OrElse Not String.Equals(claim.Status, expectedStatus, StringComparison.Ordinal) Then
                Throw InvalidProfile("Required evidence is missing or has the wrong status: " & evidenceId)
            End If
        End Sub

        ''' <summary>
        ''' Checks existence and size from file metadata before reading, so an empty file or one
        ''' over 1 MiB is rejected without loading its contents.
        ''' </summary>
        Private Shared Function ReadMetadataBytes(pathValue As String, label As String) As Byte()
            If Not System.IO.File.Exists(pathValue) Then
                Throw InvalidProfile("Missing " & label & " file: " & pathValue)
            End If

            Dim fileInfo As New System.IO.FileInfo(pathValue)
            If fileInfo.Length <= 0 OrElse fileInfo.Length > MaximumMetadataFileBytes Then
                Throw InvalidProfile("The " & label & " file size is invalid.")
            End If
            Return System.IO.File.ReadAllBytes(pathValue)
        End Function

        ''' <summary>
        ''' Parses twice: first as a JsonDocument to require an object root and reject duplicate
        ''' property names, then with JsonSerializer into T using the strict JsonOptions. Both
        ''' passes use the same bytes.
        ''' </summary>
        Private Shared Function ReadJsonBytes(Of T)(bytes As Byte(), label As String) As T
            ' Repeated here because LoadFromBytes can be called without ReadMetadataBytes, e.g.
            ' with an empty array.
            If bytes Is Nothing OrElse bytes.Length <= 0 OrElse bytes.Length > MaximumMetadataFileBytes Then
                Throw InvalidProfile("The " & label & " file size is invalid.")
            End If
            ' A leading UTF-8 byte-order mark is rejected rather than skipped, so only BOM-less
            ' UTF-8 is accepted.
            If bytes.Length >= 3 AndAlso
               bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
                Throw InvalidProfile("The " & label & " file must be UTF-8 without a byte-order mark.")
            End If

            Try
                ' The parse options mirror the serializer options (no trailing commas, no
                ' comments) and cap nesting at 64 levels.
                Using document As JsonDocument = JsonDocument.Parse(
                    New ReadOnlyMemory(Of Byte)(bytes),
                    New JsonDocumentOptions() With {
                        .AllowTrailingCommas = False,
                        .CommentHandling = JsonCommentHandling.Disallow,
                        .MaxDepth = 64
                    })
                    Dim rootValue As JsonElement = document.RootElement
                    If rootValue.ValueKind <> JsonValueKind.Object Then
                        Throw InvalidProfile("The " & label & " document root must be an object.")
                    End If
                    ' Runs before deserialization so a document that repeats a property name is
                    ' rejected rather than having one of the values silently picked.
                    ValidateUniqueProperties(document.RootElement, "$")
                End Using
                Dim loadedValue As T = JsonSerializer.Deserialize(Of T)(bytes, JsonOptions)
                If loadedValue Is Nothing Then
                    Throw InvalidProfile("The " & label & " document is empty.")
                End If
                Return loadedValue
            Catch ex As RegulatoryContentPackException
                Throw
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is NotSupportedException
                Throw InvalidProfile("The " & label & " document is invalid JSON.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Walks the whole tree recursively and builds a path for the message, e.g.
        ''' "$.sources[2].url". Names are compared ordinally, so "url" and "Url" are not duplicates
        ''' here; the case-sensitive serializer rejects the unmapped one later.
        ''' </summary>
        Private Shared Sub ValidateUniqueProperties(element As JsonElement, pathValue As String)
            If element.ValueKind = JsonValueKind.Object Then
                Dim names As New HashSet(Of String)(StringComparer.Ordinal)
                For Each propertyValue As JsonProperty In element.EnumerateObject()
                    If Not names.Add(propertyValue.Name) Then
                        Throw InvalidProfile("Duplicate JSON property at " & pathValue & ": " & propertyValue.Name)
                    End If
                    ValidateUniqueProperties(propertyValue.Value, pathValue & "." & propertyValue.Name)
                Next
            ElseIf element.ValueKind = JsonValueKind.Array Then
                Dim index As Integer = 0
                For Each item As JsonElement In element.EnumerateArray()
                    ValidateUniqueProperties(item, pathValue & "[" & index.ToString(CultureInfo.InvariantCulture) & "]")
                    index += 1
                Next
            End If
        End Sub

        ''' <summary>
        ''' Relative paths are resolved against the process's current directory. Unlike content
        ''' errors, bad arguments raise ArgumentException or DirectoryNotFoundException.
        ''' </summary>
        Private Shared Function NormalizeExistingDirectory(pathValue As String) As String
            If String.IsNullOrWhiteSpace(pathValue) Then
                Throw New ArgumentException("A profile directory is required.", NameOf(pathValue))
            End If

            Dim directoryPath As String = System.IO.Path.GetFullPath(pathValue)
            If Not System.IO.Directory.Exists(directoryPath) Then
                Throw New System.IO.DirectoryNotFoundException("Regulatory profile directory not found: " & directoryPath)
            End If
            Return directoryPath
        End Function

        Private Shared Sub RequireSchemaVersion(schemaVersion As Integer, label As String)
            If schemaVersion <> CurrentSchemaVersion Then
                Throw InvalidProfile("Unsupported " & label & " schema version: " & schemaVersion.ToString(CultureInfo.InvariantCulture))
            End If
        End Sub

        ''' <summary>
        ''' Requires a document's profileId and snapshotDate to equal the profile's normalized
        ''' values ordinally, so even a difference in case is a mismatch.
        ''' </summary>
        Private Shared Sub RequireProfileIdentity(
            rawProfileId As String,
            rawSnapshotDate As String,
            profile As EctdRegulatoryProfileDefinition,
            label As String)

            Dim profileId As String = RequireIdentifier(rawProfileId, label & ".profileId")
            Dim snapshotDate As String = RequireIsoDate(rawSnapshotDate, label & ".snapshotDate")
            If Not String.Equals(profileId, profile.ProfileId, StringComparison.Ordinal) OrElse
               Not String.Equals(snapshotDate, profile.SnapshotDate, StringComparison.Ordinal) Then
                Throw InvalidProfile("The " & label & " identity does not match profile.json.")
            End If
        End Sub

        ''' <summary>
        ''' A null value becomes an empty string and fails the pattern, so identifiers are always
        ''' required; the trimmed value is returned.
        ''' </summary>
        Private Shared Function RequireIdentifier(rawValue As String, fieldName As String) As String
            Dim value As String = If(rawValue, String.Empty).Trim()
            If Not IdentifierExpression.IsMatch(value) Then
                Throw InvalidProfile(fieldName & " is invalid.")
            End If
            Return value
        End Function

        ''' <summary>
        ''' Same rules as NormalizeText but rejects an empty result, so whitespace-only text counts
        ''' as missing.
        ''' </summary>
        Private Shared Function RequireText(rawValue As String, fieldName As String, maximumLength As Integer) As String
            Dim value As String = NormalizeText(rawValue, fieldName, maximumLength)
            If value.Length = 0 Then
                Throw InvalidProfile(fieldName & " is required.")
            End If
            Return value
        End Function

        ''' <summary>
        ''' Trims, then checks the trimmed length against the limit and rejects every control
        ''' character except line feed; a tab or carriage return therefore fails while a multi-line
        ''' message joined with LF passes.
        ''' </summary>
        Private Shared Function NormalizeText(rawValue As String, fieldName As String, maximumLength As Integer) As String
            Dim value As String = If(rawValue, String.Empty).Trim()
            If value.Length > maximumLength OrElse value.Any(Function(character) Char.IsControl(character) AndAlso character <> ChrW(10)) Then
                Throw InvalidProfile(fieldName & " is invalid.")
            End If
            Return value
        End Function

        ''' <summary>
        ''' Empty means no bound. Version.TryParse needs two to four numeric parts, so "1" fails
        ''' while "1.0" passes; the canonical ToString drops leading zeros.
        ''' </summary>
        Private Shared Function NormalizeVersion(rawValue As String, fieldName As String) As String
            Dim value As String = If(rawValue, String.Empty).Trim()
            If value.Length = 0 Then
                Return String.Empty
            End If
            Dim versionValue As Version = Nothing
            If Not Version.TryParse(value, versionValue) Then
                Throw InvalidProfile(fieldName & " is invalid.")
            End If
            Return versionValue.ToString()
        End Function

        ''' <summary>
        ''' The exact format requires two-digit month and day, so a date written without zero
        ''' padding fails; the trimmed input is returned as written, not reformatted.
        ''' </summary>
        Private Shared Function RequireIsoDate(rawValue As String, fieldName As String) As String
            Dim value As String = If(rawValue, String.Empty).Trim()
            Dim dateValue As DateOnly
            If Not DateOnly.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dateValue) Then
                Throw InvalidProfile(fieldName & " must use yyyy-MM-dd.")
            End If
            Return value
        End Function

        Private Shared Function NormalizeOptionalIsoDate(rawValue As String, fieldName As String) As String
            Dim value As String = If(rawValue, String.Empty).Trim()
            If value.Length = 0 Then
                Return String.Empty
            End If
            Return RequireIsoDate(value, fieldName)
        End Function

        ''' <summary>
        ''' Accepts empty, a year-month value whose regex and parse both succeed, or otherwise falls
        ''' through to the full-date rule; anything else is reported with the full-date message.
        ''' </summary>
        Private Shared Function NormalizePartialIsoDate(rawValue As String, fieldName As String) As String
            Dim value As String = If(rawValue, String.Empty).Trim()
            If value.Length = 0 Then
                Return String.Empty
            End If
            Dim dateValue As Date
            ' The regex insists on exactly four digits, a hyphen and two digits before the parse
            ' validates the month range.
            If System.Text.RegularExpressions.Regex.IsMatch(value, "^\d{4}-\d{2}$", System.Text.RegularExpressions.RegexOptions.CultureInvariant) AndAlso
               Date.TryParseExact(value, "yyyy-MM", CultureInfo.InvariantCulture, DateTimeStyles.None, dateValue) Then
                Return value
            End If
            Return RequireIsoDate(value, fieldName)
        End Function

        ''' <summary>
        ''' Requires an absolute https URL with a non-empty host and no user info, and returns Uri's
        ''' canonical AbsoluteUri rather than the raw text, so stored URLs may differ in form from
        ''' the input.
        ''' </summary>
        Private Shared Function RequireHttpsUrl(rawValue As String, fieldName As String) As String
            Dim value As String = If(rawValue, String.Empty).Trim()
            Dim uriValue As Uri = Nothing
            If Not Uri.TryCreate(value, UriKind.Absolute, uriValue) OrElse
               uriValue.Scheme <> Uri.UriSchemeHttps OrElse
               String.IsNullOrWhiteSpace(uriValue.Host) OrElse
               Not String.IsNullOrEmpty(uriValue.UserInfo) Then
                Throw InvalidProfile(fieldName & " must be an absolute HTTPS URL without credentials.")
            End If
            Return uriValue.AbsoluteUri
        End Function

        Private Shared Function RequireEvidenceStatus(rawValue As String, fieldName As String) As String
            Dim value As String = RequireText(rawValue, fieldName, 64)
            If Not AllowedEvidenceStatuses.Contains(value) Then
                Throw InvalidProfile("Unsupported evidence status: " & value)
            End If
            Return value
        End Function

        ''' <summary>
        ''' Accepts only forward-slash relative paths of at most 512 characters. Backslashes, a
        ''' leading slash, empty segments (from "a//b" or a trailing slash) and "." or ".." segments
        ''' are rejected; an empty value is allowed and returned as empty.
        ''' </summary>
        Private Shared Function NormalizeArchiveEntry(rawValue As String) As String
            Dim value As String = If(rawValue, String.Empty).Trim()
            If value.Length = 0 Then
                Return String.Empty
            End If
            If value.Length > 512 OrElse value.Contains("\"c) OrElse value.StartsWith("/", StringComparison.Ordinal) OrElse
               value.Split("/"c).Any(Function(segment) segment.Length = 0 OrElse segment = "." OrElse segment = "..") Then
                Throw InvalidProfile("asset.archiveEntry is unsafe.")
            End If
            Return value
        End Function

        ''' <summary>
        ''' Built on NormalizeArchiveEntry, so traversal and absolute paths are already excluded
        ''' before the prefix and extension checks.
        ''' </summary>
        Private Shared Function NormalizeAssetContentPath(rawValue As String) As String
            Dim value As String = NormalizeArchiveEntry(rawValue)
            If Not value.StartsWith("content/assets/", StringComparison.Ordinal) Then
                Throw InvalidProfile("asset.contentPath must be below content/assets/.")
            End If
            Dim extension As String = System.IO.Path.GetExtension(value)
            If Not AllowedAssetExtensions.Contains(extension) Then
                Throw InvalidProfile("asset.contentPath has an unsupported extension: " & value)
            End If
            Return value
        End Function

        ''' <summary>
        ''' Uppercases the algorithm name and lowercases the value before checking, so "sha256" is
        ''' accepted but "SHA-256" is not. The value must have exactly 32 hex characters for MD5 or
        ''' 64 for SHA256, and the claim URL must be HTTPS.
        ''' </summary>
        Private Shared Sub ValidateChecksum(checksum As EctdRegulatoryPublishedChecksum)
            checksum.Algorithm = RequireText(checksum.Algorithm, "asset.checksum.algorithm", 16).ToUpperInvariant()
            checksum.Value = RequireText(checksum.Value, "asset.checksum.value", 128).ToLowerInvariant()
            Dim expectedLength As Integer
            Select Case checksum.Algorithm
                Case "MD5"
                    expectedLength = 32
                Case "SHA256"
                    expectedLength = 64
                Case Else
                    Throw InvalidProfile("Unsupported published checksum algorithm: " & checksum.Algorithm)
            End Select
            If checksum.Value.Length <> expectedLength OrElse Not HexExpression.IsMatch(checksum.Value) Then
                Throw InvalidProfile("The published asset checksum is invalid.")
            End If
            checksum.ClaimUrl = RequireHttpsUrl(checksum.ClaimUrl, "asset.checksum.claimUrl")
        End Sub

        ''' <summary>
        ''' Returns the exception instead of throwing it so callers can write Throw
        ''' InvalidProfile(...); every validation failure shares the same error code and differs
        ''' only in its message and optional inner exception.
        ''' </summary>
        Private Shared Function InvalidProfile(message As String, Optional innerException As Exception = Nothing) As RegulatoryContentPackException
            If innerException Is Nothing Then
                Return New RegulatoryContentPackException("INVALID_ECTD_EVIDENCE_PROFILE", message)
            End If
            Return New RegulatoryContentPackException("INVALID_ECTD_EVIDENCE_PROFILE", message, innerException)
        End Function

    End Class

End Namespace
