' Checks that a native eCTD project folder, its SQLite project database, its JSON import manifest
' and the stored source files on disk all agree, and reports each problem as an error finding
' instead of throwing. Verify runs a fixed pipeline: folder and marker checks, a read-only
' database read, resolution of the stored source folder, manifest loading, a file-system scan, a
' file-by-file comparison against the manifest, a comparison of the manifest with the
' EctdSourceFiles rows, and a check of working documents. One VerificationState passes through
' every helper and collects findings, counters and the reparse points already reported. Steps
' whose output later steps need end the run early when they fail; other checks record findings and
' go on. Cancellation is polled through the operation context, and OperationCanceledException is
' rethrown rather than recorded.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json

Namespace Ectd

    ''' <summary>
    ''' Verifies the physical and database consistency of a native eCTD project.
    ''' </summary>
    Public NotInheritable Class EctdProjectIntegrityService
        ''' <summary>
        ''' Shared serializer settings for the import manifest: property names match regardless of
        ''' case, and nesting deeper than 64 levels makes deserialization fail, which ReadManifest
        ''' records as an invalid manifest.
        ''' </summary>
        Private Shared ReadOnly ManifestJsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True,
            .MaxDepth = 64
        }

        ''' <summary>
        ''' The private constructor and the all-Shared members mean the class is never instantiated;
        ''' callers use Verify directly.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Verifies the project folder, project database, import manifest, stored source files, and persisted metadata.
        ''' </summary>
        Public Shared Function Verify(projectFolder As String,
                                      Optional options As EctdProjectIntegrityOptions = Nothing,
                                      Optional operationContext As DossierOperationContext = Nothing) As EctdProjectIntegrityResult
            ' Throws ArgumentException for a blank folder; this is the only input problem raised
            ' as an exception rather than returned as a finding.
            Dim normalizedProjectFolder = NormalizeProjectFolder(projectFolder)
            ' Missing options fall back to defaults, so VerifySha256 takes whatever default
            ' EctdProjectIntegrityOptions gives it.
            options = If(options, New EctdProjectIntegrityOptions())
            operationContext = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdIntegrityVerification, Nothing))
            ' The state records whether hashing was requested, so the result shows how deep the
            ' verification went even if it stops early.
            Dim state = New VerificationState(normalizedProjectFolder, options.VerifySha256)

            operationContext.ThrowIfCancellationRequested()
            ' Progress reports before the scan carry zero counts; only the scan, per-file and
            ' completion reports carry real counts.
            operationContext.Report("ectd-integrity.prepare", 0L, 0L, "")
            ' A missing folder returns at once with this single finding, because every later check
            ' reads paths below it.
            If Not Directory.Exists(normalizedProjectFolder) Then
                state.AddError("PROJECT_NOT_FOUND", "The project folder was not found.")
                Return state.ToResult()
            End If

            ' A project root that is itself a reparse point, or whose attributes cannot be read,
            ' ends the run; the finding is reported with an empty relative path.
            If CheckReparsePoint(normalizedProjectFolder, state, String.Empty) Then
                Return Complete(state, operationContext)
            End If

            ' The marker file's result is not used: a missing marker is recorded, but verification
            ' goes on because nothing below depends on it.
            VerifyRequiredFile(Path.Combine(normalizedProjectFolder, "DossierStart.arsdc"), "PROJECT_MARKER_MISSING", state)
            Dim databasePath = Path.Combine(normalizedProjectFolder, "PRSYS", "ProjectDB.db")
            ' Without the database there is no import identifier or stored source path, so the run
            ' must stop here.
            If Not VerifyRequiredFile(databasePath, "PROJECT_DATABASE_MISSING", state) Then
                Return Complete(state, operationContext)
            End If

            ' Checks the project root, PRSYS and ProjectDB.db in turn, so a linked intermediate
            ' folder is caught as well as a linked file.
            If PathChainHasReparsePoint(normalizedProjectFolder, databasePath, state) Then
                Return Complete(state, operationContext)
            End If

            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("ectd-integrity.read-database", 0L, 0L, "")
            Dim databaseRead = ReadDatabase(databasePath, state)
            ' Nothing means the database could not be read at all; a missing Application means the
            ' table or its Id=1 row was absent. In both cases the import identity is unknown and
            ' no later step can run.
            If databaseRead Is Nothing OrElse databaseRead.Application Is Nothing Then
                Return Complete(state, operationContext)
            End If

            ' Copied into the state before validation, so the result carries these values even
            ' when the checks below fail.
            state.ImportId = databaseRead.Application.ImportId
            state.SourceStoredRelativePath = databaseRead.Application.SourceStoredRelativePath
            ' The identifier must be 32 hex digits with no hyphens or braces (Guid format "N"); a
            ' hyphenated GUID fails here.
            If Not IsValidImportId(state.ImportId) Then
                state.AddError("IMPORT_ID_INVALID", "The eCTD import identifier is missing or is not a 32-character GUID.")
                Return Complete(state, operationContext)
            End If

            ' Resolved against the project folder; rooted, blank or escaping values become
            ' String.Empty with a finding already added.
            Dim storedSourcePath = ResolveSafePath(normalizedProjectFolder, databaseRead.Application.SourceStoredRelativePath, "STORED_SOURCE_PATH_INVALID", state)
            If storedSourcePath = String.Empty Then
                Return Complete(state, operationContext)
            End If

            Dim sourcesFolder = Path.Combine(normalizedProjectFolder, "ECTD", "SOURCES")
            ' Strict containment rejects the SOURCES folder itself: "ECTD/SOURCES" fails, while
            ' "ECTD/SOURCES/abc/root" passes.
            If Not IsStrictPathInside(sourcesFolder, storedSourcePath) Then
                state.AddError("STORED_SOURCE_PATH_INVALID", "The stored source path must be below the project's ECTD/SOURCES folder.", databaseRead.Application.SourceStoredRelativePath)
                Return Complete(state, operationContext)
            End If

            If Not Directory.Exists(storedSourcePath) Then
                state.AddError("STORED_SOURCE_MISSING", "The stored eCTD source folder was not found.", databaseRead.Application.SourceStoredRelativePath)
                Return Complete(state, operationContext)
            End If

            ' Checks every segment from the project root down to the stored source folder, so a
            ' linked folder anywhere on the way ends the run.
            If PathChainHasReparsePoint(normalizedProjectFolder, storedSourcePath, state) Then
                Return Complete(state, operationContext)
            End If

            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("ectd-integrity.read-manifest", 0L, 0L, "")
            ' The manifest is named after the parent folder of the stored source. For example,
            ' storedSourcePath ...\ECTD\SOURCES\abc\root gives the parent "abc" and the manifest
            ' ...\ECTD\MANIFESTS\abc.json.
            Dim manifestPath = Path.Combine(normalizedProjectFolder, "ECTD", "MANIFESTS", Path.GetFileName(Path.GetDirectoryName(storedSourcePath)) & ".json")
            ' The chain is checked only when the file exists, because a missing file would fail
            ' attribute reading; ReadManifest reports the missing manifest instead.
            If File.Exists(manifestPath) AndAlso PathChainHasReparsePoint(normalizedProjectFolder, manifestPath, state) Then
                Return Complete(state, operationContext)
            End If

            Dim manifest = ReadManifest(manifestPath, state)
            If manifest Is Nothing Then
                Return Complete(state, operationContext)
            End If

            ' Identity mismatches are recorded but do not stop the run, so file-level differences
            ' are still reported alongside them.
            VerifyManifestIdentity(manifest, databaseRead, state)
            Dim manifestFiles = BuildManifestFileMap(manifest, storedSourcePath, state)
            ' The expected count is the number of manifest entries that survived path validation
            ' and de-duplication, not the raw length of the manifest's file list.
            state.ExpectedFileCount = manifestFiles.Count

            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("ectd-integrity.scan-source", 0L, manifestFiles.Count, "")
            ' The scan is independent of the manifest: it lists what is really on disk, so
            ' CompareActualFiles can report both missing and unexpected files.
            Dim actualFiles = EnumerateStoredFiles(storedSourcePath, state, operationContext)
            state.ActualFileCount = actualFiles.Count

            ' Counts as verified only the manifest files that pass every check; VerifiedFileCount
            ' and VerifiedTotalBytes are filled here.
            CompareActualFiles(manifestFiles, actualFiles, options.VerifySha256, state, operationContext)

            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("ectd-integrity.compare-database", 0L, 0L, "")
            ' Cross-checks the manifest against the EctdSourceFiles rows and the application's
            ' stored totals; the disk is not read again.
            CompareDatabaseFiles(manifestFiles, databaseRead, storedSourcePath, state)

            Try
                ' Working documents are checked last. An InvalidDataException or SQLiteException
                ' while reading the project ends this phase with one finding; any other exception
                ' type propagates out of Verify.
                Dim projectSnapshot = EctdProjectStore.ReadProject(normalizedProjectFolder)
                ' Leaves with a blank workspace path are skipped, and leaves that share a
                ' workspace path (compared without case) are checked once, using the first leaf of
                ' each group.
                For Each leaf In projectSnapshot.Leaves.
                        Where(Function(item) Not String.IsNullOrWhiteSpace(item.WorkspaceRelativePath)).
                        GroupBy(Function(item) item.WorkspaceRelativePath, StringComparer.OrdinalIgnoreCase).
                        Select(Function(group) group.First())

                    operationContext.ThrowIfCancellationRequested()
                    ' Per-leaf failures are caught here so one bad document does not hide the
                    ' others; only IOException and UnauthorizedAccessException are recorded this
                    ' way.
                    Try
                        Dim sourceFile As EctdSourceFileManifestEntry = Nothing
                        ' The manifest is keyed by the leaf's DocumentRelativePath, not its
                        ' WorkspaceRelativePath, which is used only for grouping and for the
                        ' finding's path.
                        If Not manifestFiles.TryGetValue(leaf.DocumentRelativePath, sourceFile) Then
                            ' Throwing an IOException here sends a document with no manifest entry
                            ' through the same catch and finding code as a failed file check.
                            Throw New IOException("The working document has no source receipt.")
                        End If

                        ' The working copy is checked against the manifest's recorded hash and
                        ' length, with hashing applied according to the same VerifySha256 option.
                        EctdWorkspaceStorage.VerifyFile(EctdWorkspaceStorage.ResolveImportedDocument(projectSnapshot, leaf),
                                                        sourceFile.Sha256,
                                                        sourceFile.Length,
                                                        options.VerifySha256)
                    Catch ex As IOException
                        state.AddError("WORKSPACE_DOCUMENT_INVALID", ex.Message, leaf.WorkspaceRelativePath)
                    Catch ex As UnauthorizedAccessException
                        state.AddError("WORKSPACE_DOCUMENT_INVALID", ex.Message, leaf.WorkspaceRelativePath)
                    End Try
                Next
            Catch ex As InvalidDataException
                ' One finding for the whole phase: leaves not yet checked when reading failed are
                ' not reported individually.
                state.AddError("WORKSPACE_DOCUMENTS_UNREADABLE", ex.Message)
            Catch ex As SQLiteException
                state.AddError("WORKSPACE_DOCUMENTS_UNREADABLE", ex.Message)
            End Try

            Return Complete(state, operationContext)
        End Function

        Private Shared Function NormalizeProjectFolder(projectFolder As String) As String
            If String.IsNullOrWhiteSpace(projectFolder) Then
                Throw New ArgumentException("Project folder is required.", NameOf(projectFolder))
            End If

            ' Trims the input, makes it absolute and drops a trailing separator, so " C:\Proj\ "
            ' becomes "C:\Proj". Later relative-path computations and findings depend on this
            ' single form.
            Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(projectFolder.Trim()))
        End Function

        ''' <summary>
        ''' The shared exit path for every step after the folder check: it polls cancellation, then
        ''' reports final progress as verified files out of expected files.
        ''' </summary>
        Private Shared Function Complete(state As VerificationState, operationContext As DossierOperationContext) As EctdProjectIntegrityResult
            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("ectd-integrity.complete", state.VerifiedFileCount, state.ExpectedFileCount, "")
            Return state.ToResult()
        End Function

        ''' <summary>
        ''' Returns True only when the file exists and is not a reparse point, and records a finding
        ''' in every other case. Callers decide whether a False result stops the run.
        ''' </summary>
        Private Shared Function VerifyRequiredFile(pathValue As String, missingCode As String, state As VerificationState) As Boolean
            ' Computed first so the finding for a missing file still carries a project-relative
            ' path such as "PRSYS/ProjectDB.db".
            Dim relativePath = ToProjectRelativePath(state.ProjectFolder, pathValue)
            If Not File.Exists(pathValue) Then
                state.AddError(missingCode, "A required native eCTD project file was not found.", relativePath)
                Return False
            End If

            If CheckReparsePoint(pathValue, state, relativePath) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns the metadata, application row and source-file rows read over one read-only
        ''' connection. Missing tables or rows are recorded as findings and reading goes on. Any
        ''' exception discards the partial result as Nothing, while findings already added stay in
        ''' the state.
        ''' </summary>
        Private Shared Function ReadDatabase(databasePath As String, state As VerificationState) As DatabaseReadResult
            Try
                Dim result = New DatabaseReadResult()
                ' A data source that starts with a backslash gets one more backslash in front, so
                ' \\host\share\... is passed as \\\host\share\...; the added keys open SQLite
                ' version 3 read-only, so verification cannot change the database.
                Dim connectionString = (New SQLiteConnectionStringBuilder With {.DataSource = If(databasePath.StartsWith("\"), "\", "") & databasePath}).ToString() & ";Version=3;Read Only=True;"
                Using connection = New SQLiteConnection(connectionString)
                    connection.Open()

                    ' Receives the parsed GUID only to validate the metadata; the parsed value
                    ' itself is not used afterwards.
                    Dim metadataId As Guid
                    If Not TableExists(connection, "ProjectMetadata") Then
                        state.AddError("PROJECT_METADATA_MISSING", "Project metadata was not found in the database.")
                    Else
                        ' Read only when the table exists, so a missing table gives a finding
                        ' instead of a query failure.
                        result.Metadata = ProjectMetadataStore.Read(connection, Nothing)
                        If result.Metadata Is Nothing Then
                            state.AddError("PROJECT_METADATA_MISSING", "Project metadata was not found in the database.")
                        Else
                            If Not ProjectRegulatoryProfile.IsEctd(result.Metadata.DossierStandard) Then
                                state.AddError("DOSSIER_STANDARD_NOT_ECTD", "The project metadata does not identify a native eCTD project.")
                            End If
                            ' The metadata GUID is accepted in any format Guid.TryParse
                            ' understands, unlike the import identifier, which must use the "N"
                            ' format.
                            If Not Guid.TryParse(result.Metadata.ProjectGuid, metadataId) Then
                                state.AddError("PROJECT_GUID_INVALID", "The project metadata contains no valid project GUID.")
                            End If
                        End If
                    End If

                    Dim requiredTables = New String() {
                        "EctdApplications",
                        "EctdSequences",
                        "EctdLeaves",
                        "EctdLifecycleLinks",
                        "EctdValidationFindings",
                        "EctdSourceFiles"
                    }
                    ' Each missing table gets its own finding, and reading continues so every
                    ' absent table is listed in one run.
                    For Each tableName In requiredTables
                        If Not TableExists(connection, tableName) Then
                            state.AddError("ECTD_TABLE_MISSING", "A canonical native eCTD table is missing: " & tableName & ".")
                        End If
                    Next

                    If TableExists(connection, "EctdSequences") Then
                        Using commandSequence = New SQLiteCommand("SELECT COUNT(*) FROM EctdSequences;", connection)
                            ' An empty sequence table is allowed only for an application row Id=1
                            ' marked as the 'Empty' layout with zero files, zero bytes and no
                            ' leaves; the inner COUNT is then exactly 1. This query also reads
                            ' EctdApplications and EctdLeaves, so if either table is absent it
                            ' fails and the catch below records the database as unreadable.
                            If Convert.ToInt32(commandSequence.ExecuteScalar(), CultureInfo.InvariantCulture) = 0 Then
                                Using commandEmpty = New SQLiteCommand("SELECT COUNT(*) FROM EctdApplications WHERE Id=1 AND SourceLayout='Empty' AND SourceFileCount=0 AND SourceTotalBytes=0 AND NOT EXISTS(SELECT 1 FROM EctdLeaves);", connection)
                                    If Convert.ToInt32(commandEmpty.ExecuteScalar(), CultureInfo.InvariantCulture) <> 1 Then
                                        state.AddError("ECTD_SEQUENCE_MISSING", "The native eCTD project contains no sequences.")
                                    End If
                                End Using
                            End If
                        End Using
                    End If

                    If TableExists(connection, "EctdApplications") Then
                        ' Each of these reads runs only when its table exists; otherwise
                        ' Application stays Nothing and SourceFiles stays the empty default list.
                        result.Application = ReadApplication(connection, state)
                    End If
                    If TableExists(connection, "EctdSourceFiles") Then
                        result.SourceFiles = ReadDatabaseSourceFiles(connection, state)
                    End If
                End Using
                Return result
            Catch ex As Exception
                state.AddError("PROJECT_DATABASE_UNREADABLE", "The native eCTD project database could not be read: " & ex.Message, "PRSYS\ProjectDB.db")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads the single application row with Id=1. When no row exists it returns Nothing and
        ''' records a finding. NULL text columns become empty strings through Convert.ToString,
        ''' while NULL numeric columns make Convert throw, which ReadDatabase records as an
        ''' unreadable database.
        ''' </summary>
        Private Shared Function ReadApplication(connection As SQLiteConnection, state As VerificationState) As ApplicationRecord
            Using command = New SQLiteCommand("SELECT ImportId, SourceStoredRelativePath, SourceFileCount, SourceTotalBytes FROM EctdApplications WHERE Id=1;", connection)
                Using reader = command.ExecuteReader()
                    If Not reader.Read() Then
                        state.AddError("ECTD_APPLICATION_MISSING", "The native eCTD application record is missing.")
                        Return Nothing
                    End If

                    Return New ApplicationRecord With {
                        .ImportId = Convert.ToString(reader("ImportId"), CultureInfo.InvariantCulture),
                        .SourceStoredRelativePath = Convert.ToString(reader("SourceStoredRelativePath"), CultureInfo.InvariantCulture),
                        .SourceFileCount = Convert.ToInt32(reader("SourceFileCount"), CultureInfo.InvariantCulture),
                        .SourceTotalBytes = Convert.ToInt64(reader("SourceTotalBytes"), CultureInfo.InvariantCulture)
                    }
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Loads every EctdSourceFiles row, for all import identifiers. Filtering by the current
        ''' import, path validation and duplicate detection happen later in CompareDatabaseFiles.
        ''' </summary>
        Private Shared Function ReadDatabaseSourceFiles(connection As SQLiteConnection, state As VerificationState) As List(Of DatabaseSourceFileRecord)
            Dim result = New List(Of DatabaseSourceFileRecord)()
            ' The ORDER BY gives a stable row order, so duplicate detection keeps the same first
            ' row and findings come out in the same order on each run.
            Using command = New SQLiteCommand("SELECT ImportId, RelativePath, Length, LastWriteTimeUtc, Sha256 FROM EctdSourceFiles ORDER BY ImportId, RelativePath;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(New DatabaseSourceFileRecord With {
                            .ImportId = Convert.ToString(reader("ImportId"), CultureInfo.InvariantCulture),
                            .RelativePath = Convert.ToString(reader("RelativePath"), CultureInfo.InvariantCulture),
                            .Length = Convert.ToInt64(reader("Length"), CultureInfo.InvariantCulture),
                            .LastWriteTimeUtcText = Convert.ToString(reader("LastWriteTimeUtc"), CultureInfo.InvariantCulture),
                            .Sha256 = Convert.ToString(reader("Sha256"), CultureInfo.InvariantCulture)
                        })
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Queries sqlite_master with a bound parameter; only objects of type 'table' count, so a
        ''' view with the same name does not satisfy the check.
        ''' </summary>
        Private Shared Function TableExists(connection As SQLiteConnection, tableName As String) As Boolean
            Using command = New SQLiteCommand("SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name=@name);", connection)
                command.Parameters.AddWithValue("@name", tableName)
                Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
            End Using
        End Function

        ''' <summary>
        ''' Returns the deserialized manifest or Nothing. A missing file, a reparse point,
        ''' unreadable attributes, invalid JSON, excessive depth and a literal JSON null each add
        ''' one finding and give Nothing.
        ''' </summary>
        Private Shared Function ReadManifest(manifestPath As String, state As VerificationState) As EctdImportManifestDocument
            Dim relativePath = ToProjectRelativePath(state.ProjectFolder, manifestPath)
            If Not File.Exists(manifestPath) Then
                state.AddError("IMPORT_MANIFEST_MISSING", "The import manifest was not found.", relativePath)
                Return Nothing
            End If

            If CheckReparsePoint(manifestPath, state, relativePath) Then
                Return Nothing
            End If

            Try
                Using stream = New FileStream(manifestPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' The stream is opened with FileShare.Read, so other readers are allowed
                    ' during deserialization but writers are not.
                    Dim manifest = JsonSerializer.Deserialize(Of EctdImportManifestDocument)(stream, ManifestJsonOptions)
                    If manifest Is Nothing Then
                        state.AddError("IMPORT_MANIFEST_INVALID", "The import manifest contains no JSON document.", relativePath)
                    End If
                    Return manifest
                End Using
            Catch ex As Exception
                state.AddError("IMPORT_MANIFEST_INVALID", "The import manifest could not be read: " & ex.Message, relativePath)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Compares the manifest's identity fields with the database and records each difference
        ''' separately. The import identifier is compared with case sensitivity and the project GUID
        ''' without. The GUID check is skipped when metadata could not be read, because ReadDatabase
        ''' has already reported that.
        ''' </summary>
        Private Shared Sub VerifyManifestIdentity(manifest As EctdImportManifestDocument, databaseRead As DatabaseReadResult, state As VerificationState)
            ' Only schema version 1 is accepted; other versions are reported, but the comparisons
            ' below still run against the same fields.
            If manifest.SchemaVersion <> 1 Then
                state.AddError("IMPORT_MANIFEST_SCHEMA_UNSUPPORTED", "The import manifest schema version is not supported.")
            End If
            If Not String.Equals(manifest.ImportId, state.ImportId, StringComparison.Ordinal) Then
                state.AddError("IMPORT_ID_MISMATCH", "The import identifier differs between the database and manifest.")
            End If
            If databaseRead.Metadata IsNot Nothing AndAlso
               Not String.Equals(manifest.ProjectGuid, databaseRead.Metadata.ProjectGuid, StringComparison.OrdinalIgnoreCase) Then
                state.AddError("PROJECT_GUID_MISMATCH", "The project GUID differs between the database and manifest.")
            End If
            ' The paths are compared after slash normalization and without case, so
            ' "ECTD\SOURCES\abc" equals "/ectd/sources/abc".
            If Not RelativePathsEqual(manifest.SourceStoredRelativePath, databaseRead.Application.SourceStoredRelativePath) Then
                state.AddError("STORED_SOURCE_PATH_MISMATCH", "The stored source path differs between the database and manifest.")
            End If
        End Sub

        ''' <summary>
        ''' Builds a map from normalized paths below the stored source folder to manifest entries.
        ''' Keys use forward slashes and ignore case. Null entries, unsafe paths and duplicates are
        ''' skipped with findings, and the first occurrence of a path wins.
        ''' </summary>
        Private Shared Function BuildManifestFileMap(manifest As EctdImportManifestDocument,
                                                     storedSourcePath As String,
                                                     state As VerificationState) As Dictionary(Of String, EctdSourceFileManifestEntry)
            Dim result = New Dictionary(Of String, EctdSourceFileManifestEntry)(StringComparer.OrdinalIgnoreCase)
            ' A missing file list yields an empty map, so later steps report every disk file and
            ' database row as unexpected.
            If manifest.Files Is Nothing Then
                state.AddError("IMPORT_MANIFEST_FILES_MISSING", "The import manifest contains no file collection.")
                Return result
            End If

            For Each entry In manifest.Files
                If entry Is Nothing Then
                    state.AddError("IMPORT_MANIFEST_FILE_INVALID", "The import manifest contains an empty file record.")
                    Continue For
                End If

                ' Normalizes to a path relative to the stored source folder, so "m1\a.pdf" and
                ' "./m1/a.pdf" both become "m1/a.pdf".
                Dim relativePath = NormalizeSafeRelativeFilePath(storedSourcePath, entry.RelativePath, "IMPORT_MANIFEST_FILE_PATH_INVALID", state)
                If relativePath = String.Empty Then
                    Continue For
                End If

                ' Because the map ignores case, "m1/A.pdf" and "M1/a.PDF" count as the same path,
                ' and the second is reported as a duplicate.
                If result.ContainsKey(relativePath) Then
                    state.AddError("IMPORT_MANIFEST_FILE_DUPLICATE", "The import manifest contains a duplicate file path.", relativePath)
                Else
                    result.Add(relativePath, entry)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Walks the stored source tree depth-first with an explicit stack, not recursion, and maps
        ''' each regular file's normalized relative path to its full path and length. Reparse points
        ''' are reported and neither entered nor listed. An enumeration failure in one folder is
        ''' recorded and the walk goes on with the remaining folders.
        ''' </summary>
        Private Shared Function EnumerateStoredFiles(storedSourcePath As String,
                                                     state As VerificationState,
                                                     operationContext As DossierOperationContext) As Dictionary(Of String, ActualFileRecord)
            Dim result = New Dictionary(Of String, ActualFileRecord)(StringComparer.OrdinalIgnoreCase)
            Dim pending = New Stack(Of String)()
            pending.Push(storedSourcePath)

            While pending.Count > 0
                operationContext.ThrowIfCancellationRequested()
                Dim current = pending.Pop()
                ' For the root itself this is ".", which becomes the path of any finding raised
                ' for the root.
                Dim currentRelativePath = Path.GetRelativePath(storedSourcePath, current)
                ' Checked again when popped, so the root is covered as well; a folder already
                ' reported when it was discovered is not pushed at all.
                If CheckReparsePoint(current, state, NormalizeRelativePath(currentRelativePath)) Then
                    Continue While
                End If

                Try
                    For Each directoryPath In Directory.EnumerateDirectories(current, "*", SearchOption.TopDirectoryOnly)
                        operationContext.ThrowIfCancellationRequested()
                        Dim relativePath = NormalizeRelativePath(Path.GetRelativePath(storedSourcePath, directoryPath))
                        ' Only ordinary folders are pushed. A folder that is a reparse point, or
                        ' whose attributes cannot be read, is left out together with its whole
                        ' subtree.
                        If Not CheckReparsePoint(directoryPath, state, relativePath) Then
                            pending.Push(directoryPath)
                        End If
                    Next

                    For Each filePath In Directory.EnumerateFiles(current, "*", SearchOption.TopDirectoryOnly)
                        operationContext.ThrowIfCancellationRequested()
                        Dim relativePath = NormalizeRelativePath(Path.GetRelativePath(storedSourcePath, filePath))
                        If CheckReparsePoint(filePath, state, relativePath) Then
                            Continue For
                        End If

                        Dim fileInfo = New FileInfo(filePath)
                        ' Keys ignore case, so two on-disk names that differ only in case keep
                        ' just the last one seen.
                        result(relativePath) = New ActualFileRecord With {
                            .FullPath = filePath,
                            .Length = fileInfo.Length
                        }
                    Next
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    ' Files already added from this folder before the failure stay in the result.
                    state.AddError("STORED_SOURCE_ENUMERATION_FAILED", "The stored source folder could not be enumerated: " & ex.Message, NormalizeRelativePath(currentRelativePath))
                End Try
            End While

            Return result
        End Function

        ''' <summary>
        ''' Checks each manifest entry against disk in sorted order: present, same length, then,
        ''' when hashing, a well-formed expected hash and a matching computed hash. The first
        ''' failing check adds a finding and skips the rest for that file. Only files passing every
        ''' check raise VerifiedFileCount and VerifiedTotalBytes. A second pass reports disk files
        ''' the manifest does not list.
        ''' </summary>
        Private Shared Sub CompareActualFiles(manifestFiles As Dictionary(Of String, EctdSourceFileManifestEntry),
                                              actualFiles As Dictionary(Of String, ActualFileRecord),
                                              verifySha256 As Boolean,
                                              state As VerificationState,
                                              operationContext As DossierOperationContext)
            For Each filePath In manifestFiles.Keys.OrderBy(Function(value) value)
                operationContext.ThrowIfCancellationRequested()
                Dim expected = manifestFiles(filePath)
                Dim actual As ActualFileRecord = Nothing
                If Not actualFiles.TryGetValue(filePath, actual) Then
                    state.AddError("SOURCE_FILE_MISSING", "A file recorded by the import manifest is missing.", filePath)
                    Continue For
                End If

                ' Length is compared before hashing, so a size difference never costs a full read
                ' of the file.
                If expected.Length <> actual.Length Then
                    state.AddError("SOURCE_FILE_LENGTH_MISMATCH", "The stored source file length differs from the import manifest.", filePath)
                    Continue For
                End If

                ' Without hashing, a present file of the right length counts as verified.
                If verifySha256 Then
                    ' The expected hash is validated before reading the file, so a malformed
                    ' manifest value is reported as such, not as a hash mismatch.
                    If Not IsSha256(expected.Sha256) Then
                        state.AddError("IMPORT_MANIFEST_SHA256_INVALID", "The import manifest contains an invalid SHA-256 value.", filePath)
                        Continue For
                    End If

                    Dim actualSha256 As String
                    Try
                        actualSha256 = ComputeSha256(actual.FullPath, operationContext)
                    Catch ex As OperationCanceledException
                        ' Rethrown so cancellation during a long hash ends the run instead of
                        ' being recorded as an unreadable file.
                        Throw
                    Catch ex As Exception
                        state.AddError("SOURCE_FILE_UNREADABLE", "The stored source file could not be hashed: " & ex.Message, filePath)
                        Continue For
                    End Try

                    ' Comparison ignores case, so upper- and lower-case hex digests of the same
                    ' bytes match.
                    If Not String.Equals(actualSha256, expected.Sha256, StringComparison.OrdinalIgnoreCase) Then
                        state.AddError("SOURCE_FILE_SHA256_MISMATCH", "The stored source file SHA-256 differs from the import manifest.", filePath)
                        Continue For
                    End If
                End If

                state.VerifiedFileCount += 1
                state.VerifiedTotalBytes += actual.Length
                ' Progress is reported per verified file only; the stage name shows whether hashes
                ' were computed.
                operationContext.Report(If(verifySha256, "ectd-integrity.hash-source", "ectd-integrity.verify-source"), state.VerifiedFileCount, state.ExpectedFileCount, filePath)
            Next

            ' Files that exist on disk but are absent from the manifest are reported here; reparse
            ' points skipped during the scan are not in actualFiles, so they are not reported
            ' twice.
            For Each filePath In actualFiles.Keys.OrderBy(Function(value) value)
                If Not manifestFiles.ContainsKey(filePath) Then
                    state.AddError("SOURCE_FILE_UNEXPECTED", "The stored source contains a file not recorded by the import manifest.", filePath)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds a map of the EctdSourceFiles rows for the current import and compares it with the
        ''' manifest, field by field and in both directions. It also compares the application row's
        ''' stored file count and byte total with the accepted manifest entries. Every difference is
        ''' a separate finding.
        ''' </summary>
        Private Shared Sub CompareDatabaseFiles(manifestFiles As Dictionary(Of String, EctdSourceFileManifestEntry),
                                                databaseRead As DatabaseReadResult,
                                                storedSourcePath As String,
                                                state As VerificationState)
            Dim databaseFiles = New Dictionary(Of String, DatabaseSourceFileRecord)(StringComparer.OrdinalIgnoreCase)
            For Each row In databaseRead.SourceFiles
                ' Rows for any other import identifier are reported and excluded, so they cannot
                ' match manifest paths.
                If Not String.Equals(row.ImportId, state.ImportId, StringComparison.Ordinal) Then
                    state.AddError("DATABASE_SOURCE_IMPORT_ID_MISMATCH", "EctdSourceFiles contains a row for a different import identifier.", row.RelativePath)
                    Continue For
                End If

                Dim relativePath = NormalizeSafeRelativeFilePath(storedSourcePath, row.RelativePath, "DATABASE_SOURCE_FILE_PATH_INVALID", state)
                If relativePath = String.Empty Then
                    Continue For
                End If

                If databaseFiles.ContainsKey(relativePath) Then
                    state.AddError("DATABASE_SOURCE_FILE_DUPLICATE", "EctdSourceFiles contains a duplicate file path.", relativePath)
                Else
                    databaseFiles.Add(relativePath, row)
                End If
            Next

            ' For each manifest file the length, hash and timestamp are checked independently, so
            ' one row can produce up to three findings.
            For Each filePath In manifestFiles.Keys
                Dim manifestEntry = manifestFiles(filePath)
                Dim databaseRow As DatabaseSourceFileRecord = Nothing
                If Not databaseFiles.TryGetValue(filePath, databaseRow) Then
                    state.AddError("DATABASE_SOURCE_FILE_MISSING", "A manifest file has no matching EctdSourceFiles row.", filePath)
                    Continue For
                End If

                If manifestEntry.Length <> databaseRow.Length Then
                    state.AddError("DATABASE_SOURCE_LENGTH_MISMATCH", "The file length differs between the manifest and EctdSourceFiles.", filePath)
                End If
                ' Hashes are compared as text without case; no format check is made here.
                If Not String.Equals(manifestEntry.Sha256, databaseRow.Sha256, StringComparison.OrdinalIgnoreCase) Then
                    state.AddError("DATABASE_SOURCE_SHA256_MISMATCH", "The SHA-256 differs between the manifest and EctdSourceFiles.", filePath)
                End If

                Dim parsedWriteTime As Date
                ' RoundtripKind keeps the kind the text implies: a "Z" suffix parses as UTC, and
                ' an offset such as +02:00 is converted so ToUniversalTime gives the same instant.
                ' Text with no zone designator parses as Unspecified, which ToUniversalTime treats
                ' as local time.
                If Date.TryParse(databaseRow.LastWriteTimeUtcText, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsedWriteTime) Then
                    ' Equal UTC ticks skip the finding below; unparseable text or any tick
                    ' difference falls through to it.
                    If parsedWriteTime.ToUniversalTime().Ticks = manifestEntry.LastWriteTimeUtc.ToUniversalTime().Ticks Then
                        Continue For
                    End If
                End If

                state.AddError("DATABASE_SOURCE_TIMESTAMP_MISMATCH", "The file timestamp differs between the manifest and EctdSourceFiles.", filePath)
            Next

            For Each filePath In databaseFiles.Keys
                If Not manifestFiles.ContainsKey(filePath) Then
                    state.AddError("DATABASE_SOURCE_FILE_UNEXPECTED", "EctdSourceFiles contains a row not present in the manifest.", filePath)
                End If
            Next

            ' The count compares against accepted manifest entries. For example, a manifest with
            ' four entries, one of them a duplicate, expects SourceFileCount = 3.
            If databaseRead.Application.SourceFileCount <> manifestFiles.Count Then
                state.AddError("DATABASE_SOURCE_COUNT_MISMATCH", "The application source file count differs from the manifest.")
            End If
            ' Sums the lengths of the accepted entries; for example, lengths 10, 20 and 30 must
            ' match SourceTotalBytes = 60.
            Dim totalBytes = manifestFiles.Values.Sum(Function(item) item.Length)
            If databaseRead.Application.SourceTotalBytes <> totalBytes Then
                state.AddError("DATABASE_SOURCE_TOTAL_BYTES_MISMATCH", "The application source byte count differs from the manifest.")
            End If
        End Sub

        ''' <summary>
        ''' Turns a stored relative path into a full path under rootPath, or returns String.Empty
        ''' after adding a finding. Blank and rooted values are rejected outright. GetFullPath
        ''' collapses ".." segments before the containment check, so "ECTD/../../x" resolves outside
        ''' the root and is rejected. The root itself counts as inside.
        ''' </summary>
        Private Shared Function ResolveSafePath(rootPath As String,
                                                relativePath As String,
                                                errorCode As String,
                                                state As VerificationState) As String
            If String.IsNullOrWhiteSpace(relativePath) OrElse Path.IsPathRooted(relativePath) Then
                state.AddError(errorCode, "A stored project path is not a safe relative path.", relativePath)
                Return String.Empty
            End If

            Try
                Dim fullPath = Path.GetFullPath(Path.Combine(rootPath, relativePath))
                If Not IsPathInside(rootPath, fullPath) Then
                    state.AddError(errorCode, "A stored project path escapes the project folder.", relativePath)
                    Return String.Empty
                End If
                Return fullPath
            Catch ex As Exception
                state.AddError(errorCode, "A stored project path is invalid: " & ex.Message, relativePath)
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Like ResolveSafePath, but it returns the normalized relative form with forward slashes
        ''' and rejects a path that resolves to the root itself, because a file entry must name
        ''' something below the root.
        ''' </summary>
        Private Shared Function NormalizeSafeRelativeFilePath(rootPath As String,
                                                              relativePath As String,
                                                              errorCode As String,
                                                              state As VerificationState) As String
            Dim fullPath = ResolveSafePath(rootPath, relativePath, errorCode, state)
            If fullPath = String.Empty Then
                Return String.Empty
            End If

            Dim normalized = NormalizeRelativePath(Path.GetRelativePath(rootPath, fullPath))
            ' For example, "m1/.." resolves to the root, gives ".", and is rejected.
            If normalized = String.Empty OrElse normalized = "." Then
                state.AddError(errorCode, "A file path must identify a file below its root.", relativePath)
                Return String.Empty
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' A path is inside when its relative form neither is ".." nor starts with ".." plus a
        ''' separator, and is not rooted. A different drive returns a rooted relative path and
        ''' counts as outside. A folder named "..data" still counts as inside, because a separator
        ''' must follow the "..".
        ''' </summary>
        Private Shared Function IsPathInside(rootPath As String, pathValue As String) As Boolean
            Dim relativePath = Path.GetRelativePath(rootPath, pathValue)
            Return relativePath <> ".." AndAlso
                   Not relativePath.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) AndAlso
                   Not Path.IsPathRooted(relativePath)
        End Function

        ''' <summary>
        ''' Like IsPathInside, but the root itself ("." relative to it) does not count.
        ''' </summary>
        Private Shared Function IsStrictPathInside(rootPath As String, pathValue As String) As Boolean
            Return IsPathInside(rootPath, pathValue) AndAlso
                   Path.GetRelativePath(rootPath, pathValue) <> "."
        End Function

        ''' <summary>
        ''' Walks from rootPath to pathValue one segment at a time and checks each step, so root P
        ''' and path P\ECTD\SOURCES\abc check P, P\ECTD, P\ECTD\SOURCES and P\ECTD\SOURCES\abc. It
        ''' stops at the first reparse point or unreadable entry, which has already been reported.
        ''' </summary>
        Private Shared Function PathChainHasReparsePoint(rootPath As String, pathValue As String, state As VerificationState) As Boolean
            Dim relativePath = Path.GetRelativePath(rootPath, pathValue)
            Dim currentPath = rootPath
            If CheckReparsePoint(currentPath, state, String.Empty) Then
                Return True
            End If

            For Each segment In relativePath.Split(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
                currentPath = Path.Combine(currentPath, segment)
                If CheckReparsePoint(currentPath, state, NormalizeRelativePath(Path.GetRelativePath(rootPath, currentPath))) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Returns True when the entry is a reparse point or its attributes cannot be read; callers
        ''' treat both as "do not use this path". A missing path also fails attribute reading and is
        ''' reported as unreadable.
        ''' </summary>
        Private Shared Function CheckReparsePoint(pathValue As String, state As VerificationState, relativePath As String) As Boolean
            Try
                If (File.GetAttributes(pathValue) And FileAttributes.ReparsePoint) <> 0 Then
                    Dim normalizedPath = Path.GetFullPath(pathValue)
                    ' The set keys on the full path and ignores case, so a reparse point met on
                    ' several walks is reported only once, while True is still returned each time.
                    If state.ReportedReparsePoints.Add(normalizedPath) Then
                        state.AddError("REPARSE_POINT_NOT_ALLOWED", "Reparse points are not allowed in a native eCTD integrity boundary.", relativePath)
                    End If
                    Return True
                End If
            Catch ex As Exception
                state.AddError("FILE_ATTRIBUTES_UNREADABLE", "File attributes could not be read: " & ex.Message, relativePath)
                Return True
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Hashing is delegated to the sequence package service; the result is compared without
        ''' case, so the hex case it produces does not matter.
        ''' </summary>
        Private Shared Function ComputeSha256(pathValue As String, operationContext As DossierOperationContext) As String
            Return EctdSequencePackageService.ComputeSha256(pathValue, operationContext)
        End Function

        ''' <summary>
        ''' Accepts exactly 64 hex characters in either case (32 bytes); null, blank, other lengths
        ''' or any non-hex character fail.
        ''' </summary>
        Private Shared Function IsSha256(value As String) As Boolean
            If String.IsNullOrWhiteSpace(value) OrElse value.Length <> 64 Then
                Return False
            End If

            For Each character In value
                If Not ((character >= "0"c AndAlso character <= "9"c) OrElse
                        (character >= "a"c AndAlso character <= "f"c) OrElse
                        (character >= "A"c AndAlso character <= "F"c)) Then
                    Return False
                End If
            Next
            Return True
        End Function

        Private Shared Function IsValidImportId(value As String) As Boolean
            Dim parsed As Guid
            ' Null is treated as empty, which fails parsing; only the 32-digit form without
            ' hyphens or braces passes.
            Return Guid.TryParseExact(If(value, String.Empty), "N", parsed)
        End Function

        Private Shared Function RelativePathsEqual(first As String, second As String) As Boolean
            Return String.Equals(NormalizeRelativePath(first), NormalizeRelativePath(second), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function NormalizeRelativePath(value As String) As String
            ' Backslashes become slashes and leading slashes are removed: "\m1\a.pdf" becomes
            ' "m1/a.pdf". ".." segments and trailing slashes are left as they are, and null
            ' becomes an empty string.
            Return If(value, String.Empty).Replace("\"c, "/"c).TrimStart("/"c)
        End Function

        ''' <summary>
        ''' Gives the path relative to the project folder for a finding, or the raw path when no
        ''' relative form can be computed.
        ''' </summary>
        Private Shared Function ToProjectRelativePath(projectFolder As String, pathValue As String) As String
            Try
                Return NormalizeRelativePath(Path.GetRelativePath(projectFolder, pathValue))
            Catch
                Return If(pathValue, String.Empty)
            End Try
        End Function

        ''' <summary>
        ''' Holds the application row Id=1 used for the import identity, the stored source location
        ''' and the expected totals.
        ''' </summary>
        Private NotInheritable Class ApplicationRecord
            Public Property ImportId As String = String.Empty
            Public Property SourceStoredRelativePath As String = String.Empty
            Public Property SourceFileCount As Integer
            Public Property SourceTotalBytes As Long
        End Class

        ''' <summary>
        ''' One EctdSourceFiles row; the timestamp is raw text that CompareDatabaseFiles parses when
        ''' it compares.
        ''' </summary>
        Private NotInheritable Class DatabaseSourceFileRecord
            Public Property ImportId As String = String.Empty
            Public Property RelativePath As String = String.Empty
            Public Property Length As Long
            Public Property LastWriteTimeUtcText As String = String.Empty
            Public Property Sha256 As String = String.Empty
        End Class

        ''' <summary>
        ''' A file found on disk; FullPath is kept for hashing, and the length is compared with the
        ''' manifest.
        ''' </summary>
        Private NotInheritable Class ActualFileRecord
            Public Property FullPath As String = String.Empty
            Public Property Length As Long
        End Class

        Private NotInheritable Class DatabaseReadResult
            Public Property Metadata As ProjectMetadataRecord
            Public Property Application As ApplicationRecord
            ''' <summary>
            ''' Defaults to an empty list, so CompareDatabaseFiles simply finds no rows when the
            ''' EctdSourceFiles table is absent.
            ''' </summary>
            Public Property SourceFiles As List(Of DatabaseSourceFileRecord) = New List(Of DatabaseSourceFileRecord)()
        End Class

        ''' <summary>
        ''' Mutable state shared by all steps of one Verify call: fixed inputs, counters filled as
        ''' the run goes, the findings list and the set of reparse points already reported.
        ''' </summary>
        Private NotInheritable Class VerificationState
            Private ReadOnly _findings As List(Of EctdProjectIntegrityFinding) = New List(Of EctdProjectIntegrityFinding)()
            Private ReadOnly _reportedReparsePoints As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Public Sub New(projectFolder As String, sha256Verified As Boolean)
                Me.ProjectFolder = projectFolder
                Me.Sha256Verified = sha256Verified
            End Sub

            Public ReadOnly Property ProjectFolder As String
            Public ReadOnly Property Sha256Verified As Boolean
            Public Property ImportId As String = String.Empty
            Public Property SourceStoredRelativePath As String = String.Empty
            Public Property ExpectedFileCount As Integer
            Public Property ActualFileCount As Integer
            ''' <summary>
            ''' Only CompareActualFiles raises the verified counters, one file and its length at a
            ''' time.
            ''' </summary>
            Public Property VerifiedFileCount As Integer
            Public Property VerifiedTotalBytes As Long
            Public ReadOnly Property Findings As List(Of EctdProjectIntegrityFinding)
                Get
                    Return _findings
                End Get
            End Property
            Public ReadOnly Property ReportedReparsePoints As HashSet(Of String)
                Get
                    Return _reportedReparsePoints
                End Get
            End Property

            ''' <summary>
            ''' Every finding is added with Error severity; relativePath may be Nothing for findings
            ''' that concern the project as a whole.
            ''' </summary>
            Public Sub AddError(code As String, message As String, Optional relativePath As String = Nothing)
                Findings.Add(New EctdProjectIntegrityFinding(EctdFindingSeverity.Error,
                                                             code,
                                                             message,
                                                             relativePath))
            End Sub

            ''' <summary>
            ''' Builds the result from the current counters and the findings list, so an early exit
            ''' carries whatever was gathered up to that point.
            ''' </summary>
            Public Function ToResult() As EctdProjectIntegrityResult
                Return New EctdProjectIntegrityResult(ProjectFolder,
                                                      ImportId,
                                                      Sha256Verified,
                                                      ExpectedFileCount,
                                                      ActualFileCount,
                                                      VerifiedFileCount,
                                                      VerifiedTotalBytes,
                                                      Findings,
                                                      SourceStoredRelativePath)
            End Function
        End Class

    End Class
End Namespace
