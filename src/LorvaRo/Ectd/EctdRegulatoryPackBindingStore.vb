' Keeps regulatory pack manifests as append-only evidence rows in SQLite and records which
' manifest each application and each authoring sequence is bound to. EnsureSchema creates or
' migrates the tables and triggers under a version marker, and it must run before the read and
' write methods. CapturePack stores a manifest, keyed by its SHA-256 digest, before any Write
' method binds to that digest. Every read re-hashes and re-parses the stored manifest bytes before
' returning a pack. Binding writes use revision numbers for optimistic concurrency, and the
' triggers enforce the same rules at the database level.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text.Json
Imports LorvaRo.RegulatoryPacks

Namespace Ectd

    ''' <summary>
    ''' Backend-only SQLite persistence for immutable regulatory pack evidence and activity bindings.
    ''' </summary>
    Friend NotInheritable Class EctdRegulatoryPackBindingStore

        ''' <summary>
        ''' Public so other stores can name these tables. The same names appear literally in the DDL
        ''' and triggers below, so a rename must change both places.
        ''' </summary>
        Public Const SnapshotTableName As String = "EctdRegulatoryPackSnapshots"
        Public Const ApplicationBindingTableName As String = "EctdAuthoringApplicationPackBindings"
        Public Const SequenceBindingTableName As String = "EctdAuthoringSequencePackBindings"

        ''' <summary>
        ''' Key of this component's row in the shared EctdSchemaVersions table. Other components can
        ''' keep their own rows in that table.
        ''' </summary>
        Private Const SchemaComponent As String = "regulatory-pack-binding"
        ''' <summary>
        ''' Schema history: version 1 has the three tables and their triggers plus signature columns
        ''' on the snapshot table. Version 2 adds the bound-artifact objects. Version 3 drops the
        ''' two signature columns.
        ''' </summary>
        Private Const FirstSchemaVersion As Integer = 1
        Private Const SignedSnapshotSchemaVersion As Integer = 2
        Private Const CurrentSchemaVersion As Integer = 3
        ''' <summary>
        ''' Tables that every schema version must contain. They are checked by ValidateSchemaObjects
        ''' and probed by BindingObjectsExist.
        ''' </summary>
        Private Shared ReadOnly VersionOneTables() As String = {
            SnapshotTableName,
            ApplicationBindingTableName,
            SequenceBindingTableName}
        ''' <summary>
        ''' Trigger names created by CreateTriggers. They must match those CREATE TRIGGER statements
        ''' exactly, because validation looks them up by name in sqlite_master.
        ''' </summary>
        Private Shared ReadOnly VersionOneTriggers() As String = {
            "TR_EctdRegulatoryPackSnapshots_Update",
            "TR_EctdRegulatoryPackSnapshots_Delete",
            "TR_EctdApplicationPackBinding_Revision",
            "TR_EctdApplicationPackBinding_ProfileBoundary",
            "TR_EctdApplicationPackBinding_NoDelete",
            "TR_EctdSequencePackBinding_Update",
            "TR_EctdSequencePackBinding_NoDelete",
            "TR_EctdSequencePackBinding_BumpSequenceAfterInsert",
            "TR_EctdSequencePackBinding_BumpSequenceAfterUpdate",
            "TR_EctdAuthoringSequence_RequirePackBeforeFreeze",
            "TR_EctdAuthoringSequence_RequirePackBeforePublish"}
        ''' <summary>
        ''' Trigger names that only version 2 and later schemas contain. They are checked together
        ''' with the EctdBoundSequenceArtifacts table after
        ''' EctdBoundPackageArtifactStore.EnsureSchema has run.
        ''' </summary>
        Private Shared ReadOnly VersionTwoTriggers() As String = {
            "TR_EctdBoundSequenceArtifacts_Update",
            "TR_EctdBoundSequenceArtifacts_Delete",
            "TR_EctdAuthoringSequence_RequireBoundArtifactBeforePublish"}

        ''' <summary>
        ''' The private constructor blocks instantiation, so every member is reached through the
        ''' class.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Brings the schema to version 3 inside the caller's transaction. Version 3 is only
        ''' validated. Version 1 is migrated to 2 and then falls through to the 2-to-3 step. Version
        ''' 2 goes straight to 3. An empty database gets the full schema. Any other version number
        ''' raises SCHEMA_UNSUPPORTED.
        ''' </summary>
        Public Shared Sub EnsureSchema(connection As SQLiteConnection,
                                       transaction As SQLiteTransaction)
            ' The marker table has to exist before ReadSchemaVersion can query it. On a new
            ' database the query then returns Nothing, which selects the fresh-install path
            ' further down.
            Execute(connection, transaction,
"
CREATE TABLE IF NOT EXISTS EctdSchemaVersions (
    Component TEXT NOT NULL PRIMARY KEY,
    Version INTEGER NOT NULL CHECK (Version >= 1)
);")
            ' The result is Nothing when this component has no row. This is how a fresh database
            ' is told apart from a versioned one.
            Dim version As Integer? = ReadSchemaVersion(connection, transaction)
            ' A version greater than 3, for example 4, is rejected here rather than being treated
            ' as a fresh install. Schema objects written by a newer build are therefore never
            ' rebuilt.
            If version.HasValue AndAlso
               version.Value <> FirstSchemaVersion AndAlso
               version.Value <> SignedSnapshotSchemaVersion AndAlso
               version.Value <> CurrentSchemaVersion Then
                Throw New EctdAuthoringException(
                    "ECTD_PACK_BINDING_SCHEMA_UNSUPPORTED",
                    "The eCTD regulatory pack binding schema version is not supported.")
            End If
            ' Already current: the objects are validated with bound artifacts required and no
            ' signature columns expected, and nothing is written.
            If version.HasValue AndAlso version.Value = CurrentSchemaVersion Then
                ValidateSchemaObjects(connection, transaction, True)
                Return
            End If
            ' The version 1 schema must still have its signature columns, and it must not hold any
            ' version 2 objects. Leftover version 2 objects mean a half-finished upgrade, which
            ' raises SCHEMA_CORRUPT instead of being completed silently.
            If version.HasValue AndAlso version.Value = FirstSchemaVersion Then
                ValidateSchemaObjects(connection, transaction, False, True)
                If BoundArtifactObjectsExist(connection, transaction) Then
                    Throw SchemaCorrupt("The version 1 binding schema contains incomplete version 2 objects.")
                End If
                ' Creates the version 2 objects. The validation that follows requires the
                ' bound-artifact table and triggers, and the signature columns, before the marker
                ' moves to 2.
                EctdBoundPackageArtifactStore.EnsureSchema(connection, transaction)
                ValidateSchemaObjects(connection, transaction, True, True)
                ' Setting version to 2 lets control fall into the next block, so a version 1
                ' database reaches version 3 in a single call.
                AdvanceSchemaVersion(connection, transaction,
                                     FirstSchemaVersion, SignedSnapshotSchemaVersion)
                version = SignedSnapshotSchemaVersion
            End If
            ' The signature columns must exist before they are dropped. Dropping a missing column
            ' would fail with an SQL error rather than the store's own corruption code.
            If version.HasValue AndAlso version.Value = SignedSnapshotSchemaVersion Then
                ValidateSchemaObjects(connection, transaction, True, True)
                ' Only these two columns are removed. The remaining snapshot columns and their
                ' stored manifest bytes stay unchanged.
                Execute(connection, transaction,
                        "ALTER TABLE EctdRegulatoryPackSnapshots DROP COLUMN SignatureBytes;")
                Execute(connection, transaction,
                        "ALTER TABLE EctdRegulatoryPackSnapshots DROP COLUMN SignatureKeyId;")
                ' Re-validates without the legacy flag, so an extra column would not fail the
                ' check. Only the remaining required columns and objects are confirmed before the
                ' marker moves from 2 to 3.
                ValidateSchemaObjects(connection, transaction, True)
                AdvanceSchemaVersion(connection, transaction,
                                     SignedSnapshotSchemaVersion, CurrentSchemaVersion)
                Return
            End If
            ' There is no marker row here. If any table, trigger or bound-artifact object exists
            ' anyway, the database is in an unknown state, and SCHEMA_CORRUPT is raised instead of
            ' layering new objects on top.
            If BindingObjectsExist(connection, transaction) Then
                Throw SchemaCorrupt("The binding schema has objects but no component version marker.")
            End If
            ' The CHECK admits only 64 lowercase hex characters. VerifyStoredEvidence later
            ' compares a freshly computed lowercase digest to this value ordinally, so uppercase
            ' digests are kept out at insert time.
            Execute(connection, transaction,
"
CREATE TABLE IF NOT EXISTS EctdRegulatoryPackSnapshots (
    ManifestSha256 TEXT NOT NULL PRIMARY KEY
        CHECK (length(ManifestSha256)=64 AND ManifestSha256 NOT GLOB '*[^0-9a-f]*'),
    PackId TEXT NOT NULL,
    PackVersion TEXT NOT NULL,
    ProfileId TEXT NOT NULL,
    Standard TEXT NOT NULL,
    StandardVersion TEXT NOT NULL,
    Region TEXT NOT NULL,
    RegionalModuleVersion TEXT NOT NULL DEFAULT '',
    ValidationRulesVersion TEXT NOT NULL DEFAULT '',
    ManifestBytes BLOB NOT NULL CHECK (length(ManifestBytes)>0),
    CapturedAtUtc TEXT NOT NULL
);")
            ' The revision starts at 1 and, by trigger, rises by exactly 1 per update. The foreign
            ' keys tie each binding to an application row and to a captured snapshot.
            Execute(connection, transaction,
"
CREATE TABLE IF NOT EXISTS EctdAuthoringApplicationPackBindings (
    ApplicationId TEXT NOT NULL PRIMARY KEY,
    ManifestSha256 TEXT NOT NULL,
    Revision INTEGER NOT NULL DEFAULT 1 CHECK (Revision>=1),
    BoundAtUtc TEXT NOT NULL,
    UpdatedAtUtc TEXT NOT NULL,
    FOREIGN KEY (ApplicationId) REFERENCES EctdAuthoringApplications(ApplicationId),
    FOREIGN KEY (ManifestSha256) REFERENCES EctdRegulatoryPackSnapshots(ManifestSha256)
);")
            ' BindingOrigin records whether the sequence inherited the application's pack
            ' ('application-default') or was bound directly ('explicit-sequence'). The CHECK
            ' allows only these two strings, which ParseOrigin maps back.
            Execute(connection, transaction,
"
CREATE TABLE IF NOT EXISTS EctdAuthoringSequencePackBindings (
    SequenceId TEXT NOT NULL PRIMARY KEY,
    ManifestSha256 TEXT NOT NULL,
    BindingOrigin TEXT NOT NULL CHECK (BindingOrigin IN ('application-default','explicit-sequence')),
    Revision INTEGER NOT NULL DEFAULT 1 CHECK (Revision>=1),
    BoundAtUtc TEXT NOT NULL,
    UpdatedAtUtc TEXT NOT NULL,
    FOREIGN KEY (SequenceId) REFERENCES EctdAuthoringSequences(SequenceId),
    FOREIGN KEY (ManifestSha256) REFERENCES EctdRegulatoryPackSnapshots(ManifestSha256)
);")
            ' Runs after the three tables are created and before the triggers. This matches the
            ' version 1 upgrade path, so fresh and migrated databases get the same objects.
            EctdBoundPackageArtifactStore.EnsureSchema(connection, transaction)
            ' Triggers come after the tables, because several of them reference the snapshot,
            ' binding and sequence tables in their bodies.
            CreateTriggers(connection, transaction)
            ValidateSchemaObjects(connection, transaction, True)
            ' A plain INSERT is enough here, since ReadSchemaVersion found no row for this
            ' component. A concurrent writer that added one first would cause a primary key
            ' failure.
            Using command As New SQLiteCommand(
                "INSERT INTO EctdSchemaVersions (Component, Version) VALUES (@Component, @Version);",
                connection, transaction)
                command.Parameters.AddWithValue("@Component", SchemaComponent)
                command.Parameters.AddWithValue("@Version", CurrentSchemaVersion)
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' A read-only check that uses no transaction and never migrates. Versions 1 and 2 are
        ''' accepted as readable, provided their objects match that version.
        ''' </summary>
        Public Shared Sub ValidateReadableSchema(connection As SQLiteConnection)
            If Not ObjectExists(connection, Nothing, "table", "EctdSchemaVersions") Then
                Throw SchemaCorrupt("The binding schema version marker is missing.")
            End If
            Dim version As Integer? = ReadSchemaVersion(connection, Nothing)
            If Not version.HasValue Then
                Throw SchemaCorrupt("The binding schema component version is missing.")
            End If
            If version.Value <> FirstSchemaVersion AndAlso
               version.Value <> SignedSnapshotSchemaVersion AndAlso
               version.Value <> CurrentSchemaVersion Then
                Throw New EctdAuthoringException(
                    "ECTD_PACK_BINDING_SCHEMA_UNSUPPORTED",
                    "The eCTD regulatory pack binding schema version is not supported.")
            End If
            ' The two flags follow the version. Version 1 gives (False, True), version 2 gives
            ' (True, True) and version 3 gives (True, False). So bound artifacts are required from
            ' version 2, and signature columns are required below version 3.
            ValidateSchemaObjects(connection, Nothing,
                                  version.Value <> FirstSchemaVersion,
                                  version.Value <> CurrentSchemaVersion)
            ' A version 1 database holding any version 2 object is treated as a partial upgrade,
            ' matching the same check in EnsureSchema.
            If version.Value = FirstSchemaVersion AndAlso
               BoundArtifactObjectsExist(connection, Nothing) Then
                Throw SchemaCorrupt("The version 1 binding schema contains incomplete version 2 objects.")
            End If
        End Sub

        ''' <summary>
        ''' Both checks are needed. The marker table can exist without this component's row when
        ''' another component created it first.
        ''' </summary>
        Public Shared Function HasSchemaVersion(connection As SQLiteConnection) As Boolean
            Return ObjectExists(connection, Nothing, "table", "EctdSchemaVersions") AndAlso
                   ReadSchemaVersion(connection, Nothing).HasValue
        End Function

        ''' <summary>
        ''' Stores the manifest as immutable evidence, or reuses the existing row with the same
        ''' digest. The call then returns the row as read back and verified. A digest already stored
        ''' with different metadata or different bytes raises PACK_SNAPSHOT_CONFLICT.
        ''' </summary>
        Public Shared Function CapturePack(connection As SQLiteConnection,
                                           transaction As SQLiteTransaction,
                                           pack As EctdResolvedRegulatoryPack,
                                           capturedAtUtc As DateTimeOffset) As EctdRegulatoryPackSnapshot
            If pack Is Nothing Then
                Throw New ArgumentNullException(NameOf(pack))
            End If

            ' A copy of the manifest bytes is taken once. The same array is both inserted and
            ' compared against what is read back.
            Dim manifestBytes() As Byte = pack.CopyManifestBytes()
            ' OR IGNORE turns a repeat capture of the same digest into a no-op. The snapshot
            ' triggers forbid UPDATE, so an existing row is never overwritten and the read-back
            ' below decides whether it matches.
            Using command As New SQLiteCommand("
INSERT OR IGNORE INTO EctdRegulatoryPackSnapshots
    (ManifestSha256, PackId, PackVersion, ProfileId, Standard, StandardVersion,
     Region, RegionalModuleVersion, ValidationRulesVersion, ManifestBytes, CapturedAtUtc)
VALUES
    (@Digest, @PackId, @PackVersion, @ProfileId, @Standard, @StandardVersion,
     @Region, @RegionalModuleVersion, @ValidationRulesVersion,
     @ManifestBytes, @CapturedAtUtc);",
                                               connection, transaction)
                command.Parameters.AddWithValue("@Digest", pack.ManifestSha256)
                command.Parameters.AddWithValue("@PackId", pack.PackId)
                command.Parameters.AddWithValue("@PackVersion", pack.PackVersion)
                command.Parameters.AddWithValue("@ProfileId", pack.ProfileId)
                command.Parameters.AddWithValue("@Standard", pack.Standard)
                command.Parameters.AddWithValue("@StandardVersion", pack.StandardVersion)
                command.Parameters.AddWithValue("@Region", pack.Region)
                command.Parameters.AddWithValue("@RegionalModuleVersion", pack.RegionalModuleVersion)
                command.Parameters.AddWithValue("@ValidationRulesVersion", pack.ValidationRulesVersion)
                command.Parameters.AddWithValue("@ManifestBytes", manifestBytes)
                command.Parameters.AddWithValue("@CapturedAtUtc", Timestamp(capturedAtUtc))
                command.ExecuteNonQuery()
            End Using

            ' The bytes are read separately because the snapshot type has no manifest field.
            ' ReadPack also re-hashes the stored bytes, so a digest that does not match its own
            ' bytes fails there as PACK_EVIDENCE_CORRUPT.
            Dim storedBytes() As Byte = ReadSnapshotBytes(connection, transaction, pack.ManifestSha256)
            Dim snapshot As EctdRegulatoryPackSnapshot =
                ReadPack(connection, transaction, pack.ManifestSha256)
            ' Three cases raise the conflict: a row the insert skipped (snapshot is Nothing),
            ' differing identity fields, or differing manifest bytes. For example, a row stored
            ' earlier with another PackVersion under the same digest fails SameIdentity.
            If snapshot Is Nothing OrElse Not SameIdentity(snapshot, pack) OrElse
               Not storedBytes.SequenceEqual(manifestBytes) Then
                Throw New EctdAuthoringException(
                    "ECTD_PACK_SNAPSHOT_CONFLICT",
                    "The project contains different regulatory pack evidence for the same manifest SHA-256.")
            End If
            Return snapshot
        End Function

        ''' <summary>
        ''' Binds an application to a captured pack. The caller passes expectedRevision as Nothing
        ''' to create the binding, or as the current revision to change it. Rebinding to the same
        ''' digest changes nothing and returns the stored binding with its revision unchanged.
        ''' </summary>
        Public Shared Function WriteApplicationBinding(connection As SQLiteConnection,
                                                       transaction As SQLiteTransaction,
                                                       applicationId As String,
                                                       pack As EctdRegulatoryPackSnapshot,
                                                       expectedRevision As Long?,
                                                       now As DateTimeOffset) As EctdApplicationPackBinding
            ' The binding is read through the same transaction, so the revision check and the
            ' write see one state.
            Dim current As EctdApplicationPackBinding =
                ReadApplicationBinding(connection, transaction, applicationId)
            ' For example, a current revision of 2 with an expected revision of 2 passes, while an
            ' expected revision of 1 or Nothing throws. When there is no row, only Nothing passes.
            ValidateExpectedRevision(current?.Revision, expectedRevision, applicationId)

            ' A new binding starts at revision 1, with BoundAtUtc equal to UpdatedAtUtc.
            ' BoundAtUtc then stays fixed, because the revision trigger aborts any update that
            ' changes it.
            If current Is Nothing Then
                Using command As New SQLiteCommand("
INSERT INTO EctdAuthoringApplicationPackBindings
    (ApplicationId, ManifestSha256, Revision, BoundAtUtc, UpdatedAtUtc)
VALUES (@ApplicationId, @Digest, 1, @Now, @Now);",
                                                   connection, transaction)
                    command.Parameters.AddWithValue("@ApplicationId", applicationId)
                    command.Parameters.AddWithValue("@Digest", pack.ManifestSha256)
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.ExecuteNonQuery()
                End Using
            ElseIf Not String.Equals(current.Pack.ManifestSha256, pack.ManifestSha256,
                                     StringComparison.OrdinalIgnoreCase) Then
                ' Revision+1 together with WHERE Revision=@ExpectedRevision is a compare-and-set.
                ' The revision trigger also requires the increment to be exactly 1 and BoundAtUtc
                ' to stay the same. If sequences already exist, the profile-boundary trigger may
                ' abort the change.
                Using command As New SQLiteCommand("
UPDATE EctdAuthoringApplicationPackBindings
SET ManifestSha256=@Digest, Revision=Revision+1, UpdatedAtUtc=@Now
WHERE ApplicationId=@ApplicationId AND Revision=@ExpectedRevision;",
                                                   connection, transaction)
                    command.Parameters.AddWithValue("@Digest", pack.ManifestSha256)
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.Parameters.AddWithValue("@ApplicationId", applicationId)
                    command.Parameters.AddWithValue("@ExpectedRevision", current.Revision)
                    ' Zero affected rows means the revision changed between the read and this
                    ' update, which is reported as a revision conflict and not as a silent no-op.
                    If command.ExecuteNonQuery() <> 1 Then
                        Throw RevisionConflict(applicationId, current.Revision)
                    End If
                End Using
            End If

            ' Re-reading returns the verified pack from the database and the revision the update
            ' produced, instead of values rebuilt in memory.
            Return ReadApplicationBinding(connection, transaction, applicationId)
        End Function

        ''' <summary>
        ''' Binds one sequence explicitly, under the same revision protocol as applications. Its
        ''' triggers allow the binding to change only while the sequence is Draft. Each insert or
        ''' update also raises the sequence's own revision.
        ''' </summary>
        Public Shared Function WriteSequenceBinding(connection As SQLiteConnection,
                                                    transaction As SQLiteTransaction,
                                                    sequenceId As String,
                                                    pack As EctdRegulatoryPackSnapshot,
                                                    expectedRevision As Long?,
                                                    now As DateTimeOffset) As EctdSequencePackBinding
            Dim current As EctdSequencePackBinding =
                ReadSequenceBinding(connection, transaction, sequenceId)
            ' The entity id is passed into the conflict exception, so the caller can see which
            ' sequence was out of date.
            ValidateExpectedRevision(current?.Revision, expectedRevision, sequenceId)

            If current Is Nothing Then
                ' A direct bind is always stored as 'explicit-sequence'. Only
                ' CopyApplicationBindingToSequence writes 'application-default'.
                Using command As New SQLiteCommand("
INSERT INTO EctdAuthoringSequencePackBindings
    (SequenceId, ManifestSha256, BindingOrigin, Revision, BoundAtUtc, UpdatedAtUtc)
VALUES (@SequenceId, @Digest, 'explicit-sequence', 1, @Now, @Now);",
                                                   connection, transaction)
                    command.Parameters.AddWithValue("@SequenceId", sequenceId)
                    command.Parameters.AddWithValue("@Digest", pack.ManifestSha256)
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.ExecuteNonQuery()
                End Using
            ElseIf Not String.Equals(current.Pack.ManifestSha256, pack.ManifestSha256,
                                     StringComparison.OrdinalIgnoreCase) OrElse
                   current.Origin <> EctdRegulatoryPackBindingOrigin.ExplicitSequence Then
                ' The update runs for a new digest, and also for the same digest when the current
                ' origin is application-default. That promotes an inherited binding to explicit
                ' and still advances the revision, for example from 1 to 2.
                Using command As New SQLiteCommand("
UPDATE EctdAuthoringSequencePackBindings
SET ManifestSha256=@Digest, BindingOrigin='explicit-sequence',
    Revision=Revision+1, UpdatedAtUtc=@Now
WHERE SequenceId=@SequenceId AND Revision=@ExpectedRevision;",
                                                   connection, transaction)
                    command.Parameters.AddWithValue("@Digest", pack.ManifestSha256)
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.Parameters.AddWithValue("@SequenceId", sequenceId)
                    command.Parameters.AddWithValue("@ExpectedRevision", current.Revision)
                    If command.ExecuteNonQuery() <> 1 Then
                        Throw RevisionConflict(sequenceId, current.Revision)
                    End If
                End Using
            End If

            ' The returned binding carries the revision this call produced, which a caller needs
            ' as the expected revision on its next write.
            Return ReadSequenceBinding(connection, transaction, sequenceId)
        End Function

        ''' <summary>
        ''' Gives a new sequence its application's current pack binding, found through the
        ''' activity's ApplicationId. It returns False when the activity is missing or its
        ''' application has no binding, because no row is inserted then.
        ''' </summary>
        Public Shared Function CopyApplicationBindingToSequence(connection As SQLiteConnection,
                                                                transaction As SQLiteTransaction,
                                                                activityId As String,
                                                                sequenceId As String,
                                                                now As DateTimeOffset) As Boolean
            ' INSERT…SELECT inserts one row when the join matches and none otherwise. The insert
            ' trigger then increments the sequence's revision if it is Draft. A sequence that
            ' already has a binding fails on the primary key.
            Using command As New SQLiteCommand("
INSERT INTO EctdAuthoringSequencePackBindings
    (SequenceId, ManifestSha256, BindingOrigin, Revision, BoundAtUtc, UpdatedAtUtc)
SELECT @SequenceId, b.ManifestSha256, 'application-default', 1, @Now, @Now
FROM EctdRegulatoryActivities a
JOIN EctdAuthoringApplicationPackBindings b ON b.ApplicationId=a.ApplicationId
WHERE a.ActivityId=@ActivityId;",
                                               connection, transaction)
                command.Parameters.AddWithValue("@SequenceId", sequenceId)
                command.Parameters.AddWithValue("@ActivityId", activityId)
                command.Parameters.AddWithValue("@Now", Timestamp(now))
                ' The result is True only when exactly one binding row was inserted.
                Return command.ExecuteNonQuery() = 1
            End Using
        End Function

        ''' <summary>
        ''' Loads every snapshot, application binding, sequence binding and sequence status without
        ''' a transaction. Each snapshot is verified once, and the bindings reuse those verified
        ''' objects instead of re-reading snapshot rows.
        ''' </summary>
        Public Shared Function ReadAll(connection As SQLiteConnection) As EctdRegulatoryPackBindingSnapshot
            Dim packs As List(Of EctdRegulatoryPackSnapshot) = ReadPacks(connection)
            ' The case-insensitive lookup matches the case-insensitive digest comparisons used in
            ' the Write methods. A binding whose digest has no snapshot makes the dictionary
            ' indexer throw.
            Dim packLookup As Dictionary(Of String, EctdRegulatoryPackSnapshot) =
                packs.ToDictionary(Function(item) item.ManifestSha256, StringComparer.OrdinalIgnoreCase)
            ' Sequence bindings are read first, because ReadSequenceStatuses needs them to
            ' classify each sequence.
            Dim sequenceBindings As List(Of EctdSequencePackBinding) =
                ReadSequenceBindings(connection, packLookup)
            Return New EctdRegulatoryPackBindingSnapshot(
                packs,
                ReadApplicationBindings(connection, packLookup),
                sequenceBindings,
                ReadSequenceStatuses(connection, sequenceBindings))
        End Function

        ''' <summary>
        ''' With an empty binding list, each sequence is classified as Missing when it is Draft and
        ''' as LegacyMissing otherwise.
        ''' </summary>
        Public Shared Function ReadUninitializedStatuses(connection As SQLiteConnection) As IReadOnlyList(Of EctdSequenceRegulatoryPackStatus)
            Return ReadSequenceStatuses(connection, Array.Empty(Of EctdSequencePackBinding)())
        End Function

        ''' <summary>
        ''' Returns the stored manifest bytes together with their verified metadata, or Nothing for
        ''' an unknown digest. Corrupt evidence throws rather than being returned.
        ''' </summary>
        Public Shared Function ReadEvidence(connection As SQLiteConnection,
                                            digest As String) As EctdRegulatoryPackEvidence
            Using command As New SQLiteCommand("SELECT * FROM EctdRegulatoryPackSnapshots WHERE ManifestSha256=@Digest;",
                                               connection)
                command.Parameters.AddWithValue("@Digest", digest)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    If Not reader.Read() Then
                        Return Nothing
                    End If
                    ' The bytes are read before mapping. MapVerifiedPack checks them against the
                    ' row's digest before the evidence object is built.
                    Dim manifestBytes() As Byte = CType(reader("ManifestBytes"), Byte())
                    Return New EctdRegulatoryPackEvidence(
                        MapVerifiedPack(reader),
                        manifestBytes)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns Nothing when the application has no binding. The join puts the binding and
        ''' snapshot columns in one row. Both ManifestSha256 columns are equal there, so reading
        ''' either by name gives the same digest.
        ''' </summary>
        Public Shared Function ReadApplicationBinding(connection As SQLiteConnection,
                                                      transaction As SQLiteTransaction,
                                                      applicationId As String) As EctdApplicationPackBinding
            Using command As New SQLiteCommand("
SELECT b.*, p.*
FROM EctdAuthoringApplicationPackBindings b
JOIN EctdRegulatoryPackSnapshots p ON p.ManifestSha256=b.ManifestSha256
WHERE b.ApplicationId=@Id;",
                                               connection, transaction)
                command.Parameters.AddWithValue("@Id", applicationId)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    If Not reader.Read() Then
                        Return Nothing
                    End If
                    Return MapApplicationBinding(reader)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The same join-and-map pattern as ReadApplicationBinding, with BindingOrigin read as
        ''' well. The pack inside the result is verified against its stored bytes.
        ''' </summary>
        Public Shared Function ReadSequenceBinding(connection As SQLiteConnection,
                                                   transaction As SQLiteTransaction,
                                                   sequenceId As String) As EctdSequencePackBinding
            Using command As New SQLiteCommand("
SELECT b.*, p.*
FROM EctdAuthoringSequencePackBindings b
JOIN EctdRegulatoryPackSnapshots p ON p.ManifestSha256=b.ManifestSha256
WHERE b.SequenceId=@Id;",
                                               connection, transaction)
                command.Parameters.AddWithValue("@Id", sequenceId)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    If Not reader.Read() Then
                        Return Nothing
                    End If
                    Return MapSequenceBinding(reader)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Creates the database-level rules that back the store's methods: append-only snapshots,
        ''' revision stepping, immutable bindings outside Draft, and a pack requirement before
        ''' Frozen and Published. IF NOT EXISTS keeps existing triggers as they are, so changing a
        ''' trigger's body requires dropping it first.
        ''' </summary>
        Private Shared Sub CreateTriggers(connection As SQLiteConnection,
                                          transaction As SQLiteTransaction)
            ' Snapshots are append-only. Every UPDATE and DELETE aborts, which makes a stored
            ' digest a permanent record that bindings can point to.
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdRegulatoryPackSnapshots_Update
BEFORE UPDATE ON EctdRegulatoryPackSnapshots
BEGIN SELECT RAISE(ABORT, 'ECTD_PACK_SNAPSHOT_APPEND_ONLY'); END;")
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdRegulatoryPackSnapshots_Delete
BEFORE DELETE ON EctdRegulatoryPackSnapshots
BEGIN SELECT RAISE(ABORT, 'ECTD_PACK_SNAPSHOT_APPEND_ONLY'); END;")
            ' Any application binding update must keep the ApplicationId and BoundAtUtc and raise
            ' Revision by exactly 1. For example, going from revision 3 to 5 aborts.
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdApplicationPackBinding_Revision
BEFORE UPDATE ON EctdAuthoringApplicationPackBindings
WHEN NEW.ApplicationId<>OLD.ApplicationId OR NEW.BoundAtUtc<>OLD.BoundAtUtc OR
     NEW.Revision<>OLD.Revision+1
BEGIN SELECT RAISE(ABORT, 'ECTD_PACK_BINDING_REVISION_CONFLICT'); END;")
            ' Once any sequence exists under the application's activities, the pack may change
            ' only within the same ProfileId, Standard, StandardVersion and Region. A newer
            ' PackVersion of the same profile passes, while a different Region aborts.
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdApplicationPackBinding_ProfileBoundary
BEFORE UPDATE OF ManifestSha256 ON EctdAuthoringApplicationPackBindings
WHEN EXISTS (
    SELECT 1 FROM EctdRegulatoryActivities a
    JOIN EctdAuthoringSequences s ON s.ActivityId=a.ActivityId
    WHERE a.ApplicationId=OLD.ApplicationId
) AND EXISTS (
    SELECT 1
    FROM EctdRegulatoryPackSnapshots oldp, EctdRegulatoryPackSnapshots newp
    WHERE oldp.ManifestSha256=OLD.ManifestSha256
      AND newp.ManifestSha256=NEW.ManifestSha256
      AND (oldp.ProfileId<>newp.ProfileId OR oldp.Standard<>newp.Standard OR
           oldp.StandardVersion<>newp.StandardVersion OR oldp.Region<>newp.Region)
)
BEGIN SELECT RAISE(ABORT, 'ECTD_APPLICATION_PACK_PROFILE_BOUNDARY'); END;")
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdApplicationPackBinding_NoDelete
BEFORE DELETE ON EctdAuthoringApplicationPackBindings
BEGIN SELECT RAISE(ABORT, 'ECTD_PACK_BINDING_IMMUTABLE'); END;")
            ' A sequence binding can change only while its sequence row exists and has Status
            ' 'Draft'. COALESCE turns a missing sequence into '', which aborts as well. Identity,
            ' BoundAtUtc and single-step revisions are enforced as for applications.
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdSequencePackBinding_Update
BEFORE UPDATE ON EctdAuthoringSequencePackBindings
WHEN NEW.SequenceId<>OLD.SequenceId OR NEW.BoundAtUtc<>OLD.BoundAtUtc OR
     NEW.Revision<>OLD.Revision+1 OR
     COALESCE((SELECT Status FROM EctdAuthoringSequences WHERE SequenceId=OLD.SequenceId),'')<>'Draft'
BEGIN SELECT RAISE(ABORT, 'ECTD_SEQUENCE_PACK_BINDING_IMMUTABLE'); END;")
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdSequencePackBinding_NoDelete
BEFORE DELETE ON EctdAuthoringSequencePackBindings
BEGIN SELECT RAISE(ABORT, 'ECTD_SEQUENCE_PACK_BINDING_IMMUTABLE'); END;")
            ' After a binding insert, the sequence's own revision rises and takes the binding's
            ' UpdatedAtUtc. Sequences that are not Draft are left as they are.
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdSequencePackBinding_BumpSequenceAfterInsert
AFTER INSERT ON EctdAuthoringSequencePackBindings
BEGIN
    UPDATE EctdAuthoringSequences
    SET Revision=Revision+1, UpdatedAtUtc=NEW.UpdatedAtUtc
    WHERE SequenceId=NEW.SequenceId AND Status='Draft';
END;")
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdSequencePackBinding_BumpSequenceAfterUpdate
AFTER UPDATE ON EctdAuthoringSequencePackBindings
BEGIN
    UPDATE EctdAuthoringSequences
    SET Revision=Revision+1, UpdatedAtUtc=NEW.UpdatedAtUtc
    WHERE SequenceId=NEW.SequenceId AND Status='Draft';
END;")
            ' A Draft sequence can become Frozen only when a binding row exists for it and joins
            ' to a captured snapshot.
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequence_RequirePackBeforeFreeze
BEFORE UPDATE OF Status ON EctdAuthoringSequences
WHEN OLD.Status='Draft' AND NEW.Status='Frozen' AND NOT EXISTS (
    SELECT 1 FROM EctdAuthoringSequencePackBindings b
    JOIN EctdRegulatoryPackSnapshots p ON p.ManifestSha256=b.ManifestSha256
    WHERE b.SequenceId=OLD.SequenceId
)
BEGIN SELECT RAISE(ABORT, 'ECTD_SEQUENCE_PACK_BINDING_REQUIRED'); END;")
            ' The same requirement applies to the Frozen-to-Published step, so a binding must
            ' still be present at publish time.
            Execute(connection, transaction,
"
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequence_RequirePackBeforePublish
BEFORE UPDATE OF Status ON EctdAuthoringSequences
WHEN OLD.Status='Frozen' AND NEW.Status='Published' AND NOT EXISTS (
    SELECT 1 FROM EctdAuthoringSequencePackBindings b
    JOIN EctdRegulatoryPackSnapshots p ON p.ManifestSha256=b.ManifestSha256
    WHERE b.SequenceId=OLD.SequenceId
)
BEGIN SELECT RAISE(ABORT, 'ECTD_SEQUENCE_PACK_BINDING_REQUIRED'); END;")
        End Sub

        ''' <summary>
        ''' Checks a stored row in two ways: the bytes must hash to the row's digest, and the parsed
        ''' manifest must carry identical identity fields. Any mismatch, or a parse failure, raises
        ''' PACK_EVIDENCE_CORRUPT for that digest.
        ''' </summary>
        Private Shared Sub VerifyStoredEvidence(pack As EctdRegulatoryPackSnapshot,
                                                manifestBytes() As Byte)
            ' Convert.ToHexString produces uppercase text. Lowering it matches the column's
            ' lowercase CHECK, so the ordinal comparison below succeeds only for an exact digest.
            Dim digest As String =
                Convert.ToHexString(SHA256.HashData(manifestBytes)).ToLowerInvariant()
            If Not String.Equals(digest, pack.ManifestSha256, StringComparison.Ordinal) Then
                Throw CorruptEvidence(pack.ManifestSha256)
            End If
            Try
                ' Metadata stored in columns is compared ordinally with the manifest's own fields.
                ' A row edited outside the store, with a different Region for example, fails even
                ' when the bytes hash correctly.
                Dim manifest As RegulatoryContentPackManifest =
                    JsonSerializer.Deserialize(Of RegulatoryContentPackManifest)(manifestBytes)
                If manifest Is Nothing OrElse
                   Not String.Equals(manifest.PackId, pack.PackId, StringComparison.Ordinal) OrElse
                   Not String.Equals(manifest.PackVersion, pack.PackVersion,
                                     StringComparison.Ordinal) OrElse
                   Not String.Equals(manifest.ProfileId, pack.ProfileId, StringComparison.Ordinal) OrElse
                   Not String.Equals(manifest.Standard, pack.Standard, StringComparison.Ordinal) OrElse
                   Not String.Equals(manifest.StandardVersion, pack.StandardVersion,
                                     StringComparison.Ordinal) OrElse
                   Not String.Equals(manifest.Region, pack.Region, StringComparison.Ordinal) OrElse
                   Not String.Equals(manifest.RegionalModuleVersion, pack.RegionalModuleVersion,
                                     StringComparison.Ordinal) OrElse
                   Not String.Equals(manifest.ValidationRulesVersion, pack.ValidationRulesVersion,
                                     StringComparison.Ordinal) Then
                    Throw CorruptEvidence(pack.ManifestSha256)
                End If
            Catch ex As EctdAuthoringException
                ' Passes the mismatch exception thrown inside the Try through unchanged, ahead of
                ' the filtered clause below.
                Throw
            Catch ex As Exception When TypeOf ex Is JsonException OrElse
                                          TypeOf ex Is FormatException OrElse
                                          TypeOf ex Is ArgumentException
                ' Only JSON, format and argument errors become PACK_EVIDENCE_CORRUPT. Any other
                ' exception type propagates as it is.
                Throw CorruptEvidence(pack.ManifestSha256)
            End Try
        End Sub

        ''' <summary>
        ''' The digest travels with the exception, so the caller knows which snapshot failed.
        ''' </summary>
        Private Shared Function CorruptEvidence(digest As String) As EctdAuthoringException
            Return New EctdAuthoringException(
                "PACK_EVIDENCE_CORRUPT",
                "The captured regulatory pack evidence failed its integrity check.",
                digest)
        End Function

        ''' <summary>
        ''' Checks that the required tables, triggers and columns exist, and raises SCHEMA_CORRUPT
        ''' on the first one missing. Extra columns are allowed. The flags add the version 2 objects
        ''' or the two signature columns, depending on the version being checked.
        ''' </summary>
        Private Shared Sub ValidateSchemaObjects(connection As SQLiteConnection,
                                                 transaction As SQLiteTransaction,
                                                 includeBoundArtifacts As Boolean,
                                                 Optional requireLegacySignatureColumns As Boolean = False)
            For Each objectName As String In VersionOneTables
                RequireObject(connection, transaction, "table", objectName)
            Next
            For Each objectName As String In VersionOneTriggers
                RequireObject(connection, transaction, "trigger", objectName)
            Next
            Dim snapshotColumns As New List(Of String) From {
                "ManifestSha256", "PackId", "PackVersion", "ProfileId", "Standard",
                "StandardVersion", "Region", "RegionalModuleVersion",
                "ValidationRulesVersion", "ManifestBytes", "CapturedAtUtc"}
            ' The signature columns are required only while validating version 1 or 2 data, before
            ' the 2-to-3 step drops them.
            If requireLegacySignatureColumns Then
                snapshotColumns.Add("SignatureKeyId")
                snapshotColumns.Add("SignatureBytes")
            End If
            ' The column lists must match the CREATE TABLE statements in EnsureSchema. A column
            ' added to the DDL but left off these lists would not be validated.
            RequireColumns(connection, transaction, SnapshotTableName, snapshotColumns)
            RequireColumns(connection, transaction,
                           ApplicationBindingTableName,
                           {"ApplicationId", "ManifestSha256", "Revision",
                            "BoundAtUtc", "UpdatedAtUtc"})
            RequireColumns(connection, transaction,
                           SequenceBindingTableName,
                           {"SequenceId", "ManifestSha256", "BindingOrigin",
                            "Revision", "BoundAtUtc", "UpdatedAtUtc"})
            ' These artifact columns belong to the table created by EctdBoundPackageArtifactStore,
            ' and are checked here so both stores agree on its shape.
            If includeBoundArtifacts Then
                RequireObject(connection, transaction, "table", "EctdBoundSequenceArtifacts")
                For Each objectName As String In VersionTwoTriggers
                    RequireObject(connection, transaction, "trigger", objectName)
                Next
                RequireColumns(connection, transaction, "EctdBoundSequenceArtifacts",
                               {"SequenceId", "SequenceRevision", "BindingManifestSha256",
                                "BindingRevision", "ArtifactRelativePath", "ArtifactSha256",
                                "ArtifactSize", "PackageManifestSha256", "RecordedAtUtc"})
            End If
        End Sub

        ''' <summary>
        ''' Moves the marker only if it still holds previousVersion. If another writer already moved
        ''' it, zero rows are updated and a MIGRATION_CONFLICT is raised.
        ''' </summary>
        Private Shared Sub AdvanceSchemaVersion(connection As SQLiteConnection,
                                                transaction As SQLiteTransaction,
                                                previousVersion As Integer,
                                                newVersion As Integer)
            Using command As New SQLiteCommand(
                "UPDATE EctdSchemaVersions SET Version=@Version WHERE Component=@Component AND Version=@PreviousVersion;",
                connection, transaction)
                command.Parameters.AddWithValue("@Version", newVersion)
                command.Parameters.AddWithValue("@Component", SchemaComponent)
                command.Parameters.AddWithValue("@PreviousVersion", previousVersion)
                If command.ExecuteNonQuery() <> 1 Then
                    Throw New EctdAuthoringException(
                        "ECTD_PACK_BINDING_SCHEMA_MIGRATION_CONFLICT",
                        "The eCTD regulatory pack binding schema changed during migration.")
                End If
            End Using
        End Sub

        ''' <summary>
        ''' True if even one version 1 table or trigger, or any version 2 object, is present.
        ''' EnsureSchema uses this to reject partial schemas that have no marker.
        ''' </summary>
        Private Shared Function BindingObjectsExist(connection As SQLiteConnection,
                                                    transaction As SQLiteTransaction) As Boolean
            Return VersionOneTables.Any(
                       Function(name) ObjectExists(connection, transaction, "table", name)) OrElse
                   VersionOneTriggers.Any(
                       Function(name) ObjectExists(connection, transaction, "trigger", name)) OrElse
                   BoundArtifactObjectsExist(connection, transaction)
        End Function

        ''' <summary>
        ''' Probes the bound-artifact table and each version 2 trigger separately, so a single
        ''' leftover trigger is enough to return True.
        ''' </summary>
        Private Shared Function BoundArtifactObjectsExist(connection As SQLiteConnection,
                                                          transaction As SQLiteTransaction) As Boolean
            Return ObjectExists(connection, transaction,
                                "table", "EctdBoundSequenceArtifacts") OrElse
                   VersionTwoTriggers.Any(
                       Function(name) ObjectExists(connection, transaction,
                                                   "trigger", name))
        End Function

        ''' <summary>
        ''' The message names the object type and name, for example "trigger
        ''' TR_EctdSequencePackBinding_Update".
        ''' </summary>
        Private Shared Sub RequireObject(connection As SQLiteConnection,
                                         transaction As SQLiteTransaction,
                                         objectType As String,
                                         objectName As String)
            If Not ObjectExists(connection, transaction, objectType, objectName) Then
                Throw SchemaCorrupt("The binding schema is missing required " & objectType & " " & objectName & ".")
            End If
        End Sub

        ''' <summary>
        ''' Looks the object up in sqlite_master by both type and name. A table and a trigger with
        ''' the same name are therefore told apart.
        ''' </summary>
        Private Shared Function ObjectExists(connection As SQLiteConnection,
                                             transaction As SQLiteTransaction,
                                             objectType As String,
                                             objectName As String) As Boolean
            Using command As New SQLiteCommand("SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type=@Type AND name=@Name);",
                                               connection, transaction)
                command.Parameters.AddWithValue("@Type", objectType)
                command.Parameters.AddWithValue("@Name", objectName)
                Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
            End Using
        End Function

        Private Shared Sub RequireColumns(connection As SQLiteConnection,
                                          transaction As SQLiteTransaction,
                                          tableName As String,
                                          requiredColumns As IEnumerable(Of String))
            Dim columns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using command As New SQLiteCommand("PRAGMA table_info([" & tableName & "]);",
                                               connection, transaction)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    Do While reader.Read()
                        columns.Add(TextValue(reader("name")))
                    Loop
                End Using
            End Using
            If requiredColumns.Any(Function(name) Not columns.Contains(name)) Then
                Throw SchemaCorrupt("The binding schema table " & tableName & " has incompatible columns.")
            End If
        End Sub

        Private Shared Function SchemaCorrupt(message As String) As EctdAuthoringException
            Return New EctdAuthoringException("ECTD_PACK_BINDING_SCHEMA_CORRUPT", message)
        End Function

        ''' <summary>
        ''' Returns Nothing when this component has no row, or when the stored value is NULL.
        ''' </summary>
        Private Shared Function ReadSchemaVersion(connection As SQLiteConnection,
                                                  transaction As SQLiteTransaction) As Integer?
            Using command As New SQLiteCommand("SELECT Version FROM EctdSchemaVersions WHERE Component=@Component;",
                                               connection, transaction)
                command.Parameters.AddWithValue("@Component", SchemaComponent)
                Dim value As Object = command.ExecuteScalar()
                If value Is Nothing OrElse value Is DBNull.Value Then
                    Return Nothing
                End If
                Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            End Using
        End Function

        ''' <summary>
        ''' Ordered by PackId, then PackVersion, then digest, so repeated reads list packs in a
        ''' stable order. Each row is verified, so one corrupt snapshot fails the whole read.
        ''' </summary>
        Private Shared Function ReadPacks(connection As SQLiteConnection) As List(Of EctdRegulatoryPackSnapshot)
            Dim result As New List(Of EctdRegulatoryPackSnapshot)()
            Using command As New SQLiteCommand("SELECT * FROM EctdRegulatoryPackSnapshots ORDER BY PackId, PackVersion, ManifestSha256;",
                                               connection)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    Do While reader.Read()
                        result.Add(MapVerifiedPack(reader))
                    Loop
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Reads one snapshot by digest inside the caller's transaction. It returns Nothing when
        ''' there is no such row and throws if the row fails verification.
        ''' </summary>
        Private Shared Function ReadPack(connection As SQLiteConnection,
                                         transaction As SQLiteTransaction,
                                         digest As String) As EctdRegulatoryPackSnapshot
            Using command As New SQLiteCommand("SELECT * FROM EctdRegulatoryPackSnapshots WHERE ManifestSha256=@Digest;",
                                               connection, transaction)
                command.Parameters.AddWithValue("@Digest", digest)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    If Not reader.Read() Then
                        Return Nothing
                    End If
                    Return MapVerifiedPack(reader)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns an empty array for an unknown digest rather than Nothing. CapturePack checks for
        ''' a missing row through ReadPack before it compares these bytes.
        ''' </summary>
        Private Shared Function ReadSnapshotBytes(connection As SQLiteConnection,
                                                  transaction As SQLiteTransaction,
                                                  digest As String) As Byte()
            Using command As New SQLiteCommand("SELECT ManifestBytes FROM EctdRegulatoryPackSnapshots WHERE ManifestSha256=@Digest;",
                                               connection, transaction)
                command.Parameters.AddWithValue("@Digest", digest)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    If Not reader.Read() Then
                        Return Array.Empty(Of Byte)()
                    End If
                    Return CType(reader("ManifestBytes"), Byte())
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Builds bindings from the pre-verified pack lookup instead of joining snapshot rows
        ''' again. Rows come in ApplicationId order.
        ''' </summary>
        Private Shared Function ReadApplicationBindings(connection As SQLiteConnection,
                                                        packs As IReadOnlyDictionary(Of String, EctdRegulatoryPackSnapshot)) As List(Of EctdApplicationPackBinding)
            Dim result As New List(Of EctdApplicationPackBinding)()
            Using command As New SQLiteCommand("SELECT * FROM EctdAuthoringApplicationPackBindings ORDER BY ApplicationId;",
                                               connection)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    Do While reader.Read()
                        Dim digest As String = TextValue(reader("ManifestSha256"))
                        result.Add(New EctdApplicationPackBinding(
                                       TextValue(reader("ApplicationId")), packs(digest),
                                       Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
                                       ParseTimestamp(reader("BoundAtUtc")),
                                       ParseTimestamp(reader("UpdatedAtUtc"))))
                    Loop
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Produces one status for each authoring sequence in SequenceNumber order. A sequence
        ''' without a binding still appears, with its binding set to Nothing.
        ''' </summary>
        Private Shared Function ReadSequenceStatuses(connection As SQLiteConnection,
                                                     bindings As IEnumerable(Of EctdSequencePackBinding)) As List(Of EctdSequenceRegulatoryPackStatus)
            ' The binding dictionary compares SequenceId ordinally, matching the SQL equality on
            ' the primary key. Since that key is unique, ToDictionary never meets a duplicate.
            Dim bindingsBySequence As Dictionary(Of String, EctdSequencePackBinding) =
                bindings.ToDictionary(Function(item) item.SequenceId, StringComparer.Ordinal)
            Dim result As New List(Of EctdSequenceRegulatoryPackStatus)()
            Using command As New SQLiteCommand(
                "SELECT SequenceId, Status FROM EctdAuthoringSequences ORDER BY SequenceNumber;",
                connection)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    Do While reader.Read()
                        Dim sequenceId As String = TextValue(reader("SequenceId"))
                        ' Parsing is case-sensitive, so the stored status text must match an enum
                        ' member exactly. Unknown text throws.
                        Dim status As EctdAuthoringSequenceStatus =
                            CType([Enum].Parse(GetType(EctdAuthoringSequenceStatus),
                                               TextValue(reader("Status")), False),
                                  EctdAuthoringSequenceStatus)
                        Dim binding As EctdSequencePackBinding = Nothing
                        bindingsBySequence.TryGetValue(sequenceId, binding)
                        Dim state As EctdSequenceRegulatoryPackState
                        ' The state combines two facts, whether a binding exists and whether the
                        ' sequence is Draft. Without a binding, a Draft sequence is Missing and
                        ' any other is LegacyMissing. With a binding, it is LegacyDraftEvidence or
                        ' LegacyFrozenEvidence.
                        If binding Is Nothing Then
                            state = If(status = EctdAuthoringSequenceStatus.Draft,
                                       EctdSequenceRegulatoryPackState.Missing,
                                       EctdSequenceRegulatoryPackState.LegacyMissing)
                        Else
                            state = If(status = EctdAuthoringSequenceStatus.Draft,
                                       EctdSequenceRegulatoryPackState.LegacyDraftEvidence,
                                       EctdSequenceRegulatoryPackState.LegacyFrozenEvidence)
                        End If
                        result.Add(New EctdSequenceRegulatoryPackStatus(sequenceId, status, state, binding))
                    Loop
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Like ReadApplicationBindings, this takes packs from the verified lookup. It also parses
        ''' BindingOrigin and orders rows by SequenceId.
        ''' </summary>
        Private Shared Function ReadSequenceBindings(connection As SQLiteConnection,
                                                     packs As IReadOnlyDictionary(Of String, EctdRegulatoryPackSnapshot)) As List(Of EctdSequencePackBinding)
            Dim result As New List(Of EctdSequencePackBinding)()
            Using command As New SQLiteCommand("SELECT * FROM EctdAuthoringSequencePackBindings ORDER BY SequenceId;",
                                               connection)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    Do While reader.Read()
                        Dim digest As String = TextValue(reader("ManifestSha256"))
                        result.Add(New EctdSequencePackBinding(
                                       TextValue(reader("SequenceId")), packs(digest),
                                       ParseOrigin(TextValue(reader("BindingOrigin"))),
                                       Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
                                       ParseTimestamp(reader("BoundAtUtc")),
                                       ParseTimestamp(reader("UpdatedAtUtc"))))
                    Loop
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Expects a row from the binding-to-snapshot join, so binding columns and snapshot
        ''' columns, including ManifestBytes, can be read from the same reader.
        ''' </summary>
        Private Shared Function MapApplicationBinding(reader As SQLiteDataReader) As EctdApplicationPackBinding
            Return New EctdApplicationPackBinding(
                TextValue(reader("ApplicationId")), MapVerifiedPack(reader),
                Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
                ParseTimestamp(reader("BoundAtUtc")),
                ParseTimestamp(reader("UpdatedAtUtc")))
        End Function

        ''' <summary>
        ''' Expects the same joined row shape as MapApplicationBinding, plus the BindingOrigin
        ''' column.
        ''' </summary>
        Private Shared Function MapSequenceBinding(reader As SQLiteDataReader) As EctdSequencePackBinding
            Return New EctdSequencePackBinding(
                TextValue(reader("SequenceId")), MapVerifiedPack(reader),
                ParseOrigin(TextValue(reader("BindingOrigin"))),
                Convert.ToInt64(reader("Revision"), CultureInfo.InvariantCulture),
                ParseTimestamp(reader("BoundAtUtc")),
                ParseTimestamp(reader("UpdatedAtUtc")))
        End Function

        ''' <summary>
        ''' Maps only the snapshot columns and does no verification. All reads in this class go
        ''' through MapVerifiedPack instead.
        ''' </summary>
        Private Shared Function MapPack(reader As SQLiteDataReader) As EctdRegulatoryPackSnapshot
            Return New EctdRegulatoryPackSnapshot(
                TextValue(reader("ManifestSha256")), TextValue(reader("PackId")),
                TextValue(reader("PackVersion")), TextValue(reader("ProfileId")),
                TextValue(reader("Standard")), TextValue(reader("StandardVersion")),
                TextValue(reader("Region")), TextValue(reader("RegionalModuleVersion")),
                TextValue(reader("ValidationRulesVersion")),
                ParseTimestamp(reader("CapturedAtUtc")))
        End Function

        ''' <summary>
        ''' The reader's row must include ManifestBytes, which is why every pack query selects the
        ''' snapshot's full column set.
        ''' </summary>
        Private Shared Function MapVerifiedPack(reader As SQLiteDataReader) As EctdRegulatoryPackSnapshot
            Dim pack As EctdRegulatoryPackSnapshot = MapPack(reader)
            VerifyStoredEvidence(pack, CType(reader("ManifestBytes"), Byte()))
            Return pack
        End Function

        ''' <summary>
        ''' Compares the digest case-insensitively and the eight identity fields ordinally.
        ''' CapturedAtUtc is left out, so recapturing the same manifest later still counts as the
        ''' same identity.
        ''' </summary>
        Private Shared Function SameIdentity(stored As EctdRegulatoryPackSnapshot,
                                             pack As EctdResolvedRegulatoryPack) As Boolean
            Return String.Equals(stored.ManifestSha256, pack.ManifestSha256, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(stored.PackId, pack.PackId, StringComparison.Ordinal) AndAlso
                   String.Equals(stored.PackVersion, pack.PackVersion, StringComparison.Ordinal) AndAlso
                   String.Equals(stored.ProfileId, pack.ProfileId, StringComparison.Ordinal) AndAlso
                   String.Equals(stored.Standard, pack.Standard, StringComparison.Ordinal) AndAlso
                   String.Equals(stored.StandardVersion, pack.StandardVersion, StringComparison.Ordinal) AndAlso
                   String.Equals(stored.Region, pack.Region, StringComparison.Ordinal) AndAlso
                   String.Equals(stored.RegionalModuleVersion, pack.RegionalModuleVersion, StringComparison.Ordinal) AndAlso
                   String.Equals(stored.ValidationRulesVersion, pack.ValidationRulesVersion, StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Both revisions must be absent, or both present and equal. For example, (Nothing,
        ''' Nothing) passes for a first bind, (3, 3) passes, and (Nothing, 1) or (3, Nothing)
        ''' throws.
        ''' </summary>
        Private Shared Sub ValidateExpectedRevision(currentRevision As Long?,
                                                    expectedRevision As Long?,
                                                    entityId As String)
            ' HasValue is compared first, so .Value is read only when both revisions are present.
            If currentRevision.HasValue <> expectedRevision.HasValue OrElse
               (currentRevision.HasValue AndAlso currentRevision.Value <> expectedRevision.Value) Then
                Throw RevisionConflict(entityId, currentRevision)
            End If
        End Sub

        ''' <summary>
        ''' The current revision is included so a caller can reload and retry with that value. It is
        ''' Nothing when no binding exists yet.
        ''' </summary>
        Private Shared Function RevisionConflict(entityId As String,
                                                 currentRevision As Long?) As EctdAuthoringException
            Return New EctdAuthoringException(
                "PACK_BINDING_REVISION_CONFLICT",
                "The eCTD regulatory pack binding changed concurrently.",
                entityId, currentRevision)
        End Function

        ''' <summary>
        ''' Only the exact text 'explicit-sequence' maps to ExplicitSequence. Every other value,
        ''' 'application-default' included, maps to ApplicationDefault.
        ''' </summary>
        Private Shared Function ParseOrigin(value As String) As EctdRegulatoryPackBindingOrigin
            If String.Equals(value, "explicit-sequence", StringComparison.Ordinal) Then
                Return EctdRegulatoryPackBindingOrigin.ExplicitSequence
            End If
            Return EctdRegulatoryPackBindingOrigin.ApplicationDefault
        End Function

        ''' <summary>
        ''' Values are stored as UTC round-trip text. For example, 14:30 at offset +02:00 is written
        ''' as 12:30 with offset +00:00, which keeps the timestamps comparable as text.
        ''' </summary>
        Private Shared Function Timestamp(value As DateTimeOffset) As String
            Return value.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' RoundtripKind reads back the offset that Timestamp wrote. Empty text, which is what
        ''' TextValue returns for NULL, throws a FormatException.
        ''' </summary>
        Private Shared Function ParseTimestamp(value As Object) As DateTimeOffset
            Return DateTimeOffset.Parse(TextValue(value), CultureInfo.InvariantCulture,
                                        DateTimeStyles.RoundtripKind)
        End Function

        ''' <summary>
        ''' Maps NULL and DBNull to an empty string. Otherwise it formats with the invariant
        ''' culture, so numeric columns read as text do not depend on the machine's locale.
        ''' </summary>
        Private Shared Function TextValue(value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Runs one statement without parameters on the given transaction. It is used here only for
        ''' fixed DDL text.
        ''' </summary>
        Private Shared Sub Execute(connection As SQLiteConnection,
                                   transaction As SQLiteTransaction,
                                   sql As String)
            Using command As New SQLiteCommand(sql, connection, transaction)
                command.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
