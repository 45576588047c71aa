' Binds verified regulatory packs to eCTD applications and Draft sequences in a project's
' PRSYS/ProjectDB.db. It reads those bindings and captured pack evidence back, and records
' packages built from a Frozen sequence's binding. Every write goes through ExecuteWrite, which
' opens one SQLite transaction, ensures the authoring schema and commits only if the supplied
' lambda returns normally. Every entry point first resolves and vets the project folder through
' ValidateNativeProject, so only native eCTD projects are touched. Store-level failures raised as
' SQLite errors are mapped to the same domain error codes that the in-code checks throw, so
' callers see one error vocabulary.
Imports System.Data.SQLite
Imports System.IO
Imports System.Text.Json
Imports LorvaRo.RegulatoryPacks

Namespace Ectd
''' <summary>
''' Validates and mutates exact regulatory pack bindings inside native project transactions.
''' </summary>
Public NotInheritable Class EctdRegulatoryPackBindingService
    ''' <summary>
    ''' Private constructor so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Binds a pack to an application and returns the stored binding. expectedBindingRevision is
    ''' passed to the store for optimistic concurrency; a mismatch surfaces as
    ''' PACK_BINDING_REVISION_CONFLICT through MapSqlError.
    ''' </summary>
    Public Shared Function BindApplicationPack(
            projectFolder As String,
            applicationId As String,
            expectedBindingRevision As Long?,
            pack As EctdResolvedRegulatoryPack,
            Optional operationContext As DossierOperationContext = Nothing) _
            As EctdApplicationPackBinding
        ' Arguments are validated before any database work, so bad input fails without opening the
        ' project.
        applicationId = RequiredId(applicationId, "APPLICATION_ID_REQUIRED")
        RequireBindablePack(pack)
        Dim activeContext = BindingContext(operationContext)
        activeContext.ThrowIfCancellationRequested()
        ' Progress is reported once with zero counts, before the write starts.
        activeContext.Report("ectd-pack-binding.application", 0, 0, "")
        Return ExecuteWrite(
            projectFolder,
            Function(connection, transaction)
                RequireEntity(connection, transaction, "EctdAuthoringApplications", "ApplicationId", applicationId)
                Dim current = EctdRegulatoryPackBindingStore.ReadApplicationBinding(connection, transaction, applicationId)
                ' The profile boundary is enforced only once the application has sequences. An
                ' application with an existing binding but no sequences may be rebound to any
                ' profile, region or standard.
                If current IsNot Nothing AndAlso ApplicationHasSequences(connection, transaction, applicationId) Then
                    EnsureSameProfileBoundary(current.Pack, pack, applicationId)
                End If

                Dim timestamp = DateTimeOffset.UtcNow
                ' The pack is captured as a snapshot first, because the binding row refers to the
                ' snapshot rather than to the resolved pack object.
                Dim snapshot = EctdRegulatoryPackBindingStore.CapturePack(connection, transaction, pack, timestamp)
                Dim binding = EctdRegulatoryPackBindingStore.WriteApplicationBinding(
                    connection,
                    transaction,
                    applicationId,
                    snapshot,
                    expectedBindingRevision,
                    timestamp)
                ' An event is written for a first binding or when the returned revision differs
                ' from the one read earlier. If the store hands back the same revision, no event
                ' is inserted.
                If current Is Nothing OrElse current.Revision <> binding.Revision Then
                    EctdAuthoringStore.InsertEvent(
                        connection,
                        transaction,
                        timestamp,
                        "application",
                        applicationId,
                        "regulatory-pack-bound",
                        String.Empty,
                        String.Empty,
                        activeContext.OperationId,
                        PackMetadata(binding.Pack))
                End If
                Return binding
            End Function,
            applicationId)
    End Function

    ''' <summary>
    ''' Binds a pack to one sequence. This is allowed only while the sequence is Draft, and the pack
    ''' must keep the profile boundary of the parent application's binding, if that application has
    ''' one.
    ''' </summary>
    Public Shared Function BindSequencePack(
            projectFolder As String,
            sequenceId As String,
            expectedBindingRevision As Long?,
            pack As EctdResolvedRegulatoryPack,
            Optional operationContext As DossierOperationContext = Nothing) _
            As EctdSequencePackBinding
        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        RequireBindablePack(pack)
        Dim activeContext = BindingContext(operationContext)
        activeContext.ThrowIfCancellationRequested()
        activeContext.Report("ectd-pack-binding.sequence", 0, 0, "")
        Return ExecuteWrite(
            projectFolder,
            Function(connection, transaction)
                ' ReadSequenceStatus throws SEQUENCE_NOT_FOUND for an unknown id, so the checks
                ' below always run against an existing sequence.
                Dim status = ReadSequenceStatus(connection, transaction, sequenceId)
                ' The status text is compared ordinally, so only the exact stored value "Draft"
                ' passes; "draft" would be refused.
                If Not String.Equals(status, "Draft", StringComparison.Ordinal) Then
                    Throw DomainError(
                        "SEQUENCE_PACK_BINDING_IMMUTABLE",
                        "A regulatory pack can be bound only while the sequence is Draft.",
                        sequenceId)
                End If

                Dim application = ReadSequenceApplicationBinding(connection, transaction, sequenceId)
                ' With no bound application, there is no boundary to enforce and any bindable pack
                ' is accepted.
                If application IsNot Nothing Then
                    EnsureSameProfileBoundary(application.Pack, pack, sequenceId)
                End If
                Dim current = EctdRegulatoryPackBindingStore.ReadSequenceBinding(connection, transaction, sequenceId)
                Dim timestamp = DateTimeOffset.UtcNow
                Dim snapshot = EctdRegulatoryPackBindingStore.CapturePack(connection, transaction, pack, timestamp)
                Dim binding = EctdRegulatoryPackBindingStore.WriteSequenceBinding(
                    connection,
                    transaction,
                    sequenceId,
                    snapshot,
                    expectedBindingRevision,
                    timestamp)
                If current Is Nothing OrElse current.Revision <> binding.Revision Then
                    ' The sequence status is passed as both the before and the after value,
                    ' because binding a pack does not change the status.
                    EctdAuthoringStore.InsertEvent(
                        connection,
                        transaction,
                        timestamp,
                        "sequence",
                        sequenceId,
                        "regulatory-pack-bound",
                        status,
                        status,
                        activeContext.OperationId,
                        PackMetadata(binding.Pack))
                End If
                Return binding
            End Function,
            sequenceId)
    End Function

    ''' <summary>
    ''' Returns every snapshot, application binding and sequence binding in one read-only pass. A
    ''' project whose pack tables were never created still yields an empty result instead of an
    ''' error.
    ''' </summary>
    Public Shared Function ReadBindings(
            projectFolder As String,
            Optional operationContext As DossierOperationContext = Nothing) _
            As EctdRegulatoryPackBindingSnapshot
        BindingContext(operationContext).ThrowIfCancellationRequested()
        Dim databasePath = ValidateNativeProject(projectFolder)
        Try
            Using connection As New SQLiteConnection(
                (New SQLiteConnectionStringBuilder With {.DataSource = If(databasePath.StartsWith("\"), "\", "") & databasePath}).ToString() & ";Version=3;Read Only=True;")
                connection.Open()
                ' When the snapshot table is absent, the schema is validated only if a schema
                ' version is recorded, so an unrecorded version leads straight to the empty
                ' result.
                If Not TableExists(connection, "EctdRegulatoryPackSnapshots") Then
                    If EctdRegulatoryPackBindingStore.HasSchemaVersion(connection) Then
                        EctdRegulatoryPackBindingStore.ValidateReadableSchema(connection)
                    End If
                    Return New EctdRegulatoryPackBindingSnapshot(
                        Array.Empty(Of EctdRegulatoryPackSnapshot)(),
                        Array.Empty(Of EctdApplicationPackBinding)(),
                        Array.Empty(Of EctdSequencePackBinding)(),
                        If(TableExists(connection, "EctdAuthoringSequences"),
                           EctdRegulatoryPackBindingStore.ReadUninitializedStatuses(connection),
                           Array.Empty(Of EctdSequenceRegulatoryPackStatus)()))
                End If
                EctdRegulatoryPackBindingStore.ValidateReadableSchema(connection)
                Return EctdRegulatoryPackBindingStore.ReadAll(connection)
            End Using
        Catch ex As EctdAuthoringException
            Throw
        Catch ex As Exception
            Throw New EctdAuthoringException(
                "PACK_BINDING_READ_FAILED",
                "The eCTD regulatory pack bindings could not be read.",
                Nothing,
                Nothing,
                ex)
        End Try
    End Function

    ''' <summary>
    ''' Looks up captured pack evidence by manifest digest in a read-only connection. A missing
    ''' table and a missing row both give the same PACK_EVIDENCE_NOT_FOUND error.
    ''' </summary>
    Public Shared Function ReadCapturedPackEvidence(
            projectFolder As String,
            manifestSha256 As String,
            Optional operationContext As DossierOperationContext = Nothing) _
            As EctdRegulatoryPackEvidence
        ' The digest is normalised to lowercase before the lookup, so "AB12…" and "ab12…" locate
        ' the same evidence.
        manifestSha256 = RequiredDigest(manifestSha256)
        BindingContext(operationContext).ThrowIfCancellationRequested()
        Dim databasePath = ValidateNativeProject(projectFolder)
        Try
            Using connection As New SQLiteConnection(
                (New SQLiteConnectionStringBuilder With {.DataSource = If(databasePath.StartsWith("\"), "\", "") & databasePath}).ToString() & ";Version=3;Read Only=True;")
                connection.Open()
                If Not TableExists(connection, "EctdRegulatoryPackSnapshots") Then
                    If EctdRegulatoryPackBindingStore.HasSchemaVersion(connection) Then
                        EctdRegulatoryPackBindingStore.ValidateReadableSchema(connection)
                    End If
                    Throw DomainError(
                        "PACK_EVIDENCE_NOT_FOUND",
                        "The requested regulatory pack evidence was not captured.",
                        manifestSha256)
                End If
                EctdRegulatoryPackBindingStore.ValidateReadableSchema(connection)
                Dim evidence = EctdRegulatoryPackBindingStore.ReadEvidence(connection, manifestSha256)
                If evidence Is Nothing Then
                    Throw DomainError(
                        "PACK_EVIDENCE_NOT_FOUND",
                        "The requested regulatory pack evidence was not captured.",
                        manifestSha256)
                End If
                Return evidence
            End Using
        Catch ex As EctdAuthoringException
            Throw
        Catch ex As Exception
            Throw New EctdAuthoringException(
                "PACK_EVIDENCE_READ_FAILED",
                "The captured regulatory pack evidence could not be read.",
                manifestSha256,
                Nothing,
                ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the sequence revision together with its binding for packaging. It runs through
    ''' ExecuteWrite, so the schema is ensured and the status check and binding read share one
    ''' transaction.
    ''' </summary>
    Friend Shared Function ReadFrozenSequenceBinding(
            projectFolder As String,
            sequenceId As String,
            Optional operationContext As DossierOperationContext = Nothing) _
            As EctdFrozenSequencePackBinding
        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        BindingContext(operationContext).ThrowIfCancellationRequested()
        Return ExecuteWrite(
            projectFolder,
            Function(connection, transaction)
                Dim sequence = EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId)
                If sequence Is Nothing Then
                    Throw DomainError("SEQUENCE_NOT_FOUND", "The authoring sequence was not found.", sequenceId)
                End If
                ' Only Frozen sequences qualify. The revision returned here is what
                ' RecordBoundPackageArtifact later expects unchanged.
                If sequence.Status <> EctdAuthoringSequenceStatus.Frozen Then
                    Throw DomainError("SEQUENCE_NOT_FROZEN", "Only a Frozen sequence can be packaged.", sequenceId)
                End If
                Dim binding = EctdRegulatoryPackBindingStore.ReadSequenceBinding(
                    connection,
                    transaction,
                    sequenceId)
                If binding Is Nothing Then
                    Throw DomainError(
                        "SEQUENCE_PACK_BINDING_REQUIRED",
                        "The sequence has no exact regulatory pack binding.",
                        sequenceId)
                End If
                ' The sequence revision is paired with the binding so a later record step can
                ' detect changes made during packaging.
                Return New EctdFrozenSequencePackBinding(sequence.Revision, binding)
            End Function,
            sequenceId)
    End Function

    ''' <summary>
    ''' Records a package artifact built from a Frozen sequence's binding. Every argument is
    ''' validated before the project is opened. Inside the transaction, the sequence revision,
    ''' binding revision and binding digest must all still match what the caller read through
    ''' ReadFrozenSequenceBinding.
    ''' </summary>
    Friend Shared Sub RecordBoundPackageArtifact(
            projectFolder As String,
            sequenceId As String,
            expectedSequenceRevision As Long,
            expectedBindingRevision As Long,
            expectedBindingManifestSha256 As String,
            receipt As EctdArtifactReceipt,
            packageManifestSha256 As String,
            Optional operationContext As DossierOperationContext = Nothing)
        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        ' Revisions start at 1, so zero or a negative value cannot belong to a stored sequence or
        ' binding.
        If expectedSequenceRevision < 1 Then
            Throw DomainError("SEQUENCE_REVISION_INVALID", "The expected sequence revision is invalid.", sequenceId)
        End If
        If expectedBindingRevision < 1 Then
            Throw DomainError(
                "PACK_BINDING_REVISION_INVALID",
                "The expected pack binding revision is invalid.",
                sequenceId)
        End If
        expectedBindingManifestSha256 = RequiredDigest(expectedBindingManifestSha256)
        If receipt Is Nothing Then
            Throw DomainError("ARTIFACT_RECEIPT_REQUIRED", "An artifact receipt is required.")
        End If
        ' Both digests pass through RequiredDigest, so the record stores lowercase hex even if the
        ' caller passed uppercase.
        packageManifestSha256 = RequiredDigest(packageManifestSha256)
        Dim activeContext = BindingContext(operationContext)
        activeContext.ThrowIfCancellationRequested()

        ExecuteWrite(
            projectFolder,
            Function(connection, transaction)
                Dim sequence = EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId)
                If sequence Is Nothing Then
                    Throw DomainError("SEQUENCE_NOT_FOUND", "The authoring sequence was not found.", sequenceId)
                End If
                If sequence.Status <> EctdAuthoringSequenceStatus.Frozen Then
                    Throw DomainError(
                        "SEQUENCE_NOT_FROZEN",
                        "A bound package artifact can be recorded only for a Frozen sequence.",
                        sequenceId)
                End If
                ' If the sequence was edited after ReadFrozenSequenceBinding returned revision 3,
                ' it now reads 4, so the recording is refused.
                If sequence.Revision <> expectedSequenceRevision Then
                    Throw DomainError(
                        "SEQUENCE_REVISION_CONFLICT",
                        "The sequence changed while its bound package was being created.",
                        sequenceId)
                End If
                Dim binding = EctdRegulatoryPackBindingStore.ReadSequenceBinding(
                    connection,
                    transaction,
                    sequenceId)
                If binding Is Nothing Then
                    Throw DomainError(
                        "SEQUENCE_PACK_BINDING_REQUIRED",
                        "The sequence has no exact regulatory pack binding.",
                        sequenceId)
                End If
                ' The manifest digest is compared case-insensitively because the stored snapshot
                ' digest is not lowercased here, while the expected digest already is.
                If binding.Revision <> expectedBindingRevision OrElse
                   Not String.Equals(
                       binding.Pack.ManifestSha256,
                       expectedBindingManifestSha256,
                       StringComparison.OrdinalIgnoreCase) Then
                    Throw DomainError(
                        "PACK_BINDING_CHANGED",
                        "The exact regulatory pack binding changed while the package was being created.",
                        sequenceId)
                End If
                Dim timestamp = DateTimeOffset.UtcNow
                ' The receipt digest is validated at this point, inside the transaction, so a
                ' malformed receipt aborts the whole write and nothing is committed.
                Dim artifactRecorded = EctdBoundPackageArtifactStore.Write(
                    connection,
                    transaction,
                    New EctdBoundPackageArtifactRecord With {
                        .SequenceId = sequenceId,
                        .SequenceRevision = expectedSequenceRevision,
                        .BindingManifestSha256 = expectedBindingManifestSha256,
                        .BindingRevision = expectedBindingRevision,
                        .ArtifactRelativePath = receipt.ProjectRelativePath,
                        .ArtifactSha256 = RequiredDigest(receipt.Sha256),
                        .ArtifactSize = receipt.Size,
                        .PackageManifestSha256 = packageManifestSha256,
                        .RecordedAtUtc = timestamp
                    })
                ' The event is inserted only when the store reports that the record was written; a
                ' False result commits no event.
                If artifactRecorded Then
                    EctdAuthoringStore.InsertEvent(
                        connection,
                        transaction,
                        timestamp,
                        "sequence",
                        sequenceId,
                        "bound-package-recorded",
                        sequence.Status.ToString(),
                        sequence.Status.ToString(),
                        activeContext.OperationId,
                        JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                            {"manifestSha256", binding.Pack.ManifestSha256},
                            {"artifactPath", receipt.ProjectRelativePath},
                            {"artifactSha256", receipt.Sha256},
                            {"packageManifestSha256", packageManifestSha256}}))
                End If
                ' ExecuteWrite is generic and needs a result, so this Sub returns a dummy True
                ' that is discarded.
                Return True
            End Function,
            sequenceId)
    End Sub

    ''' <summary>
    ''' Runs action inside one transaction on a writable connection and returns its result. Commit
    ''' happens only after action returns. An exception leaves the transaction uncommitted, and
    ''' disposing it rolls the work back.
    ''' </summary>
    Private Shared Function ExecuteWrite(Of T)(
            projectFolder As String,
            action As Func(Of SQLiteConnection, SQLiteTransaction, T),
            entityId As String) As T
        Dim databasePath = ValidateNativeProject(projectFolder)
        Try
            Using connection As New SQLiteConnection(
                (New SQLiteConnectionStringBuilder With {.DataSource = If(databasePath.StartsWith("\"), "\", "") & databasePath}).ToString() & ";Version=3;BusyTimeout=10000;")
                connection.Open()
                Using command As New SQLiteCommand("PRAGMA foreign_keys=ON;", connection)
                    command.ExecuteNonQuery()
                End Using
                Using transaction As SQLiteTransaction = connection.BeginTransaction()
                    ' The schema is ensured inside the same transaction, so schema creation and
                    ' the caller's changes commit or roll back together.
                    EctdAuthoringStore.EnsureSchema(connection, transaction)
                    Dim result = action(connection, transaction)
                    transaction.Commit()
                    Return result
                End Using
            End Using
        Catch ex As EctdAuthoringException
            ' Domain errors and cancellations keep their own type. SQLite errors are translated by
            ' MapSqlError, and anything else becomes PACK_BINDING_WRITE_FAILED carrying entityId.
            Throw
        Catch ex As OperationCanceledException
            Throw
        Catch ex As SQLiteException
            Throw MapSqlError(ex, entityId)
        Catch ex As Exception
            Throw New EctdAuthoringException(
                "PACK_BINDING_WRITE_FAILED",
                "The eCTD regulatory pack binding could not be saved.",
                entityId,
                Nothing,
                ex)
        End Try
    End Function

    ''' <summary>
    ''' Turns a project folder into the path of its database. It rejects blank or unparsable paths,
    ''' a missing database, reparse points, and projects whose metadata does not name an eCTD
    ''' dossier standard.
    ''' </summary>
    Private Shared Function ValidateNativeProject(projectFolder As String) As String
        If String.IsNullOrWhiteSpace(projectFolder) Then
            Throw DomainError("PROJECT_PATH_REQUIRED", "Project folder is required.")
        End If

        Dim projectRoot As String
        Try
            ' The folder is trimmed, made absolute and stripped of a trailing separator, so
            ' "C:\Proj\ " and "C:\Proj" give the same root.
            projectRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(projectFolder.Trim()))
        Catch ex As Exception
            Throw DomainError("PROJECT_PATH_INVALID", "Project folder is invalid.")
        End Try
        Dim databasePath = Path.Combine(projectRoot, "PRSYS", "ProjectDB.db")
        If Not File.Exists(databasePath) Then
            Throw DomainError("PROJECT_DATABASE_MISSING", "PRSYS/ProjectDB.db was not found.")
        End If
        EnsureNoReparsePoints(projectRoot, databasePath)

        Using connection As New SQLiteConnection(
            (New SQLiteConnectionStringBuilder With {.DataSource = If(databasePath.StartsWith("\"), "\", "") & databasePath}).ToString() & ";Version=3;Read Only=True;")
            connection.Open()
            ' Metadata is read on a separate read-only connection that is closed before the caller
            ' opens its own.
            Dim metadata = ProjectMetadataStore.Read(connection, Nothing)
            ' Missing metadata counts the same as a non-eCTD standard.
            If metadata Is Nothing OrElse
               Not ProjectRegulatoryProfile.IsEctd(metadata.DossierStandard) Then
                Throw DomainError(
                    "PROJECT_NOT_NATIVE_ECTD",
                    "The selected project is not a native eCTD project.")
            End If
        End Using
        Return databasePath
    End Function

    ''' <summary>
    ''' Allows a replacement pack only when the profile id, standard, standard version and region
    ''' all match ordinally. The pack id and pack version may differ, so a newer pack of the same
    ''' profile stays within the boundary.
    ''' </summary>
    Private Shared Sub EnsureSameProfileBoundary(
            current As EctdRegulatoryPackSnapshot,
            replacement As EctdResolvedRegulatoryPack,
            entityId As String)
        If Not String.Equals(current.ProfileId, replacement.ProfileId, StringComparison.Ordinal) OrElse
           Not String.Equals(current.Standard, replacement.Standard, StringComparison.Ordinal) OrElse
           Not String.Equals(current.StandardVersion, replacement.StandardVersion, StringComparison.Ordinal) OrElse
           Not String.Equals(current.Region, replacement.Region, StringComparison.Ordinal) Then
            Throw DomainError(
                "PACK_PROFILE_BOUNDARY_CHANGE",
                "A different regulatory profile or market requires a separate application.",
                entityId)
        End If
    End Sub

    ''' <summary>
    ''' EXISTS returns 1 when any sequence belongs to any activity of the application, and 0
    ''' otherwise.
    ''' </summary>
    Private Shared Function ApplicationHasSequences(
            connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            applicationId As String) As Boolean
        Using command As New SQLiteCommand(
            "
SELECT EXISTS(
    SELECT 1 FROM EctdRegulatoryActivities a
    JOIN EctdAuthoringSequences s ON s.ActivityId=a.ActivityId
    WHERE a.ApplicationId=@ApplicationId
);",
            connection,
            transaction)
            command.Parameters.AddWithValue("@ApplicationId", applicationId)
            Return Convert.ToInt32(command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Finds the sequence's application through its activity and returns that application's
    ''' binding. It returns Nothing when no joined row exists or the application has no binding.
    ''' </summary>
    Private Shared Function ReadSequenceApplicationBinding(
            connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            sequenceId As String) As EctdApplicationPackBinding
        Using command As New SQLiteCommand(
            "
SELECT a.ApplicationId
FROM EctdAuthoringSequences s
JOIN EctdRegulatoryActivities a ON a.ActivityId=s.ActivityId
WHERE s.SequenceId=@SequenceId;",
            connection,
            transaction)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return Nothing
            End If
            Return EctdRegulatoryPackBindingStore.ReadApplicationBinding(
                connection,
                transaction,
                Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        End Using
    End Function

    ''' <summary>
    ''' Returns the raw status text stored for the sequence and throws SEQUENCE_NOT_FOUND when no
    ''' row or a NULL status is found.
    ''' </summary>
    Private Shared Function ReadSequenceStatus(
            connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            sequenceId As String) As String
        Using command As New SQLiteCommand(
            "SELECT Status FROM EctdAuthoringSequences WHERE SequenceId=@Id;",
            connection,
            transaction)
            command.Parameters.AddWithValue("@Id", sequenceId)
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then
                Throw DomainError("SEQUENCE_NOT_FOUND", "The authoring sequence was not found.", sequenceId)
            End If
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Checks that a row with the given id exists. The table and column names are concatenated into
    ''' the SQL while the id is bound as a parameter. The error code is always
    ''' APPLICATION_NOT_FOUND, matching its single use for applications.
    ''' </summary>
    Private Shared Sub RequireEntity(
            connection As SQLiteConnection,
            transaction As SQLiteTransaction,
            tableName As String,
            idColumn As String,
            entityId As String)
        Dim sql = "SELECT EXISTS(SELECT 1 FROM " & tableName & " WHERE " & idColumn & "=@Id);"
        Using command As New SQLiteCommand(sql, connection, transaction)
            command.Parameters.AddWithValue("@Id", entityId)
            If Convert.ToInt32(command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) = 0 Then
                Throw DomainError(
                    "APPLICATION_NOT_FOUND",
                    "The authoring application was not found.",
                    entityId)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds the event payload: a JSON object with profileId, packId, packVersion and
    ''' manifestSha256 taken from the snapshot.
    ''' </summary>
    Private Shared Function PackMetadata(pack As EctdRegulatoryPackSnapshot) As String
        Return JsonSerializer.Serialize(New Dictionary(Of String, String) From {
            {"profileId", pack.ProfileId},
            {"packId", pack.PackId},
            {"packVersion", pack.PackVersion},
            {"manifestSha256", pack.ManifestSha256}})
    End Function

    ''' <summary>
    ''' Rejects the target if it lies outside root or if the target or any folder between it and the
    ''' root, root included, is a reparse point. For root C:\P and target C:\P\PRSYS\ProjectDB.db,
    ''' it checks the file, then C:\P\PRSYS, then C:\P, and stops there.
    ''' </summary>
    Private Shared Sub EnsureNoReparsePoints(rootPath As String, targetPath As String)
        Dim root = Path.GetFullPath(rootPath).TrimEnd(
            Path.DirectorySeparatorChar,
            Path.AltDirectorySeparatorChar)
        Dim target = Path.GetFullPath(targetPath)
        ' Appending a separator to the root stops a sibling such as C:\P2 from passing the prefix
        ' test for root C:\P.
        If Not target.StartsWith(root & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Throw DomainError("PROJECT_PATH_INVALID", "The project database is outside the project folder.")
        End If
        Dim current = target
        If File.Exists(current) Then
            If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then
                Throw DomainError(
                    "PROJECT_REPARSE_POINT",
                    "Reparse points are not allowed in the project path.")
            End If
            current = Path.GetDirectoryName(current)
        End If
        ' If root is never matched, the walk continues up to the volume root, where
        ' GetDirectoryName returns Nothing and ends the loop.
        While Not String.IsNullOrWhiteSpace(current)
            If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then
                Throw DomainError(
                    "PROJECT_REPARSE_POINT",
                    "Reparse points are not allowed in the project path.")
            End If
            If String.Equals(current, root, StringComparison.OrdinalIgnoreCase) Then Exit While
            current = Path.GetDirectoryName(current)
        End While
    End Sub

    ''' <summary>
    ''' Queries sqlite_master outside any transaction, so it works on the read-only connections used
    ''' by the read methods.
    ''' </summary>
    Private Shared Function TableExists(connection As SQLiteConnection, tableName As String) As Boolean
        Using command As New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name=@Name);",
            connection)
            command.Parameters.AddWithValue("@Name", tableName)
            Return Convert.ToInt32(command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Trims the id and requires 1 to 200 characters with no control characters, so "  seq-1 "
    ''' becomes "seq-1" and Nothing fails with the given code.
    ''' </summary>
    Private Shared Function RequiredId(value As String, errorCode As String) As String
        value = If(value, String.Empty).Trim()
        If value.Length = 0 OrElse value.Length > 200 OrElse
           value.Any(Function(character) Char.IsControl(character)) Then
            Throw DomainError(errorCode, "A valid entity identifier is required.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Lowercases and trims, then demands exactly 64 characters from 0-9 and a-f. A 64-character
    ''' uppercase hex string passes and comes back lowercase, while 63 characters or a "g" fails.
    ''' </summary>
    Private Shared Function RequiredDigest(value As String) As String
        value = If(value, String.Empty).Trim().ToLowerInvariant()
        If value.Length <> 64 OrElse
           value.Any(Function(character) (character < "0"c OrElse character > "9"c) AndAlso
                                            (character < "a"c OrElse character > "f"c)) Then
            Throw DomainError(
                "PACK_DIGEST_INVALID",
                "A lowercase SHA-256 pack digest is required.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' A pack is bindable only when it reports structural-preview readiness and its readiness level
    ''' is either StructuralPreviewReady or RegionalStructuralAssetsComplete; every other level is
    ''' refused.
    ''' </summary>
    Private Shared Sub RequireBindablePack(pack As EctdResolvedRegulatoryPack)
        If pack Is Nothing Then
            Throw DomainError("PACK_REQUIRED", "A verified eCTD regulatory pack is required.")
        End If
        If Not pack.IsStructuralPreviewReady OrElse
           (pack.Readiness <> EctdRegulatoryPackReadiness.StructuralPreviewReady AndAlso
            pack.Readiness <> EctdRegulatoryPackReadiness.RegionalStructuralAssetsComplete) Then
            Throw DomainError(
                "PACK_NOT_ELIGIBLE_FOR_BINDING",
                "The exact regulatory pack lacks the verified assets required for structural preview.")
        End If
    End Sub

    ''' <summary>
    ''' Supplies a fresh eCTD authoring context when the caller gives none, so cancellation checks
    ''' and event operation ids always have a context.
    ''' </summary>
    Private Shared Function BindingContext(
            value As DossierOperationContext) As DossierOperationContext
        Return If(value, DossierOperationContext.Create(DossierOperationKind.EctdAuthoring, Nothing))
    End Function

    ''' <summary>
    ''' Maps SQLite errors to domain codes by searching the message for fixed marker texts raised by
    ''' the database. The first marker found decides the code, and an unrecognised message becomes
    ''' PACK_BINDING_WRITE_FAILED with the SQLite error as inner exception.
    ''' </summary>
    Private Shared Function MapSqlError(
            ex As SQLiteException,
            entityId As String) As EctdAuthoringException
        Dim message = If(ex.Message, String.Empty)
        If message.Contains("ECTD_APPLICATION_PACK_PROFILE_BOUNDARY", StringComparison.Ordinal) Then
            Return DomainError(
                "PACK_PROFILE_BOUNDARY_CHANGE",
                "A different regulatory profile or market requires a separate application.",
                entityId)
        End If
        If message.Contains("ECTD_SEQUENCE_PACK_BINDING_IMMUTABLE", StringComparison.Ordinal) Then
            Return DomainError(
                "SEQUENCE_PACK_BINDING_IMMUTABLE",
                "The regulatory pack binding is immutable after Draft.",
                entityId)
        End If
        If message.Contains("ECTD_SEQUENCE_PACK_BINDING_REQUIRED", StringComparison.Ordinal) Then
            Return DomainError(
                "SEQUENCE_PACK_BINDING_REQUIRED",
                "An exact verified regulatory pack must be bound before the sequence is frozen.",
                entityId)
        End If
        If message.Contains("ECTD_PACK_BINDING_REVISION_CONFLICT", StringComparison.Ordinal) Then
            Return DomainError(
                "PACK_BINDING_REVISION_CONFLICT",
                "The eCTD regulatory pack binding changed concurrently.",
                entityId)
        End If
        Return New EctdAuthoringException(
            "PACK_BINDING_WRITE_FAILED",
            "The eCTD regulatory pack binding could not be saved.",
            entityId,
            Nothing,
            ex)
    End Function

    ''' <summary>
    ''' Creates a domain exception with no inner exception; the fourth constructor argument is
    ''' always Nothing here.
    ''' </summary>
    Private Shared Function DomainError(
            code As String,
            message As String,
            Optional entityId As String = Nothing) As EctdAuthoringException
        Return New EctdAuthoringException(code, message, entityId, Nothing, Nothing)
    End Function
End Class
End Namespace
