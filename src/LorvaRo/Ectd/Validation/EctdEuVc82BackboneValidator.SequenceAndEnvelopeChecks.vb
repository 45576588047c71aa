' Runs backbone criteria over every stored sequence of a session snapshot: lifecycle targets in
' extended sections, ICH attribute boundaries, node-extension titles, sequence folder names and
' their reuse, envelope sequence numbers, and the envelope shape each procedure type requires.
' Each validator walks OrderedSequences, checks cancellation through the operation context and
' appends findings to the shared collection it is given. Each one also tracks a failure flag, an
' unavailable flag and, where needed, an evaluated flag, and reduces them to one outcome through
' CombinedOutcome or PartialCriterionOutcome. Criteria that the import alone cannot settle add a
' partial lifecycle finding and force unavailable to True, so their outcome is never fully
' definitive.
Imports System.Text.RegularExpressions

Imports LorvaRo.Ectd.Diagnostics

Namespace Ectd.Validation

Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

    ''' <summary>
    ''' Checks that each replace, delete or append leaf inside a node-extension or module 3.2.A
    ''' targets a leaf in the same kind of area with the same section key. It resolves the targeted
    ''' leaf through an identity index built over the loaded leaves. When any such operation is
    ''' evaluated, it always adds a partial finding and marks the criterion unavailable.
    ''' </summary>
    Private Shared Function ValidateNodeExtensionOrM32ASection(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim unavailable As Boolean
        ' Leaves are loaded once for all sequences, and SequenceLeaves later filters them per
        ' sequence. The identity index is therefore built over every loaded leaf, not only those
        ' of the sequence being checked.
        Dim leaves As List(Of RawLeaf) =
            LoadAllContentLeaves(
                session,
                criterionId,
                "node-extension and module 3.2.A lifecycle targets",
                findings,
                operationContext,
                unavailable)
        Dim leafIndex As IReadOnlyDictionary(Of String, List(Of RawLeaf)) =
            BuildLeafIdentityIndex(leaves, operationContext)
        Dim operationFailure As Boolean
        Dim evaluatedOperation As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)

            For Each leaf As RawLeaf In SequenceLeaves(leaves, sequence)

                operationContext.ThrowIfCancellationRequested()

                ' Leaves with other operations, and leaves outside both extended areas, are
                ' skipped without setting evaluatedOperation, so they never trigger the partial
                ' finding below.
                If Not IsOperation(leaf, "replace", "delete", "append") OrElse
                   (Not leaf.IsWithinNodeExtension AndAlso Not leaf.IsWithinModule32A) Then
                    Continue For
                End If

                ' This flag is set before the modified-file check, so an in-scope operation with a
                ' blank modified file still counts as evaluated even though it can yield no
                ' mismatch.
                evaluatedOperation = True
                If String.IsNullOrWhiteSpace(leaf.ModifiedFile) Then
                    Continue For
                End If

                Dim modifiedLeaf As RawLeaf = Nothing
                Dim failureKind As String = String.Empty
                ' If the target cannot be resolved, the criterion becomes unavailable rather than
                ' failed, because no mismatch can be proven.
                If Not TryResolveModifiedLeaf(leaf, leafIndex, modifiedLeaf, failureKind) Then

                    unavailable = True
                    Continue For
                End If

                ' The If picks which area the target must share: a node-extension leaf needs a
                ' node-extension target, and otherwise a module 3.2.A target. For example, a
                ' node-extension leaf whose target lies only in module 3.2.A is reported. An empty
                ' section key on either side is also reported, since the keys cannot be compared.
                If Not If(leaf.IsWithinNodeExtension,
                          modifiedLeaf.IsWithinNodeExtension,
                          modifiedLeaf.IsWithinModule32A) OrElse
                   leaf.SectionKey.Length = 0 OrElse
                   modifiedLeaf.SectionKey.Length = 0 Then

                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "EXTENDED_SECTION_MISMATCH",
                        "The lifecycle operation does not target the same node-extension or module 3.2.A attribute-defined section.",
                        sequence,
                        leaf,
                        EctdValidationSeverity.Warning))
                    operationFailure = True
                    Continue For
                End If

                ' Section keys are compared ordinally, so keys that differ only in letter case are
                ' still reported as a mismatch.
                If Not String.Equals(leaf.SectionKey, modifiedLeaf.SectionKey, StringComparison.Ordinal) Then
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "EXTENDED_SECTION_MISMATCH",
                        "The lifecycle operation does not target the same node-extension or module 3.2.A attribute-defined section.",
                        sequence,
                        leaf,
                        EctdValidationSeverity.Warning))
                    operationFailure = True
                End If
            Next
        Next

        ' Only definite mismatches are detected here, so any evaluated operation leaves the
        ' criterion partial and unavailable.
        If evaluatedOperation Then
            AddPartialLifecycleFinding(
                criterionId,
                "EXTENDED_SECTION_SEMANTICS_PARTIAL",
                "Definite extended-section mismatches were checked; complete node-extension and historical attribute semantics require pinned transition context.",
                findings)
            unavailable = True
        End If

        Return PartialCriterionOutcome(operationFailure, unavailable, evaluatedOperation)
    End Function

    ''' <summary>
    ''' Reports each whitespace or hyphen boundary defect that the XML inspection found on ICH
    ''' attributes in the index backbone. It records one warning per violation.
    ''' </summary>
    Private Shared Function ValidateIchAttributeBoundaries(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim unavailable As Boolean
        Dim failure As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)

            operationContext.ThrowIfCancellationRequested()
            ' InspectXml returns Nothing when the index backbone cannot be inspected. That
            ' sequence gets an informational finding, is marked unavailable and is skipped.
            Dim inspection As XmlInspection = InspectXml(session, sequence, IndexXmlPath, operationContext)
            If inspection Is Nothing Then
                findings.Add(CreateFinding(
                    criterionId,
                    "SOURCE_UNREADABLE",
                    "The preserved ICH backbone could not be inspected safely for reusable-section attributes.",
                    sequence,
                    RelativePath(sequence, IndexXmlPath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            For Each violation As RawAttributeViolation In inspection.IchAttributeBoundaryViolations
                operationContext.ThrowIfCancellationRequested()
                findings.Add(CreateFinding(
                    criterionId,
                    "ICH_ATTRIBUTE_BOUNDARY",
                    "ICH attribute '" & violation.AttributeName & "' starts or ends with whitespace or a hyphen at " & violation.ElementPath & ".",
                    sequence,
                    RelativePath(sequence, IndexXmlPath),
                    EctdValidationSeverity.Warning))
                failure = True
            Next
        Next

        ' This partial finding is added unconditionally, even for an empty snapshot. The outcome
        ' is therefore always unavailable and is always reported as evaluated.
        AddPartialLifecycleFinding(
            criterionId,
            "ICH_ATTRIBUTE_CATALOG_PARTIAL",
            "Boundary defects on available unqualified ICH section attributes were checked; a pinned exhaustive reusable-attribute catalog is still required.",
            findings)
        unavailable = True

        Return PartialCriterionOutcome(failure, unavailable, True)
    End Function

    ''' <summary>
    ''' Reports node-extension title paths that the content inspections flagged as empty, each as an
    ''' error. ContentInspections receives the findings and the unavailable flag, so sequences whose
    ''' content cannot be inspected are handled there.
    ''' </summary>
    Private Shared Function ValidateNodeExtensionTitles(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)

            For Each inspection As XmlInspection In ContentInspections(
                    session,
                    sequence,
                    criterionId,
                    "node-extension titles",
                    findings,
                    operationContext,
                    unavailable)

                ' Each flagged path gives its own error finding, located at the inspected file's
                ' expected path rather than at the index.
                For Each missingTitlePath As String In inspection.EmptyNodeExtensionTitlePaths
                    operationContext.ThrowIfCancellationRequested()
                    findings.Add(CreateFinding(
                        criterionId,
                        "NODE_EXTENSION_TITLE_EMPTY",
                        "Every node-extension must contain exactly one non-empty direct title element: " & missingTitlePath & ".",
                        sequence,
                        RelativePath(sequence, inspection.ExpectedPath),
                        EctdValidationSeverity.Error))
                    failure = True
                Next
            Next
        Next

        ' CombinedOutcome takes no evaluated flag, unlike the partial criteria in this class.
        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' Checks each physical sequence folder name against PhysicalSequenceExpression. A name that
    ''' cannot be determined is reported as informational and marks the criterion unavailable, not
    ''' failed.
    ''' </summary>
    Private Shared Function ValidateSequenceFolderNames(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)

            operationContext.ThrowIfCancellationRequested()
            ' An empty string from SequenceFolderName means the name could not be determined.
            Dim folderName As String = SequenceFolderName(session, sequence)
            If folderName.Length = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "SEQUENCE_FOLDER_UNAVAILABLE",
                    "The physical sequence folder name could not be determined safely.",
                    sequence,
                    NormalizeRelativePath(sequence.SourceRootRelativePath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            ' The finding's wording gives the expected form of four ASCII digits, and it points at
            ' the normalized source root path of the sequence.
            If Not PhysicalSequenceExpression.IsMatch(folderName) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "SEQUENCE_FOLDER_INVALID",
                    "The sequence folder name must contain exactly four ASCII digits from 0000 through 9999.",
                    sequence,
                    NormalizeRelativePath(sequence.SourceRootRelativePath),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' Groups sequences by physical folder name and reports every member of each group with two or
    ''' more entries. Because sequences outside the import cannot be seen, any non-empty snapshot
    ''' also gets a partial finding.
    ''' </summary>
    Private Shared Function ValidateSequenceNumberReuse(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim unavailable As Boolean
        Dim failure As Boolean
        ' Grouping is ordinal on the raw folder string, so "1" and "0001" fall into separate
        ' groups even though they denote the same number.
        Dim sequencesByFolder As New Dictionary(Of String, List(Of EctdStoredSequence))(StringComparer.Ordinal)

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            operationContext.ThrowIfCancellationRequested()
            Dim folderName As String = SequenceFolderName(session, sequence)
            ' No finding is raised here for an undeterminable name; this check only marks the
            ' criterion unavailable.
            If folderName.Length = 0 Then
                unavailable = True
                Continue For
            End If

            Dim values As List(Of EctdStoredSequence) = Nothing
            If Not sequencesByFolder.TryGetValue(folderName, values) Then
                values = New List(Of EctdStoredSequence)
                sequencesByFolder.Add(folderName, values)
            End If

            values.Add(sequence)
        Next

        For Each folderGroup As KeyValuePair(Of String, List(Of EctdStoredSequence)) In sequencesByFolder
            operationContext.ThrowIfCancellationRequested()
            ' Every sequence in a reused group gets its own error. For example, three sequences
            ' all in folder "0003" produce three findings, while failure is set once.
            If folderGroup.Value.Count >= 2 Then

                For Each sequence As EctdStoredSequence In folderGroup.Value
                    operationContext.ThrowIfCancellationRequested()
                    findings.Add(CreateFinding(
                        criterionId,
                        "SEQUENCE_NUMBER_REUSED",
                        "Sequence folder number '" & folderGroup.Key & "' occurs more than once in the available application history.",
                        sequence,
                        NormalizeRelativePath(sequence.SourceRootRelativePath),
                        EctdValidationSeverity.Error))
                Next

                failure = True
            End If
        Next

        ' With no sequences, both the partial finding and the evaluated flag are left out, so an
        ' empty snapshot counts as neither evaluated nor unavailable here.
        If session.Snapshot.Sequences.Count > 0 Then
            AddPartialLifecycleFinding(
                criterionId,
                "SUBMITTED_HISTORY_PARTIAL",
                "Sequence-number reuse was checked in the available import, but prior submitted sequences outside that import cannot be excluded.",
                findings)
            unavailable = True
        End If

        Return PartialCriterionOutcome(
            failure,
            unavailable,
            session.Snapshot.Sequences.Count > 0)
    End Function

    ''' <summary>
    ''' Compares the sequence values in each envelope of the EU regional backbone with the physical
    ''' folder name. A missing regional backbone gives an informational finding, and an
    ''' undeterminable folder name marks the criterion unavailable without a finding.
    ''' </summary>
    Private Shared Function ValidateEnvelopeSequenceNumbers(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)

            operationContext.ThrowIfCancellationRequested()
            Dim inspection As XmlInspection =
                InspectXml(session, sequence, RegionalXmlPath, operationContext)
            If inspection Is Nothing Then
                findings.Add(CreateFinding(
                    criterionId,
                    "SOURCE_UNREADABLE",
                    "The preserved EU regional backbone could not be inspected safely for envelope sequence numbers.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            ' The folder name is resolved only after the regional XML is inspected, so an
            ' unreadable backbone is reported even when the folder name is also unknown.
            Dim folderName As String = SequenceFolderName(session, sequence)
            If folderName.Length = 0 Then
                unavailable = True
                Continue For
            End If

            ' A backbone with no envelope sequence values gives a single error, and the
            ' per-envelope comparison is skipped for that sequence.
            If inspection.EnvelopeSequenceValues.Count = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "ENVELOPE_SEQUENCE_MISSING",
                    "The regional backbone contains no envelope sequence value.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Error))
                failure = True
                Continue For
            End If

            ' Each envelope must carry exactly one value that matches the folder ordinally. For
            ' folder "0002", the list ["0002","0003"] fails on its count and ["2"] fails on the
            ' string comparison. A bad envelope gives one finding each.
            For Each envelopeValues As IReadOnlyList(Of String) In inspection.EnvelopeSequenceValues
                operationContext.ThrowIfCancellationRequested()
                If envelopeValues.Count <> 1 OrElse
                   Not String.Equals(envelopeValues(0), folderName, StringComparison.Ordinal) Then

                    findings.Add(CreateFinding(
                        criterionId,
                        "ENVELOPE_SEQUENCE_MISMATCH",
                        "Every envelope must contain exactly one sequence value matching folder '" & folderName & "'.",
                        sequence,
                        RelativePath(sequence, RegionalXmlPath),
                        EctdValidationSeverity.Error))
                    failure = True
                End If
            Next
        Next

        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' Requires a non-CEP centralised procedure to use exactly one envelope, with country "ema".
    ''' RegionalEnvelopeInspection receives the findings and the unavailable flag, and returns
    ''' Nothing when the sequence must be skipped.
    ''' </summary>
    Private Shared Function ValidateCentralisedEnvelope(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            Dim inspection As XmlInspection =
                RegionalEnvelopeInspection(
                    session,
                    sequence,
                    criterionId,
                    findings,
                    operationContext,
                    unavailable)
            If inspection Is Nothing Then
                Continue For
            End If

            ' The Boolean arguments are positional switches of InspectEnvelopeShape. This check
            ' and the CEP check set the third switch, and every envelope check here except the CEP
            ' check sets the fifth.
            InspectEnvelopeShape(
                inspection,
                sequence,
                criterionId,
                findings,
                unavailable,
                False,
                False,
                True,
                False,
                True)

            ' Selects envelopes whose single procedure type is "centralised" and whose single
            ' submission type is non-empty and not "cep". CEP envelopes are left to
            ' ValidateCepEnvelope.
            Dim centralisedProcedureEnvelopes As List(Of RawEnvelope) =
                inspection.Envelopes.Where(
                    Function(item)
                        Dim submissionType As String = SingleEnvelopeValue(item.SubmissionTypes)
                        Return HasSingleEnvelopeValue(item.ProcedureTypes, "centralised") AndAlso
                               submissionType.Length > 0 AndAlso
                               Not String.Equals(submissionType, "cep", StringComparison.Ordinal)
                    End Function).ToList()

            ' A sequence with no matching envelope is not evaluated for this criterion.
            If centralisedProcedureEnvelopes.Count = 0 Then
                Continue For
            End If

            evaluated = True
            ' The sequence fails when it has more than one envelope overall, even if the
            ' centralised one names "ema". For example, a centralised "ema" envelope next to a
            ' "de" envelope is reported.
            If inspection.Envelopes.Count <> 1 OrElse
               centralisedProcedureEnvelopes.Count <> 1 OrElse
               Not String.Equals(centralisedProcedureEnvelopes(0).Country, "ema", StringComparison.Ordinal) Then

                findings.Add(CreateFinding(
                    criterionId,
                    "CENTRALISED_ENVELOPE_INVALID",
                    "A non-CEP centralised procedure must contain exactly one envelope with country 'ema'.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' Requires mutual-recognition and decentralised procedures to use only country-specific
    ''' envelopes. A sequence qualifies when any envelope's single procedure type is one of those
    ''' two.
    ''' </summary>
    Private Shared Function ValidateMultiCountryProcedureEnvelopes(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            Dim inspection As XmlInspection =
                RegionalEnvelopeInspection(
                    session,
                    sequence,
                    criterionId,
                    findings,
                    operationContext,
                    unavailable)
            If inspection Is Nothing Then
                Continue For
            End If

            InspectEnvelopeShape(
                inspection,
                sequence,
                criterionId,
                findings,
                unavailable,
                False,
                False,
                False,
                False,
                True)

            If Not inspection.Envelopes.Any(
                    Function(item)
                        Dim procedureType As String = SingleEnvelopeValue(item.ProcedureTypes)
                        Return procedureType = "mutual-recognition" OrElse
                               procedureType = "decentralised"
                    End Function) Then
                Continue For
            End If

            evaluated = True
            ' The sequence passes only when no envelope has a country outside the country-specific
            ' set. For example, envelopes for "de" and "ema" fail because of "ema".
            If inspection.Envelopes.Count <> 0 AndAlso
               Not inspection.Envelopes.Any(Function(item) Not IsCountrySpecificValue(item.Country)) Then
                Continue For
            End If

            ' One finding is raised per failing sequence, however many envelopes are not
            ' country-specific.
            findings.Add(CreateFinding(
                criterionId,
                "COUNTRY_ENVELOPES_INVALID",
                "Mutual-recognition and decentralised procedures require one or more country-specific envelopes; 'ema', 'common', and 'edqm' are not country-specific.",
                sequence,
                RelativePath(sequence, RegionalXmlPath),
                EctdValidationSeverity.Error))
            failure = True
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' Requires a national procedure to use exactly one envelope, and its country must be
    ''' country-specific.
    ''' </summary>
    Private Shared Function ValidateNationalEnvelope(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            Dim inspection As XmlInspection =
                RegionalEnvelopeInspection(
                    session,
                    sequence,
                    criterionId,
                    findings,
                    operationContext,
                    unavailable)
            If inspection Is Nothing Then
                Continue For
            End If

            InspectEnvelopeShape(
                inspection,
                sequence,
                criterionId,
                findings,
                unavailable,
                False,
                False,
                False,
                False,
                True)

            ' An envelope counts as national only when its procedure types hold the single value
            ' "national".
            Dim nationalEnvelopes As List(Of RawEnvelope) =
                inspection.Envelopes.Where(
                    Function(item) HasSingleEnvelopeValue(item.ProcedureTypes, "national")).ToList()

            If nationalEnvelopes.Count = 0 Then
                Continue For
            End If

            evaluated = True
            ' The sequence fails when there are extra envelopes of any kind, when more than one
            ' envelope is national, or when the national envelope's country is not
            ' country-specific, such as "common".
            If inspection.Envelopes.Count <> 1 OrElse
               nationalEnvelopes.Count <> 1 OrElse
               Not IsCountrySpecificValue(nationalEnvelopes(0).Country) Then

                findings.Add(CreateFinding(
                    criterionId,
                    "NATIONAL_ENVELOPE_INVALID",
                    "A national procedure must contain exactly one country-specific envelope; 'ema', 'common', and 'edqm' are not country-specific.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' Requires a CEP submission to use exactly one envelope, with country "edqm". Envelopes are
    ''' selected by submission type, not by procedure type.
    ''' </summary>
    Private Shared Function ValidateCepEnvelope(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            Dim inspection As XmlInspection =
                RegionalEnvelopeInspection(
                    session,
                    sequence,
                    criterionId,
                    findings,
                    operationContext,
                    unavailable)
            If inspection Is Nothing Then
                Continue For
            End If

            InspectEnvelopeShape(
                inspection,
                sequence,
                criterionId,
                findings,
                unavailable,
                False,
                False,
                True,
                False,
                False)

            Dim cepEnvelopes As List(Of RawEnvelope) =
                inspection.Envelopes.Where(
                    Function(item) HasSingleEnvelopeValue(item.SubmissionTypes, "cep")).ToList()

            If cepEnvelopes.Count = 0 Then
                Continue For
            End If

            evaluated = True
            ' The same single-envelope rule as the centralised check applies here, with "edqm" as
            ' the only accepted country, compared ordinally.
            If inspection.Envelopes.Count <> 1 OrElse
               cepEnvelopes.Count <> 1 OrElse
               Not String.Equals(cepEnvelopes(0).Country, "edqm", StringComparison.Ordinal) Then

                findings.Add(CreateFinding(
                    criterionId,
                    "CEP_ENVELOPE_INVALID",
                    "A CEP submission must contain exactly one envelope with country 'edqm'.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' Checks that each country scope used by in-scope content leaves has an envelope with the same
    ''' country. With includeDelete, it also counts delete leaves in extended areas and lowers the
    ''' severity to warning.
    ''' </summary>
    Private Shared Function ValidateContentCountryEnvelopes(
        session As ValidationSession,
        criterionId As String,
        includeDelete As Boolean,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim deleteLifecycle As Boolean = includeDelete
        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean
        ' The delete variant reports warnings rather than errors, because a waiver may apply that
        ' this code cannot judge.
        Dim severity As EctdValidationSeverity =
            If(deleteLifecycle,
               EctdValidationSeverity.Warning,
               EctdValidationSeverity.Error)

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            Dim inspection As XmlInspection =
                RegionalEnvelopeInspection(
                    session,
                    sequence,
                    criterionId,
                    findings,
                    operationContext,
                    unavailable)
            If inspection Is Nothing Then
                Continue For
            End If

            ' Append leaves count anywhere, replace leaves only inside module 3.2.A, and delete
            ' leaves only in the delete variant and inside an extended area. Scopes are
            ' deduplicated and sorted ordinally, so the order of findings is stable. For example,
            ' scopes "fr", "de" and "fr" become ["de","fr"].
            Dim requiredScopes As List(Of String) =
                inspection.Leaves.Where(Function(item)
                                            Return IsOperation(item, "append") OrElse
                                                   (item.IsWithinModule32A AndAlso
                                                    IsOperation(item, "replace")) OrElse
                                                   (deleteLifecycle AndAlso
                                                    IsOperation(item, "delete") AndAlso
                                                    (item.IsWithinNodeExtension OrElse
                                                     item.IsWithinModule32A))
                                        End Function).
                            Select(Function(item) item.CountryScopeCode).
                            Distinct(StringComparer.Ordinal).
                            OrderBy(Function(item) item, StringComparer.Ordinal).
                            ToList()
            ' A sequence whose in-scope leaves need no country scope is not evaluated.
            If requiredScopes.Count = 0 Then
                Continue For
            End If

            evaluated = True
            ' Envelope countries form an ordinal set, so each required scope must match a country
            ' exactly, including letter case.
            Dim envelopeCountries As HashSet(Of String) =
                New HashSet(Of String)(
                    inspection.Envelopes.Select(Function(item) item.Country),
                    StringComparer.Ordinal)

            For Each requiredScope As String In requiredScopes
                operationContext.ThrowIfCancellationRequested()
                ' Each scope with no matching envelope gives its own finding at the severity
                ' chosen above.
                If envelopeCountries.Contains(requiredScope) Then
                    Continue For
                End If

                findings.Add(CreateFinding(
                    criterionId,
                    "CONTENT_COUNTRY_ENVELOPE_MISSING",
                    "Country-specific content for '" & requiredScope & "' requires a matching EU envelope.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    severity))
                failure = True
            Next
        Next

        ' The waiver partial finding is added only in the delete variant and only after a missing
        ' envelope was found. A clean delete check therefore stays definitive.
        If deleteLifecycle AndAlso failure Then
            AddPartialLifecycleFinding(
                criterionId,
                "DELETE_COUNTRY_WAIVER_PARTIAL",
                "Missing delete-country envelopes were checked, but the official waiver for content that was previously attributed to a country in error requires a regulatory decision.",
                findings)
            unavailable = True
        End If

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

End Class

End Namespace
