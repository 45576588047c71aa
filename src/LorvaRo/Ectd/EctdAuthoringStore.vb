' Creates and reads the project's eCTD authoring tables in SQLite: applications, the activities
' under them, numbered sequences, the leaves of each sequence, and an audit event log.
' EnsureSchema builds the tables and indexes and the sibling stores' schemas, then installs
' triggers. These triggers make the database itself reject invalid edits: revisions that skip a
' step, status jumps, edits to frozen data, and deletes of sequences or events. ReadSnapshot opens
' ProjectDB.db read-only and loads every table through shared Map functions. The Friend Read
' functions and InsertEvent run on a caller's connection and transaction, so reads, writes and
' audit rows commit together.
Imports System.Globalization
Imports System.Data.SQLite

Namespace Ectd

''' <summary>
''' Owns the authoritative SQLite schema used by project-local eCTD authoring.
''' </summary>
Public NotInheritable Class EctdAuthoringStore

    ''' <summary>
    ''' Table names exposed for other code, and used by TableExists in ReadSnapshot. The SQL in this
    ''' class spells the same names literally, so renaming a table means changing both the constant
    ''' and every statement.
    ''' </summary>
    Public Const ApplicationTableName As String = "EctdAuthoringApplications"
    Public Const ActivityTableName As String = "EctdRegulatoryActivities"
    Public Const SequenceTableName As String = "EctdAuthoringSequences"
    Public Const LeafTableName As String = "EctdAuthoringLeaves"
    Public Const EventTableName As String = "EctdAuthoringEvents"

    ''' <summary>
    ''' Private so the class is never instantiated and is used only through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every statement uses IF NOT EXISTS, so a repeat call adds only missing objects and leaves
    ''' existing rows alone. An existing table is not altered even if its definition here has
    ''' changed. Passing the caller's transaction lets schema creation commit or roll back with the
    ''' caller's other work.
    ''' </summary>
    Public Shared Sub EnsureSchema(connection As SQLiteConnection, Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        ' ApplicationCode is unique without regard to case, so 'ABC' and 'abc' cannot both be
        ' stored. Revision starts at 1 and the CHECK keeps it at 1 or above.
        Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdAuthoringApplications (
    ApplicationId TEXT NOT NULL PRIMARY KEY,
    ApplicationCode TEXT NOT NULL COLLATE NOCASE UNIQUE,
    Title TEXT NOT NULL DEFAULT '',
    Revision INTEGER NOT NULL DEFAULT 1 CHECK (Revision >= 1),
    CreatedAtUtc TEXT NOT NULL,
    UpdatedAtUtc TEXT NOT NULL
);")

        ' ActivityCode is unique only within one application and compares case-insensitively, so
        ' the same code may appear under different applications.
        Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdRegulatoryActivities (
    ActivityId TEXT NOT NULL PRIMARY KEY,
    ApplicationId TEXT NOT NULL,
    ActivityCode TEXT NOT NULL COLLATE NOCASE,
    Title TEXT NOT NULL DEFAULT '',
    Revision INTEGER NOT NULL DEFAULT 1 CHECK (Revision >= 1),
    CreatedAtUtc TEXT NOT NULL,
    UpdatedAtUtc TEXT NOT NULL,
    UNIQUE (ApplicationId, ActivityCode),
    FOREIGN KEY (ApplicationId) REFERENCES EctdAuthoringApplications(ApplicationId)
);")

        ' Artifact receipt is coherent for every state.
        ' Zero-padded canonical four-digit sequence numbers.
        Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdAuthoringSequences (
    SequenceId TEXT NOT NULL PRIMARY KEY,
    ActivityId TEXT NOT NULL,
    SequenceNumber TEXT NOT NULL COLLATE BINARY UNIQUE
        CHECK (length(SequenceNumber) = 4 AND SequenceNumber NOT GLOB '*[^0-9]*'),
    Status TEXT NOT NULL CHECK (Status IN
        ('Draft','Frozen','Published','Submitted','Accepted','Rejected')),
    SubmissionType TEXT NOT NULL DEFAULT '',
    SubmissionUnitType TEXT NOT NULL DEFAULT '',
    Description TEXT NOT NULL DEFAULT '',
    Revision INTEGER NOT NULL DEFAULT 1 CHECK (Revision >= 1),
    ArtifactRelativePath TEXT NOT NULL DEFAULT '',
    ArtifactSha256 TEXT NOT NULL DEFAULT '',
    ArtifactSize INTEGER NOT NULL DEFAULT 0 CHECK (ArtifactSize >= 0),
    CreatedAtUtc TEXT NOT NULL,
    UpdatedAtUtc TEXT NOT NULL,
    FrozenAtUtc TEXT NULL,
    PublishedAtUtc TEXT NULL,
    SubmittedAtUtc TEXT NULL,
    DecidedAtUtc TEXT NULL,
    CHECK (
        (Status IN ('Draft','Frozen') AND ArtifactRelativePath='' AND ArtifactSha256='' AND ArtifactSize=0)
        OR
        (Status IN ('Published','Submitted','Accepted','Rejected') AND
         ArtifactRelativePath<>'' AND length(ArtifactSha256)=64 AND
         ArtifactSha256 NOT GLOB '*[^0-9a-fA-F]*')
    ),
    CHECK (ArtifactRelativePath='' OR (
        substr(ArtifactRelativePath,1,1)<>'/' AND
        instr(ArtifactRelativePath,'\')=0 AND instr(ArtifactRelativePath,':')=0 AND
        ArtifactRelativePath NOT LIKE '../%' AND ArtifactRelativePath NOT LIKE '%/../%' AND
        ArtifactRelativePath NOT LIKE '%/..' AND ArtifactRelativePath NOT LIKE './%' AND
        ArtifactRelativePath NOT LIKE '%/./%' AND ArtifactRelativePath NOT LIKE '%/.'
    )),
    FOREIGN KEY (ActivityId) REFERENCES EctdRegulatoryActivities(ActivityId)
);")

        ' This partial unique index covers only rows with Status='Draft', so each activity holds
        ' at most one Draft at a time while any number of Frozen or later sequences coexist. The
        ' table above keeps SequenceNumber unique across all activities and exactly four digits:
        ' '0007' passes its CHECK, while '7' or '00a7' fails.
        Execute(connection, transaction, "
CREATE UNIQUE INDEX IF NOT EXISTS UX_EctdAuthoringSequences_ActivityDraft
ON EctdAuthoringSequences(ActivityId) WHERE Status='Draft';")

        ' LEAVES: internal canonical identity
        ' (sequence + sourceXmlVirtualPath + leaf/@ID).
        ' New Document has no prior target.
        ' Replace/Delete/Append target the prior identity.
        ' Delete does not reference a new payload.
        ' Source identity must be a relative path.
        Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdAuthoringLeaves (
    LeafRecordId TEXT NOT NULL PRIMARY KEY,
    SequenceId TEXT NOT NULL,
    SourceXmlVirtualPath TEXT NOT NULL,
    LeafId TEXT NOT NULL,
    BackboneRole TEXT NOT NULL,
    SectionPath TEXT NOT NULL DEFAULT '',
    Title TEXT NOT NULL DEFAULT '',
    Operation TEXT NOT NULL CHECK (Operation IN
        ('NewDocument','ReplaceDocument','DeleteDocument','AppendDocument')),
    TargetSourceXmlVirtualPath TEXT NOT NULL DEFAULT '',
    TargetLeafId TEXT NOT NULL DEFAULT '',
    DocumentRelativePath TEXT NOT NULL DEFAULT '',
    DocumentSha256 TEXT NOT NULL DEFAULT '',
    DocumentSize INTEGER NOT NULL DEFAULT 0 CHECK (DocumentSize >= 0),
    Revision INTEGER NOT NULL DEFAULT 1 CHECK (Revision >= 1),
    CreatedAtUtc TEXT NOT NULL,
    UpdatedAtUtc TEXT NOT NULL,
    UNIQUE (SequenceId, SourceXmlVirtualPath, LeafId),
    CHECK (
        (Operation='NewDocument' AND TargetSourceXmlVirtualPath='' AND TargetLeafId='')
        OR
        (Operation<>'NewDocument' AND TargetSourceXmlVirtualPath<>'' AND TargetLeafId<>'')
    ),
    CHECK (
        (Operation='DeleteDocument' AND DocumentRelativePath='' AND DocumentSha256='' AND DocumentSize=0)
        OR
        (Operation<>'DeleteDocument' AND DocumentRelativePath<>'' AND
         length(DocumentSha256)=64 AND DocumentSha256 NOT GLOB '*[^0-9a-fA-F]*')
    ),
    CHECK (
        SourceXmlVirtualPath<>'' AND substr(SourceXmlVirtualPath,1,1)<>'/' AND
        instr(SourceXmlVirtualPath,'\')=0 AND instr(SourceXmlVirtualPath,':')=0 AND
        SourceXmlVirtualPath NOT LIKE '../%' AND SourceXmlVirtualPath NOT LIKE '%/../%'
    ),
    CHECK (BackboneRole<>'' AND BackboneRole NOT GLOB '*[^0-9A-Za-z._-]*'),
    CHECK (DocumentRelativePath='' OR (
        substr(DocumentRelativePath,1,1)<>'/' AND
        instr(DocumentRelativePath,'\')=0 AND instr(DocumentRelativePath,':')=0 AND
        DocumentRelativePath NOT LIKE '../%' AND DocumentRelativePath NOT LIKE '%/../%'
    )),
    FOREIGN KEY (SequenceId) REFERENCES EctdAuthoringSequences(SequenceId)
);")

        ' Indexes leaves by sequence for the per-sequence lookups made by the leaf triggers and
        ' the freeze checks. In the leaf table above, a DeleteDocument row must name a target but
        ' carry no document, and a NewDocument row the reverse. Replace and Append rows carry
        ' both, and any document hash must be exactly 64 hex characters.
        Execute(connection, transaction, "
CREATE INDEX IF NOT EXISTS IX_EctdAuthoringLeaves_SequenceId
ON EctdAuthoringLeaves(SequenceId);")

        ' Regulatory audit record for every meaningful state change.
        Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdAuthoringEvents (
    EventId INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
    TimestampUtc TEXT NOT NULL,
    EntityType TEXT NOT NULL,
    EntityId TEXT NOT NULL,
    Action TEXT NOT NULL,
    OldStatus TEXT NOT NULL DEFAULT '',
    NewStatus TEXT NOT NULL DEFAULT '',
    OperationId TEXT NOT NULL DEFAULT '',
    MetadataJson TEXT NOT NULL DEFAULT '{}'
);")

        ' The pack binding, EU Module 1 draft and imported lifecycle binding stores get this same
        ' connection and transaction, so their tables are created in the same unit of work.
        EctdRegulatoryPackBindingStore.EnsureSchema(connection, transaction)
        EctdEuModule1DraftStore.EnsureSchema(connection, transaction)
        EctdImportedLifecycleBindingStore.EnsureSchema(connection, transaction)
        ' Triggers come last because several of them read the pack binding, pack snapshot and EU
        ' Module 1 draft tables set up just above, as well as the authoring tables.
        CreateTriggers(connection, transaction)
    End Sub

    ''' <summary>
    ''' Loads every authoring row into an in-memory snapshot, opening the project database read-only
    ''' so this call cannot change it. Path errors and a missing database file raise their own coded
    ''' EctdAuthoringException before any connection is opened.
    ''' </summary>
    Public Shared Function ReadSnapshot(projectFolder As String) As EctdAuthoringSnapshot
        Dim databasePath As String = ResolveDatabasePath(projectFolder)
        ' Checked up front so a missing database gets PROJECT_DATABASE_MISSING rather than the
        ' generic read failure below.
        If Not IO.File.Exists(databasePath) Then
            Throw New EctdAuthoringException("PROJECT_DATABASE_MISSING",
                "PRSYS/ProjectDB.db was not found.", Nothing, Nothing, Nothing)
        End If

        Try
            ' A path beginning with a backslash, such as a network share path, gets one extra
            ' leading backslash before it goes into the data source. Other paths pass through
            ' unchanged.
            Using connection As New SQLiteConnection(
                (New SQLiteConnectionStringBuilder With {.DataSource = If(databasePath.StartsWith("\"), "\", "") & databasePath}).ToString() & ";Version=3;Read Only=True;")
                connection.Open()
                ' Supports ReadSnapshot before EnsureSchema.
                If Not TableExists(connection, ApplicationTableName) Then
                    ' If the applications table does not exist yet, the result is an empty
                    ' snapshot rather than an error. Only that table is checked; if it exists and
                    ' another read hits a missing table, the failure surfaces as
                    ' AUTHORING_DATABASE_READ_FAILED.
                    Return New EctdAuthoringSnapshot(
                        Array.Empty(Of EctdAuthoringApplication)(),
                        Array.Empty(Of EctdRegulatoryActivity)(),
                        Array.Empty(Of EctdAuthoringSequence)(),
                        Array.Empty(Of EctdAuthoringLeaf)(),
                        Array.Empty(Of EctdAuthoringEvent)(),
                        Array.Empty(Of EctdImportedLifecycleBinding)())
                End If
                ' The six reads run one after another on the same connection. Each has its own
                ' fixed ORDER BY, so repeated snapshots of unchanged data list rows in the same
                ' order.
                Return New EctdAuthoringSnapshot(
                    ReadApplications(connection),
                    ReadActivities(connection),
                    ReadSequences(connection),
                    ReadLeaves(connection),
                    ReadEvents(connection),
                    EctdImportedLifecycleBindingStore.ReadAll(connection))
            End Using
        Catch ex As EctdAuthoringException
            ' Rethrown as is, so coded errors raised inside the block keep their code instead of
            ' being wrapped by the general handler below.
            Throw
        Catch ex As Exception
            ' Any other failure, such as an unreadable file or a missing table, becomes one coded
            ' error with the original exception attached as inner.
            Throw New EctdAuthoringException("AUTHORING_DATABASE_READ_FAILED",
                "The eCTD authoring data could not be read.", Nothing, Nothing, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this id. The caller's transaction is given to the command,
    ''' so the read sees rows that transaction has written but not yet committed; the next three
    ''' lookups work the same way.
    ''' </summary>
    Friend Shared Function ReadApplication(connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            applicationId As String) As EctdAuthoringApplication
        Using command As New SQLiteCommand(
            "SELECT * FROM EctdAuthoringApplications WHERE ApplicationId=@Id;", connection, transaction)
            command.Parameters.AddWithValue("@Id", applicationId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return MapApplication(reader)
            End Using
        End Using
    End Function

    Friend Shared Function ReadActivity(connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            activityId As String) As EctdRegulatoryActivity
        Using command As New SQLiteCommand(
            "SELECT * FROM EctdRegulatoryActivities WHERE ActivityId=@Id;", connection, transaction)
            command.Parameters.AddWithValue("@Id", activityId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return MapActivity(reader)
            End Using
        End Using
    End Function

    Friend Shared Function ReadSequence(connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            sequenceId As String) As EctdAuthoringSequence
        Using command As New SQLiteCommand(
            "SELECT * FROM EctdAuthoringSequences WHERE SequenceId=@Id;", connection, transaction)
            command.Parameters.AddWithValue("@Id", sequenceId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return MapSequence(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Finds the closest earlier sequence in the same application, across all its activities, that
    ''' has a row in EctdEuModule1Drafts, whatever its status. Returns Nothing when the given id is
    ''' unknown or no such earlier sequence exists.
    ''' </summary>
    Friend Shared Function ReadNearestPriorEuModule1Sequence(connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            sequenceId As String) As EctdAuthoringSequence
        ' Numbers are compared as text with BINARY collation. This matches numeric order only
        ' because the table CHECK forces four zero-padded digits, so '0009' < '0010' holds. DESC
        ' with LIMIT 1 picks the highest candidate: for current '0012' with draft rows on '0005'
        ' and '0010', '0010' is returned.
        Using command As New SQLiteCommand("
SELECT previous.*
FROM EctdAuthoringSequences current
JOIN EctdRegulatoryActivities currentActivity
  ON currentActivity.ActivityId=current.ActivityId
JOIN EctdAuthoringSequences previous
  ON previous.SequenceId<>current.SequenceId
JOIN EctdRegulatoryActivities previousActivity
  ON previousActivity.ActivityId=previous.ActivityId
JOIN EctdEuModule1Drafts draft
  ON draft.SequenceId=previous.SequenceId
WHERE current.SequenceId=@SequenceId
  AND previousActivity.ApplicationId=currentActivity.ApplicationId
  AND previous.SequenceNumber COLLATE BINARY<current.SequenceNumber COLLATE BINARY
ORDER BY previous.SequenceNumber DESC
LIMIT 1;", connection, transaction)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return MapSequence(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same search as ReadNearestPriorEuModule1Sequence, except the earlier sequence must itself be
    ''' in Draft status instead of having an EU Module 1 draft row. The partial index allows one
    ''' Draft per activity, so Drafts in several activities of one application can all be
    ''' candidates; the highest number below the current one wins.
    ''' </summary>
    Friend Shared Function ReadNearestPriorDraftSequence(connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            sequenceId As String) As EctdAuthoringSequence
        Using command As New SQLiteCommand("
SELECT previous.*
FROM EctdAuthoringSequences current
JOIN EctdRegulatoryActivities currentActivity
  ON currentActivity.ActivityId=current.ActivityId
JOIN EctdAuthoringSequences previous
  ON previous.SequenceId<>current.SequenceId
JOIN EctdRegulatoryActivities previousActivity
  ON previousActivity.ActivityId=previous.ActivityId
WHERE current.SequenceId=@SequenceId
  AND previousActivity.ApplicationId=currentActivity.ApplicationId
  AND previous.SequenceNumber COLLATE BINARY<current.SequenceNumber COLLATE BINARY
  AND previous.Status='Draft'
ORDER BY previous.SequenceNumber DESC
LIMIT 1;", connection, transaction)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return MapSequence(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Looks up one leaf by its record id, not by the canonical sequence, source path and leaf id
    ''' identity. Returns Nothing when absent.
    ''' </summary>
    Friend Shared Function ReadLeaf(connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            leafRecordId As String) As EctdAuthoringLeaf
        Using command As New SQLiteCommand(
            "SELECT * FROM EctdAuthoringLeaves WHERE LeafRecordId=@Id;", connection, transaction)
            command.Parameters.AddWithValue("@Id", leafRecordId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return MapLeaf(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Appends one audit row inside the caller's transaction, so the event commits or rolls back
    ''' with the change it records. EventId comes from AUTOINCREMENT, and the append-only triggers
    ''' reject any later edit or delete of the row.
    ''' </summary>
    Friend Shared Sub InsertEvent(connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            timestampUtc As DateTimeOffset,
            entityType As String,
            entityId As String,
            action As String,
            oldStatus As String,
            newStatus As String,
            operationId As String,
            metadataJson As String)
        Using command As New SQLiteCommand("
INSERT INTO EctdAuthoringEvents
    (TimestampUtc, EntityType, EntityId, Action, OldStatus, NewStatus, OperationId, MetadataJson)
VALUES
    (@TimestampUtc, @EntityType, @EntityId, @Action, @OldStatus, @NewStatus, @OperationId, @MetadataJson);",
            connection, transaction)
            ' The round-trip 'O' format keeps the offset and full precision, and it is what
            ' ParseTimestamp reads back with RoundtripKind.
            command.Parameters.AddWithValue("@TimestampUtc", timestampUtc.ToString("O", CultureInfo.InvariantCulture))
            command.Parameters.AddWithValue("@EntityType", entityType)
            command.Parameters.AddWithValue("@EntityId", entityId)
            command.Parameters.AddWithValue("@Action", action)
            ' Null optional values become the same empty text, and '{}' for metadata, that the
            ' column defaults use, so stored rows match those written with the defaults.
            command.Parameters.AddWithValue("@OldStatus", If(oldStatus, String.Empty))
            command.Parameters.AddWithValue("@NewStatus", If(newStatus, String.Empty))
            command.Parameters.AddWithValue("@OperationId", If(operationId, String.Empty))
            command.Parameters.AddWithValue("@MetadataJson", If(metadataJson, "{}"))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Declares the triggers that hold the authoring rules inside the database, so every writer
    ''' through this schema gets the same checks. Each aborts with RAISE(ABORT, code), and the code
    ''' text becomes the SQLite error message. The abort undoes only the current statement and
    ''' leaves any open transaction to the caller.
    ''' </summary>
    Private Shared Sub CreateTriggers(connection As SQLiteConnection, transaction As SQLiteTransaction)
        ' Application and Activity revisions advance by exactly +1 and identity
        ' cannot change across optimistic updates.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringApplications_Revision
BEFORE UPDATE ON EctdAuthoringApplications
WHEN NEW.ApplicationId<>OLD.ApplicationId OR NEW.Revision<>OLD.Revision+1
BEGIN
    SELECT RAISE(ABORT, 'ECTD_AUTHORING_REVISION_CONFLICT');
END;")

        ' Besides the revision step, an update cannot move an activity to another application.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdRegulatoryActivities_Revision
BEFORE UPDATE ON EctdRegulatoryActivities
WHEN NEW.ActivityId<>OLD.ActivityId OR NEW.ApplicationId<>OLD.ApplicationId OR
     NEW.Revision<>OLD.Revision+1
BEGIN
    SELECT RAISE(ABORT, 'ECTD_AUTHORING_REVISION_CONFLICT');
END;")

        ' The imported and authored dossiers share the whole dossier sequence-number domain.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_ImportedConflict_Insert
BEFORE INSERT ON EctdAuthoringSequences
WHEN EXISTS (SELECT 1 FROM EctdSequences WHERE SequenceNumber=NEW.SequenceNumber)
BEGIN
    SELECT RAISE(ABORT, 'ECTD_SEQUENCE_NUMBER_CONFLICT_IMPORTED');
END;")

        ' Mirror of the previous trigger, on the imported sequence table: an imported number
        ' already reserved by an authored sequence is refused. The check therefore holds whichever
        ' side inserts second.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdSequences_AuthoringConflict_Insert
BEFORE INSERT ON EctdSequences
WHEN EXISTS (
    SELECT 1 FROM EctdAuthoringSequences
    WHERE SequenceNumber=NEW.SequenceNumber
)
BEGIN
    SELECT RAISE(ABORT, 'ECTD_SEQUENCE_NUMBER_CONFLICT_AUTHORED');
END;")

        ' A sequence's id, activity, number and creation time are fixed once inserted. Together
        ' with the no-delete trigger, this keeps a reserved number with its activity.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_ImmutableIdentity
BEFORE UPDATE ON EctdAuthoringSequences
WHEN NEW.SequenceId<>OLD.SequenceId OR NEW.ActivityId<>OLD.ActivityId OR
     NEW.SequenceNumber<>OLD.SequenceNumber OR NEW.CreatedAtUtc<>OLD.CreatedAtUtc
BEGIN
    SELECT RAISE(ABORT, 'ECTD_SEQUENCE_IDENTITY_IMMUTABLE');
END;")

        ' This is optimistic concurrency. A writer that read Revision 3 must write 4. If another
        ' writer has already moved the row to 4, the stale update still writes 4, which is not
        ' OLD.Revision+1 (5), so it aborts.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_Revision
BEFORE UPDATE ON EctdAuthoringSequences
WHEN NEW.Revision<>OLD.Revision+1
BEGIN
    SELECT RAISE(ABORT, 'ECTD_AUTHORING_REVISION_CONFLICT');
END;")

        ' Submission type, unit type and description can change only while the row being updated
        ' is Draft. The Draft-to-Frozen update itself may still change them, since its OLD.Status
        ' is Draft.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_DraftMetadata
BEFORE UPDATE ON EctdAuthoringSequences
WHEN OLD.Status<>'Draft' AND
     (NEW.SubmissionType<>OLD.SubmissionType OR
      NEW.SubmissionUnitType<>OLD.SubmissionUnitType OR
      NEW.Description<>OLD.Description)
BEGIN
    SELECT RAISE(ABORT, 'ECTD_SEQUENCE_METADATA_IMMUTABLE');
END;")

        ' Fires whenever Status appears in the UPDATE's SET list, even with an unchanged value, so
        ' setting Draft to Draft also aborts. The only path is Draft, Frozen, Published,
        ' Submitted, then Accepted or Rejected; nothing moves backwards or skips a step.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_StatusTransition
BEFORE UPDATE OF Status ON EctdAuthoringSequences
WHEN NOT (
    (OLD.Status='Draft' AND NEW.Status='Frozen') OR
    (OLD.Status='Frozen' AND NEW.Status='Published') OR
    (OLD.Status='Published' AND NEW.Status='Submitted') OR
    (OLD.Status='Submitted' AND NEW.Status IN ('Accepted','Rejected'))
)
BEGIN
    SELECT RAISE(ABORT, 'ECTD_SEQUENCE_TRANSITION_INVALID');
END;")

        ' On freeze, a sequence holding any leaf with role 'regional-module-1' must be bound to a
        ' pack snapshot whose ProfileId is 'ectd-eu-3.2.2-m1-3.1.1'. Sequences without such leaves
        ' are not affected.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_RegionalProfile
BEFORE UPDATE OF Status ON EctdAuthoringSequences
WHEN OLD.Status='Draft' AND NEW.Status='Frozen'
  AND EXISTS (
      SELECT 1 FROM EctdAuthoringLeaves l
      WHERE l.SequenceId=OLD.SequenceId AND l.BackboneRole='regional-module-1'
  )
  AND NOT EXISTS (
      SELECT 1
      FROM EctdAuthoringSequencePackBindings b
      JOIN EctdRegulatoryPackSnapshots p ON p.ManifestSha256=b.ManifestSha256
      WHERE b.SequenceId=OLD.SequenceId AND p.ProfileId='ectd-eu-3.2.2-m1-3.1.1'
  )
BEGIN
    SELECT RAISE(ABORT, 'ECTD_REGIONAL_MODULE1_PROFILE_UNSUPPORTED');
END;")

        ' A Draft that claims the regional profile can freeze only while linked
        ' to the exact binding/pack/draft revisions validated by the preflight.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_EuModule1Preflight
BEFORE UPDATE OF Status ON EctdAuthoringSequences
WHEN OLD.Status='Draft' AND NEW.Status='Frozen'
  AND EXISTS (
      SELECT 1 FROM EctdAuthoringLeaves l
      WHERE l.SequenceId=OLD.SequenceId AND l.BackboneRole='regional-module-1'
  )
  AND EXISTS (
      SELECT 1
      FROM EctdAuthoringSequencePackBindings b
      JOIN EctdRegulatoryPackSnapshots p ON p.ManifestSha256=b.ManifestSha256
      WHERE b.SequenceId=OLD.SequenceId AND p.ProfileId='ectd-eu-3.2.2-m1-3.1.1'
  )
  AND NOT EXISTS (
      SELECT 1
      FROM EctdEuModule1Drafts d
      JOIN EctdAuthoringSequencePackBindings b ON b.SequenceId=d.SequenceId
      WHERE d.SequenceId=OLD.SequenceId
        AND d.ValidatedAtUtc IS NOT NULL
        AND d.ValidatedPackManifestSha256=b.ManifestSha256
        AND d.ValidatedBindingRevision=b.Revision
        AND d.ValidatedSequenceRevision=OLD.Revision
  )
BEGIN
    SELECT RAISE(ABORT, 'ECTD_EU_MODULE1_PREFLIGHT_REQUIRED');
END;")

        ' Artifact columns can change only in the Frozen-to-Published update. The table CHECK
        ' demands empty artifact fields for Draft and Frozen and filled ones from Published on.
        ' That publish update must therefore write the path, a 64-hex hash and the size in the
        ' same statement as the status change.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_ArtifactImmutable
BEFORE UPDATE ON EctdAuthoringSequences
WHEN NOT (OLD.Status='Frozen' AND NEW.Status='Published') AND
     (NEW.ArtifactRelativePath<>OLD.ArtifactRelativePath OR
      NEW.ArtifactSha256<>OLD.ArtifactSha256 OR
      NEW.ArtifactSize<>OLD.ArtifactSize)
BEGIN
    SELECT RAISE(ABORT, 'ECTD_ARTIFACT_RECEIPT_IMMUTABLE');
END;")

        ' Publishing a number above zero needs its predecessor already published. printf('%04d',
        ' 12-1) turns '0012' into '0011', which must exist in the imported table or as an authored
        ' sequence at Published or later. '0000' is exempt because its cast gives 0.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_PreviousPublished
BEFORE UPDATE OF Status ON EctdAuthoringSequences
WHEN OLD.Status='Frozen' AND NEW.Status='Published' AND
     CAST(NEW.SequenceNumber AS INTEGER)>0 AND
     NOT EXISTS (
         SELECT 1 FROM EctdSequences
         WHERE SequenceNumber=printf('%04d', CAST(NEW.SequenceNumber AS INTEGER)-1)
     ) AND
     NOT EXISTS (
         SELECT 1 FROM EctdAuthoringSequences
         WHERE SequenceNumber=printf('%04d', CAST(NEW.SequenceNumber AS INTEGER)-1)
           AND Status IN ('Published','Submitted','Accepted','Rejected')
     )
BEGIN
    SELECT RAISE(ABORT, 'ECTD_PREVIOUS_SEQUENCE_NOT_PUBLISHED');
END;")

        ' Authored sequences are never deleted, so a reserved number cannot be freed and reused.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequences_NoDelete
BEFORE DELETE ON EctdAuthoringSequences
BEGIN
    SELECT RAISE(ABORT, 'ECTD_SEQUENCE_RESERVATION_IMMUTABLE');
END;")

        ' Leaf changes are allowed only while the sequence is Draft. Every leaf
        ' update advances exactly one revision.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringLeaves_InsertDraftOnly
BEFORE INSERT ON EctdAuthoringLeaves
WHEN COALESCE((SELECT Status FROM EctdAuthoringSequences WHERE SequenceId=NEW.SequenceId),'')<>'Draft'
BEGIN
    SELECT RAISE(ABORT, 'ECTD_LEAVES_DRAFT_ONLY');
END;")

        ' The status lookup uses OLD.SequenceId, which the identity trigger below keeps equal to
        ' NEW.SequenceId. COALESCE to '' makes a leaf whose sequence row is missing fail as well.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringLeaves_UpdateDraftOnly
BEFORE UPDATE ON EctdAuthoringLeaves
WHEN COALESCE((SELECT Status FROM EctdAuthoringSequences WHERE SequenceId=OLD.SequenceId),'')<>'Draft'
BEGIN
    SELECT RAISE(ABORT, 'ECTD_LEAVES_DRAFT_ONLY');
END;")

        ' Deletes are checked the same way, so a leaf can be removed only while its sequence is
        ' Draft.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringLeaves_DeleteDraftOnly
BEFORE DELETE ON EctdAuthoringLeaves
WHEN COALESCE((SELECT Status FROM EctdAuthoringSequences WHERE SequenceId=OLD.SequenceId),'')<>'Draft'
BEGIN
    SELECT RAISE(ABORT, 'ECTD_LEAVES_DRAFT_ONLY');
END;")

        ' A leaf cannot move to another sequence or change its record id or creation time. Its
        ' revision check works as in the sequence trigger, and a stale writer gets the same
        ' conflict code.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringLeaves_IdentityAndRevision
BEFORE UPDATE ON EctdAuthoringLeaves
WHEN NEW.LeafRecordId<>OLD.LeafRecordId OR NEW.SequenceId<>OLD.SequenceId OR
     NEW.CreatedAtUtc<>OLD.CreatedAtUtc OR NEW.Revision<>OLD.Revision+1
BEGIN
    SELECT RAISE(ABORT, 'ECTD_AUTHORING_REVISION_CONFLICT');
END;")

        ' Events are append-only audit facts.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringEvents_AppendOnlyUpdate
BEFORE UPDATE ON EctdAuthoringEvents
BEGIN
    SELECT RAISE(ABORT, 'ECTD_AUTHORING_EVENT_APPEND_ONLY');
END;")

        ' Together with the update trigger, event rows can only be inserted, so EventId order is
        ' the order in which events were written.
        Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringEvents_AppendOnlyDelete
BEFORE DELETE ON EctdAuthoringEvents
BEGIN
    SELECT RAISE(ABORT, 'ECTD_AUTHORING_EVENT_APPEND_ONLY');
END;")

    End Sub

    ''' <summary>
    ''' Ordered by code, then id, so applications are listed deterministically. Codes sort
    ''' case-insensitively through the column's NOCASE collation.
    ''' </summary>
    Private Shared Function ReadApplications(connection As SQLiteConnection) As List(Of EctdAuthoringApplication)
        Dim result As New List(Of EctdAuthoringApplication)()
        Using command As New SQLiteCommand(
            "SELECT * FROM EctdAuthoringApplications ORDER BY ApplicationCode, ApplicationId;", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result.Add(MapApplication(reader))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Activities are grouped by application, then ordered by their case-insensitive code.
    ''' </summary>
    Private Shared Function ReadActivities(connection As SQLiteConnection) As List(Of EctdRegulatoryActivity)
        Dim result As New List(Of EctdRegulatoryActivity)()
        Using command As New SQLiteCommand(
            "SELECT * FROM EctdRegulatoryActivities ORDER BY ApplicationId, ActivityCode, ActivityId;", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result.Add(MapActivity(reader))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Ordered by SequenceNumber alone, which is unique and zero-padded, so the list is in numeric
    ''' order across all applications.
    ''' </summary>
    Private Shared Function ReadSequences(connection As SQLiteConnection) As List(Of EctdAuthoringSequence)
        Dim result As New List(Of EctdAuthoringSequence)()
        Using command As New SQLiteCommand(
            "SELECT * FROM EctdAuthoringSequences ORDER BY SequenceNumber;", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result.Add(MapSequence(reader))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Grouped by sequence id, then ordered by source path and leaf id, which together are unique
    ''' within a sequence.
    ''' </summary>
    Private Shared Function ReadLeaves(connection As SQLiteConnection) As List(Of EctdAuthoringLeaf)
        Dim result As New List(Of EctdAuthoringLeaf)()
        Using command As New SQLiteCommand(
            "SELECT * FROM EctdAuthoringLeaves ORDER BY SequenceId, SourceXmlVirtualPath, LeafId;", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result.Add(MapLeaf(reader))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Events are mapped inline rather than through a Map function; ordering by EventId gives write
    ''' order.
    ''' </summary>
    Private Shared Function ReadEvents(connection As SQLiteConnection) As List(Of EctdAuthoringEvent)
        Dim result As New List(Of EctdAuthoringEvent)()
        Using command As New SQLiteCommand("SELECT * FROM EctdAuthoringEvents ORDER BY EventId;", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result.Add(New EctdAuthoringEvent() With {
                        .EventId = Convert.ToInt64(reader("EventId"), CultureInfo.InvariantCulture),
                        .TimestampUtc = ParseTimestamp(reader("TimestampUtc")),
                        .EntityType = TextValue(reader("EntityType")),
                        .EntityId = TextValue(reader("EntityId")),
                        .Action = TextValue(reader("Action")),
                        .OldStatus = TextValue(reader("OldStatus")),
                        .NewStatus = TextValue(reader("NewStatus")),
                        .OperationId = TextValue(reader("OperationId")),
                        .MetadataJson = TextValue(reader("MetadataJson"))
                    })
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Shared by ReadApplication and ReadApplications, so single and bulk reads build identical
    ''' objects. Text columns pass through TextValue and timestamps through ParseTimestamp.
    ''' </summary>
    Private Shared Function MapApplication(reader As SQLiteDataReader) As EctdAuthoringApplication
        Return New EctdAuthoringApplication() With {
            .ApplicationId = TextValue(reader("ApplicationId")),
            .ApplicationCode = TextValue(reader("ApplicationCode")),
            .Title = TextValue(reader("Title")),
            .Revision = Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
            .CreatedAtUtc = ParseTimestamp(reader("CreatedAtUtc")),
            .UpdatedAtUtc = ParseTimestamp(reader("UpdatedAtUtc"))
        }
    End Function

    Private Shared Function MapActivity(reader As SQLiteDataReader) As EctdRegulatoryActivity
        Return New EctdRegulatoryActivity() With {
            .ActivityId = TextValue(reader("ActivityId")),
            .ApplicationId = TextValue(reader("ApplicationId")),
            .ActivityCode = TextValue(reader("ActivityCode")),
            .Title = TextValue(reader("Title")),
            .Revision = Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
            .CreatedAtUtc = ParseTimestamp(reader("CreatedAtUtc")),
            .UpdatedAtUtc = ParseTimestamp(reader("UpdatedAtUtc"))
        }
    End Function

    ''' <summary>
    ''' Used by the single, prior-sequence and bulk reads alike. A Status text that is not an enum
    ''' name falls back to Draft instead of failing the read; the table CHECK normally limits Status
    ''' to the six names.
    ''' </summary>
    Private Shared Function MapSequence(reader As SQLiteDataReader) As EctdAuthoringSequence
        Dim status As EctdAuthoringSequenceStatus
        If Not [Enum].TryParse(TextValue(reader("Status")), status) Then
            status = EctdAuthoringSequenceStatus.Draft
        End If

        Dim artifact As EctdArtifactReceipt = Nothing
        Dim artifactPath As String = TextValue(reader("ArtifactRelativePath"))
        ' A receipt exists only when the path is non-empty, which the table CHECK ties to
        ' Published or later. Draft and Frozen sequences get Nothing.
        If artifactPath <> String.Empty Then
            artifact = New EctdArtifactReceipt() With {
                .ProjectRelativePath = artifactPath,
                .Sha256 = TextValue(reader("ArtifactSha256")),
                .Size = Convert.ToInt64(reader("ArtifactSize"), CultureInfo.InvariantCulture)
            }
        End If

        Return New EctdAuthoringSequence() With {
            .SequenceId = TextValue(reader("SequenceId")),
            .ActivityId = TextValue(reader("ActivityId")),
            .SequenceNumber = TextValue(reader("SequenceNumber")),
            .Status = status,
            .SubmissionType = TextValue(reader("SubmissionType")),
            .SubmissionUnitType = TextValue(reader("SubmissionUnitType")),
            .Description = TextValue(reader("Description")),
            .Revision = Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
            .Artifact = artifact,
            .CreatedAtUtc = ParseTimestamp(reader("CreatedAtUtc")),
            .UpdatedAtUtc = ParseTimestamp(reader("UpdatedAtUtc")),
            .FrozenAtUtc = ParseOptionalTimestamp(reader("FrozenAtUtc")),
            .PublishedAtUtc = ParseOptionalTimestamp(reader("PublishedAtUtc")),
            .SubmittedAtUtc = ParseOptionalTimestamp(reader("SubmittedAtUtc")),
            .DecidedAtUtc = ParseOptionalTimestamp(reader("DecidedAtUtc"))
        }
    End Function

    ''' <summary>
    ''' Unrecognised Operation text maps to Unknown. Following the leaf table's CHECKs, Target is
    ''' Nothing for NewDocument rows and Document is Nothing for DeleteDocument rows.
    ''' </summary>
    Private Shared Function MapLeaf(reader As SQLiteDataReader) As EctdAuthoringLeaf
        Dim operation As EctdLeafOperation
        If Not [Enum].TryParse(TextValue(reader("Operation")), operation) Then
            operation = EctdLeafOperation.Unknown
        End If

        Dim target As EctdAuthoringLeafTargetIdentity = Nothing
        Dim targetPath As String = TextValue(reader("TargetSourceXmlVirtualPath"))
        If targetPath <> String.Empty Then
            target = New EctdAuthoringLeafTargetIdentity() With {
                .SourceXmlVirtualPath = targetPath,
                .LeafId = TextValue(reader("TargetLeafId"))
            }
        End If

        Dim document As EctdAuthoringDocumentReference = Nothing
        Dim documentPath As String = TextValue(reader("DocumentRelativePath"))
        If documentPath <> String.Empty Then
            document = New EctdAuthoringDocumentReference() With {
                .ProjectRelativePath = documentPath,
                .Sha256 = TextValue(reader("DocumentSha256")),
                .Size = Convert.ToInt64(reader("DocumentSize"), CultureInfo.InvariantCulture)
            }
        End If

        Return New EctdAuthoringLeaf() With {
            .LeafRecordId = TextValue(reader("LeafRecordId")),
            .SequenceId = TextValue(reader("SequenceId")),
            .SourceXmlVirtualPath = TextValue(reader("SourceXmlVirtualPath")),
            .LeafId = TextValue(reader("LeafId")),
            .BackboneRole = TextValue(reader("BackboneRole")),
            .SectionPath = TextValue(reader("SectionPath")),
            .Title = TextValue(reader("Title")),
            .Operation = operation,
            .Target = target,
            .Document = document,
            .Revision = Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
            .CreatedAtUtc = ParseTimestamp(reader("CreatedAtUtc")),
            .UpdatedAtUtc = ParseTimestamp(reader("UpdatedAtUtc"))
        }
    End Function

    ''' <summary>
    ''' Trims the input and resolves it to an absolute path, so a relative folder is taken from the
    ''' process's current directory. It then drops any trailing separator and appends
    ''' PRSYS/ProjectDB.db. Blank input raises PROJECT_PATH_REQUIRED, and failures from the path
    ''' APIs, such as invalid characters, become PROJECT_PATH_INVALID.
    ''' </summary>
    Private Shared Function ResolveDatabasePath(projectFolder As String) As String
        If String.IsNullOrWhiteSpace(projectFolder) Then
            Throw New EctdAuthoringException("PROJECT_PATH_REQUIRED", "Project folder is required.", Nothing, Nothing, Nothing)
        End If
        Try
            Return IO.Path.Combine(
                IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(projectFolder.Trim())),
                "PRSYS",
                "ProjectDB.db")
        Catch ex As Exception
            Throw New EctdAuthoringException("PROJECT_PATH_INVALID",
                "Project folder is invalid.", Nothing, Nothing, ex)
        End Try
    End Function

    ''' <summary>
    ''' Queries sqlite_master, where EXISTS yields 1 or 0, so only an actual table of that name
    ''' counts, not an index or view.
    ''' </summary>
    Private Shared Function TableExists(connection As SQLiteConnection, tableName As String) As Boolean
        Using command As New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name=@Name);", connection)
            command.Parameters.AddWithValue("@Name", tableName)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Maps both Nothing and DBNull to empty text, so nullable columns read as '' instead of
    ''' throwing.
    ''' </summary>
    Private Shared Function TextValue(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A missing or unparseable value yields the default DateTimeOffset, the minimum date at offset
    ''' zero, instead of an error.
    ''' </summary>
    Private Shared Function ParseTimestamp(value As Object) As DateTimeOffset
        Dim result As DateTimeOffset
        DateTimeOffset.TryParse(TextValue(value), CultureInfo.InvariantCulture,
            DateTimeStyles.RoundtripKind, result)
        Return result
    End Function

    ''' <summary>
    ''' Unlike ParseTimestamp, empty or unparseable text returns Nothing. An unset FrozenAtUtc or
    ''' similar column therefore reads as no value rather than the minimum date.
    ''' </summary>
    Private Shared Function ParseOptionalTimestamp(value As Object) As DateTimeOffset?
        Dim text As String = TextValue(value)
        If text = String.Empty Then Return Nothing
        Dim result As DateTimeOffset
        If DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, result) Then
            Return result
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs one statement that returns no rows, on the caller's connection. The optional
    ''' transaction is attached to the command; with Nothing, no transaction object is attached.
    ''' </summary>
    Private Shared Sub Execute(connection As SQLiteConnection, transaction As SQLiteTransaction, sql As String)
        Using command As New SQLiteCommand(sql, connection, transaction)
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class

End Namespace
