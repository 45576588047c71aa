' Manages crash-recovery checkpoints on disk under one root folder. Each session gets a GUID-named
' folder that holds manifest.json, a checkpoints subfolder and a .staging subfolder. A caller
' creates a staging folder, fills it, and then calls PublishCheckpoint, which moves the folder
' into place, records it in the manifest, prunes older checkpoints beyond a limit, and rewrites
' the manifest. Scan reads every session's manifest, keeps only checkpoints whose three files
' exist, and reports the session sizes. CleanupAbandonedStaging and DeleteSession remove
' leftovers. Session and checkpoint identifiers are parsed as GUIDs before they become folder
' names.
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class ProjectRecoveryStore
    ''' <summary>
    ''' ReadManifest treats any manifest whose FormatVersion differs from this value as absent, so
    ''' changing it hides every existing session from Scan.
    ''' </summary>
    Public Const CurrentFormatVersion As Integer = 1
    Public Const ManifestFileName As String = "manifest.json"
    Public Const CheckpointsFolderName As String = "checkpoints"
    Public Const StagingFolderName As String = ".staging"
    ''' <summary>
    ''' Number of newest checkpoints, ordered by CreatedUtc, that PublishCheckpoint keeps per
    ''' session unless the caller passes another limit.
    ''' </summary>
    Public Const DefaultCheckpointLimit As Integer = 2
    Public Const DefaultQuotaGigabytes As Integer = 10

    ''' <summary>
    ''' Shared by WriteManifest and ReadManifest, so property names written indented are read back
    ''' regardless of letter case.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

    Private ReadOnly rootFolder As String

    Public Sub New(rootFolder As String)
        If String.IsNullOrWhiteSpace(rootFolder) Then
            Throw New ArgumentException("Recovery root is required.", NameOf(rootFolder))
        End If
        ' Stored as a full path so the prefix comparison in GetTotalSize and the folder comparison
        ' in Scan work on normalized paths.
        Me.rootFolder = Path.GetFullPath(rootFolder)
    End Sub

    Public ReadOnly Property RootPath As String
        Get
            Return rootFolder
        End Get
    End Property

    ''' <summary>
    ''' Round-tripping through Guid with the "D" format gives one canonical name for any accepted
    ''' spelling, so braced or upper-case input maps to the same lower-case hyphenated folder and no
    ''' separator can enter the path.
    ''' </summary>
    Public Function GetSessionFolder(sessionId As String) As String
        Dim parsedSessionId As Guid
        If Not Guid.TryParse(sessionId, parsedSessionId) Then
            Throw New ArgumentException("A valid recovery session identifier is required.", NameOf(sessionId))
        End If
        Return Path.Combine(rootFolder, parsedSessionId.ToString("D"))
    End Function

    Public Function GetManifestPath(sessionId As String) As String
        Return Path.Combine(GetSessionFolder(sessionId), ManifestFileName)
    End Function

    ''' <summary>
    ''' Result is root, session, "checkpoints", checkpoint; both identifiers must parse as GUIDs or
    ''' ArgumentException is thrown.
    ''' </summary>
    Public Function GetCheckpointFolder(sessionId As String, checkpointId As String) As String
        Dim parsedCheckpointId As Guid
        If Not Guid.TryParse(checkpointId, parsedCheckpointId) Then
            Throw New ArgumentException("A valid checkpoint identifier is required.", NameOf(checkpointId))
        End If
        Return Path.Combine(GetSessionFolder(sessionId), CheckpointsFolderName, parsedCheckpointId.ToString("D"))
    End Function

    ''' <summary>
    ''' Staging lives inside the session folder, so the later Directory.Move stays on one volume.
    ''' Guid.Parse throws FormatException rather than ArgumentException for a bad checkpointId. Any
    ''' earlier staging folder for the same checkpoint is wiped, so the caller always starts with an
    ''' empty folder.
    ''' </summary>
    Public Function CreateStagingFolder(sessionId As String, checkpointId As String) As String
        Dim sessionFolder As String = GetSessionFolder(sessionId)
        Dim stagingRoot As String = Path.Combine(sessionFolder, StagingFolderName)
        Directory.CreateDirectory(stagingRoot)

        Dim stagingFolder As String = Path.Combine(stagingRoot, Guid.Parse(checkpointId).ToString("D"))
        If Directory.Exists(stagingFolder) Then
            Directory.Delete(stagingFolder, True)
        End If
        Directory.CreateDirectory(stagingFolder)
        Return stagingFolder
    End Function

    ''' <summary>
    ''' Expects stagingFolder to be fully written and inside this session's folder. Mutates
    ''' manifest.Checkpoints and LastCheckpointUtc in place.
    ''' </summary>
    Public Sub PublishCheckpoint(manifest As ProjectRecoveryManifest, checkpoint As ProjectRecoveryCheckpointRecord, stagingFolder As String, Optional checkpointLimit As Integer = DefaultCheckpointLimit)
        If manifest Is Nothing Then
            Throw New ArgumentNullException(NameOf(manifest))
        End If
        If checkpoint Is Nothing Then
            Throw New ArgumentNullException(NameOf(checkpoint))
        End If

        ' A limit of 0 or -3 becomes 1, so pruning never empties the list.
        checkpointLimit = Math.Max(1, checkpointLimit)
        Dim sessionFolder As String = GetSessionFolder(manifest.SessionId)
        Dim checkpointFolder As String = GetCheckpointFolder(manifest.SessionId, checkpoint.CheckpointId)
        ' The staging path comes from the caller, so it is checked against the session folder
        ' before anything is moved; a path outside it throws InvalidDataException.
        EnsurePathWithinRoot(sessionFolder, stagingFolder)
        EnsurePathWithinRoot(sessionFolder, checkpointFolder)

        ' Directory.Move needs the destination's parent to exist and the destination itself to be
        ' absent, hence the parent is created and an old folder with the same id is deleted first.
        Directory.CreateDirectory(Path.GetDirectoryName(checkpointFolder))
        If Directory.Exists(checkpointFolder) Then
            Directory.Delete(checkpointFolder, True)
        End If
        Directory.Move(stagingFolder, checkpointFolder)

        ' Any record with the same id, compared ignoring case, is removed first, so republishing
        ' replaces the record instead of duplicating it. The list is then kept newest first by
        ' CreatedUtc.
        manifest.Checkpoints.RemoveAll(Function(item) String.Equals(item.CheckpointId, checkpoint.CheckpointId, StringComparison.OrdinalIgnoreCase))
        manifest.Checkpoints.Add(checkpoint)
        manifest.Checkpoints = manifest.Checkpoints.OrderByDescending(Function(item) item.CreatedUtc).ToList()
        ' Taken from the checkpoint just published, even if an older-dated checkpoint was
        ' published after a newer one.
        manifest.LastCheckpointUtc = checkpoint.CreatedUtc
        ' Written before pruning so the new checkpoint is recorded even if deleting an old folder
        ' throws.
        WriteManifest(manifest)

        ' After the descending sort, Skip selects everything beyond the newest limit entries, and
        ' ToList snapshots them because the loop removes from the same list. Example: records at
        ' t3 > t2 > t1 with limit 2 delete only t1's folder and record.
        For Each oldCheckpoint As ProjectRecoveryCheckpointRecord In manifest.Checkpoints.Skip(checkpointLimit).ToList()
            Dim oldFolder As String = GetCheckpointFolder(manifest.SessionId, oldCheckpoint.CheckpointId)
            If Directory.Exists(oldFolder) Then
                Directory.Delete(oldFolder, True)
            End If
            manifest.Checkpoints.Remove(oldCheckpoint)
        Next
        ' Second write persists the pruned list.
        WriteManifest(manifest)
        CleanupEmptyStagingFolder(sessionFolder)
    End Sub

    ''' <summary>
    ''' The JSON goes to manifest.json.new and is then renamed over manifest.json, so the manifest
    ''' is replaced in one step instead of being rewritten in place.
    ''' </summary>
    Public Sub WriteManifest(manifest As ProjectRecoveryManifest)
        If manifest Is Nothing Then
            Throw New ArgumentNullException(NameOf(manifest))
        End If

        Dim manifestPath As String = GetManifestPath(manifest.SessionId)
        Directory.CreateDirectory(Path.GetDirectoryName(manifestPath))
        Dim temporaryPath As String = manifestPath & ".new"
        File.WriteAllText(temporaryPath, JsonSerializer.Serialize(manifest, JsonOptions))
        File.Move(temporaryPath, manifestPath, True)
    End Sub

    ''' <summary>
    ''' Takes a folder path, not an id. Returns Nothing when the path is blank, the file is missing,
    ''' or the JSON is unreadable or malformed. It also returns Nothing when the version differs or
    ''' SessionId is not a GUID. Exception types other than the three caught here propagate.
    ''' </summary>
    Public Function ReadManifest(sessionFolder As String) As ProjectRecoveryManifest
        If String.IsNullOrWhiteSpace(sessionFolder) Then
            Return Nothing
        End If

        Dim manifestPath As String = Path.Combine(sessionFolder, ManifestFileName)
        If Not File.Exists(manifestPath) Then
            Return Nothing
        End If

        Try
            Dim manifest As ProjectRecoveryManifest = JsonSerializer.Deserialize(Of ProjectRecoveryManifest)(File.ReadAllText(manifestPath), JsonOptions)
            Dim parsedSessionId As Guid
            If manifest Is Nothing OrElse manifest.FormatVersion <> CurrentFormatVersion OrElse Not Guid.TryParse(manifest.SessionId, parsedSessionId) Then
                Return Nothing
            End If
            ' Substitutes an empty list so callers can count and iterate without null checks.
            If manifest.Checkpoints Is Nothing Then
                manifest.Checkpoints = New List(Of ProjectRecoveryCheckpointRecord)
            End If
            Return manifest
        Catch ex As IOException
            Return Nothing
        Catch ex As JsonException
            Return Nothing
        Catch ex As UnauthorizedAccessException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns sessions that have at least one complete checkpoint, newest LastCheckpointUtc first.
    ''' When pendingFilesApplicationDataFolder is given, each entry's size also includes that
    ''' session's pending-files folder.
    ''' </summary>
    Public Function Scan(Optional pendingFilesApplicationDataFolder As String = Nothing) As IReadOnlyList(Of ProjectRecoveryEntry)
        Dim entries As New List(Of ProjectRecoveryEntry)
        If Not Directory.Exists(rootFolder) Then
            Return entries
        End If

        For Each sessionFolder As String In Directory.EnumerateDirectories(rootFolder)
            Try
                Dim manifest As ProjectRecoveryManifest = ReadManifest(sessionFolder)
                If manifest Is Nothing OrElse manifest.Checkpoints.Count = 0 Then
                    Continue For
                End If
                ' The folder must be the canonical folder for the manifest's own SessionId,
                ' ignoring case, so a manifest copied into a differently named folder is skipped.
                If Not String.Equals(Path.GetFullPath(sessionFolder).TrimEnd(Path.DirectorySeparatorChar), GetSessionFolder(manifest.SessionId).TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim validCheckpoints As New List(Of ProjectRecoveryCheckpointRecord)
                For Each checkpoint As ProjectRecoveryCheckpointRecord In manifest.Checkpoints
                    ' File names must be bare names with no directory part and no invalid
                    ' characters, so combining them with the checkpoint folder cannot leave it.
                    ' For example, "..\db" fails because GetFileName returns "db".
                    If checkpoint Is Nothing _
                        OrElse Not IsPlainFileName(checkpoint.DatabaseFileName) _
                        OrElse Not IsPlainFileName(checkpoint.TreeFileName) _
                        OrElse Not IsPlainFileName(checkpoint.PropertiesFileName) Then
                        Continue For
                    End If

                    ' An invalid CheckpointId throws ArgumentException here, which the catch below
                    ' turns into skipping the whole session, not just this checkpoint.
                    Dim checkpointFolder As String = GetCheckpointFolder(manifest.SessionId, checkpoint.CheckpointId)
                    If File.Exists(Path.Combine(checkpointFolder, checkpoint.DatabaseFileName)) _
                        AndAlso File.Exists(Path.Combine(checkpointFolder, checkpoint.TreeFileName)) _
                        AndAlso File.Exists(Path.Combine(checkpointFolder, checkpoint.PropertiesFileName)) Then
                        validCheckpoints.Add(checkpoint)
                    End If
                Next
                ' Only the in-memory manifest is filtered; manifest.json on disk keeps the
                ' unverified records.
                manifest.Checkpoints = validCheckpoints.OrderByDescending(Function(item) item.CreatedUtc).ToList()

                If manifest.Checkpoints.Count > 0 Then
                    ' Measures the whole session folder, including staging and any files outside
                    ' valid checkpoints.
                    Dim size As Long = GetDirectorySize(sessionFolder)
                    If Not String.IsNullOrWhiteSpace(pendingFilesApplicationDataFolder) Then
                        Dim pendingSessionFolder As String = DossierPendingFileStorage.GetSessionFolder(pendingFilesApplicationDataFolder, manifest.SessionId)
                        size += GetDirectorySize(pendingSessionFolder)
                    End If
                    entries.Add(New ProjectRecoveryEntry(sessionFolder, manifest, size))
                End If
            Catch ex As ArgumentException
                Continue For
            Catch ex As IOException
                Continue For
            Catch ex As UnauthorizedAccessException
                Continue For
            End Try
        Next

        ' Sorted by the manifest's LastCheckpointUtc, which is not recomputed from the surviving
        ' checkpoints.
        Return entries.OrderByDescending(Function(item) item.Manifest.LastCheckpointUtc).ToList()
    End Function

    ''' <summary>
    ''' The pending root is added only when it lies outside the recovery root, to avoid counting the
    ''' same files twice. For example, with root C:\R, the pending root C:\R\pending is skipped and
    ''' D:\P is added.
    ''' </summary>
    Public Function GetTotalSize(Optional pendingFilesRoot As String = Nothing) As Long
        Dim size As Long = GetDirectorySize(rootFolder)
        If Not String.IsNullOrWhiteSpace(pendingFilesRoot) Then
            Dim pendingRoot As String = Path.GetFullPath(pendingFilesRoot)
            If Not pendingRoot.StartsWith(rootFolder & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                size += GetDirectorySize(pendingRoot)
            End If
        End If
        Return size
    End Function

    ''' <summary>
    ''' Removes the session folder recursively; does nothing when it is absent and leaves
    ''' pending-file folders alone.
    ''' </summary>
    Public Sub DeleteSession(sessionId As String)
        Dim sessionFolder As String = GetSessionFolder(sessionId)
        If Directory.Exists(sessionFolder) Then
            Directory.Delete(sessionFolder, True)
        End If
    End Sub

    ''' <summary>
    ''' An omitted argument arrives as TimeSpan.Zero, which compares equal to Nothing, so an
    ''' explicit zero also becomes one day.
    ''' </summary>
    Public Sub CleanupAbandonedStaging(Optional minimumAge As TimeSpan = Nothing)
        If Not Directory.Exists(rootFolder) Then
            Return
        End If
        If minimumAge = Nothing Then
            minimumAge = TimeSpan.FromDays(1)
        End If
        Dim nowUtc As Date = Date.UtcNow
        Dim threshold As Date = nowUtc.Subtract(minimumAge)
        ' Finds .staging folders at any depth under the root and removes child folders last
        ' written before the threshold. It then removes a .staging folder only when nothing
        ' remains in it.
        For Each stagingRoot As String In Directory.EnumerateDirectories(rootFolder, StagingFolderName, SearchOption.AllDirectories)
            For Each stagingFolder As String In Directory.EnumerateDirectories(stagingRoot)
                If Directory.GetLastWriteTimeUtc(stagingFolder) < threshold Then
                    Directory.Delete(stagingFolder, True)
                End If
            Next
            If Not Directory.EnumerateFileSystemEntries(stagingRoot).Any() Then
                Directory.Delete(stagingRoot, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sums file lengths recursively and returns 0 for a blank or missing folder. Files that fail
    ''' are skipped, and if enumeration itself fails, the sum so far is returned.
    ''' </summary>
    Public Shared Function GetDirectorySize(folder As String) As Long
        If String.IsNullOrWhiteSpace(folder) OrElse Not Directory.Exists(folder) Then
            Return 0
        End If
        Dim length As Long
        Try
            For Each file As String In Directory.EnumerateFiles(folder, "*", SearchOption.AllDirectories)
                Try
                    length += New FileInfo(file).Length
                Catch ex As IOException
                    Continue For
                Catch ex As UnauthorizedAccessException
                    Continue For
                End Try
            Next
        Catch ex As IOException
            Return length
        Catch ex As UnauthorizedAccessException
            Return length
        End Try
        Return length
    End Function

    ''' <summary>
    ''' Non-recursive delete, called only after confirming the folder is empty.
    ''' </summary>
    Private Shared Sub CleanupEmptyStagingFolder(sessionFolder As String)
        Dim stagingFolder As String = Path.Combine(sessionFolder, StagingFolderName)
        If Directory.Exists(stagingFolder) AndAlso Not Directory.EnumerateFileSystemEntries(stagingFolder).Any() Then
            Directory.Delete(stagingFolder, False)
        End If
    End Sub

    ''' <summary>
    ''' The trailing separator stops a sibling such as "...\abc1" from matching root "...\abc". A
    ''' candidate equal to the root itself also fails.
    ''' </summary>
    Private Shared Sub EnsurePathWithinRoot(root As String, candidate As String)
        Dim fullRoot As String = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullCandidate As String = Path.GetFullPath(candidate)
        If Not fullCandidate.StartsWith(fullRoot, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Recovery path is outside the session folder.")
        End If
    End Sub

    ''' <summary>
    ''' True only for non-blank names that equal their own GetFileName result and contain no invalid
    ''' file-name characters.
    ''' </summary>
    Private Shared Function IsPlainFileName(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) _
            AndAlso String.Equals(value, Path.GetFileName(value), StringComparison.Ordinal) _
            AndAlso value.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function
End Class
