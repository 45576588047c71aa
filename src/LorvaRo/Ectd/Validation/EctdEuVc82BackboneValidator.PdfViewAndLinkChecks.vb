' Checks the PDF files of each dossier sequence against criteria on link destinations, Fast Web
' View, opening view, link path syntax, bookmark pane mode and product-information metadata. Every
' validator first calls PdfDocuments, which walks the sequences in OrderedSequences order and
' inspects each PDF it can relate to its sequence root. The validator then loops over those facts,
' appending findings to the caller's shared collection and cancelling promptly through the
' operation context. Three flags (violation, incomplete, evidence present) are handed to
' PartialCriterionOutcome. The incomplete flag is passed ByRef into PdfDocuments so that path
' failures there also count.
Imports System.IO
Imports UglyToad.PdfPig.Outline.Destinations

Namespace Ectd.Validation

    Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

        ''' <summary>
        ''' Only internal, external-document and embedded-document links are examined. Each one
        ''' whose destination is not XYZ yields its own warning, so three fit links in one file give
        ''' three findings. XYZ destinations cannot be fully confirmed, so finding any of them adds
        ''' a single run-wide Information finding.
        ''' </summary>
        Private Shared Function ValidatePdfLinkZoom(
                session As ValidationSession,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim violationFound As Boolean
            Dim incomplete As Boolean
            ' incomplete must already exist here because PdfDocuments sets it ByRef when a PDF
            ' path cannot be related to its sequence.
            Dim documents = PdfDocuments(session, criterionId, findings, operationContext, incomplete)
            Dim linkFound As Boolean
            Dim xyzDestinationFound As Boolean

            For Each item In documents
                ' An unopened PDF adds no evidence and no per-file finding here; it only marks the
                ' outcome incomplete.
                If Not item.Inspection.Opened Then
                    incomplete = True
                    Continue For
                End If

                For Each link In item.Inspection.Links.Where(
                        Function(value)
                            Return value.Kind = EctdPdfLinkKind.InternalDestination _
                               OrElse value.Kind = EctdPdfLinkKind.ExternalDocument _
                               OrElse value.Kind = EctdPdfLinkKind.EmbeddedDocument
                        End Function)
                    ' Cancellation is checked per qualifying link, so a PDF with many links can
                    ' still be interrupted mid-file.
                    operationContext.ThrowIfCancellationRequested()
                    linkFound = True

                    ' linkFound is already set at this point, so an unclassifiable link still
                    ' counts as evidence while leaving the result incomplete rather than violated.
                    If Not link.DestinationType.HasValue Then
                        incomplete = True
                        Continue For
                    End If

                    ' Any explicit destination type other than XyzCoordinates is treated as a fit
                    ' destination and reported against the containing file.
                    If link.DestinationType.Value <> ExplicitDestinationType.XyzCoordinates Then
                        findings.Add(CreateFinding(
                            criterionId,
                            "PDF_LINK_ZOOM_NOT_INHERITED",
                            "The PDF link or bookmark uses a fit destination instead of an inherit-zoom XYZ destination.",
                            item.Sequence,
                            RelativePath(item.Sequence, item.RelativePath),
                            EctdValidationSeverity.Warning))
                        violationFound = True
                        Continue For
                    End If

                    xyzDestinationFound = True
                Next

                ' The inspection may signal that link extraction did not cover the whole file;
                ' that also leaves the criterion incomplete.
                If item.Inspection.LinkEvidenceIncomplete Then incomplete = True
            Next

            ' This finding carries no sequence or path because it describes a limit of the parser
            ' rather than a particular file.
            If xyzDestinationFound Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_XYZ_ZOOM_VALUE_PARTIAL",
                    "The parser identifies XYZ destinations but does not expose whether their zoom operand is null; exact inherit-zoom confirmation remains external.",
                    Nothing,
                    String.Empty,
                    EctdValidationSeverity.Information))
                incomplete = True
            End If

            ' Whenever at least one PDF opened, this scope note is added and incomplete is set.
            ' Any run that opens a PDF therefore reports incomplete from this method.
            If documents.Any(Function(item) item.Inspection.Opened) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_LINK_ACTION_SCOPE_PARTIAL",
                    "High-level link and bookmark destinations were inspected; unsupported raw action encodings require external confirmation.",
                    Nothing,
                    String.Empty,
                    EctdValidationSeverity.Information))
                incomplete = True
            End If

            ' With no qualifying links in any opened PDF, the evidence argument is False.
            Return PartialCriterionOutcome(violationFound, incomplete, linkFound)

        End Function

        ''' <summary>
        ''' PDFs under the EU cover and application-form folders are skipped; every other collected
        ''' PDF is checked for the linearization marker reported by its inspection.
        ''' </summary>
        Private Shared Function ValidatePdfLinearization(
                session As ValidationSession,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim checkedPdfFound As Boolean
            Dim documents = PdfDocuments(session, criterionId, findings, operationContext, incomplete)

            For Each item In documents
                operationContext.ThrowIfCancellationRequested()
                ' For example, "m1/eu/12-form/x.pdf" is skipped and does not count as a checked
                ' PDF, while "m2/x.pdf" does.
                If IsEuFormOrCoverPdf(item.RelativePath) Then Continue For

                checkedPdfFound = True
                If Not item.Inspection.IsLinearized Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "PDF_FAST_WEB_VIEW_DISABLED",
                        "The PDF does not contain a linearization dictionary in its initial file segment.",
                        item.Sequence,
                        RelativePath(item.Sequence, item.RelativePath),
                        EctdValidationSeverity.Warning))
                    violationFound = True
                End If
            Next

            ' Once any non-exempt PDF was checked, the outcome is always incomplete, because only
            ' the initial marker, not its offsets, is verified.
            If checkedPdfFound Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_LINEARIZATION_VALIDITY_PARTIAL",
                    "The initial linearization marker was checked, but dictionary offsets and Fast Web View behavior require a dedicated PDF validator.",
                    Nothing,
                    String.Empty,
                    EctdValidationSeverity.Information))
                incomplete = True
            End If

            Return PartialCriterionOutcome(violationFound, incomplete, checkedPdfFound)

        End Function

        ''' <summary>
        ''' Unlike the link validators, an unopened PDF here gets its own Information finding
        ''' carrying the open failure message. An explicit page layout is a warning. An explicit
        ''' opening destination is only Information plus incomplete, because its zoom cannot be
        ''' read. Both can fire for the same file.
        ''' </summary>
        Private Shared Function ValidatePdfInitialView(
                session As ValidationSession,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim documents = PdfDocuments(session, criterionId, findings, operationContext, incomplete)

            For Each item In documents
                operationContext.ThrowIfCancellationRequested()

                If Not item.Inspection.Opened Then
                    AddPdfInspectionIncomplete(criterionId, item, findings)
                    incomplete = True
                    Continue For
                End If

                If item.Inspection.HasExplicitPageLayout Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "PDF_PAGE_LAYOUT_NOT_DEFAULT",
                        "The PDF catalog explicitly sets a page layout instead of leaving Page Layout at its default.",
                        item.Sequence,
                        RelativePath(item.Sequence, item.RelativePath),
                        EctdValidationSeverity.Warning))
                    violationFound = True
                End If

                If item.Inspection.HasExplicitOpeningDestination Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "PDF_OPENING_MAGNIFICATION_PARTIAL",
                        "An explicit opening destination is present; its raw XYZ zoom operand requires external confirmation before default magnification can be established.",
                        item.Sequence,
                        RelativePath(item.Sequence, item.RelativePath),
                        EctdValidationSeverity.Information))
                    incomplete = True
                End If
            Next

            ' Evidence is any collected PDF, even when none of them opened.
            Return PartialCriterionOutcome(violationFound, incomplete, documents.Count > 0)

        End Function

        ''' <summary>
        ''' Only ExternalDocument links are considered. Each one whose target IsAbsolutePdfTarget
        ''' accepts raises its own warning against the containing file.
        ''' </summary>
        Private Shared Function ValidatePdfRelativeLinks(
                session As ValidationSession,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim interDocumentLinkFound As Boolean
            Dim documents = PdfDocuments(session, criterionId, findings, operationContext, incomplete)

            For Each item In documents
                If Not item.Inspection.Opened Then
                    incomplete = True
                    Continue For
                End If

                For Each link In item.Inspection.Links
                    operationContext.ThrowIfCancellationRequested()
                    If link.Kind <> EctdPdfLinkKind.ExternalDocument Then Continue For

                    interDocumentLinkFound = True
                    If IsAbsolutePdfTarget(link.Target) Then
                        findings.Add(CreateFinding(
                            criterionId,
                            "PDF_LINK_ABSOLUTE",
                            "The PDF contains an absolute inter-document link or bookmark target.",
                            item.Sequence,
                            RelativePath(item.Sequence, item.RelativePath),
                            EctdValidationSeverity.Warning))
                        violationFound = True
                    End If
                Next

                ' Partial link extraction for a file leaves the criterion incomplete.
                If item.Inspection.LinkEvidenceIncomplete Then incomplete = True
            Next

            ' As in ValidatePdfLinkZoom, any opened PDF makes the outcome incomplete regardless of
            ' what its links showed.
            If documents.Any(Function(item) item.Inspection.Opened) Then incomplete = True

            ' The evidence flag is set only when at least one external-document link was seen.
            Return PartialCriterionOutcome(violationFound, incomplete, interDocumentLinkFound)

        End Function

        ''' <summary>
        ''' One method serves two criteria. For "16.BP8" it expects PDFs that have bookmarks to open
        ''' with PageMode "UseOutlines". For any other id it expects PDFs without bookmarks not to
        ''' open that way.
        ''' </summary>
        Private Shared Function ValidatePdfBookmarkPane(
                session As ValidationSession,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            ' The criterion id is compared exactly, so any other id, including a differently cased
            ' one, selects the no-bookmarks check.
            Dim expectBookmarks = criterionId = "16.BP8"
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim evidencePresent As Boolean
            Dim documents = PdfDocuments(session, criterionId, findings, operationContext, incomplete)

            For Each item In documents
                operationContext.ThrowIfCancellationRequested()

                If Not item.Inspection.Opened Then
                    incomplete = True
                    Continue For
                End If

                ' Files whose bookmark presence does not match the case being checked are neither
                ' evidence nor violations. With expectBookmarks False, for example, a PDF that has
                ' bookmarks is skipped.
                If expectBookmarks <> item.Inspection.HasBookmarks Then Continue For

                evidencePresent = True
                ' Skips when whether PageMode is exactly "UseOutlines" matches expectBookmarks.
                ' With expectBookmarks True, PageMode "UseOutlines" gives True, which matches, so
                ' the file is skipped; "UseNone" gives False, which does not match, so a finding
                ' is raised. The comparison is ordinal and case-sensitive, and a Nothing PageMode
                ' counts as not equal.
                If Not String.Equals(
                    item.Inspection.PageMode,
                    "UseOutlines",
                    StringComparison.Ordinal) <> expectBookmarks Then Continue For

                ' The finding code and message are chosen by the same flag, so each criterion
                ' reports only its own failure direction.
                findings.Add(CreateFinding(
                    criterionId,
                    If(expectBookmarks, "PDF_BOOKMARK_PANE_HIDDEN", "PDF_EMPTY_BOOKMARK_PANE_VISIBLE"),
                    If(expectBookmarks,
                       "The PDF contains bookmarks but does not open with the bookmarks pane visible.",
                       "The PDF has no bookmarks but is configured to open the bookmarks pane."),
                    item.Sequence,
                    RelativePath(item.Sequence, item.RelativePath),
                    EctdValidationSeverity.Warning))
                violationFound = True
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, evidencePresent)

        End Function

        ''' <summary>
        ''' JavaScript link actions cannot be resolved, so they mark the outcome incomplete and
        ''' produce one summary note after the loop. External-document links whose target ends in a
        ''' .pdf extension (any case) are checked for backslashes, with one warning per offending
        ''' link.
        ''' </summary>
        Private Shared Function ValidatePdfExternalLinkSyntax(
                session As ValidationSession,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim pdfLinkFound As Boolean
            Dim javascriptFound As Boolean
            Dim documents = PdfDocuments(session, criterionId, findings, operationContext, incomplete)

            For Each item In documents
                If Not item.Inspection.Opened Then
                    incomplete = True
                    Continue For
                End If

                For Each link In item.Inspection.Links
                    operationContext.ThrowIfCancellationRequested()
                    If link.Kind = EctdPdfLinkKind.JavaScript Then
                        javascriptFound = True
                        incomplete = True
                        Continue For
                    End If

                    ' Path.GetExtension takes the text from the last dot. A target like
                    ' "../m2/doc.PDF" qualifies, "notes.txt" is skipped, and a Nothing target
                    ' yields Nothing and is skipped as well.
                    If link.Kind <> EctdPdfLinkKind.ExternalDocument _
                       OrElse Not String.Equals(
                           Path.GetExtension(link.Target),
                           ".pdf",
                           StringComparison.OrdinalIgnoreCase) Then Continue For

                    pdfLinkFound = True
                    ' "\"c is a VB character literal for a single backslash; VB strings do not
                    ' treat it as an escape.
                    If link.Target.Contains("\"c) Then
                        findings.Add(CreateFinding(
                            criterionId,
                            "PDF_LINK_PATH_NOT_ISO",
                            "The inter-PDF file specification contains a backslash instead of forward slashes.",
                            item.Sequence,
                            RelativePath(item.Sequence, item.RelativePath),
                            EctdValidationSeverity.Warning))
                        violationFound = True
                    End If
                Next

                If item.Inspection.LinkEvidenceIncomplete Then incomplete = True
            Next

            ' Any opened PDF leaves this criterion incomplete, matching the other link validators.
            If documents.Any(Function(item) item.Inspection.Opened) Then incomplete = True

            ' This note does not set incomplete itself; each JavaScript link already did so inside
            ' the loop.
            If javascriptFound Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_JAVASCRIPT_LINK_PARTIAL",
                    "A JavaScript link action is present; the bounded parser cannot prove whether it targets another PDF.",
                    Nothing,
                    String.Empty,
                    EctdValidationSeverity.Information))
            End If

            ' JavaScript links count as evidence because they may point at another PDF even though
            ' that cannot be shown.
            Return PartialCriterionOutcome(violationFound, incomplete, pdfLinkFound OrElse javascriptFound)

        End Function

        ''' <summary>
        ''' Finds the product-information PDFs of centralised sequences and checks that their Info
        ''' dictionary has non-blank Title, Author, Subject and Keywords. It never records a
        ''' violation; every shortfall is an Information finding plus incomplete. PDFs are looked up
        ''' among the facts PdfDocuments collected, keyed by full path.
        ''' </summary>
        Private Shared Function ValidateCentralisedProductInformationMetadata(
                session As ValidationSession,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim incomplete As Boolean
            Dim productInformationPdfFound As Boolean
            Dim documents = PdfDocuments(session, criterionId, findings, operationContext, incomplete)
            ' Keys are compared ignoring case; if the same path was collected twice, the first
            ' fact wins, which also keeps ToDictionary from failing on duplicate keys.
            Dim documentsByPath As Dictionary(Of String, PdfDocumentFact) =
                documents.GroupBy(
                    Function(item) item.Path,
                    StringComparer.OrdinalIgnoreCase).ToDictionary(
                    Function(group) group.Key,
                    Function(group) group.First(),
                    StringComparer.OrdinalIgnoreCase)
            ' Each resolved PDF is examined once, even when several leaves or sequences point to
            ' it, because HashSet.Add returns False for a repeat.
            Dim targetedPaths = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each sequence In OrderedSequences(session.Snapshot)
                operationContext.ThrowIfCancellationRequested()
                Dim inspection As XmlInspection =
                    RegionalEnvelopeInspection(
                        session, sequence, criterionId, findings, operationContext, incomplete)
                ' A Nothing inspection means the regional XML was not usable, so the sequence is
                ' passed over.
                If inspection Is Nothing Then Continue For

                ' Every envelope must carry exactly one non-blank procedure type. An envelope
                ' listing two types, or a sequence with no envelopes, produces this note and the
                ' sequence is skipped.
                If inspection.Envelopes.Count = 0 _
                   OrElse inspection.Envelopes.Any(
                       Function(envelope)
                           Return envelope.ProcedureTypes.Count <> 1 _
                               OrElse String.IsNullOrWhiteSpace(envelope.ProcedureTypes(0))
                       End Function) Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "PDF_DESCRIPTION_PROCEDURE_UNAVAILABLE",
                        "The regional backbone does not provide one usable procedure type for every envelope.",
                        sequence,
                        RelativePath(sequence, RegionalXmlPath),
                        EctdValidationSeverity.Information))
                    incomplete = True
                    Continue For
                End If

                ' Distinct and Contains are ordinal and case-sensitive, so "Centralised" would not
                ' satisfy the check for "centralised".
                Dim procedureTypes As List(Of String) =
                    inspection.Envelopes.Select(
                        Function(envelope) envelope.ProcedureTypes(0)).Distinct(
                        StringComparer.Ordinal).ToList()
                If Not procedureTypes.Contains("centralised", StringComparer.Ordinal) Then Continue For

                ' For example, types {"centralised", "national"} give a count of 2. Mixed
                ' envelopes cannot be tied to individual leaves, so the sequence is noted and
                ' skipped.
                If procedureTypes.Count <> 1 Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "PDF_DESCRIPTION_ENVELOPE_SCOPE_PARTIAL",
                        "Centralised and non-centralised envelopes coexist, so individual product-information PDFs cannot be assigned conclusively.",
                        sequence,
                        RelativePath(sequence, RegionalXmlPath),
                        EctdValidationSeverity.Information))
                    incomplete = True
                    Continue For
                End If

                ' Only Module 1.3.1 leaves are used, and any leaf whose operation is exactly
                ' "delete" is excluded because it names no file to inspect.
                For Each leaf In inspection.Leaves.Where(
                        Function(value)
                            Return value.CountryScopedSectionName = "m1-3-1-spc-label-pl" _
                               AndAlso Not String.Equals(
                                   value.Operation, "delete", StringComparison.Ordinal)
                        End Function)
                    operationContext.ThrowIfCancellationRequested()

                    Dim resolvedPath As String = String.Empty
                    Dim failureReason As String = String.Empty
                    ' The resolver's failure reason is embedded in the message so the note says
                    ' why the target was unreachable.
                    If Not session.TryResolveLeafFile(
                        sequence, leaf, resolvedPath, failureReason) Then
                        findings.Add(CreateLeafFinding(
                            criterionId,
                            "PDF_DESCRIPTION_TARGET_UNAVAILABLE",
                            "The centralised Module 1.3.1 leaf target could not be inspected: " _
                                & failureReason & ".",
                            sequence,
                            leaf,
                            EctdValidationSeverity.Information))
                        incomplete = True
                        Continue For
                    End If

                    ' Non-PDF targets are neither evidence nor findings.
                    If Not String.Equals(
                        Path.GetExtension(resolvedPath),
                        ".pdf",
                        StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Not targetedPaths.Add(resolvedPath) Then Continue For

                    productInformationPdfFound = True
                    Dim document As PdfDocumentFact = Nothing
                    ' A target that PdfDocuments did not collect, or one that failed to open,
                    ' leaves the outcome incomplete without a finding of its own.
                    If Not documentsByPath.TryGetValue(resolvedPath, document) _
                       OrElse Not document.Inspection.Opened Then
                        incomplete = True
                        Continue For
                    End If

                    Dim infoFields As String() =
                        {document.Inspection.Title,
                         document.Inspection.Author,
                         document.Inspection.Subject,
                         document.Inspection.Keywords}
                    ' All four fields must be non-blank. A file whose Keywords is empty or
                    ' whitespace, for example, gets the finding below.
                    If infoFields.All(
                        Function(value) Not String.IsNullOrWhiteSpace(value)) Then Continue For

                    findings.Add(CreateFinding(
                        criterionId,
                        "PDF_DESCRIPTION_INFO_INCOMPLETE",
                        "The PDF Info dictionary does not contain non-empty Title, Author, Subject, and Keywords; XMP-only description values require external confirmation.",
                        document.Sequence,
                        RelativePath(document.Sequence, document.RelativePath),
                        EctdValidationSeverity.Information))
                    incomplete = True
                Next
            Next

            ' The scope note is added once, and only after at least one product-information PDF
            ' was identified.
            If productInformationPdfFound Then
                findings.Add(CreateFinding(
                    criterionId,
                    "PDF_DESCRIPTION_SCOPE_PARTIAL",
                    "Applicability uses the imported procedure and leaf-path evidence; multi-envelope procedure context still requires regional qualification.",
                    Nothing,
                    String.Empty,
                    EctdValidationSeverity.Information))
                incomplete = True
            End If

            ' The violation argument is fixed False because this criterion raises only Information
            ' findings.
            Return PartialCriterionOutcome(False, incomplete, productInformationPdfFound)

        End Function

        ''' <summary>
        ''' Collects every file with a .pdf extension (any case) in each sequence, in sequence order
        ''' and then file order. Each file is paired with its sequence-relative path and the result
        ''' of session.InspectPdf. A file whose relative path cannot be derived gets an Information
        ''' finding that uses the stored-root path instead, and is left out of the list.
        ''' </summary>
        Private Shared Function PdfDocuments(
                session As ValidationSession,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext,
                ByRef incomplete As Boolean) As List(Of PdfDocumentFact)

            ' Each validator calls this method again, so the walk and InspectPdf calls run once
            ' per criterion.
            Dim result As New List(Of PdfDocumentFact)
            For Each sequence In OrderedSequences(session.Snapshot)
                For Each pdf In session.SequenceFiles(sequence).Where(
                        Function(value)
                            Return String.Equals(
                                Path.GetExtension(value), ".pdf", StringComparison.OrdinalIgnoreCase)
                        End Function)
                    operationContext.ThrowIfCancellationRequested()
                    Dim sequenceRelativePath As String = String.Empty
                    If Not TrySequenceRelativePath(session, sequence, pdf, sequenceRelativePath) Then
                        findings.Add(CreateFinding(
                            criterionId,
                            "PDF_PATH_UNAVAILABLE",
                            "A PDF path could not be related safely to its sequence root.",
                            sequence,
                            StoredRelativePath(session.StoredRoot, pdf),
                            EctdValidationSeverity.Information))
                        ' incomplete is only ever set to True here, never reset, so any state the
                        ' caller set before the call is preserved.
                        incomplete = True
                        Continue For
                    End If

                    result.Add(New PdfDocumentFact(
                        sequence, pdf, sequenceRelativePath, session.InspectPdf(pdf)))
                Next
            Next

            Return result

        End Function

        ''' <summary>
        ''' Appends the inspection's open failure message directly, with no trailing punctuation
        ''' added.
        ''' </summary>
        Private Shared Sub AddPdfInspectionIncomplete(
                criterionId As String,
                item As PdfDocumentFact,
                findings As ICollection(Of EctdEuVc82AssetFinding))

            findings.Add(CreateFinding(
                criterionId,
                "PDF_INSPECTION_INCOMPLETE",
                "The PDF could not be inspected conclusively: " & item.Inspection.OpenFailureMessage,
                item.Sequence,
                RelativePath(item.Sequence, item.RelativePath),
                EctdValidationSeverity.Information))

        End Sub

        ''' <summary>
        ''' Raises a warning under one fixed code, with the wording supplied by the caller and
        ''' located at the file's sequence-relative path.
        ''' </summary>
        Private Shared Sub AddInvalidPdfLinkFinding(
                criterionId As String,
                item As PdfDocumentFact,
                message As String,
                findings As ICollection(Of EctdEuVc82AssetFinding))

            findings.Add(CreateFinding(
                criterionId,
                "PDF_LINK_TARGET_INVALID",
                message,
                item.Sequence,
                RelativePath(item.Sequence, item.RelativePath),
                EctdValidationSeverity.Warning))

        End Sub

        ''' <summary>
        ''' Page numbers are 1-based. With pageCount 10, pages 1 and 10 pass while 0 and 11 fail; a
        ''' missing page number always fails, and with pageCount 0 no page passes.
        ''' </summary>
        Private Shared Function PdfDestinationPageIsValid(
                link As EctdPdfLinkInspection,
                pageCount As Integer) As Boolean

            Return link.PageNumber.HasValue _
               AndAlso link.PageNumber.Value >= 1 _
               AndAlso link.PageNumber.Value <= pageCount

        End Function

        ''' <summary>
        ''' Both conditions are required: the path is under the application-form folder, and the
        ''' file name without extension contains "-form-eaf" in any case.
        ''' "m1/eu/12-form/x-form-eaf.pdf" qualifies; "m1/eu/12-form/annex.pdf" does not.
        ''' </summary>
        Private Shared Function IsEuApplicationFormPdf(relativePathValue As String) As Boolean
            Dim normalizedPath As String = NormalizeRelativePath(relativePathValue)
            Return IsEuApplicationFormSectionPdf(normalizedPath) _
               AndAlso Path.GetFileNameWithoutExtension(normalizedPath).IndexOf(
                   "-form-eaf", StringComparison.OrdinalIgnoreCase) >= 0

        End Function

        ''' <summary>
        ''' The prefix includes the trailing slash, so a folder such as "m1/eu/12-formx/" does not
        ''' match.
        ''' </summary>
        Private Shared Function IsEuApplicationFormSectionPdf(relativePathValue As String) As Boolean
            Return NormalizeRelativePath(relativePathValue).StartsWith(
                "m1/eu/12-form/", StringComparison.OrdinalIgnoreCase)

        End Function

        ''' <summary>
        ''' Matches the EU cover-letter and application-form folders after normalization, ignoring
        ''' case.
        ''' </summary>
        Private Shared Function IsEuFormOrCoverPdf(relativePathValue As String) As Boolean
            Dim normalizedPath As String = NormalizeRelativePath(relativePathValue)
            Return normalizedPath.StartsWith("m1/eu/10-cover/", StringComparison.OrdinalIgnoreCase) _
               OrElse normalizedPath.StartsWith("m1/eu/12-form/", StringComparison.OrdinalIgnoreCase)

        End Function

        ''' <summary>
        ''' Extends the cover and form exemption to any folder whose name begins with "33-" under
        ''' m3, "43-" under m4 or "54-" under m5.
        ''' </summary>
        Private Shared Function IsGeneralPermissionExemptPdf(relativePathValue As String) As Boolean
            Dim normalizedPath As String = NormalizeRelativePath(relativePathValue)
            Return IsEuFormOrCoverPdf(normalizedPath) _
               OrElse normalizedPath.StartsWith("m3/33-", StringComparison.OrdinalIgnoreCase) _
               OrElse normalizedPath.StartsWith("m4/43-", StringComparison.OrdinalIgnoreCase) _
               OrElse normalizedPath.StartsWith("m5/54-", StringComparison.OrdinalIgnoreCase)

        End Function

    End Class

End Namespace
