' Routes one EU eCTD backbone criterion, given by its string id, to the check that evaluates it,
' and returns that check's outcome together with the findings it recorded. ValidatePrepared first
' turns away a session whose preserved source root is empty, or whose snapshot yields no ordered
' sequences, returning FailIncomplete with a single error finding. Otherwise one findings list is
' handed to the selected validator, which appends to it and returns an outcome. Every dispatched
' result then passes through ApplyCoverageIncomplete with the session's CoverageIncomplete flag,
' so that flag is applied in one place for all criteria.
Namespace Ectd.Validation

    Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

        ''' <summary>
        ''' Expects criterionId in the exact dotted form of the Case labels below, such as "7.1" or
        ''' "14.BP7". Matching is by string comparison, so a variant such as "07.1" selects no
        ''' check. The session and operationContext reach the chosen validator unchanged, so this
        ''' method adds nothing to them.
        ''' </summary>
        Private Shared Function ValidatePrepared(
            criterionId As String,
            session As ValidationSession,
            operationContext As DossierOperationContext
        ) As EctdEuVc82AssetValidationResult
            ' One list is shared by the guard paths and by whichever validator runs. Validators
            ' append to it rather than returning their own list, and this same instance ends up in
            ' the returned result.
            Dim findings As New List(Of EctdEuVc82AssetFinding)()

            ' This test runs before the sequence test, so a session missing both its source root
            ' and its sequences reports only SOURCE_UNAVAILABLE. An empty root counts as
            ' unavailable whatever the snapshot holds.
            If session.StoredRoot.Length = 0 Then
                findings.Add(
                    New EctdEuVc82AssetFinding(
                        EctdValidationSeverity.Error,
                        CodeFor(criterionId, "SOURCE_UNAVAILABLE"),
                        "The preserved source root is unavailable for the EU Validation Criteria backbone check.",
                        String.Empty,
                        String.Empty,
                        Nothing
                    )
                )
                ' Early returns bypass both the dispatch and ApplyCoverageIncomplete, so this
                ' FailIncomplete result goes back exactly as built, with its one finding.
                Return New EctdEuVc82AssetValidationResult(EctdEuVc82AssetOutcome.FailIncomplete, findings)
            End If

            ' Any stops at the first element OrderedSequences yields, so this guard tests only for
            ' emptiness. Like the guard above, it returns FailIncomplete without running any
            ' criterion check.
            If Not OrderedSequences(session.Snapshot).Any() Then
                findings.Add(
                    New EctdEuVc82AssetFinding(
                        EctdValidationSeverity.Error,
                        CodeFor(criterionId, "SEQUENCES_MISSING"),
                        "The imported EU eCTD snapshot contains no sequences to evaluate.",
                        String.Empty,
                        String.Empty,
                        Nothing
                    )
                )
                Return New EctdEuVc82AssetValidationResult(EctdEuVc82AssetOutcome.FailIncomplete, findings)
            End If

            ' Stays unassigned when criterionId matches no Case. It then keeps the enum's default
            ' zero value, and the findings list is still empty when the result is built.
            Dim outcome As EctdEuVc82AssetOutcome
            Select Case criterionId
                Case "7.1"
                    ' The placement, filename and well-formedness checks are shared across
                    ' criterion groups. The 7.x cases pass IndexXmlPath, the 8.x cases
                    ' IndexChecksumPath and the 9.x cases RegionalXmlPath, so a change to one of
                    ' these helpers affects every group that calls it.
                    outcome = ValidatePlacement(session, criterionId, IndexXmlPath, findings, operationContext)
                Case "7.2"
                    outcome = ValidateFilename(session, criterionId, IndexXmlPath, findings, operationContext)
                Case "7.3"
                    outcome = ValidateWellFormed(session, criterionId, IndexXmlPath, findings, operationContext)
                Case "7.4"
                    ' One DTD conformance check serves both 7.4, with False, and 9.4, with True.
                    ' That flag, not a path argument, is what separates the two calls.
                    outcome = ValidateDtdConformance(session, criterionId, False, findings, operationContext)
                Case "7.5"
                    ' ValidateXmlReference takes the document path and the expected identifier.
                    ' The DTD system-id cases, 7.5 and 9.5, pass False as the final flag, and the
                    ' stylesheet href cases, 7.6 and 9.6, pass True.
                    outcome = ValidateXmlReference(session, criterionId, IndexXmlPath, IchDtdSystemId, False, findings, operationContext)
                Case "7.6"
                    outcome = ValidateXmlReference(session, criterionId, IndexXmlPath, IchStylesheetHref, True, findings, operationContext)
                Case "8.1"
                    outcome = ValidatePlacement(session, criterionId, IndexChecksumPath, findings, operationContext)
                Case "8.2"
                    outcome = ValidateFilename(session, criterionId, IndexChecksumPath, findings, operationContext)
                Case "8.3"
                    outcome = ValidateIndexChecksum(session, criterionId, findings, operationContext)
                Case "9.1"
                    outcome = ValidatePlacement(session, criterionId, RegionalXmlPath, findings, operationContext)
                Case "9.2"
                    outcome = ValidateFilename(session, criterionId, RegionalXmlPath, findings, operationContext)
                Case "9.3"
                    outcome = ValidateWellFormed(session, criterionId, RegionalXmlPath, findings, operationContext)
                Case "9.4"
                    outcome = ValidateDtdConformance(session, criterionId, True, findings, operationContext)
                Case "9.5"
                    outcome = ValidateXmlReference(session, criterionId, RegionalXmlPath, RegionalDtdSystemId, False, findings, operationContext)
                Case "9.6"
                    outcome = ValidateXmlReference(session, criterionId, RegionalXmlPath, RegionalStylesheetHref, True, findings, operationContext)
                Case "9.7"
                    outcome = ValidateUuidShape(session, criterionId, findings, operationContext)
                Case "9.8"
                    outcome = ValidateUuidLifecycle(session, criterionId, findings, operationContext)
                Case "9.9"
                    outcome = ValidateUuidEnvelopeConsistency(session, criterionId, findings, operationContext)
                Case "10.1"
                    outcome = ValidateLowestLevelHeadings(session, criterionId, findings, operationContext)
                Case "11.1"
                    outcome = ValidateLeafChecksumTypes(session, criterionId, findings, operationContext)
                Case "11.2"
                    outcome = ValidateLeafChecksums(session, criterionId, findings, operationContext)
                Case "11.3"
                    outcome = ValidateLeafTitles(session, criterionId, findings, operationContext)
                Case "11.4"
                    outcome = ValidateRequiredLeafHrefs(session, criterionId, findings, operationContext)
                Case "11.5"
                    outcome = ValidateDeleteLeafHrefs(session, criterionId, findings, operationContext)
                Case "11.6"
                    outcome = ValidateLeafHrefTargets(session, criterionId, findings, operationContext)
                Case "11.7"
                    outcome = ValidateRequiredModifiedFiles(session, criterionId, findings, operationContext)
                Case "11.8"
                    outcome = ValidateNewLeafModifiedFiles(session, criterionId, findings, operationContext)
                Case "11.9"
                    ' 11.9 and 11.BP1 share ValidateModifiedTargetHistory and differ only in the
                    ' flag, False here and True for 11.BP1. Each call also receives its own
                    ' criterionId.
                    outcome = ValidateModifiedTargetHistory(session, criterionId, False, findings, operationContext)
                Case "11.10"
                    outcome = ValidateSameCtdSection(session, criterionId, findings, operationContext)
                Case "11.11"
                    outcome = ValidateUniqueLeafIds(session, criterionId, findings, operationContext)
                Case "11.12"
                    outcome = ValidateSingleReplacementOrDeletion(session, criterionId, findings, operationContext)
                Case "11.BP1"
                    outcome = ValidateModifiedTargetHistory(session, criterionId, True, findings, operationContext)
                Case "11.BP2"
                    outcome = ValidateNodeExtensionOrM32ASection(session, criterionId, findings, operationContext)
                Case "11.BP3"
                    outcome = ValidateIchAttributeBoundaries(session, criterionId, findings, operationContext)
                Case "12.1"
                    outcome = ValidateNodeExtensionTitles(session, criterionId, findings, operationContext)
                Case "13.1"
                    outcome = ValidateSequenceFolderNames(session, criterionId, findings, operationContext)
                Case "13.2"
                    outcome = ValidateSequenceNumberReuse(session, criterionId, findings, operationContext)
                Case "13.3"
                    outcome = ValidateEnvelopeSequenceNumbers(session, criterionId, findings, operationContext)
                Case "14.1"
                    outcome = ValidateCentralisedEnvelope(session, criterionId, findings, operationContext)
                Case "14.2"
                    outcome = ValidateMultiCountryProcedureEnvelopes(session, criterionId, findings, operationContext)
                Case "14.3"
                    outcome = ValidateNationalEnvelope(session, criterionId, findings, operationContext)
                Case "14.4"
                    outcome = ValidateCepEnvelope(session, criterionId, findings, operationContext)
                Case "14.5"
                    ' 14.5 and 14.BP3 likewise share one routine, with False here and True for
                    ' 14.BP3.
                    outcome = ValidateContentCountryEnvelopes(session, criterionId, False, findings, operationContext)
                Case "14.6"
                    outcome = ValidateInitialRelatedSequences(session, criterionId, findings, operationContext)
                Case "14.7"
                    outcome = ValidateLifecycleRelatedSequences(session, criterionId, findings, operationContext)
                Case "14.8"
                    outcome = ValidateInitialMaaInn(session, criterionId, findings, operationContext)
                Case "14.9"
                    outcome = ValidateEdqmProcedure(session, criterionId, findings, operationContext)
                Case "14.BP3"
                    outcome = ValidateContentCountryEnvelopes(session, criterionId, True, findings, operationContext)
                Case "14.BP4"
                    outcome = ValidateSubmissionNumberRequired(session, criterionId, findings, operationContext)
                Case "14.BP5"
                    outcome = ValidateSubmissionNumberProhibited(session, criterionId, findings, operationContext)
                Case "14.BP6"
                    outcome = ValidateProcedureTrackingNumbers(session, criterionId, findings, operationContext)
                Case "14.BP7"
                    ' The mode string and its permitted submission types are given inline.
                    ' Grouping accepts five types, from var-type1a through extension, while
                    ' worksharing at 14.BP8 accepts three. A new array is built on each call, so
                    ' changing the accepted types means editing these literals.
                    outcome = ValidateSubmissionModeTypes(session, criterionId, "grouping", New String() {"var-type1a", "var-type1ain", "var-type1b", "var-type2", "extension"}, findings, operationContext)
                Case "14.BP8"
                    outcome = ValidateSubmissionModeTypes(session, criterionId, "worksharing", New String() {"var-type1b", "var-type2", "psusa"}, findings, operationContext)
                Case "15.BP1.1"
                    ' Flag pairs continue through the file-level checks: True for 15.BP1.1 and
                    ' False for 15.BP2.1; False for 15.4 and 15.6 and True for 15.5 and 15.7;
                    ' False for 15.BP1 and True for 15.BP6; and False for 16.1 and True for
                    ' 16.BP1.
                    outcome = ValidateAcceptableFileFormats(session, criterionId, True, findings, operationContext)
                Case "15.BP2.1"
                    outcome = ValidateAcceptableFileFormats(session, criterionId, False, findings, operationContext)
                Case "15.3"
                    outcome = ValidatePathLengths(session, criterionId, findings, operationContext)
                Case "15.4"
                    outcome = ValidateEntryNameLengths(session, criterionId, False, findings, operationContext)
                Case "15.5"
                    outcome = ValidateEntryNameLengths(session, criterionId, True, findings, operationContext)
                Case "15.6"
                    outcome = ValidateEntryNameCharacters(session, criterionId, False, findings, operationContext)
                Case "15.7"
                    outcome = ValidateEntryNameCharacters(session, criterionId, True, findings, operationContext)
                Case "15.8"
                    outcome = ValidateUnreferencedModuleFiles(session, criterionId, findings, operationContext)
                Case "15.9"
                    outcome = ValidateSequenceRootFiles(session, criterionId, findings, operationContext)
                Case "15.10"
                    outcome = ValidateEmptyFolders(session, criterionId, findings, operationContext)
                Case "15.11"
                    outcome = ValidateTrackingTables(session, criterionId, False, findings, operationContext)
                Case "15.12"
                    outcome = ValidateTrackingTables(session, criterionId, True, findings, operationContext)
                Case "15.BP1"
                    outcome = ValidateIndividualFileSizes(session, criterionId, False, findings, operationContext)
                Case "15.BP2", "15.BP3"
                    ' Two ids share this Case, and the flag is computed from the id. As a result
                    ' 15.BP2 passes False and 15.BP3 passes True to the same routine.
                    outcome = ValidateRecommendedPhysicalNames(session, criterionId, (criterionId = "15.BP3"), findings, operationContext)
                Case "15.BP4"
                    outcome = ValidateCountryScopedHref(session, criterionId, False, findings, operationContext)
                Case "15.BP5"
                    outcome = ValidateCountryScopedHref(session, criterionId, True, findings, operationContext)
                Case "15.BP6"
                    outcome = ValidateIndividualFileSizes(session, criterionId, True, findings, operationContext)
                Case "16.1"
                    outcome = ValidatePdfVersions(session, criterionId, False, findings, operationContext)
                Case "16.2"
                    outcome = ValidatePdfOpenSecurity(session, criterionId, findings, operationContext)
                Case "16.3", "16.4"
                    ' 16.3 and 16.4 reach the same call, and their arguments differ only in
                    ' criterionId, so any difference between the two criteria lies inside
                    ' ValidatePdfPermissions. The same holds for the 16.6/16.7, 16.BP2/16.BP3 and
                    ' 16.BP8/16.BP9 pairs below.
                    outcome = ValidatePdfPermissions(session, criterionId, findings, operationContext)
                Case "16.5"
                    outcome = ValidatePdfConformance(session, criterionId, findings, operationContext)
                Case "16.6", "16.7"
                    outcome = ValidatePdfFormAttachments(session, criterionId, findings, operationContext)
                Case "16.BP1"
                    outcome = ValidatePdfVersions(session, criterionId, True, findings, operationContext)
                Case "16.BP2", "16.BP3"
                    outcome = ValidatePdfLinkTargets(session, criterionId, findings, operationContext)
                Case "16.BP4"
                    outcome = ValidatePdfLinkZoom(session, criterionId, findings, operationContext)
                Case "16.BP5"
                    outcome = ValidatePdfLinearization(session, criterionId, findings, operationContext)
                Case "16.BP6"
                    outcome = ValidatePdfInitialView(session, criterionId, findings, operationContext)
                Case "16.BP7"
                    outcome = ValidatePdfRelativeLinks(session, criterionId, findings, operationContext)
                Case "16.BP8", "16.BP9"
                    outcome = ValidatePdfBookmarkPane(session, criterionId, findings, operationContext)
                Case "16.BP10"
                    outcome = ValidatePdfExternalLinkSyntax(session, criterionId, findings, operationContext)
                Case "16.BP11"
                    outcome = ValidateCentralisedProductInformationMetadata(session, criterionId, findings, operationContext)
            End Select

            ' Only dispatched criteria reach this line. The result wraps the chosen outcome and
            ' the shared findings, and ApplyCoverageIncomplete receives it with the criterion id
            ' and the session's CoverageIncomplete flag. Whatever that call returns is what the
            ' caller gets.
            Return ApplyCoverageIncomplete(criterionId, New EctdEuVc82AssetValidationResult(outcome, findings), session.CoverageIncomplete)
        End Function

    End Class

End Namespace
