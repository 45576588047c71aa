' Reads a world-starter catalog from a file path or a stream, caps it at 1,048,576 bytes, and
' returns an EctdWorldStarterCatalog only after strict checks. Both public entry points pass their
' bytes to LoadFromBytes. That method rejects a UTF-8 byte-order mark and parses the bytes once as
' a JsonDocument to find repeated property names. It then deserializes the same bytes with options
' that refuse comments, trailing commas and unmapped members. Validate walks the catalog, its
' profiles and their sources in that order, and writes each string field back as its trimmed,
' normalized value, so a returned catalog holds cleaned data. Catalog rule failures are raised as
' RegulatoryContentPackException with the code INVALID_WORLD_STARTER_CATALOG.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions

Namespace RegulatoryPacks

    ''' <summary>
    ''' Strict loader for the catalog-first eCTD World Starter index.
    ''' </summary>
    Public NotInheritable Class EctdWorldStarterCatalogLoader

        ''' <summary>
        ''' The schemaVersion in the JSON must equal this value exactly; Validate rejects any other
        ''' number.
        ''' </summary>
        Public Const CurrentSchemaVersion As Integer = 1
        Public Const CurrentCatalogId As String = "ectd-world-starter"
        ''' <summary>
        ''' 1024 * 1024 = 1,048,576 bytes. The limit is checked on the file length, while a stream
        ''' is buffered, and again on the final byte array.
        ''' </summary>
        Public Const MaximumCatalogBytes As Long = 1024 * 1024
        ''' <summary>
        ''' Upper bound for the catalog's own safeBudgetBytes. The summed maximum estimates of the
        ''' default profiles must fit inside that budget, and the budget itself cannot exceed this
        ''' value.
        ''' </summary>
        Public Const MaximumSafeBudgetBytes As Long = 10000000

        ''' <summary>
        ''' Matches 1 to 128 characters: an ASCII letter or digit first, then up to 127 letters,
        ''' digits, dots, underscores or hyphens. For example, "pack-1.0" passes, while "-pack" and
        ''' "a b" fail.
        ''' </summary>
        Private Shared ReadOnly IdentifierExpression As New Regex("^[A-Za-z0-9][A-Za-z0-9._-]{0,127}$", RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Checks only the character class; IsHex enforces the exact length separately.
        ''' </summary>
        Private Shared ReadOnly HexExpression As New Regex("^[A-Fa-f0-9]+$", RegexOptions.CultureInvariant)
        ''' <summary>
        ''' These allowed-value sets compare ordinally, so case must match exactly after trimming;
        ''' "Pinned" is rejected where "pinned" is accepted.
        ''' </summary>
        Private Shared ReadOnly AllowedDeliveryStatuses As New HashSet(Of String)(New String() {
            "supported-pack", "reference-only", "overlay-reference", "blocked-reference"
        }, StringComparer.Ordinal)
        Private Shared ReadOnly AllowedPublicationStatuses As New HashSet(Of String)(New String() {
            "structural-preview", "separate-profile-required", "eu-profile-required", "blocked-official-source"
        }, StringComparer.Ordinal)
        Private Shared ReadOnly AllowedIntegrityStatuses As New HashSet(Of String)(New String() {
            "pinned", "published-checksum", "unpinned"
        }, StringComparer.Ordinal)
        Private Shared ReadOnly AllowedRedistributionPolicies As New HashSet(Of String)(New String() {
            "metadata-only", "attribution-required", "legal-review-required", "link-only"
        }, StringComparer.Ordinal)
        ''' <summary>
        ''' Property names are matched case-sensitively against the camelCase policy. A JSON name
        ''' that maps to no member counts as unmapped and makes deserialization throw, which
        ''' LoadFromBytes reports as invalid JSON.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
            .PropertyNameCaseInsensitive = False,
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            .AllowTrailingCommas = False,
            .ReadCommentHandling = JsonCommentHandling.Disallow,
            .UnmappedMemberHandling = Serialization.JsonUnmappedMemberHandling.Disallow
        }

        ''' <summary>
        ''' Existence and size are checked through FileInfo before any read, so a zero-length or
        ''' oversized file is rejected without being loaded into memory.
        ''' </summary>
        Public Function LoadFromFile(catalogPath As String) As EctdWorldStarterCatalog

            If String.IsNullOrWhiteSpace(catalogPath) Then
                Throw New ArgumentException("A World Starter catalog path is required.", NameOf(catalogPath))
            End If

            Dim fullPath = Path.GetFullPath(catalogPath)
            If Not File.Exists(fullPath) Then
                Throw New FileNotFoundException("World Starter catalog was not found.", fullPath)
            End If

            Dim info = New FileInfo(fullPath)
            If info.Length <= 0 OrElse info.Length > MaximumCatalogBytes Then
                Throw InvalidCatalog("The World Starter catalog file size is invalid.")
            End If

            Return LoadFromBytes(File.ReadAllBytes(fullPath))
        End Function

        ''' <summary>
        ''' Reads the caller's stream to its end in 8,192-byte chunks and never disposes it, so the
        ''' caller keeps ownership of the stream.
        ''' </summary>
        Public Function Load(stream As Stream) As EctdWorldStarterCatalog

            If stream Is Nothing Then
                Throw New ArgumentNullException(NameOf(stream))
            End If

            Using buffer = New MemoryStream()
                Dim chunk(8191) As Byte
                Do
                    Dim read = stream.Read(chunk, 0, chunk.Length)
                    If read <= 0 Then Exit Do
                    buffer.Write(chunk, 0, read)
                    ' The limit is checked after each write, so the buffer can pass the limit by
                    ' up to one chunk before the throw. A 1,048,577-byte stream fails as soon as
                    ' the chunk that crosses the limit has been appended.
                    If buffer.Length > MaximumCatalogBytes Then
                        Throw InvalidCatalog("The World Starter catalog file size is invalid.")
                    End If
                Loop

                Return LoadFromBytes(buffer.ToArray())
            End Using
        End Function

        ''' <summary>
        ''' Repeats the size check because this entry point can be called directly with an array
        ''' that neither public method has measured.
        ''' </summary>
        Friend Function LoadFromBytes(bytes As Byte()) As EctdWorldStarterCatalog

            If bytes Is Nothing OrElse bytes.Length <= 0 OrElse bytes.Length > MaximumCatalogBytes Then
                Throw InvalidCatalog("The World Starter catalog file size is invalid.")
            End If

            ' Rejects the three-byte UTF-8 byte-order mark at the start, as the message states; a
            ' byte-order mark anywhere else is left to the JSON parser.
            If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
                Throw InvalidCatalog("The World Starter catalog must be UTF-8 without a byte-order mark.")
            End If

            Try
                ' MaxDepth 64 bounds nesting. This document serves only the root-kind and
                ' duplicate-name checks and is disposed before the typed deserialization starts.
                Using document = JsonDocument.Parse(bytes,
                                                    New JsonDocumentOptions() With {
                                                        .AllowTrailingCommas = False,
                                                        .CommentHandling = JsonCommentHandling.Disallow,
                                                        .MaxDepth = 64
                                                    })
                    If document.RootElement.ValueKind <> JsonValueKind.Object Then
                        Throw InvalidCatalog("The World Starter catalog root must be an object.")
                    End If
                    ' Runs before deserialization, so any repeated key anywhere in the tree is
                    ' rejected before an object is built.
                    ValidateUniqueProperties(document.RootElement, "$")
                End Using

                ' Parses the same bytes a second time, into the typed model, then validates the
                ' result in place before returning it.
                Dim catalog = JsonSerializer.Deserialize(Of EctdWorldStarterCatalog)(bytes, JsonOptions)
                Validate(catalog)
                Return catalog
            Catch packException As RegulatoryContentPackException
                Throw
            Catch caughtException As Exception When TypeOf caughtException Is JsonException OrElse
                                                    TypeOf caughtException Is NotSupportedException
                Throw InvalidCatalog("The World Starter catalog is invalid JSON.", caughtException)
            End Try
        End Function

        ''' <summary>
        ''' Checks run in order from top-level fields, to the excluded kinds, to the profiles, and
        ''' finally to the default size budget. Several fields are overwritten with their normalized
        ''' values along the way.
        ''' </summary>
        Private Shared Sub Validate(catalog As EctdWorldStarterCatalog)

            If catalog Is Nothing Then
                Throw InvalidCatalog("The World Starter catalog is empty.")
            End If
            If catalog.SchemaVersion <> CurrentSchemaVersion Then
                Throw InvalidCatalog("Unsupported World Starter catalog schema version.")
            End If

            ' The identifier is trimmed before the ordinal identity check, so " ectd-world-starter
            ' " is accepted and stored without the spaces.
            catalog.CatalogId = RequireIdentifier(catalog.CatalogId, "catalogId")
            If Not String.Equals(catalog.CatalogId, CurrentCatalogId, StringComparison.Ordinal) Then
                Throw InvalidCatalog("Unexpected World Starter catalog identity.")
            End If
            catalog.CatalogVersion = RequireIdentifier(catalog.CatalogVersion, "catalogVersion")
            ' The exact format requires a four-digit year and a two-digit month and day, so a
            ' single-digit month fails. The trimmed input is returned as it was, not reformatted.
            catalog.SnapshotDate = RequireIsoDate(catalog.SnapshotDate, "snapshotDate")
            ' Zero is rejected, as is 10,000,001; values from 1 to 10,000,000 pass.
            If catalog.SafeBudgetBytes <= 0 OrElse catalog.SafeBudgetBytes > MaximumSafeBudgetBytes Then
                Throw InvalidCatalog("safeBudgetBytes must be between 1 byte and 10 MB.")
            End If

            catalog.ContentPolicy = RequireText(catalog.ContentPolicy, "contentPolicy", 64)
            If Not String.Equals(catalog.ContentPolicy, "metadata-only-reference-catalog", StringComparison.Ordinal) AndAlso
               Not String.Equals(catalog.ContentPolicy, "runtime-reference-packs-bundled", StringComparison.Ordinal) Then
                Throw InvalidCatalog("The World Starter content policy is unsupported.")
            End If
            ' Both flags must be false whichever content policy is declared.
            If catalog.PdfGuidesBundled OrElse catalog.SampleDossiersBundled Then
                Throw InvalidCatalog("PDF guides and sample dossiers must not be bundled in the World Starter catalog.")
            End If
            ' runtimeAssetsBundled must be true exactly when the policy is
            ' runtime-reference-packs-bundled, and false for metadata-only-reference-catalog.
            If catalog.RuntimeAssetsBundled <> String.Equals(catalog.ContentPolicy, "runtime-reference-packs-bundled", StringComparison.Ordinal) Then
                Throw InvalidCatalog("contentPolicy and runtimeAssetsBundled are inconsistent.")
            End If
            If catalog.ExcludedContentKinds Is Nothing Then
                Throw InvalidCatalog("excludedContentKinds is required.")
            End If
            ' Each entry is validated as an identifier while the set is built; repeated entries
            ' simply merge.
            Dim excludedKinds = New HashSet(Of String)(catalog.ExcludedContentKinds.
                Select(Function(item) RequireIdentifier(item, "excludedContentKinds")),
                StringComparer.Ordinal)
            For Each kind In New String() {"pdf-guides", "sample-dossiers"}
                If Not excludedKinds.Contains(kind) Then
                    Throw InvalidCatalog("Missing required excluded content kind: " & kind)
                End If
            Next
            ' Together with the next check, this makes "runtime-assets" appear in
            ' excludedContentKinds exactly when runtime assets are not bundled.
            If catalog.RuntimeAssetsBundled AndAlso excludedKinds.Contains("runtime-assets") Then
                Throw InvalidCatalog("Bundled runtime assets cannot also be declared as excluded.")
            End If
            If Not catalog.RuntimeAssetsBundled AndAlso Not excludedKinds.Contains("runtime-assets") Then
                Throw InvalidCatalog("Missing required excluded content kind: runtime-assets")
            End If

            If catalog.Profiles Is Nothing OrElse catalog.Profiles.Count = 0 OrElse catalog.Profiles.Count > 64 Then
                Throw InvalidCatalog("The World Starter catalog must contain between 1 and 64 profiles.")
            End If

            ' Profile ids are compared case-insensitively, so "Alpha" and "alpha" count as
            ' duplicates even though JSON property names are matched ordinally.
            Dim profileIds = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Only profiles included by default add to this total. With two default profiles of
            ' maximum 3,000,000 and 4,000,000, the total is 7,000,000, which passes a budget of
            ' 8,000,000 and fails one of 6,000,000.
            Dim defaultEstimate As Long = 0
            For Each profile In catalog.Profiles
                ValidateProfile(profile, profileIds)
                If profile.IncludedByDefault Then
                    ' Checks the remaining headroom before adding, so the addition cannot wrap.
                    ' For example, a running total of Long.MaxValue - 5 plus a maximum of 10
                    ' throws here instead of overflowing.
                    If Long.MaxValue - defaultEstimate < profile.EstimatedRuntimeBytesMax Then
                        Throw InvalidCatalog("The estimated runtime size overflowed.")
                    End If
                    defaultEstimate += profile.EstimatedRuntimeBytesMax
                End If
            Next

            If defaultEstimate > catalog.SafeBudgetBytes Then
                Throw InvalidCatalog("The default World Starter profile estimate exceeds safeBudgetBytes.")
            End If
        End Sub

        ''' <summary>
        ''' profileIds is owned by Validate and shared across all profiles, which is how duplicates
        ''' between profiles are caught.
        ''' </summary>
        Private Shared Sub ValidateProfile(profile As EctdWorldStarterProfile, profileIds As HashSet(Of String))

            If profile Is Nothing Then
                Throw InvalidCatalog("The catalog contains an empty profile.")
            End If

            profile.ProfileId = RequireIdentifier(profile.ProfileId, "profile.profileId")
            If Not profileIds.Add(profile.ProfileId) Then
                Throw InvalidCatalog("Duplicate World Starter profile: " & profile.ProfileId)
            End If

            profile.DisplayName = RequireText(profile.DisplayName, "profile.displayName", 256)
            profile.Authority = RequireText(profile.Authority, "profile.authority", 256)
            profile.Jurisdiction = RequireText(profile.Jurisdiction, "profile.jurisdiction", 128)
            profile.RegionCode = RequireIdentifier(profile.RegionCode, "profile.regionCode")
            profile.StandardVersion = RequireText(profile.StandardVersion, "profile.standardVersion", 64)
            profile.RegionalVersion = RequireText(profile.RegionalVersion, "profile.regionalVersion", 128)
            profile.ValidationVersion = RequireText(profile.ValidationVersion, "profile.validationVersion", 128)
            profile.DeliveryStatus = RequireAllowed(profile.DeliveryStatus, "profile.deliveryStatus", AllowedDeliveryStatuses)
            profile.PublicationStatus = RequireAllowed(profile.PublicationStatus, "profile.publicationStatus", AllowedPublicationStatuses)

            ' Requires 0 <= min <= max, which also makes max non-negative. A range with min 5 and
            ' max 3 fails.
            If profile.EstimatedRuntimeBytesMin < 0 OrElse profile.EstimatedRuntimeBytesMax < profile.EstimatedRuntimeBytesMin Then
                Throw InvalidCatalog("The estimated runtime size range is invalid for " & profile.ProfileId)
            End If
            ' A maximum of zero is allowed only for profiles that are not installed by default.
            If profile.IncludedByDefault AndAlso profile.EstimatedRuntimeBytesMax <= 0 Then
                Throw InvalidCatalog("A default profile must reserve runtime space: " & profile.ProfileId)
            End If

            profile.NotesEn = RequireText(profile.NotesEn, "profile.notesEn", 1024)
            profile.NotesRu = RequireText(profile.NotesRu, "profile.notesRu", 1024)

            If profile.Sources Is Nothing OrElse profile.Sources.Count = 0 OrElse profile.Sources.Count > 32 Then
                Throw InvalidCatalog("Each World Starter profile must contain between 1 and 32 sources.")
            End If

            ' A new set is created for each profile, so a source id must be unique only within its
            ' own profile and may repeat across profiles.
            Dim sourceIds = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each source In profile.Sources
                ValidateSource(source, sourceIds, profile.ProfileId)
            Next
        End Sub

        Private Shared Sub ValidateSource(source As EctdWorldStarterSource,
                                          sourceIds As HashSet(Of String),
                                          profileId As String)

            If source Is Nothing Then
                Throw InvalidCatalog("The catalog contains an empty source.")
            End If
            source.SourceId = RequireIdentifier(source.SourceId, "source.sourceId")
            If Not sourceIds.Add(source.SourceId) Then
                Throw InvalidCatalog("Duplicate source in " & profileId & ": " & source.SourceId)
            End If

            source.Publisher = RequireText(source.Publisher, "source.publisher", 256)
            source.Title = RequireText(source.Title, "source.title", 512)
            source.Version = RequireText(source.Version, "source.version", 128)
            source.Url = RequireHttpsUrl(source.Url, "source.url")
            ' Uses NormalizeText instead of RequireText, so an empty artifact name is allowed
            ' here; whether it must be present depends on the integrity status checked below.
            source.ArtifactName = NormalizeText(source.ArtifactName, "source.artifactName", 256)
            source.IntegrityStatus = RequireAllowed(source.IntegrityStatus, "source.integrityStatus", AllowedIntegrityStatuses)
            source.RedistributionPolicy = RequireAllowed(source.RedistributionPolicy,
                                                         "source.redistributionPolicy",
                                                         AllowedRedistributionPolicies)
            If source.ContentLength < 0 Then
                Throw InvalidCatalog("source.contentLength cannot be negative.")
            End If
            ' Null becomes an empty string, and the algorithm is upper-cased while the value is
            ' lower-cased. For example, " sha-256 " becomes "SHA-256", so the comparisons below
            ' are case-free.
            source.ChecksumAlgorithm = (If(source.ChecksumAlgorithm, String.Empty)).Trim().ToUpperInvariant()
            source.ChecksumValue = (If(source.ChecksumValue, String.Empty)).Trim().ToLowerInvariant()

            ' RequireAllowed has already limited the status to the three values handled here, so
            ' each accepted status reaches one of these branches.
            Select Case source.IntegrityStatus
                Case "pinned"
                    ' A pinned source accepts SHA-256 only, with 64 hex digits, a positive content
                    ' length and a non-empty artifact name.
                    If source.ChecksumAlgorithm <> "SHA-256" OrElse Not IsHex(source.ChecksumValue, 64) OrElse
                       source.ContentLength <= 0 OrElse source.ArtifactName.Length = 0 Then
                        Throw InvalidCatalog("A pinned source requires an artifact name, byte length and SHA-256 checksum.")
                    End If
                Case "published-checksum"
                    ' MD5 requires 32 hex digits and SHA-256 requires 64. Unlike the pinned case,
                    ' the content length may be zero here.
                    Dim expectedLength As Integer
                    If source.ChecksumAlgorithm = "MD5" Then
                        expectedLength = 32
                    ElseIf source.ChecksumAlgorithm = "SHA-256" Then
                        expectedLength = 64
                    Else
                        Throw InvalidCatalog("A published source checksum must use MD5 or SHA-256.")
                    End If
                    If source.ArtifactName.Length = 0 OrElse Not IsHex(source.ChecksumValue, expectedLength) Then
                        Throw InvalidCatalog("A published source checksum is incomplete.")
                    End If
                Case "unpinned"
                    ' After normalization, both the algorithm and the value must be empty; an
                    ' artifact name is still allowed.
                    If source.ChecksumAlgorithm.Length > 0 OrElse source.ChecksumValue.Length > 0 Then
                        Throw InvalidCatalog("An unpinned source cannot claim a checksum.")
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' The value is limited to 64 characters by RequireText, then checked for ordinal
        ''' membership in the given set; the trimmed value is returned.
        ''' </summary>
        Private Shared Function RequireAllowed(rawValue As String,
                                               fieldName As String,
                                               allowedValues As HashSet(Of String)) As String

            Dim value = RequireText(rawValue, fieldName, 64)
            If Not allowedValues.Contains(value) Then
                Throw InvalidCatalog(fieldName & " is invalid.")
            End If
            Return value
        End Function

        ''' <summary>
        ''' Null becomes an empty string, which fails the pattern, so a missing identifier is
        ''' rejected as invalid.
        ''' </summary>
        Private Shared Function RequireIdentifier(rawValue As String, fieldName As String) As String
            Dim value = (If(rawValue, String.Empty)).Trim()
            If Not IdentifierExpression.IsMatch(value) Then
                Throw InvalidCatalog(fieldName & " is invalid.")
            End If
            Return value
        End Function

        ''' <summary>
        ''' Same as NormalizeText, except that a value that is empty after trimming is rejected.
        ''' </summary>
        Private Shared Function RequireText(rawValue As String,
                                            fieldName As String,
                                            maximumLength As Integer) As String
            Dim value = NormalizeText(rawValue, fieldName, maximumLength)
            If value.Length = 0 Then
                Throw InvalidCatalog(fieldName & " is required.")
            End If
            Return value
        End Function

        ''' <summary>
        ''' Trims first, then measures length in UTF-16 characters. A control character left inside
        ''' the text, such as a tab or newline, is rejected, while an empty result is allowed.
        ''' </summary>
        Private Shared Function NormalizeText(rawValue As String,
                                              fieldName As String,
                                              maximumLength As Integer) As String
            Dim value = (If(rawValue, String.Empty)).Trim()
            If value.Length > maximumLength OrElse value.Any(Function(character) Char.IsControl(character)) Then
                Throw InvalidCatalog(fieldName & " is invalid.")
            End If
            Return value
        End Function

        Private Shared Function RequireIsoDate(rawValue As String, fieldName As String) As String
            Dim value = (If(rawValue, String.Empty)).Trim()
            Dim parsed As DateOnly
            If Not DateOnly.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture,
                                          DateTimeStyles.None, parsed) Then
                Throw InvalidCatalog(fieldName & " must use yyyy-MM-dd.")
            End If
            Return value
        End Function

        ''' <summary>
        ''' Returns the parsed AbsoluteUri, so the stored value is the normalized URI form rather
        ''' than the raw text. Plain http, embedded user info and any fragment are rejected; a query
        ''' string is allowed.
        ''' </summary>
        Private Shared Function RequireHttpsUrl(rawValue As String, fieldName As String) As String
            Dim value = (If(rawValue, String.Empty)).Trim()
            Dim parsedUri As Uri = Nothing
            If Not Uri.TryCreate(value, UriKind.Absolute, parsedUri) OrElse
               parsedUri.Scheme <> Uri.UriSchemeHttps OrElse
               String.IsNullOrWhiteSpace(parsedUri.Host) OrElse
               parsedUri.UserInfo.Length > 0 OrElse
               parsedUri.Fragment.Length > 0 Then
                Throw InvalidCatalog(fieldName & " must be an absolute HTTPS URL without credentials or a fragment.")
            End If
            Return parsedUri.AbsoluteUri
        End Function

        ''' <summary>
        ''' Compares the length first, so a correctly formed value of the wrong size fails without
        ''' running the pattern.
        ''' </summary>
        Private Shared Function IsHex(value As String, expectedLength As Integer) As Boolean
            Return value.Length = expectedLength AndAlso HexExpression.IsMatch(value)
        End Function

        ''' <summary>
        ''' Recurses through objects and arrays and ignores scalars. Each object gets its own name
        ''' set, so sibling objects may reuse names. Paths build up like $.profiles[0].sources[2].
        ''' Comparison is ordinal, so "url" and "Url" are not treated as duplicates here.
        ''' </summary>
        Private Shared Sub ValidateUniqueProperties(element As JsonElement, pathValue As String)

            If element.ValueKind = JsonValueKind.Object Then
                Dim names = New HashSet(Of String)(StringComparer.Ordinal)
                For Each item In element.EnumerateObject()
                    If Not names.Add(item.Name) Then
                        Throw InvalidCatalog("Duplicate JSON property at " & pathValue & ": " & item.Name)
                    End If
                    ValidateUniqueProperties(item.Value, pathValue & "." & item.Name)
                Next
            ElseIf element.ValueKind = JsonValueKind.Array Then
                Dim index = 0
                For Each item In element.EnumerateArray()
                    ValidateUniqueProperties(item, pathValue & "[" & index.ToString(CultureInfo.InvariantCulture) & "]")
                    index += 1
                Next
            End If
        End Sub

        ''' <summary>
        ''' Builds the exception without throwing it; every caller uses Throw, so the stack trace
        ''' starts at the failing check.
        ''' </summary>
        Private Shared Function InvalidCatalog(message As String,
                                               Optional innerException As Exception = Nothing) As RegulatoryContentPackException
            Return New RegulatoryContentPackException("INVALID_WORLD_STARTER_CATALOG", message, innerException)
        End Function

    End Class

End Namespace
