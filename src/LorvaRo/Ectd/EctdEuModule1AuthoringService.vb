' Keeps the EU Module 1 regional draft of an eCTD sequence as JSON plus a lowercase SHA-256
' digest, and ties regional leaves to placements in that JSON. Each public method checks its
' request, supplies an EctdAuthoring operation context when none is given (ReadDraft does not),
' then runs its store calls through the EctdLifecycleAuthoringService read or write wrapper,
' passing a method-specific failure code. Every save goes through WriteDraft, which checks UUID
' continuity, hashes, inserts or updates at an expected revision and logs an event. Every read
' goes through ToDraft and ParseMetadata, which reject a row whose JSON no longer matches its
' stored hash.
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Namespace Ectd
    ''' <summary>
    ''' Reads and advances the EU Module 1 draft stored beside an authoring sequence. The rows live
    ''' in EctdEuModule1DraftStore; DataJson holds the EctdEuModule1Metadata and DataSha256 the
    ''' lowercase SHA-256 of its UTF-8 bytes.
    ''' </summary>
    Public NotInheritable Class EctdEuModule1AuthoringService
        ''' <summary>
        ''' Names are matched ignoring case, so camelCase and PascalCase drafts both read.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True,
            .AllowTrailingCommas = False,
            .ReadCommentHandling = JsonCommentHandling.Disallow,
            .MaxDepth = 32
        }

        ''' <summary>
        ''' Private constructor: the class exposes only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing when the sequence has no EU Module 1 draft.
        ''' </summary>
        Public Shared Function ReadDraft(projectFolder As String, sequenceId As String, context As DossierOperationContext) As EctdEuModule1Draft
            ' Unlike the write methods, no context is created here, so a Nothing context skips the
            ' cancellation check.
            context?.ThrowIfCancellationRequested()
            ' The read runs through the component read wrapper, which is given the failure code
            ' and the sequence id.
            Return EctdLifecycleAuthoringService.ExecuteReadForComponent(Of EctdEuModule1Draft)(projectFolder,
                Function(connection)
                    ' The store read gets Nothing as its transaction.
                    Dim row = EctdEuModule1DraftStore.Read(connection, Nothing, sequenceId)
                    ' A missing row yields Nothing instead of an exception.
                    If row Is Nothing Then Return Nothing
                    ' ToDraft parses and hash-checks the JSON, so a corrupt row throws
                    ' EU_MODULE1_DATA_CORRUPT instead of returning.
                    Return ToDraft(row)
                End Function, "EU_MODULE1_DRAFT_READ_FAILED", sequenceId)
        End Function

        ''' <summary>
        ''' Records a passed preflight against the exact draft revision and data hash, the Draft
        ''' sequence revision and the pack binding. Any of them having moved is a revision
        ''' conflict. The returned draft carries ValidatedSequenceRevision, the sequence revision
        ''' after this write.
        ''' </summary>
        Public Shared Function MarkValidated(projectFolder As String,
                                             sequenceId As String,
                                             expectedSequenceRevision As Long,
                                             expectedDraftRevision As Long,
                                             expectedDataSha256 As String,
                                             binding As EctdSequencePackBinding,
                                             context As DossierOperationContext) As EctdEuModule1Draft
            ' This is checked before any context or connection is set up, since the manifest hash
            ' and the binding revision both come from the binding.
            If binding Is Nothing OrElse binding.Pack Is Nothing Then
                Throw New EctdAuthoringException("SEQUENCE_PACK_BINDING_REQUIRED", "An exact regulatory pack must be bound before preflight.", sequenceId, Nothing, Nothing)
            End If
            ' A missing context is replaced by a new EctdAuthoring one, so the event below always
            ' has an OperationId.
            Dim operationContext = If(context, DossierOperationContext.Create(DossierOperationKind.EctdAuthoring, Nothing))
            operationContext.ThrowIfCancellationRequested()
            Return EctdLifecycleAuthoringService.ExecuteWriteForComponent(Of EctdEuModule1Draft)(projectFolder,
                Function(connection, transaction)
                    ' One timestamp serves both the validation stamp and the event, so the two
                    ' agree.
                    Dim now = DateTimeOffset.UtcNow
                    ' The expected data hash is lower-cased, with Nothing becoming "", to match
                    ' the lowercase form that Sha256Text produces. The store call answers False
                    ' when its conditions do not hold.
                    If Not EctdEuModule1DraftStore.MarkValidated(connection, transaction, sequenceId, expectedDraftRevision,
                                                                 If(expectedDataSha256, String.Empty).ToLowerInvariant(), expectedSequenceRevision,
                                                                 binding.Pack.ManifestSha256.ToLowerInvariant(), binding.Revision, now) Then
                        ' Every False result gets the same conflict, whichever condition failed;
                        ' it is reported with the caller's expected sequence revision.
                        Throw New EctdAuthoringException("REVISION_CONFLICT", "The EU Module 1 draft, sequence or pack binding changed before validation was recorded.",
                                                         sequenceId, expectedSequenceRevision, Nothing)
                    End If
                    ' The event keeps the sequence in Draft. Its details hold the manifest hash
                    ' and the binding revision as strings, formatted with the invariant culture.
                    EctdAuthoringStore.InsertEvent(connection, transaction, now, "sequence", sequenceId, "eu-module1-validated",
                                                   "Draft", "Draft", operationContext.OperationId,
                                                   JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                                                       {"manifestSha256", binding.Pack.ManifestSha256.ToLowerInvariant()},
                                                       {"bindingRevision", binding.Revision.ToString(Globalization.CultureInfo.InvariantCulture)}}))
                    ' The row is re-read inside the same transaction, so the returned draft shows
                    ' the validation columns just written.
                    Return ToDraft(EctdEuModule1DraftStore.Read(connection, transaction, sequenceId))
                End Function, "EU_MODULE1_VALIDATION_RECORD_FAILED", sequenceId)
        End Function

        ''' <summary>
        ''' Saves the Draft sequence's EU Module 1 draft at the expected sequence revision: inserted
        ''' when the sequence has none, else updated at ExpectedRevision.
        ''' </summary>
        Public Shared Function SaveDraft(projectFolder As String,
                                         request As EctdEuModule1DraftSaveRequest,
                                         Optional operationContext As DossierOperationContext = Nothing) As EctdEuModule1Draft
            ' Metadata is required because WriteDraft serializes it and walks its envelopes.
            If request Is Nothing OrElse request.Metadata Is Nothing Then
                Throw New EctdAuthoringException("REQUEST_REQUIRED", "An EU Module 1 draft request with metadata is required.")
            End If
            ' The id and the revision are checked before any write is opened.
            Dim sequenceId = EctdLifecycleAuthoringService.RequiredId(request.SequenceId, "SEQUENCE_ID_REQUIRED")
            EctdLifecycleAuthoringService.ValidateExpectedRevision(request.ExpectedSequenceRevision)
            Dim context = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdAuthoring, Nothing))
            context.ThrowIfCancellationRequested()
            ' The write wrapper labels its failures EU_MODULE1_DRAFT_SAVE_FAILED.
            Return EctdLifecycleAuthoringService.ExecuteWriteForComponent(Of EctdEuModule1Draft)(projectFolder,
                Function(connection, transaction)
                    ' Inside the transaction, the sequence must exist, must still be a Draft and
                    ' must be at the revision the caller read. Only then is the draft row written,
                    ' so a stale caller is refused before anything changes.
                    Dim sequence = EctdLifecycleAuthoringService.RequireSequence(connection, transaction, sequenceId)
                    EctdLifecycleAuthoringService.EnsureDraft(sequence)
                    EctdLifecycleAuthoringService.EnsureRevision(sequenceId, request.ExpectedSequenceRevision, sequence.Revision)
                    ' request.ExpectedRevision is the draft row's own revision, separate from the
                    ' sequence revision checked above. WriteDraft ignores it when it inserts the
                    ' first row.
                    Return WriteDraft(connection, transaction, sequenceId, request.ExpectedRevision, request.Metadata, context)
                End Function, "EU_MODULE1_DRAFT_SAVE_FAILED", sequenceId)
        End Function

        ''' <summary>
        ''' Copies and receipts the document as AttachDraftDocument does, writes it as a new regional
        ''' leaf or over ExistingLeafRecordId, and stores the Placement, checked against the policy as
        ''' the writer checks it, as that leaf's only placement in the draft. The placement is stamped
        ''' with the leaf record and revision it places. A replaced receipt is returned as
        ''' DetachedDocument; the copied file is removed again if any step fails.
        ''' </summary>
        Public Shared Function AddDocument(projectFolder As String,
                                           request As EctdEuModule1DocumentAddRequest,
                                           Optional operationContext As DossierOperationContext = Nothing) As EctdEuModule1DocumentMutationResult
            ' The policy is needed here because the section lookup and the placement check below
            ' both use it.
            If request Is Nothing OrElse request.Metadata Is Nothing OrElse request.Placement Is Nothing OrElse request.Policy Is Nothing Then
                Throw New EctdAuthoringException("REQUEST_REQUIRED", "A regional document request with metadata, placement and policy is required.")
            End If
            ' The section is looked up before any file is copied. It is the first policy section
            ' whose SectionId equals the placement's SectionCode.
            Dim section = request.Policy.Sections.FirstOrDefault(Function(item) item.SectionId = request.Placement.SectionCode)
            If section Is Nothing Then
                Throw New EctdSequencePackageException("EU_MODULE1_SECTION_NOT_ALLOWED", "The regional section is not declared by the exact policy.", request.Placement.SectionCode)
            End If
            Dim sequenceId = EctdLifecycleAuthoringService.RequiredId(request.SequenceId, "SEQUENCE_ID_REQUIRED")
            ' A blank or whitespace ExistingLeafRecordId means a new leaf.
            Dim isNew = String.IsNullOrWhiteSpace(request.ExistingLeafRecordId)
            ' A new leaf's record id is chosen here, so its XML ID can be derived from it; the "a"
            ' makes the ID start with a letter, as an XML ID must.
            Dim leafRecordId = If(isNew, Guid.NewGuid().ToString("N"),
                                  EctdLifecycleAuthoringService.RequiredId(request.ExistingLeafRecordId, "LEAF_RECORD_ID_INVALID"))
            Dim context = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdAuthoring, Nothing))
            ' The folder is normalized once, so the copied file and the database write refer to
            ' the same project folder.
            Dim normalizedProject = EctdLifecycleAuthoringService.NormalizeProjectFolder(projectFolder)
            ' The document is copied and receipted before the write transaction opens. From here
            ' on everything is inside Try, so a later failure removes the copy.
            Dim document = EctdLifecycleAuthoringService.AttachDraftDocument(normalizedProject, sequenceId, request.ExpectedSequenceRevision,
                                                                             request.SourceFilePath, Nothing, context)
            Try
                ' The placement is checked against the section and the controlled values using a
                ' provisional leaf that holds only the operation and the document, before any
                ' database write.
                EctdEuModule1V31Writer.ValidatePlacement(request.Placement, New EctdAuthoringLeaf With {.Operation = request.Operation, .Document = document},
                                                         section, request.Policy.ControlledValues)
                Return EctdLifecycleAuthoringService.ExecuteWriteForComponent(Of EctdEuModule1DocumentMutationResult)(normalizedProject,
                    Function(connection, transaction)
                        ' The existing leaf is read before WriteDraftLeaf overwrites it, so its
                        ' earlier document can be returned as DetachedDocument. The ?. operator
                        ' allows Nothing when there is no earlier leaf.
                        Dim replaced = EctdAuthoringStore.ReadLeaf(connection, transaction, leafRecordId)
                        ' The sequence is read for its SequenceNumber. For example, number 0003
                        ' gives a source path of "0003/" followed by RegionalXmlRelativePath.
                        Dim sequence = EctdLifecycleAuthoringService.RequireSequence(connection, transaction, sequenceId)
                        ' The leaf is written at the caller's sequence revision.
                        ' ExpectedLeafRevision is an empty Long? for a new leaf and the request's
                        ' value otherwise.
                        Dim leaf = EctdLifecycleAuthoringService.WriteDraftLeaf(connection, transaction, normalizedProject, sequenceId,
                            request.ExpectedSequenceRevision,
                            New EctdDraftLeafWriteRequest With {
                                .LeafRecordId = leafRecordId,
                                .LeafId = "a" & leafRecordId,
                                .BackboneRole = EctdAuthoringBackboneRoles.RegionalModule1,
                                .SourceXmlVirtualPath = sequence.SequenceNumber & "/" & EctdEuModule1V31Writer.RegionalXmlRelativePath,
                                .SectionPath = request.Placement.SectionCode,
                                .Title = request.Title,
                                .Operation = request.Operation,
                                .Target = request.Target,
                                .Document = document,
                                .ExpectedLeafRevision = If(isNew, New Long?(), request.ExpectedLeafRevision)
                            }, context, True)
                        ' This stamps the caller's own Placement object with the stored leaf id
                        ' and revision; that same object is then added to the copied metadata.
                        request.Placement.LeafRecordId = leaf.LeafRecordId
                        request.Placement.ExpectedLeafRevision = leaf.Revision
                        ' Draft is written first, so Sequence carries the revision after both writes.
                        Return New EctdEuModule1DocumentMutationResult With {
                            .Draft = WriteDraft(connection, transaction, sequenceId, request.ExpectedDraftRevision,
                                                WithPlacement(request.Metadata, leaf.LeafRecordId, request.Placement), context),
                            .Sequence = EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId),
                            .Leaf = leaf,
                            .DetachedDocument = replaced?.Document
                        }
                    End Function, "EU_MODULE1_DOCUMENT_ADD_FAILED", sequenceId)
            Catch
                ' The file copy lies outside the database transaction, so it has to be undone here
                ' on any failure, whether in placement validation or in the write.
                EctdLifecycleAuthoringService.RollBackAttachedDocument(normalizedProject, sequenceId, document, context.OperationId)
                ' The original exception is rethrown unchanged.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Removes the regional leaf and its placement in one write. The leaf's document stays in the
        ''' draft's documents and is returned as DetachedDocument.
        ''' </summary>
        Public Shared Function RemoveDocument(projectFolder As String,
                                              request As EctdEuModule1DocumentRemoveRequest,
                                              Optional operationContext As DossierOperationContext = Nothing) As EctdEuModule1DocumentMutationResult
            ' Removal needs neither a placement nor a policy.
            If request Is Nothing OrElse request.Metadata Is Nothing Then
                Throw New EctdAuthoringException("REQUEST_REQUIRED", "A regional document request with metadata is required.")
            End If
            Dim sequenceId = EctdLifecycleAuthoringService.RequiredId(request.SequenceId, "SEQUENCE_ID_REQUIRED")
            Dim leafRecordId = EctdLifecycleAuthoringService.RequiredId(request.LeafRecordId, "LEAF_RECORD_ID_REQUIRED")
            ' Both expected revisions are checked before the write is opened.
            EctdLifecycleAuthoringService.ValidateExpectedRevision(request.ExpectedSequenceRevision)
            EctdLifecycleAuthoringService.ValidateExpectedRevision(request.ExpectedLeafRevision)
            Dim context = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdAuthoring, Nothing))
            context.ThrowIfCancellationRequested()
            ' The write wrapper is labelled with the leaf record id rather than the sequence id.
            Return EctdLifecycleAuthoringService.ExecuteWriteForComponent(Of EctdEuModule1DocumentMutationResult)(projectFolder,
                Function(connection, transaction)
                    ' The leaf is deleted first, at the expected sequence and leaf revisions. The
                    ' deleted leaf's document becomes DetachedDocument.
                    Dim leaf = EctdLifecycleAuthoringService.DeleteDraftLeaf(connection, transaction, sequenceId, request.ExpectedSequenceRevision,
                                                                             leafRecordId, request.ExpectedLeafRevision, context, True)
                    ' The draft is written at ExpectedDraftRevision with every placement for the
                    ' leaf removed. The result has no Leaf, and Sequence is read after both
                    ' writes.
                    Return New EctdEuModule1DocumentMutationResult With {
                        .Draft = WriteDraft(connection, transaction, sequenceId, request.ExpectedDraftRevision,
                                            WithPlacement(request.Metadata, leafRecordId, Nothing), context),
                        .Sequence = EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId),
                        .DetachedDocument = leaf.Document
                    }
                End Function, "EU_MODULE1_DOCUMENT_REMOVE_FAILED", leafRecordId)
        End Function

        ''' <summary>
        ''' Puts the checkpoint's data back into the current row during undo or redo. Writing new
        ''' data clears any recorded validation, so a restored draft must pass preflight again.
        ''' Identical data leaves the row alone; the sequence revision moved anyway.
        ''' </summary>
        Friend Shared Sub RestoreEditCheckpoint(connection As SQLiteConnection,
                                                transaction As SQLiteTransaction,
                                                currentRow As EctdEuModule1DraftRow,
                                                checkpointRow As EctdEuModule1DraftRow,
                                                newRevision As Long,
                                                nowUtc As DateTimeOffset)
            ' Both rows must be present and belong to the same sequence, compared ordinally.
            If currentRow Is Nothing OrElse checkpointRow Is Nothing OrElse
               Not String.Equals(currentRow.SequenceId, checkpointRow.SequenceId, StringComparison.Ordinal) Then
                ' The error names the current row's sequence when it has one, else the
                ' checkpoint's.
                Throw New EctdAuthoringException("DRAFT_HISTORY_CONTEXT_CHANGED", "The regional draft context changed. Reload the dossier.",
                                                 If(currentRow?.SequenceId, checkpointRow?.SequenceId), newRevision, Nothing)
            End If
            ' Both the hash and the JSON must match ordinally to skip the write; a difference in
            ' either one forces an update.
            If String.Equals(currentRow.DataSha256, checkpointRow.DataSha256, StringComparison.Ordinal) AndAlso
               String.Equals(currentRow.DataJson, checkpointRow.DataJson, StringComparison.Ordinal) Then
                Return
            End If
            ' The update is made at the revision of the row the caller read, so a concurrent
            ' change makes it fail. The checkpoint's JSON and hash are copied as stored, not
            ' recomputed, and later reads check them in ParseMetadata.
            If Not EctdEuModule1DraftStore.Update(connection, transaction, currentRow.SequenceId, currentRow.Revision,
                                                  checkpointRow.DataJson, checkpointRow.DataSha256, nowUtc) Then
                ' The conflict is reported with the revision the restore was aiming at.
                Throw New EctdAuthoringException("REVISION_CONFLICT", "The EU Module 1 draft changed before the edit could be restored.",
                                                 currentRow.SequenceId, newRevision, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' The application UUID of an earlier sequence's stored draft.
        ''' </summary>
        Friend Shared Function ReadStoredApplicationIdentifierForContinuity(row As EctdEuModule1DraftRow) As String
            ' This differs from the current-draft variant only in its error code and message.
            Return ReadApplicationIdentifier(row, "EU_MODULE1_UUID_PREDECESSOR_INVALID",
                                             "The previous EU Module 1 sequence does not contain readable application UUID metadata.")
        End Function

        ''' <summary>
        ''' The application UUID of the sequence's own draft, as it is stored now.
        ''' </summary>
        Friend Shared Function ReadCurrentApplicationIdentifierForContinuity(row As EctdEuModule1DraftRow) As String
            Return ReadApplicationIdentifier(row, "EU_MODULE1_IDENTIFIER_INVALID",
                                             "The EU Module 1 draft does not carry one readable application UUID.")
        End Function

        ''' <summary>
        ''' Every envelope must carry the same non-empty identifier; it is returned as stored.
        ''' </summary>
        Private Shared Function ReadApplicationIdentifier(row As EctdEuModule1DraftRow, errorCode As String, message As String) As String
            ' A missing row throws the given code with no sequence id.
            If row Is Nothing Then Throw New EctdAuthoringException(errorCode, message, Nothing, Nothing, Nothing)
            Dim metadata As EctdEuModule1Metadata
            ' Only EctdAuthoringException from ParseMetadata (a hash mismatch, bad JSON or an
            ' empty document) is re-thrown under the caller's code, with the original kept as the
            ' inner exception.
            Try
                metadata = ParseMetadata(row)
            Catch ex As EctdAuthoringException
                Throw New EctdAuthoringException(errorCode, message, row.SequenceId, Nothing, ex)
            End Try
            ' Nothing envelopes are skipped and a Nothing identifier counts as "". Distinct is
            ' ordinal, so "abc" and "ABC" count as two identifiers and fail below. No envelopes
            ' gives a count of 0, which also fails.
            Dim identifiers = metadata.Envelopes.Where(Function(item) item IsNot Nothing).
                                                 Select(Function(item) If(item.ApplicationIdentifier, String.Empty)).
                                                 Distinct(StringComparer.Ordinal).ToList()
            ' A single identifier that is blank fails as well.
            If identifiers.Count <> 1 OrElse String.IsNullOrWhiteSpace(identifiers(0)) Then
                Throw New EctdAuthoringException(errorCode, message, row.SequenceId, Nothing, Nothing)
            End If
            Return identifiers(0)
        End Function

        ''' <summary>
        ''' Inserts the draft when the sequence has none, else updates it at expectedRevision; the
        ''' store's triggers move the sequence revision on either way. Every envelope's application
        ''' UUID must pass the continuity policy.
        ''' </summary>
        Private Shared Function WriteDraft(connection As SQLiteConnection,
                                           transaction As SQLiteTransaction,
                                           sequenceId As String,
                                           expectedRevision As Long,
                                           metadata As EctdEuModule1Metadata,
                                           context As DossierOperationContext) As EctdEuModule1Draft
            ' The sequence is read for the continuity policy check.
            Dim sequence = EctdAuthoringStore.ReadSequence(connection, transaction, sequenceId)
            ' Each distinct identifier, compared ordinally, is checked once, so a UUID repeated
            ' across envelopes costs one check.
            For Each identifier In metadata.Envelopes.Select(Function(item) item.ApplicationIdentifier).Distinct(StringComparer.Ordinal)
                EctdEuModule1UuidContinuityPolicy.RequireCandidate(connection, transaction, sequence, identifier)
            Next
            ' The metadata is serialized with the same options used to read it back. The hash
            ' covers exactly these characters.
            Dim dataJson = JsonSerializer.Serialize(metadata, JsonOptions)
            Dim dataSha256 = Sha256Text(dataJson)
            Dim now = DateTimeOffset.UtcNow
            ' The row is read inside the transaction to choose between insert and update.
            Dim current = EctdEuModule1DraftStore.Read(connection, transaction, sequenceId)
            If current Is Nothing Then
                ' On insert, expectedRevision plays no part.
                EctdEuModule1DraftStore.Insert(connection, transaction, sequenceId, dataJson, dataSha256, now)
            ElseIf Not EctdEuModule1DraftStore.Update(connection, transaction, sequenceId, expectedRevision, dataJson, dataSha256, now) Then
                Throw New EctdAuthoringException("REVISION_CONFLICT", "The EU Module 1 draft was changed by another operation.",
                                                 sequenceId, current.Revision, Nothing)
            End If
            ' The event records the hash of the data just saved.
            EctdAuthoringStore.InsertEvent(connection, transaction, now, "sequence", sequenceId, "eu-module1-saved",
                                           "Draft", "Draft", context.OperationId,
                                           EctdLifecycleAuthoringService.JsonMetadata(("dataSha256", dataSha256)))
            ' The row is re-read so the returned draft carries the revision and timestamps the
            ' store assigned. ToDraft also re-checks the hash.
            Return ToDraft(EctdEuModule1DraftStore.Read(connection, transaction, sequenceId))
        End Function

        ''' <summary>
        ''' A copy of the caller's metadata in which the leaf has the given placement, or none when
        ''' placement is Nothing; the caller's metadata is left as it was.
        ''' </summary>
        Private Shared Function WithPlacement(metadata As EctdEuModule1Metadata,
                                              leafRecordId As String,
                                              placement As EctdEuModule1LeafPlacement) As EctdEuModule1Metadata
            ' A JSON round trip gives a deep copy, so removing and adding placements leaves
            ' request.Metadata as it was sent.
            Dim copy = JsonSerializer.Deserialize(Of EctdEuModule1Metadata)(JsonSerializer.Serialize(metadata, JsonOptions), JsonOptions)
            ' Every placement for the leaf is removed first, so after the add the leaf has exactly
            ' one placement, or none on removal.
            copy.Placements.RemoveAll(Function(item) item.LeafRecordId = leafRecordId)
            If placement IsNot Nothing Then copy.Placements.Add(placement)
            Return copy
        End Function

        ''' <summary>
        ''' Nothing is hashed as the empty string.
        ''' </summary>
        Private Shared Function Sha256Text(value As String) As String
            ' ToHexString yields uppercase, which is lower-cased here. For example, "abc" becomes
            ' "ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad".
            Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(If(value, String.Empty)))).ToLowerInvariant()
        End Function

        ''' <summary>
        ''' Every row column is copied across. Metadata is parsed here, so an integrity failure
        ''' surfaces from any read.
        ''' </summary>
        Private Shared Function ToDraft(row As EctdEuModule1DraftRow) As EctdEuModule1Draft
            Return New EctdEuModule1Draft With {
                .SequenceId = row.SequenceId,
                .SchemaVersion = row.SchemaVersion,
                .Revision = row.Revision,
                .DataSha256 = row.DataSha256,
                .ValidatedPackManifestSha256 = row.ValidatedPackManifestSha256,
                .ValidatedBindingRevision = row.ValidatedBindingRevision,
                .ValidatedSequenceRevision = row.ValidatedSequenceRevision,
                .ValidatedAtUtc = row.ValidatedAtUtc,
                .Metadata = ParseMetadata(row),
                .CreatedAtUtc = row.CreatedAtUtc,
                .UpdatedAtUtc = row.UpdatedAtUtc
            }
        End Function

        ''' <summary>
        ''' The stored hash must still match the stored JSON before it is trusted. Lists that the
        ''' JSON sets to null are replaced by empty lists.
        ''' </summary>
        Private Shared Function ParseMetadata(row As EctdEuModule1DraftRow) As EctdEuModule1Metadata
            ' The hashes are compared ignoring case, so a stored uppercase digest still matches
            ' the lowercase one computed here.
            Dim digest = Sha256Text(row.DataJson)
            If Not String.Equals(digest, row.DataSha256, StringComparison.OrdinalIgnoreCase) Then
                Throw New EctdAuthoringException("EU_MODULE1_DATA_CORRUPT", "The stored EU Module 1 draft failed its integrity check.", row.SequenceId, row.Revision, Nothing)
            End If
            Dim metadata As EctdEuModule1Metadata
            ' Only JsonException is wrapped. The options refuse comments and trailing commas and
            ' nesting deeper than 32.
            Try
                metadata = JsonSerializer.Deserialize(Of EctdEuModule1Metadata)(row.DataJson, JsonOptions)
            Catch ex As JsonException
                Throw New EctdAuthoringException("EU_MODULE1_DATA_CORRUPT", "The stored EU Module 1 draft is not valid JSON.", row.SequenceId, row.Revision, ex)
            End Try
            ' The JSON text "null" deserializes to Nothing, which is treated as corrupt.
            If metadata Is Nothing Then
                Throw New EctdAuthoringException("EU_MODULE1_DATA_CORRUPT", "The stored EU Module 1 draft is empty.", row.SequenceId, row.Revision, Nothing)
            End If
            ' Filling in missing lists lets callers walk Envelopes and Placements without null
            ' checks.
            If metadata.Envelopes Is Nothing Then metadata.Envelopes = New List(Of EctdEuModule1Envelope)()
            If metadata.Placements Is Nothing Then metadata.Placements = New List(Of EctdEuModule1LeafPlacement)()
            Return metadata
        End Function
    End Class
End Namespace
