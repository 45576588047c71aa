' Stores one EU Module 1 draft payload per authoring sequence in SQLite. A version marker in
' EctdSchemaVersions records the schema version, and triggers allow writes only while the parent
' sequence is Draft, forbid deletes and require strict revision steps. EnsureSchema creates the
' table, triggers and marker in the caller's transaction, or checks them when the marker already
' exists. Read will not return data while these objects are inconsistent. Insert starts a row at
' revision 1, Update replaces the payload and clears any validation stamp, and MarkValidated
' records a pack validation only if the draft, sequence and binding revisions still match.
' RequireCurrentValidation later checks that stamp against the caller's current values.
Imports System.Data.SQLite
Imports System.Globalization

Namespace Ectd
''' <summary>
''' Holds one table row as Read maps it. TextValue turns NULL text into empty strings, and a NULL
''' ValidatedAtUtc becomes Nothing.
''' </summary>
Friend NotInheritable Class EctdEuModule1DraftRow
    Public Property SequenceId As String = String.Empty
    Public Property SchemaVersion As Integer
    Public Property DataJson As String = String.Empty
    Public Property DataSha256 As String = String.Empty
    Public Property ValidatedPackManifestSha256 As String = String.Empty
    ''' <summary>
    ''' The table CHECK ties the four Validated* values together. An empty manifest hash, zero
    ''' revisions and a null time mean the draft is not validated, so reading these fields alone
    ''' says nothing without ValidatedAtUtc.
    ''' </summary>
    Public Property ValidatedBindingRevision As Long
    Public Property ValidatedSequenceRevision As Long
    Public Property ValidatedAtUtc As DateTimeOffset?
    ''' <summary>
    ''' Starts at 1 and must grow by exactly one on every update. Update and MarkValidated compare
    ''' it against the caller's expected value for optimistic concurrency.
    ''' </summary>
    Public Property Revision As Long
    Public Property CreatedAtUtc As DateTimeOffset
    Public Property UpdatedAtUtc As DateTimeOffset
End Class

''' <summary>
''' Durable one-to-one EU Module 1 authoring payloads attached to ordinary
''' eCTD authoring sequences.
''' </summary>
Friend NotInheritable Class EctdEuModule1DraftStore
    Public Const DraftTableName As String = "EctdEuModule1Drafts"

    ''' <summary>
    ''' The Component key under which this store's version row is kept in the shared
    ''' EctdSchemaVersions table.
    ''' </summary>
    Private Const SchemaComponent As String = "eu-module1-authoring"
    Private Const CurrentSchemaVersion As Integer = 1
    ''' <summary>
    ''' Must list exactly the names created in CreateTriggers. EnsureSchema uses the list to spot
    ''' leftover objects, and ValidateSchemaObjects requires every one of them to exist.
    ''' </summary>
    Private Shared ReadOnly RequiredTriggers As String() =
        {"TR_EctdEuModule1Drafts_InsertDraftOnly",
         "TR_EctdEuModule1Drafts_UpdateDraftOnly",
         "TR_EctdEuModule1Drafts_NoDelete",
         "TR_EctdEuModule1Drafts_IdentityAndRevision",
         "TR_EctdEuModule1Drafts_BumpSequenceAfterInsert",
         "TR_EctdEuModule1Drafts_BumpSequenceAfterUpdate"}

    ''' <summary>
    ''' Only shared members are used, so instances are blocked.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' There are four outcomes. A marker at version 1 leads to an existence check of the objects. A
    ''' marker with any other version throws unsupported. No marker but any table or trigger present
    ''' throws corrupt. Nothing present at all creates everything. Because every command runs on the
    ''' passed transaction, the table, triggers and marker commit or roll back together.
    ''' </summary>
    Public Shared Sub EnsureSchema(connection As SQLiteConnection,
                                   transaction As SQLiteTransaction)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        Dim version = ReadSchemaVersion(connection, transaction)
        If version.HasValue Then
            If version.Value <> CurrentSchemaVersion Then
                Throw New EctdAuthoringException(
                    "EU_MODULE1_SCHEMA_UNSUPPORTED",
                    "The EU Module 1 authoring schema version is not supported.",
                    Nothing,
                    Nothing,
                    Nothing)
            End If
            ValidateSchemaObjects(connection, transaction)
            Return
        End If

        ' Objects without a marker cannot be matched to a known definition. Creating over them
        ' would also fail on the existing names, so this is reported as corruption instead.
        If ObjectExists(connection, transaction, "table", DraftTableName) _
           OrElse RequiredTriggers.Any(Function(name) ObjectExists(connection, transaction, "trigger", name)) Then
            Throw SchemaCorrupt("EU Module 1 authoring objects exist without a version marker.")
        End If

        ' Constraints: DataJson holds 1 to 131072 characters. Both hashes must be 64 lowercase hex
        ' characters, and the GLOB rejects any character outside 0-9a-f, so uppercase hex fails.
        ' Validation columns are all-or-nothing, so for example ValidatedBindingRevision=2 with an
        ' empty manifest hash violates the last CHECK.
        Execute(connection, transaction,
            "
CREATE TABLE EctdEuModule1Drafts (
    SequenceId TEXT NOT NULL PRIMARY KEY,
    SchemaVersion INTEGER NOT NULL CHECK (SchemaVersion=1),
    DataJson TEXT NOT NULL CHECK (length(DataJson)>0 AND length(DataJson)<=131072),
    DataSha256 TEXT NOT NULL
        CHECK (length(DataSha256)=64 AND DataSha256 NOT GLOB '*[^0-9a-f]*'),
    ValidatedPackManifestSha256 TEXT NOT NULL DEFAULT ''
        CHECK (ValidatedPackManifestSha256='' OR
               (length(ValidatedPackManifestSha256)=64 AND
                ValidatedPackManifestSha256 NOT GLOB '*[^0-9a-f]*')),
    ValidatedBindingRevision INTEGER NOT NULL DEFAULT 0 CHECK (ValidatedBindingRevision>=0),
    ValidatedSequenceRevision INTEGER NOT NULL DEFAULT 0 CHECK (ValidatedSequenceRevision>=0),
    ValidatedAtUtc TEXT NULL,
    Revision INTEGER NOT NULL DEFAULT 1 CHECK (Revision>=1),
    CreatedAtUtc TEXT NOT NULL,
    UpdatedAtUtc TEXT NOT NULL,
    CHECK (
        (ValidatedPackManifestSha256='' AND ValidatedBindingRevision=0 AND
         ValidatedSequenceRevision=0 AND ValidatedAtUtc IS NULL)
        OR
        (ValidatedPackManifestSha256<>'' AND ValidatedBindingRevision>=1 AND
         ValidatedSequenceRevision>=1 AND ValidatedAtUtc IS NOT NULL)
    ),
    FOREIGN KEY (SequenceId) REFERENCES EctdAuthoringSequences(SequenceId)
);")
        ' Triggers are created after the table because each one is defined on it.
        CreateTriggers(connection, transaction)
        ' The marker is written only after the table and triggers exist, so a marker is never
        ' recorded for a half-built schema within this transaction.
        Using insert As New SQLiteCommand(
                "INSERT INTO EctdSchemaVersions (Component, Version) VALUES (@Component, @Version);",
                connection, transaction)
            insert.Parameters.AddWithValue("@Component", SchemaComponent)
            insert.Parameters.AddWithValue("@Version", CurrentSchemaVersion)
            insert.ExecuteNonQuery()
        End Using
        ' Confirms all six triggers were created before returning.
        ValidateSchemaObjects(connection, transaction)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no table and no marker exist, meaning the schema was never created, and
    ''' also when the row is absent, so callers cannot tell these apart. A table without a marker, a
    ''' marker without a table, or a missing trigger throws corrupt. Each call repeats these
    ''' metadata queries before the SELECT.
    ''' </summary>
    Public Shared Function Read(connection As SQLiteConnection,
                                transaction As SQLiteTransaction,
                                sequenceId As String) As EctdEuModule1DraftRow
        Dim version = ReadSchemaVersion(connection, transaction)
        If Not ObjectExists(connection, transaction, "table", DraftTableName) Then
            If version.HasValue Then Throw SchemaCorrupt("The EU Module 1 authoring table is missing.")
            Return Nothing
        End If
        If Not version.HasValue Then Throw SchemaCorrupt("The EU Module 1 authoring version marker is missing.")
        If version.Value <> CurrentSchemaVersion Then
            Throw New EctdAuthoringException(
                "EU_MODULE1_SCHEMA_UNSUPPORTED",
                "The EU Module 1 authoring schema version is not supported.",
                Nothing,
                Nothing,
                Nothing)
        End If
        ValidateSchemaObjects(connection, transaction)

        Using command As New SQLiteCommand(
                "SELECT * FROM EctdEuModule1Drafts WHERE SequenceId=@SequenceId;",
                connection, transaction)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                ' Columns are read by name. TextValue makes NULL text empty, and
                ' ParseOptionalTimestamp maps a NULL ValidatedAtUtc to Nothing.
                Return New EctdEuModule1DraftRow With {
                    .SequenceId = TextValue(reader("SequenceId")),
                    .SchemaVersion = Convert.ToInt32(reader("SchemaVersion"), CultureInfo.InvariantCulture),
                    .DataJson = TextValue(reader("DataJson")),
                    .DataSha256 = TextValue(reader("DataSha256")),
                    .ValidatedPackManifestSha256 = TextValue(reader("ValidatedPackManifestSha256")),
                    .ValidatedBindingRevision = Convert.ToInt64(reader("ValidatedBindingRevision"),
                                                                  CultureInfo.InvariantCulture),
                    .ValidatedSequenceRevision = Convert.ToInt64(reader("ValidatedSequenceRevision"),
                                                                   CultureInfo.InvariantCulture),
                    .ValidatedAtUtc = ParseOptionalTimestamp(reader("ValidatedAtUtc")),
                    .Revision = Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
                    .CreatedAtUtc = ParseTimestamp(reader("CreatedAtUtc")),
                    .UpdatedAtUtc = ParseTimestamp(reader("UpdatedAtUtc"))
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' No schema check happens here, so EnsureSchema must already have run. The InsertDraftOnly
    ''' trigger aborts unless the parent sequence is Draft. The primary key rejects a second row for
    ''' the same sequence, and the after-insert trigger raises the sequence revision by one. The
    ''' hash is stored as given and is not recomputed from dataJson.
    ''' </summary>
    Public Shared Sub Insert(connection As SQLiteConnection,
                             transaction As SQLiteTransaction,
                             sequenceId As String,
                             dataJson As String,
                             dataSha256 As String,
                             timestampUtc As DateTimeOffset)
        Using command As New SQLiteCommand(
                "
INSERT INTO EctdEuModule1Drafts
    (SequenceId, SchemaVersion, DataJson, DataSha256,
     ValidatedPackManifestSha256, ValidatedBindingRevision,
     ValidatedSequenceRevision, ValidatedAtUtc,
     Revision, CreatedAtUtc, UpdatedAtUtc)
VALUES
    (@SequenceId, @SchemaVersion, @DataJson, @DataSha256,
     '', 0, 0, NULL,
     1, @Now, @Now);",
                connection, transaction)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            command.Parameters.AddWithValue("@SchemaVersion", CurrentSchemaVersion)
            command.Parameters.AddWithValue("@DataJson", dataJson)
            command.Parameters.AddWithValue("@DataSha256", dataSha256)
            ' Both CreatedAtUtc and UpdatedAtUtc take the same "O" formatted value. CreatedAtUtc
            ' can never change afterwards because the IdentityAndRevision trigger blocks it.
            command.Parameters.AddWithValue("@Now", Timestamp(timestampUtc))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns False when no row has this SequenceId at expectedRevision. With stored revision 3,
    ''' an expectedRevision of 3 writes revision 4 and returns True, while an expectedRevision of 2
    ''' changes nothing. Trigger aborts, such as a parent no longer in Draft, throw instead of
    ''' returning False. Clearing all four validation columns together satisfies the table CHECK and
    ''' means any content change voids an earlier preflight.
    ''' </summary>
    Public Shared Function Update(connection As SQLiteConnection,
                                  transaction As SQLiteTransaction,
                                  sequenceId As String,
                                  expectedRevision As Long,
                                  dataJson As String,
                                  dataSha256 As String,
                                  timestampUtc As DateTimeOffset) As Boolean
        Using command As New SQLiteCommand(
                "
UPDATE EctdEuModule1Drafts
SET DataJson=@DataJson,
    DataSha256=@DataSha256,
    ValidatedPackManifestSha256='',
    ValidatedBindingRevision=0,
    ValidatedSequenceRevision=0,
    ValidatedAtUtc=NULL,
    Revision=Revision+1,
    UpdatedAtUtc=@Now
WHERE SequenceId=@SequenceId AND Revision=@ExpectedRevision;",
                connection, transaction)
            command.Parameters.AddWithValue("@DataJson", dataJson)
            command.Parameters.AddWithValue("@DataSha256", dataSha256)
            command.Parameters.AddWithValue("@Now", Timestamp(timestampUtc))
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            command.Parameters.AddWithValue("@ExpectedRevision", expectedRevision)
            ' SequenceId is the primary key, so at most one row can match.
            Return command.ExecuteNonQuery() = 1
        End Using
    End Function

    ''' <summary>
    ''' Returns False, with nothing written, unless all four hold: the draft is still at
    ''' expectedDraftRevision with the same data hash, the sequence is Draft at
    ''' expectedSequenceRevision, and a pack binding with this manifest hash and binding revision
    ''' exists. The hash comparisons in SQL are exact, so case must match.
    ''' </summary>
    Public Shared Function MarkValidated(connection As SQLiteConnection,
                                         transaction As SQLiteTransaction,
                                         sequenceId As String,
                                         expectedDraftRevision As Long,
                                         expectedDataSha256 As String,
                                         expectedSequenceRevision As Long,
                                         packManifestSha256 As String,
                                         bindingRevision As Long,
                                         timestampUtc As DateTimeOffset) As Boolean
        ' Worked example: with expectedSequenceRevision 7, the stamp stores 8. The after-update
        ' trigger then moves the sequence from 7 to 8, so the stamp equals the sequence's new
        ' revision, which RequireCurrentValidation compares later.
        Using command As New SQLiteCommand(
                "
UPDATE EctdEuModule1Drafts
SET ValidatedPackManifestSha256=@ManifestSha256,
    ValidatedBindingRevision=@BindingRevision,
    ValidatedSequenceRevision=@ValidatedSequenceRevision,
    ValidatedAtUtc=@Now,
    Revision=Revision+1,
    UpdatedAtUtc=@Now
WHERE SequenceId=@SequenceId
  AND Revision=@ExpectedDraftRevision
  AND DataSha256=@ExpectedDataSha256
  AND EXISTS (
      SELECT 1 FROM EctdAuthoringSequences s
      WHERE s.SequenceId=@SequenceId AND s.Status='Draft'
        AND s.Revision=@ExpectedSequenceRevision
  )
  AND EXISTS (
      SELECT 1 FROM EctdAuthoringSequencePackBindings b
      WHERE b.SequenceId=@SequenceId
        AND b.ManifestSha256=@ManifestSha256
        AND b.Revision=@BindingRevision
  );",
                connection, transaction)
            command.Parameters.AddWithValue("@ManifestSha256", packManifestSha256)
            command.Parameters.AddWithValue("@BindingRevision", bindingRevision)
            ' The sequence update trigger increments the sequence after this statement.
            command.Parameters.AddWithValue("@ValidatedSequenceRevision", expectedSequenceRevision + 1L)
            command.Parameters.AddWithValue("@Now", Timestamp(timestampUtc))
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            command.Parameters.AddWithValue("@ExpectedDraftRevision", expectedDraftRevision)
            command.Parameters.AddWithValue("@ExpectedDataSha256", expectedDataSha256)
            command.Parameters.AddWithValue("@ExpectedSequenceRevision", expectedSequenceRevision)
            Return command.ExecuteNonQuery() = 1
        End Using
    End Function

    ''' <summary>
    ''' Throws unless the stamp matches the given sequence revision, binding revision and manifest
    ''' hash. The hash is compared case-insensitively here, unlike the exact match in MarkValidated.
    ''' Any later insert or update of this row raises the sequence revision past the stamp, and
    ''' Update also clears it, so any draft write after MarkValidated makes this throw. A missing
    ''' row or missing schema throws the same error.
    ''' </summary>
    Public Shared Sub RequireCurrentValidation(connection As SQLiteConnection,
                                               transaction As SQLiteTransaction,
                                               sequenceId As String,
                                               sequenceRevision As Long,
                                               packManifestSha256 As String,
                                               bindingRevision As Long)
        Dim row = Read(connection, transaction, sequenceId)
        ' A row with no ValidatedAtUtc has zeroed revisions, so it could otherwise match a caller
        ' passing zeros. Checking HasValue first rules that out.
        If row Is Nothing OrElse Not row.ValidatedAtUtc.HasValue _
           OrElse row.ValidatedSequenceRevision <> sequenceRevision _
           OrElse row.ValidatedBindingRevision <> bindingRevision _
           OrElse Not String.Equals(row.ValidatedPackManifestSha256,
                                    packManifestSha256,
                                    StringComparison.OrdinalIgnoreCase) Then
            Throw New EctdAuthoringException(
                "EU_MODULE1_PREFLIGHT_REQUIRED",
                "The EU Module 1 draft must pass exact-pack preflight immediately before freeze.",
                sequenceId,
                sequenceRevision,
                Nothing)
        End If
    End Sub

    Private Shared Sub CreateTriggers(connection As SQLiteConnection,
                                      transaction As SQLiteTransaction)
        ' COALESCE makes a missing parent sequence count as not Draft. An insert for an unknown
        ' SequenceId therefore aborts even when foreign-key enforcement is off.
        Execute(connection, transaction,
            "
CREATE TRIGGER TR_EctdEuModule1Drafts_InsertDraftOnly
BEFORE INSERT ON EctdEuModule1Drafts
WHEN COALESCE((SELECT Status FROM EctdAuthoringSequences WHERE SequenceId=NEW.SequenceId),'')<>'Draft'
BEGIN
    SELECT RAISE(ABORT, 'ECTD_EU_MODULE1_DRAFT_ONLY');
END;")
        Execute(connection, transaction,
            "
CREATE TRIGGER TR_EctdEuModule1Drafts_UpdateDraftOnly
BEFORE UPDATE ON EctdEuModule1Drafts
WHEN COALESCE((SELECT Status FROM EctdAuthoringSequences WHERE SequenceId=OLD.SequenceId),'')<>'Draft'
BEGIN
    SELECT RAISE(ABORT, 'ECTD_EU_MODULE1_DRAFT_ONLY');
END;")
        ' Rows cannot be removed through DELETE at all, whatever the sequence status.
        Execute(connection, transaction,
            "
CREATE TRIGGER TR_EctdEuModule1Drafts_NoDelete
BEFORE DELETE ON EctdEuModule1Drafts
BEGIN
    SELECT RAISE(ABORT, 'ECTD_EU_MODULE1_METADATA_IMMUTABLE');
END;")
        ' Each update must keep SequenceId, SchemaVersion and CreatedAtUtc, and must set Revision
        ' to exactly the old value plus one. From revision 4, writing 5 passes, but writing 4 or 6
        ' aborts.
        Execute(connection, transaction,
            "
CREATE TRIGGER TR_EctdEuModule1Drafts_IdentityAndRevision
BEFORE UPDATE ON EctdEuModule1Drafts
WHEN NEW.SequenceId<>OLD.SequenceId OR NEW.SchemaVersion<>OLD.SchemaVersion OR
     NEW.CreatedAtUtc<>OLD.CreatedAtUtc OR NEW.Revision<>OLD.Revision+1
BEGIN
    SELECT RAISE(ABORT, 'ECTD_AUTHORING_REVISION_CONFLICT');
END;")
        ' Each draft insert or update raises the parent sequence's revision by one and copies the
        ' draft's UpdatedAtUtc. MarkValidated's revision arithmetic depends on this single
        ' increment.
        Execute(connection, transaction,
            "
CREATE TRIGGER TR_EctdEuModule1Drafts_BumpSequenceAfterInsert
AFTER INSERT ON EctdEuModule1Drafts
BEGIN
    UPDATE EctdAuthoringSequences
    SET Revision=Revision+1, UpdatedAtUtc=NEW.UpdatedAtUtc
    WHERE SequenceId=NEW.SequenceId;
END;")
        Execute(connection, transaction,
            "
CREATE TRIGGER TR_EctdEuModule1Drafts_BumpSequenceAfterUpdate
AFTER UPDATE ON EctdEuModule1Drafts
BEGIN
    UPDATE EctdAuthoringSequences
    SET Revision=Revision+1, UpdatedAtUtc=NEW.UpdatedAtUtc
    WHERE SequenceId=NEW.SequenceId;
END;")
    End Sub

    ''' <summary>
    ''' Checks only that objects with these names exist, not what their definitions contain.
    ''' </summary>
    Private Shared Sub ValidateSchemaObjects(connection As SQLiteConnection,
                                             transaction As SQLiteTransaction)
        If Not ObjectExists(connection, transaction, "table", DraftTableName) Then
            Throw SchemaCorrupt("The EU Module 1 authoring table is missing.")
        End If
        For Each triggerName In RequiredTriggers
            If Not ObjectExists(connection, transaction, "trigger", triggerName) Then
                Throw SchemaCorrupt("An EU Module 1 authoring trigger is missing: " & triggerName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the versions table is absent or has no row for this component.
    ''' ExecuteScalar gives Nothing when no row matches.
    ''' </summary>
    Private Shared Function ReadSchemaVersion(connection As SQLiteConnection,
                                              transaction As SQLiteTransaction) As Integer?
        If Not ObjectExists(connection, transaction, "table", "EctdSchemaVersions") Then Return Nothing
        Using command As New SQLiteCommand(
                "SELECT Version FROM EctdSchemaVersions WHERE Component=@Component;",
                connection, transaction)
            command.Parameters.AddWithValue("@Component", SchemaComponent)
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
            Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Looks up sqlite_master by exact type and name. EXISTS always yields 0 or 1, so the
    ''' conversion cannot see NULL.
    ''' </summary>
    Private Shared Function ObjectExists(connection As SQLiteConnection,
                                         transaction As SQLiteTransaction,
                                         objectType As String,
                                         objectName As String) As Boolean
        Using command As New SQLiteCommand(
                "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type=@Type AND name=@Name);",
                connection, transaction)
            command.Parameters.AddWithValue("@Type", objectType)
            command.Parameters.AddWithValue("@Name", objectName)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    Private Shared Sub Execute(connection As SQLiteConnection,
                               transaction As SQLiteTransaction,
                               sql As String)
        Using command As New SQLiteCommand(sql, connection, transaction)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Maps NULL and DBNull to an empty string. Otherwise it converts with the invariant culture.
    ''' </summary>
    Private Shared Function TextValue(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads text written by Timestamp. RoundtripKind keeps the stored offset. DateTimeOffset.Parse
    ''' throws a FormatException on an empty value, so a NULL in a required timestamp column fails
    ''' here.
    ''' </summary>
    Private Shared Function ParseTimestamp(value As Object) As DateTimeOffset
        Return DateTimeOffset.Parse(TextValue(value),
                                     CultureInfo.InvariantCulture,
                                     DateTimeStyles.RoundtripKind)
    End Function

    Private Shared Function ParseOptionalTimestamp(value As Object) As DateTimeOffset?
        Dim text = TextValue(value)
        ' Empty text, which is how TextValue returns a NULL column, means no validation time.
        If text.Length = 0 Then Return Nothing
        Return DateTimeOffset.Parse(text,
                                     CultureInfo.InvariantCulture,
                                     DateTimeStyles.RoundtripKind)
    End Function

    ''' <summary>
    ''' The "O" round-trip format keeps full precision and the offset. The IdentityAndRevision
    ''' trigger compares CreatedAtUtc as text, so the same formatting must be used everywhere.
    ''' </summary>
    Private Shared Function Timestamp(value As DateTimeOffset) As String
        Return value.ToString("O", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the exception rather than throwing it, so callers write Throw SchemaCorrupt(...).
    ''' </summary>
    Private Shared Function SchemaCorrupt(message As String) As EctdAuthoringException
        Return New EctdAuthoringException("EU_MODULE1_SCHEMA_CORRUPT", message, Nothing, Nothing, Nothing)
    End Function
End Class
End Namespace
