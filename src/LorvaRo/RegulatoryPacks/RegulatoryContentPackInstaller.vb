' Installs a ZIP package by checking its entries against the manifest, extracting them into a
' staging folder under the root, verifying the staged folder and moving it to its final name.
' Install reads the entries through ReadEntries, hands the manifest bytes to the verifier's
' InspectManifest, and compares declared files to entries by path and length before it touches the
' storage root. ExtractVerified streams each declared file with a size cap and a SHA-256 check.
' Existing handles a target that is already present, whether it is found up front or was created
' by a concurrent install. Staging names start with ".", which the catalog skips, and a leftover
' staging folder is deleted in a Finally block.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Threading

Namespace RegulatoryPacks
    ''' <summary>
    ''' Installs a .arspack (a ZIP holding manifest.json and the declared content/ files) into
    ''' root/&lt;manifest SHA-256&gt;. The files are extracted and verified in a staging folder
    ''' first, and the folder is moved into place only when complete.
    ''' </summary>
    Friend NotInheritable Class RegulatoryContentPackInstaller
        ''' <summary>
        ''' A GUID in "N" format follows, giving ".staging-" plus 32 hex digits.
        ''' </summary>
        Private Const StagingPrefix As String = ".staging-"

        Private ReadOnly _verifier As RegulatoryContentPackVerifier
        Private ReadOnly _rootPath As String

        Public Sub New(verifier As RegulatoryContentPackVerifier, rootPath As String)
            If verifier Is Nothing Then Throw New ArgumentNullException(NameOf(verifier))
            _verifier = verifier
            ' Resolves the root the same way the catalog does, so both use the same folder for the
            ' same argument.
            _rootPath = RegulatoryContentPackCatalog.ResolveRootPath(rootPath)
        End Sub

        Public Function Install(packagePath As String, Optional cancellationToken As CancellationToken = Nothing) As RegulatoryContentPackInstallResult
            cancellationToken.ThrowIfCancellationRequested()
            Dim sourcePath = NormalizeSource(packagePath)
            Dim limits = _verifier.Limits
            ' A source limit of zero or less means the package size itself is not capped; the
            ' declared content limits still apply.
            If limits.MaximumSourcePackageBytes > 0 AndAlso New FileInfo(sourcePath).Length > limits.MaximumSourcePackageBytes Then
                Throw New RegulatoryContentPackException("PACK_SOURCE_TOO_LARGE", "The regulatory pack package exceeds the size limit.")
            End If

            Try
                ' Any InvalidDataException raised while the archive is opened or read inside this
                ' block is reported as PACK_ARCHIVE_INVALID.
                Using archive = ZipFile.OpenRead(sourcePath)
                    Dim entries = ReadEntries(archive, limits)
                    Dim manifestEntry As ZipArchiveEntry = Nothing
                    If Not entries.TryGetValue(RegulatoryContentPackVerifier.ManifestFileName, manifestEntry) Then
                        Throw New RegulatoryContentPackException("PACK_MANIFEST_MISSING", "The regulatory pack package has no manifest.json.")
                    End If
                    ' The header length is checked before ReadEntryBytes allocates an array of
                    ' that size, so the allocation is bounded by the manifest limit and an empty
                    ' manifest is refused first.
                    If manifestEntry.Length <= 0 OrElse manifestEntry.Length > limits.MaximumManifestBytes Then
                        Throw New RegulatoryContentPackException("PACK_MANIFEST_SIZE_INVALID", "The regulatory pack manifest is empty or exceeds the size limit.")
                    End If
                    Dim inspection = _verifier.InspectManifest(ReadEntryBytes(manifestEntry))
                    ' Removing the manifest leaves only content entries, so the count comparison
                    ' below measures them against the declared files alone.
                    entries.Remove(RegulatoryContentPackVerifier.ManifestFileName)
                    For Each declared In inspection.Manifest.Files
                        Dim entry As ZipArchiveEntry = Nothing
                        If Not entries.TryGetValue(declared.Path, entry) Then
                            Throw New RegulatoryContentPackException("PACK_FILE_MISSING", "A declared regulatory pack file is missing: " & declared.Path)
                        End If
                        ' Only the header length is compared here; the actual bytes are counted
                        ' and hashed during extraction.
                        If entry.Length <> declared.Length Then
                            Throw New RegulatoryContentPackException("PACK_FILE_HASH_MISMATCH", "A regulatory pack file does not match its declared length: " & declared.Path)
                        End If
                    Next
                    ' Every declared path was found above, so more remaining entries than declared
                    ' files means at least one entry is undeclared; the first such name in ordinal
                    ' order is reported, which keeps the message stable across runs.
                    If entries.Count > inspection.Manifest.Files.Count Then
                        Dim declaredPaths = New HashSet(Of String)(inspection.Manifest.Files.Select(Function(item) item.Path), StringComparer.Ordinal)
                        Throw New RegulatoryContentPackException("PACK_UNDECLARED_FILE", "The regulatory pack contains an undeclared file: " &
                                                                 entries.Keys.Where(Function(item) Not declaredPaths.Contains(item)).OrderBy(Function(item) item, StringComparer.Ordinal).First())
                    End If

                    ' The root is created if needed and then passed to the reparse-point policy
                    ' before anything is written under it.
                    Directory.CreateDirectory(_rootPath)
                    RegulatoryContentPackFileSystemPolicy.EnsureExistingChainHasNoReparsePoints(_rootPath)
                    Dim target = Path.Combine(_rootPath, inspection.ManifestSha256)
                    ' An installation already named by this manifest hash is verified and
                    ' returned, and nothing is extracted.
                    If Directory.Exists(target) Then Return Existing(target, cancellationToken)

                    Dim staging = Path.Combine(_rootPath, StagingPrefix & Guid.NewGuid().ToString("N"))
                    Try
                        Directory.CreateDirectory(staging)
                        ' The manifest is written from the bytes that InspectManifest examined,
                        ' not read again from the archive.
                        File.WriteAllBytes(Path.Combine(staging, RegulatoryContentPackVerifier.ManifestFileName), inspection.ManifestBytes)
                        For Each declared In inspection.Manifest.Files
                            cancellationToken.ThrowIfCancellationRequested()
                            ' Files are extracted in manifest order, with a cancellation check
                            ' before each file as well as inside the copy loop.
                            ExtractVerified(entries(declared.Path), declared, staging, cancellationToken)
                        Next
                        ' The staged folder gets the same full check the catalog runs later.
                        _verifier.VerifyInstallation(staging, cancellationToken)
                        Try
                            ' A successful move leaves no staging folder behind, so the Finally
                            ' block finds nothing to delete.
                            Directory.Move(staging, target)
                        Catch ex As IOException When Directory.Exists(target)
                            ' Another install of the same manifest finished first.
                            Return Existing(target, cancellationToken)
                        End Try
                    Finally
                        ' Runs after failures, after cancellation and after the concurrent-install
                        ' return alike; deletion errors are swallowed so they do not replace the
                        ' original exception or result.
                        If Directory.Exists(staging) Then
                            Try
                                RegulatoryContentPackFileSystemPolicy.DeleteDirectoryTreeWithoutFollowingReparsePoints(_rootPath, staging)
                            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                            End Try
                        End If
                    End Try
                    ' The descriptor is built from the inspection and the final path without a
                    ' second verification; the staged copy was verified before the move.
                    Return New RegulatoryContentPackInstallResult With {
                        .Descriptor = RegulatoryContentPackVerifier.CreateDescriptor(inspection, target),
                        .AlreadyInstalled = False
                    }
                End Using
            Catch ex As InvalidDataException
                ' The original exception is kept as the inner one.
                Throw New RegulatoryContentPackException("PACK_ARCHIVE_INVALID", "The regulatory pack package is not a valid ZIP archive.", ex)
            End Try
        End Function

        Private Function Existing(target As String, cancellationToken As CancellationToken) As RegulatoryContentPackInstallResult
            Dim descriptor As RegulatoryContentPackDescriptor
            Try
                ' Verification errors are rewrapped with a code that places the problem in the
                ' installed copy rather than in the package; other exceptions pass through
                ' unchanged.
                descriptor = _verifier.VerifyInstallation(target, cancellationToken)
            Catch ex As RegulatoryContentPackException
                Throw New RegulatoryContentPackException("PACK_INSTALLED_COPY_INVALID",
                                                         "An installed copy of this regulatory pack exists but fails verification: " & ex.Message, ex)
            End Try
            Return New RegulatoryContentPackInstallResult With {.Descriptor = descriptor, .AlreadyInstalled = True}
        End Function

        Private Shared Function NormalizeSource(packagePath As String) As String
            If String.IsNullOrWhiteSpace(packagePath) Then
                Throw New RegulatoryContentPackException("PACK_SOURCE_REQUIRED", "A regulatory pack package path is required.")
            End If
            ' Surrounding whitespace is trimmed before the path is made absolute, and only an
            ' existing file goes on to the reparse-point policy.
            Dim fullPath = Path.GetFullPath(packagePath.Trim())
            If Not File.Exists(fullPath) Then
                Throw New RegulatoryContentPackException("PACK_SOURCE_MISSING", "The regulatory pack package was not found.")
            End If
            RegulatoryContentPackFileSystemPolicy.EnsureExistingChainHasNoReparsePoints(fullPath)
            Return fullPath
        End Function

        ''' <summary>
        ''' Maps entry names to entries. Folder entries are skipped; a backslash, a repeated name or
        ''' too many entries refuse the package.
        ''' </summary>
        Private Shared Function ReadEntries(archive As ZipArchive, limits As RegulatoryContentPackLimits) As Dictionary(Of String, ZipArchiveEntry)
            ' The entry limit counts folder entries too, because the check runs before they are
            ' skipped; with a limit of 500, for example, up to 501 entries pass.
            Dim result As New Dictionary(Of String, ZipArchiveEntry)(StringComparer.Ordinal)
            ' Names are also collected case-insensitively, so "Content/a.pdf" and "content/a.pdf"
            ' in one package count as a repeat, even though lookups in the returned map are
            ' case-sensitive.
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' One more than the content limit leaves room for manifest.json.
            If archive.Entries.Count > limits.MaximumEntryCount + 1 Then
                Throw New RegulatoryContentPackException("PACK_ENTRY_LIMIT_EXCEEDED", "The regulatory pack package holds more entries than allowed.")
            End If
            For Each entry In archive.Entries
                ' Only zero-length names ending in "/" count as folders; a non-empty entry whose
                ' name ends in "/" stays in the map and fails as undeclared unless the manifest
                ' names it.
                If entry.FullName.EndsWith("/", StringComparison.Ordinal) AndAlso entry.Length = 0 Then Continue For
                If entry.FullName.Contains("\"c) OrElse Not names.Add(entry.FullName) Then
                    Throw New RegulatoryContentPackException("PACK_ENTRY_PATH_INVALID", "A regulatory pack entry name is invalid or repeated: " & entry.FullName)
                End If
                result.Add(entry.FullName, entry)
            Next
            Return result
        End Function

        Private Shared Function ReadEntryBytes(entry As ZipArchiveEntry) As Byte()
            ' The array has exactly the header length, which the caller has already bounded by the
            ' manifest limit.
            Dim bytes(CInt(entry.Length) - 1) As Byte
            Using input = entry.Open()
                Dim offset = 0
                ' Read may return fewer bytes than requested, hence the loop; a zero read before
                ' the array is full means the entry holds less than its header claims.
                Do While offset < bytes.Length
                    Dim read = input.Read(bytes, offset, bytes.Length - offset)
                    If read <= 0 Then Throw New RegulatoryContentPackException("PACK_ARCHIVE_INVALID", "A regulatory pack entry is truncated.")
                    offset += read
                Loop
                ' Any further byte once the array is full shows the entry is longer than its
                ' header.
                If input.ReadByte() <> -1 Then Throw New RegulatoryContentPackException("PACK_ARCHIVE_INVALID", "A regulatory pack entry is longer than declared.")
            End Using
            Return bytes
        End Function

        ''' <summary>
        ''' Copies at most the declared length plus one byte, so a lying entry header cannot write
        ''' more than the limits allow, and checks the SHA-256 of what was written.
        ''' </summary>
        Private Shared Sub ExtractVerified(entry As ZipArchiveEntry, declared As RegulatoryContentPackFile, staging As String, cancellationToken As CancellationToken)
            ' Manifest paths use "/", which is converted to the platform separator before the path
            ' is joined to the staging folder.
            Dim destination = Path.Combine(staging, declared.Path.Replace("/"c, Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(destination))
            Dim written As Long
            Dim digest As String
            Using input = entry.Open()
                ' CreateNew fails if the file already exists, so nothing in staging is
                ' overwritten.
                Using output As New FileStream(destination, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    Using hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
                        Dim buffer(81919) As Byte
                        Do
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim count = input.Read(buffer, 0, buffer.Length)
                            If count = 0 Then Exit Do
                            written += count
                            ' Once the running total passes the declared length, the loop stops
                            ' before writing that chunk; for example, a declared 100-byte file
                            ' whose stream yields 150 bytes in one read leaves nothing of that
                            ' chunk on disk, and the total of 150 fails the check below.
                            If written > declared.Length Then Exit Do
                            output.Write(buffer, 0, count)
                            hash.AppendData(buffer, 0, count)
                        Loop
                        ' The digest is lowercase hex, and the comparison below ignores case, so
                        ' an uppercase declared hash also matches.
                        digest = Convert.ToHexString(hash.GetHashAndReset()).ToLowerInvariant()
                    End Using
                End Using
            End Using
            ' A short stream fails on length and same-length different content fails on the
            ' digest; the partial file stays in staging for Install's Finally block to remove.
            If written <> declared.Length OrElse Not String.Equals(digest, declared.Sha256, StringComparison.OrdinalIgnoreCase) Then
                Throw New RegulatoryContentPackException("PACK_FILE_HASH_MISMATCH", "A regulatory pack file does not match its declared SHA-256: " & declared.Path)
            End If
        End Sub
    End Class
End Namespace
