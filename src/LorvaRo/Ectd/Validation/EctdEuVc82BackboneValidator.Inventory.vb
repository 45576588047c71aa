' Builds a validation session for a stored eCTD project by walking its stored source folder,
' finding sequence folders on disk and reconciling them with the sequences recorded in the
' snapshot. Anything that cannot be settled marks the session incomplete instead of throwing:
' duplicates, mismatches, unreadable entries, reparse points or an exhausted scan budget.
' CreateSession calls NormalizeStoredRoot, then BuildPhysicalInventory, which uses the two
' LooksLike tests to pick sequence folders. The remaining helpers resolve and check paths against
' the stored root, read checksum text and compute MD5 values cached in the session.
' NormalizeRelativePath supplies the key form used for every relative-path comparison.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports LorvaRo.Ectd

Namespace Ectd.Validation
Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

    Private Shared Function CreateSession(snapshot As EctdProjectSnapshot,
                                          operationContext As DossierOperationContext,
                                          regionalDtdFamilyResolver As Func(Of String, String)) As ValidationSession
        ' An empty root means the folder is missing, not found or unreadable; the session then
        ' carries the original snapshot, no inventory and is not flagged incomplete.
        Dim storedRoot As String = NormalizeStoredRoot(snapshot)
        If storedRoot.Length = 0 Then
            Return New ValidationSession(snapshot, String.Empty, False, Array.Empty(Of PhysicalSequenceInventory)(), regionalDtdFamilyResolver, operationContext)
        End If

        ' Works on cloned sequences with null entries dropped, so the updates and additions below
        ' change only the session's copy and never the caller's snapshot.
        Dim sessionSnapshot As New EctdProjectSnapshot With {
            .ProjectFolder = snapshot.ProjectFolder,
            .ProjectGuid = snapshot.ProjectGuid,
            .ImportId = snapshot.ImportId,
            .ImportedAtUtc = snapshot.ImportedAtUtc,
            .SourceOriginalPath = snapshot.SourceOriginalPath,
            .SourceStoredRelativePath = snapshot.SourceStoredRelativePath,
            .SourceLayout = snapshot.SourceLayout,
            .SourceFileCount = snapshot.SourceFileCount,
            .SourceTotalBytes = snapshot.SourceTotalBytes,
            .Sequences = If(snapshot.Sequences, New List(Of EctdStoredSequence)()).
                Where(Function(item) item IsNot Nothing).
                Select(AddressOf CloneSequence).
                ToList()
        }
        Dim incomplete As Boolean = False
        Dim physicalInventory As PhysicalInventoryResult = BuildPhysicalInventory(storedRoot, snapshot, operationContext)
        incomplete = physicalInventory.Incomplete
        ' Recorded roots are compared after normalization, so "0001\" and "0001" count as
        ' duplicates; only the first of each group is kept and the session is flagged.
        If sessionSnapshot.Sequences.GroupBy(Function(item) NormalizeRelativePath(item.SourceRootRelativePath), StringComparer.OrdinalIgnoreCase).Any(Function(group) group.Count > 1) Then
            incomplete = True
            sessionSnapshot.Sequences = sessionSnapshot.Sequences.GroupBy(Function(item) NormalizeRelativePath(item.SourceRootRelativePath), StringComparer.OrdinalIgnoreCase).Select(Function(group) group.First()).ToList()
        End If
        ' Duplicate physical sequence numbers only flag the session; both physical entries stay in
        ' the inventory passed on.
        If physicalInventory.Sequences.GroupBy(Function(item) item.SequenceNumber, StringComparer.Ordinal).Any(Function(group) group.Count > 1) Then
            incomplete = True
        End If

        ' Collects every discovered root so that recorded sequences with no folder on disk can be
        ' detected after the loop.
        Dim presentPhysicalRoots As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each physicalSequence As PhysicalSequenceInventory In physicalInventory.Sequences
            operationContext.ThrowIfCancellationRequested()
            presentPhysicalRoots.Add(physicalSequence.RelativeRoot)
            Dim existing As EctdStoredSequence =
                sessionSnapshot.Sequences.FirstOrDefault(Function(item) String.Equals(NormalizeRelativePath(item.SourceRootRelativePath), physicalSequence.RelativeRoot, StringComparison.OrdinalIgnoreCase))
            ' Files holds full paths from the whole sequence subtree, so an index file in a
            ' subfolder also counts; only a single match is used, otherwise the canonical location
            ' under the sequence root is assumed.
            Dim rootIndexFiles As List(Of String) = physicalSequence.Files.
                Where(Function(item) String.Equals(Path.GetFileName(item), Path.GetFileName(IndexXmlPath), StringComparison.OrdinalIgnoreCase)).
                ToList()
            Dim indexRelativePath As String = If(rootIndexFiles.Count = 1,
                                                 NormalizeRelativePath(Path.GetRelativePath(storedRoot, rootIndexFiles(0))),
                                                 NormalizeRelativePath(Path.Combine(physicalSequence.RelativeRoot, IndexXmlPath)))
            ' A folder on disk with no recorded sequence gets a synthesized entry with canonical
            ' regional path, flags the session and skips the comparison below.
            If existing Is Nothing Then
                existing = New EctdStoredSequence With {
                    .SequenceNumber = physicalSequence.SequenceNumber,
                    .SourceRootRelativePath = physicalSequence.RelativeRoot,
                    .IndexXmlRelativePath = indexRelativePath,
                    .RegionalXmlRelativePath = NormalizeRelativePath(Path.Combine(physicalSequence.RelativeRoot, RegionalXmlPath.Replace("/"c, Path.DirectorySeparatorChar)))
                }
                sessionSnapshot.Sequences.Add(existing)
                incomplete = True
                Continue For
            End If
            ' A recorded number or index path that differs from disk flags the session; the disk
            ' values then overwrite the copy so later checks follow what is physically present.
            If Not String.Equals(existing.SequenceNumber, physicalSequence.SequenceNumber, StringComparison.Ordinal) OrElse
               Not String.Equals(NormalizeRelativePath(existing.IndexXmlRelativePath), indexRelativePath, StringComparison.OrdinalIgnoreCase) Then
                incomplete = True
            End If
            existing.SequenceNumber = physicalSequence.SequenceNumber
            existing.IndexXmlRelativePath = indexRelativePath
        Next

        ' A recorded "." root only matches when the stored root itself was inventoried as a
        ' sequence, because its relative root then normalizes to ".".
        If sessionSnapshot.Sequences.Any(Function(item) Not presentPhysicalRoots.Contains(NormalizeRelativePath(item.SourceRootRelativePath))) Then
            incomplete = True
        End If

        Return New ValidationSession(
            sessionSnapshot,
            storedRoot,
            incomplete,
            physicalInventory.Sequences,
            regionalDtdFamilyResolver,
            operationContext)
    End Function

    ''' <summary>
    ''' Walks the tree depth-first with an explicit stack; each directory carries the sequence it
    ''' was found under, so files in nested folders belong to the nearest enclosing sequence. The
    ''' entry budget counts across the whole walk.
    ''' </summary>
    Private Shared Function BuildPhysicalInventory(storedRoot As String,
                                                   snapshot As EctdProjectSnapshot,
                                                   operationContext As DossierOperationContext) As PhysicalInventoryResult
        Dim result As New PhysicalInventoryResult()
        Dim pending As New Stack(Of InventoryDirectory)()
        pending.Push(New InventoryDirectory(storedRoot, Nothing))
        Dim scannedEntries As Integer
        Do While pending.Count > 0
            operationContext.ThrowIfCancellationRequested()
            Dim current As InventoryDirectory = pending.Pop()
            Dim entries As New List(Of FileSystemInfo)()
            Dim exhaustedBudget As Boolean = False
            Try
                For Each entry As FileSystemInfo In New DirectoryInfo(current.PathValue).EnumerateFileSystemInfos()
                    scannedEntries += 1
                    ' Once the budget is exceeded the whole walk stops, and the directory being
                    ' enumerated is not processed at all, not even its entries read so far.
                    If scannedEntries > MaximumScannedEntries Then
                        result.Incomplete = True
                        exhaustedBudget = True
                        Exit For
                    End If
                    entries.Add(entry)
                Next
            Catch ex As Exception When IsAccessException(ex)
                result.Incomplete = True
                Continue Do
            End Try
            If exhaustedBudget Then
                Exit Do
            End If

            Dim currentSequence As PhysicalSequenceInventory = current.Sequence
            Dim isStoredRoot As Boolean = String.Equals(Path.TrimEndingDirectorySeparator(current.PathValue),
                                                          Path.TrimEndingDirectorySeparator(storedRoot),
                                                          StringComparison.OrdinalIgnoreCase)
            Dim parentIsStoredRoot As Boolean = String.Equals(Path.TrimEndingDirectorySeparator(Path.GetDirectoryName(current.PathValue)),
                                                              Path.TrimEndingDirectorySeparator(storedRoot),
                                                              StringComparison.OrdinalIgnoreCase)
            Dim namedSequence As EctdStoredSequence = Nothing
            ' The stored root can itself be a sequence only when the snapshot records a sequence
            ' whose root normalizes to ".".
            If isStoredRoot Then
                namedSequence = If(snapshot.Sequences, New List(Of EctdStoredSequence)()).
                    FirstOrDefault(Function(item) item IsNot Nothing AndAlso NormalizeRelativePath(item.SourceRootRelativePath) = ".")
            End If

            ' Three ways a folder becomes a sequence: the recorded "." root with sequence markers;
            ' a name matching PhysicalSequenceExpression that is a direct child of the root or has
            ' markers; or a non-matching name with the stricter invalid-name markers, so wrongly
            ' named sequences are still inventoried. A match inside an existing sequence starts a
            ' new, nested sequence.
            If (namedSequence IsNot Nothing AndAlso LooksLikePhysicalSequence(entries)) OrElse
               (PhysicalSequenceExpression.IsMatch(Path.GetFileName(current.PathValue)) AndAlso
                (parentIsStoredRoot OrElse LooksLikePhysicalSequence(entries))) OrElse
               (Not PhysicalSequenceExpression.IsMatch(Path.GetFileName(current.PathValue)) AndAlso
                LooksLikeInvalidNamedSequence(entries)) Then
                ' The recorded number is used for the "." root, since the folder name there is not
                ' a sequence number; otherwise the folder name is used.
                Dim sequenceNumberValue As String =
                    If(namedSequence?.SequenceNumber, Path.GetFileName(current.PathValue))
                currentSequence = New PhysicalSequenceInventory(
                    sequenceNumberValue,
                    current.PathValue,
                    NormalizeRelativePath(Path.GetRelativePath(storedRoot, current.PathValue)))
                result.Sequences.Add(currentSequence)
            End If
            ' Directories outside any sequence are walked but not recorded.
            If currentSequence IsNot Nothing Then
                currentSequence.Directories.Add(current.PathValue)
            End If

            For Each entry As FileSystemInfo In entries
                operationContext.ThrowIfCancellationRequested()
                Try
                    ' Reparse points such as symbolic links or junctions are neither followed nor
                    ' recorded; they only flag the result.
                    If (entry.Attributes And FileAttributes.ReparsePoint) <> 0 Then
                        result.Incomplete = True
                        Continue For
                    End If
                    If TypeOf entry Is DirectoryInfo Then
                        ' Subdirectories are pushed even outside a sequence, so sequences deeper
                        ' than the root's direct children can still be found.
                        pending.Push(New InventoryDirectory(entry.FullName, currentSequence))
                    ElseIf TypeOf entry Is FileInfo AndAlso currentSequence IsNot Nothing Then
                        Dim file As FileInfo = DirectCast(entry, FileInfo)
                        ' Refresh re-reads the file after enumeration so a file removed in between
                        ' is caught; length and last-write ticks are stored as its identity, keyed
                        ' by full path. Files outside any sequence are ignored.
                        file.Refresh()
                        If Not file.Exists Then
                            result.Incomplete = True
                            Continue For
                        End If
                        currentSequence.Files.Add(file.FullName)
                        currentSequence.FileIdentities(file.FullName) = New FileIdentity(file.Length, file.LastWriteTimeUtc.Ticks)
                    End If
                Catch ex As Exception When IsAccessException(ex)
                    result.Incomplete = True
                End Try
            Next
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Any single marker is enough, matched case-insensitively: a file named like the index or
    ''' index checksum, or a folder m1 to m5 or util. A folder holding only "util" therefore
    ''' qualifies.
    ''' </summary>
    Private Shared Function LooksLikePhysicalSequence(entries As IEnumerable(Of FileSystemInfo)) As Boolean
        For Each entry As FileSystemInfo In entries
            If TypeOf entry Is FileInfo AndAlso
               (String.Equals(entry.Name, Path.GetFileName(IndexXmlPath), StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(entry.Name, Path.GetFileName(IndexChecksumPath), StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
            If TypeOf entry Is DirectoryInfo AndAlso
               New String() {"m1", "m2", "m3", "m4", "m5", "util"}.Contains(entry.Name, StringComparer.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Stricter than LooksLikePhysicalSequence: the index file must be present together with either
    ''' the checksum file or a module folder.
    ''' </summary>
    Private Shared Function LooksLikeInvalidNamedSequence(entries As IEnumerable(Of FileSystemInfo)) As Boolean
        Dim snapshot As List(Of FileSystemInfo) = entries.ToList()
        Return snapshot.Any(Function(entry) TypeOf entry Is FileInfo AndAlso String.Equals(entry.Name, Path.GetFileName(IndexXmlPath), StringComparison.OrdinalIgnoreCase)) AndAlso
            snapshot.Any(Function(entry)
                             Return (TypeOf entry Is FileInfo AndAlso String.Equals(entry.Name, Path.GetFileName(IndexChecksumPath), StringComparison.OrdinalIgnoreCase)) OrElse
                                    (TypeOf entry Is DirectoryInfo AndAlso New String() {"m1", "m2", "m3", "m4", "m5", "util"}.Contains(entry.Name, StringComparer.OrdinalIgnoreCase))
                         End Function)
    End Function

    ''' <summary>
    ''' Copies each listed property into a new object so edits to the copy leave the source entry
    ''' unchanged.
    ''' </summary>
    Private Shared Function CloneSequence(source As EctdStoredSequence) As EctdStoredSequence
        Return New EctdStoredSequence With {
            .SequenceNumber = source.SequenceNumber,
            .SourceRootRelativePath = source.SourceRootRelativePath,
            .IndexXmlRelativePath = source.IndexXmlRelativePath,
            .IchDtdVersion = source.IchDtdVersion,
            .IchDtdSystemId = source.IchDtdSystemId,
            .RegionalXmlRelativePath = source.RegionalXmlRelativePath,
            .RegionalDtdVersion = source.RegionalDtdVersion,
            .RegionalDtdSystemId = source.RegionalDtdSystemId,
            .RegionalNamespaceUri = source.RegionalNamespaceUri
        }
    End Function

    ''' <summary>
    ''' Turns backslashes into forward slashes and trims trailing slashes, mapping null or empty to
    ''' "."; for example "0001\" becomes "0001" and "\" becomes ".". Case is kept, so callers
    ''' compare case-insensitively.
    ''' </summary>
    Private Shared Function NormalizeRelativePath(value As String) As String
        Dim result As String = (If(value, String.Empty)).Replace("\"c, "/"c).TrimEnd("/"c)
        Return If(result.Length = 0, ".", result)
    End Function

    ''' <summary>
    ''' For a "." root the folder name comes from the original source path, e.g. "C:\subs\0003\"
    ''' gives "0003"; otherwise it is the last segment of the relative root, e.g. "a/0002" gives
    ''' "0002".
    ''' </summary>
    Private Shared Function SequenceFolderName(session As ValidationSession, sequence As EctdStoredSequence) As String
        If session Is Nothing OrElse sequence Is Nothing Then
            Return String.Empty
        End If
        Dim sourceRelativePath As String = NormalizeRelativePath(sequence.SourceRootRelativePath)
        Try
            If sourceRelativePath = "." Then
                If String.IsNullOrWhiteSpace(session.Snapshot.SourceOriginalPath) Then
                    Return String.Empty
                End If
                Return Path.GetFileName(Path.TrimEndingDirectorySeparator(session.Snapshot.SourceOriginalPath))
            Else
                Return Path.GetFileName(sourceRelativePath.Replace("/"c, Path.DirectorySeparatorChar))
            End If
        Catch ex As Exception When IsAccessException(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Fail becomes FailIncomplete, the two incomplete outcomes pass through, and any other outcome
    ''' becomes Incomplete.
    ''' </summary>
    Private Shared Function CombineWithIncomplete(outcome As EctdEuVc82AssetOutcome) As EctdEuVc82AssetOutcome
        Select Case outcome
            Case EctdEuVc82AssetOutcome.Fail
                Return EctdEuVc82AssetOutcome.FailIncomplete
            Case EctdEuVc82AssetOutcome.Incomplete, EctdEuVc82AssetOutcome.FailIncomplete
                Return outcome
            Case Else
                Return EctdEuVc82AssetOutcome.Incomplete
        End Select
    End Function

    Private Shared Function ReadChecksumText(pathValue As String) As String
        Dim info As New FileInfo(pathValue)
        ' Only sizes from 1 to MaximumChecksumTextBytes are read; an empty or oversized file
        ' raises IOException before opening.
        If info.Length <= 0 OrElse info.Length > MaximumChecksumTextBytes Then
            Throw New IOException("The checksum text size is outside the validation boundary.")
        End If
        Using stream As New FileStream(pathValue, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' The strict UTF-8 decoder throws on invalid byte sequences; byte order marks are
            ' detected, and any leading U+FEFF left after trimming is removed.
            Using reader As New StreamReader(stream, New UTF8Encoding(False, True), True)
                Return reader.ReadToEnd().Trim().TrimStart(ChrW(&HFEFF))
            End Using
        End Using
    End Function

    Private Shared Function ComputeMd5(session As ValidationSession,
                                       pathValue As String,
                                       operationContext As DossierOperationContext) As String
        ' Stability is checked before the cache lookup, so a value cached earlier is never
        ' returned for a file that changed since.
        If Not session.IsFileStable(pathValue) Then
            Throw New IOException("The file changed after physical discovery.")
        End If
        Dim cached As String = Nothing
        If session.Md5Values.TryGetValue(pathValue, cached) Then
            Return cached
        End If
        ' Reads in 80 KiB chunks, checking cancellation on each chunk; the result is 32 lowercase
        ' hex characters.
        Using stream As New FileStream(pathValue, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, FileOptions.SequentialScan)
            Using hash As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.MD5)
                Dim buffer(81919) As Byte
                Do
                    operationContext.ThrowIfCancellationRequested()
                    Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                    If count = 0 Then Exit Do
                    hash.AppendData(buffer, 0, count)
                Loop
                Dim result As String = Convert.ToHexString(hash.GetHashAndReset()).ToLowerInvariant()
                ' A second stability check after hashing keeps a file modified during the read out
                ' of the cache.
                If Not session.IsFileStable(pathValue) Then
                    Throw New IOException("The file changed while its checksum was being calculated.")
                End If
                session.Md5Values(pathValue) = result
                Return result
            End Using
        End Using
    End Function

    Private Shared Function ResolveBackboneCandidate(session As ValidationSession,
                                                     sequence As EctdStoredSequence,
                                                     expectedPath As String) As String
        ' Only the file name of the expected path is searched; no match or several matches give an
        ' empty result rather than a guess.
        Dim namedMatches As IReadOnlyList(Of String) = session.FindNamedFiles(sequence, Path.GetFileName(expectedPath))
        If namedMatches.Count <> 1 Then
            Return String.Empty
        End If
        Return namedMatches(0)
    End Function

    Private Shared Function StoredRelativePath(storedRoot As String, pathValue As String) As String
        ' Blank inputs or access errors give an empty string; a path equal to the root gives ".".
        If String.IsNullOrWhiteSpace(storedRoot) OrElse String.IsNullOrWhiteSpace(pathValue) Then
            Return String.Empty
        End If
        Try
            Return NormalizeRelativePath(Path.GetRelativePath(storedRoot, pathValue))
        Catch ex As Exception When IsAccessException(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The candidate's directory must equal the sequence root joined with the expected path's
    ''' directory, compared case-sensitively. For "m1/eu/eu-regional.xml" that is the root's m1\eu
    ''' folder; an expected path with no directory part requires the sequence root itself.
    ''' </summary>
    Private Shared Function IsAtCanonicalParent(storedRoot As String,
                                                sequence As EctdStoredSequence,
                                                candidatePath As String,
                                                expectedPath As String) As Boolean
        Dim sequenceRoot As String = ResolveSequenceRoot(storedRoot, sequence)
        If sequenceRoot.Length = 0 OrElse
           Not IsSafePath(storedRoot, candidatePath, False) Then
            Return False
        End If
        Dim expectedDirectoryRelativePath As String = Path.GetDirectoryName(expectedPath.Replace("/"c, Path.DirectorySeparatorChar))
        Dim expectedDirectory As String = sequenceRoot
        If Not String.IsNullOrEmpty(expectedDirectoryRelativePath) Then
            Try
                expectedDirectory = Path.GetFullPath(Path.Combine(sequenceRoot, expectedDirectoryRelativePath))
            Catch ex As Exception When IsAccessException(ex)
                Return False
            End Try
            If Not IsSafePath(storedRoot, expectedDirectory, False) Then
                Return False
            End If
        End If
        Return String.Equals(Path.TrimEndingDirectorySeparator(Path.GetDirectoryName(candidatePath)),
                             Path.TrimEndingDirectorySeparator(expectedDirectory),
                             StringComparison.Ordinal)
    End Function

    Private Shared Function ResolveSequenceRoot(storedRoot As String,
                                               sequence As EctdStoredSequence) As String
        ' Empty unless the relative root resolves, exists as a directory and passes IsSafePath.
        Dim result As String = ResolveStoredPath(storedRoot, sequence.SourceRootRelativePath, True)
        If result.Length = 0 OrElse Not Directory.Exists(result) OrElse Not IsSafePath(storedRoot, result, True) Then
            Return String.Empty
        End If
        Return result
    End Function

    Private Shared Function NormalizeStoredRoot(snapshot As EctdProjectSnapshot) As String
        Try
            Dim stored As String = snapshot.StoredSourcePath
            If String.IsNullOrWhiteSpace(stored) OrElse Not Directory.Exists(stored) Then
                Return String.Empty
            End If
            ' Reparse points are checked from the drive root down to the stored folder before it
            ' is used. The returned full path has no trailing separator, matching the trimmed
            ' comparisons in BuildPhysicalInventory; any access error yields an empty root, which
            ' CreateSession treats as absent.
            EctdSequencePackageService.EnsureNoReparsePoints(Path.GetPathRoot(stored), stored)
            Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(stored))
        Catch ex As Exception When IsAccessException(ex)
            Return String.Empty
        End Try
    End Function

End Class
End Namespace
