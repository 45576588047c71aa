' Reports the on-disk state of a project folder by reading it only: whether it exists, whether its
' SQLite database passes structural checks, what its metadata and sequences hold, and whether
' write or read sessions currently have it open. The path-only GetStatus does all the work. It
' normalizes the path, validates the database along either the eCTD branch or the tree-table
' branch, inspects metadata and sequences through a read-only connection, and then probes session
' lock files under TRANS to decide the open state. The other two overloads only unwrap a context,
' or add a cancellation check and progress markers around that core. Most failures are recorded in
' the returned result rather than thrown.
Imports System.Data.SQLite
Imports System.IO
Imports System.Text.Json

Namespace Automation
Public NotInheritable Class ProjectStatusService
    ''' <summary>
    ''' Joined onto the normalized project folder. The database found here decides ProjectValid and
    ''' feeds the metadata and sequence inspection.
    ''' </summary>
    Public Const ProjectDatabaseRelativePath As String = "PRSYS/ProjectDB.db"
    Public Const ProjectEntryFileName As String = "DossierStart.arsdc"
    Public Const CreationReceiptRelativePath As String = "PRSYS/automation-creation.json"
    ''' <summary>
    ''' When the database is invalid and this file exists in the project folder, the state is
    ''' reported as "creating" instead of "invalid".
    ''' </summary>
    Friend Const CreationLockFileName As String = ".selmeto-create.lock"
    Friend Const CreationStagingPrefix As String = ".selmeto-create-"

    ''' <summary>
    ''' Case-insensitive property matching for both the write-lock owner file and the read-session
    ''' owner files.
    ''' </summary>
    Private Shared ReadOnly OwnerJsonOptions As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True
    }

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetStatus(context As ProjectContext) As ProjectStatusResult
        ' A null context throws instead of being reported in the result, unlike a bad path inside
        ' it.
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        Return GetStatus(context.ProjectFolder)
    End Function

    Public Shared Function GetStatus(
        operationContext As DossierOperationContext,
        projectPath As String) As ProjectStatusResult
        If operationContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(operationContext))
        End If

        ' Cancellation is checked only once, before the scan starts. After that the scan runs to
        ' completion.
        operationContext.ThrowIfCancellationRequested()
        ' Both progress reports carry zero counts and empty text, so they act only as start and
        ' end markers around the core call.
        operationContext.Report("status.start", 0L, 0L, "")
        Dim result = GetStatus(projectPath)
        operationContext.Report("status.complete", 0L, 0L, "")
        Return result
    End Function

    Public Shared Function GetStatus(projectPath As String) As ProjectStatusResult
        ' These "unknown" defaults are what the invalid-path return keeps, because that branch
        ' sets no state of its own.
        Dim result As New ProjectStatusResult With {
            .ObservedAtUtc = DateTime.UtcNow,
            .State = "unknown",
            .OpenMode = "unknown"
        }

        Try
            ' NormalizeProjectPath throws for blank input or for paths that GetFullPath rejects.
            ' Either case becomes INVALID_PATH with Success False.
            result.ProjectPath = NormalizeProjectPath(projectPath)
        Catch ex As Exception
            result.Success = False
            result.ErrorInfo = CreateError("INVALID_PATH", "Project path is invalid.", ex.Message)
            Return result
        End Try

        ' A missing folder is a successful observation rather than an error, so Success is True
        ' with state "not-found".
        If Not Directory.Exists(result.ProjectPath) Then
            result.Success = True
            result.ProjectExists = False
            result.ProjectValid = False
            result.State = "not-found"
            result.OpenMode = "none"
            result.WriteLockHeld = False
            Return result
        End If

        result.ProjectExists = True
        ' EntryFileExists is informational only. Neither validity nor state depends on it.
        result.EntryFileExists = File.Exists(Path.Combine(result.ProjectPath, ProjectEntryFileName))

        Dim validationError As String = Nothing
        result.ProjectValid = ValidateProjectDatabase(
            Path.Combine(result.ProjectPath, ProjectDatabaseRelativePath),
            validationError)

        ' An invalid database is still a successful status read. The validation message is copied
        ' only when it is non-blank.
        If Not result.ProjectValid Then
            result.Success = True
            result.State = If(File.Exists(Path.Combine(result.ProjectPath, CreationLockFileName)), "creating", "invalid")
            result.OpenMode = "none"
            result.WriteLockHeld = False
            If Not String.IsNullOrWhiteSpace(validationError) Then
                result.ValidationMessage = validationError
            End If
            Return result
        End If

        ' Inspection runs only for valid projects. Its failures set InspectionComplete to False
        ' but never change Success or State.
        ApplyProjectInspection(result, Path.Combine(result.ProjectPath, ProjectDatabaseRelativePath))

        ' Derive lock state from the file system rather than a stale owner.json record.
        Dim sessionPaths = ProjectWriteSessionLease.GetSessionPaths(Path.Combine(result.ProjectPath, "TRANS"))
        ' Each session file is opened for reading while sharing every mode, so the open fails only
        ' when another handle holds the file exclusively. A file that vanished after listing is
        ' skipped. The first failing probe returns from the whole method, so later session paths
        ' are not examined.
        For Each sessionPath In sessionPaths
            If Not File.Exists(sessionPath) Then
                Continue For
            End If

            Try
                Using probe As New FileStream(
                    sessionPath,
                    FileMode.Open,
                    FileAccess.Read,
                    FileShare.Read Or FileShare.Write Or FileShare.Delete)
                    ' Access was successful; no lock is currently held.
                End Using
            Catch ex As Exception
                ' Contention means another process holds the lock, so the project is reported as
                ' open for write, with the owner read best-effort and readers still gathered. Any
                ' other failure leaves WriteLockHeld as Nothing with Success False, because open
                ' and closed cannot be told apart.
                Select Case ProjectWriteLockErrorPolicy.ClassifyProjectWriteLockFailure(ex)
                    Case ProjectWriteLockFailureKind.Contention
                        result.Success = True
                        result.State = "open-write"
                        result.OpenMode = "write"
                        result.WriteLockHeld = True
                        result.Owner = TryReadLockOwner(result.ProjectPath)
                        ApplyReadSessionObservation(result)
                    Case ProjectWriteLockFailureKind.AccessDenied
                        result.Success = False
                        result.State = "unknown"
                        result.OpenMode = "unknown"
                        result.WriteLockHeld = Nothing
                        result.ErrorInfo = CreateError(
                            "LOCK_ACCESS_DENIED",
                            "The project lock cannot be inspected with the current account.",
                            ex.Message)
                    Case Else
                        result.Success = False
                        result.State = "unknown"
                        result.OpenMode = "unknown"
                        result.WriteLockHeld = Nothing
                        result.ErrorInfo = CreateError(
                            "LOCK_INSPECTION_FAILED",
                            "The project lock could not be inspected.",
                            ex.Message)
                End Select
                Return result
            End Try
        Next

        ' Reached only when every existing session file opened. The state is "closed" unless read
        ' sessions upgrade it afterwards.
        result.Success = True
        result.State = "closed"
        result.OpenMode = "none"
        result.WriteLockHeld = False
        ApplyReadSessionObservation(result)
        Return result
    End Function

    ''' <summary>
    ''' Trims, resolves against the current directory, then drops a trailing separator. For example,
    ''' " C:\Projects\A\ " becomes "C:\Projects\A", so different spellings of one folder compare
    ''' equal.
    ''' </summary>
    Public Shared Function NormalizeProjectPath(projectPath As String) As String
        If String.IsNullOrWhiteSpace(projectPath) Then
            Throw New ArgumentException("Project path is required.", NameOf(projectPath))
        End If

        Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(projectPath.Trim()))
    End Function

    ''' <summary>
    ''' Returns True only if every layout check passes, and each failed check sets a readable
    ''' message. Any exception, such as an open failure or an SQL error, becomes False carrying the
    ''' exception text.
    ''' </summary>
    Private Shared Function ValidateProjectDatabase(dbPath As String, ByRef validationError As String) As Boolean
        validationError = Nothing
        If Not File.Exists(dbPath) Then
            validationError = "PRSYS\ProjectDB.db was not found."
            Return False
        End If

        Try
            ' A UNC path gets two more leading backslashes, so \\srv\p\db is passed as
            ' \\\\srv\p\db, while local paths pass unchanged. Read Only=True keeps validation from
            ' writing to the file.
            Dim connectionString =
                (New SQLiteConnectionStringBuilder With {.DataSource = If(dbPath.StartsWith("\\"), "\\", "") & dbPath}).ToString() & ";Version=3;Read Only=True;"

            Using connection As New SQLiteConnection(connectionString)
                connection.Open()

                Dim metadata As ProjectMetadataRecord = Nothing
                ' Metadata is read only when its table exists. Otherwise it stays Nothing, which
                ' routes to the tree checks below.
                If TableExistsReadOnly(connection, "ProjectMetadata") Then
                    metadata = ProjectMetadataStore.Read(connection, Nothing)
                End If

                ' An eCTD dossier standard switches to separate validation, which needs no tree
                ' table.
                If metadata IsNot Nothing AndAlso ProjectRegulatoryProfile.IsEctd(metadata.DossierStandard) Then
                    Return ValidateEctdProjectDatabase(connection, metadata, validationError)
                End If

                Dim treeTable = GetTreeTableName(connection)
                ' The tree table is checked before metadata, so a database missing both reports
                ' the tree-table message.
                If treeTable = String.Empty Then
                    validationError = "The project tree table was not found."
                    Return False
                End If

                If Not TableExistsReadOnly(connection, "ProjectMetadata") Then
                    validationError = "Project metadata was not found."
                    Return False
                End If

                Dim projectGuid As Guid
                ' The GUID only has to parse. The parsed value is not used further.
                If metadata Is Nothing OrElse Not Guid.TryParse(metadata.ProjectGuid, projectGuid) Then
                    validationError = "Project metadata contains no valid project GUID."
                    Return False
                End If

                ' Counts rows with a non-blank NodeId, then their distinct ids. For example, 5
                ' rows with 4 distinct ids fails as a duplicate. The table name is concatenated,
                ' but it can only be one of the two fixed names from GetTreeTableName.
                Using nodeCommand As New SQLiteCommand(
                    "SELECT COUNT(*), COUNT(DISTINCT [NodeId]) FROM [" & treeTable &
                    "] WHERE COALESCE(TRIM([NodeId]), '') <> '';",
                    connection)
                    Using reader = nodeCommand.ExecuteReader()
                        If Not reader.Read() Then
                            validationError = "The project tree cannot be read."
                            Return False
                        End If

                        Dim nodeCount = Convert.ToInt32(reader.GetValue(0), Globalization.CultureInfo.InvariantCulture)
                        Dim distinctCount = Convert.ToInt32(reader.GetValue(1), Globalization.CultureInfo.InvariantCulture)
                        If nodeCount = 0 OrElse nodeCount <> distinctCount Then
                            validationError = "The project tree contains no nodes or duplicate node identifiers."
                            Return False
                        End If
                    End Using
                End Using

                ' At least one row with SQL NULL MainNodeID must exist to act as a root. An empty
                ' string or a zero parent does not count.
                Using rootCommand As New SQLiteCommand(
                    "SELECT COUNT(*) FROM [" & treeTable & "] WHERE [MainNodeID] IS NULL;",
                    connection)
                    If Convert.ToInt32(rootCommand.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) = 0 Then
                        validationError = "The project tree contains no SQL NULL root nodes."
                        Return False
                    End If
                End Using
            End Using

            Return True
        Catch ex As Exception
            validationError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same GUID rule as the tree branch, and requires both the EctdSequences and
    ''' EctdLeaves tables.
    ''' </summary>
    Private Shared Function ValidateEctdProjectDatabase(
        connection As SQLiteConnection,
        metadata As ProjectMetadataRecord,
        ByRef validationError As String) As Boolean
        Dim projectGuid As Guid
        If metadata Is Nothing OrElse Not Guid.TryParse(metadata.ProjectGuid, projectGuid) Then
            validationError = "Project metadata contains no valid project GUID."
            Return False
        End If

        If Not TableExistsReadOnly(connection, "EctdSequences") Then
            validationError = "The native eCTD sequence table was not found."
            Return False
        End If

        If Not TableExistsReadOnly(connection, "EctdLeaves") Then
            validationError = "The native eCTD leaf table was not found."
            Return False
        End If

        Using command As New SQLiteCommand("SELECT COUNT(*) FROM EctdSequences;", connection)
            ' Zero sequences is accepted in only one shape: an EctdApplications row with Id 1
            ' marked Empty, with zero files and zero bytes, and no leaf rows at all.
            If Convert.ToInt32(command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) = 0 Then
                If Not TableExistsReadOnly(connection, "EctdApplications") Then
                    validationError = "The native eCTD project contains no sequences."
                    Return False
                End If

                Using legacyCommand As New SQLiteCommand(
                    "SELECT COUNT(*) FROM EctdApplications " &
                    "WHERE Id=1 AND SourceLayout='Empty' AND SourceFileCount=0 " &
                    "AND SourceTotalBytes=0 AND NOT EXISTS(SELECT 1 FROM EctdLeaves);",
                    connection)
                    ' The count must be exactly 1, so extra matching rows fail this check just as
                    ' none do.
                    If Convert.ToInt32(legacyCommand.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) <> 1 Then
                        validationError = "The native eCTD project contains no sequences."
                        Return False
                    End If
                End Using
            End If
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Prefers TreeNodeData. The second name is checked only when the first is absent, and an empty
    ''' string means neither exists.
    ''' </summary>
    Private Shared Function GetTreeTableName(connection As SQLiteConnection) As String
        If TableExistsReadOnly(connection, "TreeNodeData") Then
            Return "TreeNodeData"
        End If

        If TableExistsReadOnly(connection, "stroredTreeNodeData") Then
            Return "stroredTreeNodeData"
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Matches only type 'table', so a view with that name does not count, unlike
    ''' ObjectExistsReadOnly. The name is bound as a parameter.
    ''' </summary>
    Private Shared Function TableExistsReadOnly(connection As SQLiteConnection, tableName As String) As Boolean
        Using command As New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name=@name);",
            connection)
            command.Parameters.AddWithValue("@name", tableName)
            Return Convert.ToInt32(command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Opens its own read-only connection, separate from validation. Properties is set before
    ''' Sequences, so if LoadSequences throws, Properties may already be filled while
    ''' InspectionComplete is False.
    ''' </summary>
    Private Shared Sub ApplyProjectInspection(result As ProjectStatusResult, databasePath As String)
        Try
            Dim connectionString =
                (New SQLiteConnectionStringBuilder With {.DataSource = If(databasePath.StartsWith("\\"), "\\", "") & databasePath}).ToString() & ";Version=3;Read Only=True;"
            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                Dim metadata = ProjectMetadataStore.Read(connection, Nothing)
                result.Properties = ProjectAutomationMetadataPolicy.ToInfo(metadata)
                result.Sequences = LoadSequences(connection, metadata)
                result.InspectionComplete = True
            End Using
        Catch ex As Exception
            result.InspectionComplete = False
            result.InspectionMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Merges two sources keyed by number plus normalized country. The Sequences table supplies
    ''' full details, and the file view only flags sequences that have export data.
    ''' </summary>
    Private Shared Function LoadSequences(
        connection As SQLiteConnection,
        metadata As ProjectMetadataRecord) As List(Of ProjectSequenceInfo)
        If metadata IsNot Nothing AndAlso ProjectRegulatoryProfile.IsEctd(metadata.DossierStandard) Then
            Return LoadEctdSequences(connection, metadata)
        End If

        Dim sequences As New Dictionary(Of String, ProjectSequenceInfo)(StringComparer.OrdinalIgnoreCase)

        If TableExistsReadOnly(connection, "Sequences") Then
            Using command As New SQLiteCommand(
                "SELECT SequenceNum, COALESCE(NULLIF(TRIM(SequenceCountryCode),''),'RC') AS CountryCode, " &
                "COALESCE(SeqApplTypeNx,-1) AS ApplicationTypeCode, " &
                "COALESCE(SequenceDescr,'') AS Description, SeqIsApproved, SequenceProtectTypeNx, " &
                "SeqApplDate, SeqNumResDate FROM Sequences;",
                connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim sequenceNumber = Convert.ToInt32(reader("SequenceNum"), Globalization.CultureInfo.InvariantCulture)
                        Dim countryCode = NormalizeSequenceCountry(reader("CountryCode"))
                        Dim applicationTypeCode = Convert.ToInt32(
                            reader("ApplicationTypeCode"),
                            Globalization.CultureInfo.InvariantCulture)
                        Dim item As New ProjectSequenceInfo With {
                            .SequenceNumber = sequenceNumber,
                            .CountryCode = countryCode,
                            .EffectiveCountryCode = ResolveEffectiveCountry(countryCode, metadata),
                            .Description = Convert.ToString(reader("Description"), Globalization.CultureInfo.InvariantCulture),
                            .HasExportData = False
                        }
                        ' The -1 marker leaves ApplicationTypeCode and ApplicationType unset.
                        If applicationTypeCode >= 0 Then
                            item.ApplicationTypeCode = applicationTypeCode
                            item.ApplicationType = DossierApplicationTypeCatalog.GetAutomationName(applicationTypeCode)
                        End If
                        If Not reader.IsDBNull(reader.GetOrdinal("SeqIsApproved")) Then
                            item.Approved = Convert.ToBoolean(
                                reader("SeqIsApproved"),
                                Globalization.CultureInfo.InvariantCulture)
                        End If
                        If Not reader.IsDBNull(reader.GetOrdinal("SequenceProtectTypeNx")) Then
                            item.ProtectionType = Convert.ToInt32(
                                reader("SequenceProtectTypeNx"),
                                Globalization.CultureInfo.InvariantCulture)
                            ' Status text is derived from the protection type. For example, 2
                            ' gives "N2".
                            item.SequenceStatus =
                                "N" & item.ProtectionType.Value.ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                        If Not reader.IsDBNull(reader.GetOrdinal("SeqApplDate")) Then
                            ' Dates are reduced to yyyy-MM-dd text. A conversion failure
                            ' propagates to ApplyProjectInspection, which marks the inspection
                            ' incomplete.
                            item.SubmissionDate = Convert.ToDateTime(
                                reader("SeqApplDate"),
                                Globalization.CultureInfo.InvariantCulture).ToString(
                                    "yyyy-MM-dd",
                                    Globalization.CultureInfo.InvariantCulture)
                        End If
                        If Not reader.IsDBNull(reader.GetOrdinal("SeqNumResDate")) Then
                            item.DecisionDate = Convert.ToDateTime(
                                reader("SeqNumResDate"),
                                Globalization.CultureInfo.InvariantCulture).ToString(
                                    "yyyy-MM-dd",
                                    Globalization.CultureInfo.InvariantCulture)
                        End If
                        ' A later row with the same number and country overwrites the earlier one.
                        sequences(SequenceKey(sequenceNumber, countryCode)) = item
                    End While
                End Using
            End Using
        End If

        ' This check matches any schema object, so a view qualifies. A sequence seen only here
        ' gets an entry with just its number and countries, and every sequence seen here is
        ' flagged HasExportData.
        If ObjectExistsReadOnly(connection, "v_AllFilesSequenceRecords") Then
            Using command As New SQLiteCommand(
                "SELECT DISTINCT SequenceNum, COALESCE(NULLIF(TRIM(CountryCode2),''),'RC') AS CountryCode " &
                "FROM v_AllFilesSequenceRecords;",
                connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim sequenceNumber = Convert.ToInt32(reader("SequenceNum"), Globalization.CultureInfo.InvariantCulture)
                        Dim countryCode = NormalizeSequenceCountry(reader("CountryCode"))
                        Dim key = SequenceKey(sequenceNumber, countryCode)
                        Dim item As ProjectSequenceInfo = Nothing
                        If Not sequences.TryGetValue(key, item) Then
                            item = New ProjectSequenceInfo With {
                                .SequenceNumber = sequenceNumber,
                                .CountryCode = countryCode,
                                .EffectiveCountryCode = ResolveEffectiveCountry(countryCode, metadata)
                            }
                            sequences.Add(key, item)
                        End If
                        item.HasExportData = True
                    End While
                End Using
            End Using
        End If

        ' Sorts by number, then effective country, then raw code. For example, (2, RC resolving to
        ' FR), (2, DE) and (1, XX) come out as 1/XX, 2/DE, 2/RC.
        Return sequences.Values.
            OrderBy(Function(item) item.SequenceNumber).
            ThenBy(Function(item) item.EffectiveCountryCode, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(item) item.CountryCode, StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Authoring rows are appended with UNION ALL, so a number present in both tables yields two
    ''' entries. The caller guarantees metadata is non-null, and every entry takes its country from
    ''' metadata.Region.
    ''' </summary>
    Private Shared Function LoadEctdSequences(
        connection As SQLiteConnection,
        metadata As ProjectMetadataRecord) As List(Of ProjectSequenceInfo)
        Dim sequences As New List(Of ProjectSequenceInfo)()
        If Not TableExistsReadOnly(connection, "EctdSequences") Then
            Return sequences
        End If

        Dim sql =
            "SELECT SequenceNumber, COALESCE(SubmissionType,'') AS SubmissionType, " &
            "COALESCE(SubmissionDescription,'') AS SubmissionDescription, " &
            "'' AS AuthoredStatus, '' AS ArtifactRelativePath FROM EctdSequences "
        If TableExistsReadOnly(connection, "EctdAuthoringSequences") Then
            sql &= "UNION ALL SELECT SequenceNumber, SubmissionType, Description, Status, " &
                "ArtifactRelativePath FROM EctdAuthoringSequences "
        End If
        sql &= "ORDER BY SequenceNumber;"

        Using command As New SQLiteCommand(sql, connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim parsedSequence As Integer
                    ' The TryParse result is ignored, so an unparsable number becomes sequence 0.
                    Integer.TryParse(
                        Convert.ToString(reader("SequenceNumber"), Globalization.CultureInfo.InvariantCulture),
                        Globalization.NumberStyles.Integer,
                        Globalization.CultureInfo.InvariantCulture,
                        parsedSequence)
                    ' HasExportData is True only when an artifact path is non-empty, which only
                    ' authoring rows can supply. Approved is True for "Accepted", False for
                    ' "Rejected", and Nothing otherwise, including the empty status of
                    ' EctdSequences rows.
                    sequences.Add(New ProjectSequenceInfo With {
                        .SequenceNumber = parsedSequence,
                            .CountryCode = If(metadata.Region, String.Empty).Trim().ToUpperInvariant(),
                            .EffectiveCountryCode = If(metadata.Region, String.Empty).Trim().ToUpperInvariant(),
                            .ApplicationType = Convert.ToString(reader("SubmissionType"), Globalization.CultureInfo.InvariantCulture),
                            .Description = Convert.ToString(reader("SubmissionDescription"), Globalization.CultureInfo.InvariantCulture),
                            .HasExportData = Not String.IsNullOrEmpty(
                                Convert.ToString(reader("ArtifactRelativePath"), Globalization.CultureInfo.InvariantCulture)),
                            .Approved = If(Convert.ToString(reader("AuthoredStatus")) = "Accepted",
                                CType(True, Boolean?),
                                If(Convert.ToString(reader("AuthoredStatus")) = "Rejected",
                                    CType(False, Boolean?),
                                    Nothing))
                        })
                End While
            End Using
        End Using

        Return sequences
    End Function

    ''' <summary>
    ''' Has no type filter, so tables, views and other named objects all match.
    ''' </summary>
    Private Shared Function ObjectExistsReadOnly(connection As SQLiteConnection, objectName As String) As Boolean
        Using command As New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE name=@name);",
            connection)
            command.Parameters.AddWithValue("@name", objectName)
            Return Convert.ToInt32(command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    Private Shared Function NormalizeSequenceCountry(value As Object) As String
        ' DBNull converts to an empty string, which becomes "RC". Other values are trimmed and
        ' upper-cased, so " de " gives "DE".
        Dim countryCode = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
        Return If(countryCode = String.Empty, "RC", countryCode)
    End Function

    ''' <summary>
    ''' Only "RC" is replaced, using the metadata's RcCountryCode2 upper-cased, or empty when there
    ''' is no metadata. All other codes pass through unchanged.
    ''' </summary>
    Private Shared Function ResolveEffectiveCountry(
        countryCode As String,
        metadata As ProjectMetadataRecord) As String
        If Not String.Equals(countryCode, "RC", StringComparison.OrdinalIgnoreCase) Then
            Return countryCode
        End If

        If metadata Is Nothing Then
            Return String.Empty
        End If

        Return If(metadata.RcCountryCode2, String.Empty).Trim().ToUpperInvariant()
    End Function

    Private Shared Function SequenceKey(
        sequenceNumber As Integer,
        countryCode As String) As String
        ' For example, number 12 with country "DE" gives the key "12|DE". The dictionary compares
        ' keys ignoring case.
        Return sequenceNumber.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & countryCode
    End Function

    ''' <summary>
    ''' Returns Nothing when the owner file is absent, unreadable or malformed. A missing owner
    ''' therefore never turns the status into an error.
    ''' </summary>
    Private Shared Function TryReadLockOwner(projectPath As String) As ProjectLockOwner
        Dim ownerPath = Path.Combine(projectPath, "TRANS", "write-lock-owner.json")
        If Not File.Exists(ownerPath) Then
            Return Nothing
        End If

        Try
            Return JsonSerializer.Deserialize(Of ProjectLockOwner)(
                ProjectLockOwnerFile.ReadAllText(ownerPath),
                OwnerJsonOptions)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each read-session lock counts only when probing it fails with contention. Other failures
    ''' skip that file, and a failure while enumerating abandons the whole observation.
    ''' </summary>
    Private Shared Sub ApplyReadSessionObservation(result As ProjectStatusResult)
        Dim readSessionDirectory = Path.Combine(result.ProjectPath, "TRANS")
        If Not Directory.Exists(readSessionDirectory) Then
            Return
        End If

        Dim readSessions As New List(Of ProjectLockOwner)()
        Try
            For Each lockPath In Directory.EnumerateFiles(readSessionDirectory, "read-session-*.lock", SearchOption.TopDirectoryOnly)
                Try
                    Using probe As New FileStream(
                        lockPath,
                        FileMode.Open,
                        FileAccess.Read,
                        FileShare.Read Or FileShare.Write Or FileShare.Delete)
                    End Using
                Catch failure As Exception
                    If ProjectWriteLockErrorPolicy.ClassifyProjectWriteLockFailure(failure) <>
                        ProjectWriteLockFailureKind.Contention Then
                        Continue For
                    End If

                    ' The owner file is located from the lock path. When it cannot be read, a
                    ' placeholder owner with OpenMode "ReadOnly" still records the reader.
                    Dim owner = TryReadSessionOwner(ProjectReadSessionProtocol.GetOwnerPathFromLockPath(lockPath))
                    If owner Is Nothing Then
                        owner = New ProjectLockOwner With {
                            .OpenMode = "ReadOnly"
                        }
                    End If
                    readSessions.Add(owner)
                End Try
            Next
        Catch
            Return
        End Try

        If readSessions.Count = 0 Then
            Return
        End If

        ' Readers is set even when a write lock is held. Only a "closed" project is upgraded to
        ' read-only.
        result.Readers = readSessions
        If result.State = "closed" Then
            result.State = "open-readonly"
            result.OpenMode = "read-only"
        End If
    End Sub

    Private Shared Function TryReadSessionOwner(ownerPath As String) As ProjectLockOwner
        If Not File.Exists(ownerPath) Then
            Return Nothing
        End If

        Try
            Return JsonSerializer.Deserialize(Of ProjectLockOwner)(
                ProjectLockOwnerFile.ReadAllText(ownerPath),
                OwnerJsonOptions)
        Catch
            Return Nothing
        End Try
    End Function

    Friend Shared Function CreateError(
        code As String,
        message As String,
        Optional details As String = Nothing) As AutomationError
        Return New AutomationError With {
            .Code = code,
            .Message = message,
            .Details = If(String.IsNullOrWhiteSpace(details), Nothing, details)
        }
    End Function
End Class
End Namespace
