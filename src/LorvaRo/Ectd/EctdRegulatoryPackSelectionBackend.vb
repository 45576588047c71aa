' Lists the installed regulatory packs that can be bound to an eCTD application or sequence, and
' performs those bindings. ReadState reads the project's current bindings, asks the pack manager
' for its catalog state, and only when the catalog was inspected turns each distinct pack into
' either a candidate or a selection issue. BindApplication and BindSequence resolve the exact
' requested reference through the same resolver, refuse packs that fail the eligibility test, and
' pass the resolved pack to the binding service. Each public call checks cancellation and reports
' a named phase on an operation context, creating a default context when the caller passes none.
Imports LorvaRo.RegulatoryPacks

Namespace Ectd

Public NotInheritable Class EctdRegulatoryPackSelectionBackend
    Implements IEctdRegulatoryPackSelectionBackend

    ''' <summary>
    ''' Supplies the catalog snapshot that ReadState turns into candidates.
    ''' </summary>
    Private ReadOnly _manager As IRegulatoryPackManagerBackend
    ''' <summary>
    ''' Turns a pack reference into a resolved pack; used both for listing candidates and for
    ''' binding.
    ''' </summary>
    Private ReadOnly _resolver As EctdInstalledRegulatoryPackResolver

    ''' <summary>
    ''' Both dependencies are required; a null argument throws before any field is set.
    ''' </summary>
    Public Sub New(manager As IRegulatoryPackManagerBackend, resolver As EctdInstalledRegulatoryPackResolver)
        If manager Is Nothing Then
            Throw New ArgumentNullException(NameOf(manager))
        End If
        If resolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(resolver))
        End If
        _manager = manager
        _resolver = resolver
    End Sub

    Public Function ReadState(projectFolder As String,
                              Optional operationContext As DossierOperationContext = Nothing) _
        As EctdRegulatoryPackSelectionSnapshot _
        Implements IEctdRegulatoryPackSelectionBackend.ReadState

        Dim context = SelectionContext(operationContext)
        context.ThrowIfCancellationRequested()
        ' Phase reports here pass zero done and zero total because this step has no countable
        ' progress.
        context.Report("ectd-pack-selection.bindings", 0L, 0L, String.Empty)
        Dim bindings = EctdRegulatoryPackBindingService.ReadBindings(projectFolder, context)
        context.ThrowIfCancellationRequested()
        context.Report("ectd-pack-selection.catalog", 0L, 0L, String.Empty)
        Dim packSnapshot = _manager.ReadState(context.CancellationToken)

        ' A null snapshot is treated as a failure rather than as an empty catalog.
        If packSnapshot Is Nothing Then _
            Throw New InvalidOperationException("The regulatory pack manager returned no state.")

        ' Stays empty when the catalog was not inspected, so the snapshot then carries no
        ' candidates or candidate issues even though the manager's issue count is still reported.
        Dim candidates = CandidateResolution.Empty()

        If packSnapshot.CatalogInspected Then _
            candidates = ResolveCandidates(packSnapshot.Packs, context)

        ' The second argument counts the manager's own issues; candidate resolution failures
        ' travel separately as the last argument.
        Return New EctdRegulatoryPackSelectionSnapshot(
            packSnapshot.CatalogInspected,
            packSnapshot.Issues.Count,
            bindings,
            candidates.Candidates,
            candidates.Issues)
    End Function

    Public Function BindApplication(projectFolder As String,
                                    applicationId As String,
                                    exactReference As EctdRegulatoryPackReference,
                                    expectedBindingRevision As Long?,
                                    Optional operationContext As DossierOperationContext = Nothing) _
        As EctdApplicationPackBinding _
        Implements IEctdRegulatoryPackSelectionBackend.BindApplication

        Dim context = SelectionContext(operationContext)
        ' Eligibility is checked before the binding service is called, so an ineligible pack
        ' throws and nothing is bound.
        Dim resolved = ResolveEligibleForBinding(exactReference, context,
            "ectd-pack-selection.resolve-application")
        context.ThrowIfCancellationRequested()
        context.Report("ectd-pack-selection.bind-application", 0L, 0L, String.Empty)
        Return EctdRegulatoryPackBindingService.BindApplicationPack(
            projectFolder, applicationId, expectedBindingRevision, resolved, context)
    End Function

    Public Function BindSequence(projectFolder As String,
                                 sequenceId As String,
                                 exactReference As EctdRegulatoryPackReference,
                                 expectedBindingRevision As Long?,
                                 Optional operationContext As DossierOperationContext = Nothing) _
        As EctdSequencePackBinding _
        Implements IEctdRegulatoryPackSelectionBackend.BindSequence

        Dim context = SelectionContext(operationContext)
        ' Same resolve-then-bind order as BindApplication; only the phase name and the binding
        ' call differ.
        Dim resolved = ResolveEligibleForBinding(exactReference, context,
            "ectd-pack-selection.resolve-sequence")
        context.ThrowIfCancellationRequested()
        context.Report("ectd-pack-selection.bind-sequence", 0L, 0L, String.Empty)
        Return EctdRegulatoryPackBindingService.BindSequencePack(
            projectFolder, sequenceId, expectedBindingRevision, resolved, context)
    End Function

    ''' <summary>
    ''' Sorts descriptors before de-duplicating so that, among descriptors sharing a digest, the
    ''' same one is always processed first regardless of input order.
    ''' </summary>
    Private Function ResolveCandidates(descriptors As IEnumerable(Of RegulatoryContentPackDescriptor),
                                       context As DossierOperationContext) As CandidateResolution
        ' Null descriptors and descriptors without a manifest are dropped. Each key is compared
        ' case-insensitively first and then ordinally, so values differing only by case, such as
        ' "eu" and "EU", still get a fixed order.
        Dim ordered = If(descriptors, Enumerable.Empty(Of RegulatoryContentPackDescriptor)()) _
                      .Where(Function(item) item IsNot Nothing AndAlso item.Manifest IsNot Nothing) _
                      .OrderBy(Function(item) item.Manifest.ProfileId, StringComparer.OrdinalIgnoreCase) _
                      .ThenBy(Function(item) item.Manifest.ProfileId, StringComparer.Ordinal) _
                      .ThenBy(Function(item) item.Manifest.PackId, StringComparer.OrdinalIgnoreCase) _
                      .ThenBy(Function(item) item.Manifest.PackId, StringComparer.Ordinal) _
                      .ThenBy(Function(item) item.Manifest.PackVersion, StringComparer.OrdinalIgnoreCase) _
                      .ThenBy(Function(item) item.Manifest.PackVersion, StringComparer.Ordinal) _
                      .ThenBy(Function(item) item.ManifestSha256, StringComparer.OrdinalIgnoreCase) _
                      .ThenBy(Function(item) item.ManifestSha256, StringComparer.Ordinal) _
                      .ToList()
        ' Digests are trimmed and lower-cased before this case-insensitive set sees them, so "
        ' ABC1 " and "abc1" count as one pack.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim candidates As New List(Of EctdRegulatoryPackCandidate)()
        Dim issues As New List(Of EctdRegulatoryPackSelectionIssue)()
        Dim completed As Long = 0L

        For Each descriptor As RegulatoryContentPackDescriptor In ordered
            context.ThrowIfCancellationRequested()
            Dim normalizedDigest = (If(descriptor.ManifestSha256, String.Empty)).Trim().ToLowerInvariant()
            ' A repeated digest is skipped silently: it produces neither a candidate nor an issue.
            If Not seen.Add(normalizedDigest) Then Continue For

            Try
                Dim reference = EctdInstalledRegulatoryPackResolver.CreateReference(descriptor)
                Dim resolved = _resolver.ResolveExact(reference, context.CancellationToken)
                candidates.Add(CreateCandidate(resolved))
                completed += 1L
                ' The total is seen.Count, which grows during the loop, so it counts distinct
                ' digests met so far. After three distinct digests with one failure, this reports
                ' 2 of 3.
                context.Report("ectd-pack-selection.resolve-candidates", completed, seen.Count,
                    resolved.PackId & "@" & resolved.PackVersion)
            Catch ex As OperationCanceledException
                ' Cancellation is rethrown so it ends the whole read instead of becoming a
                ' per-pack issue.
                Throw
            Catch ex As Exception
                ' Any other failure becomes an issue for this pack, and the loop continues with
                ' the next descriptor.
                issues.Add(CreateSelectionIssue(descriptor, normalizedDigest, ex))
            End Try
        Next

        ' Results are sorted again by their own fields. Issues also sort by error code, so two
        ' issues for the same pack keep a fixed order.
        Return New CandidateResolution(
            candidates _
                .OrderBy(Function(item) item.ProfileId, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(item) item.ProfileId, StringComparer.Ordinal) _
                .ThenBy(Function(item) item.PackId, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(item) item.PackId, StringComparer.Ordinal) _
                .ThenBy(Function(item) item.PackVersion, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(item) item.PackVersion, StringComparer.Ordinal) _
                .ThenBy(Function(item) item.ManifestSha256, StringComparer.Ordinal) _
                .ToList(),
            issues _
                .OrderBy(Function(item) item.ProfileId, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(item) item.ProfileId, StringComparer.Ordinal) _
                .ThenBy(Function(item) item.PackId, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(item) item.PackId, StringComparer.Ordinal) _
                .ThenBy(Function(item) item.PackVersion, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(item) item.PackVersion, StringComparer.Ordinal) _
                .ThenBy(Function(item) item.ManifestSha256, StringComparer.Ordinal) _
                .ThenBy(Function(item) item.ErrorCode, StringComparer.Ordinal) _
                .ToList())
    End Function

    ''' <summary>
    ''' Only a RegulatoryContentPackException contributes its own code and message. For any other
    ''' exception type both fall back to the generic text below, so that exception's message is not
    ''' shown.
    ''' </summary>
    Private Shared Function CreateSelectionIssue(descriptor As RegulatoryContentPackDescriptor,
                                                 normalizedDigest As String,
                                                 failure As Exception) _
        As EctdRegulatoryPackSelectionIssue

        Dim typed = TryCast(failure, RegulatoryContentPackException)
        Dim code = (If(typed?.ErrorCode, String.Empty)).Trim()

        ' A typed exception with a blank code still gets the generic code; its message is kept if
        ' it is not blank.
        If code.Length = 0 Then _
            code = "PACK_CANDIDATE_RESOLUTION_FAILED"

        Dim message = (If(typed?.Message, String.Empty)).Trim()

        If message.Length = 0 Then _
            message = "The exact regulatory pack could not be resolved as an eCTD profile."

        ' The digest stored is the normalized one, matching the key used for de-duplication.
        Return New EctdRegulatoryPackSelectionIssue(
            descriptor.Manifest.ProfileId, descriptor.Manifest.PackId,
            descriptor.Manifest.PackVersion, normalizedDigest, code, message)
    End Function

    ''' <summary>
    ''' ResolveExact may itself throw. That exception propagates unchanged, while a pack that
    ''' resolves but is ineligible throws PACK_NOT_ELIGIBLE_FOR_BINDING.
    ''' </summary>
    Private Function ResolveEligibleForBinding(exactReference As EctdRegulatoryPackReference,
                                               context As DossierOperationContext,
                                               phase As String) _
        As EctdResolvedRegulatoryPack
        context.ThrowIfCancellationRequested()
        context.Report(phase, 0L, 0L, String.Empty)
        Dim resolved = _resolver.ResolveExact(exactReference, context.CancellationToken)

        If Not IsEligible(resolved) Then _
            Throw New RegulatoryContentPackException("PACK_NOT_ELIGIBLE_FOR_BINDING",
                "The exact regulatory pack is evidence-only and lacks the checked assets required for structural preview.")

        Return resolved
    End Function

    ''' <summary>
    ''' Produces exactly one of three outcomes. The regional-complete case is tested first and goes
    ''' by Readiness alone; otherwise IsEligible decides between preview-ready and not eligible.
    ''' </summary>
    Private Shared Function CreateCandidate(resolved As EctdResolvedRegulatoryPack) As EctdRegulatoryPackCandidate
        If resolved.Readiness = EctdRegulatoryPackReadiness.RegionalStructuralAssetsComplete Then
            Return New EctdRegulatoryPackCandidate(
                resolved,
                True,
                "REGIONAL_STRUCTURAL_ASSETS_COMPLETE",
                "All ICH and regional structural assets required by this profile are installed and verified; executable regional validation is not implied.")
        ElseIf IsEligible(resolved) Then
            Return New EctdRegulatoryPackCandidate(
                resolved,
                True,
                "STRUCTURAL_PREVIEW_READY",
                "The verified ICH structural asset required for structural preview is installed.")
        End If

        Return New EctdRegulatoryPackCandidate(
            resolved,
            False,
            "STRUCTURAL_PREVIEW_ASSET_MISSING",
            "This exact pack is evidence-only and lacks the verified ICH DTD required for structural preview.")
    End Function

    ''' <summary>
    ''' Both conditions must hold: the preview flag must be set and Readiness must be one of the two
    ''' listed values. A null pack is never eligible.
    ''' </summary>
    Private Shared Function IsEligible(pack As EctdResolvedRegulatoryPack) As Boolean
        Return pack IsNot Nothing AndAlso
               pack.IsStructuralPreviewReady AndAlso
               (pack.Readiness = EctdRegulatoryPackReadiness.StructuralPreviewReady OrElse
                pack.Readiness = EctdRegulatoryPackReadiness.RegionalStructuralAssetsComplete)
    End Function

    ''' <summary>
    ''' A missing context is replaced by a new pack-management context, so the rest of the class
    ''' never tests for null.
    ''' </summary>
    Private Shared Function SelectionContext(value As DossierOperationContext) _
        As DossierOperationContext
        Return If(value, DossierOperationContext.Create(DossierOperationKind.EctdRegulatoryPackManagement, Nothing))
    End Function

    ''' <summary>
    ''' Pairs the sorted candidates with the sorted issues from one ResolveCandidates pass.
    ''' </summary>
    Private NotInheritable Class CandidateResolution
        Public Sub New(candidates As IReadOnlyList(Of EctdRegulatoryPackCandidate),
                       issues As IReadOnlyList(Of EctdRegulatoryPackSelectionIssue))
            Me.Candidates = candidates
            Me.Issues = issues
        End Sub

        Public ReadOnly Property Candidates As IReadOnlyList(Of EctdRegulatoryPackCandidate)
        Public ReadOnly Property Issues As IReadOnlyList(Of EctdRegulatoryPackSelectionIssue)

        ''' <summary>
        ''' Used when the catalog was not inspected; its arrays are empty, not null, so the snapshot
        ''' always receives lists.
        ''' </summary>
        Public Shared Function Empty() As CandidateResolution
            Return New CandidateResolution(
                Array.Empty(Of EctdRegulatoryPackCandidate)(),
                Array.Empty(Of EctdRegulatoryPackSelectionIssue)())
        End Function
    End Class
End Class
End Namespace
