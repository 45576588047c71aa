' Manages native eCTD authoring records in the project's SQLite database: applications, regulatory
' activities, draft sequences and their leaves, sequence status transitions, draft undo and redo
' snapshots, and the binding of an imported lifecycle to a new application. All database writes go
' through ExecuteWrite. It validates the project with ValidateNativeProject, ensures the schema
' and runs the action in one transaction, and maps SQLite failures to EctdAuthoringException
' codes. Updates compare an expected revision in memory (EnsureRevision), repeat that comparison
' in the SQL WHERE clause (EnsureAffected), increment Revision and append an event through
' EctdAuthoringStore.InsertEvent. Documents are copied into the sequence's draft folder with a
' streamed SHA-256, and leaves carry the path, hash and size as a receipt that VerifyReceipt
' rechecks before a leaf is stored and before freeze or publication.
Imports System.Data.SQLite
Imports System.IO
Imports System.IO.Compression
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Xml

Namespace Ectd
''' <summary>
''' The class holds only shared members, and the private constructor prevents instances. No shared
''' mutable fields exist, so calls share state only through the project database and the files under
''' the project folder.
''' </summary>
Public NotInheritable Class EctdLifecycleAuthoringService
    Public Const AuthoringRelativePath As String = "ECTD/AUTHORING"
    Public Const DraftsFolderName As String = "DRAFTS"
    Public Const DocumentsFolderName As String = "documents"

    Private Sub New()
    End Sub

	' ─────────────────────────────────────────────────────────────
	'  Draft edit history
	' ─────────────────────────────────────────────────────────────
    Friend Shared Function CaptureDraftEdit(projectFolder As String, sequenceId As String) As EctdDraftEditState
        ' Takes an undo or redo snapshot of a draft: the sequence row, its regional Module 1 draft
        ' row (which may be Nothing) and every leaf of the sequence. All of it is read inside one
        ' transaction on a read-only connection, so the parts describe one database state.
        ' EnsureDraft runs after the sequence is read, so a sequence outside Draft throws
        ' SEQUENCE_NOT_DRAFT and no snapshot is returned.
        Return ExecuteReadForComponent(Of EctdDraftEditState)(projectFolder,
            Function(connection)
                Using transaction = connection.BeginTransaction()
                    Dim state As New EctdDraftEditState With {
                        .ProjectFolder = NormalizeProjectFolder(projectFolder),
                        .Sequence = RequireSequence(connection, transaction, sequenceId),
                        .Regional = EctdEuModule1DraftStore.Read(connection, transaction, sequenceId)
                    }
                    EnsureDraft(state.Sequence)
                    ' Leaf ids are collected and the reader is disposed before any ReadLeaf call,
                    ' so the per-leaf reads do not run while this reader is still open. Ordering
                    ' by LeafRecordId gives the snapshot a stable leaf order.
                    Dim leafRecordIds As New List(Of String)()
                    Using command As New SQLiteCommand("SELECT LeafRecordId FROM EctdAuthoringLeaves WHERE SequenceId=@Id ORDER BY LeafRecordId;", connection, transaction)
                        command.Parameters.AddWithValue("@Id", sequenceId)
                        Using reader = command.ExecuteReader()
                            While reader.Read()
                                leafRecordIds.Add(reader.GetString(0))
                            End While
                        End Using
                    End Using
                    For Each leafRecordId In leafRecordIds
                        state.Leaves.Add(EctdAuthoringStore.ReadLeaf(connection, transaction, leafRecordId))
                    Next
                    ' The connection is read-only, so Commit changes nothing in the database; it
                    ' only ends the transaction that kept the reads above consistent.
                    transaction.Commit()
                    Return state
                End Using
            End Function, "DRAFT_HISTORY_READ_FAILED", sequenceId)
    End Function

    ''' <summary>
    ''' Overwrites a draft with a snapshot taken by CaptureDraftEdit. expectedRevision is the
    ''' sequence revision the caller last saw, not the revision stored in the snapshot. Every
    ''' snapshot leaf is revalidated against current data before the existing leaves are deleted.
    ''' The snapshot leaves are then reinserted with their original record ids and creation times,
    ''' and the sequence metadata and regional state are restored in the same transaction.
    ''' </summary>
    Friend Shared Function RestoreDraftEdit(
        state As EctdDraftEditState,
        expectedRevision As Long,
        redo As Boolean) As EctdAuthoringSequence

        If state Is Nothing Then Throw New ArgumentNullException(NameOf(state))
        ' The method takes no operation context, so it uses a new EctdAuthoring context. Its
        ' operation id appears in the event, and no caller can cancel this call through a context.
        Dim context = AuthoringContext(Nothing)
        Return ExecuteWrite(Of EctdAuthoringSequence)(state.ProjectFolder,
            Function(connection, transaction)
                Dim current = RequireSequence(connection, transaction, state.Sequence.SequenceId)
                EnsureDraft(current)
                EnsureRevision(current.SequenceId, expectedRevision, current.Revision)
                Dim currentRegional = EctdEuModule1DraftStore.Read(connection, transaction, current.SequenceId)
                ' The restore works only when the snapshot and the database agree on whether a
                ' regional Module 1 draft row exists. For example, a snapshot taken before a
                ' regional row was created cannot be applied afterwards. Because of this check,
                ' the RestoreEditCheckpoint call below never receives a current row without a
                ' snapshot row.
                If (currentRegional Is Nothing) <> (state.Regional Is Nothing) Then
                    Throw DomainError("DRAFT_HISTORY_CONTEXT_CHANGED", "The regional draft context changed. Reload the dossier.")
                End If
                ' Every snapshot leaf is normalized before anything is deleted, and
                ' NormalizeLeafRequest rehashes each document through VerifyReceipt. A missing or
                ' changed document file therefore aborts the restore and leaves the draft as it
                ' was. Dictionary.Add also throws on a duplicate LeafRecordId, which ExecuteWrite
                ' reports under the fallback code.
                Dim normalizedLeaves As New Dictionary(Of String, NormalizedLeaf)(StringComparer.Ordinal)
                For Each leaf In state.Leaves
                    normalizedLeaves.Add(leaf.LeafRecordId, NormalizeLeafRequest(
                        state.ProjectFolder,
                        current,
                        New EctdDraftLeafWriteRequest With {
                            .LeafId = leaf.LeafId,
                            .SourceXmlVirtualPath = leaf.SourceXmlVirtualPath,
                            .BackboneRole = leaf.BackboneRole,
                            .SectionPath = leaf.SectionPath,
                            .Title = leaf.Title,
                            .Operation = leaf.Operation,
                            .Target = leaf.Target,
                            .Document = leaf.Document
                        }, context))
                Next
                ' All current leaves of the sequence are removed and the snapshot's leaves
                ' inserted afresh. Leaves added after the snapshot disappear, and leaves removed
                ' since then come back.
                Using deleteLeaves As New SQLiteCommand("DELETE FROM EctdAuthoringLeaves WHERE SequenceId=@Id;", connection, transaction)
                    deleteLeaves.Parameters.AddWithValue("@Id", current.SequenceId)
                    deleteLeaves.ExecuteNonQuery()
                End Using
                Dim now = DateTimeOffset.UtcNow
                ' EnsureTargetExists runs inside the insert loop, after the delete, with the
                ' leaf's own record id excluded. The retirement check therefore ignores the leaf
                ' itself, but it does see snapshot leaves already reinserted earlier in this loop.
                For Each leaf In state.Leaves
                    Dim normalized = normalizedLeaves(leaf.LeafRecordId)
                    EnsureTargetExists(connection, transaction, current, normalized, leaf.LeafRecordId)
                    ' Reinserted leaves get the sequence's next revision and their original
                    ' CreatedAtUtc. For example, a draft at revision 7 restores every leaf at
                    ' revision 8, the same value the sequence row reaches after the update below.
                    InsertLeaf(connection, transaction, leaf.LeafRecordId, current.SequenceId, normalized,
                               now, current.Revision + 1L, leaf.CreatedAtUtc)
                Next
                ' The submission type, unit type and description also come from the snapshot. This
                ' UPDATE has no revision condition of its own; the revision was checked by
                ' EnsureRevision at the start of this transaction.
                Using updateSequence As New SQLiteCommand("UPDATE EctdAuthoringSequences SET SubmissionType=@Type, SubmissionUnitType=@Unit, Description=@Description, Revision=Revision+1, UpdatedAtUtc=@Now WHERE SequenceId=@Id;", connection, transaction)
                    updateSequence.Parameters.AddWithValue("@Type", state.Sequence.SubmissionType)
                    updateSequence.Parameters.AddWithValue("@Unit", state.Sequence.SubmissionUnitType)
                    updateSequence.Parameters.AddWithValue("@Description", state.Sequence.Description)
                    updateSequence.Parameters.AddWithValue("@Now", Timestamp(now))
                    updateSequence.Parameters.AddWithValue("@Id", current.SequenceId)
                    updateSequence.ExecuteNonQuery()
                End Using
                ' Regional state is restored only when a regional draft row exists. Because of the
                ' check above, the snapshot then also holds a regional row.
                If currentRegional IsNot Nothing Then
                    EctdEuModule1AuthoringService.RestoreEditCheckpoint(connection, transaction, currentRegional, state.Regional, current.Revision + 1L, now)
                End If
                ' The redo flag selects between edit-redone and edit-undone. The status is
                ' recorded as Draft both before and after, because only Draft sequences reach this
                ' point.
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "sequence", current.SequenceId,
                    If(redo, "edit-redone", "edit-undone"), "Draft", "Draft", context.OperationId, "{}")
                Return EctdAuthoringStore.ReadSequence(connection, transaction, current.SequenceId)
            End Function, "DRAFT_HISTORY_RESTORE_FAILED", state.Sequence.SequenceId)
    End Function

	' ─────────────────────────────────────────────────────────────
	'  Imported lifecycle binding
	' ─────────────────────────────────────────────────────────────
Public Shared Function ReadImportedLifecycleCandidate(
        projectFolder As String,
        Optional operationContext As DossierOperationContext = Nothing) As EctdImportedLifecycleCandidate

        ' Read-only preview of what CreateApplicationFromImportedLifecycle would bind. It runs the
        ' same BuildImportedLifecycleCandidate checks, including a rehash of each regional XML
        ' file, but writes nothing. It does not check whether the import is already bound; only
        ' the create call refuses that.
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        context.Report("ectd-authoring.inspect-imported-lifecycle", 0, 0, "")
        Dim normalizedProject = NormalizeProjectFolder(projectFolder)
        Return ExecuteReadForComponent(normalizedProject,
            Function(connection) BuildImportedLifecycleCandidate(connection, Nothing, normalizedProject, context),
            "IMPORTED_LIFECYCLE_READ_FAILED", String.Empty)
    End Function

    ''' <summary>
    ''' Creates an authoring application and binds it to the project's imported lifecycle in one
    ''' write transaction. The candidate is rebuilt inside that transaction rather than taken from
    ''' an earlier preview, so the hash and UUID checks apply to the files as they are during the
    ''' write. An import that already has a binding is refused before any row is inserted.
    ''' </summary>
    Public Shared Function CreateApplicationFromImportedLifecycle(
        projectFolder As String,
        request As EctdAuthoringApplicationCreateRequest,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringApplication

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Application request is required.")
        End If
        Dim code = RequiredText(request.ApplicationCode, "APPLICATION_CODE_REQUIRED", 200)
        Dim title = NormalizeText(request.Title, 1000)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        context.Report("ectd-authoring.bind-imported-lifecycle", 0, 0, "")
        ' The id is generated before the write so that the inserted row, both events and any
        ' failure raised by ExecuteWrite all carry the same id.
        Dim applicationId = Guid.NewGuid().ToString("N")

        Return ExecuteWrite(projectFolder,
            Function(connection, transaction)
                Dim candidate = BuildImportedLifecycleCandidate(connection, transaction, NormalizeProjectFolder(projectFolder), context)
                If EctdImportedLifecycleBindingStore.ReadForImport(connection, transaction, candidate.ImportId) IsNot Nothing Then
                    Throw DomainError("IMPORTED_LIFECYCLE_ALREADY_BOUND",
                        "The imported eCTD lifecycle is already bound to an authoring application.")
                End If
                Dim now = DateTimeOffset.UtcNow
                Using command As New SQLiteCommand("
INSERT INTO EctdAuthoringApplications
    (ApplicationId, ApplicationCode, Title, Revision, CreatedAtUtc, UpdatedAtUtc)
VALUES (@Id, @Code, @Title, 1, @Now, @Now);", connection, transaction)
                    command.Parameters.AddWithValue("@Id", applicationId)
                    command.Parameters.AddWithValue("@Code", code)
                    command.Parameters.AddWithValue("@Title", title)
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.ExecuteNonQuery()
                End Using
                ' The candidate values are stored against the new application. Two events follow:
                ' the creation event, then the binding event with the import id, the last imported
                ' sequence number, the UUID and the evidence file's sequence, path and hash.
                EctdImportedLifecycleBindingStore.Write(connection, transaction, applicationId, candidate, now)
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "application", applicationId, "created",
                    String.Empty, String.Empty, context.OperationId, JsonMetadata(("applicationCode", code)))
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "application", applicationId,
                    "imported-lifecycle-bound", String.Empty, String.Empty, context.OperationId,
                    JsonMetadata(
                        ("importId", candidate.ImportId),
                        ("importedLastSequenceNumber", candidate.ImportedLastSequenceNumber),
                        ("applicationIdentifier", candidate.ImportedApplicationIdentifier),
                        ("evidenceSequenceNumber", candidate.EvidenceSequenceNumber),
                        ("evidenceSourceRelativePath", candidate.EvidenceSourceRelativePath),
                        ("evidenceSha256", candidate.EvidenceSha256)))
                Return EctdAuthoringStore.ReadApplication(connection, transaction, applicationId)
            End Function, "IMPORTED_LIFECYCLE_BIND_FAILED", applicationId)
    End Function

    ''' <summary>
    ''' Per-sequence working record for the import checks. It is filled from EctdSequences;
    ''' RelativePath is then replaced by its normalized form, and Sha256 is set only after the
    ''' file's hash matched the manifest and its UUIDs were read.
    ''' </summary>
    Private NotInheritable Class ImportedEnvelopeEvidence
        Public Property SequenceNumber As String = String.Empty
        Public Property RelativePath As String = String.Empty
        Public Property Sha256 As String = String.Empty
    End Class

    ''' <summary>
    ''' Builds the binding candidate from the imported tables: the import row with Id=1, every
    ''' imported sequence and, for each sequence with a regional XML path, the preserved file. That
    ''' file's SHA-256 must equal the source manifest entry, and its EU envelopes must carry one
    ''' identical canonical UUID. Any failed check throws, so a returned candidate has passed them
    ''' all. The evidence fields describe the last envelope processed in sequence-number order.
    ''' </summary>
    Private Shared Function BuildImportedLifecycleCandidate(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        projectFolder As String,
        context As DossierOperationContext) As EctdImportedLifecycleCandidate

        Dim importId = String.Empty
        Dim sourceRoot = String.Empty
        ' Only the row with Id=1 is read. A project without that row has no imported lifecycle,
        ' and a row with a blank ImportId is refused just below.
        Using command As New SQLiteCommand(
            "SELECT ImportId, SourceStoredRelativePath FROM EctdApplications WHERE Id=1;",
            connection, transaction)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then
                    Throw DomainError("IMPORTED_LIFECYCLE_NOT_FOUND", "The project does not contain an imported eCTD lifecycle.")
                End If
                importId = Convert.ToString(reader("ImportId"), CultureInfo.InvariantCulture)
                sourceRoot = Convert.ToString(reader("SourceStoredRelativePath"), CultureInfo.InvariantCulture)
            End Using
        End Using
        If String.IsNullOrWhiteSpace(importId) Then
            Throw DomainError("IMPORTED_LIFECYCLE_ID_INVALID", "The imported eCTD lifecycle identity is missing.")
        End If

        ' Binary collation orders the rows by their raw characters. The loop below therefore
        ' processes sequences in ordinal order, and the last sequence that has a regional path
        ' becomes the evidence.
        Dim envelopes As New List(Of ImportedEnvelopeEvidence)()
        Using command As New SQLiteCommand("
SELECT SequenceNumber, RegionalXmlRelativePath
FROM EctdSequences
ORDER BY SequenceNumber COLLATE BINARY;", connection, transaction)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    envelopes.Add(New ImportedEnvelopeEvidence With {
                        .SequenceNumber = Convert.ToString(reader("SequenceNumber"), CultureInfo.InvariantCulture),
                        .RelativePath = Convert.ToString(reader("RegionalXmlRelativePath"), CultureInfo.InvariantCulture)
                    })
                End While
            End Using
        End Using
        If envelopes.Count = 0 Then
            Throw DomainError("IMPORTED_LIFECYCLE_EMPTY", "The imported eCTD lifecycle contains no sequences.")
        End If
        ' The last sequence number is taken only from values of exactly four characters that
        ' Char.IsDigit accepts. For example, '0000', '0003', 'abc' and '12' give '0003'. For
        ' equal-length ASCII digit strings, ordinal order matches numeric order.
        Dim lastSequence = envelopes.Select(Function(item) item.SequenceNumber).
            Where(Function(value) value.Length = 4 AndAlso value.All(AddressOf Char.IsDigit)).
            OrderBy(Function(value) value, StringComparer.Ordinal).
            LastOrDefault()
        If String.IsNullOrEmpty(lastSequence) Then
            Throw DomainError("IMPORTED_LIFECYCLE_SEQUENCE_INVALID",
                "The imported eCTD lifecycle contains no valid four-digit sequence number.")
        End If

        ' The source root is resolved once. Resolution refuses a root outside the project, a
        ' missing folder and reparse points anywhere on its path.
        Dim sourceRootPath = ResolveImportedSourceRoot(projectFolder, sourceRoot)
        Dim uuids As New List(Of String)()
        Dim evidence As ImportedEnvelopeEvidence = Nothing
        For Each envelope In envelopes
            context.ThrowIfCancellationRequested()
            ' Sequences without a regional XML path are skipped rather than refused. If all of
            ' them are skipped, evidence stays Nothing and the EU envelope check after the loop
            ' throws.
            If String.IsNullOrWhiteSpace(envelope.RelativePath) Then
                Continue For
            End If
            envelope.RelativePath = NormalizeImportedRelativePath(envelope.RelativePath)
            ' The manifest lookup uses the normalized forward-slash path as an exact key, so it
            ' finds an entry only when EctdSourceFiles stores the path in that form. The returned
            ' hash is lowercased.
            Dim expected = ReadImportedSourceSha256(connection, transaction, importId, envelope.RelativePath)
            If Not IsSha256(expected) Then
                Throw DomainError("IMPORTED_LIFECYCLE_EVIDENCE_MISSING",
                    "The preserved source manifest does not contain the regional XML evidence.",
                    envelope.SequenceNumber)
            End If
            Dim regionalPath = ResolveImportedSourceFile(projectFolder, sourceRootPath, envelope.RelativePath)
            If Not File.Exists(regionalPath) Then
                Throw DomainError("IMPORTED_LIFECYCLE_EVIDENCE_FILE_MISSING",
                    "The preserved regional XML evidence file was not found.", envelope.SequenceNumber)
            End If
            ' Reparse points are refused along the whole chain from the project folder to the file
            ' before it is hashed.
            EnsurePathChainHasNoReparsePoints(projectFolder, regionalPath)
            Dim actual = ComputeSha256(regionalPath, context)
            ' The comparison ignores case. The expected value is already lowercase, and a manifest
            ' hash in either case still matches.
            If Not String.Equals(actual, expected, StringComparison.OrdinalIgnoreCase) Then
                Throw DomainError("IMPORTED_LIFECYCLE_EVIDENCE_SHA256_MISMATCH",
                    "The preserved regional XML no longer matches the imported source manifest.",
                    envelope.SequenceNumber)
            End If
            ' A file with no eu-envelope/envelope elements yields an empty list and is refused
            ' here. Each sequence that has a regional path must therefore contain at least one EU
            ' envelope.
            Dim values = ReadApplicationIdentifiers(regionalPath, envelope.SequenceNumber)
            If values.Count = 0 Then
                Throw DomainError("IMPORTED_LIFECYCLE_UUID_MISSING",
                    "Every imported EU regional envelope must contain an application UUID before the lifecycle can be continued.",
                    envelope.SequenceNumber)
            End If
            uuids.AddRange(values)
            ' The hash is recorded only now, after both the hash and the UUID checks passed, and
            ' this envelope becomes the current evidence.
            envelope.Sha256 = actual
            evidence = envelope
        Next
        If evidence Is Nothing Then
            Throw DomainError("IMPORTED_LIFECYCLE_EU_ENVELOPE_REQUIRED",
                "The imported lifecycle does not contain EU regional XML evidence.")
        End If
        ' All UUIDs from all envelopes must collapse to one value. ReadApplicationIdentifiers has
        ' already rewritten each one in lowercase D format, so values that differ only in letter
        ' case do not count as a conflict.
        Dim distinct = uuids.Distinct(StringComparer.Ordinal).ToList()
        If distinct.Count <> 1 Then
            Throw DomainError("IMPORTED_LIFECYCLE_UUID_CONFLICT",
                "The imported EU lifecycle contains conflicting application UUID values.")
        End If
        Return New EctdImportedLifecycleCandidate With {
            .ImportId = importId,
            .ImportedLastSequenceNumber = lastSequence,
            .ImportedApplicationIdentifier = distinct(0),
            .EvidenceSequenceNumber = evidence.SequenceNumber,
            .EvidenceSourceRelativePath = evidence.RelativePath,
            .EvidenceSha256 = evidence.Sha256
        }
    End Function

    ''' <summary>
    ''' Turns the stored source root into an absolute folder inside the project. The relative form
    ''' is checked by NormalizeImportedRelativePath first; the combined full path is then checked
    ''' with IsStrictPathInside, for existence and for reparse points.
    ''' </summary>
    Private Shared Function ResolveImportedSourceRoot(
        projectFolder As String,
        relativePath As String) As String

        Dim normalized = NormalizeImportedRelativePath(relativePath)
        Dim resolved = Path.GetFullPath(
            Path.Combine(projectFolder, normalized.Replace("/"c, Path.DirectorySeparatorChar)))
        If Not IsStrictPathInside(projectFolder, resolved) Then
            Throw DomainError("IMPORTED_LIFECYCLE_SOURCE_PATH_INVALID",
                "The preserved imported source path escapes the project folder.")
        End If
        If Not Directory.Exists(resolved) Then
            Throw DomainError("IMPORTED_LIFECYCLE_SOURCE_MISSING",
                "The preserved imported source folder was not found.")
        End If
        EnsurePathChainHasNoReparsePoints(projectFolder, resolved)
        Return resolved
    End Function

    ''' <summary>
    ''' The resolved file must lie inside the import's source root and inside the project folder,
    ''' and either failure uses the same error code. The caller has already normalized relativePath,
    ''' so only forward slashes need converting.
    ''' </summary>
    Private Shared Function ResolveImportedSourceFile(
        projectFolder As String,
        sourceRoot As String,
        relativePath As String) As String

        Dim resolved = Path.GetFullPath(
            Path.Combine(sourceRoot, relativePath.Replace("/"c, Path.DirectorySeparatorChar)))
        If Not IsStrictPathInside(sourceRoot, resolved) Then
            Throw DomainError("IMPORTED_LIFECYCLE_EVIDENCE_PATH_INVALID",
                "A preserved regional XML path escapes the imported source folder.")
        End If
        If Not IsStrictPathInside(projectFolder, resolved) Then
            Throw DomainError("IMPORTED_LIFECYCLE_EVIDENCE_PATH_INVALID",
                "A preserved regional XML path escapes the project folder.")
        End If
        Return resolved
    End Function

    ''' <summary>
    ''' Accepts only plain relative paths and converts backslashes to forward slashes. For example,
    ''' '0001\m1\x.xml' becomes '0001/m1/x.xml', while '/x', 'C:/x', 'a//b', './a' and 'a/../b' all
    ''' throw. Any colon is refused, which also excludes drive letters.
    ''' </summary>
    Private Shared Function NormalizeImportedRelativePath(value As String) As String
        Dim normalized = (If(value, String.Empty)).Replace("\"c, "/"c).Trim()
        If normalized <> String.Empty AndAlso
            Not Path.IsPathRooted(normalized) AndAlso
            Not normalized.StartsWith("/", StringComparison.Ordinal) AndAlso
            Not normalized.Contains(":") AndAlso
            Not normalized.Split("/"c).Any(Function(part) part = String.Empty OrElse part = "." OrElse part = "..") Then
            Return normalized
        End If
        Throw DomainError("IMPORTED_LIFECYCLE_EVIDENCE_PATH_INVALID",
            "A preserved imported source path is not a safe relative path.")
    End Function

    ''' <summary>
    ''' Returns an empty string when the manifest has no matching row or stores NULL. IsSha256 at
    ''' the caller then refuses it as missing evidence. A found hash is lowercased.
    ''' </summary>
    Private Shared Function ReadImportedSourceSha256(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        importId As String,
        relativePath As String) As String

        Using command As New SQLiteCommand("
SELECT Sha256 FROM EctdSourceFiles
WHERE ImportId=@ImportId AND RelativePath=@RelativePath;",
            connection, transaction)
            command.Parameters.AddWithValue("@ImportId", importId)
            command.Parameters.AddWithValue("@RelativePath", relativePath)
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
            Return Convert.ToString(value, CultureInfo.InvariantCulture).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Loads the regional XML with DTDs ignored, no resolver, zero characters allowed from entity
    ''' expansion and a 50,000,000-character document limit. It then selects every envelope child of
    ''' an eu-envelope element by local name, so namespace prefixes do not affect the match. Each
    ''' envelope must hold exactly one identifier child, and one UUID is returned per envelope.
    ''' </summary>
    Private Shared Function ReadApplicationIdentifiers(xmlPath As String, sequenceNumber As String) As List(Of String)
        Try
            Dim settings As New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Ignore,
                .XmlResolver = Nothing,
                .MaxCharactersInDocument = 50_000_000L,
                .MaxCharactersFromEntities = 0L
            }
            Dim document As New XmlDocument() With {.XmlResolver = Nothing}
            Using stream = File.Open(xmlPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader = XmlReader.Create(stream, settings, xmlPath)
                    document.Load(reader)
                End Using
            End Using
            Dim result As New List(Of String)()
            Dim nodes = document.SelectNodes("//*[local-name()='eu-envelope']/*[local-name()='envelope']")
            For Each node As XmlNode In nodes
                Dim values = node.SelectNodes("./*[local-name()='identifier']")
                If values.Count <> 1 Then
                    Throw DomainError("IMPORTED_LIFECYCLE_UUID_MISSING",
                        "Every imported EU envelope must contain exactly one application UUID.", sequenceNumber)
                End If
                Dim uuid As Guid
                ' After trimming, TryParseExact with "D" accepts only the hyphenated 8-4-4-4-12
                ' form. A braced value or 32 digits without hyphens are refused. The parsed value
                ' is written back in lowercase D form.
                If Not Guid.TryParseExact(If(values(0).InnerText, String.Empty).Trim(), "D", uuid) Then
                    Throw DomainError("IMPORTED_LIFECYCLE_UUID_INVALID",
                        "An imported EU application identifier is not a canonical UUID.", sequenceNumber)
                End If
                result.Add(uuid.ToString("D"))
            Next
            Return result
        Catch ex As EctdAuthoringException
            Throw
        Catch ex As Exception When TypeOf ex Is XmlException OrElse
            TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Throw New EctdAuthoringException("IMPORTED_LIFECYCLE_EVIDENCE_XML_INVALID",
                "The preserved regional XML evidence could not be read safely.", sequenceNumber, Nothing, ex)
        End Try
    End Function

    ''' <summary>
    ''' True when the activity already has a sequence in Draft status. CreateDraftSequence uses it
    ''' to allow one Draft per activity. MapSqlError maps matching SQLite messages to the same
    ''' ACTIVE_DRAFT_EXISTS code.
    ''' </summary>
    Private Shared Function HasActiveDraft(connection As SQLiteConnection, transaction As SQLiteTransaction, activityId As String) As Boolean
        Using command As New SQLiteCommand("SELECT EXISTS(SELECT 1 FROM EctdAuthoringSequences WHERE ActivityId=@ActivityId AND Status='Draft');", connection, transaction)
            command.Parameters.AddWithValue("@ActivityId", activityId)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

	' ─────────────────────────────────────────────────────────────
	'  Applications, activities and sequences
	' ─────────────────────────────────────────────────────────────
    Public Shared Function CreateApplication(
        projectFolder As String,
        request As EctdAuthoringApplicationCreateRequest,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringApplication

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Application request is required.")
        End If
        ' The code is trimmed and required, up to 200 characters; the title may be empty and is
        ' capped at 1000. Code uniqueness is not checked here: a SQLite message naming
        ' EctdAuthoringApplications.ApplicationCode becomes APPLICATION_CODE_CONFLICT in
        ' MapSqlError.
        Dim code = RequiredText(request.ApplicationCode, "APPLICATION_CODE_REQUIRED", 200)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        context.Report("ectd-authoring.create-application", 0, 0, "")
        ' The id and timestamp are fixed before the write, so the row, its creation event and any
        ' failure all carry the same id, and CreatedAtUtc equals UpdatedAtUtc.
        Dim applicationId = Guid.NewGuid().ToString("N")
        Dim now = DateTimeOffset.UtcNow

        Return ExecuteWrite(Of EctdAuthoringApplication)(projectFolder,
            Function(connection, transaction)
                Using command As New SQLiteCommand("
INSERT INTO EctdAuthoringApplications
    (ApplicationId, ApplicationCode, Title, Revision, CreatedAtUtc, UpdatedAtUtc)
VALUES (@Id, @Code, @Title, 1, @Now, @Now);", connection, transaction)
                    command.Parameters.AddWithValue("@Id", applicationId)
                    command.Parameters.AddWithValue("@Code", code)
                    command.Parameters.AddWithValue("@Title", NormalizeText(request.Title, 1000))
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.ExecuteNonQuery()
                End Using
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "application", applicationId, "created",
                    String.Empty, String.Empty, context.OperationId, JsonMetadata(("applicationCode", code)))
                Return EctdAuthoringStore.ReadApplication(connection, transaction, applicationId)
            End Function, "APPLICATION_CREATE_FAILED", applicationId)
    End Function

    ''' <summary>
    ''' Optimistic update. EnsureRevision refuses a stale expected revision and reports the current
    ''' one; the UPDATE then repeats the condition, and EnsureAffected requires exactly one changed
    ''' row. On success the revision rises by one, so an expected revision of 3 leaves the row at 4.
    ''' </summary>
    Public Shared Function UpdateApplication(
        projectFolder As String,
        request As EctdAuthoringApplicationUpdateRequest,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringApplication

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Application request is required.")
        End If
        Dim applicationId = RequiredId(request.ApplicationId, "APPLICATION_ID_REQUIRED")
        Dim code = RequiredText(request.ApplicationCode, "APPLICATION_CODE_REQUIRED", 200)
        ' Validated before any database access, so 0 or a negative value fails with
        ' EXPECTED_REVISION_INVALID rather than a revision conflict.
        ValidateExpectedRevision(request.ExpectedRevision)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()

        Return ExecuteWrite(Of EctdAuthoringApplication)(projectFolder,
            Function(connection, transaction)
                Dim current = RequireApplication(connection, transaction, applicationId)
                EnsureRevision(applicationId, request.ExpectedRevision, current.Revision)
                Dim now = DateTimeOffset.UtcNow
                Using command As New SQLiteCommand("
UPDATE EctdAuthoringApplications
SET ApplicationCode=@Code, Title=@Title, Revision=Revision+1, UpdatedAtUtc=@Now
WHERE ApplicationId=@Id AND Revision=@ExpectedRevision;", connection, transaction)
                    command.Parameters.AddWithValue("@Code", code)
                    command.Parameters.AddWithValue("@Title", NormalizeText(request.Title, 1000))
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.Parameters.AddWithValue("@Id", applicationId)
                    command.Parameters.AddWithValue("@ExpectedRevision", request.ExpectedRevision)
                    EnsureAffected(command.ExecuteNonQuery(), applicationId, current.Revision)
                End Using
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "application", applicationId, "updated",
                    String.Empty, String.Empty, context.OperationId, JsonMetadata(("applicationCode", code)))
                Return EctdAuthoringStore.ReadApplication(connection, transaction, applicationId)
            End Function, "APPLICATION_UPDATE_FAILED", applicationId)
    End Function

    ''' <summary>
    ''' Creates an activity under an existing application; RequireApplication throws
    ''' APPLICATION_NOT_FOUND before the insert. A duplicate activity code within one application
    ''' surfaces through MapSqlError as ACTIVITY_CODE_CONFLICT.
    ''' </summary>
    Public Shared Function CreateRegulatoryActivity(
        projectFolder As String,
        request As EctdRegulatoryActivityCreateRequest,
        Optional operationContext As DossierOperationContext = Nothing) As EctdRegulatoryActivity

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Activity request is required.")
        End If
        Dim applicationId = RequiredId(request.ApplicationId, "APPLICATION_ID_REQUIRED")
        Dim code = RequiredText(request.ActivityCode, "ACTIVITY_CODE_REQUIRED", 200)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        Dim activityId = Guid.NewGuid().ToString("N")
        Dim now = DateTimeOffset.UtcNow

        Return ExecuteWrite(Of EctdRegulatoryActivity)(projectFolder,
            Function(connection, transaction)
                RequireApplication(connection, transaction, applicationId)
                Using command As New SQLiteCommand("
INSERT INTO EctdRegulatoryActivities
    (ActivityId, ApplicationId, ActivityCode, Title, Revision, CreatedAtUtc, UpdatedAtUtc)
VALUES (@Id, @ApplicationId, @Code, @Title, 1, @Now, @Now);", connection, transaction)
                    command.Parameters.AddWithValue("@Id", activityId)
                    command.Parameters.AddWithValue("@ApplicationId", applicationId)
                    command.Parameters.AddWithValue("@Code", code)
                    command.Parameters.AddWithValue("@Title", NormalizeText(request.Title, 1000))
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.ExecuteNonQuery()
                End Using
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "activity", activityId, "created",
                    String.Empty, String.Empty, context.OperationId,
                    JsonMetadata(("applicationId", applicationId), ("activityCode", code)))
                Return EctdAuthoringStore.ReadActivity(connection, transaction, activityId)
            End Function, "ACTIVITY_CREATE_FAILED", activityId)
    End Function

    ''' <summary>
    ''' Same optimistic pattern as UpdateApplication: a revision check in memory, then the
    ''' conditional UPDATE, whose affected-row count must be 1.
    ''' </summary>
    Public Shared Function UpdateRegulatoryActivity(
        projectFolder As String,
        request As EctdRegulatoryActivityUpdateRequest,
        Optional operationContext As DossierOperationContext = Nothing) As EctdRegulatoryActivity

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Activity request is required.")
        End If
        Dim activityId = RequiredId(request.ActivityId, "ACTIVITY_ID_REQUIRED")
        Dim code = RequiredText(request.ActivityCode, "ACTIVITY_CODE_REQUIRED", 200)
        ValidateExpectedRevision(request.ExpectedRevision)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()

        Return ExecuteWrite(Of EctdRegulatoryActivity)(projectFolder,
            Function(connection, transaction)
                Dim current = RequireActivity(connection, transaction, activityId)
                EnsureRevision(activityId, request.ExpectedRevision, current.Revision)
                Dim now = DateTimeOffset.UtcNow
                Using command As New SQLiteCommand("
UPDATE EctdRegulatoryActivities
SET ActivityCode=@Code, Title=@Title, Revision=Revision+1, UpdatedAtUtc=@Now
WHERE ActivityId=@Id AND Revision=@ExpectedRevision;", connection, transaction)
                    command.Parameters.AddWithValue("@Code", code)
                    command.Parameters.AddWithValue("@Title", NormalizeText(request.Title, 1000))
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.Parameters.AddWithValue("@Id", activityId)
                    command.Parameters.AddWithValue("@ExpectedRevision", request.ExpectedRevision)
                    EnsureAffected(command.ExecuteNonQuery(), activityId, current.Revision)
                End Using
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "activity", activityId, "updated",
                    String.Empty, String.Empty, context.OperationId, JsonMetadata(("activityCode", code)))
                Return EctdAuthoringStore.ReadActivity(connection, transaction, activityId)
            End Function, "ACTIVITY_UPDATE_FAILED", activityId)
    End Function

    ''' <summary>
    ''' Reserves the next sequence number for an activity and creates its Draft row at revision 1.
    ''' It then copies the application's default regulatory pack binding to the sequence when one
    ''' exists. The reservation event always follows the insert. A second, regulatory-pack-inherited
    ''' event is written only when a binding was copied.
    ''' </summary>
    Public Shared Function CreateDraftSequence(
        projectFolder As String,
        request As EctdDraftSequenceCreateRequest,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringSequence

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Draft sequence request is required.")
        End If
        Dim activityId = RequiredId(request.ActivityId, "ACTIVITY_ID_REQUIRED")
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        context.Report("ectd-authoring.reserve-sequence", 0, 0, "")
        Dim sequenceId = Guid.NewGuid().ToString("N")

        Return ExecuteWrite(Of EctdAuthoringSequence)(projectFolder,
            Function(connection, transaction)
                RequireActivity(connection, transaction, activityId)
                If HasActiveDraft(connection, transaction, activityId) Then
                    Throw DomainError("ACTIVE_DRAFT_EXISTS",
                        "The regulatory activity already has an active Draft sequence.", activityId)
                End If
                ' The number is allocated inside the same transaction as the insert. If a
                ' collision still reaches SQLite, its message maps to SEQUENCE_NUMBER_CONFLICT in
                ' MapSqlError.
                Dim sequenceNumber = AllocateSequenceNumber(connection, transaction)
                Dim now = DateTimeOffset.UtcNow
                Using command As New SQLiteCommand("
INSERT INTO EctdAuthoringSequences
    (SequenceId, ActivityId, SequenceNumber, Status, SubmissionType,
     SubmissionUnitType, Description, Revision, CreatedAtUtc, UpdatedAtUtc)
VALUES
    (@Id, @ActivityId, @SequenceNumber, 'Draft', @SubmissionType,
     @SubmissionUnitType, @Description, 1, @Now, @Now);", connection, transaction)
                    command.Parameters.AddWithValue("@Id", sequenceId)
                    command.Parameters.AddWithValue("@ActivityId", activityId)
                    command.Parameters.AddWithValue("@SequenceNumber", sequenceNumber)
                    command.Parameters.AddWithValue("@SubmissionType", NormalizeText(request.SubmissionType, 200))
                    command.Parameters.AddWithValue("@SubmissionUnitType", NormalizeText(request.SubmissionUnitType, 200))
                    command.Parameters.AddWithValue("@Description", NormalizeText(request.Description, 4000))
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.ExecuteNonQuery()
                End Using
                Dim inheritedPack = EctdRegulatoryPackBindingStore.CopyApplicationBindingToSequence(connection, transaction, activityId, sequenceId, now)
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "sequence", sequenceId, "reserved",
                    String.Empty, EctdAuthoringSequenceStatus.Draft.ToString(), context.OperationId,
                    JsonMetadata(("sequenceNumber", sequenceNumber), ("activityId", activityId)))
                If inheritedPack Then
                    ' The binding is read back from the sequence rather than from the application,
                    ' so the event records the profile, pack, version and manifest hash that were
                    ' stored for this sequence.
                    Dim binding = EctdRegulatoryPackBindingStore.ReadSequenceBinding(connection, transaction, sequenceId)
                    EctdAuthoringStore.InsertEvent(connection, transaction, now, "sequence", sequenceId,
                        "regulatory-pack-inherited", EctdAuthoringSequenceStatus.Draft.ToString(),
                        EctdAuthoringSequenceStatus.Draft.ToString(), context.OperationId,
                        JsonMetadata(
                            ("origin", "application-default"),
                            ("profileId", binding.Pack.ProfileId),
                            ("packId", binding.Pack.PackId),
                            ("packVersion", binding.Pack.PackVersion),
                            ("manifestSha256", binding.Pack.ManifestSha256)))
                End If
                Return EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId)
            End Function, "DRAFT_SEQUENCE_CREATE_FAILED", sequenceId)
    End Function

    ''' <summary>
    ''' Only a Draft sequence can have its submission type, unit type and description changed. The
    ''' three texts are trimmed, may be empty, and are capped at 200, 200 and 4000 characters. The
    ''' same two-step revision check as the other updates applies.
    ''' </summary>
    Public Shared Function UpdateDraftSequence(
        projectFolder As String,
        request As EctdDraftSequenceUpdateRequest,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringSequence

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Draft sequence request is required.")
        End If
        Dim sequenceId = RequiredId(request.SequenceId, "SEQUENCE_ID_REQUIRED")
        ValidateExpectedRevision(request.ExpectedRevision)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()

        Return ExecuteWrite(Of EctdAuthoringSequence)(projectFolder,
            Function(connection, transaction)
                Dim current = RequireSequence(connection, transaction, sequenceId)
                EnsureDraft(current)
                EnsureRevision(sequenceId, request.ExpectedRevision, current.Revision)
                Dim now = DateTimeOffset.UtcNow
                Using command As New SQLiteCommand("
UPDATE EctdAuthoringSequences
SET SubmissionType=@SubmissionType,
    SubmissionUnitType=@SubmissionUnitType,
    Description=@Description,
    Revision=Revision+1,
    UpdatedAtUtc=@Now
WHERE SequenceId=@Id AND Revision=@ExpectedRevision;", connection, transaction)
                    command.Parameters.AddWithValue("@SubmissionType", NormalizeText(request.SubmissionType, 200))
                    command.Parameters.AddWithValue("@SubmissionUnitType", NormalizeText(request.SubmissionUnitType, 200))
                    command.Parameters.AddWithValue("@Description", NormalizeText(request.Description, 4000))
                    command.Parameters.AddWithValue("@Now", Timestamp(now))
                    command.Parameters.AddWithValue("@Id", sequenceId)
                    command.Parameters.AddWithValue("@ExpectedRevision", request.ExpectedRevision)
                    EnsureAffected(command.ExecuteNonQuery(), sequenceId, current.Revision)
                End Using
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "sequence", sequenceId, "draft-metadata-updated",
                    current.Status.ToString(), current.Status.ToString(), context.OperationId, "{}")
                Return EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId)
            End Function, "DRAFT_SEQUENCE_UPDATE_FAILED", sequenceId)
    End Function

	' ─────────────────────────────────────────────────────────────
	'  Draft documents and leaves
	' ─────────────────────────────────────────────────────────────
    Public Shared Function AttachDraftDocument(
        projectFolder As String,
        sequenceId As String,
        expectedSequenceRevision As Long,
        sourceFilePath As String,
        Optional preferredFileName As String = Nothing,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringDocumentReference

        ' Copies a source file into the sequence's draft folder and returns a receipt
        ' (project-relative path, SHA-256, size) without creating a leaf. The copy goes to a
        ' temporary file first and is renamed only inside the write transaction, after the Draft
        ' status and revision are confirmed again. The attach event is recorded in that same
        ' transaction, and the sequence revision does not change.
        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        ValidateExpectedRevision(expectedSequenceRevision)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        Dim normalizedProject = NormalizeProjectFolder(projectFolder)
        Dim sourcePath = NormalizeSourceFile(sourceFilePath)
        ' Reparse points are refused on every segment from the source file's path root down to the
        ' file itself.
        EnsurePathChainHasNoReparsePoints(Path.GetPathRoot(sourcePath), sourcePath)
        ' The stored name is the last segment of the preferred name, or of the source file's name,
        ' after SanitizeFileName. Any folders given in preferredFileName are dropped by
        ' Path.GetFileName.
        Dim fileName = SanitizeFileName(If(String.IsNullOrWhiteSpace(preferredFileName),
                                           Path.GetFileName(sourcePath),
                                           Path.GetFileName(preferredFileName.Trim())))
        ' This first check reads a snapshot outside any transaction, so a missing, non-Draft or
        ' stale sequence is refused before a possibly large file is copied. The check is repeated
        ' inside the write below because the sequence can change during the copy.
        Dim sequence = ReadSnapshot(normalizedProject).Sequences.FirstOrDefault(Function(item) item.SequenceId = sequenceId)
        If sequence Is Nothing Then
            Throw DomainError("SEQUENCE_NOT_FOUND", "The authoring sequence was not found.", sequenceId)
        End If
        EnsureDraft(sequence)
        EnsureRevision(sequenceId, expectedSequenceRevision, sequence.Revision)
        ' The folder chain under the project is created level by level, with a reparse check and a
        ' check for a blocking file at each level.
        Dim draftFolder = EctdWorkspaceStorage.DraftFolder(normalizedProject, sequence)
        EnsureSafeDirectoryTree(normalizedProject, draftFolder)
        ' A random token goes into both names: '.attach-<token>.tmp' for the temporary copy and
        ' '<token>-<name>' for the final file. Two attachments with the same file name therefore
        ' get distinct paths.
        Dim token = Guid.NewGuid().ToString("N")
        Dim temporaryPath = Path.Combine(draftFolder, ".attach-" & token & ".tmp")
        Dim finalPath = Path.Combine(draftFolder, token & "-" & fileName)
        ' moved records that the rename has happened inside a transaction that has not committed
        ' yet. If that transaction then fails, the catch block deletes the renamed file, so no
        ' file remains without its attach event.
        Dim moved = False
        Try
            Dim totalBytes = New FileInfo(sourcePath).Length
            context.Report("ectd-authoring.attach-document", 0, totalBytes, fileName)
            ' The hash is computed from the bytes as they are copied, so the receipt describes the
            ' copy. The size is read from the copy rather than taken from the length measured
            ' before copying.
            Dim documentSha256 = CopyAndHash(sourcePath, temporaryPath, totalBytes, context)
            Dim documentSize = New FileInfo(temporaryPath).Length
            Dim relativePath = ProjectRelative(normalizedProject, finalPath)
            ExecuteWrite(Of Boolean)(normalizedProject,
                Function(connection, transaction)
                    Dim current = RequireSequence(connection, transaction, sequenceId)
                    EnsureDraft(current)
                    EnsureRevision(sequenceId, expectedSequenceRevision, current.Revision)
                    ' The rename happens after the in-transaction checks and before the event.
                    ' File.Move throws if finalPath already exists, which sends control to the
                    ' cleanup below.
                    File.Move(temporaryPath, finalPath)
                    moved = True
                    Dim now = DateTimeOffset.UtcNow
                    EctdAuthoringStore.InsertEvent(connection, transaction, now, "sequence", sequenceId, "document-attached",
                        current.Status.ToString(), current.Status.ToString(), context.OperationId,
                        JsonMetadata(("path", relativePath), ("sha256", documentSha256),
                                     ("size", documentSize.ToString(CultureInfo.InvariantCulture))))
                    Return True
                End Function, "DOCUMENT_ATTACH_FAILED", sequenceId)
            ' Reset once ExecuteWrite has committed, so an exception from the final report does
            ' not make the catch block delete a file the database already records as attached.
            moved = False
            context.Report("ectd-authoring.attach-document-complete", documentSize, documentSize, fileName)
            Return New EctdAuthoringDocumentReference With {
                .ProjectRelativePath = relativePath,
                .Sha256 = documentSha256,
                .Size = documentSize
            }
        Catch
            ' Cleanup runs for any failure, cancellation included, then rethrows. The temporary
            ' file is removed whether or not the copy finished.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
            If moved AndAlso File.Exists(finalPath) Then
                File.Delete(finalPath)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Attaches a file and writes the leaf that uses it. The two steps run as separate write
    ''' transactions. If the leaf write fails, RollBackAttachedDocument deletes the attached file
    ''' and records a rollback event before the error is rethrown. The caller may neither supply a
    ''' document nor request a delete leaf, because the receipt comes from the attach.
    ''' </summary>
    Public Shared Function AttachDocumentAndUpsertDraftLeaf(
        projectFolder As String,
        sequenceId As String,
        expectedSequenceRevision As Long,
        sourceFilePath As String,
        request As EctdDraftLeafWriteRequest,
        Optional preferredFileName As String = Nothing,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringLeaf

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Draft leaf request is required.")
        End If
        If request.Operation = EctdLeafOperation.DeleteDocument Then
            Throw DomainError("DELETE_LEAF_DOCUMENT_NOT_ALLOWED", "A delete leaf cannot attach a document.")
        End If
        If request.Document IsNot Nothing Then
            Throw DomainError("DOCUMENT_REFERENCE_NOT_ALLOWED", "The atomic attach operation creates its own document receipt.")
        End If
        Dim context = AuthoringContext(operationContext)
        ' AttachDraftDocument does not change the sequence revision, so the same
        ' expectedSequenceRevision is still valid for the leaf write that follows.
        Dim document = AttachDraftDocument(projectFolder, sequenceId, expectedSequenceRevision, sourceFilePath, preferredFileName, context)
        Dim leafRequest As New EctdDraftLeafWriteRequest With {
            .LeafRecordId = request.LeafRecordId,
            .LeafId = request.LeafId,
            .BackboneRole = request.BackboneRole,
            .SourceXmlVirtualPath = request.SourceXmlVirtualPath,
            .SectionPath = request.SectionPath,
            .Title = request.Title,
            .Operation = request.Operation,
            .Target = request.Target,
            .Document = document,
            .ExpectedLeafRevision = request.ExpectedLeafRevision
        }
        Try
            Return UpsertDraftLeaf(projectFolder, sequenceId, expectedSequenceRevision, leafRequest, context)
        Catch
            RollBackAttachedDocument(projectFolder, sequenceId, document, context.OperationId)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Attaches a new file to an existing leaf and changes only the document receipt; every other
    ''' field is copied from the stored leaf. The leaf and sequence checks run on a snapshot before
    ''' copying and are repeated by UpsertDraftLeaf inside its transaction, where a failure deletes
    ''' the new file. The previous document file stays on disk; RemoveUnreferencedDraftDocument can
    ''' delete it once no leaf refers to it.
    ''' </summary>
    Public Shared Function ReplaceDraftDocument(
        projectFolder As String,
        sequenceId As String,
        expectedSequenceRevision As Long,
        leafRecordId As String,
        expectedLeafRevision As Long,
        sourceFilePath As String,
        Optional preferredFileName As String = Nothing,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringLeaf

        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        Dim leaf = ReadRequiredLeaf(projectFolder, leafRecordId)
        If leaf.SequenceId <> sequenceId Then
            Throw DomainError("LEAF_SEQUENCE_MISMATCH", "The leaf belongs to another sequence.", leafRecordId)
        End If
        Dim sequence = ReadRequiredSequence(projectFolder, sequenceId)
        EnsureDraft(sequence)
        EnsureRevision(sequenceId, expectedSequenceRevision, sequence.Revision)
        EnsureRevision(leafRecordId, expectedLeafRevision, leaf.Revision)
        If leaf.Operation = EctdLeafOperation.DeleteDocument Then
            Throw DomainError("DELETE_LEAF_DOCUMENT_NOT_ALLOWED", "A delete leaf cannot carry a document.", leafRecordId)
        End If
        Dim document = AttachDraftDocument(projectFolder, sequenceId, expectedSequenceRevision, sourceFilePath, preferredFileName, context)
        Dim leafRequest As New EctdDraftLeafWriteRequest With {
            .LeafRecordId = leaf.LeafRecordId,
            .LeafId = leaf.LeafId,
            .BackboneRole = leaf.BackboneRole,
            .SourceXmlVirtualPath = leaf.SourceXmlVirtualPath,
            .SectionPath = leaf.SectionPath,
            .Title = leaf.Title,
            .Operation = leaf.Operation,
            .Target = leaf.Target,
            .Document = document,
            .ExpectedLeafRevision = expectedLeafRevision
        }
        Try
            Return UpsertDraftLeaf(projectFolder, sequenceId, expectedSequenceRevision, leafRequest, context)
        Catch
            RollBackAttachedDocument(projectFolder, sequenceId, document, context.OperationId)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Public entry for inserting or updating one non-regional leaf. Argument checks run first,
    ''' then WriteDraftLeaf runs with regionalWrite False inside a single write transaction.
    ''' </summary>
    Public Shared Function UpsertDraftLeaf(
        projectFolder As String,
        sequenceId As String,
        expectedSequenceRevision As Long,
        request As EctdDraftLeafWriteRequest,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringLeaf

        If request Is Nothing Then
            Throw DomainError("REQUEST_REQUIRED", "Draft leaf request is required.")
        End If
        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        ValidateExpectedRevision(expectedSequenceRevision)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        Dim normalizedProject = NormalizeProjectFolder(projectFolder)

        Return ExecuteWrite(Of EctdAuthoringLeaf)(normalizedProject,
            Function(connection, transaction) WriteDraftLeaf(connection, transaction, normalizedProject, sequenceId,
                                                             expectedSequenceRevision, request, context, False),
            "DRAFT_LEAF_WRITE_FAILED", sequenceId)
    End Function

    ''' <summary>
    ''' The write of UpsertDraftLeaf inside the caller's transaction. Only the EU Module 1 service
    ''' sets regionalWrite, since it writes a regional leaf together with its typed placement.
    ''' </summary>
    Friend Shared Function WriteDraftLeaf(
        connection As SQLiteConnection, transaction As SQLiteTransaction, normalizedProject As String,
        sequenceId As String, expectedSequenceRevision As Long, request As EctdDraftLeafWriteRequest,
        context As DossierOperationContext, regionalWrite As Boolean) As EctdAuthoringLeaf

        ' Whether the call inserts or updates depends on the record id. No id means a new GUID and
        ' an insert. An existing record requires ExpectedLeafRevision, and a missing record with
        ' ExpectedLeafRevision set is LEAF_NOT_FOUND. Both paths then bump the sequence revision,
        ' so a successful write moves the sequence from expectedSequenceRevision to one higher.
        Dim sequence = RequireSequence(connection, transaction, sequenceId)
        EnsureDraft(sequence)
        EnsureRevision(sequenceId, expectedSequenceRevision, sequence.Revision)
        ' Normalization also verifies the document receipt against the file on disk, so a missing
        ' or altered file stops the write before any row changes.
        Dim leaf = NormalizeLeafRequest(normalizedProject, sequence, request, context)
        ' Without regionalWrite, regional Module 1 leaves are refused both when the request asks
        ' for that role and, below, when the stored record already has it. A general write
        ' therefore cannot create, convert or edit one.
        If Not regionalWrite AndAlso leaf.BackboneRole = "regional-module-1" Then
            Throw DomainError("REGIONAL_LEAF_SPECIALIZED_WRITE_REQUIRED",
                "A regional Module 1 leaf must be changed together with its typed placement.", sequenceId)
        End If
        ' An explicit id must be a 32-digit GUID and is lowercased by RequiredId, so upper-case
        ' and lower-case forms name the same record.
        Dim leafRecordId = If(String.IsNullOrWhiteSpace(request.LeafRecordId),
                              Guid.NewGuid().ToString("N"),
                              RequiredId(request.LeafRecordId, "LEAF_RECORD_ID_INVALID"))
        ' The record id is passed as the exclusion, so when a leaf is updated its own stored row
        ' is not counted as already retiring its target.
        EnsureTargetExists(connection, transaction, sequence, leaf, leafRecordId)
        Dim now = DateTimeOffset.UtcNow
        Dim existing = EctdAuthoringStore.ReadLeaf(connection, transaction, leafRecordId)
        If Not regionalWrite AndAlso existing IsNot Nothing AndAlso existing.BackboneRole = "regional-module-1" Then
            Throw DomainError("REGIONAL_LEAF_SPECIALIZED_WRITE_REQUIRED",
                "A regional Module 1 leaf must be changed together with its typed placement.", leafRecordId)
        End If
        Dim eventType As String
        If existing Is Nothing Then
            If request.ExpectedLeafRevision.HasValue Then
                Throw DomainError("LEAF_NOT_FOUND", "The draft leaf was not found.", leafRecordId)
            End If
            InsertLeaf(connection, transaction, leafRecordId, sequenceId, leaf, now)
            eventType = "leaf-added"
        Else
            If existing.SequenceId <> sequenceId Then
                Throw DomainError("LEAF_SEQUENCE_MISMATCH", "The leaf belongs to another sequence.", leafRecordId)
            End If
            If Not request.ExpectedLeafRevision.HasValue Then
                Throw DomainError("EXPECTED_LEAF_REVISION_REQUIRED",
                    "Expected leaf revision is required for an update.", leafRecordId, existing.Revision)
            End If
            EnsureRevision(leafRecordId, request.ExpectedLeafRevision.Value, existing.Revision)
            UpdateLeaf(connection, transaction, leafRecordId, request.ExpectedLeafRevision.Value, leaf, now)
            eventType = "leaf-updated"
        End If
        ' BumpSequenceRevision repeats the sequence revision condition in SQL. A mismatch there
        ' throws REVISION_CONFLICT, and the leaf change rolls back with the rest of the
        ' transaction.
        BumpSequenceRevision(connection, transaction, sequenceId, expectedSequenceRevision, now)
        EctdAuthoringStore.InsertEvent(connection, transaction, now, "leaf", leafRecordId, eventType,
            sequence.Status.ToString(), sequence.Status.ToString(), context.OperationId,
            JsonMetadata(("sequenceId", sequenceId), ("operation", leaf.Operation.ToString()),
                         ("backboneRole", leaf.BackboneRole)))
        Return EctdAuthoringStore.ReadLeaf(connection, transaction, leafRecordId)
    End Function

    ''' <summary>
    ''' Deletes one non-regional leaf and returns the sequence with its new revision. Both expected
    ''' revisions must be positive and must match the stored values.
    ''' </summary>
    Public Shared Function RemoveDraftLeaf(
        projectFolder As String,
        sequenceId As String,
        expectedSequenceRevision As Long,
        leafRecordId As String,
        expectedLeafRevision As Long,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringSequence

        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        leafRecordId = RequiredId(leafRecordId, "LEAF_RECORD_ID_REQUIRED")
        ValidateExpectedRevision(expectedSequenceRevision)
        ValidateExpectedRevision(expectedLeafRevision)
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()

        Return ExecuteWrite(Of EctdAuthoringSequence)(projectFolder,
            Function(connection, transaction)
                DeleteDraftLeaf(connection, transaction, sequenceId, expectedSequenceRevision, leafRecordId,
                                expectedLeafRevision, context, False)
                Return EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId)
            End Function, "DRAFT_LEAF_REMOVE_FAILED", leafRecordId)
    End Function

    ''' <summary>
    ''' The delete of RemoveDraftLeaf inside the caller's transaction, for ids already checked. It
    ''' returns the removed leaf. Only the EU Module 1 service sets regionalWrite.
    ''' </summary>
    Friend Shared Function DeleteDraftLeaf(
        connection As SQLiteConnection, transaction As SQLiteTransaction, sequenceId As String,
        expectedSequenceRevision As Long, leafRecordId As String, expectedLeafRevision As Long,
        context As DossierOperationContext, regionalWrite As Boolean) As EctdAuthoringLeaf

        ' Checks run in this order: the sequence exists and is Draft at the expected revision, the
        ' leaf exists and belongs to it, the regional guard, and then the leaf revision. The
        ' DELETE repeats the revision condition, and the sequence revision is bumped afterwards.
        ' The returned leaf is the row as read before deletion; its document file is left on disk.
        Dim sequence = RequireSequence(connection, transaction, sequenceId)
        EnsureDraft(sequence)
        EnsureRevision(sequenceId, expectedSequenceRevision, sequence.Revision)
        Dim leaf = RequireLeaf(connection, transaction, leafRecordId)
        If leaf.SequenceId <> sequenceId Then
            Throw DomainError("LEAF_SEQUENCE_MISMATCH", "The leaf belongs to another sequence.", leafRecordId)
        End If
        If Not regionalWrite AndAlso leaf.BackboneRole = "regional-module-1" Then
            Throw DomainError("REGIONAL_LEAF_SPECIALIZED_REMOVE_REQUIRED",
                "A regional Module 1 leaf must be removed together with its typed placement.", leafRecordId)
        End If
        EnsureRevision(leafRecordId, expectedLeafRevision, leaf.Revision)
        Using command As New SQLiteCommand("
DELETE FROM EctdAuthoringLeaves
WHERE LeafRecordId=@Id AND Revision=@ExpectedRevision;", connection, transaction)
            command.Parameters.AddWithValue("@Id", leafRecordId)
            command.Parameters.AddWithValue("@ExpectedRevision", expectedLeafRevision)
            EnsureAffected(command.ExecuteNonQuery(), leafRecordId, leaf.Revision)
        End Using
        Dim now = DateTimeOffset.UtcNow
        BumpSequenceRevision(connection, transaction, sequenceId, expectedSequenceRevision, now)
        EctdAuthoringStore.InsertEvent(connection, transaction, now, "leaf", leafRecordId, "leaf-removed",
            sequence.Status.ToString(), sequence.Status.ToString(), context.OperationId,
            JsonMetadata(("sequenceId", sequenceId)))
        Return leaf
    End Function

    ''' <summary>
    ''' Deletes a draft document file only when no leaf of the sequence still points to it, and
    ''' records an event whether or not the file was present. A null document or a blank path does
    ''' nothing. Before deletion the file must still match the receipt's hash and size, so a file
    ''' that changed since it was attached is not removed.
    ''' </summary>
    Public Shared Sub RemoveUnreferencedDraftDocument(
        projectFolder As String,
        sequenceId As String,
        document As EctdAuthoringDocumentReference,
        Optional operationContext As DossierOperationContext = Nothing)

        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        If document IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(document.ProjectRelativePath) Then
            Dim context = AuthoringContext(operationContext)
            context.ThrowIfCancellationRequested()
            Dim normalizedProject = NormalizeProjectFolder(projectFolder)
            Dim relativePath = NormalizeRelativePath(document.ProjectRelativePath)
            ' The path must lie inside this sequence's draft boundary, and this is checked before
            ' the database is opened.
            Dim boundary = EctdWorkspaceStorage.DraftBoundary(normalizedProject, sequenceId, relativePath, Nothing)
            Dim fullPath = Path.GetFullPath(Path.Combine(normalizedProject, relativePath.Replace("/"c, Path.DirectorySeparatorChar)))
            If Not IsStrictPathInside(boundary, fullPath) Then
                Throw DomainError("DOCUMENT_CLEANUP_PATH_INVALID",
                    "The draft document cleanup path is outside the selected sequence workspace.", sequenceId)
            End If
            ExecuteWrite(Of Boolean)(normalizedProject,
                Function(connection, transaction)
                    Dim sequence = RequireSequence(connection, transaction, sequenceId)
                    EnsureDraft(sequence)
                    Dim referenced = False
                    ' References are compared as full resolved paths, ignoring case. Stored
                    ' 'a/B.pdf' and requested 'a\b.pdf' therefore count as the same file.
                    Using command As New SQLiteCommand("
SELECT DocumentRelativePath FROM EctdAuthoringLeaves
WHERE SequenceId=@SequenceId AND DocumentRelativePath<>'';", connection, transaction)
                        command.Parameters.AddWithValue("@SequenceId", sequenceId)
                        Using reader = command.ExecuteReader()
                            While reader.Read()
                                Try
                                    If String.Equals(Path.GetFullPath(Path.Combine(normalizedProject,
                                            Convert.ToString(reader(0), CultureInfo.InvariantCulture).Replace("/"c, Path.DirectorySeparatorChar))),
                                            fullPath, StringComparison.OrdinalIgnoreCase) Then
                                        referenced = True
                                        Exit While
                                    End If
                                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                    TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
                                    ' A stored path that cannot be resolved is treated as a
                                    ' reference, so a malformed row blocks the deletion instead of
                                    ' being skipped.
                                    referenced = True
                                    Exit While
                                End Try
                            End While
                        End Using
                    End Using
                    If referenced Then
                        Throw DomainError("DOCUMENT_STILL_REFERENCED", "The draft document is still referenced by a leaf.", sequenceId)
                    End If
                    ' A file that is already gone is not an error; the event is still recorded.
                    If File.Exists(fullPath) Then
                        VerifyReceipt(normalizedProject, relativePath, document.Sha256, document.Size, context, "DOCUMENT_CLEANUP", boundary)
                        File.Delete(fullPath)
                    End If
                    EctdAuthoringStore.InsertEvent(connection, transaction, DateTimeOffset.UtcNow, "sequence", sequenceId,
                        "unreferenced-document-removed", sequence.Status.ToString(), sequence.Status.ToString(),
                        context.OperationId, JsonMetadata(("path", relativePath)))
                    Return True
                End Function, "DOCUMENT_CLEANUP_FAILED", sequenceId)
        End If
    End Sub

	' ─────────────────────────────────────────────────────────────
	'  Sequence status transitions and preflight
	' ─────────────────────────────────────────────────────────────
    Public Shared Function TransitionSequence(
        projectFolder As String,
        sequenceId As String,
        expectedRevision As Long,
        targetStatus As EctdAuthoringSequenceStatus,
        Optional artifactReceipt As EctdArtifactReceipt = Nothing,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringSequence

        ' Moves a sequence one step along Draft, Frozen, Published, Submitted, then Accepted or
        ' Rejected. File checks run first from a snapshot: freezing rehashes every leaf document,
        ' and publishing rehashes the supplied artifact. The transaction then rechecks revision
        ' and transition and requires a pack binding for Frozen and Published. It also applies the
        ' regional Module 1 checks and, for Published, requires the artifact to match the bound
        ' package record.
        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        ValidateExpectedRevision(expectedRevision)
        ' When the caller passes no context, publishing gets an EctdPublish context and every
        ' other transition an EctdAuthoring context.
        Dim kind = If(targetStatus = EctdAuthoringSequenceStatus.Published,
                      DossierOperationKind.EctdPublish, DossierOperationKind.EctdAuthoring)
        Dim context = If(operationContext, DossierOperationContext.Create(kind, Nothing))
        context.ThrowIfCancellationRequested()
        Dim normalizedProject = NormalizeProjectFolder(projectFolder)
        Dim sequence = ReadRequiredSequence(normalizedProject, sequenceId)
        EnsureRevision(sequenceId, expectedRevision, sequence.Revision)
        EnsureTransition(sequence.Status, targetStatus, sequenceId)
        If targetStatus = EctdAuthoringSequenceStatus.Frozen Then
            context.Report("ectd-authoring.verify-draft-documents", 0, 0, "")
            VerifySequenceDocuments(normalizedProject, sequenceId, context)
        ElseIf targetStatus = EctdAuthoringSequenceStatus.Published Then
            If artifactReceipt Is Nothing Then
                Throw DomainError("ARTIFACT_RECEIPT_REQUIRED",
                    "An immutable artifact receipt is required for publication.", sequenceId)
            End If
            context.Report("ectd-authoring.verify-publish-artifact", 0, 0, "")
            VerifyReceipt(normalizedProject, artifactReceipt.ProjectRelativePath, artifactReceipt.Sha256,
                artifactReceipt.Size, context, "ARTIFACT", Nothing)
        ElseIf artifactReceipt IsNot Nothing Then
            Throw DomainError("ARTIFACT_RECEIPT_NOT_ALLOWED",
                "An artifact receipt is accepted only for the Published transition.", sequenceId)
        End If

        Return ExecuteWrite(Of EctdAuthoringSequence)(normalizedProject,
            Function(connection, transaction)
                Dim current = RequireSequence(connection, transaction, sequenceId)
                EnsureRevision(sequenceId, expectedRevision, current.Revision)
                EnsureTransition(current.Status, targetStatus, sequenceId)
                Dim binding As EctdSequencePackBinding = Nothing
                If targetStatus = EctdAuthoringSequenceStatus.Frozen OrElse targetStatus = EctdAuthoringSequenceStatus.Published Then
                    binding = EctdRegulatoryPackBindingStore.ReadSequenceBinding(connection, transaction, sequenceId)
                    If binding Is Nothing Then
                        Throw DomainError("SEQUENCE_PACK_BINDING_REQUIRED",
                            "An exact verified regulatory pack must be bound before freeze or publication.", sequenceId)
                    End If
                End If
                ' hasRegionalLeaves is computed only for Frozen; for Published it stays False. The
                ' profile and validation checks below therefore apply at freeze. The UUID
                ' continuity check can still run on publish, because the regional row is read for
                ' both targets.
                Dim hasRegionalLeaves = targetStatus = EctdAuthoringSequenceStatus.Frozen AndAlso
                    HasRegionalModule1Leaves(connection, transaction, sequenceId)
                Dim regional As EctdEuModule1DraftRow = Nothing
                If targetStatus = EctdAuthoringSequenceStatus.Frozen OrElse targetStatus = EctdAuthoringSequenceStatus.Published Then
                    regional = EctdEuModule1DraftStore.Read(connection, transaction, sequenceId)
                End If
                If regional IsNot Nothing OrElse hasRegionalLeaves Then
                    EctdEuModule1UuidContinuityPolicy.RequireFreeze(connection, transaction, current, regional)
                End If
                ' binding is not Nothing here: hasRegionalLeaves implies a Frozen target, and a
                ' missing binding for Frozen has already thrown.
                If hasRegionalLeaves AndAlso Not String.Equals(binding.Pack.ProfileId, "ectd-eu-3.2.2-m1-3.1.1", StringComparison.Ordinal) Then
                    Throw DomainError("REGIONAL_MODULE1_PROFILE_UNSUPPORTED",
                        "Regional Module 1 leaves require a supported exact regional profile.", sequenceId)
                End If
                If hasRegionalLeaves Then
                    ' RequireCurrentValidation receives this sequence's current revision, the
                    ' bound pack's manifest hash and the binding revision to compare with.
                    EctdEuModule1DraftStore.RequireCurrentValidation(connection, transaction, sequenceId, current.Revision,
                        binding.Pack.ManifestSha256, binding.Revision)
                End If
                If targetStatus = EctdAuthoringSequenceStatus.Published Then
                    EctdBoundPackageArtifactStore.RequireMatches(connection, transaction, current, binding, artifactReceipt)
                End If
                Dim now = DateTimeOffset.UtcNow
                ' The status update carries expectedRevision in its WHERE clause and increments
                ' the revision, so the returned sequence is one revision higher.
                UpdateSequenceStatus(connection, transaction, current, targetStatus, artifactReceipt, expectedRevision, now)
                EctdAuthoringStore.InsertEvent(connection, transaction, now, "sequence", sequenceId, "status-transition",
                    current.Status.ToString(), targetStatus.ToString(), context.OperationId,
                    If(artifactReceipt Is Nothing, "{}",
                       JsonMetadata(("artifactPath", artifactReceipt.ProjectRelativePath),
                                    ("artifactSha256", artifactReceipt.Sha256),
                                    ("artifactSize", artifactReceipt.Size.ToString(CultureInfo.InvariantCulture)))))
                Return EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId)
            End Function, "SEQUENCE_TRANSITION_FAILED", sequenceId)
    End Function

    ''' <summary>
    ''' Dry run of the Frozen transition without any write: it runs the same revision check,
    ''' document rehash, pack binding, UUID continuity and profile checks. It does not call
    ''' RequireCurrentValidation, so a draft that passes here can still fail the regional validation
    ''' step of TransitionSequence.
    ''' </summary>
    Public Shared Sub CheckDraftForFreeze(
        projectFolder As String,
        sequenceId As String,
        expectedRevision As Long,
        Optional operationContext As DossierOperationContext = Nothing)

        Dim context = AuthoringContext(operationContext)
        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        ValidateExpectedRevision(expectedRevision)
        Dim normalizedProject = NormalizeProjectFolder(projectFolder)
        Dim sequence = ReadRequiredSequence(normalizedProject, sequenceId)
        EnsureRevision(sequenceId, expectedRevision, sequence.Revision)
        EnsureTransition(sequence.Status, EctdAuthoringSequenceStatus.Frozen, sequenceId)
        VerifySequenceDocuments(normalizedProject, sequenceId, context)
        ' The read connection is opened after the file checks, and the revision is compared again
        ' in case the sequence changed while the documents were being hashed.
        ExecuteReadForComponent(Of Boolean)(normalizedProject,
            Function(connection)
                Dim current = EctdAuthoringStore.ReadSequence(connection, Nothing, sequenceId)
                EnsureRevision(sequenceId, expectedRevision, current.Revision)
                Dim binding = EctdRegulatoryPackBindingStore.ReadSequenceBinding(connection, Nothing, sequenceId)
                If binding Is Nothing Then
                    Throw DomainError("SEQUENCE_PACK_BINDING_REQUIRED",
                        "An exact verified regulatory pack must be bound before freeze or publication.", sequenceId)
                End If
                Dim hasRegionalLeaves = HasRegionalModule1Leaves(connection, Nothing, sequenceId)
                Dim regional = EctdEuModule1DraftStore.Read(connection, Nothing, sequenceId)
                If regional IsNot Nothing OrElse hasRegionalLeaves Then
                    EctdEuModule1UuidContinuityPolicy.RequireFreeze(connection, Nothing, current, regional)
                End If
                If hasRegionalLeaves AndAlso Not String.Equals(binding.Pack.ProfileId, "ectd-eu-3.2.2-m1-3.1.1", StringComparison.Ordinal) Then
                    Throw DomainError("REGIONAL_MODULE1_PROFILE_UNSUPPORTED",
                        "Regional Module 1 leaves require a supported exact regional profile.", sequenceId)
                End If
                Return True
            End Function, "DRAFT_PREFLIGHT_FAILED", sequenceId)
    End Sub

    ''' <summary>
    ''' Checks a sequence that has left Draft. It verifies the revision, every leaf document and the
    ''' artifact, which is required unless the status is Frozen and verified whenever present. In a
    ''' read-only connection it then checks that status and revision are unchanged, the pack
    ''' binding, UUID continuity and the regional profile.
    ''' </summary>
    Public Shared Sub CheckProtectedSequence(
        projectFolder As String,
        sequenceId As String,
        expectedRevision As Long,
        Optional operationContext As DossierOperationContext = Nothing)

        Dim context = AuthoringContext(operationContext)
        sequenceId = RequiredId(sequenceId, "SEQUENCE_ID_REQUIRED")
        ValidateExpectedRevision(expectedRevision)
        Dim normalizedProject = NormalizeProjectFolder(projectFolder)
        Dim protectedSequence = ReadRequiredSequence(normalizedProject, sequenceId)
        EnsureRevision(sequenceId, expectedRevision, protectedSequence.Revision)
        If protectedSequence.Status = EctdAuthoringSequenceStatus.Draft Then
            Throw DomainError("PROTECTED_SEQUENCE_REQUIRED", "Select a protected authoring sequence.", sequenceId)
        End If
        VerifySequenceDocuments(normalizedProject, sequenceId, context)
        If protectedSequence.Artifact IsNot Nothing Then
            VerifyReceipt(normalizedProject, protectedSequence.Artifact.ProjectRelativePath, protectedSequence.Artifact.Sha256,
                protectedSequence.Artifact.Size, context, "ARTIFACT", Nothing)
        ElseIf protectedSequence.Status <> EctdAuthoringSequenceStatus.Frozen Then
            ' A Frozen sequence has no artifact yet, so only statuses after Frozen require one.
            Throw DomainError("ARTIFACT_RECEIPT_REQUIRED", "The protected sequence has no artifact receipt.", sequenceId)
        End If
        ExecuteReadForComponent(Of Boolean)(normalizedProject,
            Function(connection)
                Dim current = EctdAuthoringStore.ReadSequence(connection, Nothing, sequenceId)
                EnsureRevision(sequenceId, expectedRevision, current.Revision)
                If current.Status <> protectedSequence.Status Then
                    Throw DomainError("REVISION_CONFLICT", "The sequence status changed during preflight.", sequenceId)
                End If
                Dim binding = EctdRegulatoryPackBindingStore.ReadSequenceBinding(connection, Nothing, sequenceId)
                If binding Is Nothing Then
                    Throw DomainError("SEQUENCE_PACK_BINDING_REQUIRED",
                        "An exact verified regulatory pack is required for the protected sequence.", sequenceId)
                End If
                Dim hasRegionalLeaves = HasRegionalModule1Leaves(connection, Nothing, sequenceId)
                Dim regional = EctdEuModule1DraftStore.Read(connection, Nothing, sequenceId)
                If regional IsNot Nothing OrElse hasRegionalLeaves Then
                    EctdEuModule1UuidContinuityPolicy.RequireFreeze(connection, Nothing, current, regional)
                End If
                If hasRegionalLeaves AndAlso Not String.Equals(binding.Pack.ProfileId, "ectd-eu-3.2.2-m1-3.1.1", StringComparison.Ordinal) Then
                    Throw DomainError("REGIONAL_MODULE1_PROFILE_UNSUPPORTED",
                        "Regional Module 1 leaves require a supported exact regional profile.", sequenceId)
                End If
                Return True
            End Function, "PROTECTED_PREFLIGHT_FAILED", sequenceId)
    End Sub

	' ─────────────────────────────────────────────────────────────
	'  Leaves
	' ─────────────────────────────────────────────────────────────
    Friend NotInheritable Class NormalizedLeaf
        ''' <summary>
        ''' These properties hold a leaf after validation, in the form AddLeafParameters writes:
        ''' trimmed text, lowercase role, forward-slash paths and a lowercase hash. Target fields
        ''' stay empty for NewDocument, and the document fields stay empty, with size 0, for
        ''' DeleteDocument.
        ''' </summary>
        Public Property LeafId As String = String.Empty
        Public Property BackboneRole As String = String.Empty
        Public Property SourceXmlVirtualPath As String = String.Empty
        Public Property SectionPath As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Operation As EctdLeafOperation
        Public Property TargetSourceXmlVirtualPath As String = String.Empty
        Public Property TargetLeafId As String = String.Empty
        Public Property DocumentRelativePath As String = String.Empty
        Public Property DocumentSha256 As String = String.Empty
        Public Property DocumentSize As Long
    End Class

    ''' <summary>
    ''' Validates a leaf write request against its sequence and returns it in canonical form. The
    ''' operation must be one of four values, so an out-of-range enum value is refused. Targets are
    ''' required for every operation except NewDocument and refused for NewDocument. A document
    ''' receipt is required for every operation except DeleteDocument and is verified against its
    ''' file, which must lie inside the sequence's draft boundary.
    ''' </summary>
    Friend Shared Function NormalizeLeafRequest(
        projectFolder As String,
        sequence As EctdAuthoringSequence,
        request As EctdDraftLeafWriteRequest,
        context As DossierOperationContext) As NormalizedLeaf

        Dim operation = request.Operation
        If operation <> EctdLeafOperation.NewDocument AndAlso
            operation <> EctdLeafOperation.ReplaceDocument AndAlso
            operation <> EctdLeafOperation.DeleteDocument AndAlso
            operation <> EctdLeafOperation.AppendDocument Then
            Throw DomainError("LEAF_OPERATION_INVALID", "The draft leaf operation is invalid.")
        End If

        Dim normalized As New NormalizedLeaf With {
            .LeafId = RequiredText(request.LeafId, "LEAF_ID_REQUIRED", 500),
            .BackboneRole = NormalizeRole(request.BackboneRole),
            .SourceXmlVirtualPath = NormalizeVirtualPath(request.SourceXmlVirtualPath, "SOURCE_XML_VIRTUAL_PATH_INVALID"),
            .SectionPath = NormalizeText(request.SectionPath, 2000),
            .Title = NormalizeText(request.Title, 4000),
            .Operation = operation
        }
        ' The source XML path must start with the reserved number and a slash, ignoring case. For
        ' sequence 0005, '0005/a/b.xml' passes, while '0004/b.xml' and '00050/b.xml' fail.
        If Not normalized.SourceXmlVirtualPath.StartsWith(sequence.SequenceNumber & "/", StringComparison.OrdinalIgnoreCase) Then
            Throw DomainError("SOURCE_XML_SEQUENCE_MISMATCH",
                "The source XML virtual path must be below the reserved sequence number.")
        End If

        If operation = EctdLeafOperation.NewDocument Then
            ' A NewDocument may carry an empty Target object; only a non-blank path or leaf id
            ' inside it is refused.
            If request.Target IsNot Nothing AndAlso
                (Not String.IsNullOrWhiteSpace(request.Target.SourceXmlVirtualPath) OrElse
                 Not String.IsNullOrWhiteSpace(request.Target.LeafId)) Then
                Throw DomainError("NEW_LEAF_TARGET_NOT_ALLOWED", "A new leaf must not identify a lifecycle target.")
            End If
        Else
            If request.Target Is Nothing Then
                Throw DomainError("LEAF_TARGET_REQUIRED", "Replace, delete and append operations require an explicit target identity.")
            End If
            normalized.TargetSourceXmlVirtualPath = NormalizeVirtualPath(request.Target.SourceXmlVirtualPath, "LEAF_TARGET_INVALID")
            normalized.TargetLeafId = RequiredText(request.Target.LeafId, "LEAF_TARGET_INVALID", 500)
        End If

        If operation = EctdLeafOperation.DeleteDocument Then
            ' A delete leaf may carry a document object whose path is blank; only a non-blank path
            ' is refused.
            If request.Document IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(request.Document.ProjectRelativePath) Then
                Throw DomainError("DELETE_LEAF_DOCUMENT_NOT_ALLOWED",
                    "A delete leaf must not carry a document reference.")
            End If
        Else
            If request.Document Is Nothing Then
                Throw DomainError("DOCUMENT_REFERENCE_REQUIRED",
                    "New, replace and append leaves require a document reference.")
            End If
            ' The receipt is verified using the path as supplied, and the normalized form is what
            ' gets stored. The boundary is computed from the same supplied path and the sequence.
            VerifyReceipt(projectFolder, request.Document.ProjectRelativePath, request.Document.Sha256,
                request.Document.Size, context, "DOCUMENT",
                EctdWorkspaceStorage.DraftBoundary(projectFolder, sequence.SequenceId, request.Document.ProjectRelativePath, sequence))
            normalized.DocumentRelativePath = NormalizeRelativePath(request.Document.ProjectRelativePath)
            normalized.DocumentSha256 = request.Document.Sha256.ToLowerInvariant()
            normalized.DocumentSize = request.Document.Size
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Common shape for imported and authored targets. Imported targets always report IsPublished
    ''' True and leave ApplicationId empty; authored targets fill both from their sequence.
    ''' </summary>
    Private NotInheritable Class LifecycleTargetState
        Public Property SequenceNumber As String = String.Empty
        Public Property ApplicationId As String = String.Empty
        Public Property IsPublished As Boolean
        Public Property IsCurrent As Boolean
    End Class

    ''' <summary>
    ''' Checks that a replace, delete or append leaf points at a leaf it may act on. An imported
    ''' target found in EctdLeaves needs an imported lifecycle binding for this sequence and must be
    ''' current. Otherwise, the newest authored leaf with that identity must be in a
    ''' published-or-later sequence of the same application and must not be a delete. In both cases
    ''' the target's sequence number must be ordinally lower, and no other replace or delete may
    ''' already retire the target.
    ''' </summary>
    Friend Shared Sub EnsureTargetExists(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        sequence As EctdAuthoringSequence,
        leaf As NormalizedLeaf,
        Optional excludedLeafRecordId As String = Nothing)

        If leaf.Operation = EctdLeafOperation.NewDocument Then
            Return
        End If

        ' Read first, so a sequence whose activity or application cannot be resolved fails with
        ' APPLICATION_NOT_FOUND even when the target is imported.
        Dim currentApplicationId = ReadSequenceApplicationId(connection, transaction, sequence.SequenceId)
        Dim target = ReadImportedTarget(connection, transaction, leaf.TargetSourceXmlVirtualPath, leaf.TargetLeafId)
        If target IsNot Nothing Then
            ' Imported leaves are reachable only through an explicit binding for this sequence,
            ' even when the target row exists.
            If EctdImportedLifecycleBindingStore.ReadForSequence(connection, transaction, sequence.SequenceId) Is Nothing Then
                Throw DomainError("LEAF_TARGET_OUTSIDE_APPLICATION",
                    "An imported lifecycle target requires an explicit binding to the imported application.",
                    leaf.TargetSourceXmlVirtualPath & "#" & leaf.TargetLeafId)
            End If
            If Not target.IsCurrent Then
                Throw DomainError("LEAF_TARGET_NOT_CURRENT",
                    "The imported lifecycle target is no longer current.",
                    leaf.TargetSourceXmlVirtualPath & "#" & leaf.TargetLeafId)
            End If
        Else
            target = ReadAuthoredTarget(connection, transaction, leaf.TargetSourceXmlVirtualPath, leaf.TargetLeafId)
            If target Is Nothing OrElse Not target.IsPublished Then
                Throw DomainError("LEAF_TARGET_NOT_FOUND",
                    "The lifecycle target identity was not found in an imported or published sequence.",
                    leaf.TargetSourceXmlVirtualPath & "#" & leaf.TargetLeafId)
            End If
            If Not String.Equals(target.ApplicationId, currentApplicationId, StringComparison.Ordinal) Then
                Throw DomainError("LEAF_TARGET_OUTSIDE_APPLICATION",
                    "An authored lifecycle target must belong to the same application.",
                    leaf.TargetSourceXmlVirtualPath & "#" & leaf.TargetLeafId)
            End If
            If Not target.IsCurrent Then
                Throw DomainError("LEAF_TARGET_NOT_CURRENT",
                    "The authored lifecycle target is not a current document.",
                    leaf.TargetSourceXmlVirtualPath & "#" & leaf.TargetLeafId)
            End If
        End If

        ' For four-digit numbers, ordinal comparison matches numeric order. Target '0003' against
        ' sequence '0005' passes; '0005' against '0005' and '0007' against '0005' fail.
        If StringComparer.Ordinal.Compare(target.SequenceNumber, sequence.SequenceNumber) >= 0 Then
            Throw DomainError("LEAF_TARGET_NOT_PREVIOUS",
                "A lifecycle operation must target a leaf from an earlier sequence.",
                leaf.TargetSourceXmlVirtualPath & "#" & leaf.TargetLeafId)
        End If

        If IsLifecycleTargetRetired(connection, transaction, currentApplicationId, sequence,
            leaf.TargetSourceXmlVirtualPath, leaf.TargetLeafId, excludedLeafRecordId) Then
            Throw DomainError("LEAF_TARGET_NOT_CURRENT",
                "The lifecycle target has already been replaced or deleted in this application.",
                leaf.TargetSourceXmlVirtualPath & "#" & leaf.TargetLeafId)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the application through the sequence's activity. No row or a NULL value throws
    ''' APPLICATION_NOT_FOUND.
    ''' </summary>
    Private Shared Function ReadSequenceApplicationId(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        sequenceId As String) As String

        Using command As New SQLiteCommand("
SELECT activity.ApplicationId
FROM EctdAuthoringSequences sequence
JOIN EctdRegulatoryActivities activity ON activity.ActivityId=sequence.ActivityId
WHERE sequence.SequenceId=@SequenceId;", connection, transaction)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then
                Throw DomainError("APPLICATION_NOT_FOUND",
                    "The authoring application for the sequence was not found.", sequenceId)
            End If
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Looks the identity up in the imported leaf table and reads only the first matching row.
    ''' IsCurrent is read as an integer, and any non-zero value counts as current.
    ''' </summary>
    Private Shared Function ReadImportedTarget(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        sourceXmlVirtualPath As String,
        leafId As String) As LifecycleTargetState

        Using command As New SQLiteCommand("
SELECT SequenceNumber, IsCurrent
FROM EctdLeaves
WHERE SourceXmlVirtualPath=@XmlPath AND LeafId=@LeafId;", connection, transaction)
            command.Parameters.AddWithValue("@XmlPath", sourceXmlVirtualPath)
            command.Parameters.AddWithValue("@LeafId", leafId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then
                    Return Nothing
                End If
                Return New LifecycleTargetState With {
                    .SequenceNumber = Convert.ToString(reader("SequenceNumber"), CultureInfo.InvariantCulture),
                    .IsCurrent = Convert.ToInt32(reader("IsCurrent"), CultureInfo.InvariantCulture) <> 0,
                    .IsPublished = True
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the authored leaf with this identity from the highest sequence number in any
    ''' application; the caller checks the application. The sequence counts as published when its
    ''' status is Published, Submitted, Accepted or Rejected. The target counts as current unless
    ''' that leaf is itself a DeleteDocument.
    ''' </summary>
    Private Shared Function ReadAuthoredTarget(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        sourceXmlVirtualPath As String,
        leafId As String) As LifecycleTargetState

        Using command As New SQLiteCommand("
SELECT sequence.SequenceNumber, sequence.Status, activity.ApplicationId, leaf.Operation
FROM EctdAuthoringLeaves leaf
JOIN EctdAuthoringSequences sequence ON sequence.SequenceId=leaf.SequenceId
JOIN EctdRegulatoryActivities activity ON activity.ActivityId=sequence.ActivityId
WHERE leaf.SourceXmlVirtualPath=@XmlPath AND leaf.LeafId=@LeafId
ORDER BY sequence.SequenceNumber COLLATE BINARY DESC
LIMIT 1;", connection, transaction)
            command.Parameters.AddWithValue("@XmlPath", sourceXmlVirtualPath)
            command.Parameters.AddWithValue("@LeafId", leafId)
            Using reader = command.ExecuteReader()
                If Not reader.Read() Then
                    Return Nothing
                End If
                Dim status = Convert.ToString(reader("Status"), CultureInfo.InvariantCulture)
                Dim operation = Convert.ToString(reader("Operation"), CultureInfo.InvariantCulture)
                Return New LifecycleTargetState With {
                    .SequenceNumber = Convert.ToString(reader("SequenceNumber"), CultureInfo.InvariantCulture),
                    .ApplicationId = Convert.ToString(reader("ApplicationId"), CultureInfo.InvariantCulture),
                    .IsPublished = status = "Published" OrElse status = "Submitted" OrElse
                        status = "Accepted" OrElse status = "Rejected",
                    .IsCurrent = Not String.Equals(operation, EctdLeafOperation.DeleteDocument.ToString(), StringComparison.Ordinal)
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when another leaf of the same application already replaces or deletes this target,
    ''' either in any Draft sequence or in a published-or-later sequence numbered below the current
    ''' one. Frozen sequences are not counted. When drafting 0006 against target T, a Draft leaf
    ''' replacing T or a Published 0004 deleting T retires it; a Frozen 0005 or a Published 0007
    ''' does not.
    ''' </summary>
    Private Shared Function IsLifecycleTargetRetired(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        applicationId As String,
        currentSequence As EctdAuthoringSequence,
        sourceXmlVirtualPath As String,
        leafId As String,
        excludedLeafRecordId As String) As Boolean

        Using command As New SQLiteCommand("
SELECT EXISTS(
    SELECT 1
    FROM EctdAuthoringLeaves retirement
    JOIN EctdAuthoringSequences retirementSequence
      ON retirementSequence.SequenceId=retirement.SequenceId
    JOIN EctdRegulatoryActivities retirementActivity
      ON retirementActivity.ActivityId=retirementSequence.ActivityId
    WHERE retirement.TargetSourceXmlVirtualPath=@XmlPath
      AND retirement.TargetLeafId=@LeafId
      AND retirement.Operation IN ('ReplaceDocument','DeleteDocument')
      AND retirement.LeafRecordId<>@ExcludedLeafRecordId
      AND retirementActivity.ApplicationId=@ApplicationId
      AND (
          retirementSequence.Status IN ('Published','Submitted','Accepted','Rejected')
          OR retirementSequence.Status='Draft'
      )
      AND (
          retirementSequence.Status='Draft'
          OR retirementSequence.SequenceNumber COLLATE BINARY<@CurrentSequenceNumber COLLATE BINARY
      )
);", connection, transaction)
            command.Parameters.AddWithValue("@XmlPath", sourceXmlVirtualPath)
            command.Parameters.AddWithValue("@LeafId", leafId)
            ' An empty exclusion matches no record id created by this class, because those ids are
            ' 32-character GUIDs.
            command.Parameters.AddWithValue("@ExcludedLeafRecordId", If(excludedLeafRecordId, String.Empty))
            command.Parameters.AddWithValue("@ApplicationId", applicationId)
            command.Parameters.AddWithValue("@CurrentSequenceNumber", currentSequence.SequenceNumber)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Writes one leaf row. Most callers get revision 1 and a creation time of now.
    ''' RestoreDraftEdit passes the next sequence revision and the original creation time, so
    ''' restored rows keep their history fields.
    ''' </summary>
    Friend Shared Sub InsertLeaf(
        connection As SQLiteConnection, transaction As SQLiteTransaction,
        leafRecordId As String, sequenceId As String, leaf As NormalizedLeaf,
        now As DateTimeOffset, Optional initialRevision As Long = 1,
        Optional createdAtUtc As DateTimeOffset? = Nothing)
        Using command As New SQLiteCommand("
INSERT INTO EctdAuthoringLeaves
    (LeafRecordId, SequenceId, SourceXmlVirtualPath, LeafId, BackboneRole,
     SectionPath, Title, Operation, TargetSourceXmlVirtualPath, TargetLeafId,
     DocumentRelativePath, DocumentSha256, DocumentSize,
     Revision, CreatedAtUtc, UpdatedAtUtc)
VALUES
    (@Id, @SequenceId, @XmlPath, @LeafId, @BackboneRole,
     @SectionPath, @Title, @Operation, @TargetXmlPath, @TargetLeafId,
     @DocumentPath, @DocumentSha256, @DocumentSize,
     @Revision, @Created, @Now);", connection, transaction)
            AddLeafParameters(command, leaf)
            command.Parameters.AddWithValue("@Revision", initialRevision)
            command.Parameters.AddWithValue("@Created", Timestamp(createdAtUtc.GetValueOrDefault(now)))
            command.Parameters.AddWithValue("@Id", leafRecordId)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            command.Parameters.AddWithValue("@Now", Timestamp(now))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Replaces every leaf column and increments the revision only while it still equals
    ''' expectedRevision. An update that changes no row throws REVISION_CONFLICT.
    ''' </summary>
    Friend Shared Sub UpdateLeaf(
        connection As SQLiteConnection, transaction As SQLiteTransaction,
        leafRecordId As String, expectedRevision As Long,
        leaf As NormalizedLeaf, now As DateTimeOffset)
        Using command As New SQLiteCommand("
UPDATE EctdAuthoringLeaves
SET SourceXmlVirtualPath=@XmlPath,
    LeafId=@LeafId,
    BackboneRole=@BackboneRole,
    SectionPath=@SectionPath,
    Title=@Title,
    Operation=@Operation,
    TargetSourceXmlVirtualPath=@TargetXmlPath,
    TargetLeafId=@TargetLeafId,
    DocumentRelativePath=@DocumentPath,
    DocumentSha256=@DocumentSha256,
    DocumentSize=@DocumentSize,
    Revision=Revision+1,
    UpdatedAtUtc=@Now
WHERE LeafRecordId=@Id AND Revision=@ExpectedRevision;", connection, transaction)
            AddLeafParameters(command, leaf)
            command.Parameters.AddWithValue("@Id", leafRecordId)
            command.Parameters.AddWithValue("@ExpectedRevision", expectedRevision)
            command.Parameters.AddWithValue("@Now", Timestamp(now))
            EnsureAffected(command.ExecuteNonQuery(), leafRecordId, expectedRevision)
        End Using
    End Sub

    ''' <summary>
    ''' Shared by insert and update so both write the same columns. Operation is stored as the enum
    ''' name, which ReadAuthoredTarget and IsLifecycleTargetRetired compare as text.
    ''' </summary>
    Private Shared Sub AddLeafParameters(command As SQLiteCommand, leaf As NormalizedLeaf)
        command.Parameters.AddWithValue("@XmlPath", leaf.SourceXmlVirtualPath)
        command.Parameters.AddWithValue("@LeafId", leaf.LeafId)
        command.Parameters.AddWithValue("@BackboneRole", leaf.BackboneRole)
        command.Parameters.AddWithValue("@SectionPath", leaf.SectionPath)
        command.Parameters.AddWithValue("@Title", leaf.Title)
        command.Parameters.AddWithValue("@Operation", leaf.Operation.ToString())
        command.Parameters.AddWithValue("@TargetXmlPath", leaf.TargetSourceXmlVirtualPath)
        command.Parameters.AddWithValue("@TargetLeafId", leaf.TargetLeafId)
        command.Parameters.AddWithValue("@DocumentPath", leaf.DocumentRelativePath)
        command.Parameters.AddWithValue("@DocumentSha256", leaf.DocumentSha256)
        command.Parameters.AddWithValue("@DocumentSize", leaf.DocumentSize)
    End Sub

    ''' <summary>
    ''' Raises the sequence revision after a leaf change, so a caller holding the old sequence
    ''' revision gets a conflict on its next write.
    ''' </summary>
    Private Shared Sub BumpSequenceRevision(
        connection As SQLiteConnection, transaction As SQLiteTransaction,
        sequenceId As String, expectedRevision As Long, now As DateTimeOffset)
        Using command As New SQLiteCommand("
UPDATE EctdAuthoringSequences
SET Revision=Revision+1, UpdatedAtUtc=@Now
WHERE SequenceId=@Id AND Revision=@ExpectedRevision;", connection, transaction)
            command.Parameters.AddWithValue("@Now", Timestamp(now))
            command.Parameters.AddWithValue("@Id", sequenceId)
            command.Parameters.AddWithValue("@ExpectedRevision", expectedRevision)
            EnsureAffected(command.ExecuteNonQuery(), sequenceId, expectedRevision)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the new status. The artifact columns keep their stored values except on Published,
    ''' where the receipt's normalized path, lowercase hash and size replace them. The CASE
    ''' expressions set only the target status's timestamp; Submitted, for example, sets
    ''' SubmittedAtUtc and leaves FrozenAtUtc and PublishedAtUtc as they were. Accepted and Rejected
    ''' share DecidedAtUtc.
    ''' </summary>
    Private Shared Sub UpdateSequenceStatus(
        connection As SQLiteConnection, transaction As SQLiteTransaction,
        current As EctdAuthoringSequence, targetStatus As EctdAuthoringSequenceStatus,
        artifact As EctdArtifactReceipt, expectedRevision As Long, now As DateTimeOffset)

        Dim artifactPath = If(current.Artifact?.ProjectRelativePath, String.Empty)
        Dim artifactSha = If(current.Artifact?.Sha256, String.Empty)
        Dim artifactSize = If(current.Artifact?.Size, 0L)
        If targetStatus = EctdAuthoringSequenceStatus.Published Then
            artifactPath = NormalizeRelativePath(artifact.ProjectRelativePath)
            artifactSha = artifact.Sha256.ToLowerInvariant()
            artifactSize = artifact.Size
        End If

        Using command As New SQLiteCommand("
UPDATE EctdAuthoringSequences
SET Status=@Status,
    Revision=Revision+1,
    ArtifactRelativePath=@ArtifactPath,
    ArtifactSha256=@ArtifactSha256,
    ArtifactSize=@ArtifactSize,
    UpdatedAtUtc=@Now,
    FrozenAtUtc=CASE WHEN @Status='Frozen' THEN @Now ELSE FrozenAtUtc END,
    PublishedAtUtc=CASE WHEN @Status='Published' THEN @Now ELSE PublishedAtUtc END,
    SubmittedAtUtc=CASE WHEN @Status='Submitted' THEN @Now ELSE SubmittedAtUtc END,
    DecidedAtUtc=CASE WHEN @Status IN ('Accepted','Rejected') THEN @Now ELSE DecidedAtUtc END
WHERE SequenceId=@Id AND Revision=@ExpectedRevision;", connection, transaction)
            command.Parameters.AddWithValue("@Status", targetStatus.ToString())
            command.Parameters.AddWithValue("@ArtifactPath", artifactPath)
            command.Parameters.AddWithValue("@ArtifactSha256", artifactSha)
            command.Parameters.AddWithValue("@ArtifactSize", artifactSize)
            command.Parameters.AddWithValue("@Now", Timestamp(now))
            command.Parameters.AddWithValue("@Id", current.SequenceId)
            command.Parameters.AddWithValue("@ExpectedRevision", expectedRevision)
            EnsureAffected(command.ExecuteNonQuery(), current.SequenceId, current.Revision)
        End Using
    End Sub

    Private Shared Sub VerifySequenceDocuments(
        projectFolder As String, sequenceId As String, context As DossierOperationContext)
        ' Reads the project snapshot outside any transaction and keeps this sequence's leaves. A
        ' sequence without leaves is refused.
        Dim leaves = EctdAuthoringStore.ReadSnapshot(projectFolder).Leaves.
            Where(Function(item) item.SequenceId = sequenceId).ToList()
        If leaves.Count = 0 Then
            Throw DomainError("DRAFT_SEQUENCE_EMPTY", "An empty draft sequence cannot be frozen.", sequenceId)
        End If
        Dim index = 0L
        For Each leaf In leaves
            context.ThrowIfCancellationRequested()
            ' Only non-delete leaves carry a document. Each document is rehashed inside the
            ' sequence's draft boundary, and progress counts every leaf, deletes included.
            If leaf.Operation <> EctdLeafOperation.DeleteDocument Then
                If leaf.Document Is Nothing Then
                    Throw DomainError("DOCUMENT_REFERENCE_REQUIRED", "A non-delete leaf has no document reference.", leaf.LeafRecordId)
                End If
                VerifyReceipt(projectFolder, leaf.Document.ProjectRelativePath, leaf.Document.Sha256,
                    leaf.Document.Size, context, "DOCUMENT",
                    EctdWorkspaceStorage.DraftBoundary(projectFolder, sequenceId, leaf.Document.ProjectRelativePath, Nothing))
            End If
            index += 1
            context.Report("ectd-authoring.verify-draft-documents", index, leaves.Count, "")
        Next
    End Sub

    Private Shared Sub VerifyReceipt(
        projectFolder As String, relativePath As String, expectedSha256 As String,
        expectedSize As Long, context As DossierOperationContext, codePrefix As String,
        Optional requiredBoundary As String = Nothing)
        ' Checks a file against its receipt from the cheapest test to the most costly: path shape,
        ' hash format, size sign, resolution inside the project, optional boundary, existence,
        ' reparse points, exact length, and finally a full SHA-256. Error codes are built from
        ' codePrefix, so 'DOCUMENT' yields DOCUMENT_SHA256_MISMATCH.
        If String.IsNullOrWhiteSpace(relativePath) OrElse Path.IsPathRooted(relativePath) Then
            Throw DomainError(codePrefix & "_PATH_INVALID", "The content path must be project-relative.")
        End If
        If Not IsSha256(expectedSha256) Then
            Throw DomainError(codePrefix & "_SHA256_INVALID", "The content SHA-256 is invalid.")
        End If
        If expectedSize < 0 Then
            Throw DomainError(codePrefix & "_SIZE_INVALID", "The content size cannot be negative.")
        End If

        Dim candidatePath As String
        Try
            candidatePath = Path.GetFullPath(Path.Combine(projectFolder, relativePath))
        Catch ex As Exception
            Throw New EctdAuthoringException(codePrefix & "_PATH_INVALID", "The content path is invalid.", Nothing, Nothing, ex)
        End Try
        If Not IsStrictPathInside(projectFolder, candidatePath) Then
            Throw DomainError(codePrefix & "_PATH_OUTSIDE_PROJECT", "The content path escapes the project folder.")
        End If
        If requiredBoundary IsNot Nothing AndAlso Not IsStrictPathInside(requiredBoundary, candidatePath) Then
            Throw DomainError(codePrefix & "_PATH_OUTSIDE_WORKSPACE",
                "The document must be stored in the draft document workspace.")
        End If
        If Not File.Exists(candidatePath) Then
            Throw DomainError(codePrefix & "_FILE_MISSING", "The referenced content file was not found.")
        End If
        EnsurePathChainHasNoReparsePoints(projectFolder, candidatePath)
        Dim info = New FileInfo(candidatePath)
        ' The length check comes before hashing, so a file whose size already differs is not read.
        If info.Length <> expectedSize Then
            Throw DomainError(codePrefix & "_SIZE_MISMATCH", "The referenced content size has changed.")
        End If
        Dim actualHash = ComputeSha256(candidatePath, context)
        If Not String.Equals(actualHash, expectedSha256, StringComparison.OrdinalIgnoreCase) Then
            Throw DomainError(codePrefix & "_SHA256_MISMATCH", "The referenced content SHA-256 has changed.")
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole project snapshot outside any transaction and picks one sequence. It is used
    ''' for checks that run before a write, which then repeats them inside its transaction.
    ''' </summary>
    Private Shared Function ReadRequiredSequence(
        projectFolder As String, sequenceId As String) As EctdAuthoringSequence
        Dim sequence = EctdAuthoringStore.ReadSnapshot(projectFolder).Sequences.
            FirstOrDefault(Function(value) value.SequenceId = sequenceId)
        If sequence Is Nothing Then
            Throw DomainError("SEQUENCE_NOT_FOUND", "The authoring sequence was not found.", sequenceId)
        End If
        Return sequence
    End Function

    Private Shared Function ReadRequiredLeaf(
        projectFolder As String, leafRecordId As String) As EctdAuthoringLeaf
        Dim id = RequiredId(leafRecordId, "LEAF_RECORD_ID_REQUIRED")
        Dim leaf = EctdAuthoringStore.ReadSnapshot(projectFolder).Leaves.
            FirstOrDefault(Function(value) value.LeafRecordId = id)
        If leaf Is Nothing Then
            Throw DomainError("LEAF_NOT_FOUND", "The authoring leaf was not found.", id)
        End If
        Return leaf
    End Function

    Private Shared Function RequireApplication(
        connection As SQLiteConnection, transaction As SQLiteTransaction,
        applicationId As String) As EctdAuthoringApplication

        Dim value = EctdAuthoringStore.ReadApplication(connection, transaction, applicationId)
        If value Is Nothing Then
            Throw DomainError("APPLICATION_NOT_FOUND", "The authoring application was not found.", applicationId)
        End If
        Return value
    End Function

    Private Shared Function RequireActivity(
        connection As SQLiteConnection, transaction As SQLiteTransaction,
        activityId As String) As EctdRegulatoryActivity

        Dim value = EctdAuthoringStore.ReadActivity(connection, transaction, activityId)
        If value Is Nothing Then
            Throw DomainError("ACTIVITY_NOT_FOUND", "The regulatory activity was not found.", activityId)
        End If
        Return value
    End Function

    Friend Shared Function RequireSequence(
        connection As SQLiteConnection, transaction As SQLiteTransaction,
        sequenceId As String) As EctdAuthoringSequence

        Dim value = EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId)
        If value Is Nothing Then
            Throw DomainError("SEQUENCE_NOT_FOUND", "The authoring sequence was not found.", sequenceId)
        End If
        Return value
    End Function

    Private Shared Function RequireLeaf(
        connection As SQLiteConnection, transaction As SQLiteTransaction,
        leafRecordId As String) As EctdAuthoringLeaf

        Dim value = EctdAuthoringStore.ReadLeaf(connection, transaction, leafRecordId)
        If value Is Nothing Then
            Throw DomainError("LEAF_NOT_FOUND", "The authoring leaf was not found.", leafRecordId)
        End If
        Return value
    End Function

    Friend Shared Sub EnsureDraft(sequence As EctdAuthoringSequence)
        ' The error carries the sequence's current revision alongside SEQUENCE_NOT_DRAFT.
        If sequence.Status <> EctdAuthoringSequenceStatus.Draft Then
            Throw DomainError("SEQUENCE_NOT_DRAFT",
                "Draft content is editable only while the sequence is in Draft status.", sequence.SequenceId, sequence.Revision)
        End If
    End Sub

    Private Shared Sub EnsureTransition(
        current As EctdAuthoringSequenceStatus, target As EctdAuthoringSequenceStatus, sequenceId As String)
        ' Only four forward steps are allowed: Draft to Frozen, Frozen to Published, Published to
        ' Submitted, and Submitted to Accepted or Rejected. Steps back and skips fail, for example
        ' Draft to Published or Accepted to Rejected.
        Dim valid = (current = EctdAuthoringSequenceStatus.Draft AndAlso target = EctdAuthoringSequenceStatus.Frozen) OrElse
            (current = EctdAuthoringSequenceStatus.Frozen AndAlso target = EctdAuthoringSequenceStatus.Published) OrElse
            (current = EctdAuthoringSequenceStatus.Published AndAlso target = EctdAuthoringSequenceStatus.Submitted) OrElse
            (current = EctdAuthoringSequenceStatus.Submitted AndAlso
                (target = EctdAuthoringSequenceStatus.Accepted OrElse target = EctdAuthoringSequenceStatus.Rejected))
        If Not valid Then
            Throw DomainError("SEQUENCE_TRANSITION_INVALID",
                "The requested eCTD sequence status transition is not allowed.", sequenceId)
        End If
    End Sub

    Friend Shared Sub EnsureRevision(entityId As String, expected As Long, actual As Long)
        If expected <> actual Then
            ' The conflict reports the stored revision, so the caller can reload and retry with
            ' the current value.
            Throw DomainError("REVISION_CONFLICT", "The entity was changed by another operation.", entityId, actual)
        End If
    End Sub

    Private Shared Sub EnsureAffected(affected As Integer, entityId As String, currentRevision As Long)
        ' Used after conditional UPDATE and DELETE statements. Any count other than exactly one,
        ' including zero when the revision condition failed, is reported as a conflict.
        If affected <> 1 Then
            Throw DomainError("REVISION_CONFLICT", "The entity was changed by another operation.", entityId, currentRevision)
        End If
    End Sub

    Friend Shared Sub ValidateExpectedRevision(value As Long)
        ' Inserts start every revision at 1, so a value below 1 could never match.
        If value < 1 Then
            Throw DomainError("EXPECTED_REVISION_INVALID", "Expected revision must be a positive integer.")
        End If
    End Sub

    Private Shared Function HasRegionalModule1Leaves(
        connection As SQLiteConnection,
        transaction As SQLiteTransaction,
        sequenceId As String) As Boolean

        ' Looks for the fixed role string 'regional-module-1', the same value the regional write
        ' guards compare after NormalizeRole lowercases it.
        Using command As New SQLiteCommand("
SELECT EXISTS(
    SELECT 1 FROM EctdAuthoringLeaves
    WHERE SequenceId=@SequenceId AND BackboneRole=@BackboneRole
);", connection, transaction)
            command.Parameters.AddWithValue("@SequenceId", sequenceId)
            command.Parameters.AddWithValue("@BackboneRole", "regional-module-1")
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

	' ─────────────────────────────────────────────────────────────
	'  Native database helpers
	' ─────────────────────────────────────────────────────────────
    Public Shared Function ReadSnapshot(
        projectFolder As String,
        Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringSnapshot

        ' The project is validated read-only before reading, so a non-eCTD project fails with a
        ' domain error. EctdAuthoringStore then reads the snapshot from the project folder as
        ' passed in.
        Dim context = AuthoringContext(operationContext)
        context.ThrowIfCancellationRequested()
        context.Report("ectd-authoring.read", 0, 0, "")
        ValidateNativeProject(NormalizeProjectFolder(projectFolder), openReadOnly:=True)
        Dim snapshot = EctdAuthoringStore.ReadSnapshot(projectFolder)
        context.Report("ectd-authoring.read-complete", 0, 0, "")
        Return snapshot
    End Function

    Friend Shared Function ExecuteWriteForComponent(Of T)(
        projectFolder As String,
        action As Func(Of SQLiteConnection, SQLiteTransaction, T),
        fallbackErrorCode As String,
        entityId As String) As T
        ' Lets other authoring components run their actions through the same write path: schema
        ' check, a single transaction and SQLite error mapping.
        Return ExecuteWrite(projectFolder, action, fallbackErrorCode, entityId)
    End Function

    Friend Shared Function ExecuteReadForComponent(Of T)(
        projectFolder As String,
        action As Func(Of SQLiteConnection, T),
        fallbackErrorCode As String,
        entityId As String) As T
        ' Runs the action on a read-only connection with foreign keys enabled; no transaction is
        ' opened here, so a caller that needs a consistent view opens one, as CaptureDraftEdit
        ' does. Domain errors and cancellations pass through, and any other failure becomes
        ' fallbackErrorCode with the entity id.
        If action Is Nothing Then Throw New ArgumentNullException(NameOf(action))
        Dim databasePath = ValidateNativeProject(NormalizeProjectFolder(projectFolder), openReadOnly:=True)
        Try
            ' A database path that starts with a backslash, such as a UNC path, is passed as the
            ' data source with one extra leading backslash.
            Dim uncPrefix = If(databasePath.StartsWith("\"), "\", "")
            Dim connectionString = (New SQLiteConnectionStringBuilder With {.DataSource = uncPrefix & databasePath}).ToString() & ";Version=3;Read Only=True;"
            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                Using pragma As New SQLiteCommand("PRAGMA foreign_keys=ON;", connection)
                    pragma.ExecuteNonQuery()
                End Using
                Return action(connection)
            End Using
        Catch ex As EctdAuthoringException
            Throw
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Throw New EctdAuthoringException(fallbackErrorCode, "The native eCTD authoring data could not be read.",
                                             entityId, Nothing, ex)
        End Try
    End Function

    Private Shared Function ExecuteWrite(Of T)(
        projectFolder As String,
        action As Func(Of SQLiteConnection, SQLiteTransaction, T),
        fallbackErrorCode As String,
        entityId As String) As T

        ' All database writes in this class go through here. It validates the project, opens a
        ' read-write connection with a BusyTimeout of 10000 and enables foreign keys. It then
        ' begins one transaction, ensures the schema inside it, runs the action and commits. Any
        ' exception before Commit disposes the transaction uncommitted, so the action's changes
        ' roll back. SQLite errors go through MapSqlError.
        Dim databasePath = ValidateNativeProject(NormalizeProjectFolder(projectFolder), openReadOnly:=False)
        Try
            Dim uncPrefix = If(databasePath.StartsWith("\"), "\", "")
            Using connection As New SQLiteConnection((New SQLiteConnectionStringBuilder With {.DataSource = uncPrefix & databasePath}).ToString() & ";Version=3;BusyTimeout=10000;")
                connection.Open()
                Using pragma As New SQLiteCommand("PRAGMA foreign_keys=ON;", connection)
                    pragma.ExecuteNonQuery()
                End Using
                Using transaction = connection.BeginTransaction()
                    EctdAuthoringStore.EnsureSchema(connection, transaction)
                    Dim result = action(connection, transaction)
                    transaction.Commit()
                    Return result
                End Using
            End Using
        Catch ex As EctdAuthoringException
            Throw
        Catch ex As OperationCanceledException
            Throw
        Catch ex As SQLiteException
            Throw MapSqlError(ex, fallbackErrorCode, entityId)
        Catch ex As Exception
            Throw New EctdAuthoringException(fallbackErrorCode, "The native eCTD authoring operation failed.",
                                             entityId, Nothing, ex)
        End Try
    End Function

    Private Shared Function ValidateNativeProject(projectFolder As String, openReadOnly As Boolean) As String
        ' Checks the project before any authoring access. PRSYS/ProjectDB.db must exist, and
        ' neither the project folder nor any segment down to the database may be a reparse point.
        ' The metadata must mark an eCTD dossier standard, and the imported EctdSequences table
        ' must exist. It opens and closes its own connection and returns the database path for the
        ' caller's connection.
        Dim databasePath = Path.Combine(projectFolder, "PRSYS", "ProjectDB.db")
        If Not File.Exists(databasePath) Then
            Throw DomainError("PROJECT_DATABASE_MISSING", "PRSYS/ProjectDB.db was not found.")
        End If
        RejectReparsePoint(projectFolder, "PROJECT_REPARSE_POINT")
        EnsurePathChainHasNoReparsePoints(projectFolder, databasePath)
        Try
            Dim uncPrefix = If(databasePath.StartsWith("\"), "\", "")
            Dim connectionString = (New SQLiteConnectionStringBuilder With {.DataSource = uncPrefix & databasePath}).ToString() & ";Version=3;" &
                                  If(openReadOnly, "Read Only=True;", String.Empty)
            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                Dim metadata = ProjectMetadataStore.Read(connection, Nothing)
                If metadata Is Nothing OrElse Not ProjectRegulatoryProfile.IsEctd(metadata.DossierStandard) Then
                    Throw DomainError("PROJECT_NOT_NATIVE_ECTD", "The selected project is not a native eCTD project.")
                End If
                Using command As New SQLiteCommand(
                    "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name='EctdSequences');",
                    connection)
                    If Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) = 0 Then
                        Throw DomainError("IMPORTED_SEQUENCE_TABLE_MISSING", "The imported eCTD sequence table is missing.")
                    End If
                End Using
            End Using
            Return databasePath
        Catch ex As EctdAuthoringException
            Throw
        Catch ex As Exception
            Throw New EctdAuthoringException("PROJECT_DATABASE_UNREADABLE",
                "The native eCTD project database could not be read.", Nothing, Nothing, ex)
        End Try
    End Function

	' ─────────────────────────────────────────────────────────────
	'  eCTD domain helpers
	' ─────────────────────────────────────────────────────────────
    Private Shared Function AllocateSequenceNumber(
        connection As SQLiteConnection, transaction As SQLiteTransaction) As String

        ' The next number is one above the highest value among the imported four-digit sequence
        ' numbers and all authored sequence numbers, zero-padded to four digits. Imported '0003'
        ' and authored '0004' give '0005'. A project with neither gives -1 + 1, which is '0000'. A
        ' maximum of 9999 throws. Authored numbers are cast without the four-digit filter.
        Dim maximum = -1
        Using command As New SQLiteCommand("
SELECT MAX(Value) FROM (
    SELECT CAST(SequenceNumber AS INTEGER) AS Value
    FROM EctdSequences
    WHERE length(SequenceNumber)=4 AND SequenceNumber NOT GLOB '*[^0-9]*'
    UNION ALL
    SELECT CAST(SequenceNumber AS INTEGER) AS Value
    FROM EctdAuthoringSequences
);", connection, transaction)
            Dim value = command.ExecuteScalar()
            If value IsNot Nothing AndAlso Not value Is DBNull.Value Then
                maximum = Convert.ToInt32(value, CultureInfo.InvariantCulture)
            End If
        End Using
        If maximum >= 9999 Then
            Throw DomainError("SEQUENCE_NUMBER_EXHAUSTED", "No four-digit eCTD sequence number remains available.")
        End If
        Return (maximum + 1).ToString("0000", CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function JsonMetadata(ParamArray values() As (String, String)) As String
        ' Builds a flat JSON object of string values. A repeated key keeps the last value, and a
        ' Nothing value is written as an empty string.
        Dim dictionary = New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each item In values
            dictionary(item.Item1) = If(item.Item2, String.Empty)
        Next
        Return JsonSerializer.Serialize(dictionary)
    End Function

	' ─────────────────────────────────────────────────────────────
	'  Filesystem and validation helpers
	' ─────────────────────────────────────────────────────────────
    Private Shared Function CopyAndHash(
        sourcePath As String, destinationPath As String, totalBytes As Long,
        context As DossierOperationContext) As String

        ' Streams the source into a new file in 1,048,576-byte blocks and feeds the same bytes to
        ' SHA-256, so the source is read once. Cancellation is checked and progress reported for
        ' each block. The destination is flushed to disk before the lowercase hex hash is
        ' returned. CreateNew makes the copy fail rather than overwrite an existing destination.
        Using hash = SHA256.Create()
            Using source As New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.Read,
                                           1_048_576, FileOptions.SequentialScan)
                Using destination As New FileStream(destinationPath, FileMode.CreateNew, FileAccess.Write, FileShare.None,
                                                    1_048_576, FileOptions.SequentialScan)
                    Dim buffer(1_048_575) As Byte
                    Dim done = 0L
                    Do
                        context.ThrowIfCancellationRequested()
                        Dim count = source.Read(buffer, 0, buffer.Length)
                        If count = 0 Then Exit Do
                        destination.Write(buffer, 0, count)
                        hash.TransformBlock(buffer, 0, count, Nothing, 0)
                        done += count
                        context.Report("ectd-authoring.attach-document", done, totalBytes, "")
                    Loop
                    hash.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                    destination.Flush(flushToDisk:=True)
                    Return Convert.ToHexString(hash.Hash).ToLowerInvariant()
                End Using
            End Using
        End Using
    End Function

    Private Shared Function ComputeSha256(pathValue As String, context As DossierOperationContext) As String
        Return EctdSequencePackageService.ComputeSha256(pathValue, context)
    End Function

    Private Shared Function IsSha256(value As String) As Boolean
        ' Accepts 64 hexadecimal characters in either case. Comparisons elsewhere ignore case, and
        ' stored values are lowercased.
        If String.IsNullOrWhiteSpace(value) OrElse value.Length <> 64 Then Return False
        Return value.All(Function(character)
                             Return (character >= "0"c AndAlso character <= "9"c) OrElse
                                    (character >= "a"c AndAlso character <= "f"c) OrElse
                                    (character >= "A"c AndAlso character <= "F"c)
                         End Function)
    End Function

    Private Shared Sub RejectReparsePoint(pathValue As String, code As String)
        ' Works for both files and folders; File.GetAttributes throws for a path that does not
        ' exist.
        If (File.GetAttributes(pathValue) And FileAttributes.ReparsePoint) <> 0 Then
            Throw DomainError(code, "Reparse points are not allowed in the authoring content boundary.")
        End If
    End Sub

    Private Shared Sub EnsurePathChainHasNoReparsePoints(rootPath As String, pathValue As String)
        ' Walks from rootPath to pathValue one segment at a time and refuses a reparse point at
        ' the root or at any step. With root C:\p and path C:\p\a\b.xml it checks C:\p, C:\p\a and
        ' C:\p\a\b.xml. A path outside the root is refused first, when its relative form is '..',
        ' starts with '..' and a separator, or is rooted, as on another drive.
        Dim relative = Path.GetRelativePath(rootPath, pathValue)
        If relative = ".." OrElse relative.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) OrElse
           Path.IsPathRooted(relative) Then
            Throw DomainError("PATH_OUTSIDE_PROJECT", "A content path escapes the project folder.")
        End If
        Dim current = rootPath
        RejectReparsePoint(current, "REPARSE_POINT_NOT_ALLOWED")
        For Each part In relative.Split(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar},
                                        StringSplitOptions.RemoveEmptyEntries)
            current = Path.Combine(current, part)
            RejectReparsePoint(current, "REPARSE_POINT_NOT_ALLOWED")
        Next
    End Sub

    Private Shared Sub EnsureSafeDirectoryTree(rootPath As String, directoryPath As String)
        ' Same walk as the reparse check, but it creates each missing folder and fails when a file
        ' occupies a folder's name. Each level is checked for a reparse point once it exists.
        Dim relative = Path.GetRelativePath(rootPath, directoryPath)
        If relative = ".." OrElse relative.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) OrElse
           Path.IsPathRooted(relative) Then
            Throw DomainError("PATH_OUTSIDE_PROJECT", "A directory path escapes the project folder.")
        End If
        Dim current = rootPath
        RejectReparsePoint(current, "REPARSE_POINT_NOT_ALLOWED")
        For Each part In relative.Split(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar},
                                        StringSplitOptions.RemoveEmptyEntries)
            current = Path.Combine(current, part)
            If File.Exists(current) AndAlso Not Directory.Exists(current) Then
                Throw DomainError("AUTHORING_DIRECTORY_BLOCKED",
                                  "A file blocks creation of the authoring directory tree.")
            End If
            If Not Directory.Exists(current) Then Directory.CreateDirectory(current)
            RejectReparsePoint(current, "REPARSE_POINT_NOT_ALLOWED")
        Next
    End Sub

    Friend Shared Sub RollBackAttachedDocument(
        projectFolder As String, sequenceId As String,
        document As EctdAuthoringDocumentReference, operationId As String)
        ' Undoes an attach after a failed leaf write. It deletes the file only when it lies inside
        ' the draft boundary, then records a rollback event. A domain error from the event write
        ' is swallowed, so the caller rethrows its original exception rather than this one.
        If document Is Nothing OrElse String.IsNullOrWhiteSpace(document.ProjectRelativePath) Then Return
        Dim normalizedProject = NormalizeProjectFolder(projectFolder)
        Dim fullPath = Path.GetFullPath(Path.Combine(normalizedProject, document.ProjectRelativePath))
        If Not IsStrictPathInside(EctdWorkspaceStorage.DraftBoundary(normalizedProject, sequenceId, document.ProjectRelativePath, Nothing), fullPath) Then
            Throw DomainError("DOCUMENT_ROLLBACK_PATH_INVALID",
                "The attached document rollback path is outside the draft workspace.", sequenceId)
        End If
        If File.Exists(fullPath) Then
            EnsurePathChainHasNoReparsePoints(normalizedProject, fullPath)
            File.Delete(fullPath)
        End If
        Try
            ExecuteWrite(normalizedProject,
                Function(connection, transaction)
                    EctdAuthoringStore.InsertEvent(connection, transaction, DateTimeOffset.UtcNow, "sequence", sequenceId,
                        "document-attachment-rolled-back", String.Empty, String.Empty, operationId,
                        JsonMetadata(("path", document.ProjectRelativePath)))
                    Return True
                End Function, "DOCUMENT_ROLLBACK_EVENT_FAILED", sequenceId)
        Catch ex As EctdAuthoringException
        End Try
    End Sub

    Private Shared Function IsStrictPathInside(rootPath As String, pathValue As String) As Boolean
        Return EctdSequencePackageService.IsStrictlyInside(rootPath, pathValue)
    End Function

    Private Shared Function ProjectRelative(projectFolder As String, fullPath As String) As String
        ' Converts an absolute path to the stored project-relative form with forward slashes.
        Return NormalizeRelativePath(Path.GetRelativePath(projectFolder, fullPath))
    End Function

    Private Shared Function NormalizeRelativePath(value As String) As String
        ' Produces forward slashes with no leading slash, so '\a\b.pdf' becomes 'a/b.pdf'.
        Return (If(value, String.Empty)).Replace("\"c, "/"c).TrimStart("/"c)
    End Function

    Private Shared Function Timestamp(value As DateTimeOffset) As String
        ' Uses the round-trip "O" format, which includes the offset, so UTC timestamps written
        ' here share one fixed format.
        Return value.ToString("O", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function AuthoringContext(value As DossierOperationContext) As DossierOperationContext
        Return If(value, DossierOperationContext.Create(DossierOperationKind.EctdAuthoring, Nothing))
    End Function

    Friend Shared Function NormalizeProjectFolder(value As String) As String
        ' Returns the full path with any trailing separator removed, so 'C:\p\' and 'C:\p'
        ' normalize alike for the containment checks and path joins that follow.
        If String.IsNullOrWhiteSpace(value) Then
            Throw DomainError("PROJECT_PATH_REQUIRED", "Project folder is required.")
        End If
        Try
            Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(value.Trim()))
        Catch ex As Exception
            Throw New EctdAuthoringException("PROJECT_PATH_INVALID", "Project folder is invalid.", Nothing, Nothing, ex)
        End Try
    End Function

    Private Shared Function NormalizeSourceFile(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Throw DomainError("DOCUMENT_SOURCE_REQUIRED", "A source document is required.")
        End If
        Dim fullPath As String
        Try
            fullPath = Path.GetFullPath(value.Trim())
        Catch ex As Exception
            Throw New EctdAuthoringException("DOCUMENT_SOURCE_INVALID", "The source document path is invalid.", Nothing, Nothing, ex)
        End Try
        If Not File.Exists(fullPath) Then
            Throw DomainError("DOCUMENT_SOURCE_MISSING", "The source document was not found.")
        End If
        Return fullPath
    End Function

    Friend Shared Function RequiredId(value As String, code As String) As String
        ' Ids are 32 hex digits without hyphens ('N' format). Surrounding spaces are trimmed and
        ' the result lowercased, matching the Guid.ToString("N") values used when ids are created.
        Dim normalized = (If(value, String.Empty)).Trim()
        Dim parsed As Guid
        If Not Guid.TryParseExact(normalized, "N", parsed) Then
            Throw DomainError(code, "A 32-character GUID identifier is required.")
        End If
        Return normalized.ToLowerInvariant()
    End Function

    Private Shared Function RequiredText(value As String, code As String, maximumLength As Integer) As String
        ' Trims, then requires a non-empty value of at most maximumLength characters. Both
        ' failures use the caller's code.
        Dim normalized = (If(value, String.Empty)).Trim()
        If normalized = String.Empty Then
            Throw DomainError(code, "A required value is missing.")
        End If
        If normalized.Length > maximumLength Then
            Throw DomainError(code, "A value exceeds its maximum supported length.")
        End If
        Return normalized
    End Function

    Private Shared Function NormalizeText(value As String, maximumLength As Integer) As String
        ' Same trim and length cap, but an empty result is allowed. Its length error is always
        ' VALUE_TOO_LONG, whatever the field.
        Dim normalized = (If(value, String.Empty)).Trim()
        If normalized.Length > maximumLength Then
            Throw DomainError("VALUE_TOO_LONG", "A value exceeds its maximum supported length.")
        End If
        Return normalized
    End Function

    Private Shared Function NormalizeRole(value As String) As String
        ' Lowercases and allows up to 100 characters of letters, digits, '.', '-' or '_';
        ' Char.IsLetterOrDigit accepts non-ASCII letters as well. Lowercasing makes
        ' 'Regional-Module-1' equal the role the regional guards check.
        Dim role = RequiredText(value, "BACKBONE_ROLE_REQUIRED", 100).ToLowerInvariant()
        For Each character In role
            If Not Char.IsLetterOrDigit(character) AndAlso character <> "-"c AndAlso character <> "_"c AndAlso character <> "."c Then
                Throw DomainError("BACKBONE_ROLE_INVALID",
                    "Backbone role may contain letters, digits, dot, hyphen and underscore only.")
            End If
        Next
        Return role
    End Function

    Private Shared Function NormalizeVirtualPath(value As String, code As String) As String
        ' Same rules as NormalizeImportedRelativePath, but with separate codes for shape and
        ' canonical form. '0001\m1\x.xml' becomes '0001/m1/x.xml', while 'a//b' fails as not
        ' canonical.
        Dim normalized = (If(value, String.Empty)).Replace("\"c, "/"c).Trim()
        If normalized = String.Empty OrElse normalized.StartsWith("/", StringComparison.Ordinal) OrElse normalized.Contains(":") Then
            Throw DomainError(code, "The XML virtual path is not a safe relative path.")
        End If
        If normalized.Split("/"c).Any(Function(part) part = String.Empty OrElse part = "." OrElse part = "..") Then
            Throw DomainError(code, "The XML virtual path is not canonical.")
        End If
        Return normalized
    End Function

    Private Shared Function SanitizeFileName(value As String) As String
        ' Replaces every invalid file-name character with '_' and maps an empty name, '.' or '..'
        ' to 'document.bin'. It keeps only the last 180 characters so the extension survives; a
        ' 200-character name loses its first 20.
        Dim result = (If(value, String.Empty)).Trim()
        If result = String.Empty OrElse result = "." OrElse result = ".." Then
            result = "document.bin"
        End If
        For Each character In Path.GetInvalidFileNameChars()
            result = result.Replace(character, "_"c)
        Next
        If result.Length > 180 Then
            result = result.Substring(result.Length - 180)
        End If
        Return result
    End Function

    Private Shared Function DomainError(
        code As String, message As String, Optional entityId As String = Nothing,
        Optional currentRevision As Long? = Nothing) As EctdAuthoringException
        ' Returns the exception rather than throwing it, so each caller writes Throw
        ' DomainError(...) itself.
        Return New EctdAuthoringException(code, message, entityId, currentRevision, Nothing)
    End Function

    Private Shared Function MapSqlError(
        ex As SQLiteException, fallbackCode As String, entityId As String) As EctdAuthoringException
        ' Searches the SQLite message, ignoring case, for each marker text in list order and
        ' returns the first mapped domain code with the original message and exception attached. A
        ' message that matches no marker falls back to fallbackCode.
        Dim message = If(ex.Message, String.Empty)
        Dim mappings = New (String, String)() {
            ("ECTD_AUTHORING_REVISION_CONFLICT", "REVISION_CONFLICT"),
            ("ECTD_SEQUENCE_NUMBER_CONFLICT_IMPORTED", "SEQUENCE_NUMBER_CONFLICT"),
            ("ECTD_SEQUENCE_NUMBER_CONFLICT_AUTHORED", "SEQUENCE_NUMBER_CONFLICT"),
            ("ECTD_SEQUENCE_IDENTITY_IMMUTABLE", "SEQUENCE_IDENTITY_IMMUTABLE"),
            ("ECTD_SEQUENCE_METADATA_IMMUTABLE", "SEQUENCE_METADATA_IMMUTABLE"),
            ("ECTD_SEQUENCE_TRANSITION_INVALID", "SEQUENCE_TRANSITION_INVALID"),
            ("ECTD_ARTIFACT_RECEIPT_IMMUTABLE", "ARTIFACT_RECEIPT_IMMUTABLE"),
            ("ECTD_PREVIOUS_SEQUENCE_NOT_PUBLISHED", "PREVIOUS_SEQUENCE_NOT_PUBLISHED"),
            ("ECTD_SEQUENCE_RESERVATION_IMMUTABLE", "SEQUENCE_RESERVATION_IMMUTABLE"),
            ("ECTD_SEQUENCE_PACK_BINDING_REQUIRED", "SEQUENCE_PACK_BINDING_REQUIRED"),
            ("ECTD_BOUND_PACKAGE_RECORD_REQUIRED", "BOUND_PACKAGE_RECORD_REQUIRED"),
            ("ECTD_LEAVES_DRAFT_ONLY", "LEAVES_DRAFT_ONLY"),
            ("ECTD_AUTHORING_EVENT_APPEND_ONLY", "AUTHORING_EVENT_APPEND_ONLY"),
            ("ECTD_IMPORTED_LIFECYCLE_BINDING_IMMUTABLE", "IMPORTED_LIFECYCLE_BINDING_IMMUTABLE"),
            ("UX_EctdAuthoringSequences_ActivityDraft", "ACTIVE_DRAFT_EXISTS"),
            ("EctdAuthoringSequences.ActivityId", "ACTIVE_DRAFT_EXISTS"),
            ("EctdAuthoringSequences.SequenceNumber", "SEQUENCE_NUMBER_CONFLICT"),
            ("EctdAuthoringApplications.ApplicationCode", "APPLICATION_CODE_CONFLICT"),
            ("EctdRegulatoryActivities.ApplicationId, EctdRegulatoryActivities.ActivityCode", "ACTIVITY_CODE_CONFLICT"),
            ("EctdAuthoringLeaves.SequenceId, EctdAuthoringLeaves.SourceXmlVirtualPath, EctdAuthoringLeaves.LeafId",
             "LEAF_IDENTITY_CONFLICT")
        }
        For Each item In mappings
            If message.IndexOf(item.Item1, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return New EctdAuthoringException(item.Item2, message, entityId, Nothing, ex)
            End If
        Next
        Return New EctdAuthoringException(fallbackCode, message, entityId, Nothing, ex)
    End Function
End Class
End Namespace
