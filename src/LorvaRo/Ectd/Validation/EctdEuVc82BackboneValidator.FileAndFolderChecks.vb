' Applies EU eCTD file-and-folder criteria to each sequence of the session snapshot, in the order
' OrderedSequences gives. Each criterion reads either the physical inventory (SequenceRoot,
' SequenceFiles, SequenceDirectories) or the regional leaves and envelopes that
' RegionalEnvelopeInspection and ContentLeaves provide. Every validator keeps two flags, emitted
' and partial, adds findings to the caller's collection, and passes the flags to
' PartialCriterionOutcome, so incomplete coverage is reported rather than treated as a pass. Error
' and warning findings set emitted, while information findings and partial-lifecycle notes set
' partial. Partial is also raised without a finding when a root or relative path cannot be
' established, and cancellation is checked inside the loops so a long inventory can be abandoned
' between entries.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Ectd.Validation

Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

    ''' <summary>
    ''' Validates EU file and folder name lengths from the physical eCTD tree.
    ''' </summary>
    ''' <param name="session">Meticulous validation session.</param>
    ''' <param name="criterionId">Workbook criterion number.</param>
    ''' <param name="directories">True when folder names are evaluated; false for file names.</param>
    ''' <param name="findings">Findings collected during this invocation.</param>
    ''' <param name="operationContext">Progress and cancellation context.</param>
    ''' <returns>Outcome that exposes partial coverage explicitly.</returns>
    Private Shared Function ValidateEntryNameLengths(session As ValidationSession,
                                                     criterionId As String,
                                                     directories As Boolean,
                                                     findings As ICollection(Of EctdEuVc82AssetFinding),
                                                     operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        ' emitted records that this call added at least one error-level finding, and partial
        ' records that some entry or sequence could not be judged; both start False and are only
        ' ever raised, never cleared.
        Dim emitted As Boolean = False
        Dim [partial] As Boolean = False

        For Each sequence In OrderedSequences(session.Snapshot)
            Dim sequenceRoot As String = session.SequenceRoot(sequence)
            ' For folders, only paths whose normalized form is longer than the sequence root are
            ' kept, which drops the sequence root folder itself from the physical pass; the root
            ' is judged separately after the loop through SequenceFolderName. Files are taken
            ' unfiltered. When the root is empty, every non-empty normalized path passes the
            ' filter and partial is raised below.
            Dim entries As IEnumerable(Of String) = If(
                directories,
                session.SequenceDirectories(sequence).
               Where(Function(item) NormalizeStoredPath(item).Length > sequenceRoot.Length),
                session.SequenceFiles(sequence))
            For Each absolutePath As String In entries
                operationContext.ThrowIfCancellationRequested()
                ' TrimEndingDirectorySeparator comes first because Path.GetFileName returns an
                ' empty string for a path ending in a separator; for "…/m1/eu/" the trim yields
                ' "…/m1/eu" and the name "eu".
                Dim entryName As String =
                    Path.GetFileName(Path.TrimEndingDirectorySeparator(absolutePath))
                ' The limit is inclusive: a 64-character name passes and a 65-character one
                ' produces a finding. Length counts UTF-16 code units, and for files the extension
                ' is included.
                If entryName.Length > 64 Then
                    ' The count is formatted with the invariant culture so the message does not
                    ' vary with the machine's regional settings; the reported path is relative to
                    ' the stored root, not to the sequence.
                    findings.Add(CreateFinding(criterionId,
                                               If(directories, "FOLDER_NAME_TOO_LONG", "FILE_NAME_TOO_LONG"),
                                               $"The {If(directories, "folder name", "file name including its extension")} is {entryName.Length.ToString(Globalization.CultureInfo.InvariantCulture)} characters; the EU maximum is 64.",
                                               sequence,
                                               StoredRelativePath(session.StoredRoot, absolutePath),
                                               EctdValidationSeverity.[Error]))
                    emitted = True
                End If
            Next

            ' An unknown sequence root leaves the root folder unchecked, so the criterion is
            ' marked partial without a finding; only a folder call goes on to test the sequence
            ' folder name.
            If sequenceRoot.Length = 0 Then
                [partial] = True
            ElseIf directories Then
                Dim folderName As String = SequenceFolderName(session, sequence)
                ' An empty name from SequenceFolderName likewise means the root folder could not
                ' be named, which is treated as partial coverage rather than as a pass.
                If folderName.Length = 0 Then
                    [partial] = True
                ElseIf folderName.Length > 64 Then
                    ' The root folder is located by the sequence's normalized
                    ' SourceRootRelativePath instead of a stored-root relative path, unlike the
                    ' entries reported in the loop above.
                    findings.Add(CreateFinding(criterionId,
                                               "FOLDER_NAME_TOO_LONG",
                                               $"The folder name is {folderName.Length.ToString(Globalization.CultureInfo.InvariantCulture)} characters; the EU maximum is 64.",
                                               sequence,
                                               NormalizeRelativePath(sequence.SourceRootRelativePath),
                                               EctdValidationSeverity.[Error]))
                    emitted = True
                End If
            End If
        Next

        ' The third argument is fixed at True here, whereas the tracking, size and country checks
        ' pass a flag that is set only once relevant evidence has been seen.
        Return PartialCriterionOutcome(emitted, [partial], True)
    End Function

    ''' <summary>
    ''' Validates allowed EU-ETL leaf-name characters without converting explicit
    ''' substitution steps into mutations.
    ''' </summary>
    ''' <param name="session">Meticulous validation session.</param>
    ''' <param name="criterionId">Workbook criterion number.</param>
    ''' <param name="directories">True when folder names are evaluated.</param>
    ''' <param name="findings">Findings collected during this invocation.</param>
    ''' <param name="operationContext">Progress and cancellation context.</param>
    ''' <returns>Outcome that exposes partial coverage explicitly.</returns>
    Private Shared Function ValidateEntryNameCharacters(session As ValidationSession,
                                                        criterionId As String,
                                                        directories As Boolean,
                                                        findings As ICollection(Of EctdEuVc82AssetFinding),
                                                        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        ' Mirrors ValidateEntryNameLengths step for step, including the root-folder filter and the
        ' separate sequence-folder test; only the test applied to each name differs, so changes to
        ' the traversal belong in both methods.
        Dim emitted As Boolean = False
        Dim [partial] As Boolean = False

        For Each sequence In OrderedSequences(session.Snapshot)
            Dim sequenceRoot As String = session.SequenceRoot(sequence)
            Dim entries As IEnumerable(Of String) = If(
                directories,
                session.SequenceDirectories(sequence).
               Where(Function(item) NormalizeStoredPath(item).Length > sequenceRoot.Length),
                session.SequenceFiles(sequence))
            For Each absolutePath As String In entries
                operationContext.ThrowIfCancellationRequested()
                Dim entryName As String =
                    Path.GetFileName(Path.TrimEndingDirectorySeparator(absolutePath))
                ' Folders and files use different expressions, matching the two finding texts,
                ' where only a file name may carry an extension separator; IsMatch sees only the
                ' bare final segment, never the whole path.
                Dim isValid As Boolean = If(directories,
                                             EctdFolderNameExpression.IsMatch(entryName),
                                             EctdFileNameExpression.IsMatch(entryName))
                If Not isValid Then
                    findings.Add(CreateFinding(
                        criterionId,
                        If(directories,
                            "FOLDER_NAME_CHARACTERS_INVALID",
                            "FILE_NAME_CHARACTERS_INVALID"),
                        If(directories,
                        "The folder name contains characters outside lowercase a-z, 0-9, and hyphen.",
                        "The file name contains characters outside lowercase a-z, 0-9, hyphen, and one extension separator."),
                        sequence,
                        StoredRelativePath(session.StoredRoot, absolutePath),
                        EctdValidationSeverity.Error))
                    emitted = True
                End If
            Next

            ' As in the length check, an unknown root or an unnamed sequence folder raises partial
            ' silently instead of letting the root count as compliant.
            If sequenceRoot.Length = 0 Then
                [partial] = True
            ElseIf directories Then
                Dim folderName As String = SequenceFolderName(session, sequence)
                If folderName.Length = 0 Then
                    [partial] = True
                ElseIf Not EctdFolderNameExpression.IsMatch(folderName) Then
                    ' The sequence folder is tested with the same folder expression as the inner
                    ' folders and reported at its source-root relative path.
                    findings.Add(CreateFinding(criterionId,
                                               "FOLDER_NAME_CHARACTERS_INVALID",
                                               "The folder name contains characters outside lowercase a-z, 0-9, and hyphen.",
                                               sequence,
                                               NormalizeRelativePath(sequence.SourceRootRelativePath),
                                               EctdValidationSeverity.Error))
                    emitted = True
                End If
            End If
        Next

        Return PartialCriterionOutcome(emitted, [partial], True)
    End Function

    ''' <summary>
    ''' Validates that no physical file is absent from the module leaves of its
    ''' sequence backbone.
    ''' </summary>
    ''' <param name="session">Meticulous validation session.</param>
    ''' <param name="criterionId">Workbook criterion number.</param>
    ''' <param name="findings">Findings collected during this invocation.</param>
    ''' <param name="operationContext">Progress and cancellation context.</param>
    ''' <returns>Outcome that exposes partial coverage explicitly.</returns>
    Private Shared Function ValidateUnreferencedModuleFiles(session As ValidationSession,
                                                            criterionId As String,
                                                            findings As ICollection(Of EctdEuVc82AssetFinding),
                                                            operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Dim emitted As Boolean = False
        Dim [partial] As Boolean = False

        For Each sequence In OrderedSequences(session.Snapshot)
            operationContext.ThrowIfCancellationRequested()
            ' Declared without a value, so it starts False; it is passed to ContentLeaves as its
            ' last argument, and the resolution loop below may also raise it.
            Dim referencingLifecycleIncomplete As Boolean
            ' ToList materialises the leaves before the resolution loop, so the leaf set is read
            ' once per sequence.
            Dim leaves As List(Of RawLeaf) =
                ContentLeaves(session,
                              sequence,
                              criterionId,
                              "physical file reference coverage",
                              findings,
                              operationContext,
                              referencingLifecycleIncomplete).ToList()
            ' The set holds absolute paths compared ignoring case, so a leaf resolving to
            ' "…/M2/Doc.pdf" references a physical "…/m2/doc.pdf"; paths from SequenceFiles go
            ' straight to Contains below, so a match needs both forms to agree apart from case.
            Dim referencedFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each leaf As RawLeaf In leaves
                ' A delete leaf with no href has no file to reference, so it is skipped instead of
                ' counting as an unresolved target that would make the whole sequence partial.
                If leaf.Href.Length = 0 AndAlso
                   String.Equals(leaf.Operation, "delete", StringComparison.Ordinal) Then
                    Continue For
                End If
                Dim absolutePath As String = String.Empty
                Dim reason As String = String.Empty
                ' Any leaf whose file cannot be resolved makes coverage incomplete, because the
                ' missing target might be the very file that would otherwise look unreferenced;
                ' the reason text is not used here.
                If Not session.TryResolveLeafFile(sequence, leaf, absolutePath, reason) Then
                    referencingLifecycleIncomplete = True
                ElseIf IsWithinSequenceRoot(session.SequenceRoot(sequence), absolutePath) Then
                    referencedFiles.Add(absolutePath)
                End If
            Next

            ' Incompleteness from either source abandons the whole sequence with one partial note,
            ' rather than reporting files as unreferenced on evidence known to be missing; the
            ' Continue For moves to the next sequence, since the leaf loop has already ended.
            If referencingLifecycleIncomplete Then
                AddPartialLifecycleFinding(criterionId,
                                           "REFERENCE_COVERAGE_INCOMPLETE",
                                           "At least one backbone or leaf target was unavailable, so unreferenced files cannot be identified conclusively.",
                                           findings)
                [partial] = True
                Continue For
            End If

            For Each absolutePath As String In session.SequenceFiles(sequence)
                Dim sequenceRelativePath As String = String.Empty
                ' When TrySequenceRelativePath fails, the file is not judged and partial is
                ' raised; otherwise only files whose sequence-relative path IsModulePayloadPath
                ' accepts can be reported as unreferenced.
                If Not TrySequenceRelativePath(session,
                                               sequence,
                                               absolutePath,
                                               sequenceRelativePath) Then
                    [partial] = True
                ElseIf IsModulePayloadPath(sequenceRelativePath) AndAlso
                       Not referencedFiles.Contains(absolutePath) Then
                    findings.Add(CreateFinding(criterionId,
                                               "UNREFERENCED_FILE",
                                               "The physical file under Module 1-5 is not referenced by a leaf in the same sequence.",
                                               sequence,
                                               RelativePath(sequence, sequenceRelativePath),
                                               EctdValidationSeverity.Error))
                    emitted = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(emitted, [partial], True)
    End Function

    ''' <summary>
    ''' Validates that sequence roots contain only the required index files.
    ''' </summary>
    ''' <param name="session">Meticulous validation session.</param>
    ''' <param name="criterionId">Workbook criterion number.</param>
    ''' <param name="findings">Findings collected during this invocation.</param>
    ''' <param name="operationContext">Progress and cancellation context.</param>
    ''' <returns>Outcome that exposes partial coverage explicitly.</returns>
    Private Shared Function ValidateSequenceRootFiles(session As ValidationSession,
                                                      criterionId As String,
                                                      findings As ICollection(Of EctdEuVc82AssetFinding),
                                                      operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Dim emitted As Boolean = False
        Dim [partial] As Boolean = False

        For Each sequence In OrderedSequences(session.Snapshot)
            For Each absolutePath As String In session.SequenceFiles(sequence)
                operationContext.ThrowIfCancellationRequested()
                Dim sequenceRelativePath As String = String.Empty
                ' Every inventory file is visited, but only those whose sequence-relative path
                ' contains no "/" are direct children of the root, which relies on
                ' TrySequenceRelativePath producing "/"-separated paths. The two allowed names are
                ' compared ordinally, so a root file differing from them only in letter case is
                ' reported.
                If Not TrySequenceRelativePath(session,
                                               sequence,
                                               absolutePath,
                                               sequenceRelativePath) Then
                    [partial] = True
                ElseIf Not sequenceRelativePath.Contains("/"c) AndAlso
                       Not String.Equals(sequenceRelativePath, IndexXmlPath, StringComparison.Ordinal) AndAlso
                       Not String.Equals(sequenceRelativePath, IndexChecksumPath, StringComparison.Ordinal) Then
                    findings.Add(CreateFinding(criterionId,
                                               "ROOT_FILE_NOT_ALLOWED",
                                               "Only index.xml and index-md5.txt are allowed as direct files in a sequence root.",
                                               sequence,
                                               RelativePath(sequence, sequenceRelativePath),
                                               EctdValidationSeverity.Error))
                    emitted = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(emitted, [partial], True)
    End Function

    ''' <summary>
    ''' Validates EU empty-folder criteria for direct non-backbone content.
    ''' Subdirectories count as content, so the check remains sound when the
    ''' reported empty folder is not itself a lowest-level folder.
    ''' </summary>
    ''' <param name="session">Meticulous validation session.</param>
    ''' <param name="criterionId">Workbook criterion number.</param>
    ''' <param name="findings">Findings collected during this invocation.</param>
    ''' <param name="operationContext">Progress and cancellation context.</param>
    ''' <returns>Outcome that exposes partial coverage explicitly.</returns>
    Private Shared Function ValidateEmptyFolders(session As ValidationSession,
                                                 criterionId As String,
                                                 findings As ICollection(Of EctdEuVc82AssetFinding),
                                                 operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Dim emitted As Boolean = False
        Dim [partial] As Boolean = False

        For Each sequence In OrderedSequences(session.Snapshot)
            ' Both lists are read once per sequence and then scanned in full for every folder, so
            ' the work grows with the number of folders times the number of files plus folders.
            Dim directories As IReadOnlyList(Of String) = session.SequenceDirectories(sequence)
            Dim files As IReadOnlyList(Of String) = session.SequenceFiles(sequence)
            ' An unknown sequence root marks the criterion partial but does not stop the folder
            ' scan below.
            If session.SequenceRoot(sequence).Length = 0 Then
                [partial] = True
            End If
            For Each folder As String In directories
                operationContext.ThrowIfCancellationRequested()
                ' A folder has a file when some file's normalized path starts with the folder's
                ' normalized path plus "/"; the appended separator stops "…/m1" from matching
                ' "…/m10/a.pdf". Files at any depth count, not only direct children, and the
                ' comparison is ordinal.
                Dim hasFile As Boolean = files.Any(Function(item) NormalizeStoredPath(item).StartsWith(NormalizeStoredPath(folder) & "/", StringComparison.Ordinal))
                ' The same prefix test over directories means a folder holding only a subfolder is
                ' not reported itself; the empty subfolder is. A folder never matches itself,
                ' because the prefix requires a trailing "/".
                Dim hasDirectory As Boolean = directories.Any(Function(item) NormalizeStoredPath(item).StartsWith(NormalizeStoredPath(folder) & "/", StringComparison.Ordinal))
                If Not hasFile AndAlso Not hasDirectory Then
                    findings.Add(CreateFinding(criterionId,
                                               "EMPTY_FOLDER",
                                               "The physical eCTD folder is empty.",
                                               sequence,
                                               StoredRelativePath(session.StoredRoot, folder),
                                               EctdValidationSeverity.Error))
                    emitted = True
                End If
            Next
        Next

        Return PartialCriterionOutcome(emitted, [partial], True)
    End Function

    ''' <summary>
    ''' Validates typed tracking-table name, location, and preserved leaf
    ''' representation within Module 1.0 Cover.
    ''' </summary>
    ''' <param name="session">Meticulous validation session.</param>
    ''' <param name="criterionId">Workbook criterion number.</param>
    ''' <param name="requireCanonicalName">Whether the EU naming convention applies.</param>
    ''' <param name="findings">Findings collected during this invocation.</param>
    ''' <param name="operationContext">Progress and cancellation context.</param>
    ''' <returns>Outcome that exposes partial coverage explicitly.</returns>
    Private Shared Function ValidateTrackingTables(session As ValidationSession,
                                                   criterionId As String,
                                                   requireCanonicalName As Boolean,
                                                   findings As ICollection(Of EctdEuVc82AssetFinding),
                                                   operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Dim emitted As Boolean = False
        Dim [partial] As Boolean = False
        ' applicabilityDetermined becomes True only once some envelope yields a tracking scope; it
        ' decides both the closing partial note and the third outcome argument.
        Dim applicabilityDetermined As Boolean = False

        For Each sequence In OrderedSequences(session.Snapshot)
            ' RegionalEnvelopeInspection is handed the findings and the partial flag; when it
            ' returns Nothing, the sequence is skipped with no further finding here.
            Dim regional As XmlInspection =
                RegionalEnvelopeInspection(session,
                                           sequence,
                                           criterionId,
                                           findings,
                                           operationContext,
                                           [partial])
            If regional Is Nothing Then
                Continue For
            End If
            ' With no envelope the required scope cannot be known, so an information finding on
            ' the regional XML path and partial replace every tracking check for this sequence.
            If regional.Envelopes.Count = 0 Then
                findings.Add(CreateFinding(criterionId,
                                           "TRACKING_CONTEXT_INCOMPLETE",
                                           "No envelope was available to determine tracking-table applicability.",
                                           sequence,
                                           RelativePath(sequence, RegionalXmlPath),
                                           EctdValidationSeverity.Information))
                [partial] = True
                Continue For
            End If

            ' Scopes are collected in an ordinal set, so several envelopes with the same procedure
            ' yield one check; two centralised envelopes both give "ema", and the table is looked
            ' for once.
            Dim requiredScopes As New HashSet(Of String)(StringComparer.Ordinal)
            For Each envelope As RawEnvelope In regional.Envelopes
                operationContext.ThrowIfCancellationRequested()
                Dim procedureType As String = SingleEnvelopeValue(envelope.ProcedureTypes)
                Dim submissionType As String = SingleEnvelopeValue(envelope.SubmissionTypes)
                ' Envelopes with country "edqm" or submission type "cep" are excluded from the
                ' tracking requirement without touching applicability; if every envelope is
                ' excluded, requiredScopes stays empty and the sequence produces no tracking
                ' findings.
                If String.Equals(envelope.Country, "edqm", StringComparison.Ordinal) OrElse
                   String.Equals(submissionType, "cep", StringComparison.Ordinal) Then
                    Continue For
                End If
                Dim scope As String = TrackingScope(procedureType, envelope.Country)
                ' An undeterminable scope is reported once per offending envelope, at information
                ' level, and raises partial while the other envelopes of the sequence are still
                ' evaluated.
                If scope.Length = 0 Then
                    findings.Add(CreateFinding(criterionId,
                                               "TRACKING_CONTEXT_INCOMPLETE",
                                               "The procedure type or country does not identify the required tracking-table scope conclusively.",
                                               sequence,
                                               RelativePath(sequence, RegionalXmlPath),
                                               EctdValidationSeverity.Information))
                    [partial] = True
                Else
                    requiredScopes.Add(scope)
                    applicabilityDetermined = True
                End If
            Next

            ' Candidates are filtered once per sequence and then narrowed per scope, so one leaf
            ' can serve two scopes, for instance when its country code fits one and its href
            ' prefix another.
            Dim trackingCandidates As List(Of RawLeaf) =
                regional.Leaves.
                Where(Function(item) IsTrackingTableCandidate(item)).
                ToList()
            For Each scope As String In requiredScopes
                Dim candidates As List(Of RawLeaf) =
                    trackingCandidates.
                    Where(Function(item) TrackingTableMatchesScope(item, scope)).
                    ToList()
                ' A required scope with no matching candidate yields only an information finding
                ' and partial, not an error for a missing table.
                If candidates.Count = 0 Then
                    findings.Add(CreateFinding(criterionId,
                                               "TRACKING_TABLE_NOT_IDENTIFIED",
                                               $"No tracking-table leaf could be identified safely for scope '{scope}'.",
                                               sequence,
                                               RelativePath(sequence, RegionalXmlPath),
                                               EctdValidationSeverity.Information))
                    [partial] = True
                    Continue For
                End If

                For Each leaf As RawLeaf In candidates
                    Dim trackingDirectory As String = String.Empty
                    Dim trackingFileName As String = String.Empty
                    ' An href that TryGetTrackingHrefParts rejects gives an information finding
                    ' and skips the name, location and presence checks for that leaf.
                    If Not TryGetTrackingHrefParts(leaf.Href,
                                                   trackingDirectory,
                                                   trackingFileName) Then
                        findings.Add(CreateFinding(criterionId,
                                                   "TRACKING_EVIDENCE_INCOMPLETE",
                                                   "The tracking-table href could not be parsed safely.",
                                                   sequence,
                                                   RelativePath(sequence, leaf.ExpectedPath),
                                                   EctdValidationSeverity.Information))
                        [partial] = True
                        Continue For
                    End If
                    ' The mode picks what is compared: with requireCanonicalName the file name
                    ' goes to IsCanonicalTrackingTableName, otherwise the directory must equal
                    ' "10-cover/<scope>" exactly. For href
                    ' "10-cover/common/common-tracking-v1.pdf" and scope "common", the directory
                    ' "10-cover/common" equals the expected folder.
                    Dim locationSubject As String =
                        If(requireCanonicalName, trackingFileName, trackingDirectory)
                    Dim expectedLocation As String =
                        If(requireCanonicalName,
                           scope & "-tracking-var.pdf",
                           "10-cover/" & scope)
                    Dim locationMatches As Boolean =
                        If(requireCanonicalName,
                           IsCanonicalTrackingTableName(locationSubject, scope),
                           String.Equals(locationSubject,
                                         expectedLocation,
                                         StringComparison.Ordinal))
                    ' A failed name or location check is an error and sets emitted; in folder mode
                    ' the leaf still goes on to the presence check.
                    If Not locationMatches Then
                        findings.Add(CreateFinding(criterionId,
                                                   If(requireCanonicalName, "TRACKING_NAME_INVALID", "TRACKING_LOCATION_INVALID"),
                                                   If(requireCanonicalName,
                                                      $"The tracking-table file must match '{scope}-tracking-<var>.pdf', where <var> is a non-empty variable component.",
                                                      $"The tracking-table file must be placed in the '{expectedLocation}' folder."),
                                                   sequence,
                                                   RelativePath(sequence, leaf.ExpectedPath),
                                                   EctdValidationSeverity.Error))
                        emitted = True
                    End If

                    If Not requireCanonicalName Then
                        Dim absolutePath As String = String.Empty
                        Dim reason As String = String.Empty
                        If Not session.TryResolveLeafFile(sequence,
                                                          leaf,
                                                          absolutePath,
                                                          reason) Then
                            ' Absence is an error only when session coverage is complete and the
                            ' resolver's reason is exactly the "not found uniquely" text; any
                            ' other reason, or incomplete coverage, becomes an information finding
                            ' carrying the reason and raises partial. Rewording that reason where
                            ' TryResolveLeafFile produces it would turn missing files into partial
                            ' results here.
                            If Not session.CoverageIncomplete AndAlso
                               String.Equals(reason,
                                             "the exact href target was not found uniquely in the preserved sequence inventory",
                                             StringComparison.Ordinal) Then
                                findings.Add(CreateFinding(criterionId,
                                                           "TRACKING_FILE_MISSING",
                                                           "The tracking-table file is absent from the preserved sequence inventory.",
                                                           sequence,
                                                           RelativePath(sequence, leaf.ExpectedPath),
                                                           EctdValidationSeverity.Error))
                                emitted = True
                            Else
                                findings.Add(CreateFinding(criterionId,
                                                           "TRACKING_FILE_PRESENCE_INCOMPLETE",
                                                           $"The tracking-table file presence could not be established safely: {reason}",
                                                           sequence,
                                                           RelativePath(sequence, leaf.ExpectedPath),
                                                           EctdValidationSeverity.Information))
                                [partial] = True
                            End If
                        End If
                    End If
                Next
            Next
        Next

        ' Whenever any scope was determined, the identification caveat is added once per call and
        ' partial is forced, so partial is always True when applicabilityDetermined is True.
        If applicabilityDetermined Then
            AddPartialLifecycleFinding(criterionId,
                                   "TRACKING_IDENTIFICATION_PARTIAL",
                                   "EU Module 1 does not provide a typed tracking-table element; identification therefore uses the cover section, title, and file-name evidence.",
                                   findings)
            [partial] = True
        End If

        ' If no envelope produced a scope, applicabilityDetermined stays False, while partial may
        ' still be True from envelope or inspection problems.
        Return PartialCriterionOutcome(emitted, [partial], applicabilityDetermined)
    End Function

    ''' <summary>
    ''' Returns the expected tracking-table scope when the metadata determines it.
    ''' </summary>
    ''' <param name="procedureType">Envelope procedure type.</param>
    ''' <param name="country">Envelope country code.</param>
    ''' <returns>The country code, "common", "ema", or empty for indeterminate scope.</returns>
    Private Shared Function TrackingScope(procedureType As String,
                                          country As String) As String
        ' "centralised" gives "ema"; "mutual-recognition" and "decentralised" share "common". Any
        ' value not listed returns empty, which the caller reports as indeterminate.
        Select Case procedureType
            Case "centralised"
                Return "ema"
            Case "mutual-recognition", "decentralised"
                Return "common"
            ' A national procedure whose country IsCountrySpecificValue rejects has no scope, so
            ' the envelope is reported as incomplete instead of being matched against a country
            ' folder.
            Case "national"
                Return If(IsCountrySpecificValue(country), country, String.Empty)
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Identifies a candidate tracking-table leaf without heuristically deriving
    ''' its scope.
    ''' This is done safely from explicit EU naming and location evidence.
    ''' </summary>
    ''' <param name="leaf">Raw EU leaf evidence.</param>
    ''' <returns>True when the leaf appears to represent the tracking table.</returns>
    Private Shared Function IsTrackingTableCandidate(leaf As RawLeaf) As Boolean
        ' Only leaves whose country-scoped section name equals "m1-0-cover" can qualify; a Nothing
        ' leaf is rejected first, so the member accesses after it never see one.
        If leaf Is Nothing OrElse
           leaf.CountryScopedSectionName <> "m1-0-cover" Then
            Return False
        End If
        ' Either signal suffices: a title containing "tracking table" in any letter case, or a
        ' final href segment containing "-tracking-"; "10-cover/ema/ema-tracking-v1.pdf" qualifies
        ' even with an unrelated title. Scope is not inferred here, as TrackingTableMatchesScope
        ' does that separately.
        Return leaf.Title.IndexOf("tracking table",
                                  StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               Path.GetFileName(leaf.Href).IndexOf("-tracking-",
                                                  StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Determines whether a tracking-table leaf belongs to the required scope.
    ''' </summary>
    ''' <param name="leaf">Raw EU leaf evidence.</param>
    ''' <param name="scope">Required tracking-table scope.</param>
    ''' <returns>True when the location or country evidence matches.</returns>
    Private Shared Function TrackingTableMatchesScope(leaf As RawLeaf,
                                                      scope As String) As Boolean
        ' An empty scope never matches, so an unset scope cannot select every leaf.
        If leaf Is Nothing OrElse String.IsNullOrEmpty(scope) Then
            Return False
        End If
        ' Either the leaf's country scope code equals the scope ordinally, or its href lies under
        ' "10-cover/<scope>/"; scope "ema" matches "10-cover/ema/t.pdf" whatever the leaf's code.
        ' The trailing "/" keeps scope "de" from matching "10-cover/dex/…".
        Return String.Equals(leaf.CountryScopeCode, scope, StringComparison.Ordinal) OrElse
               leaf.Href.StartsWith("10-cover/" & scope & "/",
                                    StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Parses a safe relative tracking-table href into directory and file name.
    ''' </summary>
    ''' <param name="href">Prevalidated href candidate.</param>
    ''' <param name="directory">Receives the containing directory.</param>
    ''' <param name="fileName">Receives the final file name.</param>
    ''' <returns>True only for a non-escaping relative href.</returns>
    Private Shared Function TryGetTrackingHrefParts(href As String,
                                                    ByRef directory As String,
                                                    ByRef fileName As String) As Boolean
        ' The outputs are cleared first, so a False return never leaves the caller's earlier
        ' values in place.
        directory = String.Empty
        fileName = String.Empty
        ' Rejected up front: empty, over 4096 characters, leading or trailing whitespace (the
        ' string must equal its Trim), backslashes, and any "?" or "#", so query and fragment
        ' parts never reach the split.
        If String.IsNullOrEmpty(href) OrElse href.Length > 4096 OrElse
           Not String.Equals(href, href.Trim(), StringComparison.Ordinal) OrElse
           href.Contains("\"c) OrElse href.Contains("?"c) OrElse href.Contains("#"c) Then
            Return False
        End If

        Dim reference As Uri = Nothing
        ' Uri.TryCreate with UriKind.Relative returns False for a string that forms an absolute
        ' URI, so an href with a scheme is rejected; the Uri instance is not used afterwards.
        If Not Uri.TryCreate(href,
                             UriKind.Relative,
                             reference) Then
            Return False
        End If

        ' Rejecting empty, "." and ".." segments excludes leading, doubled and trailing slashes as
        ' well as parent traversal; at least two segments are required, so a bare "a.pdf" fails
        ' for lacking a directory.
        Dim parts As String() = href.Split("/"c)
        If parts.Length < 2 OrElse parts.Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then
            Return False
        End If

        ' For "10-cover/common/t.pdf" the directory is "10-cover/common" and the file name
        ' "t.pdf"; the directory keeps every segment but the last, joined again with "/".
        directory = String.Join("/",
                                parts.Take(parts.Length - 1))
        fileName = parts(parts.Length - 1)
        Return directory.Length > 0 AndAlso fileName.Length > 0
    End Function

    ''' <summary>
    ''' Determines whether a tracking-table file name follows the EU convention.
    ''' The variable component is intentionally not defined by the pack.
    ''' </summary>
    ''' <param name="fileName">Final href file name.</param>
    ''' <param name="scope">Required tracking-table scope.</param>
    ''' <returns>True when the file name is canonical.</returns>
    Private Shared Function IsCanonicalTrackingTableName(fileName As String,
                                                         scope As String) As Boolean
        ' The prefix is built from the scope and matched ordinally, so letter case must agree
        ' exactly, and the extension must be lower-case ".pdf".
        Dim trackingPrefix As String = scope & "-tracking-"
        ' The length test demands at least one character between prefix and extension:
        ' "ema-tracking-.pdf" is 17 characters, equal to 13 plus 4, and is rejected.
        If Not fileName.StartsWith(trackingPrefix, StringComparison.Ordinal) OrElse
           Not fileName.EndsWith(".pdf", StringComparison.Ordinal) OrElse
           fileName.Length <= trackingPrefix.Length + ".pdf".Length Then
            Return False
        End If

        ' For "ema-tracking-v1.pdf" (19 characters) the start is 13 and the length 19 - 13 - 4 =
        ' 2, giving "v1".
        Dim variableName As String =
            fileName.Substring(trackingPrefix.Length,
                               fileName.Length - trackingPrefix.Length - ".pdf".Length)
        ' The variable part is checked with the folder-name expression, not the file-name one.
        Return EctdFolderNameExpression.IsMatch(variableName)
    End Function

    ''' <summary>
    ''' Validates a workbook file-size criterion for one media category.
    ''' </summary>
    ''' <param name="session">Meticulous validation session.</param>
    ''' <param name="criterionId">Workbook criterion number.</param>
    ''' <param name="videoFiles">Whether MP4 video files are evaluated.</param>
    ''' <param name="findings">Findings collected during this invocation.</param>
    ''' <param name="operationContext">Progress and cancellation context.</param>
    ''' <returns>Outcome that exposes partial coverage explicitly.</returns>
    Private Shared Function ValidateIndividualFileSizes(session As ValidationSession,
                                                        criterionId As String,
                                                        videoFiles As Boolean,
                                                        findings As ICollection(Of EctdEuVc82AssetFinding),
                                                        operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Dim emitted As Boolean = False
        Dim [partial] As Boolean = False
        ' Raised by the first file of the requested category, whether or not its length can be
        ' read; it later decides the interpretation note and the third outcome argument.
        Dim relevantFilesEncountered As Boolean = False
        ' Each call judges one media category against its own limit; files of the other category
        ' are skipped, so two calls are needed to cover the whole inventory.
        Dim maximum As Long = If(videoFiles, MaximumVideoFileBytes, MaximumRegularFileBytes)
        For Each sequence In OrderedSequences(session.Snapshot)
            For Each absolutePath As String In session.SequenceFiles(sequence)
                operationContext.ThrowIfCancellationRequested()
                ' Classification looks only at Path.GetExtension, which keeps the leading dot
                ' ("movie.mp4" gives ".mp4") and returns empty for a name without one; how letter
                ' case is compared depends on the comparer of VideoExtensions.
                Dim isVideo As Boolean = VideoExtensions.Contains(
                    Path.GetExtension(absolutePath))
                If isVideo <> videoFiles Then
                    Continue For
                End If
                relevantFilesEncountered = True
                Dim length As Long
                ' A length that TryGetFileLength cannot supply makes the criterion partial without
                ' a finding.
                If Not session.TryGetFileLength(absolutePath, length) Then
                    [partial] = True
                ElseIf length > maximum Then
                    ' Only a strictly greater length is reported, so a file exactly at the limit
                    ' passes; oversize is a warning rather than an error.
                    findings.Add(CreateFinding(criterionId,
                                               "FILE_TOO_LARGE",
                                               If(videoFiles, "The video file exceeds 1 GB.", "The non-video file exceeds 500 MB."),
                                               sequence,
                                               StoredRelativePath(session.StoredRoot, absolutePath),
                                               EctdValidationSeverity.Warning))
                    emitted = True
                End If
            Next
        Next

        ' The unit and classification caveat is recorded once per call whenever any relevant file
        ' was seen, which forces partial to True for every such call.
        If relevantFilesEncountered Then
            AddPartialLifecycleFinding(criterionId,
                                       "SIZE_INTERPRETATION_PARTIAL",
                                       If(videoFiles,
                                          "The check treats MP4 as video and 1 GB as 1024 MiB; the workbook does not define video classification or decimal versus binary units.",
                                          "The check treats every non-MP4 file as non-video and 500 MB as 500 MiB; the workbook does not define video classification or decimal versus binary units."),
                                       findings)
            [partial] = True
        End If

        ' With no file of the category in any sequence, the third argument is False and no caveat
        ' finding has been added.
        Return PartialCriterionOutcome(emitted, [partial], relevantFilesEncountered)
    End Function

    ''' <summary>
    ''' Validates the EU country evidence applicable to country-scoped leaves.
    ''' </summary>
    ''' <param name="session">Meticulous validation session.</param>
    ''' <param name="criterionId">Workbook criterion number.</param>
    ''' <param name="compareFileName">True for the file-name criterion; false for the folder criterion.</param>
    ''' <param name="findings">Findings collected during this invocation.</param>
    ''' <param name="operationContext">Progress and cancellation context.</param>
    ''' <returns>Outcome that exposes partial coverage explicitly.</returns>
    Private Shared Function ValidateCountryScopedHref(session As ValidationSession,
                                                      criterionId As String,
                                                      compareFileName As Boolean,
                                                      findings As ICollection(Of EctdEuVc82AssetFinding),
                                                      operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Dim emitted As Boolean = False
        Dim [partial] As Boolean = False
        ' Becomes True at the first non-delete country-scoped leaf in any sequence, even if that
        ' leaf's evidence then proves unusable.
        Dim applicabilityDetermined As Boolean = False
        For Each sequence In OrderedSequences(session.Snapshot)
            ' As in the tracking check, a Nothing inspection skips the sequence, after the helper
            ' has been handed the findings and the partial flag.
            Dim inspection As XmlInspection =
                RegionalEnvelopeInspection(session,
                                           sequence,
                                           criterionId,
                                           findings,
                                           operationContext,
                                           [partial])
            If inspection Is Nothing Then
                Continue For
            End If
            ' Only leaves with a non-empty country-scoped section name are examined; all others
            ' lie outside this criterion.
            For Each leaf As RawLeaf In inspection.Leaves.
           Where(Function(item) item.CountryScopedSectionName.Length > 0)
                operationContext.ThrowIfCancellationRequested()
                ' Delete leaves are skipped before applicability is set, so a sequence holding
                ' only deletions neither counts as applicable nor produces country findings.
                If String.Equals(leaf.Operation,
                                 "delete",
                                 StringComparison.Ordinal) Then
                    Continue For
                End If
                applicabilityDetermined = True
                ' A leaf must be country-specific and carry an href; otherwise the country cannot
                ' be compared, and the information finding raises partial instead of reporting a
                ' mismatch.
                If Not leaf.IsCountrySpecific OrElse leaf.Href.Length = 0 Then
                    findings.Add(CreateFinding(criterionId,
                                               "COUNTRY_EVIDENCE_INCOMPLETE",
                                               "The country-scoped leaf does not provide one usable country and href value.",
                                               sequence,
                                               RelativePath(sequence, leaf.ExpectedPath),
                                               EctdValidationSeverity.Information))
                    [partial] = True
                    Continue For
                End If
                Dim hrefFile As String = String.Empty
                Dim hrefCountry As String = String.Empty
                ' TryGetCountryScopedHrefParts receives the href and section name and fills
                ' hrefFile and hrefCountry; a False result is reported the same way as missing
                ' evidence.
                If Not TryGetCountryScopedHrefParts(leaf.Href,
                                                    leaf.CountryScopedSectionName,
                                                    hrefFile,
                                                    hrefCountry) Then
                    findings.Add(CreateFinding(criterionId,
                                               "COUNTRY_EVIDENCE_INCOMPLETE",
                                               "The country-scoped leaf href could not be parsed safely.",
                                               sequence,
                                               RelativePath(sequence, leaf.ExpectedPath),
                                               EctdValidationSeverity.Information))
                    [partial] = True
                    Continue For
                End If
                ' File mode needs the name to begin with the exact code and a hyphen, ordinally:
                ' for code "de", "de-smpc.pdf" matches while "dex.pdf" and "DE-smpc.pdf" do not.
                ' Folder mode needs the parsed country segment to equal the code exactly.
                Dim countryMatches As Boolean =
                    If(compareFileName,
                       hrefFile.StartsWith(leaf.CountryScopeCode & "-",
                                           StringComparison.Ordinal),
                       String.Equals(hrefCountry,
                                     leaf.CountryScopeCode,
                                     StringComparison.Ordinal))
                ' A mismatch is a warning, not an error, and sets emitted.
                If Not countryMatches Then
                    findings.Add(CreateFinding(criterionId,
                                               If(compareFileName, "COUNTRY_FILE_NAME_MISMATCH", "COUNTRY_FOLDER_MISMATCH"),
                                               If(compareFileName,
                                               $"The country-scoped file name does not begin with the exact country code '{leaf.CountryScopeCode}-'.",
                                               $"The country folder does not match the exact country code '{leaf.CountryScopeCode}'."),
                                               sequence,
                                               RelativePath(sequence, leaf.ExpectedPath),
                                               EctdValidationSeverity.Warning))
                    emitted = True
                End If
            Next
        Next
        Return PartialCriterionOutcome(emitted, [partial], applicabilityDetermined)
    End Function

End Class

End Namespace
