' Applies the EU backbone criteria to each sequence of an imported project, covering the fixed
' files, the backbone XML, the envelope UUIDs and the attributes and lifecycle links of content
' leaves. Every Validate function walks OrderedSequences(session.Snapshot), appends findings to
' the caller's collection, and keeps two flags: a definite violation and a sequence that could not
' be judged. CombinedOutcome or PartialCriterionOutcome turns those flags into the outcome, and
' PartialCriterionOutcome also learns whether any sequence or leaf was applicable. Backbones are
' parsed by LoadXmlDocument and read by ReadXmlInspection into an XmlInspection, which InspectXml
' caches in session.XmlInspections for the other criteria to share. LoadXmlDocument checks
' session.IsFileStable before and after each parse. Cancellation is polled through
' operationContext inside the loops.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq

Namespace Ectd.Validation

Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

    ''' <summary>
    ''' Checks that every sequence holds its fixed file at the canonical location: index.xml and
    ''' index-md5.txt in the sequence root, eu-regional.xml in m1/eu.
    ''' </summary>
    Private Shared Function ValidatePlacement(
        session As ValidationSession,
        criterionId As String,
        expectedPath As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        ' failure marks a definite breach and unavailable a sequence that could not be judged.
        ' Both start False and are only ever set, never cleared, so a single sequence is enough to
        ' decide either flag for the whole criterion.
        Dim failure As Boolean
        Dim unavailable As Boolean
        ' Only the bare name, for example index.xml, is searched for. The folder part of
        ' expectedPath is used only in the canonical-parent test and in the finding paths.
        Dim fileName As String = Path.GetFileName(expectedPath)

        ' Each sequence is judged on its own and can add its own finding, so one package can yield
        ' a FILE_MISSING for one sequence and a FILE_MISPLACED for another.
        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            operationContext.ThrowIfCancellationRequested()
            ' Without a discovered sequence root no file can be looked for, so absence cannot be
            ' asserted.
            If session.SequenceRoot(sequence).Length = 0 Then
                ' This is Information rather than Error because the file may exist in a folder
                ' that simply could not be located.
                findings.Add(CreateFinding(
                    criterionId,
                    "SEQUENCE_UNAVAILABLE",
                    "The physical sequence folder could not be inspected safely for '" & fileName & "'.",
                    sequence,
                    NormalizeRelativePath(sequence.SourceRootRelativePath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            ' Names are matched ignoring case here; the exact spelling is the filename criterion's
            ' concern. One copy at the canonical folder is enough.
            Dim candidates As IReadOnlyList(Of String) = session.FindNamedFiles(sequence, fileName)
            ' An empty candidate list means no file of that name exists anywhere in the sequence,
            ' in any letter case.
            If candidates.Count = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "FILE_MISSING",
                    "The sequence does not contain the required file '" & expectedPath & "'.",
                    sequence,
                    RelativePath(sequence, expectedPath),
                    EctdValidationSeverity.Error))
                failure = True
            ElseIf Not candidates.Any(Function(item) IsAtCanonicalParent(session.StoredRoot, sequence, item, expectedPath)) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "FILE_MISPLACED",
                    "The file '" & fileName & "' must be placed at '" & expectedPath & "' relative to the sequence folder.",
                    sequence,
                    StoredRelativePath(session.StoredRoot, candidates(0)),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        ' The flags are independent, so a package with both a missing file and an unreadable
        ' sequence passes both of them on.
        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' Checks the exact, lower-case spelling of the fixed file name. A missing file is left to the
    ''' placement criterion and only makes this one incomplete.
    ''' </summary>
    Private Shared Function ValidateFilename(
        session As ValidationSession,
        criterionId As String,
        expectedPath As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim fileName As String = Path.GetFileName(expectedPath)

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            operationContext.ThrowIfCancellationRequested()
            ' This is the same case-insensitive lookup that placement uses, so a misplaced copy
            ' still has its spelling judged here.
            Dim candidates As IReadOnlyList(Of String) = session.FindNamedFiles(sequence, fileName)
            ' Severity is Information. The definite FILE_MISSING error belongs to the placement
            ' criterion, so the same absence is not counted as a failure twice.
            If candidates.Count = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "FILE_UNAVAILABLE",
                    "No file named '" & fileName & "' was available, so its spelling could not be checked.",
                    sequence,
                    RelativePath(sequence, expectedPath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            ' FindNamedFiles ignores case, so the ordinal compare catches "Index.xml" or
            ' "INDEX-MD5.TXT".
            For Each candidate As String In candidates
                ' Every candidate is checked, so two wrongly cased copies give two findings. For
                ' example, "Index.xml" equals "index.xml" when case is ignored but fails this
                ' ordinal comparison, which raises FILE_NAME_INVALID.
                If Not String.Equals(Path.GetFileName(candidate), fileName, StringComparison.Ordinal) Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "FILE_NAME_INVALID",
                        "The file must be named exactly '" & fileName & "' in lower case.",
                        sequence,
                        StoredRelativePath(session.StoredRoot, candidate),
                        EctdValidationSeverity.Error))
                    failure = True
                End If
            Next
        Next

        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' Parses the backbone without loading its DTD. A parser error is a definite failure; a file
    ''' that is absent or unreadable only makes the criterion incomplete.
    ''' </summary>
    Private Shared Function ValidateWellFormed(
        session As ValidationSession,
        criterionId As String,
        expectedPath As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            operationContext.ThrowIfCancellationRequested()
            ' ResolveFixedFile returns an empty string both when the file is absent and when
            ' several same-named copies exist outside the canonical folder. Either case makes this
            ' sequence unavailable instead of guessing which copy to parse.
            Dim xmlPath As String = ResolveFixedFile(session, sequence, expectedPath)
            If xmlPath.Length = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "SOURCE_UNAVAILABLE",
                    "The XML file is not available, so its well-formedness could not be checked.",
                    sequence,
                    RelativePath(sequence, expectedPath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            Try
                ' The parsed document is thrown away. Only whether the parse throws matters, and
                ' this call does not pass through the InspectXml cache.
                LoadXmlDocument(session, xmlPath, operationContext)
            Catch ex As XmlException
                findings.Add(CreateFinding(
                    criterionId,
                    "NOT_WELL_FORMED",
                    "The XML file is not well-formed: " & ex.Message,
                    sequence,
                    RelativePath(sequence, expectedPath),
                    EctdValidationSeverity.Error))
                failure = True
            Catch ex As Exception When IsAccessException(ex)
                findings.Add(CreateFinding(
                    criterionId,
                    "SOURCE_UNREADABLE",
                    "The XML file could not be read safely for the well-formedness check.",
                    sequence,
                    RelativePath(sequence, expectedPath),
                    EctdValidationSeverity.Information))
                unavailable = True
            End Try
        Next

        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' Runs the offline DTD validator over a copy of the session's sequences that points at the
    ''' canonical backbone and at the DTD it declares. Only a validation error or a missing
    ''' DOCTYPE counts as non-conformance; every other validator finding means the check could not
    ''' be completed.
    ''' </summary>
    Private Shared Function ValidateDtdConformance(
        session As ValidationSession,
        criterionId As String,
        regional As Boolean,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        ' The regional flag picks both the backbone checked here and the code prefix that is
        ' stripped from the validator's findings.
        Dim expectedPath As String = If(regional, RegionalXmlPath, IndexXmlPath)
        ' The new snapshot copies only the project-level fields. Its sequences are added one by
        ' one below, so the path overrides are written to the result of CloneSequence and not to
        ' the sequence held by the session.
        Dim dtdSnapshot As New EctdProjectSnapshot With {
            .ProjectFolder = session.Snapshot.ProjectFolder,
            .ProjectGuid = session.Snapshot.ProjectGuid,
            .ImportId = session.Snapshot.ImportId,
            .SourceOriginalPath = session.Snapshot.SourceOriginalPath,
            .SourceStoredRelativePath = session.Snapshot.SourceStoredRelativePath,
            .SourceLayout = session.Snapshot.SourceLayout
        }
        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            operationContext.ThrowIfCancellationRequested()
            ' Each clone is pointed at the canonical relative path, whether or not the backbone
            ' was actually found there. The validator then reports a missing file itself.
            Dim copy As EctdStoredSequence = CloneSequence(sequence)
            ' The declared system identifier is validated as found; whether it is the expected
            ' reference is criterion 7.5 or 9.5.
            Dim inspection As XmlInspection = InspectXml(session, sequence, expectedPath, operationContext)
            If regional Then
                copy.RegionalXmlRelativePath = RelativePath(sequence, RegionalXmlPath)
                ' The declared system identifier replaces the clone's value only when the
                ' inspection read one. Otherwise the identifier the clone already carries is used.
                If inspection IsNot Nothing AndAlso inspection.DtdSystemId.Length > 0 Then copy.RegionalDtdSystemId = inspection.DtdSystemId
            Else
                copy.IndexXmlRelativePath = RelativePath(sequence, IndexXmlPath)
                If inspection IsNot Nothing AndAlso inspection.DtdSystemId.Length > 0 Then copy.IchDtdSystemId = inspection.DtdSystemId
            End If
            dtdSnapshot.Sequences.Add(copy)
        Next

        Dim failure As Boolean
        Dim unavailable As Boolean
        ' Codes from the validator carry this prefix. For example,
        ' "INDEX_XML_DTD_VALIDATION_FAILED" leaves the suffix "VALIDATION_FAILED", which becomes
        ' CodeFor(criterionId, "VALIDATION_FAILED") with Error severity.
        Dim prefix As String = If(regional, "REGIONAL_XML_DTD_", "INDEX_XML_DTD_")
        For Each item As EctdImportedXmlDtdFinding In EctdImportedXmlDtdValidator.Validate(dtdSnapshot, regional, operationContext)
            ' A code without the prefix is kept whole. Unless that whole code equals one of the
            ' two definite suffixes, it is recorded as Information and marks the criterion
            ' unavailable.
            Dim suffix As String = If(item.Code.StartsWith(prefix, StringComparison.Ordinal), item.Code.Substring(prefix.Length), item.Code)
            Dim definite As Boolean = suffix = "VALIDATION_FAILED" OrElse suffix = "DOCTYPE_MISSING"
            ' The finding is built directly rather than through CreateFinding, because the
            ' validator already supplies the sequence number and relative path.
            findings.Add(New EctdEuVc82AssetFinding(
                If(definite, EctdValidationSeverity.Error, EctdValidationSeverity.Information),
                CodeFor(criterionId, suffix),
                item.Message,
                item.SequenceNumber,
                item.RelativePath,
                Nothing))
            If definite Then
                failure = True
            Else
                unavailable = True
            End If
        Next

        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' Compares the DOCTYPE system identifier (stylesheet False) or the xml-stylesheet href
    ''' (stylesheet True) with the fixed relative reference, ordinally.
    ''' </summary>
    Private Shared Function ValidateXmlReference(
        session As ValidationSession,
        criterionId As String,
        expectedPath As String,
        expectedValue As String,
        stylesheet As Boolean,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            operationContext.ThrowIfCancellationRequested()
            ' The inspection comes from the per-session cache. The DTD and stylesheet criteria for
            ' the same backbone therefore share one parse.
            Dim inspection As XmlInspection = InspectXml(session, sequence, expectedPath, operationContext)
            ' Nothing covers a backbone that is absent, ambiguous, unreadable, changed or not
            ' well-formed. None of these can disprove a reference, so each only leaves the
            ' criterion open.
            If inspection Is Nothing OrElse Not inspection.PrologAvailable Then
                findings.Add(CreateFinding(
                    criterionId,
                    "SOURCE_UNREADABLE",
                    "The preserved backbone could not be inspected safely for its " & If(stylesheet, "stylesheet", "DTD") & " reference.",
                    sequence,
                    RelativePath(sequence, expectedPath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            If stylesheet Then
                ' One matching href among several stylesheet instructions is enough. The
                ' comparison is ordinal, so "Util/Style/..." does not match "util/style/...". With
                ' no stylesheet instruction at all, the message shows found ''.
                If Not inspection.StylesheetHrefs.Contains(expectedValue, StringComparer.Ordinal) Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "STYLESHEET_REFERENCE_INVALID",
                        "The XML file must reference the stylesheet '" & expectedValue & "'; found '" & String.Join("', '", inspection.StylesheetHrefs) & "'.",
                        sequence,
                        RelativePath(sequence, expectedPath),
                        EctdValidationSeverity.Error))
                    failure = True
                End If
            ElseIf Not String.Equals(inspection.DtdSystemId, expectedValue, StringComparison.Ordinal) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "DTD_REFERENCE_INVALID",
                    "The XML file must reference the DTD '" & expectedValue & "'; found '" & inspection.DtdSystemId & "'.",
                    sequence,
                    RelativePath(sequence, expectedPath),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' index-md5.txt must hold only the MD5 checksum of the index.xml beside it. Hex case is not
    ''' significant.
    ''' </summary>
    Private Shared Function ValidateIndexChecksum(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            operationContext.ThrowIfCancellationRequested()
            ' Both files are located the same way as the other fixed files: the canonical copy
            ' first, otherwise a single copy elsewhere in the sequence.
            Dim indexPath As String = ResolveFixedFile(session, sequence, IndexXmlPath)
            Dim checksumPath As String = ResolveFixedFile(session, sequence, IndexChecksumPath)
            ' The finding points at index-md5.txt even when index.xml is the file that is missing,
            ' because the checksum file is what this criterion judges.
            If indexPath.Length = 0 OrElse checksumPath.Length = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "SOURCE_UNAVAILABLE",
                    "index.xml or index-md5.txt is not available, so the index checksum could not be compared.",
                    sequence,
                    RelativePath(sequence, IndexChecksumPath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            ' An empty or oversized checksum file cannot hold a single checksum. ReadChecksumText
            ' would refuse both as unreadable, so they are judged here first.
            Dim length As Long
            ' If the length cannot be read, nothing is decided here, and the read below reports
            ' any problem. Only a known length of zero or above MaximumChecksumTextBytes is a
            ' definite Error at this point.
            If session.TryGetFileLength(checksumPath, length) AndAlso
               (length = 0 OrElse length > MaximumChecksumTextBytes) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "INDEX_CHECKSUM_INVALID",
                    "index-md5.txt must contain only the 32-character MD5 checksum of index.xml.",
                    sequence,
                    RelativePath(sequence, IndexChecksumPath),
                    EctdValidationSeverity.Error))
                failure = True
                Continue For
            End If

            Dim declared As String
            Dim actual As String
            Try
                ' The file must still be the one seen during discovery before its text is trusted.
                ' If it changed, the IOException goes to the Catch below.
                If Not session.IsFileStable(checksumPath) Then
                    Throw New IOException("The checksum file changed after physical discovery.")
                End If
                declared = ReadChecksumText(checksumPath)
                actual = ComputeMd5(session, indexPath, operationContext)
            Catch ex As Exception When IsAccessException(ex) OrElse TypeOf ex Is CryptographicException
                findings.Add(CreateFinding(
                    criterionId,
                    "SOURCE_UNREADABLE",
                    "index.xml or index-md5.txt could not be read safely for the checksum comparison.",
                    sequence,
                    RelativePath(sequence, IndexChecksumPath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End Try

            ' The declared value must be exactly 32 characters and every character must be a hex
            ' digit. For example, 31 characters or a single "g" gives INDEX_CHECKSUM_INVALID
            ' before any comparison is made.
            If declared.Length <> 32 OrElse Not declared.All(AddressOf Uri.IsHexDigit) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "INDEX_CHECKSUM_INVALID",
                    "index-md5.txt must contain only the 32-character MD5 checksum of index.xml.",
                    sequence,
                    RelativePath(sequence, IndexChecksumPath),
                    EctdValidationSeverity.Error))
                failure = True
            ElseIf Not String.Equals(declared, actual, StringComparison.OrdinalIgnoreCase) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "INDEX_CHECKSUM_MISMATCH",
                    "The checksum in index-md5.txt does not match the MD5 checksum of index.xml.",
                    sequence,
                    RelativePath(sequence, IndexChecksumPath),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' Where the EU Module 1 DTD family carries the application UUID, every envelope must hold
    ''' exactly one UUID in canonical form.
    ''' </summary>
    Private Shared Function ValidateUuidShape(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim applicable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            ' UuidInspection may add its own Information finding and sets unavailable through its
            ' ByRef argument when the backbone or the DTD family cannot be determined.
            Dim inspection As XmlInspection = UuidInspection(session, sequence, criterionId, findings, operationContext, unavailable)
            ' Nothing also covers a sequence whose DTD family predates the UUID. Such a sequence
            ' adds no finding and does not count as applicable.
            If inspection Is Nothing Then Continue For

            ' applicable tells PartialCriterionOutcome that at least one sequence was subject to
            ' the rule. With none, the criterion is judged not applicable rather than passed.
            applicable = True
            If inspection.EnvelopeIdentifiers.Count = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "UUID_MISSING",
                    "The regional backbone contains no envelope carrying the application UUID.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Error))
                failure = True
                Continue For
            End If

            For Each identifiers As IReadOnlyList(Of String) In inspection.EnvelopeIdentifiers
                operationContext.ThrowIfCancellationRequested()
                ' Each offending envelope gets its own finding. An envelope with two identifier
                ' children fails even if both are canonical, and so does one whose single value
                ' does not match CanonicalUuidExpression.
                If identifiers.Count <> 1 OrElse Not CanonicalUuidExpression.IsMatch(identifiers(0)) Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "UUID_INVALID",
                        "Every envelope must contain exactly one UUID in the canonical 8-4-4-4-12 hexadecimal form.",
                        sequence,
                        RelativePath(sequence, RegionalXmlPath),
                        EctdValidationSeverity.Error))
                    failure = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(failure, unavailable, applicable)
    End Function

    ''' <summary>
    ''' All UUID-bearing sequences of the imported lifecycle must carry the UUID of the earliest
    ''' one. Hex case is not significant.
    ''' </summary>
    Private Shared Function ValidateUuidLifecycle(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim applicable As Boolean
        ' The reference stays empty until the first sequence with one usable UUID. That sequence,
        ' in OrderedSequences order, fixes the lifecycle value.
        Dim lifecycleUuid As String = String.Empty
        Dim lifecycleSequence As String = String.Empty

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            Dim inspection As XmlInspection = UuidInspection(session, sequence, criterionId, findings, operationContext, unavailable)
            If inspection Is Nothing Then Continue For

            ' The sequence's UUID is taken only when its envelopes agree on one canonical value;
            ' shape and envelope consistency are judged by 9.7 and 9.9.
            Dim values As List(Of String) = inspection.EnvelopeIdentifiers.
                Select(Function(item) If(item.Count = 1, item(0), String.Empty)).
                Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            ' A sequence with no envelopes gives an empty list and is reported here as
            ' unavailable, not as a mismatch.
            If values.Count <> 1 OrElse Not CanonicalUuidExpression.IsMatch(values(0)) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "UUID_UNAVAILABLE",
                    "The sequence does not carry one usable UUID, so its lifecycle continuity could not be checked.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Information))
                unavailable = True
                Continue For
            End If

            applicable = True
            ' For example, with sequences 0000 and 0001 carrying UUID X and 0002 carrying Y,
            ' sequence 0000 becomes the reference and only 0002 is reported, with a message that
            ' names sequence 0000.
            If lifecycleUuid.Length = 0 Then
                lifecycleUuid = values(0)
                lifecycleSequence = sequence.SequenceNumber
            ElseIf Not String.Equals(values(0), lifecycleUuid, StringComparison.OrdinalIgnoreCase) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "UUID_LIFECYCLE_MISMATCH",
                    "The UUID differs from UUID '" & lifecycleUuid & "' of sequence " & lifecycleSequence & "; it must stay the same for the whole lifecycle.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        Return PartialCriterionOutcome(failure, unavailable, applicable)
    End Function

    ''' <summary>
    ''' All envelopes of one sequence must carry the same UUID.
    ''' </summary>
    Private Shared Function ValidateUuidEnvelopeConsistency(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim applicable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            Dim inspection As XmlInspection = UuidInspection(session, sequence, criterionId, findings, operationContext, unavailable)
            ' A sequence with no envelopes has nothing to compare, so it is skipped without making
            ' the criterion applicable.
            If inspection Is Nothing OrElse inspection.EnvelopeIdentifiers.Count = 0 Then Continue For

            applicable = True
            ' The envelopes that do carry one identifier are still compared below. For example,
            ' envelopes ["A"], ["B"] and [] give both this Information finding and a mismatch
            ' Error.
            If inspection.EnvelopeIdentifiers.Any(Function(item) item.Count <> 1) Then
                findings.Add(CreateFinding(
                    criterionId,
                    "UUID_UNAVAILABLE",
                    "At least one envelope does not carry exactly one UUID, so envelope consistency could not be checked completely.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Information))
                unavailable = True
            End If

            ' Case is ignored, so "ABC…" and "abc…" in two envelopes count as one UUID.
            If inspection.EnvelopeIdentifiers.Where(Function(item) item.Count = 1).
                   Select(Function(item) item(0)).
                   Distinct(StringComparer.OrdinalIgnoreCase).Count() > 1 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "UUID_ENVELOPE_MISMATCH",
                    "All envelopes of a sequence must carry the same UUID.",
                    sequence,
                    RelativePath(sequence, RegionalXmlPath),
                    EctdValidationSeverity.Error))
                failure = True
            End If
        Next

        Return PartialCriterionOutcome(failure, unavailable, applicable)
    End Function

    ''' <summary>
    ''' Every lowest-level heading must hold at least one leaf; a heading with no child element
    ''' other than a title is reported.
    ''' </summary>
    Private Shared Function ValidateLowestLevelHeadings(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            ' ContentInspections can yield more than one backbone per sequence. Each finding names
            ' the backbone it came from through inspection.ExpectedPath.
            For Each inspection As XmlInspection In ContentInspections(
                    session, sequence, criterionId, "empty lowest-level headings", findings, operationContext, unavailable)
                ' The paths were collected by ReadXmlInspection. One Error is reported per empty
                ' heading, so a backbone with three empty headings gives three findings.
                For Each headingPath As String In inspection.EmptyLowestHeadingPaths
                    operationContext.ThrowIfCancellationRequested()
                    findings.Add(CreateFinding(
                        criterionId,
                        "EMPTY_LOWEST_HEADING",
                        "A lowest-level heading must contain at least one leaf: " & headingPath & ".",
                        sequence,
                        RelativePath(sequence, inspection.ExpectedPath),
                        EctdValidationSeverity.Error))
                    failure = True
                Next
            Next
        Next

        ' No applicability flag is passed, so a sequence without empty headings counts as a pass.
        Return CombinedOutcome(failure, unavailable)
    End Function

    ''' <summary>
    ''' The frame of the per-leaf rules: every content leaf to which the rule applies is evaluated,
    ''' and each one that breaks it gets an Error finding with the given code.
    ''' </summary>
    Private Shared Function ValidateEachLeaf(
        session As ValidationSession,
        criterionId As String,
        scope As String,
        applies As Func(Of RawLeaf, Boolean),
        breaksRule As Func(Of RawLeaf, Boolean),
        code As String,
        message As Func(Of RawLeaf, String),
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            ' ContentLeaves receives the findings collection and the unavailable flag together
            ' with the scope text, which it uses to describe a backbone whose leaves could not be
            ' read.
            For Each leaf As RawLeaf In ContentLeaves(session, sequence, criterionId, scope, findings, operationContext, unavailable)
                operationContext.ThrowIfCancellationRequested()
                ' evaluated is set only for leaves that the predicate accepts. When no leaf in any
                ' sequence applies, PartialCriterionOutcome receives False and can treat the rule
                ' as not applicable.
                If Not applies(leaf) Then Continue For

                evaluated = True
                If breaksRule(leaf) Then
                    findings.Add(CreateLeafFinding(criterionId, code, message(leaf), sequence, leaf))
                    failure = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' Every leaf is in scope, delete leaves included. A missing checksum-type attribute reads as
    ''' an empty string through AttributeText and therefore breaks the rule.
    ''' </summary>
    Private Shared Function ValidateLeafChecksumTypes(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        ' "md5" and "MD5" are both accepted.
        Return ValidateEachLeaf(session, criterionId, "leaf checksum types",
                                Function(leaf) True,
                                Function(leaf) Not String.Equals(leaf.ChecksumType, "md5", StringComparison.OrdinalIgnoreCase),
                                "CHECKSUM_TYPE_INVALID",
                                Function(leaf) "The leaf checksum-type must be 'md5'; found '" & leaf.ChecksumType & "'.",
                                findings, operationContext)
    End Function

    ''' <summary>
    ''' Every leaf that carries a file must declare the MD5 checksum of that file. Delete leaves and
    ''' leaves without an href carry no file and are left to 11.4 and 11.5.
    ''' </summary>
    Private Shared Function ValidateLeafChecksums(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            For Each leaf As RawLeaf In ContentLeaves(session, sequence, criterionId, "leaf checksums", findings, operationContext, unavailable)
                operationContext.ThrowIfCancellationRequested()
                ' Href holds the first href attribute in any namespace. An empty value here means
                ' either no href attribute at all or an empty one, and both are left to the href
                ' criteria.
                If IsOperation(leaf, "delete") OrElse leaf.Href.Length = 0 Then Continue For

                evaluated = True
                Dim documentPath As String = String.Empty
                Dim reason As String = String.Empty
                ' When the target cannot be resolved, the reason text from TryResolveLeafFile is
                ' reported, and the leaf leaves the criterion open instead of failing it.
                If Not session.TryResolveLeafFile(sequence, leaf, documentPath, reason) Then
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "LEAF_TARGET_UNAVAILABLE",
                        "The leaf checksum could not be verified: " & reason & ".",
                        sequence,
                        leaf,
                        EctdValidationSeverity.Information))
                    unavailable = True
                    Continue For
                End If

                Dim actual As String
                Try
                    ' The MD5 is computed from the resolved file, as the index checksum is. Read
                    ' and hashing errors only mark the leaf unconfirmed.
                    actual = ComputeMd5(session, documentPath, operationContext)
                Catch ex As Exception When IsAccessException(ex) OrElse TypeOf ex Is CryptographicException
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "LEAF_TARGET_UNREADABLE",
                        "The file referenced by the leaf could not be read safely for checksum verification.",
                        sequence,
                        leaf,
                        EctdValidationSeverity.Information))
                    unavailable = True
                    Continue For
                End Try

                ' The declared checksum is trimmed and compared ignoring case. For example, "
                ' ABC…" with a leading space matches "abc…". An absent checksum attribute is empty
                ' and therefore counts as a mismatch Error; its shape is not judged separately.
                If Not String.Equals(leaf.Checksum.Trim(), actual, StringComparison.OrdinalIgnoreCase) Then
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "LEAF_CHECKSUM_MISMATCH",
                        "The leaf checksum does not match the MD5 checksum of the referenced file '" & leaf.Href & "'.",
                        sequence,
                        leaf))
                    failure = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' DirectTitleCount counts only direct title children, and Title is the first one, trimmed. Two
    ''' non-empty titles fail, and so does one title that holds only whitespace.
    ''' </summary>
    Private Shared Function ValidateLeafTitles(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Return ValidateEachLeaf(session, criterionId, "leaf titles",
                                Function(leaf) True,
                                Function(leaf) leaf.DirectTitleCount <> 1 OrElse String.IsNullOrWhiteSpace(leaf.Title),
                                "LEAF_TITLE_MISSING",
                                Function(leaf) "Every leaf must contain exactly one non-empty title element.",
                                findings, operationContext)
    End Function

    ''' <summary>
    ''' HasCanonicalXlinkHref requires exactly one href attribute, in the xlink namespace. An href
    ''' without a namespace, or a second href beside the canonical one, breaks the rule even when
    ''' its value is filled.
    ''' </summary>
    Private Shared Function ValidateRequiredLeafHrefs(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Return ValidateEachLeaf(session, criterionId, "leaf hrefs",
                                Function(leaf) IsOperation(leaf, "new", "replace", "append"),
                                Function(leaf) Not leaf.HasCanonicalXlinkHref OrElse String.IsNullOrWhiteSpace(leaf.Href),
                                "LEAF_HREF_MISSING",
                                Function(leaf) "A leaf with operation '" & leaf.Operation & "' must contain exactly one non-empty xlink:href.",
                                findings, operationContext)
    End Function

    ''' <summary>
    ''' HrefAttributeCount counts href attributes in any namespace. A delete leaf with href="" or
    ''' href=" " passes, while any non-blank value fails.
    ''' </summary>
    Private Shared Function ValidateDeleteLeafHrefs(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        ' An empty href attribute references nothing, so only a non-empty value counts.
        Return ValidateEachLeaf(session, criterionId, "delete leaf hrefs",
                                Function(leaf) IsOperation(leaf, "delete"),
                                Function(leaf) leaf.HrefAttributeCount > 0 AndAlso Not String.IsNullOrWhiteSpace(leaf.Href),
                                "DELETE_LEAF_HREF_PRESENT",
                                Function(leaf) "A leaf with operation 'delete' must not reference a file through xlink:href.",
                                findings, operationContext)
    End Function

    ''' <summary>
    ''' The file named by a new, replace or append leaf must exist. Absence is asserted only for a
    ''' target inside the leaf's own sequence while the inventory is complete; a target in another
    ''' sequence may belong to history outside the import.
    ''' </summary>
    Private Shared Function ValidateLeafHrefTargets(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            For Each leaf As RawLeaf In ContentLeaves(session, sequence, criterionId, "leaf href targets", findings, operationContext, unavailable)
                operationContext.ThrowIfCancellationRequested()
                ' Leaves without an href are skipped because the required-href criterion already
                ' reports them.
                If Not IsOperation(leaf, "new", "replace", "append") OrElse leaf.Href.Length = 0 Then Continue For

                evaluated = True
                Dim documentPath As String = String.Empty
                Dim reason As String = String.Empty
                ' A target that resolves needs no finding. Only unresolved hrefs go on to decide
                ' between missing and unconfirmed.
                If session.TryResolveLeafFile(sequence, leaf, documentPath, reason) Then Continue For

                Dim withinSequence As Boolean
                Try
                    Dim targetUri As Uri = Nothing
                    ' The href is resolved as a URI against the backbone file, and GetFullPath
                    ' collapses ".." segments. For example, "../0001/m1/x.pdf" in the backbone of
                    ' 0002 lands in sequence 0001, outside this root, so it only gets Information.
                    withinSequence = leaf.SourcePath.Length > 0 AndAlso
                        Uri.TryCreate(New Uri(leaf.SourcePath), leaf.Href, targetUri) AndAlso
                        targetUri.IsFile AndAlso
                        IsWithinSequenceRoot(session.SequenceRoot(sequence), Path.GetFullPath(targetUri.LocalPath))
                Catch ex As Exception When IsAccessException(ex) OrElse TypeOf ex Is UriFormatException
                    withinSequence = False
                End Try

                ' Absence is definite only if all three hold: the target lies inside this
                ' sequence, coverage is complete, and the reason text is exactly the
                ' inventory-miss message from TryResolveLeafFile. Any other reason text is
                ' reported as unconfirmed.
                If withinSequence AndAlso Not session.CoverageIncomplete AndAlso
                   String.Equals(reason,
                                 "the exact href target was not found uniquely in the preserved sequence inventory",
                                 StringComparison.Ordinal) Then
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "LEAF_TARGET_MISSING",
                        "The file '" & leaf.Href & "' referenced by the leaf does not exist in the sequence.",
                        sequence,
                        leaf))
                    failure = True
                Else
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "LEAF_TARGET_UNAVAILABLE",
                        "The file referenced by the leaf could not be confirmed: " & reason & ".",
                        sequence,
                        leaf,
                        EctdValidationSeverity.Information))
                    unavailable = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' A modified-file value made of whitespace counts as missing.
    ''' </summary>
    Private Shared Function ValidateRequiredModifiedFiles(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Return ValidateEachLeaf(session, criterionId, "modified-file attributes",
                                Function(leaf) IsOperation(leaf, "replace", "delete", "append"),
                                Function(leaf) String.IsNullOrWhiteSpace(leaf.ModifiedFile),
                                "MODIFIED_FILE_MISSING",
                                Function(leaf) "A leaf with operation '" & leaf.Operation & "' must contain a modified-file attribute.",
                                findings, operationContext)
    End Function

    ''' <summary>
    ''' Only a non-blank value breaks the rule. A new leaf with modified-file="" passes.
    ''' </summary>
    Private Shared Function ValidateNewLeafModifiedFiles(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Return ValidateEachLeaf(session, criterionId, "modified-file attributes",
                                Function(leaf) IsOperation(leaf, "new"),
                                Function(leaf) Not String.IsNullOrWhiteSpace(leaf.ModifiedFile),
                                "NEW_LEAF_MODIFIED_FILE_PRESENT",
                                Function(leaf) "A leaf with operation 'new' must not contain a modified-file value.",
                                findings, operationContext)
    End Function

    ''' <summary>
    ''' With bestPractice False, the modified-file must identify an existing, non-delete leaf of an
    ''' earlier imported sequence. With bestPractice True, that target should still be current: no
    ''' replace or delete in a sequence before the modifying one may have superseded it already.
    ''' </summary>
    Private Shared Function ValidateModifiedTargetHistory(
        session As ValidationSession,
        criterionId As String,
        bestPractice As Boolean,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim unavailable As Boolean
        ' All content leaves of every sequence are loaded once, so a target in any imported
        ' sequence can be found through the identity index.
        Dim leaves As List(Of RawLeaf) =
            LoadAllContentLeaves(session, criterionId, "modified-file targets", findings, operationContext, unavailable)
        Dim leafIndex As IReadOnlyDictionary(Of String, List(Of RawLeaf)) = BuildLeafIdentityIndex(leaves, operationContext)
        Dim failure As Boolean
        Dim evaluated As Boolean

        ' Every resolved target keeps the replace and delete leaves that modify it, so the best
        ' practice check can look for an earlier one.
        Dim supersedingLeaves As New Dictionary(Of RawLeaf, List(Of RawLeaf))()
        ' The first pass maps each modifying leaf to the target it resolves to. Only replace and
        ' delete leaves are recorded as superseding a target, so an append leaf never makes its
        ' target outdated.
        Dim resolvedTargets As New Dictionary(Of RawLeaf, RawLeaf)()
        For Each leaf As RawLeaf In leaves
            operationContext.ThrowIfCancellationRequested()
            If Not IsOperation(leaf, "replace", "delete", "append") OrElse String.IsNullOrWhiteSpace(leaf.ModifiedFile) Then Continue For
            Dim target As RawLeaf = Nothing
            Dim ignored As String = String.Empty
            If Not TryResolveModifiedLeaf(leaf, leafIndex, target, ignored) Then Continue For
            resolvedTargets(leaf) = target
            If IsOperation(leaf, "replace", "delete") Then
                Dim modifiers As List(Of RawLeaf) = Nothing
                If Not supersedingLeaves.TryGetValue(target, modifiers) Then
                    modifiers = New List(Of RawLeaf)()
                    supersedingLeaves.Add(target, modifiers)
                End If
                modifiers.Add(leaf)
            End If
        Next

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            ' SequenceLeaves restricts the loaded leaves to this sequence, so findings are
            ' reported in sequence order.
            For Each leaf As RawLeaf In SequenceLeaves(leaves, sequence)
                operationContext.ThrowIfCancellationRequested()
                If Not IsOperation(leaf, "replace", "delete", "append") OrElse String.IsNullOrWhiteSpace(leaf.ModifiedFile) Then Continue For

                evaluated = True
                Dim target As RawLeaf = Nothing
                ' A leaf is missing from resolvedTargets only when the first pass could not
                ' resolve it. Resolving again here serves only to obtain the reason text.
                If Not resolvedTargets.TryGetValue(leaf, target) Then
                    Dim reason As String = String.Empty
                    TryResolveModifiedLeaf(leaf, leafIndex, target, reason)
                    ' A target in a sequence that is not part of the import cannot be judged. Only
                    ' a target inside the imported history is a definite failure.
                    Dim targetKey As String = String.Empty
                    Dim normalizeReason As String = String.Empty
                    If bestPractice Then
                        ' 11.9 reports the unresolved target; here it only leaves the check open.
                        AddPartialLifecycleFinding(
                            criterionId,
                            "MODIFIED_TARGET_UNRESOLVED",
                            "At least one modified-file target could not be resolved in the imported history, so whether it was still current could not be checked.",
                            findings)
                        unavailable = True
                    ElseIf TryNormalizeModifiedIdentity(leaf, targetKey, normalizeReason) AndAlso
                           FindSequence(session.Snapshot, targetKey.Split("/"c)(0)) Is Nothing Then
                        findings.Add(CreateLeafFinding(
                            criterionId,
                            "MODIFIED_TARGET_HISTORY_UNAVAILABLE",
                            "The sequence holding the modified-file target is not part of the imported history.",
                            sequence,
                            leaf,
                            EctdValidationSeverity.Information))
                        unavailable = True
                    Else
                        findings.Add(CreateLeafFinding(
                            criterionId,
                            "MODIFIED_TARGET_INVALID",
                            "The modified-file does not identify a leaf of an earlier sequence: " & reason & ".",
                            sequence,
                            leaf))
                        failure = True
                    End If
                    Continue For
                End If

                ' Without best practice, the only further rule is that the target must not itself
                ' be a delete leaf.
                If Not bestPractice Then
                    If IsOperation(target, "delete") Then
                        findings.Add(CreateLeafFinding(
                            criterionId,
                            "MODIFIED_TARGET_DELETED",
                            "The modified-file identifies a delete leaf, which cannot be modified.",
                            sequence,
                            leaf))
                        failure = True
                    End If
                    Continue For
                End If

                Dim leafOrder As Integer
                ' NumberStyles.None accepts digits only, so "0004" parses as 4, while "4a" or " 4"
                ' fails. Such a leaf marks the check open without a finding.
                If Not Integer.TryParse(leaf.SequenceNumber, NumberStyles.None, CultureInfo.InvariantCulture, leafOrder) Then
                    unavailable = True
                    Continue For
                End If
                Dim modifiers As List(Of RawLeaf) = Nothing
                ' A target with no replace or delete leaf anywhere is still current, so there is
                ' nothing to report.
                If Not supersedingLeaves.TryGetValue(target, modifiers) Then Continue For
                ' Only a different modifier in a strictly lower sequence counts. For example, a
                ' target replaced in 0002 and then appended to in 0004 gives
                ' MODIFIED_TARGET_NOT_CURRENT, naming sequence 0002. A second modifier in the same
                ' sequence does not count.
                Dim earlier As RawLeaf = modifiers.FirstOrDefault(
                    Function(item)
                        Dim itemOrder As Integer
                        Return item IsNot leaf AndAlso
                               Integer.TryParse(item.SequenceNumber, NumberStyles.None, CultureInfo.InvariantCulture, itemOrder) AndAlso
                               itemOrder < leafOrder
                    End Function)
                If earlier IsNot Nothing Then
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "MODIFIED_TARGET_NOT_CURRENT",
                        "The modified-file target was already replaced or deleted in sequence " & earlier.SequenceNumber & "; the current version should be modified instead.",
                        sequence,
                        leaf,
                        EctdValidationSeverity.Warning))
                    ' failure is set even though the finding is only a Warning, so the
                    ' best-practice criterion reports a failing outcome.
                    failure = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' A replace, delete or append leaf must sit in the same CTD section as its target. The
    ''' comparison uses the section path with its defining attributes and ignores node-extensions.
    ''' </summary>
    Private Shared Function ValidateSameCtdSection(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim unavailable As Boolean
        Dim leaves As List(Of RawLeaf) =
            LoadAllContentLeaves(session, criterionId, "lifecycle CTD sections", findings, operationContext, unavailable)
        Dim leafIndex As IReadOnlyDictionary(Of String, List(Of RawLeaf)) = BuildLeafIdentityIndex(leaves, operationContext)
        Dim failure As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            For Each leaf As RawLeaf In SequenceLeaves(leaves, sequence)
                operationContext.ThrowIfCancellationRequested()
                If Not IsOperation(leaf, "replace", "delete", "append") OrElse String.IsNullOrWhiteSpace(leaf.ModifiedFile) Then Continue For

                evaluated = True
                Dim target As RawLeaf = Nothing
                Dim reason As String = String.Empty
                ' The check needs the target leaf itself, not just its identity, so a target
                ' outside the imported leaves leaves the criterion open.
                If Not TryResolveModifiedLeaf(leaf, leafIndex, target, reason) Then
                    ' Unresolved targets are reported by 11.9; here they only leave the check
                    ' open.
                    AddPartialLifecycleFinding(
                        criterionId,
                        "MODIFIED_TARGET_UNRESOLVED",
                        "At least one modified-file target could not be resolved in the imported history, so its CTD section could not be compared.",
                        findings)
                    unavailable = True
                    Continue For
                End If

                ' BaseCtdSectionKey leaves node-extensions out, so a leaf placed under a
                ' node-extension still matches a target that sits directly in the same heading. An
                ' empty key on the modifying leaf is always a mismatch.
                If leaf.BaseCtdSectionKey.Length = 0 OrElse
                   Not String.Equals(leaf.BaseCtdSectionKey, target.BaseCtdSectionKey, StringComparison.Ordinal) Then
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "CTD_SECTION_MISMATCH",
                        "The lifecycle operation must target a leaf in the same CTD section.",
                        sequence,
                        leaf))
                    failure = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' Leaf IDs are XML IDs, so they must be present and unique within each backbone file.
    ''' </summary>
    Private Shared Function ValidateUniqueLeafIds(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            For Each inspection As XmlInspection In ContentInspections(
                    session, sequence, criterionId, "leaf IDs", findings, operationContext, unavailable)
                operationContext.ThrowIfCancellationRequested()
                ' Each leaf without an ID is reported on its own and also makes the criterion
                ' evaluated.
                For Each leaf As RawLeaf In inspection.Leaves.Where(Function(item) String.IsNullOrWhiteSpace(item.LeafId))
                    evaluated = True
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "LEAF_ID_MISSING",
                        "The leaf at " & leaf.ElementPath & " has no ID.",
                        sequence,
                        leaf))
                    failure = True
                Next

                ' Grouping is per inspection and ordinal, so the same ID in two different
                ' backbones is allowed, while "L1" and "l1" are distinct. Three leaves with "L1"
                ' give one finding, on the first of them, saying it occurs 3 times.
                For Each duplicate In inspection.Leaves.
                        Where(Function(item) Not String.IsNullOrWhiteSpace(item.LeafId)).
                        GroupBy(Function(item) item.LeafId, StringComparer.Ordinal)
                    evaluated = True
                    If duplicate.Count() > 1 Then
                        findings.Add(CreateLeafFinding(
                            criterionId,
                            "LEAF_ID_DUPLICATE",
                            "Leaf ID '" & duplicate.Key & "' occurs " & duplicate.Count().ToString(CultureInfo.InvariantCulture) & " times in the same backbone.",
                            sequence,
                            duplicate.First()))
                        failure = True
                    End If
                Next
            Next
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' Within one sequence a leaf may be replaced or deleted by only one leaf. Targets are compared
    ''' through their normalized modified-file identity, so the target need not be imported.
    ''' </summary>
    Private Shared Function ValidateSingleReplacementOrDeletion(
        session As ValidationSession,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

        Dim failure As Boolean
        Dim unavailable As Boolean
        Dim evaluated As Boolean

        For Each sequence As EctdStoredSequence In OrderedSequences(session.Snapshot)
            ' The map is rebuilt for each sequence, so modifying the same target in two different
            ' sequences is not reported here.
            Dim modifiersByTarget As New Dictionary(Of String, List(Of RawLeaf))(StringComparer.Ordinal)
            For Each leaf As RawLeaf In ContentLeaves(session, sequence, criterionId, "replace and delete targets", findings, operationContext, unavailable)
                operationContext.ThrowIfCancellationRequested()
                If Not IsOperation(leaf, "replace", "delete") OrElse String.IsNullOrWhiteSpace(leaf.ModifiedFile) Then Continue For

                evaluated = True
                Dim targetKey As String = String.Empty
                Dim reason As String = String.Empty
                ' A value that cannot be normalized cannot be grouped, so it leaves the criterion
                ' open rather than failing it.
                If Not TryNormalizeModifiedIdentity(leaf, targetKey, reason) Then
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "MODIFIED_TARGET_UNRESOLVED",
                        "The modified-file target could not be identified: " & reason & ".",
                        sequence,
                        leaf,
                        EctdValidationSeverity.Information))
                    unavailable = True
                    Continue For
                End If
                Dim modifiers As List(Of RawLeaf) = Nothing
                If Not modifiersByTarget.TryGetValue(targetKey, modifiers) Then
                    modifiers = New List(Of RawLeaf)()
                    modifiersByTarget.Add(targetKey, modifiers)
                End If
                modifiers.Add(leaf)
            Next

            ' Every leaf after the first one on the same target gets its own error.
            For Each modifiers As List(Of RawLeaf) In modifiersByTarget.Values.Where(Function(item) item.Count > 1)
                For Each leaf As RawLeaf In modifiers.Skip(1)
                    findings.Add(CreateLeafFinding(
                        criterionId,
                        "TARGET_MODIFIED_MORE_THAN_ONCE",
                        "The leaf '" & leaf.ModifiedFile & "' is already replaced or deleted by another leaf of this sequence.",
                        sequence,
                        leaf))
                    failure = True
                Next
            Next
        Next

        Return PartialCriterionOutcome(failure, unavailable, evaluated)
    End Function

    ''' <summary>
    ''' Leaves a result untouched while coverage is complete. Otherwise the outcome can no longer
    ''' be global proof: a pass becomes Incomplete, a failure FailIncomplete, and one Information
    ''' finding says why. Calling it twice adds the finding only once.
    ''' </summary>
    Private Shared Function ApplyCoverageIncomplete(
        criterionId As String,
        result As EctdEuVc82AssetValidationResult,
        coverageIncomplete As Boolean) As EctdEuVc82AssetValidationResult

        ' A Nothing result is passed back unchanged, as is any result while coverage is complete.
        If Not coverageIncomplete OrElse result Is Nothing Then Return result

        ' The findings are copied into a new list, and a new result object is built, so the result
        ' passed in is left unchanged.
        Dim findings As New List(Of EctdEuVc82AssetFinding)(result.Findings)
        AddPartialLifecycleFinding(
            criterionId,
            "COVERAGE_INCOMPLETE",
            "The preserved source inventory was incomplete or changed during validation, so this result is not proof for the whole package.",
            findings)
        Return New EctdEuVc82AssetValidationResult(CombineWithIncomplete(result.Outcome), findings)
    End Function

    ''' <summary>
    ''' True when the envelope carries every requested piece of direct metadata unambiguously: a
    ''' country, one submission element (with at most one mode and one number), and single
    ''' non-empty submission type, submission-unit type and procedure type.
    ''' </summary>
    Private Shared Function EnvelopeSelected(
        envelope As RawEnvelope,
        requireCountry As Boolean,
        requireSingleSubmission As Boolean,
        requireSubmissionType As Boolean,
        requireSubmissionUnitType As Boolean,
        requireProcedureType As Boolean) As Boolean

        If envelope Is Nothing Then Return False
        If requireCountry AndAlso String.IsNullOrWhiteSpace(envelope.Country) Then Return False
        ' SubmissionTypes holds one entry per submission element, so two submission elements fail
        ' even if one lacks a type. Modes are collected only from submissions that have the
        ' attribute, so zero modes passes.
        If requireSingleSubmission AndAlso
           (envelope.SubmissionTypes.Count <> 1 OrElse
            envelope.SubmissionModes.Count > 1 OrElse
            envelope.SubmissionNumbers.Count > 1) Then Return False
        ' An empty string from SingleEnvelopeValue rejects the envelope. Each requirement is
        ' applied only when its flag is set.
        If requireSubmissionType AndAlso SingleEnvelopeValue(envelope.SubmissionTypes).Length = 0 Then Return False
        If requireSubmissionUnitType AndAlso SingleEnvelopeValue(envelope.SubmissionUnitTypes).Length = 0 Then Return False
        If requireProcedureType AndAlso SingleEnvelopeValue(envelope.ProcedureTypes).Length = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Full path with "/" separators and no trailing separator, so stored paths can be compared
    ''' by prefix. Blank or malformed input gives an empty string.
    ''' </summary>
    Private Shared Function NormalizeStoredPath(pathValue As String) As String
        If String.IsNullOrWhiteSpace(pathValue) Then Return String.Empty
        Try
            ' For example, "C:\data\seq\" becomes "C:/data/seq". The separator change makes stored
            ' paths written on either platform compare by prefix.
            Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(pathValue)).Replace("\"c, "/"c)
        Catch ex As Exception When IsAccessException(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads one backbone of a sequence once per session. Nothing means the file is absent,
    ''' changed, unreadable or not well-formed; that result is cached as well.
    ''' </summary>
    Private Shared Function InspectXml(
        session As ValidationSession,
        sequence As EctdStoredSequence,
        expectedPath As String,
        operationContext As DossierOperationContext) As XmlInspection

        If session Is Nothing OrElse sequence Is Nothing Then Return Nothing
        ' The key joins the sequence and the backbone's expected path, so index.xml and
        ' eu-regional.xml of one sequence are cached apart.
        Dim cacheKey As String = RelativePath(sequence, expectedPath)
        Dim inspection As XmlInspection = Nothing
        ' TryGetValue also succeeds for a cached Nothing, so a backbone that failed once is not
        ' read again in the same session.
        If session.XmlInspections.TryGetValue(cacheKey, inspection) Then Return inspection

        Dim sourcePath As String = ResolveFixedFile(session, sequence, expectedPath)
        If sourcePath.Length > 0 Then
            Try
                Dim document As XDocument = LoadXmlDocument(session, sourcePath, operationContext)
                inspection = ReadXmlInspection(document, session, sequence, expectedPath, sourcePath, operationContext)
            Catch ex As Exception When IsAccessException(ex) OrElse TypeOf ex Is XmlException
                inspection = Nothing
            End Try
        End If
        session.XmlInspections(cacheKey) = inspection
        Return inspection
    End Function

    ''' <summary>
    ''' The canonical file when the inventory holds it, otherwise the single file of that name
    ''' anywhere in the sequence; empty when there is none or more than one.
    ''' </summary>
    Private Shared Function ResolveFixedFile(
        session As ValidationSession,
        sequence As EctdStoredSequence,
        expectedPath As String) As String

        ' The exact inventory path wins, so a canonical copy is used even when stray copies exist
        ' elsewhere in the sequence.
        Dim exact As String = session.ResolveExactFile(sequence, expectedPath)
        If exact.Length > 0 Then Return exact
        Return ResolveBackboneCandidate(session, sequence, expectedPath)
    End Function

    ''' <summary>
    ''' Parses without fetching any DTD or entity: the DOCTYPE is read for its system identifier,
    ''' and the internal subset is bounded. Throws XmlException for malformed XML and IOException
    ''' when the file changed since discovery.
    ''' </summary>
    Private Shared Function LoadXmlDocument(
        session As ValidationSession,
        pathValue As String,
        operationContext As DossierOperationContext) As XDocument

        ' The limit is 1,048,576 characters, 1024 × 1024, on text produced by expanding entities
        ' declared in the internal subset.
        Const MaximumCharactersFromEntities As Long = 1048576
        If Not session.IsFileStable(pathValue) Then
            Throw New IOException("The XML file changed after physical discovery.")
        End If
        ' Parse lets the DOCTYPE be read, so its system identifier is available, and internal
        ' entities expand. With no resolver, no external DTD or entity is fetched.
        ' MaximumXmlCharacters caps the document as a whole.
        Dim settings As New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Parse,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = MaximumXmlCharacters,
            .MaxCharactersFromEntities = MaximumCharactersFromEntities,
            .IgnoreComments = True
        }
        Dim document As XDocument
        ' FileShare.Read lets other readers open the file but keeps writers out while it is
        ' parsed.
        Using stream As New FileStream(pathValue, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using reader As XmlReader = XmlReader.Create(stream, settings)
                document = XDocument.Load(reader, LoadOptions.None)
            End Using
        End Using
        ' Cancellation is checked before the second stability test, so a cancelled run does not
        ' report a changed file.
        operationContext.ThrowIfCancellationRequested()
        ' A change made during the parse is caught here. The document is then discarded through an
        ' IOException rather than returned.
        If Not session.IsFileStable(pathValue) Then
            Throw New IOException("The XML file changed while it was being read.")
        End If
        Return document
    End Function

    Private Shared Function ReadXmlInspection(
        document As XDocument,
        session As ValidationSession,
        sequence As EctdStoredSequence,
        expectedPath As String,
        sourcePath As String,
        operationContext As DossierOperationContext) As XmlInspection

        Dim root As XElement = document.Root
        ' The regional-only rules are chosen by comparing expectedPath ordinally with
        ' RegionalXmlPath. Every other path is treated as the ICH index.
        Dim regional As Boolean = String.Equals(expectedPath, RegionalXmlPath, StringComparison.Ordinal)

        ' Only processing instructions before the root element belong to the prolog.
        Dim stylesheetHrefs As New List(Of String)()
        For Each instruction As XProcessingInstruction In document.Nodes().
                TakeWhile(Function(node) TypeOf node IsNot XElement).
                OfType(Of XProcessingInstruction)().
                Where(Function(item) item.Target = "xml-stylesheet")
            ' The href pseudo-attribute may be in single or double quotes, and the first match is
            ' taken. For example, 'type="text/xsl" href="util/style/x.xsl"' yields
            ' "util/style/x.xsl". The one-second timeout bounds the match on long instruction
            ' data.
            Dim match As Match = Regex.Match(instruction.Data, "\bhref\s*=\s*(?:""(?<href>[^""]*)""|'(?<href>[^']*)')",
                                             RegexOptions.CultureInvariant, TimeSpan.FromSeconds(1))
            If match.Success Then stylesheetHrefs.Add(match.Groups("href").Value)
        Next

        ' Modified-file values resolve against the backbone's real place in the sequence, so the
        ' virtual path uses the file actually read.
        Dim actualPath As String = String.Empty
        ' When the read file cannot be placed relative to the sequence, the expected path stands
        ' in. For example, "0003" & "/" & "index.xml" gives "0003/index.xml".
        If Not TrySequenceRelativePath(session, sequence, sourcePath, actualPath) Then actualPath = expectedPath
        Dim virtualXmlPath As String = sequence.SequenceNumber & "/" & actualPath

        Dim envelopeIdentifiers As New List(Of IReadOnlyList(Of String))()
        Dim envelopeSequenceValues As New List(Of IReadOnlyList(Of String))()
        Dim envelopes As New List(Of RawEnvelope)()
        Dim leaves As New List(Of RawLeaf)()
        Dim emptyHeadingPaths As New List(Of String)()
        Dim emptyTitlePaths As New List(Of String)()
        Dim violations As New List(Of RawAttributeViolation)()

        ' Elements are visited in document order, so leaves, envelopes and heading paths keep the
        ' order of the file.
        For Each element As XElement In root.DescendantsAndSelf()
            operationContext.ThrowIfCancellationRequested()
            Dim name As String = element.Name.LocalName
            ' Reversing gives the ancestors from the root down, which the section keys and the
            ' nearest-ancestor lookups in ReadRawLeaf rely on.
            Dim ancestors As List(Of XElement) = element.Ancestors().Reverse().ToList()
            ' Envelope metadata and leaf content are not part of the heading tree.
            If ancestors.Any(Function(item) item.Name.LocalName = "eu-envelope" OrElse item.Name.LocalName = "leaf") Then
                Continue For
            End If

            If Not regional Then
                For Each attribute As XAttribute In element.Attributes().
                        Where(Function(item) item.Name.Namespace = XNamespace.None AndAlso
                                             IchReusableSectionAttributeNames.Contains(item.Name.LocalName))
                    Dim value As String = attribute.Value
                    ' For example, "-abc" or "abc " is a violation, while an empty value is not.
                    ' Attributes are checked only in the index backbone and only when they have no
                    ' namespace.
                    If value.Length > 0 AndAlso
                       (Char.IsWhiteSpace(value(0)) OrElse value(0) = "-"c OrElse
                        Char.IsWhiteSpace(value(value.Length - 1)) OrElse value(value.Length - 1) = "-"c) Then
                        violations.Add(New RawAttributeViolation(XmlElementPath(element), attribute.Name.LocalName))
                    End If
                Next
            End If

            Select Case name
                Case "eu-envelope"
                    ' The three lists receive one entry per envelope in the same order, so an
                    ' index is shared across identifiers, sequence values and envelopes.
                    For Each envelope As XElement In ChildElements(element, "envelope")
                        envelopeIdentifiers.Add(ChildValues(envelope, "identifier"))
                        envelopeSequenceValues.Add(ChildValues(envelope, "sequence"))
                        Dim submissions As List(Of XElement) = ChildElements(envelope, "submission")
                        envelopes.Add(New RawEnvelope(
                            AttributeText(envelope, "country"),
                            submissions.Select(Function(item) AttributeText(item, "type")),
                            submissions.Where(Function(item) item.Attribute("mode") IsNot Nothing).Select(Function(item) AttributeText(item, "mode")),
                            submissions.SelectMany(Function(item) ChildValues(item, "number")),
                            submissions.SelectMany(Function(item) ChildElements(item, "procedure-tracking")).SelectMany(Function(item) ChildValues(item, "number")),
                            ChildElements(envelope, "submission-unit").Select(Function(item) AttributeText(item, "type")),
                            ChildElements(envelope, "procedure").Select(Function(item) AttributeText(item, "type")),
                            ChildValues(envelope, "inn"),
                            ChildValues(envelope, "related-sequence")))
                    Next
                Case "leaf"
                    leaves.Add(ReadRawLeaf(element, ancestors, sequence, virtualXmlPath, expectedPath, sourcePath))
                Case "title"
                    ' Titles belong to the heading or node-extension that holds them.
                Case Else
                    ' A node-extension needs exactly one non-blank title. It is also tested below
                    ' as a heading, so one with only a title is reported by both rules.
                    If name = "node-extension" Then
                        Dim titles As List(Of XElement) = ChildElements(element, "title")
                        If titles.Count <> 1 OrElse String.IsNullOrWhiteSpace(titles(0).Value) Then
                            emptyTitlePaths.Add(XmlElementPath(element))
                        End If
                    End If
                    ' A heading whose only children are titles holds no leaf and no lower heading.
                    If element IsNot root AndAlso
                       Not element.Elements().Any(Function(item) item.Name.LocalName <> "title") Then
                        emptyHeadingPaths.Add(XmlElementPath(element))
                    End If
            End Select
        Next

        ' A missing DOCTYPE gives an empty system identifier instead of Nothing, and the reference
        ' and DTD criteria compare against that empty string.
        Return New XmlInspection(
            expectedPath,
            True,
            If(document.DocumentType?.SystemId, String.Empty),
            stylesheetHrefs,
            envelopeIdentifiers,
            envelopeSequenceValues,
            envelopes,
            leaves,
            emptyHeadingPaths,
            emptyTitlePaths,
            violations)
    End Function

    Private Shared Function ReadRawLeaf(
        element As XElement,
        ancestors As List(Of XElement),
        sequence As EctdStoredSequence,
        virtualXmlPath As String,
        expectedPath As String,
        sourcePath As String) As RawLeaf

        ' The href is canonical only as the single href attribute in the eCTD xlink namespace.
        Dim hrefAttributes As List(Of XAttribute) =
            element.Attributes().Where(Function(item) item.Name.LocalName = "href").ToList()
        Dim canonicalHref As Boolean =
            hrefAttributes.Count = 1 AndAlso hrefAttributes(0).Name.NamespaceName = XlinkNamespaceUri
        Dim titles As List(Of XElement) = ChildElements(element, "title")

        ' The nearest country attribute and country-scoped section apply to the leaf.
        Dim countryHolder As XElement = ancestors.LastOrDefault(Function(item) item.Attribute("country") IsNot Nothing)
        Dim scopedSection As XElement = ancestors.LastOrDefault(Function(item) CountryScopedSectionNames.Contains(item.Name.LocalName))

        ' Section keys join every heading from the root with its defining attributes. The base
        ' CTD key leaves node-extensions out; the full key names them by title.
        Dim sectionParts As New List(Of String)()
        Dim baseParts As New List(Of String)()
        For Each ancestor As XElement In ancestors
            If ancestor.Name.LocalName = "node-extension" Then
                ' A node-extension is named by its first title, trimmed. It enters only the full
                ' section key, which is why the base key ignores node-extensions.
                Dim title As XElement = ChildElements(ancestor, "title").FirstOrDefault()
                sectionParts.Add("node-extension[" & If(title?.Value.Trim(), String.Empty) & "]")
                Continue For
            End If
            ' The root element has no parent, so it contributes only its local name. Every lower
            ' heading carries its defining attributes.
            Dim part As String = If(ancestor.Parent Is Nothing, ancestor.Name.LocalName, SectionKeyPart(ancestor))
            sectionParts.Add(part)
            baseParts.Add(part)
        Next

        ' The arguments are positional, so their order must follow the RawLeaf constructor. The
        ' two keys at the end are the full section key and the base CTD key.
        Return New RawLeaf(
            sequence.SequenceNumber,
            virtualXmlPath,
            expectedPath,
            sourcePath,
            XmlElementPath(element),
            AttributeText(element, "ID"),
            AttributeText(element, "operation"),
            AttributeText(element, "modified-file"),
            hrefAttributes.Count,
            canonicalHref,
            If(hrefAttributes.Count > 0, hrefAttributes(0).Value, String.Empty),
            AttributeText(element, "checksum"),
            AttributeText(element, "checksum-type"),
            titles.Count,
            If(titles.Count > 0, titles(0).Value.Trim(), String.Empty),
            If(countryHolder Is Nothing, String.Empty, AttributeText(countryHolder, "country")),
            If(scopedSection?.Name.LocalName, String.Empty),
            ancestors.Any(Function(item) item.Name.LocalName = "node-extension"),
            ancestors.Any(Function(item) item.Name.LocalName.StartsWith("m3-2-a", StringComparison.Ordinal)),
            ancestors.Any(Function(item) item.Name.LocalName = "m1-additional-data"),
            String.Join("/", sectionParts),
            String.Join("/", baseParts))
    End Function

    ''' <summary>
    ''' Local name plus the attributes that distinguish one instance of a heading from another,
    ''' such as substance or country; the ID and foreign-namespace attributes are left out.
    ''' </summary>
    Private Shared Function SectionKeyPart(element As XElement) As String
        ' Attributes without a namespace, except ID, and attributes in the xml namespace are kept
        ' and sorted ordinally, so their order in the file does not matter. For example, <section
        ' b="2" a="1" ID="x"> gives "section[a=1;b=2]".
        Dim attributes As List(Of String) = element.Attributes().
            Where(Function(item) Not item.IsNamespaceDeclaration AndAlso
                                 ((item.Name.Namespace = XNamespace.None AndAlso item.Name.LocalName <> "ID") OrElse
                                  item.Name.NamespaceName = XmlNamespaceUri)).
            Select(Function(item) If(item.Name.NamespaceName = XmlNamespaceUri, "xml:", String.Empty) & item.Name.LocalName & "=" & item.Value).
            OrderBy(Function(item) item, StringComparer.Ordinal).
            ToList()
        If attributes.Count = 0 Then Return element.Name.LocalName
        Return element.Name.LocalName & "[" & String.Join(";", attributes) & "]"
    End Function

    ''' <summary>
    ''' Local names with 1-based positions among same-named siblings, for example
    ''' "/ectd[1]/m2-common-technical-document-summaries[1]/leaf[2]".
    ''' </summary>
    Private Shared Function XmlElementPath(element As XElement) As String
        ' The position counts earlier siblings with the same full name, namespace included, so the
        ' path distinguishes repeated headings.
        Return "/" & String.Join("/", element.AncestorsAndSelf().Reverse().Select(
            Function(item) item.Name.LocalName & "[" &
                (item.ElementsBeforeSelf().Count(Function(sibling) sibling.Name = item.Name) + 1).ToString(CultureInfo.InvariantCulture) & "]"))
    End Function

    Private Shared Function ChildElements(element As XElement, localName As String) As List(Of XElement)
        ' Only direct children are searched, and the namespace is ignored.
        Return element.Elements().Where(Function(item) item.Name.LocalName = localName).ToList()
    End Function

    Private Shared Function ChildValues(element As XElement, localName As String) As IReadOnlyList(Of String)
        ' Value includes the text of any descendants, and each value is trimmed, so "  X " becomes
        ' "X".
        Return ChildElements(element, localName).Select(Function(item) item.Value.Trim()).ToList()
    End Function

    Private Shared Function AttributeText(element As XElement, localName As String) As String
        ' Only an attribute without a namespace is found. A missing attribute yields an empty
        ' string, never Nothing.
        Return If(element.Attribute(localName)?.Value, String.Empty)
    End Function

    ''' <summary>
    ''' The regional inspection of a sequence whose EU Module 1 DTD family carries the UUID, or
    ''' Nothing. An unreadable backbone or an unrecognised DTD family adds an Information finding
    ''' and sets incomplete; an older family is simply not applicable.
    ''' </summary>
    Private Shared Function UuidInspection(
        session As ValidationSession,
        sequence As EctdStoredSequence,
        criterionId As String,
        findings As ICollection(Of EctdEuVc82AssetFinding),
        operationContext As DossierOperationContext,
        ByRef incomplete As Boolean) As XmlInspection

        ' RegionalEnvelopeInspection receives incomplete as well and can set it before any DTD
        ' family is looked at.
        Dim inspection As XmlInspection =
            RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
        If inspection Is Nothing Then Return Nothing

        ' Applicability is worked out again on every call, so each of the three UUID criteria
        ' settles it for itself.
        Select Case UuidApplicabilityFor(session, sequence, operationContext)
            Case UuidApplicability.Required
                Return inspection
            Case UuidApplicability.NotApplicable
                Return Nothing
            Case Else
                findings.Add(CreateFinding(
                    criterionId,
                    "UUID_APPLICABILITY_UNKNOWN",
                    "The EU Module 1 DTD of the sequence is missing or not a published version, so whether the envelope must carry a UUID could not be determined.",
                    sequence,
                    RelativePath(sequence, RegionalDtdPath),
                    EctdValidationSeverity.Information))
                incomplete = True
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The UUID envelope element exists from EU Module 1 version 3.1. The family is recognised from
    ''' the checksum of the sequence's own util/dtd/eu-regional.dtd.
    ''' </summary>
    Private Shared Function UuidApplicabilityFor(
        session As ValidationSession,
        sequence As EctdStoredSequence,
        operationContext As DossierOperationContext) As UuidApplicability

        ' Only the exact inventory path is accepted here. There is no fallback search for a
        ' same-named DTD elsewhere in the sequence.
        Dim dtdPath As String = session.ResolveExactFile(sequence, RegionalDtdPath)
        If dtdPath.Length = 0 Then Return UuidApplicability.Unknown
        Dim version As String
        Try
            ' The MD5 of the sequence's own DTD is mapped to a family version by the session. An
            ' empty version means the checksum matches no recognised family.
            version = session.ResolveRegionalDtdFamilyVersion(ComputeMd5(session, dtdPath, operationContext))
        Catch ex As Exception When IsAccessException(ex) OrElse TypeOf ex Is CryptographicException
            Return UuidApplicability.Unknown
        End Try
        If version.Length = 0 Then Return UuidApplicability.Unknown
        ' Only a family reported as exactly "3.1" requires the UUID. Any other recognised version
        ' is treated as not applicable.
        Return If(version = "3.1", UuidApplicability.Required, UuidApplicability.NotApplicable)
    End Function

End Class

End Namespace
