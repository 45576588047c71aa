' Decides where a protected sequence's source XML should be archived, and whether an already
' registered copy can be reused instead. Inspect hashes the source and computes the default target
' inside the sequence folder. It then screens each registered record by path, hash and sequence
' number, and reads stored files only for plausible matches. Any inconsistency is raised as a
' conflict exception carrying a reason code, the source path and the stored path: differing
' content, wrong sequence, changed stored hash, two reusable records or a missing file.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' One registered archive entry. FilePath may be absolute, relative to the project folder, or carry
''' a long-path prefix, and a blank Sha256 never counts as a hash match.
''' </summary>
Friend NotInheritable Class ProjectProtectedSequenceArchiveRecord
    Public Property FilePath As String
    Public Property SequenceNumber As Integer
    Public Property Sha256 As String
End Class

''' <summary>
''' ReadIdentity also uses this type to carry just Length and Sha256, leaving TargetPath and Reused
''' unset.
''' </summary>
Friend NotInheritable Class ProjectProtectedSequenceArchiveResolution
    Public Property TargetPath As String
    Public Property Reused As Boolean
    Public Property Length As Long
    Public Property Sha256 As String
End Class

Friend NotInheritable Class ProjectProtectedSequenceArchivePolicy
    Private Sub New()
    End Sub

    Public Shared Function Inspect(request As ProjectProtectedSequenceSaveRequest, records As IEnumerable(Of ProjectProtectedSequenceArchiveRecord), preparePath As Func(Of String, String)) As ProjectProtectedSequenceArchiveResolution
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        Dim sourceXmlPath = preparePath(request.SourceXmlPath)
        ' The default target is ProjectFolder, then the folder name for the sequence, then the
        ' source file name, passed through preparePath like every other compared path.
        Dim expectedPath = preparePath(Path.Combine(request.ProjectFolder, DossierSequenceNumberPolicy.FormatProjectFolderName(request.SequenceNumber.ToString(CultureInfo.InvariantCulture), 0), Path.GetFileName(request.SourceXmlPath)))
        Dim source = ReadIdentity(sourceXmlPath, sourceXmlPath)
        Dim resolution = New ProjectProtectedSequenceArchiveResolution With {.TargetPath = expectedPath, .Length = source.Length, .Sha256 = source.Sha256}
        ' A Nothing record list is treated as empty, so only the default-target check after the
        ' loop applies.
        For Each record In If(records, Array.Empty(Of ProjectProtectedSequenceArchiveRecord)())
            Dim candidatePath = FileSystemPath.RemoveLongPathPrefix(record.FilePath)
            ' Relative record paths are rooted at the project folder after trimming leading
            ' slashes, because a rooted second argument would make Path.Combine drop the project
            ' folder.
            Dim preparedCandidate = preparePath(If(Path.IsPathFullyQualified(candidatePath), candidatePath, Path.Combine(request.ProjectFolder, candidatePath.TrimStart("\"c, "/"c))))
            Dim samePath = PathsMatch(preparedCandidate, expectedPath) OrElse PathsMatch(preparedCandidate, sourceXmlPath)
            Dim sameHash = HashesMatch(record.Sha256, source.Sha256)
            Dim sameSequence = record.SequenceNumber = request.SequenceNumber
            ' Records sharing no path, hash or sequence with the source are ignored unless their
            ' hash is blank, since an unhashed record could still hold the same content.
            If Not (samePath OrElse sameHash OrElse sameSequence OrElse String.IsNullOrWhiteSpace(record.Sha256)) Then Continue For
            ' A sequence-only or blank-hash record whose file is gone is skipped. A path or hash
            ' match must exist, or ReadIdentity raises missing_file.
            If Not (samePath OrElse sameHash OrElse File.Exists(preparedCandidate)) Then Continue For
            Dim storedIdentity = ReadIdentity(preparedCandidate, sourceXmlPath)
            Dim sameContent = Not (storedIdentity.Length <> source.Length OrElse Not HashesMatch(storedIdentity.Sha256, source.Sha256))
            If Not sameContent Then
                ' A content mismatch is fatal only when the record claimed the same path or hash;
                ' a weaker candidate that differs is simply not a reuse target.
                If samePath OrElse sameHash Then Throw Conflict("different_content", sourceXmlPath, preparedCandidate)
                Continue For
            End If
            ' From here the stored content equals the source, so the record must also belong to
            ' the requested sequence.
            If Not sameSequence Then Throw Conflict("wrong_sequence", sourceXmlPath, preparedCandidate)
            ' Rejects a record whose registered hash disagrees with the hash actually read from
            ' its file.
            If Not String.IsNullOrWhiteSpace(record.Sha256) AndAlso Not HashesMatch(record.Sha256, storedIdentity.Sha256) Then Throw Conflict("stored_changed", sourceXmlPath, preparedCandidate)
            ' Only one record may qualify for reuse; a second one is a conflict rather than a
            ' silent pick.
            If resolution.Reused Then Throw Conflict("multiple_records", sourceXmlPath, preparedCandidate)
            resolution.Reused = True
            resolution.TargetPath = preparedCandidate
        Next
        ' Without reuse, an existing file at the default target must already hold identical length
        ' and hash, otherwise different_content is thrown.
        If Not resolution.Reused AndAlso File.Exists(expectedPath) Then VerifyIdentity(expectedPath, resolution, sourceXmlPath)
        Return resolution
    End Function

    Public Shared Sub VerifyIdentity(filePath As String, expected As ProjectProtectedSequenceArchiveResolution, sourcePath As String)
        Dim identity = ReadIdentity(filePath, sourcePath)
        If identity.Length <> expected.Length OrElse Not HashesMatch(identity.Sha256, expected.Sha256) Then Throw Conflict("different_content", sourcePath, filePath)
    End Sub

    Private Shared Function ReadIdentity(filePath As String, sourcePath As String) As ProjectProtectedSequenceArchiveResolution
        Try
            ' Streams the whole file through SHA-256 with a 1 MiB buffer. Convert.ToHexString
            ' yields uppercase hex, hence the case-insensitive comparisons.
            Using stream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 1048576, FileOptions.SequentialScan)
                Return New ProjectProtectedSequenceArchiveResolution With {.Length = stream.Length, .Sha256 = Convert.ToHexString(SHA256.HashData(stream))}
            End Using
        Catch ex As FileNotFoundException
            ' A missing file or folder becomes a missing_file conflict; other I/O errors propagate
            ' unchanged.
            Throw Conflict("missing_file", sourcePath, filePath)
        Catch ex As DirectoryNotFoundException
            Throw Conflict("missing_file", sourcePath, filePath)
        End Try
    End Function

    Private Shared Function HashesMatch(left As String, right As String) As Boolean
        ' Only the left side is trimmed, and a blank left never matches; within Inspect the right
        ' side is always a hash computed from file bytes.
        Return Not String.IsNullOrWhiteSpace(left) AndAlso String.Equals(left.Trim(), right, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function PathsMatch(left As String, right As String) As Boolean
        ' Compares fully resolved paths ignoring case and long-path prefixes, so relative and
        ' prefixed spellings of one file match.
        Return Path.GetFullPath(FileSystemPath.RemoveLongPathPrefix(left)).Equals(Path.GetFullPath(FileSystemPath.RemoveLongPathPrefix(right)), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Conflict(reason As String, sourcePath As String, storedPath As String) As ProjectProtectedSequenceArchiveConflictException
        Return New ProjectProtectedSequenceArchiveConflictException(reason, sourcePath, storedPath)
    End Function
End Class
