' Keeps an append-only SQLite ledger of one bound package artifact per sequence and makes
' publication depend on it. EnsureSchema creates the table, triggers that abort any update or
' delete, and a trigger that blocks a sequence's Frozen-to-Published status change unless a
' matching ledger row exists. Write inserts a record with lowercased digests and a normalized
' path, then reads the stored row back so that repeating the same record succeeds and a differing
' one throws. RequireMatches applies the same check in code. Every method runs on the caller's
' connection and transaction, and EnsureSchema must run before the others.
Option Strict On
Option Explicit On

Imports System.Data.SQLite
Imports System.Globalization

Namespace Ectd

    Friend NotInheritable Class EctdBoundPackageArtifactStore
        Public Const TableName As String = "EctdBoundSequenceArtifacts"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each statement uses IF NOT EXISTS, so repeat calls leave existing objects untouched; an
        ''' existing trigger with the same name keeps its old body.
        ''' </summary>
        Public Shared Sub EnsureSchema(connection As SQLiteConnection, transaction As SQLiteTransaction)
            ' The GLOB checks accept only 64-character lowercase hex digests, which is why
            ' AddParameters lowercases them; a zero size or a revision below 1 is also rejected.
            ' The foreign keys are enforced only when the connection has SQLite foreign key
            ' enforcement turned on.
            Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdBoundSequenceArtifacts (
    SequenceId TEXT NOT NULL PRIMARY KEY,
    SequenceRevision INTEGER NOT NULL CHECK (SequenceRevision>=1),
    BindingManifestSha256 TEXT NOT NULL
        CHECK (length(BindingManifestSha256)=64 AND BindingManifestSha256 NOT GLOB '*[^0-9a-f]*'),
    BindingRevision INTEGER NOT NULL CHECK (BindingRevision>=1),
    ArtifactRelativePath TEXT NOT NULL,
    ArtifactSha256 TEXT NOT NULL
        CHECK (length(ArtifactSha256)=64 AND ArtifactSha256 NOT GLOB '*[^0-9a-f]*'),
    ArtifactSize INTEGER NOT NULL CHECK (ArtifactSize>0),
    PackageManifestSha256 TEXT NOT NULL
        CHECK (length(PackageManifestSha256)=64 AND PackageManifestSha256 NOT GLOB '*[^0-9a-f]*'),
    RecordedAtUtc TEXT NOT NULL,
    FOREIGN KEY (SequenceId) REFERENCES EctdAuthoringSequences(SequenceId),
    FOREIGN KEY (SequenceId) REFERENCES EctdAuthoringSequencePackBindings(SequenceId),
    FOREIGN KEY (BindingManifestSha256) REFERENCES EctdRegulatoryPackSnapshots(ManifestSha256)
);")
            ' With updates and deletes aborted, the first recorded artifact is permanent, and
            ' Write can only report a conflict, never correct a row.
            Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdBoundSequenceArtifacts_Update
BEFORE UPDATE ON EctdBoundSequenceArtifacts
BEGIN SELECT RAISE(ABORT, 'ECTD_BOUND_PACKAGE_ARTIFACT_APPEND_ONLY'); END;")
            Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdBoundSequenceArtifacts_Delete
BEFORE DELETE ON EctdBoundSequenceArtifacts
BEGIN SELECT RAISE(ABORT, 'ECTD_BOUND_PACKAGE_ARTIFACT_APPEND_ONLY'); END;")
            ' Fires only on the Frozen-to-Published transition. The new row's path, digest and
            ' size must equal a ledger row recorded for the old Revision, whose binding digest and
            ' revision still equal the current binding row. Digests compare through lower(), but
            ' the path comparison is exact, so the sequence must carry the same normalized
            ' forward-slash path.
            Execute(connection, transaction, "
CREATE TRIGGER IF NOT EXISTS TR_EctdAuthoringSequence_RequireBoundArtifactBeforePublish
BEFORE UPDATE OF Status ON EctdAuthoringSequences
WHEN OLD.Status='Frozen' AND NEW.Status='Published' AND NOT EXISTS (
    SELECT 1
    FROM EctdBoundSequenceArtifacts r
    JOIN EctdAuthoringSequencePackBindings b ON b.SequenceId=r.SequenceId
    WHERE r.SequenceId=OLD.SequenceId
      AND r.SequenceRevision=OLD.Revision
      AND r.BindingManifestSha256=b.ManifestSha256
      AND r.BindingRevision=b.Revision
      AND r.ArtifactRelativePath=NEW.ArtifactRelativePath
      AND lower(r.ArtifactSha256)=lower(NEW.ArtifactSha256)
      AND r.ArtifactSize=NEW.ArtifactSize
)
BEGIN SELECT RAISE(ABORT, 'ECTD_BOUND_PACKAGE_RECORD_REQUIRED'); END;")
        End Sub

        ''' <summary>
        ''' Returns True when this call inserted the row and False when an identical row already
        ''' existed. INSERT OR IGNORE also skips rows that fail a CHECK; with nothing read back,
        ''' that case surfaces as the conflict exception.
        ''' </summary>
        Public Shared Function Write(connection As SQLiteConnection, transaction As SQLiteTransaction, record As EctdBoundPackageArtifactRecord) As Boolean
            Dim inserted As Boolean
            Using command As New SQLiteCommand("
INSERT OR IGNORE INTO EctdBoundSequenceArtifacts
    (SequenceId, SequenceRevision, BindingManifestSha256, BindingRevision,
     ArtifactRelativePath, ArtifactSha256, ArtifactSize,
     PackageManifestSha256, RecordedAtUtc)
VALUES
    (@SequenceId, @SequenceRevision, @BindingDigest, @BindingRevision,
     @ArtifactPath, @ArtifactSha256, @ArtifactSize,
     @ManifestSha256, @RecordedAtUtc);", connection, transaction)
                AddParameters(command, record)
                ' ExecuteNonQuery gives 1 for a new row and 0 for an ignored insert.
                inserted = command.ExecuteNonQuery() = 1
            End Using
            ' SameRecord ignores RecordedAtUtc, so a retry with a later timestamp still matches;
            ' so do an uppercase digest and a backslash path such as m1\index.xml against the
            ' stored m1/index.xml.
            Dim existing = Read(connection, transaction, record.SequenceId)
            If existing Is Nothing OrElse Not SameRecord(existing, record) Then Throw New EctdAuthoringException("BOUND_PACKAGE_ARTIFACT_CONFLICT", "A different bound package artifact was already recorded for the sequence.", record.SequenceId, Nothing, Nothing)
            Return inserted
        End Function

        ''' <summary>
        ''' Any missing row or any difference from the sequence revision, the binding revision, the
        ''' pack manifest digest, or the receipt's path, digest or size throws. The receipt path is
        ''' normalized first, so \m1\index.xml compares as m1/index.xml. PackageManifestSha256 is
        ''' not checked here.
        ''' </summary>
        Public Shared Sub RequireMatches(connection As SQLiteConnection, transaction As SQLiteTransaction, sequence As EctdAuthoringSequence, binding As EctdSequencePackBinding, receipt As EctdArtifactReceipt)
            Dim record = Read(connection, transaction, sequence.SequenceId)
            If record Is Nothing OrElse record.SequenceRevision <> sequence.Revision OrElse
               record.BindingRevision <> binding.Revision OrElse
               Not String.Equals(record.BindingManifestSha256, binding.Pack.ManifestSha256, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(record.ArtifactRelativePath, NormalizeRelativePath(receipt.ProjectRelativePath), StringComparison.Ordinal) OrElse
               Not String.Equals(record.ArtifactSha256, receipt.Sha256, StringComparison.OrdinalIgnoreCase) OrElse
               record.ArtifactSize <> receipt.Size Then
                Throw New EctdAuthoringException("BOUND_PACKAGE_RECORD_REQUIRED", "Publication requires the canonical artifact recorded by the exact bound pack builder.", sequence.SequenceId, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when no row exists; the primary key allows at most one.
        ''' </summary>
        Private Shared Function Read(connection As SQLiteConnection, transaction As SQLiteTransaction, sequenceId As String) As EctdBoundPackageArtifactRecord
            Using command As New SQLiteCommand("SELECT * FROM EctdBoundSequenceArtifacts WHERE SequenceId=@SequenceId;", connection, transaction)
                command.Parameters.AddWithValue("@SequenceId", sequenceId)
                Using reader = command.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    ' RoundtripKind parses the "O" text written by AddParameters back with its
                    ' offset.
                    Return New EctdBoundPackageArtifactRecord With {
                        .SequenceId = TextValue(reader("SequenceId")),
                        .SequenceRevision = Convert.ToInt64(reader("SequenceRevision"), CultureInfo.InvariantCulture),
                        .BindingManifestSha256 = TextValue(reader("BindingManifestSha256")),
                        .BindingRevision = Convert.ToInt64(reader("BindingRevision"), CultureInfo.InvariantCulture),
                        .ArtifactRelativePath = TextValue(reader("ArtifactRelativePath")),
                        .ArtifactSha256 = TextValue(reader("ArtifactSha256")),
                        .ArtifactSize = Convert.ToInt64(reader("ArtifactSize"), CultureInfo.InvariantCulture),
                        .PackageManifestSha256 = TextValue(reader("PackageManifestSha256")),
                        .RecordedAtUtc = DateTimeOffset.Parse(TextValue(reader("RecordedAtUtc")), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)}
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Digests compare case-insensitively and paths after normalization, matching the forms
        ''' AddParameters stores.
        ''' </summary>
        Private Shared Function SameRecord(left As EctdBoundPackageArtifactRecord, right As EctdBoundPackageArtifactRecord) As Boolean
            Return String.Equals(left.SequenceId, right.SequenceId, StringComparison.Ordinal) AndAlso
                   left.SequenceRevision = right.SequenceRevision AndAlso
                   String.Equals(left.BindingManifestSha256, right.BindingManifestSha256, StringComparison.OrdinalIgnoreCase) AndAlso
                   left.BindingRevision = right.BindingRevision AndAlso
                   String.Equals(NormalizeRelativePath(left.ArtifactRelativePath), NormalizeRelativePath(right.ArtifactRelativePath), StringComparison.Ordinal) AndAlso
                   String.Equals(left.ArtifactSha256, right.ArtifactSha256, StringComparison.OrdinalIgnoreCase) AndAlso
                   left.ArtifactSize = right.ArtifactSize AndAlso
                   String.Equals(left.PackageManifestSha256, right.PackageManifestSha256, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Lowercasing and path normalization here let the CHECK constraints pass and make the
        ''' stored path line up with the publish trigger and RequireMatches.
        ''' </summary>
        Private Shared Sub AddParameters(command As SQLiteCommand, record As EctdBoundPackageArtifactRecord)
            command.Parameters.AddWithValue("@SequenceId", record.SequenceId)
            command.Parameters.AddWithValue("@SequenceRevision", record.SequenceRevision)
            command.Parameters.AddWithValue("@BindingDigest", record.BindingManifestSha256.ToLowerInvariant())
            command.Parameters.AddWithValue("@BindingRevision", record.BindingRevision)
            command.Parameters.AddWithValue("@ArtifactPath", NormalizeRelativePath(record.ArtifactRelativePath))
            command.Parameters.AddWithValue("@ArtifactSha256", record.ArtifactSha256.ToLowerInvariant())
            command.Parameters.AddWithValue("@ArtifactSize", record.ArtifactSize)
            command.Parameters.AddWithValue("@ManifestSha256", record.PackageManifestSha256.ToLowerInvariant())
            command.Parameters.AddWithValue("@RecordedAtUtc", record.RecordedAtUtc.ToString("O", CultureInfo.InvariantCulture))
        End Sub

        ''' <summary>
        ''' Nothing becomes empty, backslashes become forward slashes and leading slashes are
        ''' dropped, so \\a\b gives a/b; inner double slashes and dot segments stay as they are.
        ''' </summary>
        Private Shared Function NormalizeRelativePath(value As String) As String
            Return If(value, String.Empty).Replace("\"c, "/"c).TrimStart("/"c)
        End Function

        ''' <summary>
        ''' Maps Nothing and DBNull to an empty string, so Read never yields a null string property.
        ''' </summary>
        Private Shared Function TextValue(value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Runs on the caller's transaction, so schema creation commits or rolls back with it.
        ''' </summary>
        Private Shared Sub Execute(connection As SQLiteConnection, transaction As SQLiteTransaction, sql As String)
            Using command As New SQLiteCommand(sql, connection, transaction)
                command.ExecuteNonQuery()
            End Using
        End Sub
    End Class

End Namespace
