' Checks the envelope metadata and file layout of each sequence in a snapshot against a set of
' backbone criteria. Most validators follow one pattern: walk the sequences from OrderedSequences,
' get an envelope inspection through RegionalEnvelopeInspection, call InspectEnvelopeShape with
' criterion-specific flags, then test each envelope. Three booleans are tracked across all
' sequences and combined by PartialCriterionOutcome: whether any rule was broken, whether some
' input could not be checked, and whether any envelope or file fell under the rule at all. The
' file-format and path-length checks instead walk each sequence's file list from the session.
' Cancellation is polled once per envelope or file, so findings already added stay in the caller's
' collection if the run is stopped.
Imports System.Globalization
Imports System.IO

Namespace Ectd.Validation
    Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

        ''' <summary>
        ''' Initial and reformat units must list at least one related sequence, and every listed
        ''' value must equal the folder name of the sequence being checked. For example, with
        ''' current sequence "0000", a list of ["0000"] passes, while [] or ["0000","0001"] each add
        ''' one error.
        ''' </summary>
        Private Shared Function ValidateInitialRelatedSequences(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            ' These three flags are shared by every sequence and envelope in the loop and are only
            ' ever set to True, so a single hit anywhere decides the outcome.
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim inspection = RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
                ' A Nothing inspection means this sequence cannot be examined, so it is skipped
                ' rather than reported as a violation.
                If inspection Is Nothing Then Continue For

                InspectEnvelopeShape(inspection, sequence, criterionId, findings, incomplete, False, False, False, True, False)
                Dim currentSequence = SequenceFolderName(session, sequence)
                ' Without a folder name there is nothing to compare related sequences with, so the
                ' sequence counts as incomplete instead of producing false errors.
                If currentSequence.Length = 0 Then
                    incomplete = True
                    Continue For
                End If

                For Each envelope In inspection.Envelopes
                    operationContext.ThrowIfCancellationRequested()

                    Dim submissionUnitType = SingleEnvelopeValue(envelope.SubmissionUnitTypes)
                    ' An empty or multi-valued unit type matches neither literal, so it is skipped
                    ' and does not make the criterion applicable.
                    If submissionUnitType <> "initial" AndAlso submissionUnitType <> "reformat" Then
                        Continue For
                    End If

                    applicable = True
                    ' The Count test is needed because All returns True on an empty list. Without
                    ' it, an initial unit with no related sequence would pass.
                    If envelope.RelatedSequences.Count > 0 AndAlso
                       envelope.RelatedSequences.All(Function(relatedSequence) relatedSequence = currentSequence) Then
                        Continue For
                    End If

                    findings.Add(CreateFinding(criterionId, "INITIAL_RELATED_SEQUENCE_INVALID",
                        "Every related-sequence of an initial or reformat submission unit must equal the current sequence '" & currentSequence & "'.",
                        sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Error))
                    violationFound = True
                Next
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' This is the reverse of the initial rule: any other unit type must not name its own
        ''' sequence as a related sequence. For example, a "variation" unit in folder "0003" that
        ''' relates to ["0000","0003"] adds one error, while ["0000"] passes.
        ''' </summary>
        Private Shared Function ValidateLifecycleRelatedSequences(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim inspection = RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
                If inspection Is Nothing Then Continue For

                InspectEnvelopeShape(inspection, sequence, criterionId, findings, incomplete, False, False, False, True, False)
                Dim currentSequence = SequenceFolderName(session, sequence)
                If currentSequence.Length = 0 Then
                    incomplete = True
                    Continue For
                End If

                For Each envelope In inspection.Envelopes
                    operationContext.ThrowIfCancellationRequested()

                    Dim submissionUnitType = SingleEnvelopeValue(envelope.SubmissionUnitTypes)
                    ' An empty unit type is skipped here explicitly, because unlike the initial
                    ' check it would otherwise count as "other than initial or reformat".
                    If submissionUnitType.Length = 0 OrElse submissionUnitType = "initial" OrElse submissionUnitType = "reformat" Then
                        Continue For
                    End If

                    applicable = True
                    ' Ordinal comparison means "0003" and a differently cased or padded value are
                    ' treated as different sequences.
                    If Not envelope.RelatedSequences.Contains(currentSequence, StringComparer.Ordinal) Then
                        Continue For
                    End If

                    findings.Add(CreateFinding(criterionId, "LIFECYCLE_RELATED_SEQUENCE_INVALID",
                        "A submission unit other than initial or reformat must not relate to its current sequence '" & currentSequence & "'.",
                        sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Error))
                    violationFound = True
                Next
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' Only envelopes whose single submission type is "maa" and whose single unit type is
        ''' "initial" are tested. At least one INN entry that is not null or whitespace satisfies
        ''' the rule.
        ''' </summary>
        Private Shared Function ValidateInitialMaaInn(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim inspection = RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
                If inspection Is Nothing Then Continue For

                InspectEnvelopeShape(inspection, sequence, criterionId, findings, incomplete, False, False, True, True, False)
                For Each envelope In inspection.Envelopes
                    operationContext.ThrowIfCancellationRequested()
                    If Not HasSingleEnvelopeValue(envelope.SubmissionTypes, "maa") OrElse
                       Not HasSingleEnvelopeValue(envelope.SubmissionUnitTypes, "initial") Then Continue For

                    applicable = True
                    ' Blank or whitespace-only INN entries do not count, so [" ", ""] still raises
                    ' the error.
                    If envelope.InnValues.Any(Function(item) Not String.IsNullOrWhiteSpace(item)) Then Continue For

                    findings.Add(CreateFinding(criterionId, "INITIAL_MAA_INN_MISSING",
                        "An initial MAA envelope must contain a non-empty INN value.", sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Error))
                    violationFound = True
                Next
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' Envelopes whose country is exactly "edqm" (ordinal, so "EDQM" does not match) must have
        ''' the procedure type "centralised".
        ''' </summary>
        Private Shared Function ValidateEdqmProcedure(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim inspection = RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
                If inspection Is Nothing Then Continue For

                InspectEnvelopeShape(inspection, sequence, criterionId, findings, incomplete, True, False, False, False, True)
                For Each envelope In inspection.Envelopes
                    operationContext.ThrowIfCancellationRequested()
                    If Not String.Equals(envelope.Country, "edqm", StringComparison.Ordinal) Then Continue For

                    applicable = True
                    Dim procedureType = SingleEnvelopeValue(envelope.ProcedureTypes)
                    ' An empty single procedure type is not treated as a violation here. Only a
                    ' present, different value is reported.
                    If procedureType.Length = 0 OrElse String.Equals(procedureType, "centralised", StringComparison.Ordinal) Then Continue For

                    findings.Add(CreateFinding(criterionId, "EDQM_PROCEDURE_INVALID",
                        "An envelope with country 'edqm' must use procedure type 'centralised'.", sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Error))
                    violationFound = True
                Next
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' Grouping and worksharing envelopes, except those of type "psusa", should carry a
        ''' non-blank submission number. For example, mode "worksharing", type "variation" and
        ''' numbers ["", " "] give one warning, while mode "grouping" with type "psusa" is skipped.
        ''' </summary>
        Private Shared Function ValidateSubmissionNumberRequired(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim inspection = RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
                If inspection Is Nothing Then Continue For

                InspectEnvelopeShape(inspection, sequence, criterionId, findings, incomplete, False, False, True, False, False)
                For Each envelope In inspection.Envelopes
                    operationContext.ThrowIfCancellationRequested()

                    Dim submissionType = SingleEnvelopeValue(envelope.SubmissionTypes)
                    ' Envelopes with no usable single submission type are left out before the mode
                    ' is read, so they never make the criterion applicable.
                    If submissionType.Length = 0 Then Continue For
                    Dim submissionMode = SingleEnvelopeValue(envelope.SubmissionModes)
                    If (submissionMode <> "grouping" AndAlso submissionMode <> "worksharing") OrElse
                       submissionType = "psusa" Then Continue For

                    applicable = True
                    If envelope.SubmissionNumbers.Any(Function(item) Not String.IsNullOrWhiteSpace(item)) Then Continue For

                    findings.Add(CreateFinding(criterionId, "SUBMISSION_NUMBER_MISSING",
                        "Grouping and worksharing submissions other than PSUSA should contain a non-empty direct submission number.", sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Warning))
                    violationFound = True
                Next
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' This is the counterpart of the required-number rule. When modes are present and none is
        ''' grouping or worksharing, any submission number entry is flagged.
        ''' </summary>
        Private Shared Function ValidateSubmissionNumberProhibited(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim inspection = RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
                If inspection Is Nothing Then Continue For

                InspectEnvelopeShape(inspection, sequence, criterionId, findings, incomplete, False, True, False, False, False)
                For Each envelope In inspection.Envelopes
                    operationContext.ThrowIfCancellationRequested()
                    ' Unlike the required check, this tests every listed mode with Any instead of
                    ' a single value. A mode list that contains "grouping" anywhere exempts the
                    ' envelope.
                    If envelope.SubmissionModes.Count = 0 OrElse
                       envelope.SubmissionModes.Any(Function(mode) mode = "grouping" OrElse mode = "worksharing") Then Continue For

                    applicable = True
                    ' Count is used rather than a whitespace test, so even a single blank number
                    ' entry produces the warning.
                    If envelope.SubmissionNumbers.Count = 0 Then Continue For
                    findings.Add(CreateFinding(criterionId, "SUBMISSION_NUMBER_PROHIBITED",
                        "A direct submission number should not be present when submission mode is neither grouping nor worksharing.", sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Warning))
                    violationFound = True
                Next
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' Any envelope with at least one submission mode should carry a non-blank
        ''' procedure-tracking number. After the loop, the criterion is always marked incomplete
        ''' whenever it applied.
        ''' </summary>
        Private Shared Function ValidateProcedureTrackingNumbers(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim inspection = RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
                If inspection Is Nothing Then Continue For

                InspectEnvelopeShape(inspection, sequence, criterionId, findings, incomplete, False, True, False, False, False)
                For Each envelope In inspection.Envelopes
                    operationContext.ThrowIfCancellationRequested()
                    If envelope.SubmissionModes.Count = 0 Then Continue For

                    applicable = True
                    If envelope.ProcedureTrackingNumbers.Any(Function(item) Not String.IsNullOrWhiteSpace(item)) Then Continue For

                    findings.Add(CreateFinding(criterionId, "PROCEDURE_TRACKING_NUMBER_MISSING",
                        "The envelope should contain a non-empty procedure-tracking number when one is available.", sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Warning))
                    violationFound = True
                Next
            Next

            ' The partial finding and the incomplete flag are added once per run, not once per
            ' envelope. This is because the XML alone cannot settle whether a number was due or
            ' correct, so a clean run still reports partial coverage.
            If applicable Then
                AddPartialLifecycleFinding(criterionId, "PROCEDURE_CONTEXT_PARTIAL",
                    "Procedure-tracking presence was checked, but the preserved XML cannot prove whether a number was available or whether the supplied value is the correct regulatory activity number.", findings)
                incomplete = True
            End If
            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' This method is shared by several criteria. The caller supplies the mode to match and the
        ''' submission types that may be used with it. Envelopes whose single mode equals
        ''' requiredMode exactly are tested, and any other type gives a warning that names both
        ''' values.
        ''' </summary>
        Private Shared Function ValidateSubmissionModeTypes(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, requiredMode As String, allowedSubmissionTypes As IEnumerable(Of String), findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            ' The allowed types are copied into an ordinal set once, so each envelope lookup is
            ' case-sensitive and does not re-enumerate the caller's sequence.
            Dim allowedTypes = New HashSet(Of String)(allowedSubmissionTypes, StringComparer.Ordinal)
            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim inspection = RegionalEnvelopeInspection(session, sequence, criterionId, findings, operationContext, incomplete)
                If inspection Is Nothing Then Continue For

                InspectEnvelopeShape(inspection, sequence, criterionId, findings, incomplete, False, False, True, False, False)
                For Each envelope In inspection.Envelopes
                    operationContext.ThrowIfCancellationRequested()
                    Dim submissionType = SingleEnvelopeValue(envelope.SubmissionTypes)
                    If submissionType.Length = 0 OrElse
                       Not String.Equals(SingleEnvelopeValue(envelope.SubmissionModes), requiredMode, StringComparison.Ordinal) Then Continue For

                    applicable = True
                    If Not allowedTypes.Contains(submissionType) Then
                        findings.Add(CreateFinding(criterionId, "SUBMISSION_MODE_TYPE_INVALID",
                            "Submission mode '" & requiredMode & "' should not be combined with submission type '" & submissionType & "'.", sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Warning))
                        violationFound = True
                    End If
                Next
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' This covers two criteria. moduleOne picks the scope ("m1/" and "util/" paths) and the
        ''' matching allow-list, and otherwise files under "m2/" to "m5/" are checked. Files outside
        ''' the chosen scope are ignored and do not make the criterion applicable.
        ''' </summary>
        Private Shared Function ValidateAcceptableFileFormats(
                session As EctdEuVc82BackboneValidator.ValidationSession,
                criterionId As String,
                moduleOne As Boolean,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim violationFound As Boolean
            Dim incomplete As Boolean
            Dim applicable As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                For Each filePath In session.SequenceFiles(sequence)
                    operationContext.ThrowIfCancellationRequested()
                    Dim sequenceRelativePath = String.Empty
                    ' A file whose path cannot be made relative to its sequence cannot be placed
                    ' in a module, so it marks the run incomplete instead of being judged.
                    If Not TrySequenceRelativePath(session, sequence, filePath, sequenceRelativePath) Then
                        incomplete = True
                        Continue For
                    End If

                    ' Lowercasing makes both the folder prefixes and the extension tests
                    ' case-insensitive. For example, "M1/EU/13-pi/132-Mockup/Box.PNG" is checked
                    ' as ".png" under the mockup folder and is accepted. The finding still reports
                    ' the path in its original case.
                    Dim relativePathValue = sequenceRelativePath.ToLowerInvariant()
                    Dim inApplicableScope =
                        If(moduleOne,
                           relativePathValue.StartsWith("m1/", StringComparison.Ordinal) OrElse
                           relativePathValue.StartsWith("util/", StringComparison.Ordinal),
                           relativePathValue.StartsWith("m2/", StringComparison.Ordinal) OrElse
                           relativePathValue.StartsWith("m3/", StringComparison.Ordinal) OrElse
                           relativePathValue.StartsWith("m4/", StringComparison.Ordinal) OrElse
                           relativePathValue.StartsWith("m5/", StringComparison.Ordinal))
                    If Not inApplicableScope Then
                        Continue For
                    End If

                    applicable = True
                    If Not If(moduleOne,
                              IsModuleOneFormatAllowed(relativePathValue),
                              IsModuleTwoToFiveFormatAllowed(relativePathValue)) Then
                        findings.Add(CreateFinding(criterionId, "FILE_FORMAT_NOT_ACCEPTED",
                            "The file extension is not accepted at this eCTD location by the EU accepted-file-formats matrix dated June 2024.", sequence, RelativePath(sequence, sequenceRelativePath), EctdValidationSeverity.Warning))
                        violationFound = True
                    End If
                Next
            Next

            Return PartialCriterionOutcome(violationFound, incomplete, applicable)
        End Function

        ''' <summary>
        ''' The allow-list rules are tested in turn and the first match accepts the file. Any file
        ''' that matches no rule is rejected. The input is expected to be lowercased already.
        ''' </summary>
        Private Shared Function IsModuleOneFormatAllowed(relativePathValue As String) As Boolean
            Dim extension = Path.GetExtension(relativePathValue)
            ' PDF is accepted anywhere under "m1/" but not under "util/". For example,
            ' "util/readme.pdf" falls through every rule and returns False.
            If relativePathValue.StartsWith("m1/", StringComparison.Ordinal) AndAlso
               extension = ".pdf" Then
                Return True
            End If

            If relativePathValue.StartsWith("m1/eu/13-pi/", StringComparison.Ordinal) AndAlso
               extension = ".mp4" Then
                Return True
            End If

            ' Image extensions are limited to the mockup and specimen subfolders. A ".png"
            ' elsewhere in "m1/eu/13-pi/" is rejected, even though ".mp4" and ".xml" are accepted
            ' there.
            If (relativePathValue.StartsWith("m1/eu/13-pi/132-mockup/", StringComparison.Ordinal) OrElse
                relativePathValue.StartsWith("m1/eu/13-pi/133-specimen/", StringComparison.Ordinal)) AndAlso
               {".bmp", ".gif", ".jpg", ".jpeg", ".png"}.Contains(extension, StringComparer.Ordinal) Then
                Return True
            End If

            If (relativePathValue.StartsWith("m1/eu/12-form/", StringComparison.Ordinal) OrElse
                relativePathValue.StartsWith("m1/eu/13-pi/", StringComparison.Ordinal) OrElse
                relativePathValue = RegionalXmlPath) AndAlso
               extension = ".xml" Then
                Return True
            End If

            If relativePathValue.StartsWith("util/dtd/", StringComparison.Ordinal) AndAlso
               {".dtd", ".mod"}.Contains(extension, StringComparer.Ordinal) Then
                Return True
            End If

            ' This is the last rule: a stylesheet is accepted only under "util/style/". Everything
            ' else in module one or util returns False here, including files with no extension,
            ' for which Path.GetExtension gives an empty string.
            Return relativePathValue.StartsWith("util/style/", StringComparison.Ordinal) AndAlso
                   extension = ".xsl"
        End Function

        ''' <summary>
        ''' moduleNumber is the first path segment, so "m3/32-body-data/x.xpt" gives "m3" and is
        ''' accepted, while "m3/32-body-data/clip.mp4" is rejected. PDF is accepted in every module
        ''' before the module is looked at.
        ''' </summary>
        Private Shared Function IsModuleTwoToFiveFormatAllowed(relativePathValue As String) As Boolean
            Dim extension = Path.GetExtension(relativePathValue)
            Dim moduleNumber = relativePathValue.Split("/"c)(0)
            If extension = ".pdf" Then
                Return True
            End If

            If extension = ".mp4" Then
                Return moduleNumber = "m2" OrElse moduleNumber = "m5"
            End If

            If {".xml", ".xsd", ".xsl"}.Contains(extension, StringComparer.Ordinal) Then
                Return moduleNumber = "m4" OrElse moduleNumber = "m5"
            End If

            If extension = ".csv" Then
                ' CSV is accepted only in this one population-PK report folder. The rule uses a
                ' full prefix rather than the module number.
                Return relativePathValue.StartsWith("m5/53-clin-stud-rep/533-rep-human-pk-stud/5335-popul-pk-stud-rep/", StringComparison.Ordinal)
            End If

            If {".svg", ".xpt"}.Contains(extension, StringComparer.Ordinal) Then
                Return moduleNumber = "m3" OrElse moduleNumber = "m4" OrElse moduleNumber = "m5"
            End If

            ' Text and spreadsheet files are accepted only in m5. Any other extension, or no
            ' extension at all, ends up here and returns False.
            Return moduleNumber = "m5" AndAlso
                   {".txt", ".xlsx"}.Contains(extension, StringComparer.Ordinal)
        End Function

        ''' <summary>
        ''' Each file path is measured from the first digit of the sequence folder name. For
        ''' example, folder "seq0003" gives the suffix "0003", so "m1/eu/x.pdf" is counted as
        ''' "0003/m1/eu/x.pdf". A counted length above 180 is an error, and exactly 180 is allowed.
        ''' </summary>
        Private Shared Function ValidatePathLengths(session As EctdEuVc82BackboneValidator.ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
            Dim violationFound As Boolean
            Dim incomplete As Boolean

            For Each sequence In OrderedSequences(session.Snapshot)
                Dim folderName = SequenceFolderName(session, sequence)
                ' An empty folder name also gives -1 here. It is then reported as an information
                ' finding and the whole sequence is skipped as incomplete.
                Dim digitIndex = folderName.IndexOfAny("0123456789".ToCharArray())
                If digitIndex < 0 Then
                    findings.Add(CreateFinding(criterionId, "SEQUENCE_PATH_START_UNKNOWN",
                        "The physical sequence folder contains no digit from which the EU path length can be counted.", sequence, NormalizeRelativePath(sequence.SourceRootRelativePath), EctdValidationSeverity.Information))
                    incomplete = True
                    Continue For
                End If

                Dim pathSuffix = folderName.Substring(digitIndex)
                For Each filePath In session.SequenceFiles(sequence)
                    operationContext.ThrowIfCancellationRequested()
                    Dim relativePathValue = String.Empty
                    If Not TrySequenceRelativePath(session, sequence, filePath, relativePathValue) Then
                        incomplete = True
                        Continue For
                    End If

                    ' The length is counted on the path as the session returns it, without
                    ' lowercasing or other normalisation. The separator is a single "/".
                    Dim countedPath = pathSuffix & "/" & relativePathValue
                    If countedPath.Length <= 180 Then Continue For

                    findings.Add(CreateFinding(criterionId, "PATH_TOO_LONG",
                        "The path counted from the first digit of the sequence folder is " & countedPath.Length.ToString(CultureInfo.InvariantCulture) & " characters; the EU maximum is 180.", sequence, RelativePath(sequence, relativePathValue), EctdValidationSeverity.Error))
                    violationFound = True
                Next
            Next

            ' Applicability is passed as True unconditionally, because every sequence and file is
            ' within the scope of the path-length rule.
            Return PartialCriterionOutcome(violationFound, incomplete, True)
        End Function
    End Class
End Namespace
