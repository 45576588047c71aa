' Verifies regulatory content packs in two stages. InspectManifest takes raw manifest bytes and
' runs a fixed series of checks on them: size, byte-order mark, strict JSON, schema version,
' identifiers, application version range, and the file list. It returns the parsed manifest
' together with a copy of the bytes and their lowercase SHA-256. VerifyInstallation lists a
' folder's files without following reparse points, runs InspectManifest on the manifest.json it
' finds, and then matches every declared content file by path, length and hash. A file that is
' missing, mismatched or undeclared raises a RegulatoryContentPackException with its own error
' code.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.RegularExpressions

Namespace RegulatoryPacks
    ''' <summary>
    ''' Checks a pack manifest against the limits and the running application version, and checks
    ''' an installed pack folder (manifest.json beside content/) file by file against it.
    ''' </summary>
    Public NotInheritable Class RegulatoryContentPackVerifier
        Friend Const ManifestFileName As String = "manifest.json"
        Friend Const ContentFolderName As String = "content"
        Private Const ContentPrefix As String = "content/"

        ''' <summary>
        ''' One to 128 characters, starting with a letter or digit; for example "pack-1.0" passes
        ''' but ".pack" or "-pack" fails.
        ''' </summary>
        Private Shared ReadOnly IdentifierExpression As New Regex("^[A-Za-z0-9][A-Za-z0-9._-]{0,127}$", RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Either letter case is accepted here, matching the case-insensitive hash comparison in
        ''' VerifyInstallation.
        ''' </summary>
        Private Shared ReadOnly Sha256Expression As New Regex("^[A-Fa-f0-9]{64}$", RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Names must match the manifest's JsonPropertyName attributes exactly, and unknown members
        ''' fail, so a misspelled field is refused instead of dropped.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = False,
            .UnmappedMemberHandling = Serialization.JsonUnmappedMemberHandling.Disallow,
            .AllowTrailingCommas = False,
            .ReadCommentHandling = JsonCommentHandling.Disallow,
            .MaxDepth = 16
        }

        Private ReadOnly _applicationVersion As Version
        Private ReadOnly _limits As RegulatoryContentPackLimits

        Public Sub New(applicationVersion As Version, limits As RegulatoryContentPackLimits)
            If applicationVersion Is Nothing Then Throw New ArgumentNullException(NameOf(applicationVersion))
            _applicationVersion = applicationVersion
            ' A null limits object falls back to a default RegulatoryContentPackLimits, so _limits
            ' is never Nothing after construction.
            _limits = If(limits, New RegulatoryContentPackLimits())
        End Sub

        Friend ReadOnly Property Limits As RegulatoryContentPackLimits
            Get
                Return _limits
            End Get
        End Property

        ''' <summary>
        ''' Parses and checks the manifest bytes. The SHA-256 returned is lowercase hex of exactly
        ''' these bytes, which is the identity the resolver and the bindings pin.
        ''' </summary>
        Friend Function InspectManifest(manifestBytes As Byte()) As RegulatoryContentPackInspection
            ' The length is compared as a Long, so the limit may be any Long value; an empty array
            ' is refused with the same code as an oversized one.
            If manifestBytes Is Nothing OrElse manifestBytes.Length = 0 OrElse manifestBytes.LongLength > _limits.MaximumManifestBytes Then
                Throw New RegulatoryContentPackException("PACK_MANIFEST_SIZE_INVALID", "The regulatory pack manifest is empty or exceeds the size limit.")
            End If
            ' EF BB BF is the UTF-8 byte-order mark; only a leading mark is refused.
            If manifestBytes.Length >= 3 AndAlso manifestBytes(0) = &HEF AndAlso manifestBytes(1) = &HBB AndAlso manifestBytes(2) = &HBF Then
                Throw InvalidManifest("The regulatory pack manifest must be UTF-8 without a byte-order mark.")
            End If

            Dim manifest As RegulatoryContentPackManifest
            Try
                manifest = JsonSerializer.Deserialize(Of RegulatoryContentPackManifest)(manifestBytes, JsonOptions)
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is NotSupportedException
                Throw New RegulatoryContentPackException("PACK_MANIFEST_INVALID", "The regulatory pack manifest is not valid JSON.", ex)
            End Try
            ' The JSON literal null deserializes to Nothing rather than throwing, so it is caught
            ' here.
            If manifest Is Nothing Then Throw InvalidManifest("The regulatory pack manifest is empty.")
            If manifest.SchemaVersion <> RegulatoryContentPackManifest.CurrentSchemaVersion Then
                Throw New RegulatoryContentPackException("PACK_SCHEMA_UNSUPPORTED", "The regulatory pack manifest schema version is not supported.")
            End If
            RequireIdentifier(manifest.PackId, "packId")
            RequireIdentifier(manifest.PackVersion, "packVersion")
            RequireIdentifier(manifest.ProfileId, "profileId")
            ' The version range is checked before the file list, so a pack for another application
            ' version fails with PACK_APPLICATION_VERSION_UNSUPPORTED even if its file list is
            ' also bad.
            CheckApplicationVersion(manifest)
            ' A missing dependencies array is replaced on the manifest itself, so callers can
            ' enumerate Dependencies without a null check.
            If manifest.Dependencies Is Nothing Then manifest.Dependencies = New List(Of RegulatoryContentPackDependency)()
            If manifest.Dependencies.Any(Function(item) item Is Nothing) Then
                Throw InvalidManifest("The regulatory pack manifest contains an empty dependency.")
            End If
            CheckFiles(manifest)

            ' The returned bytes are a copy, so later changes to the caller's array do not alter
            ' the inspection; the hash is taken from the bytes that were parsed.
            Return New RegulatoryContentPackInspection With {
                .Manifest = manifest,
                .ManifestBytes = CType(manifestBytes.Clone(), Byte()),
                .ManifestSha256 = Convert.ToHexString(SHA256.HashData(manifestBytes)).ToLowerInvariant()
            }
        End Function

        ''' <summary>
        ''' Verifies an installed folder: manifest.json plus exactly the declared content files,
        ''' each with its declared length and SHA-256, and no reparse point anywhere in the tree.
        ''' </summary>
        Friend Function VerifyInstallation(installationPath As String, cancellationToken As Threading.CancellationToken) As RegulatoryContentPackDescriptor
            ' The trailing separator is trimmed so that GetRelativePath yields "content/x.xml"
            ' rather than a form with a leading separator.
            Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(installationPath))
            Dim files = RegulatoryContentPackFileSystemPolicy.EnumerateFilesWithoutReparsePoints(root, cancellationToken)
            ' Matching is ordinal and case-sensitive, so a declared path must equal the on-disk
            ' relative path exactly.
            Dim actual As New HashSet(Of String)(StringComparer.Ordinal)
            For Each filePath In files
                actual.Add(Path.GetRelativePath(root, filePath).Replace(Path.DirectorySeparatorChar, "/"c))
            Next
            If Not actual.Contains(ManifestFileName) Then
                Throw New RegulatoryContentPackException("PACK_MANIFEST_MISSING", "The installed regulatory pack has no manifest.json.")
            End If

            Dim manifestPath = Path.Combine(root, ManifestFileName)
            ' The on-disk size is checked before ReadAllBytes so an oversized manifest is never
            ' loaded; InspectManifest repeats the check on the bytes it is given.
            If New FileInfo(manifestPath).Length > _limits.MaximumManifestBytes Then
                Throw New RegulatoryContentPackException("PACK_MANIFEST_SIZE_INVALID", "The regulatory pack manifest exceeds the size limit.")
            End If
            Dim inspection = InspectManifest(File.ReadAllBytes(manifestPath))
            ' Removing the manifest leaves only content paths in the set, so whatever remains
            ' after the loop is undeclared.
            actual.Remove(ManifestFileName)

            Dim context As New DossierOperationContext(DossierOperationKind.General, cancellationToken:=cancellationToken)
            For Each declared In inspection.Manifest.Files
                cancellationToken.ThrowIfCancellationRequested()
                ' Remove both tests for presence and consumes the entry, so each declared path can
                ' match at most one real file.
                If Not actual.Remove(declared.Path) Then
                    Throw New RegulatoryContentPackException("PACK_FILE_MISSING", "A declared regulatory pack file is missing: " & declared.Path)
                End If
                Dim filePath = Path.Combine(root, declared.Path.Replace("/"c, Path.DirectorySeparatorChar))
                ' The check is applied again to each declared file just before its length and hash
                ' are read.
                RegulatoryContentPackFileSystemPolicy.EnsureNotReparsePoint(filePath)
                ' OrElse short-circuits, so the hash is computed only when the length already
                ' matches.
                If New FileInfo(filePath).Length <> declared.Length OrElse
                   Not String.Equals(Ectd.EctdSequencePackageService.ComputeSha256(filePath, context), declared.Sha256, StringComparison.OrdinalIgnoreCase) Then
                    Throw New RegulatoryContentPackException("PACK_FILE_HASH_MISMATCH", "A regulatory pack file does not match its declared length or SHA-256: " & declared.Path)
                End If
            Next
            If actual.Count > 0 Then
                ' The leftover paths are sorted ordinally so the same folder always reports the
                ' same undeclared file.
                Throw New RegulatoryContentPackException("PACK_UNDECLARED_FILE", "The regulatory pack contains an undeclared file: " & actual.OrderBy(Function(item) item, StringComparer.Ordinal).First())
            End If

            Return CreateDescriptor(inspection, root)
        End Function

        ''' <summary>
        ''' Builds the descriptor without touching the disk; the content root is the "content"
        ''' folder under the given path.
        ''' </summary>
        Friend Shared Function CreateDescriptor(inspection As RegulatoryContentPackInspection, installationPath As String) As RegulatoryContentPackDescriptor
            Return New RegulatoryContentPackDescriptor With {
                .Manifest = inspection.Manifest,
                .ManifestBytes = inspection.ManifestBytes,
                .ManifestSha256 = inspection.ManifestSha256,
                .InstallationPath = installationPath,
                .ContentRootPath = Path.Combine(installationPath, ContentFolderName)
            }
        End Function

        Private Sub CheckApplicationVersion(manifest As RegulatoryContentPackManifest)
            Dim minimum = ParseOptionalVersion(manifest.MinimumApplicationVersion, "minimumApplicationVersion")
            Dim maximum = ParseOptionalVersion(manifest.MaximumApplicationVersion, "maximumApplicationVersion")
            Dim current = FourPart(_applicationVersion)
            ' Missing components count as zero on both sides, so "1.2" and 1.2.0.0 are equal.
            If (minimum IsNot Nothing AndAlso current < minimum) OrElse
               (maximum IsNot Nothing AndAlso current > maximum) Then
                Throw New RegulatoryContentPackException("PACK_APPLICATION_VERSION_UNSUPPORTED",
                                                         "The regulatory pack does not support application version " & _applicationVersion.ToString() & ".")
            End If
        End Sub

        Private Sub CheckFiles(manifest As RegulatoryContentPackManifest)
            If manifest.Files Is Nothing OrElse manifest.Files.Count = 0 Then
                Throw InvalidManifest("The regulatory pack manifest declares no content files.")
            End If
            ' The count limit is checked before the per-file loop, so an oversized list is refused
            ' without examining its entries.
            If manifest.Files.Count > _limits.MaximumEntryCount Then
                Throw New RegulatoryContentPackException("PACK_ENTRY_LIMIT_EXCEEDED", "The regulatory pack declares more files than allowed.")
            End If
            ' Duplicates are detected ignoring case, so "content/A.xml" and "content/a.xml" count
            ' as the same file.
            Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim total As Long
            For Each item In manifest.Files
                If item Is Nothing Then Throw InvalidManifest("The regulatory pack manifest contains an empty file entry.")
                RequireContentPath(item.Path)
                If Not paths.Add(item.Path) Then
                    Throw InvalidManifest("The regulatory pack manifest declares a file twice: " & item.Path)
                End If
                ' Zero-length files are allowed; negative lengths are refused with the size error
                ' code.
                If item.Length < 0 OrElse item.Length > _limits.MaximumSingleContentFileBytes Then
                    Throw New RegulatoryContentPackException("PACK_FILE_TOO_LARGE", "A regulatory pack file exceeds the size limit: " & item.Path)
                End If
                ' The limit is checked after each addition. For example, with a total limit of
                ' 100, lengths of 60 and 50 fail on the second file.
                total += item.Length
                If total > _limits.MaximumTotalContentBytes Then
                    Throw New RegulatoryContentPackException("PACK_CONTENT_TOO_LARGE", "The regulatory pack content exceeds the total size limit.")
                End If
                ' A missing hash is treated as an empty string, which never matches.
                If Not Sha256Expression.IsMatch(If(item.Sha256, String.Empty)) Then
                    Throw InvalidManifest("A regulatory pack file has no valid SHA-256: " & item.Path)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Accepts "content/a/b.xml": forward slashes only, no empty, "." or ".." segment, no colon,
        ''' within the length limit and with an allowed extension.
        ''' </summary>
        Private Sub RequireContentPath(value As String)
            Dim pathValue = If(value, String.Empty)
            ' Requiring a length greater than the prefix refuses "content/" alone. Splitting on
            ' "/" refuses "content/a//b.xml" (empty segment), "content/../x.xml" and segments with
            ' leading or trailing spaces.
            If pathValue.Length <= ContentPrefix.Length OrElse pathValue.Length > _limits.MaximumRelativePathLength OrElse
               Not pathValue.StartsWith(ContentPrefix, StringComparison.Ordinal) OrElse
               pathValue.Contains("\"c) OrElse pathValue.Contains(":"c) OrElse
               pathValue.Split("/"c).Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = ".." OrElse part.Trim() <> part) Then
                Throw New RegulatoryContentPackException("PACK_FILE_PATH_INVALID", "A regulatory pack file path is invalid: " & pathValue)
            End If
            ' GetExtension returns the extension with its leading dot, such as ".xml", or an empty
            ' string when there is none. A null extension set refuses every path.
            If _limits.AllowedContentExtensions Is Nothing OrElse Not _limits.AllowedContentExtensions.Contains(Path.GetExtension(pathValue)) Then
                Throw New RegulatoryContentPackException("PACK_FILE_TYPE_NOT_ALLOWED", "A regulatory pack file type is not allowed: " & pathValue)
            End If
        End Sub

        Private Shared Sub RequireIdentifier(value As String, fieldName As String)
            ' A null value is tested as an empty string, which the pattern rejects.
            If Not IdentifierExpression.IsMatch(If(value, String.Empty)) Then
                Throw InvalidManifest("The regulatory pack manifest " & fieldName & " is invalid.")
            End If
        End Sub

        Private Shared Function ParseOptionalVersion(value As String, fieldName As String) As Version
            ' Surrounding whitespace is ignored; a blank value means that bound is absent.
            Dim text = If(value, String.Empty).Trim()
            If text.Length = 0 Then Return Nothing
            Dim parsed As Version = Nothing
            ' Version.TryParse needs at least major and minor, so "1" is refused while "1.2" is
            ' accepted.
            If Not Version.TryParse(text, parsed) Then
                Throw InvalidManifest("The regulatory pack manifest " & fieldName & " is invalid.")
            End If
            Return FourPart(parsed)
        End Function

        Private Shared Function FourPart(value As Version) As Version
            ' Unspecified Build and Revision are -1 in Version; clamping them to 0 makes "1.2"
            ' compare equal to 1.2.0.0.
            Return New Version(value.Major, value.Minor, Math.Max(value.Build, 0), Math.Max(value.Revision, 0))
        End Function

        ''' <summary>
        ''' All structural manifest problems share the PACK_MANIFEST_INVALID code and differ only in
        ''' message.
        ''' </summary>
        Private Shared Function InvalidManifest(message As String) As RegulatoryContentPackException
            Return New RegulatoryContentPackException("PACK_MANIFEST_INVALID", message)
        End Function
    End Class
End Namespace
