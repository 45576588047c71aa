' Validates a project folder by reading its database and files: Validate checks the status, takes
' the exclusive session and verifies the database file, then CheckFiles reads every TreeNodeData
' row, turns file rows into snapshots, checks each file's path and presence or its hashes, and
' adds duplicate and replacement-conflict findings. All findings collect in one
' DossierIntegrityCheckResult, which Complete copies into the ProjectValidationResult and from
' which it derives Valid. Problems of the project become findings; problems that stop the check
' become an error result through Fail, and cancellation is rethrown.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Automation
''' <summary>
''' Checks a saved project: its database, its tree, and every file the tree declares (path,
''' presence, stored hashes, duplicate content, replacement conflicts). Success means the check
''' ran; Valid is its conclusion. The project is held exclusively while the check runs.
''' </summary>
Friend NotInheritable Class ProjectValidationService
    ''' <summary>
    ''' A single shared hash provider serves every validation run.
    ''' </summary>
    Private Shared ReadOnly HashProvider As IDossierIntegrityHashProvider = New DossierIntegrityHashProvider()

    Private Sub New()
    End Sub

    Public Shared Function Validate(request As ProjectValidationRequest) As ProjectValidationResult
        Dim operation As DossierOperationContext
        Try
            ' If the context rejects the request ID with an ArgumentException, the returned error
            ' has no OperationId and no completion time.
            operation = New DossierOperationContext(DossierOperationKind.ValidateProject, If(request?.RequestId, String.Empty), Nothing, Nothing, Nothing, Nothing)
        Catch ex As ArgumentException
            Return New ProjectValidationResult With {
                .StartedAtUtc = Date.UtcNow,
                .ErrorInfo = ProjectStatusService.CreateError("INVALID_ARGUMENT", ex.Message)
            }
        End Try
        Return Validate(operation, request)
    End Function

    Public Shared Function Validate(operationContext As DossierOperationContext, request As ProjectValidationRequest) As ProjectValidationResult
        ' A missing context is thrown rather than reported as a result.
        If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))
        operationContext.ThrowIfCancellationRequested()
        operationContext.Report("validate.start", 0L, 0L, "")

        ' StartedAtUtc is set before any check, so failure results carry it too.
        Dim result As New ProjectValidationResult With {
            .OperationId = operationContext.OperationId,
            .StartedAtUtc = Date.UtcNow
        }
        If request Is Nothing OrElse String.IsNullOrWhiteSpace(request.ProjectPath) Then
            Return Fail(result, "INVALID_ARGUMENT", "Project path is required.")
        End If

        Try
            ' Path format errors become INVALID_ARGUMENT with the framework message as details;
            ' any other exception from normalisation leaves the method, since this Try has no
            ' other handler.
            result.ProjectPath = ProjectStatusService.NormalizeProjectPath(request.ProjectPath)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
            Return Fail(result, "INVALID_ARGUMENT", "Project path is invalid.", ex.Message)
        End Try

        Dim session As HeadlessProjectOperationSession = Nothing
        Try
            Dim status = ProjectStatusService.GetStatus(result.ProjectPath)
            If Not status.Success Then
                result.ErrorInfo = status.ErrorInfo
                Return result
            End If
            If Not status.ProjectExists Then Return Fail(result, "PROJECT_NOT_FOUND", "Project was not found.")
            ' Validation is refused while a writer holds the project, even though it only reads.
            If status.WriteLockHeld.GetValueOrDefault(False) Then
                Return Fail(result, "PROJECT_OPEN_FOR_WRITE", "Validation is not allowed while the project is open for writing.")
            End If

            ' Created before the structural check so even an invalid project is reported with
            ' counts and findings through Complete.
            Dim check As New DossierIntegrityCheckResult With {
                .ScopeDescription = result.ProjectPath,
                .StartedAt = result.StartedAtUtc,
                .IsReadOnly = True
            }
            ' A structurally invalid project is a finished check with a negative conclusion.
            If Not status.ProjectValid Then
                ' This project-level finding has no snapshot, so its node, name and path fields
                ' are empty; Complete with databaseValid False makes Valid False while Success
                ' stays True.
                check.Findings.Add(NewFinding(Nothing, DossierIntegrityFindingKind.StructuralError, DossierIntegrityFindingSeverity.Error,
                                              If(status.ValidationMessage, "Project structure is invalid.")))
                Return Complete(result, check, False, False)
            End If

            Try
                ' Taken only after the structure check, so a structurally invalid project is
                ' reported without acquiring the session.
                session = HeadlessProjectOperationSessionManager.AcquireExclusive(operationContext, result.ProjectPath)
                result.SessionId = session.SessionId
            Catch ex As Exception
                result.ErrorInfo = HeadlessProjectOperationSessionManager.DescribeAcquireFailure(ex, "Validation is not allowed while the project is open for writing.")
                Return result
            End Try

            Dim databasePath = Path.Combine(result.ProjectPath, "PRSYS", "ProjectDB.db")
            Try
                ' A database file that fails verification yields one structural finding and no
                ' file checks, and no workspace connection is opened.
                ProjectDatabaseWorkspace.VerifyDatabaseFile(databasePath)
            Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is SQLiteException
                check.Findings.Add(NewFinding(Nothing, DossierIntegrityFindingKind.StructuralError, DossierIntegrityFindingSeverity.Error,
                                              "The project database failed its integrity check: " & ex.Message))
                Return Complete(result, check, False, False)
            End Try

            Dim connection = session.Workspace.GetConnection(databasePath)
            ' FileHashesChecked mirrors the request flag, so False tells the caller that only
            ' presence was checked.
            CheckFiles(connection, result.ProjectPath, request.CheckFileHashes, check, operationContext)
            Return Complete(result, check, True, request.CheckFileHashes)
        Catch ex As OperationCanceledException
            ' Cancellation passes through unchanged, every other exception becomes
            ' VALIDATION_FAILED with its message as details, and the session is disposed either
            ' way.
            Throw
        Catch ex As Exception
            Return Fail(result, "VALIDATION_FAILED", "Project validation failed.", ex.Message)
        Finally
            session?.Dispose()
        End Try
    End Function

    Private Shared Sub CheckFiles(connection As SQLiteConnection, projectPath As String, checkHashes As Boolean, check As DossierIntegrityCheckResult, operationContext As DossierOperationContext)
        ' SELECT * lets the check run on whatever columns exist; Text reads an absent column as
        ' empty.
        Dim tree = Query(connection, "SELECT * FROM TreeNodeData;")
        Dim rowsById As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In tree.Rows
            Dim nodeId = Text(row, "NodeId")
            ' Rows with an empty NodeId are not indexed, and for a repeated NodeId the first row
            ' wins, so parent lookups resolve to that first row.
            If nodeId <> String.Empty AndAlso Not rowsById.ContainsKey(nodeId) Then rowsById.Add(nodeId, row)
        Next

        Dim rejectedSequences = LoadRejectedSequences(connection)
        Dim replacementTargets = LoadReplacementTargets(connection)
        Dim snapshots As New List(Of DossierIntegrityFileSnapshot)()
        For Each row As DataRow In tree.Rows
            Dim snapshot = CreateSnapshot(row, rowsById, rejectedSequences, replacementTargets, check)
            If snapshot IsNot Nothing Then snapshots.Add(snapshot)
        Next

        ' The trailing separator keeps the prefix test exact: for project folder D:\Proj, a file
        ' in D:\Project2 does not start with "D:\Proj\" and is reported as external.
        Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(projectPath)) & Path.DirectorySeparatorChar
        For index = 0 To snapshots.Count - 1
            operationContext.ThrowIfCancellationRequested()
            ' Progress is reported before each file, so the count reaches the total on the last
            ' file.
            operationContext.Report("validate.file", index + 1, snapshots.Count, snapshots(index).FileName)
            check.FileResults.Add(CheckFile(snapshots(index), projectPath, root, checkHashes, check, operationContext))
        Next

        ' Runs only after every file was checked because it needs the actual hashes collected in
        ' FileResults.
        AddDuplicateFindings(check)
        ' Each file of a conflict group gets its own error finding naming all group members,
        ' itself included.
        For Each group In DossierReplacementConflictPolicy.FindLegacyConflictGroups(snapshots, replacementTargets)
            Dim members = snapshots.Where(Function(item) group.Contains(item.NodeId, StringComparer.OrdinalIgnoreCase)).ToList()
            Dim names = String.Join(", ", members.Select(Function(item) item.FileName))
            For Each member In members
                check.Findings.Add(NewFinding(member, DossierIntegrityFindingKind.ReplacementConflict, DossierIntegrityFindingSeverity.Error,
                                              "Several replacements target the same file: " & names & "."))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for rows that declare no file. Parent links are checked for every row.
    ''' </summary>
    Private Shared Function CreateSnapshot(row As DataRow,
                                           rowsById As Dictionary(Of String, DataRow),
                                           rejectedSequences As HashSet(Of String),
                                           replacementTargets As Dictionary(Of String, String),
                                           check As DossierIntegrityCheckResult) As DossierIntegrityFileSnapshot
        Dim nodeId = Text(row, "NodeId")
        Dim dossierPath = BuildDossierPath(row, rowsById, check)
        Dim storedPath = Text(row, "FilePath")
        Dim hashes As New DossierIntegrityHashes With {
            .LegacyMd5 = Text(row, "MD5LikeHash"),
            .Md5 = Text(row, "Md5Hash"),
            .Sha1 = Text(row, "Sha1Hash"),
            .Sha256 = Text(row, "Sha256Hash")
        }
        Dim dossierFileId = Text(row, "DossierFileId")
        ' A row counts as a file if it has a stored path, a dossier file ID, any stored hash
        ' (CountMissing below 4) or a node-kind value; rows with none of these give no snapshot.
        Dim isFile = storedPath <> String.Empty OrElse dossierFileId <> String.Empty OrElse
                     hashes.CountMissing() < 4 OrElse Text(row, DossierFileNodeKindPersistence.ColumnName) <> String.Empty
        If Not isFile Then Return Nothing

        ' An active replace operation overrides the stored operation type, so the node is handled
        ' as "replace" from here on.
        Dim operationType = Text(row, "FileOperationType").ToLowerInvariant()
        If replacementTargets.ContainsKey(nodeId) Then operationType = "replace"
        Dim isRejected = rejectedSequences.Contains(Text(row, "SequenceInGuid"))
        ' Files of rejected sequences and nodes typed "delete" or "replacedby" are not duplicate
        ' candidates; IsInScope is always True here.
        Return New DossierIntegrityFileSnapshot With {
            .NodeId = nodeId,
            .FileName = Text(row, "FileName"),
            .DossierPath = dossierPath,
            .StoredPath = storedPath,
            .StoredHashes = hashes,
            .DossierFileId = dossierFileId,
            .CountryCode = Text(row, "MainCountryCode"),
            .IsInScope = True,
            .IsRejected = isRejected,
            .OperationType = operationType,
            .LinkedFileHash = Text(row, "LinkedFileHash"),
            .IsDuplicateCandidate = Not isRejected AndAlso operationType <> "delete" AndAlso operationType <> "replacedby"
        }
    End Function

    ''' <summary>
    ''' Joins the node names from the root down. A missing parent or a parent cycle is a structural
    ''' error of the tree.
    ''' </summary>
    Private Shared Function BuildDossierPath(row As DataRow, rowsById As Dictionary(Of String, DataRow), check As DossierIntegrityCheckResult) As String
        ' Names are inserted at the front while walking up, so for C under B under root A the path
        ' is "A/B/C".
        Dim names As New List(Of String)()
        ' Visited IDs stop the walk once a parent repeats, so a cycle ends the loop instead of
        ' running forever.
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim current = row
        Do
            names.Insert(0, Text(current, "FileName"))
            visited.Add(Text(current, "NodeId"))
            Dim parentId = Text(current, "MainNodeID")
            If parentId = String.Empty Then Exit Do
            Dim parent As DataRow = Nothing
            Dim problem As String = Nothing
            If Not rowsById.TryGetValue(parentId, parent) Then
                problem = "The parent node " & parentId & " does not exist."
            ElseIf visited.Contains(parentId) Then
                problem = "The node's parent chain forms a cycle."
            End If
            ' On a broken link the walk stops and the path keeps the names gathered so far: if B's
            ' parent is missing, C's path is "B/C", and the finding is added only while B's own
            ' row is processed.
            If problem IsNot Nothing Then
                ' Reported once, on the node whose own parent link is broken.
                If current Is row Then
                    check.Findings.Add(New DossierIntegrityFinding With {
                        .NodeId = Text(row, "NodeId"),
                        .FileName = Text(row, "FileName"),
                        .Kind = DossierIntegrityFindingKind.StructuralError,
                        .Severity = DossierIntegrityFindingSeverity.Error,
                        .Details = problem
                    })
                End If
                Exit Do
            End If
            current = parent
        Loop
        Return String.Join("/", names)
    End Function

    Private Shared Function CheckFile(snapshot As DossierIntegrityFileSnapshot,
                                      projectPath As String,
                                      root As String,
                                      checkHashes As Boolean,
                                      check As DossierIntegrityCheckResult,
                                      operationContext As DossierOperationContext) As DossierIntegrityFileResult
        Dim fileResult As New DossierIntegrityFileResult With {.Snapshot = snapshot}
        ' Without a stored path nothing more can be checked; the result has no actual hashes, so
        ' duplicate detection falls back to the stored ones.
        If snapshot.StoredPath = String.Empty Then
            check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.MissingFilePath, DossierIntegrityFindingSeverity.Error, "The file node has no stored file path."))
            Return fileResult
        End If
        Try
            ' The stored path is resolved against the project folder and normalised, so ".."
            ' segments are folded before the prefix test below.
            snapshot.PhysicalPath = Path.GetFullPath(FileSystemPath.ResolveStoredPath(projectPath, snapshot.StoredPath))
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
            check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.InvalidFilePath, DossierIntegrityFindingSeverity.Error, "The stored file path is invalid: " & ex.Message))
            Return fileResult
        End Try
        If Not snapshot.PhysicalPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.ExternalFilePath, DossierIntegrityFindingSeverity.Error, "The stored file path leads outside the project folder."))
            Return fileResult
        End If

        ' Without hash checking only existence is tested and the file is not opened.
        If Not checkHashes Then
            If Not File.Exists(snapshot.PhysicalPath) Then
                check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.MissingFile, DossierIntegrityFindingSeverity.Error, "The file was not found."))
            End If
            Return fileResult
        End If

        ' The provider polls the token through this callback, so a long hash read can stop midway.
        Dim read = HashProvider.ReadHashes(snapshot.PhysicalPath, Function() operationContext.CancellationToken.IsCancellationRequested)
        Select Case read.Status
            Case DossierIntegrityHashReadStatus.Cancelled
                ' ThrowIfCancellationRequested throws when the token is set; the plain throw
                ' covers a Cancelled status while the token is not signalled, so the Select never
                ' falls through to comparison.
                operationContext.ThrowIfCancellationRequested()
                Throw New OperationCanceledException()
            Case DossierIntegrityHashReadStatus.Missing
                check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.MissingFile, DossierIntegrityFindingSeverity.Error, "The file was not found."))
                Return fileResult
            Case DossierIntegrityHashReadStatus.Inaccessible
                check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.InaccessibleFile, DossierIntegrityFindingSeverity.Error, "The file cannot be read: " & read.ErrorMessage))
                Return fileResult
            Case DossierIntegrityHashReadStatus.InvalidPath
                check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.InvalidFilePath, DossierIntegrityFindingSeverity.Error, "The stored file path is invalid: " & read.ErrorMessage))
                Return fileResult
            Case DossierIntegrityHashReadStatus.Failed
                check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.HashCalculationFailed, DossierIntegrityFindingSeverity.Error, "The file hashes could not be calculated: " & read.ErrorMessage))
                Return fileResult
        End Select

        Dim actual = read.Hashes
        fileResult.ActualHashes = actual
        Dim stored = snapshot.StoredHashes
        Dim matched = 0
        Dim mismatched = False
        Dim missing As New List(Of String)()
        ' Each entry is label, stored value, actual value. Blank stored values are only listed as
        ' missing; present ones are compared trimmed and case-insensitively, and each difference
        ' adds its own finding with both values.
        For Each pair In New String()() {
            New String() {"MD5LikeHash", stored.LegacyMd5, actual.LegacyMd5},
            New String() {"MD5", stored.Md5, actual.Md5},
            New String() {"SHA-1", stored.Sha1, actual.Sha1},
            New String() {"SHA-256", stored.Sha256, actual.Sha256}}
            If String.IsNullOrWhiteSpace(pair(1)) Then
                missing.Add(pair(0))
            ElseIf String.Equals(pair(1).Trim(), pair(2), StringComparison.OrdinalIgnoreCase) Then
                matched += 1
            Else
                mismatched = True
                Dim finding = NewFinding(snapshot, DossierIntegrityFindingKind.HashMismatch, DossierIntegrityFindingSeverity.Error, "The file's " & pair(0) & " does not match the stored value.")
                finding.ExpectedValue = pair(1).Trim()
                finding.ActualValue = pair(2)
                check.Findings.Add(finding)
            End If
        Next
        ' All four blank gives a warning; otherwise any blank ones add an information finding,
        ' even beside mismatches. Example: MD5 and SHA-256 match while MD5LikeHash and SHA-1 are
        ' blank gives matched 2, an information finding naming those two, and IsVerified True.
        If matched = 0 AndAlso Not mismatched Then
            check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.MissingHashMetadata, DossierIntegrityFindingSeverity.Warning, "No stored hash to verify the file against."))
        ElseIf missing.Count > 0 Then
            check.Findings.Add(NewFinding(snapshot, DossierIntegrityFindingKind.MissingHashMetadata, DossierIntegrityFindingSeverity.Information, "Stored hashes are missing: " & String.Join(", ", missing) & "."))
        End If
        ' One mismatch makes the file unverified whatever else matched.
        fileResult.IsVerified = matched > 0 AndAlso Not mismatched
        Return fileResult
    End Function

    ''' <summary>
    ''' Files of one country with the same content but different dossier identities are
    ''' duplicates. The content is the actual SHA-256 when it was read, else the stored hashes.
    ''' </summary>
    Private Shared Sub AddDuplicateFindings(check As DossierIntegrityCheckResult)
        ' Suppressed snapshots are skipped. A missing DossierFileId falls back to the NodeId so
        ' such files count as distinct identities, and a missing country code becomes "RC"; codes
        ' are upper-cased so "de" and "DE" group together.
        Dim candidates = check.FileResults.
            Where(Function(item) item.Snapshot.IsDuplicateCandidate AndAlso Not item.Snapshot.SuppressDuplicate).
            Select(Function(item) New With {
                .Result = item,
                .Candidate = New DossierIntegrityDuplicateCandidate With {
                    .NodeId = item.Snapshot.NodeId,
                    .ContentHash = ContentHash(item),
                    .DossierFileId = If(item.Snapshot.DossierFileId = String.Empty, item.Snapshot.NodeId, item.Snapshot.DossierFileId),
                    .CountryCode = If(item.Snapshot.CountryCode = String.Empty, "RC", item.Snapshot.CountryCode.ToUpperInvariant())
                }
            }).ToList()
        For Each item In candidates
            ' Files with no usable hash cannot be compared and stay out of the grouping.
            item.Candidate.Eligible = item.Candidate.ContentHash <> String.Empty
        Next

        ' Groups are keyed by country and hash, compared case-insensitively so hex case does not
        ' split a group, and need two distinct file identities, so two rows sharing one
        ' DossierFileId are not duplicates. Example: in DE, nodes with IDs a and b and equal
        ' SHA-256 each get one warning naming the other.
        For Each group In candidates.Where(Function(item) item.Candidate.Eligible).
                                     GroupBy(Function(item) item.Candidate.CountryCode & "|" & item.Candidate.ContentHash, StringComparer.OrdinalIgnoreCase)
            If group.Select(Function(item) item.Candidate.DossierFileId).Distinct(StringComparer.OrdinalIgnoreCase).Count() < 2 Then Continue For
            For Each item In group
                ' Every member except this one is listed, so in a group of three each finding
                ' names two files.
                Dim others = group.Where(Function(other) other IsNot item).Select(Function(other) other.Result.Snapshot.FileName)
                check.Findings.Add(NewFinding(item.Result.Snapshot, DossierIntegrityFindingKind.DuplicateContent, DossierIntegrityFindingSeverity.Warning,
                                              "The same content is also stored as: " & String.Join(", ", others) & "."))
            Next
        Next
    End Sub

    Private Shared Function ContentHash(item As DossierIntegrityFileResult) As String
        ' Actual hashes win whenever they were read, even if stored ones exist; the prefix keeps
        ' SHA-256 and MD5 keys from grouping together. The actual SHA-256 is not lowercased, and
        ' the case-insensitive grouping makes that irrelevant.
        If item.ActualHashes IsNot Nothing Then Return "sha256:" & item.ActualHashes.Sha256
        Dim stored = item.Snapshot.StoredHashes
        If stored.Sha256 <> String.Empty Then Return "sha256:" & stored.Sha256.ToLowerInvariant()
        If stored.Md5 <> String.Empty Then Return "md5:" & stored.Md5.ToLowerInvariant()
        Return String.Empty
    End Function

    ''' <summary>
    ''' Sequences with protect type 4 were rejected by the regulator; files they brought in do not
    ''' count as duplicates or replacements.
    ''' </summary>
    Private Shared Function LoadRejectedSequences(connection As SQLiteConnection) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Without a Sequences table no sequence counts as rejected.
        If Not DossierSequenceAnnotationStore.TableExists(connection, "Sequences") Then Return result
        For Each row As DataRow In Query(connection, "SELECT SequenceNx FROM Sequences WHERE SequenceProtectTypeNx=4;").Rows
            Dim sequenceId = Text(row, "SequenceNx")
            If sequenceId <> String.Empty Then result.Add(sequenceId)
        Next
        Return result
    End Function

    Private Shared Function LoadReplacementTargets(connection As SQLiteConnection) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If Not DossierSequenceAnnotationStore.TableExists(connection, "DossierFileOperations") Then Return result
        ' Cancelled replacements are ignored; if a node has several active replace rows, the last
        ' one read sets its target.
        For Each row As DataRow In Query(connection, "SELECT NodeId, TargetNodeId FROM DossierFileOperations WHERE OperationType='replace' AND CancelledAt IS NULL;").Rows
            Dim nodeId = Text(row, "NodeId")
            If nodeId <> String.Empty Then result(nodeId) = Text(row, "TargetNodeId")
        Next
        Return result
    End Function

    Private Shared Function Query(connection As SQLiteConnection, sql As String) As DataTable
        Dim table As New DataTable()
        ' The adapter loads the whole result set into memory at once.
        Using adapter As New SQLiteDataAdapter(sql, connection)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>
    ''' A missing column or NULL reads as "". Other values are converted invariantly and trimmed.
    ''' </summary>
    Private Shared Function Text(row As DataRow, columnName As String) As String
        If Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then Return String.Empty
        Return Convert.ToString(row(columnName), CultureInfo.InvariantCulture).Trim()
    End Function

    Private Shared Function NewFinding(snapshot As DossierIntegrityFileSnapshot, kind As DossierIntegrityFindingKind, severity As DossierIntegrityFindingSeverity, details As String) As DossierIntegrityFinding
        ' A Nothing snapshot gives empty strings, as used for project-level findings.
        Return New DossierIntegrityFinding With {
            .NodeId = If(snapshot?.NodeId, String.Empty),
            .FileName = If(snapshot?.FileName, String.Empty),
            .DossierPath = If(snapshot?.DossierPath, String.Empty),
            .PhysicalPath = If(snapshot?.PhysicalPath, String.Empty),
            .Kind = kind,
            .Severity = severity,
            .Details = details
        }
    End Function

    Private Shared Function Complete(result As ProjectValidationResult, check As DossierIntegrityCheckResult, databaseValid As Boolean, hashesChecked As Boolean) As ProjectValidationResult
        check.CompletedAt = Date.UtcNow
        result.DatabaseValid = databaseValid
        result.FileHashesChecked = hashesChecked
        ' Counts are taken from the check result as it computes them, not recounted here.
        result.CheckedFileCount = check.CheckedFileCount
        result.VerifiedFileCount = check.VerifiedFileCount
        result.ErrorCount = check.ErrorCount
        result.WarningCount = check.WarningCount
        result.InformationCount = check.InformationCount
        result.Findings = check.Findings.Select(Function(finding) New ProjectValidationFindingInfo With {
            .NodeId = finding.NodeId,
            .FileName = finding.FileName,
            .DossierPath = finding.DossierPath,
            .PhysicalPath = finding.PhysicalPath,
            .Kind = ToToken(finding.Kind.ToString()),
            .Severity = ToToken(finding.Severity.ToString()),
            .Details = finding.Details,
            .ExpectedValue = finding.ExpectedValue,
            .ActualValue = finding.ActualValue
        }).ToList()
        ' Warnings and information findings do not affect Valid; a structurally invalid project or
        ' a database file that failed verification gives False through databaseValid.
        result.Valid = databaseValid AndAlso check.ErrorCount = 0
        result.Success = True
        result.CompletedAtUtc = check.CompletedAt
        Return result
    End Function

    ''' <summary>
    ''' HashMismatch becomes "hash-mismatch", Error becomes "error".
    ''' </summary>
    Private Shared Function ToToken(name As String) As String
        ' The look-behind skips the first letter and every later capital gets its own hyphen, so
        ' consecutive capitals become separate single letters.
        Return Regex.Replace(name, "(?<!^)([A-Z])", "-$1").ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Valid, DatabaseValid, the counts and CompletedAtUtc are not set here, so they keep whatever
    ''' the result already held.
    ''' </summary>
    Private Shared Function Fail(result As ProjectValidationResult, code As String, message As String, Optional details As String = Nothing) As ProjectValidationResult
        result.Success = False
        result.ErrorInfo = ProjectStatusService.CreateError(code, message, details)
        Return result
    End Function
End Class
End Namespace
