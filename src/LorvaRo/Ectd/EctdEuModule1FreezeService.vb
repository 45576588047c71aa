' Freezes a draft eCTD authoring sequence, running an EU Module 1 preflight first when the
' sequence has leaves in the regional-module-1 backbone role. The preflight checks the sequence
' against the lifecycle service and resolves the exactly bound regulatory pack. It then writes
' Module 1 output into a throwaway temp workspace and re-reads the sequence, binding and draft to
' detect concurrent edits before returning the binding and draft it validated. Freeze passes that
' pair to MarkValidated, then freezes at the revision MarkValidated returns; CheckProtected runs
' the same checks on a protected sequence and discards the result. Once created, the workspace is
' removed in a Finally block, and deletion failures are swallowed.
Imports System.IO
Imports LorvaRo.RegulatoryPacks

Namespace Ectd
    Public NotInheritable Class EctdEuModule1FreezeService
        ''' <summary>
        ''' Every temp workspace name starts with this prefix, and DeleteWorkspace will not remove a
        ''' folder whose name lacks it.
        ''' </summary>
        Private Const WorkspacePrefix As String = "arsdc-eu-module1-preflight-"
        Private ReadOnly _resolver As EctdInstalledRegulatoryPackResolver

        Public Sub New(resolver As EctdInstalledRegulatoryPackResolver)
            If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))
            _resolver = resolver
        End Sub

        ''' <summary>
        ''' The sequence must exist, matched by ordinal id, and be Draft at exactly
        ''' expectedSequenceRevision; otherwise the error is REVISION_CONFLICT, carrying the current
        ''' revision. Without regional leaves the sequence freezes at the caller's revision with no
        ''' pack or metadata checks. With regional leaves it freezes at ValidatedSequenceRevision
        ''' from MarkValidated rather than at the caller's revision.
        ''' </summary>
        Public Function Freeze(projectFolder As String, sequenceId As String, expectedSequenceRevision As Long, Optional operationContext As DossierOperationContext = Nothing) As EctdAuthoringSequence
            Dim context = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdAuthoring, Nothing))
            context.ThrowIfCancellationRequested()
            Dim snapshot = EctdLifecycleAuthoringService.ReadSnapshot(projectFolder, context)
            ' SingleOrDefault throws if two sequences share the id, so a duplicate surfaces as an
            ' exception rather than a domain error.
            Dim sequence = snapshot.Sequences.SingleOrDefault(Function(item) String.Equals(item.SequenceId, sequenceId, StringComparison.Ordinal))
            If sequence Is Nothing Then Throw DomainError("SEQUENCE_NOT_FOUND", "The authoring sequence was not found.", sequenceId, Nothing)
            If sequence.Status <> EctdAuthoringSequenceStatus.Draft OrElse sequence.Revision <> expectedSequenceRevision Then
                Throw DomainError("REVISION_CONFLICT", "The draft sequence changed before EU Module 1 preflight.", sequenceId, sequence.Revision)
            End If

            ' Only this sequence's leaves whose backbone role is exactly regional-module-1 count;
            ' a single such leaf routes the freeze through preflight and validation.
            Dim hasRegionalLeaves = snapshot.Leaves.Where(Function(item) item.SequenceId = sequenceId AndAlso item.BackboneRole = "regional-module-1").ToList().Count > 0
            If Not hasRegionalLeaves Then
                Return EctdLifecycleAuthoringService.TransitionSequence(projectFolder, sequenceId, expectedSequenceRevision, EctdAuthoringSequenceStatus.Frozen, Nothing, context)
            End If

            ' MarkValidated receives the binding, draft revision and DataSha256 from preflight,
            ' which confirmed them unchanged before it returned.
            Dim preflight = CheckDraft(projectFolder, sequenceId, expectedSequenceRevision, context)
            Dim validated = EctdEuModule1AuthoringService.MarkValidated(projectFolder, sequenceId, expectedSequenceRevision, preflight.Draft.Revision, preflight.Draft.DataSha256, preflight.Binding, context)
            context.Report("ectd-eu-module1.freeze", 0L, 0L, "")
            Return EctdLifecycleAuthoringService.TransitionSequence(projectFolder, sequenceId, validated.ValidatedSequenceRevision, EctdAuthoringSequenceStatus.Frozen, Nothing, context)
        End Function

        ''' <summary>
        ''' Returns Nothing when the sequence has no regional Module 1 leaves, after only the
        ''' generic binding is confirmed; otherwise it returns the confirmed binding and draft.
        ''' </summary>
        Public Function CheckDraft(projectFolder As String, sequenceId As String, expectedSequenceRevision As Long, Optional operationContext As DossierOperationContext = Nothing) As PreflightState
            Return RunPreflight(projectFolder, sequenceId, expectedSequenceRevision, False, operationContext)
        End Function

        ''' <summary>
        ''' Runs the same preflight but checks through CheckProtectedSequence instead of
        ''' CheckDraftForFreeze; the result is discarded, so only success or an exception matters.
        ''' </summary>
        Public Sub CheckProtected(projectFolder As String, sequenceId As String, expectedSequenceRevision As Long, Optional operationContext As DossierOperationContext = Nothing)
            RunPreflight(projectFolder, sequenceId, expectedSequenceRevision, True, operationContext)
        End Sub

        Private Function RunPreflight(projectFolder As String,
                                      sequenceId As String,
                                      expectedSequenceRevision As Long,
                                      isProtected As Boolean,
                                      operationContext As DossierOperationContext) As PreflightState
            Dim context = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdAuthoring, Nothing))
            ' The lifecycle check runs before any data is read and again after the slow steps, so
            ' a change made in between is caught by the second check.
            If isProtected Then
                EctdLifecycleAuthoringService.CheckProtectedSequence(projectFolder, sequenceId, expectedSequenceRevision, context)
            Else
                EctdLifecycleAuthoringService.CheckDraftForFreeze(projectFolder, sequenceId, expectedSequenceRevision, context)
            End If

            Dim snapshot = EctdLifecycleAuthoringService.ReadSnapshot(projectFolder, context)
            ' Single throws InvalidOperationException rather than a domain error if the sequence
            ' is missing or duplicated.
            Dim sequence = snapshot.Sequences.Single(Function(item) item.SequenceId = sequenceId)
            Dim leaves = snapshot.Leaves.Where(Function(item) item.SequenceId = sequenceId AndAlso item.BackboneRole = "regional-module-1").ToList()

            ' Without regional leaves only a generic binding is needed: the pack must resolve and
            ' match its bound identity. Then the lifecycle check repeats, the binding is re-read,
            ' and a missing binding or a changed revision or manifest hash is reported as
            ' REVISION_CONFLICT.
            If leaves.Count = 0 Then
                Dim genericBinding = EctdRegulatoryPackBindingService.ReadBindings(projectFolder, context).SequenceBindings.SingleOrDefault(Function(item) item.SequenceId = sequenceId)
                If genericBinding Is Nothing Then Throw DomainError("SEQUENCE_PACK_BINDING_REQUIRED", "An exact regulatory pack must be bound before preflight.", sequenceId, Nothing)
                ResolveBoundPack(genericBinding, sequenceId, context)
                If isProtected Then
                    EctdLifecycleAuthoringService.CheckProtectedSequence(projectFolder, sequenceId, expectedSequenceRevision, context)
                Else
                    EctdLifecycleAuthoringService.CheckDraftForFreeze(projectFolder, sequenceId, expectedSequenceRevision, context)
                End If
                Dim confirmedGenericBinding = EctdRegulatoryPackBindingService.ReadBindings(projectFolder, context).SequenceBindings.SingleOrDefault(Function(item) item.SequenceId = sequenceId)
                If confirmedGenericBinding Is Nothing OrElse confirmedGenericBinding.Revision <> genericBinding.Revision OrElse confirmedGenericBinding.Pack.ManifestSha256 <> genericBinding.Pack.ManifestSha256 Then
                    Throw DomainError("REVISION_CONFLICT", "The pack binding changed during preflight.", sequenceId, Nothing)
                End If
                Return Nothing
            End If

            Dim binding = EctdRegulatoryPackBindingService.ReadBindings(projectFolder, context).SequenceBindings.SingleOrDefault(Function(item) item.SequenceId = sequenceId)
            If binding Is Nothing Then Throw DomainError("SEQUENCE_PACK_BINDING_REQUIRED", "An exact EU regulatory pack must be bound before preflight.", sequenceId, Nothing)
            ' Any profile other than this exact id is rejected before the pack is resolved.
            If binding.Pack.ProfileId <> "ectd-eu-3.2.2-m1-3.1.1" Then
                Throw DomainError("EU_MODULE1_PROFILE_REQUIRED", "Regional EU Module 1 leaves require the exact EU 3.2.2 / Module 1 3.1.1 profile.", sequenceId, Nothing)
            End If
            Dim pack = ResolveBoundPack(binding, sequenceId, context)
            ' A pack that resolves but lacks the complete regional assets is rejected, since
            ' writing Module 1 needs them.
            If pack.Readiness <> EctdRegulatoryPackReadiness.RegionalStructuralAssetsComplete Then Throw DomainError("EU_MODULE1_RUNTIME_INCOMPLETE", "The exact EU regulatory pack does not contain the complete Module 1 runtime.", sequenceId, Nothing)
            Dim draft = EctdEuModule1AuthoringService.ReadDraft(projectFolder, sequenceId, context)
            If draft Is Nothing Then Throw DomainError("EU_MODULE1_METADATA_REQUIRED", "EU Module 1 metadata must be completed before preflight.", sequenceId, Nothing)
            ' Every envelope must match the sequence's submission type and unit type exactly; one
            ' envelope that differs in either fails the preflight. An empty envelope list passes
            ' this check.
            If draft.Metadata.Envelopes.Any(Function(item) item.SubmissionType <> sequence.SubmissionType OrElse item.SubmissionUnitType <> sequence.SubmissionUnitType) Then
                Throw DomainError("EU_MODULE1_SEQUENCE_METADATA_MISMATCH", "Envelope submission type and unit type must match the sequence metadata.", sequenceId, Nothing)
            End If

            ' The parent is normalized to a full path without a trailing separator, and the
            ' workspace is built from it, so DeleteWorkspace's containment test compares paths in
            ' the same form.
            Dim workspaceParent = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath()))
            ' The "N" Guid format gives 32 hex digits without hyphens, so each preflight run gets
            ' its own folder.
            Dim workspace = Path.Combine(workspaceParent, WorkspacePrefix & Guid.NewGuid().ToString("N"))
            ' Assets and the Module 1 write go into a folder named by SequenceNumber under the
            ' workspace.
            Dim sequenceRoot = Path.Combine(workspace, sequence.SequenceNumber)
            Directory.CreateDirectory(sequenceRoot)
            Try
                context.Report("ectd-eu-module1.preflight-assets", 0L, 0L, "")
                ' Nothing written here is kept, because the workspace is deleted afterwards; the
                ' check is that materializing the assets and writing Module 1 finish without an
                ' exception.
                EctdBoundSequencePackageService.MaterializeEuModule1Assets(pack, sequenceRoot, context)
                EctdEuModule1V31Writer.Write(New EctdEuModule1WriteRequest With {
                    .ProjectFolder = projectFolder,
                    .SequenceRoot = sequenceRoot,
                    .SequenceId = sequenceId,
                    .SequenceNumber = sequence.SequenceNumber,
                    .Metadata = draft.Metadata,
                    .Leaves = leaves,
                    .Policy = pack.RequireEuModule1Policy()
               }, context)
                ' Cancellation is checked after the write and before the closing confirmation
                ' reads.
                context.ThrowIfCancellationRequested()
                If isProtected Then
                    EctdLifecycleAuthoringService.CheckProtectedSequence(projectFolder, sequenceId, expectedSequenceRevision, context)
                Else
                    EctdLifecycleAuthoringService.CheckDraftForFreeze(projectFolder, sequenceId, expectedSequenceRevision, context)
                End If
                Dim confirmedBinding = EctdRegulatoryPackBindingService.ReadBindings(projectFolder, context).SequenceBindings.SingleOrDefault(Function(item) item.SequenceId = sequenceId)
                Dim confirmedDraft = EctdEuModule1AuthoringService.ReadDraft(projectFolder, sequenceId, context)
                ' Any difference from the values read before the write fails as REVISION_CONFLICT:
                ' a vanished binding or draft, a new binding revision or manifest hash, or a new
                ' draft revision or DataSha256.
                If confirmedBinding Is Nothing OrElse confirmedDraft Is Nothing OrElse confirmedBinding.Revision <> binding.Revision OrElse confirmedBinding.Pack.ManifestSha256 <> binding.Pack.ManifestSha256 OrElse confirmedDraft.Revision <> draft.Revision OrElse confirmedDraft.DataSha256 <> draft.DataSha256 Then
                    Throw DomainError("REVISION_CONFLICT", "The draft changed during preflight.", sequenceId, Nothing)
                End If
                ' Returns the binding and draft first read, which the checks just above proved
                ' equal in revision and hash to the current ones.
                Return New PreflightState(binding, draft)
            Finally
                ' Runs on success and on any exception thrown after the workspace was created.
                DeleteWorkspace(workspaceParent, workspace)
            End Try
        End Function

        ''' <summary>
        ''' Builds a reference from the binding's profile, pack id, version and manifest hash, and
        ''' resolves exactly that pack. A RegulatoryContentPackException becomes EU_MODULE1_PACK_
        ''' plus the pack's error code, with the original as the inner exception. The generic path
        ''' uses the same code prefix. EnsureSameIdentity then compares the bound identity with the
        ''' resolved pack.
        ''' </summary>
        Private Function ResolveBoundPack(binding As EctdSequencePackBinding, sequenceId As String, context As DossierOperationContext) As EctdResolvedRegulatoryPack
            Dim reference As New EctdRegulatoryPackReference With {
                .ProfileId = binding.Pack.ProfileId,
                .PackId = binding.Pack.PackId,
                .PackVersion = binding.Pack.PackVersion,
                .ManifestSha256 = binding.Pack.ManifestSha256
            }
            Dim pack As EctdResolvedRegulatoryPack
            Try
                pack = _resolver.ResolveExact(reference, context.CancellationToken)
            Catch ex As RegulatoryContentPackException
                Throw New EctdAuthoringException("EU_MODULE1_PACK_" & ex.ErrorCode, "The exact EU regulatory pack is unavailable or invalid: " & ex.Message, sequenceId, Nothing, ex)
            End Try
            EctdBoundSequencePackageService.EnsureSameIdentity(binding.Pack, pack)
            Return pack
        End Function

        ''' <summary>
        ''' Deletes only a folder that exists, lies strictly inside the parent, has the prefixed
        ''' name and contains no reparse points. Otherwise, or on any exception, the folder is left
        ''' in place without an error.
        ''' </summary>
        Private Shared Sub DeleteWorkspace(parentPath As String, workspace As String)
            Try
                If Not Directory.Exists(workspace) OrElse Not EctdSequencePackageService.IsStrictlyInside(parentPath, workspace) OrElse Not Path.GetFileName(workspace).StartsWith(WorkspacePrefix, StringComparison.Ordinal) Then Return
                EctdSequencePackageService.EnsureNoReparsePoints(parentPath, workspace)
                Directory.Delete(workspace, True)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Domain errors carry no inner exception; only Freeze's revision conflict passes a current
        ''' revision.
        ''' </summary>
        Private Shared Function DomainError(code As String, message As String, entityId As String, Optional currentRevision As Long? = Nothing) As EctdAuthoringException
            Return New EctdAuthoringException(code, message, entityId, currentRevision, Nothing)
        End Function

        ''' <summary>
        ''' Immutable pair of the binding and draft confirmed by preflight; the Friend constructor
        ''' limits creation to this assembly.
        ''' </summary>
        Public NotInheritable Class PreflightState
            Public ReadOnly Property Binding As EctdSequencePackBinding
            Public ReadOnly Property Draft As EctdEuModule1Draft

            Friend Sub New(binding As EctdSequencePackBinding, draft As EctdEuModule1Draft)
                Me.Binding = binding
                Me.Draft = draft
            End Sub
        End Class
    End Class
End Namespace
