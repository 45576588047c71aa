' Coordinates saving a project into an SQLite database, and prepares the database file in the
' target project folder beforehand. ProjectSaveCoordinator is a staged state machine, and its
' public methods must run in order: InitializeDatabase, SaveMetadata, SynchronizeDatabaseModel,
' then WriteSaveHistory and ArchiveLogs, then PersistBeforeSessionCompletion, CompleteSession and
' PersistFinal. Boolean flags record each finished stage, and the Ensure helpers throw when a
' stage is skipped. ProjectSaveDatabasePreparationService runs before that sequence: it restores a
' backup database or moves a temporary project database into the target PRSYS folder. The
' remaining classes carry request and result values with null strings normalized to empty.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Text.Json

''' <summary>
''' Holds one save attempt for one captured session. Its connection, saved metadata and stage flags
''' are per-instance state, so each save needs a fresh coordinator.
''' </summary>
Friend NotInheritable Class ProjectSaveCoordinator
    Implements IProjectSaveCoordinator

    Private ReadOnly expectedSession As ProjectSession
    Private ReadOnly databasePipeline As IProjectDatabaseSavePipeline
    Private ReadOnly callbacks As ProjectSaveCallbacks
    Private ReadOnly saveTargetContext As ProjectContext
    ''' <summary>
    ''' Set by InitializeDatabase and reused by every later database step; EnsureOwnedConnection
    ''' checks it still belongs to the pipeline before each use.
    ''' </summary>
    Private databaseConnection As SQLiteConnection
    ''' <summary>
    ''' Kept from SaveMetadata so CompleteSession can pass the same record to the completion
    ''' callback.
    ''' </summary>
    Private savedMetadata As ProjectMetadataRecord
    ''' <summary>
    ''' Stage flags, each set only after its stage returns without throwing. If a stage fails
    ''' partway, later stages stay blocked.
    ''' </summary>
    Private databaseInitialized As Boolean
    Private metadataSaved As Boolean
    Private treeSynchronized As Boolean
    Private databaseModelSynchronized As Boolean
    Private databasePersisted As Boolean
    Private sessionCompleted As Boolean

    Public Sub New(expectedSession As ProjectSession,
                   targetProjectFolder As String,
                   targetDatabasePath As String,
                   databasePipeline As IProjectDatabaseSavePipeline,
                   callbacks As ProjectSaveCallbacks)
        If expectedSession Is Nothing Then Throw New ArgumentNullException(NameOf(expectedSession))
        ' Rejected up front, before any file or database work, when the session context reports it
        ' cannot write the project.
        If Not expectedSession.Context.CanWriteProject Then Throw New InvalidOperationException("The captured project session is not writable.")
        If String.IsNullOrWhiteSpace(targetProjectFolder) Then
            Throw New ArgumentException("Папка сохраняемого проекта не может быть пустой.", NameOf(targetProjectFolder))
        End If
        If String.IsNullOrWhiteSpace(targetDatabasePath) Then
            Throw New ArgumentException("Путь к сохраняемой базе не может быть пустым.", NameOf(targetDatabasePath))
        End If
        If databasePipeline Is Nothing Then Throw New ArgumentNullException(NameOf(databasePipeline))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))
        ' All three callbacks are invoked later without null checks, so their presence is enforced
        ' here.
        If callbacks.WriteHistory Is Nothing Then Throw New ArgumentException("Не задан адаптер истории.", NameOf(callbacks))
        If callbacks.ArchiveLogs Is Nothing Then Throw New ArgumentException("Не задан адаптер архивации.", NameOf(callbacks))
        If callbacks.CompleteSession Is Nothing Then Throw New ArgumentException("Не задан адаптер завершения сессии.", NameOf(callbacks))

        ' Both paths are normalized to absolute form so relative and absolute spellings of the
        ' same file compare equal below.
        Dim targetFolder = Path.GetFullPath(targetProjectFolder)
        Dim targetPath = Path.GetFullPath(targetDatabasePath)
        ' Guards against pairing the coordinator with a pipeline for another file. The comparison
        ' ignores case, so "C:\P\PRSYS\ProjectDB.db" matches "c:\p\prsys\projectdb.db".
        If Not String.Equals(targetPath, Path.GetFullPath(databasePipeline.DatabasePath), StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Адаптер сохранения относится к другой базе данных.", NameOf(databasePipeline))
        End If

        Me.expectedSession = expectedSession
        Me.databasePipeline = databasePipeline
        Me.callbacks = callbacks
        ' The target context copies the expected session's context, with the normalized folder and
        ' database path and the open state set to True. History events and session completion use
        ' this context, not the source one.
        saveTargetContext = expectedSession.Context.
            WithProjectLocation(targetFolder, targetPath).
            WithOpenState(True)
    End Sub

    Public ReadOnly Property DatabasePath As String Implements IProjectSaveCoordinator.DatabasePath
        Get
            Return databasePipeline.DatabasePath
        End Get
    End Property

    Public ReadOnly Property ArchiveDatabasePath As String Implements IProjectSaveCoordinator.ArchiveDatabasePath
        Get
            Return databasePipeline.ArchiveDatabasePath
        End Get
    End Property

    Public ReadOnly Property TargetContext As ProjectContext Implements IProjectSaveCoordinator.TargetContext
        Get
            Return saveTargetContext
        End Get
    End Property

    ''' <summary>
    ''' First stage. It has no precondition and may be called again; each call replaces the stored
    ''' connection with the one the pipeline returns.
    ''' </summary>
    Public Function InitializeDatabase(currentTree As DataTable,
                                       Optional defaultDatabasePath As String = Nothing,
                                       Optional applicationVersion As String = Nothing,
                                       Optional diagnosticScope As DossierDiagnosticScope = Nothing) As SQLiteConnection Implements IProjectSaveCoordinator.InitializeDatabase
        diagnosticScope?.Step("initialize_sqlite_save.before", "Db=" & DatabasePath)
        databaseConnection = databasePipeline.Initialize(currentTree, defaultDatabasePath, applicationVersion, diagnosticScope)
        databaseInitialized = True
        Return databaseConnection
    End Function

    Public Sub SaveMetadata(metadata As ProjectMetadataRecord,
                            Optional diagnosticScope As DossierDiagnosticScope = Nothing) Implements IProjectSaveCoordinator.SaveMetadata
        ' Initialization is checked before the null argument, so an uninitialized coordinator
        ' always reports the stage error first.
        EnsureDatabaseInitialized()
        If metadata Is Nothing Then Throw New ArgumentNullException(NameOf(metadata))
        EnsureOwnedConnection()

        diagnosticScope?.Step("save_project_metadata.before", "Db=" & DatabasePath)
        ProjectMetadataStore.Upsert(databaseConnection, metadata, Nothing)
        savedMetadata = metadata
        metadataSaved = True
    End Sub

    ''' <summary>
    ''' Third stage, which requires saved metadata. It upserts sequences and syncs the tree through
    ''' the pipeline, then runs a fixed series of SQL updates and stores the application version.
    ''' The steps run in order because later statements read columns that earlier ones fill. It
    ''' returns the pipeline's tree sync result unchanged.
    ''' </summary>
    Public Function SynchronizeDatabaseModel(currentTree As DataTable,
                                             sequences As IEnumerable(Of ProjectSequenceSaveRecord),
                                             pendingReplacementLinkApplier As Action(Of SQLiteConnection),
                                             Optional applicationVersion As String = Nothing,
                                             Optional diagnosticScope As DossierDiagnosticScope = Nothing,
                                             Optional allowDestructiveTreeReduction As Boolean = False) As ProjectDatabaseTreeSyncResult Implements IProjectSaveCoordinator.SynchronizeDatabaseModel
        EnsureMetadataSaved()
        EnsureOwnedConnection()
        If sequences Is Nothing Then Throw New ArgumentNullException(NameOf(sequences))
        ' The parameter is Optional only for the interface shape; a missing or blank version
        ' always throws here, before any write.
        If String.IsNullOrWhiteSpace(applicationVersion) Then
            Throw New ArgumentException("Версия приложения обязательна при сохранении.", NameOf(applicationVersion))
        End If

        ' Materialized once so the logged count and the upsert see the same records even if the
        ' source enumerable is lazy.
        Dim sequenceRecords = New List(Of ProjectSequenceSaveRecord)(sequences)
        diagnosticScope?.Step("update_sequences.before", "Count=" & sequenceRecords.Count.ToString(CultureInfo.InvariantCulture))
        ProjectSequencePersistenceService.UpsertAll(databaseConnection, sequenceRecords)
        Dim treeSyncResult = databasePipeline.SynchronizeTree(currentTree, diagnosticScope, allowDestructiveTreeReduction)
        ' Set before the SQL steps, so a later failure leaves this True while
        ' databaseModelSynchronized stays False. EnsureDatabaseModelSynchronized checks both
        ' flags.
        treeSynchronized = True
        ' Optional hook that runs on the coordinator's connection after the tree sync and before
        ' the derived-column updates.
        If pendingReplacementLinkApplier IsNot Nothing Then
            pendingReplacementLinkApplier.Invoke(databaseConnection)
        End If

        ' Copies TopParentAttributes from the view into MainCountryCode only where the view has a
        ' row for the node and the value differs. IS NOT treats NULLs as comparable, so NULL
        ' against a value updates but NULL against NULL does not. This must precede the
        ' replaced-node step, which matches rows on MainCountryCode.
        ExecuteDatabaseStep("sql_update_main_country.before",
            vbCrLf &
            "UPDATE TreeNodeData" & vbCrLf &
            "SET MainCountryCode = (" & vbCrLf &
            "    SELECT vt.TopParentAttributes" & vbCrLf &
            "    FROM v_TopParentCountryAttributes vt" & vbCrLf &
            "    WHERE vt.NodeId = TreeNodeData.NodeId" & vbCrLf &
            ")" & vbCrLf &
            "WHERE EXISTS (" & vbCrLf &
            "    SELECT 1" & vbCrLf &
            "    FROM v_TopParentCountryAttributes vt" & vbCrLf &
            "    WHERE vt.NodeId = TreeNodeData.NodeId" & vbCrLf &
            "      AND TreeNodeData.MainCountryCode IS NOT vt.TopParentAttributes" & vbCrLf &
            ")" & vbCrLf,
            diagnosticScope)
        ' Same pattern for MainDrugRegistrationDocCode: rows are updated only where the view row
        ' exists and the value differs, with NULL-aware comparison.
        ExecuteDatabaseStep("sql_update_main_drug_registration_doc_code.before",
            vbCrLf &
            "UPDATE TreeNodeData" & vbCrLf &
            "SET MainDrugRegistrationDocCode = (" & vbCrLf &
            "    SELECT v.ParentEaesDocCode" & vbCrLf &
            "    FROM v_FirstParentEaesDocCode v" & vbCrLf &
            "    WHERE v.NodeId = TreeNodeData.NodeId" & vbCrLf &
            ")" & vbCrLf &
            "WHERE EXISTS (" & vbCrLf &
            "    SELECT 1" & vbCrLf &
            "    FROM v_FirstParentEaesDocCode v" & vbCrLf &
            "    WHERE v.NodeId = TreeNodeData.NodeId" & vbCrLf &
            "      AND TreeNodeData.MainDrugRegistrationDocCode IS NOT v.ParentEaesDocCode" & vbCrLf &
            ")" & vbCrLf,
            diagnosticScope)
        ExecuteDatabaseStep("sql_clear_embedded_word_source_sequences.before", SQLQueries.qClearEmbeddedWordSourceSequenceData, diagnosticScope)
        ' Fills SequenceInGuid with the view's SequenceNx only where the view flags isSeqInsert =
        ' 1 and the current value is NULL or an empty string. Existing non-empty guids are never
        ' overwritten.
        ExecuteDatabaseStep("sql_update_sequence_in_guids.before",
            "UPDATE TreeNodeData SET SequenceInGuid = CASE " &
            "    WHEN vw.isSeqInsert = 1 " &
            "    THEN vw.SequenceNx " &
            "    ELSE TreeNodeData.SequenceInGuid END " &
            "FROM vw_UpdateSequenceGuids vw " &
            "WHERE TreeNodeData.ID = vw.ID AND vw.isSeqInsert = 1 AND COALESCE(TreeNodeData.SequenceInGuid,'') = '' ",
            diagnosticScope)
        ' Mirror of the previous step for SequenceExGuid, driven by isSeqExclude = 1, again
        ' filling only NULL or empty values.
        ExecuteDatabaseStep("sql_update_sequence_ex_guids.before",
            "UPDATE TreeNodeData SET SequenceExGuid = CASE " &
            "    WHEN vw.isSeqExclude = 1  " &
            "    THEN vw.SequenceNx " &
            "    ELSE TreeNodeData.SequenceExGuid END " &
            "FROM vw_UpdateSequenceGuids vw " &
            "WHERE TreeNodeData.ID = vw.ID AND vw.isSeqExclude = 1 AND COALESCE(TreeNodeData.SequenceExGuid,'') = '' ",
            diagnosticScope)
        ' For 'replace' rows with a non-empty hash, a non-empty linked hash and no ReplacedNodeID,
        ' picks one 'replacedby' node that has the same MainCountryCode, a different NodeId, and a
        ' LinkedFileHash equal to the row's MD5LikeHash or DossierFileId. Candidates whose input
        ' sequence has protect type 4 sort last, then the highest SequenceNum wins, then the
        ' highest ID. Example: candidates with SequenceNum 3 and 5 pick 5, but if the 5 one has
        ' protect type 4, 3 wins. The subquery is repeated in the WHERE clause so rows without a
        ' candidate are left untouched.
        ExecuteDatabaseStep("sql_update_replaced_node_ids.before",
            vbCrLf &
            "        WITH Q1 AS (" & vbCrLf &
            "            SELECT *" & vbCrLf &
            "            FROM TreeNodeData" & vbCrLf &
            "            WHERE COALESCE(MD5LikeHash,'')<>''" & vbCrLf &
            "            AND COALESCE(ReplacedNodeID,'')=''" & vbCrLf &
            "            AND FileOperationType = 'replace'" & vbCrLf &
            "            AND COALESCE(LinkedFileHash,'')<>''" & vbCrLf &
            "        )" & vbCrLf &
            "        UPDATE TreeNodeData AS t1" & vbCrLf &
            "        SET ReplacedNodeID = (" & vbCrLf &
            "            SELECT t2.NodeId" & vbCrLf &
            "            FROM TreeNodeData t2" & vbCrLf &
            "            LEFT JOIN Sequences sIn ON sIn.SequenceNx = t2.SequenceInGuid" & vbCrLf &
            "            WHERE t2.FileOperationType = 'replacedby'" & vbCrLf &
            "            AND COALESCE(t2.LinkedFileHash,'')<>''" & vbCrLf &
            "            AND t2.MainCountryCode = t1.MainCountryCode" & vbCrLf &
            "            AND t2.NodeId <> t1.NodeId" & vbCrLf &
            "            AND (" & vbCrLf &
            "                t2.LinkedFileHash = t1.MD5LikeHash" & vbCrLf &
            "                OR t2.LinkedFileHash = t1.DossierFileId" & vbCrLf &
            "            )" & vbCrLf &
            "            ORDER BY" & vbCrLf &
            "                CASE WHEN COALESCE(sIn.SequenceProtectTypeNx,0) = 4 THEN 1 ELSE 0 END," & vbCrLf &
            "                COALESCE(sIn.SequenceNum,-1) DESC," & vbCrLf &
            "                t2.ID DESC" & vbCrLf &
            "            LIMIT 1" & vbCrLf &
            "        )" & vbCrLf &
            "        WHERE EXISTS (" & vbCrLf &
            "            SELECT 1" & vbCrLf &
            "            FROM Q1" & vbCrLf &
            "            WHERE Q1.ID = t1.ID" & vbCrLf &
            "        )" & vbCrLf &
            "        AND (" & vbCrLf &
            "            SELECT t2.NodeId" & vbCrLf &
            "            FROM TreeNodeData t2" & vbCrLf &
            "            LEFT JOIN Sequences sIn ON sIn.SequenceNx = t2.SequenceInGuid" & vbCrLf &
            "            WHERE t2.FileOperationType = 'replacedby'" & vbCrLf &
            "            AND COALESCE(t2.LinkedFileHash,'')<>''" & vbCrLf &
            "            AND t2.MainCountryCode = t1.MainCountryCode" & vbCrLf &
            "            AND t2.NodeId <> t1.NodeId" & vbCrLf &
            "            AND (" & vbCrLf &
            "                t2.LinkedFileHash = t1.MD5LikeHash" & vbCrLf &
            "                OR t2.LinkedFileHash = t1.DossierFileId" & vbCrLf &
            "            )" & vbCrLf &
            "            ORDER BY" & vbCrLf &
            "                CASE WHEN COALESCE(sIn.SequenceProtectTypeNx,0) = 4 THEN 1 ELSE 0 END," & vbCrLf &
            "                COALESCE(sIn.SequenceNum,-1) DESC," & vbCrLf &
            "                t2.ID DESC" & vbCrLf &
            "            LIMIT 1" & vbCrLf &
            "        ) IS NOT NULL;",
            diagnosticScope)
        ' Runs after ReplacedNodeID has been filled by the previous statement and before the
        ' history snapshot.
        DossierFileOperationStore.BackfillLegacyReplaces(databaseConnection, Nothing)
        ' One command containing several statements. It creates the history table and its index if
        ' they are missing, then appends rows from v_AllFilesSequenceRecords that have no exact
        ' match on six columns. Because the check uses IS, NULLs match NULLs, and repeated saves
        ' append only new combinations, each stamped with the local time.
        ExecuteDatabaseStep("sql_sequence_records_history.before",
            vbCrLf &
            "-- Step 1: Create the history table if it doesn't already exist." & vbCrLf &
            "-- We use appropriate data types based on the view definition." & vbCrLf &
            "-- TEXT is generally safe for codes and IDs that might be GUIDs." & vbCrLf &
            "-- INTEGER for SequenceNum." & vbCrLf &
            "-- TEXT for the timestamp in a standard format." & vbCrLf &
            "CREATE TABLE IF NOT EXISTS AllFilesSequenceRecordsHistory (" & vbCrLf &
            "    NodeId TEXT,                     -- Assuming NodeId might be a GUID or similar text ID" & vbCrLf &
            "    MainCountryCode TEXT," & vbCrLf &
            "    SequenceNx TEXT,                 -- Assuming SequenceNx might be a GUID or similar text ID" & vbCrLf &
            "    SequenceNum INTEGER," & vbCrLf &
            "    CountryCode2 TEXT," & vbCrLf &
            "    isSeqIn INTEGER,                 -- Added: Represents TRUE (1) or FALSE (0)" & vbCrLf &
            "    AddedDate TEXT NOT NULL          -- Store insertion timestamp as ISO8601 text" & vbCrLf &
            ");" & vbCrLf &
            vbCrLf &
            "-- Optional: Create an index to speed up the duplicate check," & vbCrLf &
            "-- especially if the history table becomes large." & vbCrLf &
            "-- The index should cover all columns used for the uniqueness check." & vbCrLf &
            "DROP INDEX IF EXISTS idx_AllFilesSequenceRecordsHistory_UniqueCheck; -- Drop old index if it exists without isSeqIn" & vbCrLf &
            "CREATE INDEX IF NOT EXISTS idx_AllFilesSequenceRecordsHistory_UniqueCheck" & vbCrLf &
            "ON AllFilesSequenceRecordsHistory (NodeId, MainCountryCode, SequenceNx, SequenceNum, CountryCode2, isSeqIn); -- Added isSeqIn" & vbCrLf &
            vbCrLf &
            vbCrLf &
            "-- Step 2: Insert records from the view into the history table," & vbCrLf &
            "-- ensuring no duplicates are added based on the combination of" & vbCrLf &
            "-- NodeId, MainCountryCode, SequenceNx, SequenceNum, and CountryCode2." & vbCrLf &
            "INSERT INTO AllFilesSequenceRecordsHistory (" & vbCrLf &
            "    NodeId," & vbCrLf &
            "    MainCountryCode," & vbCrLf &
            "    SequenceNx," & vbCrLf &
            "    SequenceNum," & vbCrLf &
            "    CountryCode2," & vbCrLf &
            "    isSeqIn,                      -- Added" & vbCrLf &
            "    AddedDate" & vbCrLf &
            ")" & vbCrLf &
            "SELECT" & vbCrLf &
            "    v.NodeId," & vbCrLf &
            "    v.MainCountryCode," & vbCrLf &
            "    v.SequenceNx," & vbCrLf &
            "    v.SequenceNum," & vbCrLf &
            "    v.CountryCode2," & vbCrLf &
            "    v.isSeqIn,                    -- Added: Select the value from the view" & vbCrLf &
            "    datetime('now', 'localtime') -- Get current timestamp in 'YYYY-MM-DD HH:MM:SS' format (local time)" & vbCrLf &
            "FROM" & vbCrLf &
            "    v_AllFilesSequenceRecords v -- Alias the source view" & vbCrLf &
            "WHERE" & vbCrLf &
            "    -- Check if a row with the exact same values (including NULLs)" & vbCrLf &
            "    -- does NOT already exist in the history table." & vbCrLf &
            "    -- The  Is  operator handles NULL comparisons correctly (NULL IS NULL evaluates to TRUE)." & vbCrLf &
            "    NOT EXISTS (" & vbCrLf &
            "        SELECT 1 -- Select anything, we just need to know if a row exists" & vbCrLf &
            "        FROM AllFilesSequenceRecordsHistory h -- Alias the history table" & vbCrLf &
            "        WHERE" & vbCrLf &
            "            h.NodeId          IS v.NodeId" & vbCrLf &
            "            AND h.MainCountryCode IS v.MainCountryCode" & vbCrLf &
            "            AND h.SequenceNx      IS v.SequenceNx" & vbCrLf &
            "            AND h.SequenceNum     IS v.SequenceNum" & vbCrLf &
            "            AND h.CountryCode2    IS v.CountryCode2" & vbCrLf &
            "            AND h.isSeqIn         IS v.isSeqIn -- Added: Check isSeqIn as well" & vbCrLf &
            "    );" & vbCrLf &
            vbCrLf &
            "-- Note: If you run this multiple times, it will only add rows" & vbCrLf &
            "-- from the current state of `v_AllFilesSequenceRecords` that" & vbCrLf &
            "-- are not already present in `AllFilesSequenceRecordsHistory`" & vbCrLf &
            "-- with the exact same combination of values in the checked columns." & vbCrLf,
            diagnosticScope)
        diagnosticScope?.Step("save_application_version.before", "Db=" & DatabasePath)
        ' Written last, so the version is stored only when every earlier step has succeeded;
        ' databaseModelSynchronized is set only after this call.
        ProjectApplicationVersionStore.Save(databaseConnection, applicationVersion)
        databaseModelSynchronized = True
        Return treeSyncResult
    End Function

    ''' <summary>
    ''' Requires the full model sync. It emits history events through the callback in a fixed order:
    ''' an optional data-cut warning, then at most one of project-created or saved-as, then an
    ''' unconditional SaveProject event, then an optional backup-restore event.
    ''' </summary>
    Public Sub WriteSaveHistory(request As ProjectSaveHistoryRequest,
                                Optional diagnosticScope As DossierDiagnosticScope = Nothing) Implements IProjectSaveCoordinator.WriteSaveHistory
        EnsureDatabaseModelSynchronized()
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

        diagnosticScope?.Step("write_save_history.before", "")
        If request.IsActualDataCut Then
            ' Clamped at zero, so a growing tree never reports a negative count. Previous 120 and
            ' current 100 gives 20; previous 80 and current 100 gives 0.
            Dim removedNodeCount = Math.Max(0, request.PreviousNodeCount - request.CurrentNodeCount)
            WriteHistory(
                "ActualDataCutApplied",
                "Actual dossier data cut applied. Archived or removed nodes: " &
                removedNodeCount.ToString(CultureInfo.InvariantCulture) &
                ". Retained nodes: " &
                request.CurrentNodeCount.ToString(CultureInfo.InvariantCulture) & ".",
                "Dossier",
                "Warning",
                removedNodeCount,
                BuildDetails(
                    "PreviousNodeCount", request.PreviousNodeCount,
                    "RetainedNodeCount", request.CurrentNodeCount,
                    "RemovedNodeCount", removedNodeCount))
        End If

        ' ElseIf makes first save and save-as exclusive; when both flags are set, only
        ' ProjectCreated is written.
        If request.IsFirstProjectSave Then
            WriteHistory(
                "ProjectCreated",
                "Dossier project created and saved to " & saveTargetContext.ProjectFolder,
                "Project",
                "Info",
                details:=BuildDetails("TargetFolder", saveTargetContext.ProjectFolder, "TemplateVersion", request.TemplateVersion))
        ElseIf request.IsSavedToDifferentFolder Then
            WriteHistory(
                "ProjectSavedAs",
                "Dossier project saved to another folder: " & saveTargetContext.ProjectFolder,
                "Project",
                "Info",
                details:=BuildDetails("SourceFolder", request.SourceProjectFolder, "TargetFolder", saveTargetContext.ProjectFolder))
        End If

        ' Written on every call, with no category and no details, and affected count -1.
        WriteHistory("SaveProject", "Project saved to " & saveTargetContext.ProjectFolder, "", "Info", -1, "")
        If request.IsRestoringBackupVersion Then
            diagnosticScope?.Step("write_backup_restore_history.before", "")
            WriteHistory("BackupRestoreApplied", "Backup version restored and saved to project folder: " & saveTargetContext.ProjectFolder, "Backup", "Info", -1, "")
        End If
    End Sub

    ''' <summary>
    ''' Requires the full model sync, then hands both the live and archive database paths to the
    ''' archive callback.
    ''' </summary>
    Public Sub ArchiveLogs(Optional diagnosticScope As DossierDiagnosticScope = Nothing) Implements IProjectSaveCoordinator.ArchiveLogs
        EnsureDatabaseModelSynchronized()
        diagnosticScope?.Step("archive_logs.before", "Db=" & DatabasePath & "; ArchiveDb=" & ArchiveDatabasePath)
        callbacks.ArchiveLogs.Invoke(DatabasePath, ArchiveDatabasePath, diagnosticScope)
    End Sub

    ''' <summary>
    ''' First commit of the database file, required before CompleteSession. A False result from the
    ''' pipeline becomes an IOException, and databasePersisted stays False.
    ''' </summary>
    Public Sub PersistBeforeSessionCompletion(Optional diagnosticScope As DossierDiagnosticScope = Nothing) Implements IProjectSaveCoordinator.PersistBeforeSessionCompletion
        EnsureDatabaseModelSynchronized()
        diagnosticScope?.Step("save_database_before_reload.before", "Db=" & DatabasePath)
        If Not databasePipeline.Save(diagnosticScope) Then Throw New IOException("ProjectDB.db could not be saved.")
        databasePersisted = True
    End Sub

    ''' <summary>
    ''' Needs saved metadata and a successful PersistBeforeSessionCompletion. The legacy-archive and
    ''' migration steps are only recorded here as diagnostics. The callback receives the original
    ''' session, the target context and the saved metadata.
    ''' </summary>
    Public Function CompleteSession(Optional diagnosticScope As DossierDiagnosticScope = Nothing) As ProjectSession Implements IProjectSaveCoordinator.CompleteSession
        EnsureMetadataSaved()
        If Not databasePersisted Then
            Throw New InvalidOperationException("Сессия проекта не может быть завершена до фиксации базы данных.")
        End If
        If expectedSession.RequiresLegacyPropertiesArchive Then
            diagnosticScope?.Step("archive_legacy_project_properties.before", "Folder=" & saveTargetContext.ProjectFolder)
        End If
        diagnosticScope?.Step("migrate_legacy_service_files.before", "Source=" & expectedSession.Context.ProjectFolder & "; Target=" & saveTargetContext.ProjectFolder)
        Dim completedSession = callbacks.CompleteSession.Invoke(expectedSession, saveTargetContext, savedMetadata, diagnosticScope)
        ' A null result throws before sessionCompleted is set, so PersistFinal stays blocked.
        If completedSession Is Nothing Then Throw New InvalidOperationException("Адаптер не вернул завершенную сессию проекта.")
        sessionCompleted = True
        Return completedSession
    End Function

    ''' <summary>
    ''' Gated only on sessionCompleted, which itself required the earlier stages. It saves through
    ''' the same pipeline a second time after the session switch.
    ''' </summary>
    Public Sub PersistFinal(Optional diagnosticScope As DossierDiagnosticScope = Nothing) Implements IProjectSaveCoordinator.PersistFinal
        If Not sessionCompleted Then
            Throw New InvalidOperationException("Финальная фиксация базы невозможна до завершения сессии проекта.")
        End If
        diagnosticScope?.Step("save_database_final.before", "Db=" & DatabasePath)
        If Not databasePipeline.Save(diagnosticScope) Then Throw New IOException("ProjectDB.db could not be saved during finalization.")
    End Sub

    ''' <summary>
    ''' Every event is stamped with the target folder, Outcome "Success" and the pipeline's database
    ''' path; callers supply only the action, text, category, severity, count and details.
    ''' </summary>
    Private Sub WriteHistory(actionType As String,
                             message As String,
                             Optional category As String = "",
                             Optional severity As String = "Info",
                             Optional affectedCount As Integer = -1,
                             Optional details As String = "")
        callbacks.WriteHistory.Invoke(New ProjectSaveHistoryEvent() With {
            .ProjectFolder = saveTargetContext.ProjectFolder,
            .ActionType = actionType,
            .Message = message,
            .Category = category,
            .Outcome = "Success",
            .Severity = severity,
            .AffectedCount = affectedCount,
            .DetailsJson = details,
            .DatabasePath = DatabasePath
        })
    End Sub

    ''' <summary>
    ''' Takes alternating key and value arguments, so callers pass an even count. Keys are compared
    ''' without regard to case, so a repeated key overwrites the earlier value. The dictionary is
    ''' serialized with default options, e.g. {"TargetFolder":"C:\\P","TemplateVersion":"2"}.
    ''' </summary>
    Private Shared Function BuildDetails(ParamArray pairs As Object()) As String
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For index = 0 To pairs.Length - 1 Step 2
            values(Convert.ToString(pairs(index), CultureInfo.InvariantCulture)) = pairs(index + 1)
        Next
        Return JsonSerializer.Serialize(values, DirectCast(Nothing, JsonSerializerOptions))
    End Function

    ''' <summary>
    ''' Also rejects a null connection, which covers a pipeline Initialize that returned Nothing.
    ''' </summary>
    Private Sub EnsureDatabaseInitialized()
        If Not databaseInitialized OrElse databaseConnection Is Nothing Then
            Throw New InvalidOperationException("База проекта должна быть инициализирована до этой операции.")
        End If
    End Sub

    ''' <summary>
    ''' Chains to the initialization check, so each guard reports the earliest missing stage.
    ''' </summary>
    Private Sub EnsureMetadataSaved()
        EnsureDatabaseInitialized()
        If Not metadataSaved OrElse savedMetadata Is Nothing Then
            Throw New InvalidOperationException("Метаданные проекта должны быть сохранены до этой операции.")
        End If
    End Sub

    ''' <summary>
    ''' Both flags are required because tree sync and the SQL steps can succeed or fail separately.
    ''' </summary>
    Private Sub EnsureDatabaseModelSynchronized()
        EnsureMetadataSaved()
        If Not treeSynchronized OrElse Not databaseModelSynchronized Then
            Throw New InvalidOperationException("SQLite-модель проекта должна быть полностью обновлена до этой операции.")
        End If
    End Sub

    ''' <summary>
    ''' Called by every method that touches the connection, including each SQL step, so the pipeline
    ''' is asked again before each statement.
    ''' </summary>
    Private Sub EnsureOwnedConnection()
        EnsureDatabaseInitialized()
        If Not databasePipeline.OwnsConnection(databaseConnection) Then
            Throw New InvalidOperationException("SQLite-соединение не принадлежит сохраняемому проекту.")
        End If
    End Sub

    ''' <summary>
    ''' Runs one SQL text as a non-query on the coordinator's connection. It wraps the run in its
    ''' own diagnostic operation that records rows affected on success or the exception on failure.
    ''' Throw rethrows the original exception, so the save stops at the first failing step.
    ''' </summary>
    Private Sub ExecuteDatabaseStep(stepName As String,
                                    sql As String,
                                    diagnosticScope As DossierDiagnosticScope)
        EnsureOwnedConnection()
        diagnosticScope?.Step(stepName, "")
        Dim operation As DossierDiagnosticScope = DossierDiagnosticLog.BeginOperation(
            "ProjectSaveCoordinator.ExecuteDatabaseStep",
            DatabasePath,
            "Step=" & stepName)
        Try
            Using command As New SQLiteCommand(sql, databaseConnection)
                Dim affectedRows = command.ExecuteNonQuery()
                operation.Complete("RowsAffected=" & affectedRows.ToString(CultureInfo.InvariantCulture))
            End Using
        Catch ex As Exception
            operation.Fail(ex, "exception", "")
            Console.WriteLine("Ошибка выполнения запроса: " & ex.Message)
            Throw
        End Try
    End Sub

End Class

''' <summary>
''' Immutable input for the preparation service; null strings become empty, so Execute can test the
''' temporary folder with IsNullOrEmpty alone.
''' </summary>
Friend NotInheritable Class ProjectSaveDatabasePreparationRequest

    Public Sub New(originalDatabasePath As String,
                   targetProjectFolder As String,
                   temporaryProjectFolder As String,
                   restoringBackupVersion As Boolean)
        _OriginalDatabasePath = If(originalDatabasePath, String.Empty)
        _TargetProjectFolder = If(targetProjectFolder, String.Empty)
        _TemporaryProjectFolder = If(temporaryProjectFolder, String.Empty)
        _RestoringBackupVersion = restoringBackupVersion
    End Sub

    Public ReadOnly Property OriginalDatabasePath As String
    Public ReadOnly Property TargetProjectFolder As String
    Public ReadOnly Property TemporaryProjectFolder As String
    Public ReadOnly Property RestoringBackupVersion As Boolean

End Class

''' <summary>
''' Output of preparation. TargetDatabasePath is the unprepared combined path, and the two flags
''' report which file operation took place.
''' </summary>
Friend NotInheritable Class ProjectSaveDatabasePreparationResult

    Public Property TargetDatabasePath As String = String.Empty
    Public Property BackupDatabaseRestored As Boolean
    Public Property TemporaryDatabaseMoved As Boolean

End Class

''' <summary>
''' Places ProjectDB.db under the target PRSYS folder before the coordinator opens it, using
''' injected delegates for path preparation and for saving an owned database to a path.
''' </summary>
Friend NotInheritable Class ProjectSaveDatabasePreparationService
    Implements IProjectSaveDatabasePreparationService

    ''' <summary>
    ''' Applied to every path used for journal entries and file I/O, but not to the path stored in
    ''' the result.
    ''' </summary>
    Private ReadOnly prepareFileSystemPath As Func(Of String, String)
    Private ReadOnly saveOwnedDatabase As Func(Of String, String, Boolean)

    Public Sub New(prepareFileSystemPath As Func(Of String, String),
                   saveOwnedDatabase As Func(Of String, String, Boolean))
        If prepareFileSystemPath Is Nothing Then Throw New ArgumentNullException(NameOf(prepareFileSystemPath))
        If saveOwnedDatabase Is Nothing Then Throw New ArgumentNullException(NameOf(saveOwnedDatabase))
        Me.prepareFileSystemPath = prepareFileSystemPath
        Me.saveOwnedDatabase = saveOwnedDatabase
    End Sub

    ''' <summary>
    ''' Builds the target path as TargetProjectFolder\PRSYS\ProjectDB.db, so "C:\P" gives
    ''' "C:\P\PRSYS\ProjectDB.db". It optionally restores a backup, then optionally moves a
    ''' temporary database over the target, registering paths with the compensation journal before
    ''' changing them. The checkpoint runs once after the backup phase and once more before each
    ''' return.
    ''' </summary>
    Public Function Execute(request As ProjectSaveDatabasePreparationRequest,
                            Optional compensationJournal As ProjectSaveCompensationJournal = Nothing,
                            Optional checkpoint As Action = Nothing,
                            Optional diagnosticScope As DossierDiagnosticScope = Nothing) As ProjectSaveDatabasePreparationResult _
        Implements IProjectSaveDatabasePreparationService.Execute
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

        Dim targetPrsysFolder = Path.Combine(request.TargetProjectFolder, "PRSYS")
        Dim result = New ProjectSaveDatabasePreparationResult With {
            .TargetDatabasePath = Path.Combine(targetPrsysFolder, "ProjectDB.db")
        }

        ' The journal records the folder and target file before the save delegate writes them, so
        ' a later rollback can restore them. A False return becomes an IOException, and
        ' BackupDatabaseRestored stays False.
        If request.RestoringBackupVersion Then
            compensationJournal?.ProtectDirectoryCreation(PreparePath(targetPrsysFolder))
            compensationJournal?.ProtectFile(PreparePath(result.TargetDatabasePath))
            RaiseDiagnosticStep(diagnosticScope, "save_database_before_restore_backup.before", "Db=" & result.TargetDatabasePath)
            If Not saveOwnedDatabase.Invoke(request.OriginalDatabasePath, result.TargetDatabasePath) Then
                Throw New IOException("Backup ProjectDB.db could not be restored.")
            End If
            result.BackupDatabaseRestored = True
        End If

        InvokeCheckpoint(checkpoint)

        ' With no temporary folder only the backup phase applies; the checkpoint still runs a
        ' second time here, matching the other return path.
        If String.IsNullOrEmpty(request.TemporaryProjectFolder) Then
            InvokeCheckpoint(checkpoint)
            Return result
        End If

        Dim temporaryDatabasePath = Path.Combine(request.TemporaryProjectFolder, "PRSYS", "ProjectDB.db")
        RaiseDiagnosticStep(
            diagnosticScope,
            "move_temp_project_db.before",
            "Source=" & temporaryDatabasePath & "; Target=" & result.TargetDatabasePath)
        ' All three paths are journaled before the directory is created or any file changes,
        ' including the temporary source that the move deletes.
        compensationJournal?.ProtectDirectoryCreation(PreparePath(targetPrsysFolder))
        compensationJournal?.ProtectFile(PreparePath(temporaryDatabasePath))
        compensationJournal?.ProtectFile(PreparePath(result.TargetDatabasePath))
        Directory.CreateDirectory(PreparePath(targetPrsysFolder))
        PublishTemporaryDatabase(PreparePath(temporaryDatabasePath), PreparePath(result.TargetDatabasePath))
        result.TemporaryDatabaseMoved = True
        InvokeCheckpoint(checkpoint)
        Return result
    End Function

    ''' <summary>
    ''' Copies the source into a uniquely named hidden .tmp file beside the destination, flushed to
    ''' disk, then renames it over the destination with overwrite. A reader therefore sees either
    ''' the old file or the complete new one. The source is deleted only after the rename succeeds.
    ''' </summary>
    Private Shared Sub PublishTemporaryDatabase(sourcePath As String, destinationPath As String)
        Dim publicationPath = Path.Combine(
            Path.GetDirectoryName(destinationPath),
            "." & Path.GetFileName(destinationPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            Using source As New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.Read, 1024 * 1024, FileOptions.SequentialScan)
                ' CreateNew fails rather than overwrite if a file with the random name already
                ' exists.
                Using target As New FileStream(publicationPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1024 * 1024, FileOptions.SequentialScan)
                    source.CopyTo(target, 1024 * 1024)
                    ' Flush(True) pushes data through the operating system buffers to disk before
                    ' the rename.
                    target.Flush(True)
                End Using
            End Using
            File.Move(publicationPath, destinationPath, True)
            ' Cleared so the Finally block does not delete the file that now sits at the
            ' destination.
            publicationPath = String.Empty
            File.Delete(sourcePath)
        Finally
            ' After a failed copy or rename the partial temporary file is removed and the source
            ' is left in place; if only the source delete fails, the destination is already
            ' replaced.
            If Not String.IsNullOrWhiteSpace(publicationPath) AndAlso File.Exists(publicationPath) Then
                File.Delete(publicationPath)
            End If
        End Try
    End Sub

    Private Function PreparePath(pathValue As String) As String
        Return prepareFileSystemPath.Invoke(pathValue)
    End Function

    Private Shared Sub InvokeCheckpoint(checkpoint As Action)
        If checkpoint IsNot Nothing Then checkpoint.Invoke()
    End Sub

    Private Shared Sub RaiseDiagnosticStep(diagnosticScope As DossierDiagnosticScope,
                                           phase As String,
                                           details As String)
        If diagnosticScope IsNot Nothing Then diagnosticScope.Step(phase, details)
    End Sub

End Class

''' <summary>
''' Immutable carrier for an interrupted-save report; null text and message become empty strings,
''' while the three Boolean flags are stored as given.
''' </summary>
Friend NotInheritable Class ProjectSaveInterruptionRequest

    Public Sub New(reportText As String,
                   reportIsErrorState As Boolean,
                   automationMode As Boolean,
                   message As String,
                   finalizeAutomationResult As Boolean)
        _ReportText = If(reportText, String.Empty)
        _ReportIsErrorState = reportIsErrorState
        _AutomationMode = automationMode
        _Message = If(message, String.Empty)
        _FinalizeAutomationResult = finalizeAutomationResult
    End Sub

    Public ReadOnly Property ReportText As String
    Public ReadOnly Property ReportIsErrorState As Boolean
    Public ReadOnly Property AutomationMode As Boolean
    Public ReadOnly Property Message As String
    Public ReadOnly Property FinalizeAutomationResult As Boolean

End Class
