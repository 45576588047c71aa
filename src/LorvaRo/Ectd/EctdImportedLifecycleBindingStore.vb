' Keeps a write-once SQLite record that binds an authoring application to one imported
' application's lifecycle, with evidence of the sequence, path and SHA-256 it came from.
' EnsureSchema must run, inside the caller's transaction, before Write. It creates the table and
' two triggers that abort any UPDATE or DELETE, and records schema version 1 in the shared
' EctdSchemaVersions table. ReadAll and EnsureSchema check the same four facts: the recorded
' version and whether the table and each trigger exist. Together they separate a database that was
' never set up from one that is partial or of another version. The other readers map rows through
' MapBinding.
Imports System.Data.SQLite
Imports System.Globalization

Namespace Ectd
Friend NotInheritable Class EctdImportedLifecycleBindingStore
    ''' <summary>
    ''' Name checked in sqlite_master by ObjectExists; it must match the table name used in the
    ''' CREATE TABLE and SELECT texts below.
    ''' </summary>
    Friend Const BindingTableName As String = "EctdAuthoringImportedLifecycleBindings"

    ''' <summary>
    ''' Row key in EctdSchemaVersions. That table has Component as its primary key, so it can hold
    ''' rows for other components as well.
    ''' </summary>
    Private Const SchemaComponent As String = "imported-lifecycle-binding"
    ''' <summary>
    ''' The only version accepted; any other recorded value makes EnsureSchema and ReadAll throw the
    ''' unsupported-schema error.
    ''' </summary>
    Private Const CurrentSchemaVersion As Integer = 1
    Private Const UpdateTriggerName As String = "TR_EctdImportedLifecycleBinding_NoUpdate"
    Private Const DeleteTriggerName As String = "TR_EctdImportedLifecycleBinding_NoDelete"

    ''' <summary>
    ''' Private so the type cannot be created; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Sub EnsureSchema(connection As SQLiteConnection, transaction As SQLiteTransaction)
        ' IF NOT EXISTS lets this shared version table be created here without failing when
        ' another component has already made it.
        Execute(connection, transaction,
            "
CREATE TABLE IF NOT EXISTS EctdSchemaVersions (
    Component TEXT NOT NULL PRIMARY KEY,
    Version INTEGER NOT NULL CHECK (Version >= 1)
);")

        Dim schemaVersion = ReadSchemaVersion(connection, transaction)
        Dim tableExists = ObjectExists(connection, transaction, "table", BindingTableName)
        Dim updateTriggerExists = ObjectExists(connection, transaction, "trigger", UpdateTriggerName)
        Dim deleteTriggerExists = ObjectExists(connection, transaction, "trigger", DeleteTriggerName)

        ' A recorded version means setup finished before, so only verification follows and nothing
        ' is created again.
        If schemaVersion.HasValue Then
            If schemaVersion.Value <> CurrentSchemaVersion Then
                Throw New EctdAuthoringException(
                    "ECTD_IMPORTED_LIFECYCLE_BINDING_SCHEMA_UNSUPPORTED",
                    "The imported lifecycle binding schema version is not supported.",
                    Nothing, Nothing, Nothing)
            End If
            If Not tableExists OrElse Not updateTriggerExists OrElse Not deleteTriggerExists Then
                Throw SchemaCorrupt()
            End If
            Return
        End If

        ' With no version row, any of the three objects already present means an earlier setup
        ' stopped partway. Creating the rest would fail or mix states, so it is treated as
        ' corrupt.
        If tableExists OrElse updateTriggerExists OrElse deleteTriggerExists Then
            Throw SchemaCorrupt()
        End If

        ' ApplicationId as primary key and ImportId as UNIQUE allow at most one binding per
        ' application and per import. The CHECKs accept only four digits for sequence numbers, so
        ' "0003" passes and "3" or "00a3" fail. The digest must be 64 lowercase hex characters.
        Execute(connection, transaction,
            "
CREATE TABLE EctdAuthoringImportedLifecycleBindings (
    ApplicationId TEXT NOT NULL PRIMARY KEY,
    ImportId TEXT NOT NULL UNIQUE,
    ImportedLastSequenceNumber TEXT NOT NULL
        CHECK (length(ImportedLastSequenceNumber)=4 AND ImportedLastSequenceNumber NOT GLOB '*[^0-9]*'),
    ImportedApplicationIdentifier TEXT NOT NULL,
    EvidenceSequenceNumber TEXT NOT NULL
        CHECK (length(EvidenceSequenceNumber)=4 AND EvidenceSequenceNumber NOT GLOB '*[^0-9]*'),
    EvidenceSourceRelativePath TEXT NOT NULL,
    EvidenceSha256 TEXT NOT NULL
        CHECK (length(EvidenceSha256)=64 AND EvidenceSha256 NOT GLOB '*[^0-9a-f]*'),
    BoundAtUtc TEXT NOT NULL,
    FOREIGN KEY (ApplicationId) REFERENCES EctdAuthoringApplications(ApplicationId)
);")
        ' Any UPDATE is aborted with the immutable error, so a stored binding can never be
        ' changed.
        Execute(connection, transaction,
            "
CREATE TRIGGER TR_EctdImportedLifecycleBinding_NoUpdate
BEFORE UPDATE ON EctdAuthoringImportedLifecycleBindings
BEGIN
    SELECT RAISE(ABORT, 'ECTD_IMPORTED_LIFECYCLE_BINDING_IMMUTABLE');
END;")
        ' Any DELETE is aborted the same way, so once written a binding can never be removed.
        Execute(connection, transaction,
            "
CREATE TRIGGER TR_EctdImportedLifecycleBinding_NoDelete
BEFORE DELETE ON EctdAuthoringImportedLifecycleBindings
BEGIN
    SELECT RAISE(ABORT, 'ECTD_IMPORTED_LIFECYCLE_BINDING_IMMUTABLE');
END;")

        ' The version row is written last, after the table and both triggers are created in the
        ' same transaction.
        Using command = New SQLiteCommand(
            "INSERT INTO EctdSchemaVersions (Component, Version) VALUES (@Component, @Version);",
            connection, transaction)
            command.Parameters.AddWithValue("@Component", SchemaComponent)
            command.Parameters.AddWithValue("@Version", CurrentSchemaVersion)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs outside any transaction. A database where none of the four objects exists yields an
    ''' empty list rather than an error, so callers can read before EnsureSchema has ever run.
    ''' </summary>
    Friend Shared Function ReadAll(connection As SQLiteConnection) As List(Of EctdImportedLifecycleBinding)
        Dim schemaVersion = ReadSchemaVersion(connection, Nothing)
        Dim tableExists = ObjectExists(connection, Nothing, "table", BindingTableName)
        Dim updateTriggerExists = ObjectExists(connection, Nothing, "trigger", UpdateTriggerName)
        Dim deleteTriggerExists = ObjectExists(connection, Nothing, "trigger", DeleteTriggerName)
        If Not schemaVersion.HasValue AndAlso Not tableExists AndAlso
           Not updateTriggerExists AndAlso Not deleteTriggerExists Then
            Return New List(Of EctdImportedLifecycleBinding)()
        End If
        If schemaVersion.HasValue AndAlso schemaVersion.Value <> CurrentSchemaVersion Then
            Throw New EctdAuthoringException(
                "ECTD_IMPORTED_LIFECYCLE_BINDING_SCHEMA_UNSUPPORTED",
                "The imported lifecycle binding schema version is not supported.",
                Nothing, Nothing, Nothing)
        End If
        ' Reached only when the version is 1 or missing, so any missing piece here means a partial
        ' schema.
        If Not schemaVersion.HasValue OrElse Not tableExists OrElse Not updateTriggerExists OrElse
           Not deleteTriggerExists Then
            Throw SchemaCorrupt()
        End If

        Dim result = New List(Of EctdImportedLifecycleBinding)()
        Using command = New SQLiteCommand(
            "SELECT * FROM EctdAuthoringImportedLifecycleBindings ORDER BY BoundAtUtc, ApplicationId;",
            connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result.Add(MapBinding(reader))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when the application has no binding. The primary key allows at most one row.
    ''' </summary>
    Friend Shared Function ReadForApplication(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        applicationId As String) As EctdImportedLifecycleBinding

        Using command = New SQLiteCommand(
            "SELECT * FROM EctdAuthoringImportedLifecycleBindings WHERE ApplicationId=@ApplicationId;",
            connection, transaction)
            command.Parameters.AddWithValue("@ApplicationId", applicationId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then
                    Return Nothing
                End If
                Return MapBinding(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no binding uses this import id; the UNIQUE constraint allows at most
    ''' one row.
    ''' </summary>
    Friend Shared Function ReadForImport(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        importId As String) As EctdImportedLifecycleBinding

        Using command = New SQLiteCommand(
            "SELECT * FROM EctdAuthoringImportedLifecycleBindings WHERE ImportId=@ImportId;",
            connection, transaction)
            command.Parameters.AddWithValue("@ImportId", importId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then
                    Return Nothing
                End If
                Return MapBinding(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Follows sequence to activity to the activity's application binding. It also requires an
    ''' EctdApplications row carrying the binding's ImportId. A break anywhere in that chain gives
    ''' Nothing, and only the first row read is mapped.
    ''' </summary>
    Friend Shared Function ReadForSequence(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        sequenceId As String) As EctdImportedLifecycleBinding

        Using command = New SQLiteCommand(
"
SELECT binding.*
FROM EctdAuthoringSequences sequence
JOIN EctdRegulatoryActivities activity ON activity.ActivityId=sequence.ActivityId
JOIN EctdAuthoringImportedLifecycleBindings binding
  ON binding.ApplicationId=activity.ApplicationId
JOIN EctdApplications imported
  ON imported.ImportId=binding.ImportId
WHERE sequence.SequenceId=@SequenceId;",
            connection, transaction)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then
                    Return Nothing
                End If
                Return MapBinding(reader)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A second binding for the same application or import, or a value that breaks a CHECK, makes
    ''' the INSERT fail. That exception reaches the caller and nothing is returned.
    ''' </summary>
    Friend Shared Function Write(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        applicationId As String,
        candidate As EctdImportedLifecycleCandidate,
        boundAtUtc As DateTimeOffset) As EctdImportedLifecycleBinding

        Using command = New SQLiteCommand(
"
INSERT INTO EctdAuthoringImportedLifecycleBindings
    (ApplicationId, ImportId, ImportedLastSequenceNumber, ImportedApplicationIdentifier,
     EvidenceSequenceNumber, EvidenceSourceRelativePath, EvidenceSha256, BoundAtUtc)
VALUES
    (@ApplicationId, @ImportId, @LastSequence, @ApplicationIdentifier,
     @EvidenceSequence, @EvidencePath, @EvidenceSha256, @BoundAtUtc);",
            connection, transaction)
            command.Parameters.AddWithValue("@ApplicationId", applicationId)
            command.Parameters.AddWithValue("@ImportId", candidate.ImportId)
            command.Parameters.AddWithValue("@LastSequence", candidate.ImportedLastSequenceNumber)
            command.Parameters.AddWithValue("@ApplicationIdentifier", candidate.ImportedApplicationIdentifier)
            command.Parameters.AddWithValue("@EvidenceSequence", candidate.EvidenceSequenceNumber)
            command.Parameters.AddWithValue("@EvidencePath", candidate.EvidenceSourceRelativePath)
            command.Parameters.AddWithValue("@EvidenceSha256", candidate.EvidenceSha256)
            ' Stored in the round-trip "O" format, which MapBinding parses back with
            ' RoundtripKind, offset included.
            command.Parameters.AddWithValue(
                "@BoundAtUtc",
                boundAtUtc.ToString("O", CultureInfo.InvariantCulture))
            command.ExecuteNonQuery()
        End Using

        ' Reads the row back, so the result holds exactly what SQLite stored, including the
        ' timestamp after its round trip through text.
        Return ReadForApplication(connection, transaction, applicationId)
    End Function

    Private Shared Function MapBinding(
        reader As SQLiteDataReader) As EctdImportedLifecycleBinding

        Dim boundAtUtc As DateTimeOffset
        ' A timestamp that does not parse is reported as schema corruption, not as a format error.
        If Not DateTimeOffset.TryParse(
            Convert.ToString(reader("BoundAtUtc"), CultureInfo.InvariantCulture),
            CultureInfo.InvariantCulture,
            DateTimeStyles.RoundtripKind,
            boundAtUtc) Then

            Throw SchemaCorrupt()
        End If

        Return New EctdImportedLifecycleBinding() With {
            .ApplicationId = Convert.ToString(reader("ApplicationId"), CultureInfo.InvariantCulture),
            .ImportId = Convert.ToString(reader("ImportId"), CultureInfo.InvariantCulture),
            .ImportedLastSequenceNumber =
                Convert.ToString(reader("ImportedLastSequenceNumber"), CultureInfo.InvariantCulture),
            .ImportedApplicationIdentifier =
                Convert.ToString(reader("ImportedApplicationIdentifier"), CultureInfo.InvariantCulture),
            .EvidenceSequenceNumber =
                Convert.ToString(reader("EvidenceSequenceNumber"), CultureInfo.InvariantCulture),
            .EvidenceSourceRelativePath =
                Convert.ToString(reader("EvidenceSourceRelativePath"), CultureInfo.InvariantCulture),
            .EvidenceSha256 = Convert.ToString(reader("EvidenceSha256"), CultureInfo.InvariantCulture),
            .BoundAtUtc = boundAtUtc
        }
    End Function

    ''' <summary>
    ''' Returns Nothing both when the version table is missing and when it has no row for this
    ''' component, so callers see these two cases the same way.
    ''' </summary>
    Private Shared Function ReadSchemaVersion(connection As SQLiteConnection,
                                              transaction As SQLiteTransaction) As Integer?
        If Not ObjectExists(connection, transaction, "table", "EctdSchemaVersions") Then
            Return Nothing
        End If
        Using command = New SQLiteCommand(
            "SELECT Version FROM EctdSchemaVersions WHERE Component=@Component;",
            connection, transaction)
            command.Parameters.AddWithValue("@Component", SchemaComponent)
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
            Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
        End Using
    End Function

    Private Shared Function ObjectExists(connection As SQLiteConnection,
                                         transaction As SQLiteTransaction,
                                         objectType As String,
                                         objectName As String) As Boolean
        Using command = New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type=@Type AND name=@Name);",
            connection, transaction)
            command.Parameters.AddWithValue("@Type", objectType)
            command.Parameters.AddWithValue("@Name", objectName)
            ' EXISTS yields 0 or 1, so any nonzero result means the object is present.
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Returns the exception instead of throwing it, so each caller writes Throw SchemaCorrupt()
    ''' and the stack trace starts at that caller.
    ''' </summary>
    Private Shared Function SchemaCorrupt() As EctdAuthoringException
        Return New EctdAuthoringException(
            "ECTD_IMPORTED_LIFECYCLE_BINDING_SCHEMA_CORRUPT",
            "The imported lifecycle binding schema is incomplete or corrupt.",
            Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Runs one statement with no parameters on the given transaction. It is used only for fixed
    ''' schema text.
    ''' </summary>
    Private Shared Sub Execute(connection As SQLiteConnection,
                               transaction As SQLiteTransaction,
                               sql As String)
        Using command = New SQLiteCommand(sql, connection, transaction)
            command.ExecuteNonQuery()
        End Using
    End Sub
End Class
End Namespace
