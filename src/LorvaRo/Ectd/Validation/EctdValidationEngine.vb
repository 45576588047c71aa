' Runs a rule set's declarative eCTD checks against one project snapshot and gathers the findings
' into a single result. Validate sorts the rules, decides each rule's status and, for active
' rules, hands the rule to ApplyIntegrityRule or to a per-kind Apply method chosen in ApplyRule.
' Every Apply method adds findings to one shared list through CreateFinding. An integrity
' prerequisite that fails sets a stop flag that skips every later applicable rule. The integrity
' result and the EU backbone verdicts are each computed at most once per run and reused. The
' findings are then sorted by ordinal keys, so the same snapshot gives a report in the same order.
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Ectd.Validation

    ''' <summary>
    ''' Executes enabled declarative rules against one immutable eCTD snapshot.
    ''' </summary>
    Public NotInheritable Class EctdValidationEngine

        ''' <summary>
        ''' Exactly four ASCII digits, matched culture-invariantly. The format rule uses it to
        ''' report bad numbers, and the gap rule uses it to drop numbers that cannot be parsed.
        ''' </summary>
        Private Shared ReadOnly SequenceNumberPattern As New Regex("^[0-9]{4}$", RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Every member is Shared, so the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns one execution entry per rule in the set, whatever its status. It throws on a
        ''' null context, on an integrity result from another project, import or source revision, on
        ''' a rule kind with no validator, and when cancellation is requested.
        ''' </summary>
        Public Shared Function Validate(
            ruleSet As EctdValidationRuleSet,
            context As EctdValidationContext,
            Optional operationContext As DossierOperationContext = Nothing) As EctdValidationResult
            ' The rule set goes through the loader's own check before the context is null-checked,
            ' so a bad rule set is reported first.
            EctdValidationRuleSetLoader.Validate(ruleSet)
            If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
            ' Without a caller context, a fresh EctdValidation context is created, so progress and
            ' cancellation calls below never need a null check.
            operationContext = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdValidation, Nothing))

            ' Integrity prerequisites sort ahead of every other kind, so the stop flag is settled
            ' before any dependent rule runs. Order and then the ordinal RuleId break ties, so the
            ' run order does not depend on how the rule set lists its rules.
            Dim sortedRules As List(Of EctdValidationRuleDefinition) =
                ruleSet.Rules.
                OrderBy(Function(rule) If(rule.Kind = EctdValidationRuleKind.IntegrityPrerequisite, 0, 1)).
                ThenBy(Function(rule) rule.Order).
                ThenBy(Function(rule) rule.RuleId, StringComparer.Ordinal).
                ToList()
            Dim findings As New List(Of EctdValidationFinding)
            Dim executions As New List(Of EctdValidationRuleExecution)
            ' Becomes True once an integrity prerequisite reports an invalid project. It also ends
            ' up in the result, so callers can tell that the later checks were skipped.
            Dim stopChecks As Boolean = False
            ' May be Nothing here. In that case the first applied integrity rule computes it and
            ' later prerequisite rules reuse it.
            Dim integrity As EctdProjectIntegrityResult = context.IntegrityResult
            ' Backbone rules share the EU backbone validator's per-case verdicts;
            ' the first backbone case executes that validator once per run.
            Dim euVc82BackboneResults As IReadOnlyDictionary(Of String, EctdEuVc82AssetValidationResult) = Nothing

            ' A supplied integrity result is checked against the snapshot before any rule runs, so
            ' a mismatched result aborts the run even if no integrity rule is enabled.
            If integrity IsNot Nothing Then
                ValidateIntegrityIdentity(context.Snapshot, integrity)
            End If

            operationContext.ThrowIfCancellationRequested()
            ' Progress runs from 0 up to the rule count, with one step per rule, whether that rule
            ' was applied or not.
            operationContext.Report("ectd-validation.prepare", 0, sortedRules.Count, ruleSet.RuleSetId)

            For index As Integer = 0 To sortedRules.Count - 1
                operationContext.ThrowIfCancellationRequested()
                Dim rule As EctdValidationRuleDefinition = sortedRules(index)
                Dim status As EctdValidationRuleExecutionStatus

                ' The order of these tests sets which status wins. For example, a disabled rule
                ' reads Disabled even after a failed prerequisite, and an inapplicable rule reads
                ' NotApplicable rather than SkippedPrerequisite.
                If Not rule.Enabled Then
                    status = EctdValidationRuleExecutionStatus.Disabled
                ElseIf Not IsApplicable(rule, context) Then
                    status = EctdValidationRuleExecutionStatus.NotApplicable
                ElseIf stopChecks Then
                    status = EctdValidationRuleExecutionStatus.SkippedPrerequisite
                Else
                    status = EctdValidationRuleExecutionStatus.Applied
                    If rule.Kind = EctdValidationRuleKind.IntegrityPrerequisite Then
                        ' The integrity service runs only when no result was supplied and no
                        ' earlier prerequisite computed one. It honours the context's SHA-256
                        ' option.
                        If integrity Is Nothing Then
                            integrity = EctdProjectIntegrityService.Verify(
                                context.Snapshot.ProjectFolder,
                                New EctdProjectIntegrityOptions With {
                                    .VerifySha256 = context.VerifyIntegritySha256},
                                operationContext)
                        End If
                        ' Runs again here because a freshly computed result has not been through
                        ' the identity check yet.
                        ValidateIntegrityIdentity(context.Snapshot, integrity)
                        ApplyIntegrityRule(rule, integrity, findings, operationContext)
                        ' A later prerequisite can clear the flag again only if it sees a valid
                        ' result. Because the same result object is reused, it does not change
                        ' within one run.
                        stopChecks = Not integrity.IsValid
                    Else
                        ' ApplyRule may return PartiallyApplied or NotApplicable for the EU VC 8.2
                        ' kinds, which replaces the Applied status set above.
                        status = ApplyRule(rule, context.Snapshot, findings, operationContext, euVc82BackboneResults)
                    End If
                End If

                executions.Add(New EctdValidationRuleExecution(rule.RuleId, status))
                ' The progress detail is "ruleId:status", for example "R1:Applied".
                operationContext.Report("ectd-validation.rule", index + 1, sortedRules.Count, rule.RuleId & ":" & status.ToString)
            Next

            ' LINQ OrderBy is a stable sort, so findings with equal keys keep the order in which
            ' the deterministic per-rule loops added them. Under the ordinal comparer, null keys
            ' sort first.
            Dim orderedFindings As List(Of EctdValidationFinding) =
                findings.
                OrderBy(Function(item) item.RuleId, StringComparer.Ordinal).
                ThenBy(Function(item) item.SequenceNumber, StringComparer.Ordinal).
                ThenBy(Function(item) item.RelativePath, StringComparer.Ordinal).
                ThenBy(Function(item) item.LeafId, StringComparer.Ordinal).
                ThenBy(Function(item) item.Code, StringComparer.Ordinal).
                ThenBy(Function(item) item.Message, StringComparer.Ordinal).
                ToList()

            operationContext.ThrowIfCancellationRequested()
            ' The completion detail carries the finding count as an invariant-culture string.
            operationContext.Report("ectd-validation.complete", sortedRules.Count, sortedRules.Count, orderedFindings.Count.ToString(CultureInfo.InvariantCulture))
            Return New EctdValidationResult(
                ruleSet.RuleSetId,
                ruleSet.Version,
                context.Profile,
                context.Region,
                context.EctdVersion,
                stopChecks,
                executions,
                orderedFindings)
        End Function

        ''' <summary>
        ''' A rule applies only when all three lists (profiles, regions and eCTD versions) accept
        ''' the context's values.
        ''' </summary>
        Private Shared Function IsApplicable(rule As EctdValidationRuleDefinition, context As EctdValidationContext) As Boolean
            Return MatchesApplicability(rule.Profiles, context.Profile) AndAlso
                MatchesApplicability(rule.Regions, context.Region) AndAlso
                MatchesApplicability(rule.EctdVersions, context.EctdVersion)
        End Function

        ''' <summary>
        ''' A null or empty list, or any entry that trims to "*", accepts every value. Otherwise
        ''' both sides are trimmed and compared ignoring case, with a null actual value treated as
        ''' empty. For example, a list entry " eu " matches the region "EU".
        ''' </summary>
        Private Shared Function MatchesApplicability(values As IEnumerable(Of String), actual As String) As Boolean
            Dim allowedValues As List(Of String) = If(values, Enumerable.Empty(Of String)()).ToList()
            If allowedValues.Count = 0 OrElse allowedValues.Any(Function(item) item.Trim() = "*") Then Return True

            Return allowedValues.Any(Function(item) String.Equals(item.Trim(), If(actual, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Converts the integrity service's findings into validation findings under this rule's ID,
        ''' adding an "INTEGRITY_" prefix to each code and mapping the severity.
        ''' </summary>
        Private Shared Sub ApplyIntegrityRule(
            rule As EctdValidationRuleDefinition,
            integrity As EctdProjectIntegrityResult,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            ' The incoming findings are sorted first, so their insertion order is fixed before the
            ' final stable sort.
            For Each found As EctdProjectIntegrityFinding In integrity.Findings.
                    OrderBy(Function(item) item.RelativePath, StringComparer.Ordinal).
                    ThenBy(Function(item) item.Code, StringComparer.Ordinal).
                    ThenBy(Function(item) item.Message, StringComparer.Ordinal)
                operationContext.ThrowIfCancellationRequested()
                findings.Add(CreateFinding(
                    rule,
                    MapSeverity(found.Severity),
                    "INTEGRITY_" & found.Code,
                    found.Message,
                    relativePath:=found.RelativePath))
            Next
            ' This guarantees that a failed prerequisite leaves at least one finding, even when
            ' the service gave no reason.
            If Not integrity.IsValid AndAlso integrity.Findings.Count = 0 Then
                findings.Add(CreateFinding(rule, EctdValidationSeverity.Error, "INTEGRITY_FAILED", "The imported eCTD project failed its integrity prerequisite."))
            End If
        End Sub

        ' euVc82BackboneResults is per-run state. Every backbone case reuses the
        ' verdicts from the first backbone case instead of running the validator again.
        Private Shared Function ApplyRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext,
            ByRef euVc82BackboneResults As IReadOnlyDictionary(Of String, EctdEuVc82AssetValidationResult)) As EctdValidationRuleExecutionStatus
            ' Each kind listed here maps to exactly one Apply method. Only the two EU VC 8.2 kinds
            ' report their own status; every other kind falls through to Applied.
            Select Case rule.Kind
                Case EctdValidationRuleKind.SequenceNumberFormat
                    ApplySequenceNumberRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.SequenceDuplicate
                    ApplyDuplicateSequenceRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.SequenceGap
                    ApplySequenceGapRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.RequiredIndexXml
                    ApplyRequiredIndexRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.LeafHref
                    ApplyLeafHrefRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.LeafChecksum
                    ApplyLeafChecksumRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.LeafOperation
                    ApplyLeafOperationRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.ModifiedTargetConsistency
                    ApplyModifiedTargetRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.CurrentViewLifecycle
                    ApplyCurrentViewRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.BasicRelativePath
                    ApplyBasicPathRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.ImportedIndexDtd
                    ' The same DTD validator serves both kinds. The Boolean limits it to regional
                    ' XML for the regional kind.
                    ApplyImportedDtdRule(rule, snapshot, False, findings, operationContext)
                Case EctdValidationRuleKind.ImportedRegionalDtd
                    ApplyImportedDtdRule(rule, snapshot, True, findings, operationContext)
                Case EctdValidationRuleKind.EuVc82RegulatoryAsset
                    Return ApplyEuVc82RegulatoryAssetRule(rule, snapshot, findings, operationContext)
                Case EctdValidationRuleKind.EuVc82Backbone
                    Return ApplyEuVc82BackboneRule(rule, snapshot, findings, operationContext, euVc82BackboneResults)
                Case Else
                    ' A kind that appears in a rule set but is not handled here stops the whole
                    ' run rather than being skipped quietly.
                    Throw New InvalidDataException($"Rule '{rule.RuleId}' has no validator implementation.")
            End Select

            Return EctdValidationRuleExecutionStatus.Applied
        End Function

        ''' <summary>
        ''' The cachedResults parameter is ByRef, so the dictionary built on the first backbone case
        ''' is stored back in the caller's variable and lasts through the rest of the run.
        ''' </summary>
        Private Shared Function ApplyEuVc82BackboneRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext,
            ByRef cachedResults As IReadOnlyDictionary(Of String, EctdEuVc82AssetValidationResult)) As EctdValidationRuleExecutionStatus
            ' Rule IDs carry the validator's case key after the fixed prefix, so any other prefix
            ' is a broken rule definition.
            If Not rule.RuleId.StartsWith("EU.VC82.", StringComparison.Ordinal) Then
                Throw New InvalidDataException("The EU VC 8.2 backbone rule ID is invalid: " & rule.RuleId)
            End If

            ' For example, a rule ID "EU.VC82.X" gives the case key "X".
            Dim caseId As String = rule.RuleId.Substring("EU.VC82.".Length)
            If cachedResults Is Nothing Then
                cachedResults = EctdEuVc82BackboneValidator.ValidateAll(snapshot, operationContext, Nothing)
            End If
            Dim result As EctdEuVc82AssetValidationResult = Nothing
            ' A case key that the backbone validator did not produce makes the rule unsupported
            ' and aborts the run.
            If Not cachedResults.TryGetValue(caseId, result) Then
                Throw New InvalidDataException("Unsupported EU Validation Criteria backbone rule: " & caseId)
            End If

            ' Backbone findings keep their own severity and code rather than the rule's severity,
            ' and only the rule ID and evidence come from this rule.
            For Each found As EctdEuVc82AssetFinding In result.Findings
                findings.Add(CreateFinding(
                    rule,
                    found.Severity,
                    found.Code,
                    found.Message,
                    found.SequenceNumber,
                    found.RelativePath,
                    found.LeafId))
            Next

            ' Incomplete outcomes, including a failure that is also incomplete, count as partial
            ' application, so a report can show that the rule did not cover everything.
            Select Case result.Outcome
                Case EctdEuVc82AssetOutcome.Incomplete, EctdEuVc82AssetOutcome.FailIncomplete
                    Return EctdValidationRuleExecutionStatus.PartiallyApplied
                Case EctdEuVc82AssetOutcome.NotApplicable
                    Return EctdValidationRuleExecutionStatus.NotApplicable
                Case Else
                    Return EctdValidationRuleExecutionStatus.Applied
            End Select
        End Function

        ''' <summary>
        ''' Unlike the backbone kind, each asset rule calls its validator directly with the case key
        ''' after the "EU.VC82." prefix, and nothing is cached between rules.
        ''' </summary>
        Private Shared Function ApplyEuVc82RegulatoryAssetRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext) As EctdValidationRuleExecutionStatus
            If Not rule.RuleId.StartsWith("EU.VC82.", StringComparison.Ordinal) Then
                Throw New InvalidDataException("The EU VC 8.2 asset rule ID is invalid: " & rule.RuleId)
            End If

            Dim result As EctdEuVc82AssetValidationResult =
                EctdEuVc82RegulatoryAssetValidator.Validate(
                    rule.RuleId.Substring("EU.VC82.".Length),
                    snapshot,
                    operationContext)
            For Each found As EctdEuVc82AssetFinding In result.Findings
                findings.Add(CreateFinding(
                    rule,
                    found.Severity,
                    found.Code,
                    found.Message,
                    found.SequenceNumber,
                    found.RelativePath,
                    found.LeafId))
            Next

            ' Uses the same outcome-to-status mapping as the backbone rule.
            Select Case result.Outcome
                Case EctdEuVc82AssetOutcome.Incomplete, EctdEuVc82AssetOutcome.FailIncomplete
                    Return EctdValidationRuleExecutionStatus.PartiallyApplied
                Case EctdEuVc82AssetOutcome.NotApplicable
                    Return EctdValidationRuleExecutionStatus.NotApplicable
                Case Else
                    Return EctdValidationRuleExecutionStatus.Applied
            End Select
        End Function
        ''' <summary>
        ''' Passes the validator's findings through with their own severity and code, attaching the
        ''' sequence number and path but no leaf ID.
        ''' </summary>
        Private Shared Sub ApplyImportedDtdRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            regionalOnly As Boolean,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            For Each found As EctdImportedXmlDtdFinding In EctdImportedXmlDtdValidator.Validate(
                    snapshot, regionalOnly, operationContext)
                findings.Add(CreateFinding(
                    rule,
                    found.Severity,
                    found.Code,
                    found.Message,
                    sequenceNumber:=found.SequenceNumber,
                    relativePath:=found.RelativePath))
            Next
        End Sub

        ''' <summary>
        ''' Reports each sequence whose number is not four digits, for example "12" or "00a1". A
        ''' null number is checked as empty, so it is reported too.
        ''' </summary>
        Private Shared Sub ApplySequenceNumberRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            For Each sequence As EctdStoredSequence In OrderedSequences(snapshot)
                operationContext.ThrowIfCancellationRequested()
                ' The finding points at the sequence's root path, because the number itself is the
                ' bad value.
                If Not SequenceNumberPattern.IsMatch(If(sequence.SequenceNumber, String.Empty)) Then
                    findings.Add(CreateFinding(
                        rule,
                        rule.Severity,
                        "SEQUENCE_NUMBER_FORMAT",
                        "The imported sequence number must contain exactly four decimal digits.",
                        sequence.SequenceNumber,
                        sequence.SourceRootRelativePath))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Produces one finding per repeated number, giving the count. For example, three sequences
        ''' numbered "0003" give one finding that says "occurs 3 times".
        ''' </summary>
        Private Shared Sub ApplyDuplicateSequenceRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            ' Null numbers are grouped under the empty key, so several sequences without a number
            ' are reported together as duplicates of ''.
            For Each group In snapshot.Sequences.
                GroupBy(Function(item) If(item.SequenceNumber, String.Empty), StringComparer.Ordinal).
                Where(Function(item) item.Count() > 1).
                OrderBy(Function(item) item.Key, StringComparer.Ordinal)

                operationContext.ThrowIfCancellationRequested()
                findings.Add(CreateFinding(
                    rule,
                    rule.Severity,
                    "SEQUENCE_DUPLICATE",
                    $"Sequence '{group.Key}' occurs {group.Count()} times in the imported snapshot.",
                    sequenceNumber:=group.Key))
            Next
        End Sub

        ''' <summary>
        ''' Only well-formed numbers take part, and Distinct keeps duplicates from counting as
        ''' steps. Each break in the run of numbers gives one finding that names only the first
        ''' missing number.
        ''' </summary>
        Private Shared Sub ApplySequenceGapRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            Dim numbers As List(Of Integer) =
                snapshot.Sequences.
                Select(Function(item) If(SequenceNumberPattern.IsMatch(If(item.SequenceNumber, String.Empty)), Integer.Parse(item.SequenceNumber, CultureInfo.InvariantCulture), -1)).
                Where(Function(item) item >= 0).
                Distinct().
                OrderBy(Function(item) item).
                ToList()

            ' Traced example: the numbers 0000, 0001 and 0004 give the list [0, 1, 4]. At index 2,
            ' 4 is not 1 + 1, so the finding reads "Sequence 0002 is missing before 0004", and
            ' 0003 is not named separately.
            For index As Integer = 1 To numbers.Count - 1
                operationContext.ThrowIfCancellationRequested()
                ' Comparing neighbours means that a first sequence other than 0000 is not reported
                ' as a gap.
                If numbers(index) <> numbers(index - 1) + 1 Then
                    findings.Add(CreateFinding(
                        rule,
                        rule.Severity,
                        "SEQUENCE_GAP",
                        $"Sequence {numbers(index - 1) + 1:0000} is missing before {numbers(index):0000}.",
                        sequenceNumber:=numbers(index).ToString("0000", CultureInfo.InvariantCulture)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Works in two stages. The stored path must name a file called index.xml (ignoring case),
        ''' and then that file must exist under the stored source folder.
        ''' </summary>
        Private Shared Sub ApplyRequiredIndexRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            For Each sequence As EctdStoredSequence In OrderedSequences(snapshot)
                operationContext.ThrowIfCancellationRequested()
                Dim relativePath As String = If(sequence.IndexXmlRelativePath, String.Empty)
                If String.IsNullOrWhiteSpace(relativePath) OrElse
                   Not String.Equals(Path.GetFileName(relativePath), "index.xml", StringComparison.OrdinalIgnoreCase) Then
                    findings.Add(CreateFinding(
                        rule,
                        rule.Severity,
                        "INDEX_XML_REQUIRED",
                        "The imported sequence does not identify its required index.xml.",
                        sequence.SequenceNumber,
                        relativePath))
                    ' A sequence that fails the name check skips the file check, so it never
                    ' receives both codes.
                    Continue For
                End If

                ' An empty result means the path could not be placed inside the stored source
                ' folder, and that is reported the same way as a file that does not exist.
                Dim resolvedPath As String = ResolveStoredRelativePath(snapshot, relativePath)
                If String.IsNullOrEmpty(resolvedPath) OrElse Not File.Exists(resolvedPath) Then
                    findings.Add(CreateFinding(
                        rule,
                        rule.Severity,
                        "INDEX_XML_MISSING",
                        "The preserved index.xml file was not found at the imported relative path.",
                        sequence.SequenceNumber,
                        relativePath))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Checks each leaf's href in turn, in this order: missing, external, recorded as a missing
        ''' target, and not resolved to a preserved path. A leaf gets at most one href finding.
        ''' </summary>
        Private Shared Sub ApplyLeafHrefRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            For Each leaf As EctdStoredLeaf In OrderedLeaves(snapshot)
                operationContext.ThrowIfCancellationRequested()
                ' Delete leaves may leave out the href and the resolved document path, because
                ' they refer to no new content.
                Dim isDeleteOperation As Boolean = IsOperation(leaf, "DeleteDocument", "delete")
                If String.IsNullOrWhiteSpace(leaf.Href) Then
                    If Not isDeleteOperation Then
                        findings.Add(LeafFinding(rule, leaf, rule.Severity, "LEAF_HREF_MISSING", "A non-delete leaf must have a local document href."))
                    End If
                    Continue For
                End If

                ' Only the part before any "#" fragment is tested, so "doc.pdf#page=2" is checked
                ' as "doc.pdf".
                Dim hrefTarget As String = leaf.Href.Split("#"c)(0)
                Dim externalUri As Uri = Nothing
                ' Anything that the platform parses as an absolute URI is treated as external and
                ' is not checked further.
                If Uri.TryCreate(hrefTarget, UriKind.Absolute, externalUri) Then
                    findings.Add(LeafFinding(rule, leaf, rule.Severity, "LEAF_HREF_EXTERNAL", "External document href values are not supported by the native import model."))
                    Continue For
                End If

                ' DocumentExists has three states. Nothing means that existence was not recorded,
                ' and that gives no finding on this branch.
                If leaf.DocumentExists IsNot Nothing AndAlso Not leaf.DocumentExists.Value Then
                    findings.Add(LeafFinding(rule, leaf, rule.Severity, "LEAF_HREF_TARGET_MISSING", "The imported leaf records a missing referenced document.", leaf.DocumentRelativePath))
                ElseIf String.IsNullOrWhiteSpace(leaf.DocumentRelativePath) AndAlso Not isDeleteOperation Then
                    findings.Add(LeafFinding(rule, leaf, rule.Severity, "LEAF_HREF_UNRESOLVED", "The local href was not resolved to a preserved source path."))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Skips delete leaves and leaves without an href. For the rest, only a missing checksum
        ''' field uses the rule's severity; the other outcomes use fixed severities.
        ''' </summary>
        Private Shared Sub ApplyLeafChecksumRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            For Each leaf As EctdStoredLeaf In OrderedLeaves(snapshot)
                operationContext.ThrowIfCancellationRequested()
                If IsOperation(leaf, "DeleteDocument", "delete") OrElse String.IsNullOrWhiteSpace(leaf.Href) Then Continue For

                If String.IsNullOrWhiteSpace(leaf.Checksum) OrElse String.IsNullOrWhiteSpace(leaf.ChecksumType) Then
                    findings.Add(LeafFinding(rule, leaf, rule.Severity, "LEAF_CHECKSUM_MISSING", "The referenced document does not have complete checksum metadata."))
                ElseIf Not String.Equals(leaf.ChecksumType, "md5", StringComparison.OrdinalIgnoreCase) Then
                    findings.Add(LeafFinding(rule, leaf, EctdValidationSeverity.Warning, "LEAF_CHECKSUM_TYPE_UNVERIFIED", $"Checksum type '{leaf.ChecksumType}' is not verified by the native eCTD 3.2.2 analyzer."))
                ElseIf leaf.ChecksumMatches IsNot Nothing Then
                    If Not leaf.ChecksumMatches.Value Then
                        findings.Add(LeafFinding(rule, leaf, EctdValidationSeverity.Error, "LEAF_CHECKSUM_MISMATCH", "The imported checksum verification result is a mismatch.", leaf.DocumentRelativePath))
                    End If
                Else
                    findings.Add(LeafFinding(rule, leaf, EctdValidationSeverity.Information, "LEAF_CHECKSUM_NOT_VERIFIED", "Checksum metadata is present, but no verification result was recorded."))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Accepts only the four lifecycle operations. Because IsOperation needs the stored and the
        ''' raw value to agree, a leaf whose two values disagree is also reported as unsupported.
        ''' </summary>
        Private Shared Sub ApplyLeafOperationRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            For Each leaf As EctdStoredLeaf In OrderedLeaves(snapshot)
                operationContext.ThrowIfCancellationRequested()
                Dim supported As Boolean =
                    IsOperation(leaf, "NewDocument", "new") OrElse
                    IsOperation(leaf, "ReplaceDocument", "replace") OrElse
                    IsOperation(leaf, "DeleteDocument", "delete") OrElse
                    IsOperation(leaf, "AppendDocument", "append")
                If Not supported Then
                    findings.Add(LeafFinding(rule, leaf, rule.Severity, "LEAF_OPERATION_UNSUPPORTED", $"Leaf operation '{leaf.OperationRaw}' is not supported by the native lifecycle model."))
                End If
            Next
        End Sub

        ''' <summary>
        ''' The set holds the identity key of every leaf in the snapshot, so that each modified-file
        ''' target can be looked up directly.
        ''' </summary>
        Private Shared Sub ApplyModifiedTargetRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            Dim leafKeys As New HashSet(Of String)(
                snapshot.Leaves.Select(Function(item) LeafIdentityKey(item.SourceXmlVirtualPath, item.LeafId)),
                StringComparer.Ordinal)
            For Each leaf As EctdStoredLeaf In OrderedLeaves(snapshot)
                operationContext.ThrowIfCancellationRequested()
                ' A new leaf only gets a Warning for carrying modified-file. Leaves with
                ' unsupported operations match neither branch and are skipped here.
                If IsOperation(leaf, "NewDocument", "new") Then
                    If Not String.IsNullOrWhiteSpace(leaf.ModifiedFile) Then
                        findings.Add(LeafFinding(rule, leaf, EctdValidationSeverity.Warning, "NEW_HAS_MODIFIED_FILE", "A new leaf unexpectedly contains modified-file."))
                    End If
                ElseIf IsOperation(leaf, "ReplaceDocument", "replace") OrElse
                       IsOperation(leaf, "DeleteDocument", "delete") OrElse
                       IsOperation(leaf, "AppendDocument", "append") Then
                    ' The checks run from raw reference, to resolved target, to the target
                    ' existing, to its sequence order, and each stops at its first failure.
                    If String.IsNullOrWhiteSpace(leaf.ModifiedFile) Then
                        findings.Add(LeafFinding(rule, leaf, rule.Severity, "MODIFIED_FILE_MISSING", "A replace, delete, or append leaf must identify the modified leaf."))
                        Continue For
                    End If
                    If String.IsNullOrWhiteSpace(leaf.ModifiedTargetXmlVirtualPath) OrElse
                       String.IsNullOrWhiteSpace(leaf.ModifiedTargetLeafId) Then
                        findings.Add(LeafFinding(rule, leaf, rule.Severity, "MODIFIED_TARGET_UNRESOLVED", "The modified-file reference was not resolved to an imported leaf."))
                        Continue For
                    End If
                    Dim targetKey As String = LeafIdentityKey(leaf.ModifiedTargetXmlVirtualPath, leaf.ModifiedTargetLeafId)
                    If Not leafKeys.Contains(targetKey) Then
                        findings.Add(LeafFinding(rule, leaf, rule.Severity, "MODIFIED_TARGET_MISSING", "The resolved modified target is not present in the imported snapshot."))
                    Else
                        ' Scans for the first leaf with the same key, so if two leaves share a
                        ' key, the one listed first in the snapshot decides the sequence test.
                        Dim modifiedTarget As EctdStoredLeaf = snapshot.Leaves.FirstOrDefault(Function(item) String.Equals(LeafIdentityKey(item.SourceXmlVirtualPath, item.LeafId), targetKey, StringComparison.Ordinal))
                        ' The target must be in a strictly earlier sequence. For example, a
                        ' replace in 0003 whose target is also in 0003 compares as 0 and is
                        ' reported.
                        If modifiedTarget IsNot Nothing AndAlso
                           CompareSequenceNumbers(modifiedTarget.SequenceNumber, leaf.SequenceNumber) >= 0 Then
                            findings.Add(LeafFinding(rule, leaf, rule.Severity, "MODIFIED_TARGET_NOT_PREVIOUS", "The modified target is not in an earlier sequence."))
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Runs three passes: stored per-sequence current counts against the leaves marked current,
        ''' current leaves that must never be current, and stored lifecycle findings passed on from
        ''' the snapshot.
        ''' </summary>
        Private Shared Sub ApplyCurrentViewRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            For Each sequence As EctdStoredSequence In OrderedSequences(snapshot)
                operationContext.ThrowIfCancellationRequested()
                ' Counts current leaves whose sequence number is ordinally equal to this
                ' sequence's number. For example, a stored count of 5 with 4 such leaves gives one
                ' mismatch finding.
                Dim materializedCount As Integer = Enumerable.Count(snapshot.Leaves, Function(item) item.IsCurrent AndAlso String.Equals(item.SequenceNumber, sequence.SequenceNumber, StringComparison.Ordinal))
                If sequence.CurrentLeafCount <> materializedCount Then
                    findings.Add(CreateFinding(
                        rule,
                        EctdValidationSeverity.Error,
                        "CURRENT_VIEW_COUNT_MISMATCH",
                        $"Stored current-view count {sequence.CurrentLeafCount} differs from materialized count {materializedCount}.",
                        sequence.SequenceNumber,
                        sequence.IndexXmlRelativePath))
                End If
            Next
            For Each leaf As EctdStoredLeaf In OrderedLeaves(snapshot)
                operationContext.ThrowIfCancellationRequested()
                If leaf.IsCurrent AndAlso IsOperation(leaf, "DeleteDocument", "delete") Then
                    findings.Add(LeafFinding(rule, leaf, EctdValidationSeverity.Error, "DELETE_IS_CURRENT", "A delete lifecycle instruction cannot be a current document."))
                End If
                If leaf.IsCurrent AndAlso leaf.IsRegionalBackboneReference Then
                    findings.Add(LeafFinding(rule, leaf, EctdValidationSeverity.Error, "REGIONAL_BACKBONE_IS_CURRENT", "A regional backbone reference cannot be a current-view document."))
                End If
            Next
            ' Only stored findings with this one code are passed on, sorted so that their
            ' insertion order does not depend on the snapshot's order.
            For Each found As EctdStoredFinding In snapshot.Findings.
                    Where(Function(item) String.Equals(item.Code, "ECTD_MODIFIED_TARGET_NOT_CURRENT", StringComparison.Ordinal)).
                    OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal).
                    ThenBy(Function(item) item.SourceRelativePath, StringComparer.Ordinal).
                    ThenBy(Function(item) item.LeafId, StringComparer.Ordinal)
                operationContext.ThrowIfCancellationRequested()
                ' The stored severity text is parsed, and the rule's severity is used when it does
                ' not parse.
                findings.Add(CreateFinding(rule, MapSeverity(found.Severity, rule.Severity), found.Code, found.Message, found.SequenceNumber, found.SourceRelativePath, found.LeafId))
            Next
        End Sub

        ''' <summary>
        ''' The sequence root may be "."; the index and leaf source XML paths must be present; the
        ''' regional XML and document paths are checked only when present.
        ''' </summary>
        Private Shared Sub ApplyBasicPathRule(
            rule As EctdValidationRuleDefinition,
            snapshot As EctdProjectSnapshot,
            findings As ICollection(Of EctdValidationFinding),
            operationContext As DossierOperationContext)
            For Each sequence As EctdStoredSequence In OrderedSequences(snapshot)
                CheckRelativePath(rule, sequence.SourceRootRelativePath, sequence.SequenceNumber, "SEQUENCE_ROOT_PATH", True, findings)
                CheckRelativePath(rule, sequence.IndexXmlRelativePath, sequence.SequenceNumber, "INDEX_PATH", False, findings)
                If Not String.IsNullOrWhiteSpace(sequence.RegionalXmlRelativePath) Then
                    CheckRelativePath(rule, sequence.RegionalXmlRelativePath, sequence.SequenceNumber, "REGIONAL_XML_PATH", False, findings)
                End If
                ' Cancellation is checked after each item's path checks, so an item already
                ' started is always finished.
                operationContext.ThrowIfCancellationRequested()
            Next
            For Each leaf As EctdStoredLeaf In OrderedLeaves(snapshot)
                CheckRelativePath(rule, leaf.SourceXmlRelativePath, leaf.SequenceNumber, "LEAF_SOURCE_XML_PATH", False, findings, leaf.LeafId)
                If Not String.IsNullOrWhiteSpace(leaf.DocumentRelativePath) Then
                    CheckRelativePath(rule, leaf.DocumentRelativePath, leaf.SequenceNumber, "LEAF_DOCUMENT_PATH", False, findings, leaf.LeafId)
                End If
                operationContext.ThrowIfCancellationRequested()
            Next
        End Sub

        ''' <summary>
        ''' Adds at most one finding per path, with the code built from the prefix plus "_UNSAFE"
        ''' and the rejection reason added to the message.
        ''' </summary>
        Private Shared Sub CheckRelativePath(
            rule As EctdValidationRuleDefinition,
            value As String,
            sequenceNumber As String,
            codePrefix As String,
            allowDotRoot As Boolean,
            findings As ICollection(Of EctdValidationFinding),
            Optional leafId As String = Nothing)
            Dim reason As String = Nothing
            If Not IsSafeRelativePath(value, allowDotRoot, reason) Then
                findings.Add(CreateFinding(
                    rule,
                    rule.Severity,
                    codePrefix & "_UNSAFE",
                    "The imported path is not a safe relative path: " & reason,
                    sequenceNumber,
                    value,
                    leafId))
            End If
        End Sub

        ''' <summary>
        ''' The tests run in order and the first failure sets the reason. For example,
        ''' "docs/./x.pdf" fails at the dot segment, and "a//b" or "a/" fails at the empty segment.
        ''' </summary>
        Private Shared Function IsSafeRelativePath(value As String, allowDotRoot As Boolean, ByRef reason As String) As Boolean
            If String.IsNullOrWhiteSpace(value) Then
                reason = "the path is empty"
                Return False
            End If

            ' Backslashes become forward slashes first, so "a\..\b" is split into the same
            ' segments as "a/../b".
            Dim normalized As String = value.Replace("\"c, "/"c)
            If allowDotRoot AndAlso normalized = "." Then Return True
            ' Both the original text is tested with the platform's rooted check and the normalized
            ' text is tested for a leading slash. On Windows, "C:\x" is caught by the first and
            ' "\x" by both.
            If Path.IsPathRooted(value) OrElse normalized.StartsWith("/", StringComparison.Ordinal) Then
                reason = "the path is rooted"
                Return False
            End If

            Dim segments As String() = normalized.Split("/"c)
            If segments.Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then
                reason = "the path contains an empty, dot, or parent segment"
                Return False
            End If
            ' The invalid file-name characters come from the current platform, so the same path
            ' can pass on one operating system and fail on another.
            If segments.Any(Function(part) part.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) Then
                reason = "a path segment contains an invalid file-name character"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns the full path inside the stored source folder, or an empty string when there is
        ''' no stored folder, the path is not a safe relative path, the result leaves the folder, or
        ''' a path API throws.
        ''' </summary>
        Private Shared Function ResolveStoredRelativePath(snapshot As EctdProjectSnapshot, relativePath As String) As String
            If String.IsNullOrWhiteSpace(snapshot.StoredSourcePath) Then Return String.Empty
            Dim reason As String = Nothing
            If Not IsSafeRelativePath(relativePath, allowDotRoot:=False, reason) Then Return String.Empty

            Try
                ' The trailing separator is trimmed so that the prefix test below can add exactly
                ' one separator.
                Dim rootPath As String = Path.TrimEndingDirectorySeparator(Path.GetFullPath(snapshot.StoredSourcePath))
                Dim resolvedPath As String = Path.GetFullPath(Path.Combine(rootPath, relativePath.Replace("/"c, Path.DirectorySeparatorChar)))
                ' Adding the separator keeps a sibling folder such as "root2" from passing as
                ' being inside "root".
                If Not resolvedPath.StartsWith(rootPath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    Return String.Empty
                End If
                Return resolvedPath
            Catch exception As ArgumentException
                Return String.Empty
            Catch exception As NotSupportedException
                Return String.Empty
            Catch exception As PathTooLongException
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' The fixed ordinal order makes the per-rule findings come out in the same order every
        ''' run, which the stable final sort keeps for equal keys.
        ''' </summary>
        Private Shared Function OrderedSequences(snapshot As EctdProjectSnapshot) As IEnumerable(Of EctdStoredSequence)
            Return snapshot.Sequences.
                OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal).
                ThenBy(Function(item) item.IndexXmlRelativePath, StringComparer.Ordinal)
        End Function

        ''' <summary>
        ''' Leaves are ordered by sequence, source XML, leaf ID and then href, all ordinally, so the
        ''' iteration is repeatable.
        ''' </summary>
        Private Shared Function OrderedLeaves(snapshot As EctdProjectSnapshot) As IEnumerable(Of EctdStoredLeaf)
            Return snapshot.Leaves.
                OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal).
                ThenBy(Function(item) item.SourceXmlVirtualPath, StringComparer.Ordinal).
                ThenBy(Function(item) item.LeafId, StringComparer.Ordinal).
                ThenBy(Function(item) item.Href, StringComparer.Ordinal)
        End Function

        ''' <summary>
        ''' Both the stored and the raw operation must match, each ignoring case. For example,
        ''' "ReplaceDocument" with "Replace" matches, but "ReplaceDocument" with "append" matches
        ''' neither operation.
        ''' </summary>
        Private Shared Function IsOperation(leaf As EctdStoredLeaf, storedValue As String, rawValue As String) As Boolean
            Return String.Equals(leaf.Operation, storedValue, StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(leaf.OperationRaw, rawValue, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Two values that are both plain digit strings (no sign or spaces) are compared as
        ''' numbers; anything else is compared ordinally, with null as empty. For example, "9"
        ''' against "0010" gives 9 &lt; 10, although ordinally "9" sorts after "0010".
        ''' </summary>
        Private Shared Function CompareSequenceNumbers(first As String, second As String) As Integer
            Dim firstValue As Integer
            Dim secondValue As Integer
            If Integer.TryParse(first, NumberStyles.None, CultureInfo.InvariantCulture, firstValue) AndAlso
               Integer.TryParse(second, NumberStyles.None, CultureInfo.InvariantCulture, secondValue) Then
                Return firstValue.CompareTo(secondValue)
            End If

            Return String.CompareOrdinal(If(first, String.Empty), If(second, String.Empty))
        End Function

        ''' <summary>
        ''' The path part ignores the kind of slash and its case, but the leaf ID stays
        ''' case-sensitive. For example, "M1\EU\a.xml" with "ID1" gives "m1/eu/a.xml#ID1".
        ''' </summary>
        Private Shared Function LeafIdentityKey(sourceXmlVirtualPath As String, leafId As String) As String
            Return If(sourceXmlVirtualPath, String.Empty).Replace("\"c, "/"c).ToLowerInvariant() & "#" & If(leafId, String.Empty)
        End Function

        ''' <summary>
        ''' Leaf findings point at the leaf's source XML unless a document path is passed in, as the
        ''' href and checksum checks do for missing or mismatched targets.
        ''' </summary>
        Private Shared Function LeafFinding(
            rule As EctdValidationRuleDefinition,
            leaf As EctdStoredLeaf,
            severity As EctdValidationSeverity,
            code As String,
            message As String,
            Optional relativePath As String = Nothing) As EctdValidationFinding
            Return CreateFinding(
                rule,
                severity,
                code,
                message,
                leaf.SequenceNumber,
                If(relativePath, leaf.SourceXmlRelativePath),
                leaf.LeafId)
        End Function

        ''' <summary>
        ''' The severity is passed in rather than taken from the rule, so a check can override the
        ''' rule's default. The rule ID and evidence are always attached.
        ''' </summary>
        Private Shared Function CreateFinding(
            rule As EctdValidationRuleDefinition,
            severity As EctdValidationSeverity,
            code As String,
            message As String,
            Optional sequenceNumber As String = Nothing,
            Optional relativePath As String = Nothing,
            Optional leafId As String = Nothing) As EctdValidationFinding
            Return New EctdValidationFinding(
                severity,
                rule.RuleId,
                code,
                message,
                rule.Evidence,
                sequenceNumber,
                relativePath,
                leafId)
        End Function

        ''' <summary>
        ''' Any integrity severity other than Warning or Error, including values added later,
        ''' becomes Information.
        ''' </summary>
        Private Shared Function MapSeverity(value As EctdFindingSeverity) As EctdValidationSeverity
            Select Case value
                Case EctdFindingSeverity.Warning
                    Return EctdValidationSeverity.Warning
                Case EctdFindingSeverity.Error
                    Return EctdValidationSeverity.Error
                Case Else
                    Return EctdValidationSeverity.Information
            End Select
        End Function

        ''' <summary>
        ''' The text is parsed ignoring case against the validation severity names, and the fallback
        ''' is returned when parsing fails.
        ''' </summary>
        Private Shared Function MapSeverity(value As String, fallback As EctdValidationSeverity) As EctdValidationSeverity
            Dim parsed As EctdValidationSeverity
            If [Enum].TryParse(value, True, parsed) Then Return parsed
            Return fallback
        End Function

        ''' <summary>
        ''' Throws when the integrity result describes a different project folder, import or source
        ''' revision. Each test is skipped when the value it depends on is blank.
        ''' </summary>
        Private Shared Sub ValidateIntegrityIdentity(snapshot As EctdProjectSnapshot, integrity As EctdProjectIntegrityResult)
            If Not String.IsNullOrWhiteSpace(snapshot.ProjectFolder) AndAlso
               Not String.IsNullOrWhiteSpace(integrity.ProjectFolder) Then
                ' Both folders are made full paths with their trailing separator removed, so
                ' "C:\p\" and "C:\p" compare as equal.
                Dim snapshotFolder As String = Path.TrimEndingDirectorySeparator(Path.GetFullPath(snapshot.ProjectFolder))
                Dim integrityFolder As String = Path.TrimEndingDirectorySeparator(Path.GetFullPath(integrity.ProjectFolder))
                If Not String.Equals(snapshotFolder, integrityFolder, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("The supplied integrity result belongs to a different eCTD project.")
                End If
            End If

            ' The import IDs must match exactly whenever the snapshot has one, so an integrity
            ' result with no import ID is rejected against a snapshot that has one.
            If Not String.IsNullOrWhiteSpace(snapshot.ImportId) AndAlso
               Not String.Equals(snapshot.ImportId, integrity.ImportId, StringComparison.Ordinal) Then
                Throw New InvalidDataException("The supplied integrity result belongs to a different eCTD import.")
            End If
            ' Slashes are normalized and case is ignored, so a stored revision path differs only
            ' when its actual text differs.
            If Not String.IsNullOrWhiteSpace(integrity.SourceStoredRelativePath) AndAlso
               Not String.Equals(
                   snapshot.SourceStoredRelativePath.Replace("\"c, "/"c),
                   integrity.SourceStoredRelativePath.Replace("\"c, "/"c),
                   StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("The eCTD source revision has changed. Reload the dossier before validation.")
            End If
        End Sub

    End Class

End Namespace
