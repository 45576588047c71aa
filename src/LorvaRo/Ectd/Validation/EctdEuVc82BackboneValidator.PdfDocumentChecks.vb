' Checks an eCTD dossier's sequences against fixed naming rules and a set of PDF rules, and
' records what it finds in a findings collection supplied by the caller. Each PDF check gets its
' document list from PdfDocuments and loops over it, checking for cancellation on each item. It
' reads fields that the document's Inspection has already computed rather than parsing the PDF
' again. Per-document findings are appended in iteration order, and a dossier-wide Information
' finding, with no sequence and an empty path, comes after the loop. Every function ends by
' passing three flags to PartialCriterionOutcome: violation or warning found, check only partial,
' and criterion applicable.
Imports System.IO
Imports System.Xml

Namespace Ectd.Validation
Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

    ''' <summary>
    ''' Works in one of two modes chosen by fileNames: file mode compares infrastructure file paths
    ''' with their recommended spelling, and folder mode compares directory path segments with fixed
    ''' folder lists. Deviations are Warnings, never Errors. Any sequence at all produces the
    ''' catalog-partial Information finding, because the lookups cover only fixed names.
    ''' </summary>
    Private Shared Function ValidateRecommendedPhysicalNames(
            session As ValidationSession,
            criterionId As String,
            fileNames As Boolean,
            findings As ICollection(Of EctdEuVc82AssetFinding),
            operationContext As DossierOperationContext
        ) As EctdEuVc82AssetOutcome
        Dim hasWarning = False
        Dim hasPartialCheck = False
        ' The folder sets use Ordinal comparison, so case counts: "M1" or "m1/EU" does not match
        ' and is reported as a deviation.
        Dim topLevelFolderLookup As New HashSet(Of String)(
            {"m1", "m2", "m3", "m4", "m5", "util"}, StringComparer.Ordinal)
        Dim module2SubfolderLookup As New HashSet(Of String)(
            {"22-intro", "23-qos", "24-nonclin-over", "25-clin-over",
             "26-nonclin-sum", "27-clin-sum"}, StringComparer.Ordinal)
        Dim euSubfolderLookup As New HashSet(Of String)(
            {"10-cover", "12-form", "13-pi", "14-expert", "15-specific",
             "16-environrisk", "17-orphan", "18-pharmacovigilance",
             "19-clinical-trials", "110-paediatrics", "responses",
             "additional-data"}, StringComparer.Ordinal)
        Dim utilSubfolderLookup As New HashSet(Of String)(
            {"dtd", "style"}, StringComparer.Ordinal)
        ' Keys ignore case but each value holds the canonical spelling, so a lookup also matches
        ' case variants. For example, "util/dtd/EU-LEAF.MOD" finds the key and returns
        ' "util/dtd/eu-leaf.mod", the ordinal comparison below differs, and a warning follows.
        ' Paths absent from the dictionary are never checked.
        Dim fixedFiles As New Dictionary(Of String, String)(
            StringComparer.OrdinalIgnoreCase) From {
            {IndexXmlPath, IndexXmlPath},
            {IndexChecksumPath, IndexChecksumPath},
            {RegionalXmlPath, RegionalXmlPath},
            {IchDtdSystemId, IchDtdSystemId},
            {RegionalDtdPath, RegionalDtdPath},
            {"util/dtd/eu-envelope.mod", "util/dtd/eu-envelope.mod"},
            {"util/dtd/eu-leaf.mod", "util/dtd/eu-leaf.mod"},
            {IchStylesheetHref, IchStylesheetHref},
            {"util/style/eu-regional.xsl", "util/style/eu-regional.xsl"}}

        ' hasPartialCheck is set once for each sequence whatever the findings are, so one sequence
        ' is enough to make the outcome partial and applicable.
        For Each seq In OrderedSequences(session.Snapshot)
            If fileNames Then
                For Each sequenceFile In session.SequenceFiles(seq)
                    operationContext.ThrowIfCancellationRequested()
                    Dim logicalPath = String.Empty
                    ' Files whose sequence-relative path cannot be worked out are skipped without
                    ' a finding.
                    If TrySequenceRelativePath(session, seq, sequenceFile,
                                               logicalPath) Then
                        Dim normalizedPath = NormalizeRelativePath(logicalPath)
                        Dim recommendedPath As String = Nothing
                        ' A hit that already equals its recommended spelling exactly is accepted;
                        ' only a case or spelling variant of a known fixed file is flagged.
                        If fixedFiles.TryGetValue(normalizedPath, recommendedPath) AndAlso
                                Not String.Equals(normalizedPath, recommendedPath, StringComparison.Ordinal) Then
                            findings.Add(CreateFinding(
                                criterionId,
                                "FIXED_FILE_NAME_DEVIATION",
                                $"The fixed infrastructure file name differs in case or spelling from the recommended eCTD name '{recommendedPath}'.",
                                seq,
                                RelativePath(seq, normalizedPath),
                                EctdValidationSeverity.Warning))
                            hasWarning = True
                        End If
                    End If
                Next
            Else
                For Each sequenceDirectory In session.SequenceDirectories(seq)
                    operationContext.ThrowIfCancellationRequested()
                    Dim logicalPath = String.Empty
                    If TrySequenceRelativePath(session, seq, sequenceDirectory,
                                               logicalPath) Then
                        Dim normalizedPath = NormalizeRelativePath(logicalPath)
                        ' Depth is the number of '/' segments, and only the listed shapes are
                        ' tested. "m3/32-body-data" and "m1/eu/12-form/x" match no branch and stay
                        ' accepted, while "docs" at top level or "m2/99-x" fails its lookup and is
                        ' flagged.
                        Dim parts = normalizedPath.Split("/"c)
                        Dim matchesFixedStructure As Boolean = True
                        If parts.Length = 1 Then
                            ' A single segment must be one of the six top-level folders.
                            matchesFixedStructure =
                                topLevelFolderLookup.Contains(parts(0))
                        ElseIf parts.Length = 2 AndAlso
                                parts(0) = "m1" Then
                            ' Under m1, the only second-level folder allowed is "eu".
                            matchesFixedStructure = parts(1) = "eu"
                        ElseIf parts.Length = 3 AndAlso
                                parts(0) = "m1" AndAlso
                                parts(1) = "eu" Then
                            ' Third-level folders under m1/eu must come from the EU regional list;
                            ' deeper levels are not checked.
                            matchesFixedStructure =
                                euSubfolderLookup.Contains(parts(2))
                        ElseIf parts.Length = 2 AndAlso
                                parts(0) = "m2" Then
                            matchesFixedStructure =
                                module2SubfolderLookup.Contains(parts(1))
                        ElseIf parts.Length = 2 AndAlso
                                parts(0) = "util" Then
                            matchesFixedStructure =
                                utilSubfolderLookup.Contains(parts(1))
                        End If
                        If Not matchesFixedStructure Then
                            findings.Add(CreateFinding(
                                criterionId,
                                "FOLDER_NAME_DEVIATION",
                                "The folder is outside the fixed EU or ICH directory names covered by the built-in recommendation catalog.",
                                seq,
                                RelativePath(seq, normalizedPath),
                                EctdValidationSeverity.Warning))
                            hasWarning = True
                        End If
                    End If
                Next
            End If
            hasPartialCheck = True
        Next
        ' Reports the limited scope once for the whole dossier, with null sequence and empty path,
        ' and words it for the mode that ran.
        If hasPartialCheck Then
            findings.Add(CreateFinding(
                criterionId,
                "RECOMMENDED_NAME_CATALOG_PARTIAL",
                If(fileNames,
                "Fixed infrastructure file names were checked; variable payload names, title context, rp/ap exceptions, and STF exclusions require the complete controlled naming catalog.",
                "Fixed top-level EU and ICH folders were checked; deeper variable CTD directory names require the complete controlled naming catalog."),
                Nothing,
                String.Empty,
                EctdValidationSeverity.Information))
        End If
        ' Passes hasPartialCheck as both the partial and the applicable flag, so a dossier with no
        ' sequences comes out as neither partial nor applicable.
        Return PartialCriterionOutcome(
            hasWarning,
            hasPartialCheck,
            hasPartialCheck)
    End Function

    ''' <summary>
    ''' recommendedOnly selects the rule. Recommended mode gives a Warning outside the 1.4–1.7
    ''' window; strict mode gives an Error for 1.3 or earlier. For example, 1.3 fails both modes,
    ''' 1.7 passes both, and 2.0 fails only recommended mode.
    ''' </summary>
    Private Shared Function ValidatePdfVersions(
            session As ValidationSession,
            criterionId As String,
            recommendedOnly As Boolean,
            findings As ICollection(Of EctdEuVc82AssetFinding),
            operationContext As DossierOperationContext
        ) As EctdEuVc82AssetOutcome
        Dim violationFound = False
        Dim hasPartialCheck = False
        Dim documents = PdfDocuments(
            session,
            criterionId,
            findings,
            operationContext,
            hasPartialCheck)
        For Each document In documents
            operationContext.ThrowIfCancellationRequested()
            ' Without an effective version nothing can be judged, so the document counts as
            ' incomplete and the range test is skipped.
            If Not document.Inspection.EffectiveVersion.HasValue Then
                AddPdfInspectionIncomplete(criterionId, document, findings)
                hasPartialCheck = True
                Continue For
            End If
            Dim version = document.Inspection.EffectiveVersion.Value
            ' Strict mode tests "not greater than 1.3" rather than "less than 1.4", so any value
            ' above 1.3 passes.
            Dim invalid = If(
                recommendedOnly,
                version < 1.4 OrElse version > 1.7,
                Not (version > 1.3))
            If Not invalid Then
                ' The version can be in range while the document still failed to open; it is then
                ' flagged incomplete and not treated as confirmed.
                If Not document.Inspection.Opened Then
                    AddPdfInspectionIncomplete(
                        criterionId,
                        document,
                        findings)
                    hasPartialCheck = True
                End If
                Continue For
            End If
            findings.Add(CreateFinding(
                criterionId,
                If(recommendedOnly,
                   "PDF_VERSION_NOT_RECOMMENDED",
                   "PDF_VERSION_TOO_OLD"),
                If(recommendedOnly,
                   "The PDF effective version is outside the recommended 1.4 through 1.7 range.",
                   "The PDF effective version is 1.3 or earlier."),
                document.Sequence,
                RelativePath(document.Sequence, document.RelativePath),
                If(recommendedOnly,
                   EctdValidationSeverity.Warning,
                   EctdValidationSeverity.Error)))
            violationFound = True
            ' A version violation is still reported for an unopened document, and the incomplete
            ' finding is added as well.
            If Not document.Inspection.Opened Then
                AddPdfInspectionIncomplete(criterionId, document, findings)
                hasPartialCheck = True
            End If
        Next
        ' The criterion applies whenever PdfDocuments returned at least one document, even if none
        ' could be judged.
        Return PartialCriterionOutcome(
            violationFound,
            hasPartialCheck,
            documents.Count > 0)
    End Function

    ''' <summary>
    ''' Looks only at PDFs that did not open. The order of tests decides the classification:
    ''' reaching the inspection boundary comes first, so a file that both hit the boundary and
    ''' needed credentials is reported as incomplete rather than as an Error.
    ''' </summary>
    Private Shared Function ValidatePdfOpenSecurity(
            session As ValidationSession,
            criterionId As String,
            findings As ICollection(Of EctdEuVc82AssetFinding),
            operationContext As DossierOperationContext
        ) As EctdEuVc82AssetOutcome
        Dim violationFound = False
        Dim hasPartialCheck = False
        Dim documents = PdfDocuments(
            session,
            criterionId,
            findings,
            operationContext,
            hasPartialCheck)
        For Each document In documents
            operationContext.ThrowIfCancellationRequested()
            If document.Inspection.Opened Then
                Continue For
            End If
            ' Hitting the inspection boundary leaves open security unknown, so this case is
            ' partial, not a violation.
            If document.Inspection.InspectionBoundaryReached Then
                AddPdfInspectionIncomplete(
                    criterionId,
                    document,
                    findings)
                hasPartialCheck = True
            ElseIf document.Inspection.OpenCredentialRequired Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_OPEN_SECURITY_PRESENT",
                    "The PDF cannot be opened without credentials and contains encryption evidence.",
                    document.Sequence,
                    RelativePath(document.Sequence, document.RelativePath),
                    EctdValidationSeverity.Error))
                violationFound = True
            Else
                ' A failure to open without a credential requirement or boundary gives no evidence
                ' about security either way.
                AddPdfInspectionIncomplete(
                    criterionId,
                    document,
                    findings)
                hasPartialCheck = True
            End If
        Next
        ' One dossier-wide note, added when at least one PDF opened, because opening without a
        ' password does not exclude other security mechanisms.
        If documents.Any(Function(item) item.Inspection.Opened) Then
            findings.Add(CreateFinding(
                criterionId,
                "PDF_OPEN_SECURITY_SCOPE_PARTIAL",
                "The PDFs opened without a password, but public-key, policy-server, and viewer-specific security semantics require external confirmation.",
                Nothing,
                String.Empty,
                EctdValidationSeverity.Information))
            hasPartialCheck = True
        End If
        Return PartialCriterionOutcome(
            violationFound,
            hasPartialCheck,
            documents.Count > 0)
    End Function

    ''' <summary>
    ''' The "16.4" criterion checks only EU form or cover PDFs, and every other criterion ID checks
    ''' only the remaining PDFs. Unencrypted files pass silently. Encrypted files have their
    ''' permission flags judged by EctdPdfPermissionPolicy.RestrictionViolation, which also receives
    ''' the section and the signature evidence.
    ''' </summary>
    Private Shared Function ValidatePdfPermissions(
            session As ValidationSession,
            criterionId As String,
            findings As ICollection(Of EctdEuVc82AssetFinding),
            operationContext As DossierOperationContext
        ) As EctdEuVc82AssetOutcome
        Dim formSection = criterionId = "16.4"
        Dim violationFound = False
        Dim hasPartialCheck = False
        Dim hasApplicableDocument = False
        Dim hasPermissionEvidence = False
        Dim documents = PdfDocuments(
            session,
            criterionId,
            findings,
            operationContext,
            hasPartialCheck)
        For Each document In documents
            operationContext.ThrowIfCancellationRequested()
            Dim isFormDocument = IsEuFormOrCoverPdf(
                document.RelativePath)
            ' Skips documents on the other side of the form/non-form split. For example, under
            ' "16.4" a non-form PDF gives True <> False and is skipped, and under any other ID a
            ' cover PDF is skipped.
            If formSection <> isFormDocument Then
                Continue For
            End If
            ' The exemption by path applies only outside the form section; form PDFs are always
            ' checked.
            If Not formSection AndAlso
                    IsGeneralPermissionExemptPdf(
                        document.RelativePath) Then
                Continue For
            End If
            ' A document counts toward applicability before inspection results are known, so an
            ' unopened applicable PDF still makes the criterion applicable.
            hasApplicableDocument = True
            If Not document.Inspection.Opened Then
                AddPdfInspectionIncomplete(
                    criterionId,
                    document,
                    findings)
                hasPartialCheck = True
                Continue For
            End If
            ' Without encryption no permission flags are checked, so the document passes with no
            ' finding and adds no permission evidence.
            If Not document.Inspection.IsEncrypted Then
                Continue For
            End If
            hasPermissionEvidence = True
            ' Unreadable flags on an encrypted file are Information only, so the criterion stays
            ' partial instead of failing.
            If Not document.Inspection.PermissionFlags.HasValue Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_PERMISSIONS_UNAVAILABLE",
                    "The encrypted PDF permission flags could not be read.",
                    document.Sequence,
                    RelativePath(document.Sequence, document.RelativePath),
                    EctdValidationSeverity.Information))
                hasPartialCheck = True
                Continue For
            End If
            ' Whether the flags amount to a violation is left entirely to the policy helper; this
            ' method only reports the result.
            Dim restricted = EctdPdfPermissionPolicy.RestrictionViolation(
                document.Inspection.PermissionFlags.Value,
                formSection,
                document.Inspection.HasDigitalSignatureEvidence)
            If Not restricted Then
                ' Outside forms, signature evidence on an unrestricted encrypted PDF always brings
                ' a partial note, because only the signature dictionary's presence was seen, not
                ' its validity.
                If Not formSection AndAlso
                        document.Inspection.HasDigitalSignatureEvidence Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "PDF_SIGNATURE_EXEMPTION_PARTIAL",
                        "A digital-signature dictionary is present, so the restriction exception was applied; cryptographic signature validity requires external confirmation.",
                        document.Sequence,
                        RelativePath(document.Sequence, document.RelativePath),
                        EctdValidationSeverity.Information))
                    hasPartialCheck = True
                End If
                Continue For
            End If
            findings.Add(CreateFinding(
                criterionId,
                "PDF_RESTRICTIONS_NOT_ALLOWED",
                If(formSection,
                   "The form PDF restricts one or more operations that must remain allowed.",
                   "The PDF contains one or more document restrictions that are not exempt for this section."),
                document.Sequence,
                RelativePath(document.Sequence, document.RelativePath),
                EctdValidationSeverity.Error))
            violationFound = True
        Next
        ' Added once, and only when some encrypted applicable PDF was reached, since only then
        ' were permission bits looked at.
        If hasPermissionEvidence Then
            findings.Add(CreateFinding(
                criterionId,
                "PDF_PERMISSION_MODEL_PARTIAL",
                "Standard PDF permission bits were checked; external policy-server semantics and viewer-specific signing/template controls require an industrial validator.",
                Nothing,
                String.Empty,
                EctdValidationSeverity.Information))
            hasPartialCheck = True
        End If
        ' Applicability comes from the section filter, not from the document count, so a section
        ' with no matching PDFs is reported as not applicable.
        Return PartialCriterionOutcome(
            violationFound,
            hasPartialCheck,
            hasApplicableDocument)
    End Function

    ''' <summary>
    ''' Treats a PDF that opened as readable. Among unopened ones, only DefiniteFormatFailure counts
    ''' as a violation. The boundary and credential cases are Information because they block the
    ''' judgement without proving a defect, and any other failure to open is recorded as incomplete.
    ''' </summary>
    Private Shared Function ValidatePdfConformance(
            session As ValidationSession,
            criterionId As String,
            findings As ICollection(Of EctdEuVc82AssetFinding),
            operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Dim violationFound = False
        Dim hasPartialCheck = False
        Dim documents = PdfDocuments(
            session,
            criterionId,
            findings,
            operationContext,
            hasPartialCheck)
        For Each document In documents
            operationContext.ThrowIfCancellationRequested()
            If document.Inspection.Opened Then
                Continue For
            End If
            ' The test order matters: a boundary or credential result is checked before the
            ' format-failure flag, so those documents are never reported as corrupted.
            If document.Inspection.InspectionBoundaryReached Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_CONFORMANCE_BOUNDARY_REACHED",
                    "The PDF exceeded a local inspection safety boundary, so conformance remains unconfirmed.",
                    document.Sequence,
                    RelativePath(document.Sequence, document.RelativePath),
                    EctdValidationSeverity.Information))
                hasPartialCheck = True
            ElseIf document.Inspection.OpenCredentialRequired Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_CONFORMANCE_BLOCKED_BY_SECURITY",
                    "PDF conformance could not be evaluated without the required open credentials.",
                    document.Sequence,
                    RelativePath(document.Sequence, document.RelativePath),
                    EctdValidationSeverity.Information))
                hasPartialCheck = True
            ElseIf document.Inspection.DefiniteFormatFailure Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_CORRUPTED_OR_UNREADABLE",
                    "The PDF could not be parsed strictly through its page tree, content streams, and annotations.",
                    document.Sequence,
                    RelativePath(document.Sequence, document.RelativePath),
                    EctdValidationSeverity.Error))
                violationFound = True
            Else
                AddPdfInspectionIncomplete(
                    criterionId,
                    document,
                    findings)
                hasPartialCheck = True
            End If
        Next
        ' Opening strictly shows readability only, so when any PDF opened, one note marks
        ' conformance as partial for the whole dossier.
        If documents.Any(Function(item) item.Inspection.Opened) Then
            findings.Add(CreateFinding(
                criterionId,
                "PDF_CONFORMANCE_SCOPE_PARTIAL",
                "Strict parsing proved PDF readability but did not establish full ISO 32000 conformance; final confirmation requires a qualified PDF validator.",
                Nothing,
                String.Empty,
                EctdValidationSeverity.Information))
            hasPartialCheck = True
        End If
        Return PartialCriterionOutcome(
            violationFound,
            hasPartialCheck,
            documents.Count > 0)
    End Function

    ''' <summary>
    ''' Looks at PDFs in the EU application-form section. The "16.6" criterion checks PLM Portal
    ''' eAFs for an XML attachment, and every criterion treats any attachment in an interactive eAF
    ''' as an Error. Each classified form also gets an inventory-partial note, so a classified form
    ''' always leaves the outcome partial.
    ''' </summary>
    Private Shared Function ValidatePdfFormAttachments(
            session As ValidationSession,
            criterionId As String,
            findings As ICollection(Of EctdEuVc82AssetFinding),
            operationContext As DossierOperationContext
        ) As EctdEuVc82AssetOutcome
        Dim plmSection = criterionId = "16.6"
        Dim violationFound = False
        Dim hasPartialCheck = False
        Dim hasApplicableForm = False
        Dim hasUnmatchedForm = False
        Dim documents = PdfDocuments(
            session,
            criterionId,
            findings,
            operationContext,
            hasPartialCheck)
        For Each document In documents.Where(Function(value) IsEuApplicationFormSectionPdf(value.RelativePath))
            operationContext.ThrowIfCancellationRequested()
            ' An unopened PDF cannot be classified. Only one whose path marks it as the
            ' application form makes the criterion applicable and gets an incomplete finding, but
            ' every unopened one feeds the dossier-level discovery note.
            If Not document.Inspection.Opened Then
                If IsEuApplicationFormPdf(document.RelativePath) Then
                    hasApplicableForm = True
                    AddPdfInspectionIncomplete(
                        criterionId,
                        document,
                        findings)
                End If
                hasUnmatchedForm = True
                hasPartialCheck = True
                Continue For
            End If
            Dim plmPortalEaf = IsPlmPortalEaf(document.Inspection)
            Dim interactiveEaf = IsInteractiveEaf(document.Inspection)
            Dim isApplicationForm =
                IsEuApplicationFormPdf(document.RelativePath)
            ' A PDF that matches no metadata or path test is neither a violation nor applicable;
            ' it only feeds the discovery note.
            If Not plmPortalEaf AndAlso
                    Not interactiveEaf AndAlso
                    Not isApplicationForm Then
                hasUnmatchedForm = True
                hasPartialCheck = True
                Continue For
            End If
            ' Outside "16.6", PLM Portal eAFs are skipped completely and do not make the criterion
            ' applicable.
            If Not plmSection AndAlso plmPortalEaf Then
                Continue For
            End If
            hasApplicableForm = True
            findings.Add(CreateFinding(
                criterionId,
                "PDF_ATTACHMENT_INVENTORY_PARTIAL",
                "EmbeddedFiles entries were inspected, but associated-file dictionaries, attachment annotations, and official eAF form semantics require external confirmation.",
                document.Sequence,
                RelativePath(document.Sequence, document.RelativePath),
                EctdValidationSeverity.Information))
            hasPartialCheck = True
            ' The branch order decides the classification. A PDF recognised as both PLM Portal and
            ' interactive takes the PLM branch under "16.6" and is skipped elsewhere. The final
            ' branch is reached only by PDFs recognised by path alone.
            If plmSection AndAlso plmPortalEaf Then
                ' Only the file extension is tested, without regard to case: "payload.XML" counts
                ' as XML content, and the attachment itself is not parsed.
                If Not document.Inspection.AttachmentNames _
                        .Any(Function(name) String.Equals(
                            Path.GetExtension(name),
                            ".xml",
                            StringComparison.OrdinalIgnoreCase)) Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "PLM_EAF_FHIR_XML_UNCONFIRMED",
                        "No XML attachment was found in the bounded EmbeddedFiles inventory; associated-file and annotation attachment sources require external confirmation.",
                        document.Sequence,
                        RelativePath(document.Sequence, document.RelativePath),
                        EctdValidationSeverity.Information))
                    hasPartialCheck = True
                Else
                    findings.Add(CreateFinding(
                        criterionId,
                        "PLM_EAF_FHIR_PAYLOAD_PARTIAL",
                        "An XML attachment is present, but its FHIR profile and semantic content require the official form-validation context.",
                        document.Sequence,
                        RelativePath(document.Sequence, document.RelativePath),
                        EctdValidationSeverity.Information))
                    hasPartialCheck = True
                End If
            ElseIf interactiveEaf Then
                ' For an interactive eAF any attachment is an Error, whatever the criterion ID.
                If document.Inspection.HasAttachments Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "INTERACTIVE_EAF_ATTACHMENT_PRESENT",
                        "The interactive eAF contains one or more attachments.",
                        document.Sequence,
                        RelativePath(document.Sequence, document.RelativePath),
                        EctdValidationSeverity.Error))
                    violationFound = True
                End If
            Else
                findings.Add(CreateFinding(
                    criterionId,
                    "EAF_TYPE_UNDETERMINED",
                    "The Module 1.2 PDF metadata does not identify it conclusively as a PLM Portal or interactive eAF.",
                    document.Sequence,
                    RelativePath(document.Sequence, document.RelativePath),
                    EctdValidationSeverity.Information))
                hasPartialCheck = True
            End If
        Next
        ' This adds no partial flag of its own, since every path that sets hasUnmatchedForm has
        ' already set hasPartialCheck.
        If hasUnmatchedForm Then
            findings.Add(CreateFinding(
                criterionId,
                "EAF_DISCOVERY_PARTIAL",
                "One or more Module 1.2 PDFs could not be conclusively classified as an eAF or a supporting form document from local metadata and naming evidence.",
                Nothing,
                String.Empty,
                EctdValidationSeverity.Information))
        End If
        Return PartialCriterionOutcome(
            violationFound,
            hasPartialCheck,
            hasApplicableForm)
    End Function

    ''' <summary>
    ''' Under "16.BP3" only external links whose target belongs to a different sequence are checked.
    ''' Every other criterion checks internal destinations, embedded targets and external links
    ''' within the same sequence. Links are counted applicable only once they fall in the chosen
    ''' scope, and an out-of-range or unresolvable target is an Error.
    ''' </summary>
    Private Shared Function ValidatePdfLinkTargets(
            session As ValidationSession,
            criterionId As String,
            findings As ICollection(Of EctdEuVc82AssetFinding),
            operationContext As DossierOperationContext
        ) As EctdEuVc82AssetOutcome
        Dim externalCrossModule = criterionId = "16.BP3"
        Dim violationFound = False
        Dim hasPartialCheck = False
        Dim hasApplicableLink = False
        Dim documents = PdfDocuments(
            session,
            criterionId,
            findings,
            operationContext,
            hasPartialCheck)
        For Each document In documents
            operationContext.ThrowIfCancellationRequested()
            If Not document.Inspection.Opened Then
                AddPdfInspectionIncomplete(
                    criterionId,
                    document,
                    findings)
                hasPartialCheck = True
                Continue For
            End If
            ' A document with link evidence that could not be normalized is marked partial for
            ' each occurrence, and the dossier-wide note after the loop explains why.
            If document.Inspection.LinkEvidenceIncomplete Then
                hasPartialCheck = True
            End If
            For Each link In document.Inspection.Links
                operationContext.ThrowIfCancellationRequested()
                If link.Kind = EctdPdfLinkKind.InternalDestination Then
                    If externalCrossModule Then
                        Continue For
                    End If
                    hasApplicableLink = True
                    ' The destination is checked against the page count of the document that holds
                    ' the link.
                    If Not PdfDestinationPageIsValid(
                            link,
                            document.Inspection.PageCount) Then
                        AddInvalidPdfLinkFinding(
                            criterionId,
                            document,
                            "The internal PDF destination page is invalid.",
                            findings)
                        violationFound = True
                    End If
                    Continue For
                End If
                If link.Kind = EctdPdfLinkKind.EmbeddedDocument Then
                    If externalCrossModule Then
                        Continue For
                    End If
                    hasApplicableLink = True
                    ' An embedded-document link is valid only if its target matches an attachment
                    ' name, with case ignored.
                    If Not document.Inspection.AttachmentNames _
                            .Any(Function(name) String.Equals(
                                name,
                                link.Target,
                                StringComparison.OrdinalIgnoreCase)) Then
                        AddInvalidPdfLinkFinding(
                            criterionId,
                            document,
                            "The embedded PDF destination is unavailable.",
                            findings)
                        violationFound = True
                    End If
                    Continue For
                End If
                If link.Kind = EctdPdfLinkKind.ExternalDocument Then
                    Dim resolvedPath = String.Empty
                    Dim ownerSequence = String.Empty
                    Dim failureReason = String.Empty
                    ' Resolution runs relative to the linking document's sequence and path; its
                    ' three results are used below only through these variables.
                    Dim resolved = session.TryResolveLinkedFile(
                        document.Sequence,
                        document.Path,
                        link.Target,
                        resolvedPath,
                        ownerSequence,
                        failureReason)
                    ' When no owning sequence comes back, the link cannot be placed in either
                    ' scope, so it is left partial and not reported, even if resolution failed.
                    If ownerSequence.Length = 0 Then
                        hasPartialCheck = True
                        Continue For
                    End If
                    ' Sequence numbers are compared exactly. For example, a link in sequence
                    ' "0003" to a file owned by "0001" is checked only under "16.BP3", and a link
                    ' to another file in "0003" only under the other criteria.
                    Dim crossModule = Not String.Equals(
                        ownerSequence,
                        document.Sequence.SequenceNumber,
                        StringComparison.Ordinal)
                    If crossModule <> externalCrossModule Then
                        Continue For
                    End If
                    hasApplicableLink = True
                    ' An in-scope target that cannot be resolved is a violation, and the
                    ' resolver's reason is quoted in the message.
                    If Not resolved Then
                        AddInvalidPdfLinkFinding(
                            criterionId,
                            document,
                            $"The linked document target is unavailable: {failureReason}",
                            findings)
                        violationFound = True
                        Continue For
                    End If
                    ' Only PDF targets with an explicit page number get a page check; any other
                    ' resolved target is accepted as it stands.
                    If Not String.Equals(
                            Path.GetExtension(resolvedPath),
                            ".pdf",
                            StringComparison.OrdinalIgnoreCase) OrElse
                            Not link.PageNumber.HasValue Then
                        Continue For
                    End If
                    ' The target PDF is inspected separately; if it does not open, the page number
                    ' stays unconfirmed and the result is partial.
                    Dim targetInspection = session.InspectPdf(resolvedPath)
                    If Not targetInspection.Opened Then
                        hasPartialCheck = True
                    ElseIf link.PageNumber.Value < 1 OrElse
                            link.PageNumber.Value >
                            targetInspection.PageCount Then
                        AddInvalidPdfLinkFinding(
                            criterionId,
                            document,
                            "The linked PDF destination page is outside the target document.",
                            findings)
                        violationFound = True
                    End If
                ElseIf link.Kind <> EctdPdfLinkKind.JavaScript Then
                    hasPartialCheck = True
                End If
            Next
        Next
        If documents.Any(Function(item) item.Inspection.Opened AndAlso
                            item.Inspection.LinkEvidenceIncomplete) Then
            findings.Add(CreateFinding(
                criterionId,
                "PDF_LINK_EVIDENCE_PARTIAL",
                "At least one link or bookmark destination encoding could not be normalized by the bounded PDF parser.",
                Nothing,
                String.Empty,
                EctdValidationSeverity.Information))
        End If
        ' Any opened document makes the outcome partial, so this criterion is never reported as
        ' fully confirmed once PDFs could be read.
        If documents.Any(Function(item) item.Inspection.Opened) Then
            hasPartialCheck = True
        End If
        ' Applicability depends on at least one link having fallen in scope, not on the number of
        ' documents.
        Return PartialCriterionOutcome(
            violationFound,
            hasPartialCheck,
            hasApplicableLink)
    End Function

End Class
End Namespace
