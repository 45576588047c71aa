' Checks the EU eCTD regulatory assets of each stored sequence (DTDs, MOD modules and stylesheets)
' against one criterion id. It checks exact-case file names, exact canonical placement, and MD5
' digests against pinned hex values. It also checks that DTD families are consistent across
' numerically adjacent sequences. Validate resolves the stored root and dispatches to one rule
' method, which walks the sequences in a fixed order, appends findings to a shared list and
' returns an outcome. The family resolved from a DTD digest decides which expected digest applies,
' and historical or unresolved cases give Information findings and Incomplete rather than Fail.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography

Namespace Ectd.Validation
    ''' <summary>Validates exact-match VC 8.2 regulatory asset prerequisites in a preserved eCTD sequence.</summary>
    Friend NotInheritable Class EctdEuVc82RegulatoryAssetValidator

        ''' <summary>
        ''' Upper bound on a hashed asset, 2 × 1024 × 1024 = 2,097,152 bytes. ComputeMd5 throws
        ''' IOException for larger or empty files, and ReadCanonicalAssetMd5 turns that into a
        ''' READ_FAILED finding.
        ''' </summary>
        Private Const MaximumAssetBytes As Long = 2L * 1024L * 1024L
        ''' <summary>
        ''' Cap on the file-system entries (files and directories together) visited by one
        ''' FindExactNamedAssets scan of one sequence. Going past it throws, and the filename rule
        ''' reports SCAN_FAILED for that sequence.
        ''' </summary>
        Private Const MaximumScannedEntries As Integer = 50000
        ''' <summary>
        ''' Asset paths are sequence-relative and use forward slashes. ResolveExactCanonicalAsset
        ''' splits them on "/" and matches each segment with exact casing, while
        ''' FindExactNamedAssets uses only the final file name.
        ''' </summary>
        Private Const IchDtdPath As String = "util/dtd/ich-ectd-3-2.dtd"
        Private Const IchStylesheetPath As String = "util/style/ectd-2-0.xsl"
        Private Const EuDtdPath As String = "util/dtd/eu-regional.dtd"
        Private Const EuLeafModulePath As String = "util/dtd/eu-leaf.mod"
        Private Const EuEnvelopeModulePath As String = "util/dtd/eu-envelope.mod"
        Private Const EuStylesheetPath As String = "util/style/eu-regional.xsl"
        ''' <summary>
        ''' Pinned digests are lower-case hex strings compared ordinally with the lower-case output
        ''' of ComputeMd5, so they must stay lower-case or every comparison misses.
        ''' </summary>
        Private Const IchDtdMd5 As String = "1d6f631cc6b6357f0f4fe378e5f79a27"
        Private Const IchStylesheetMd5 As String = "3a07a202455e954a2eb203c5bb443f77"
        ''' <summary>
        ''' The four EU DTD digests are the only values RegionalFamilyFromDtdMd5 maps to a family;
        ''' any other DTD digest resolves to Unknown.
        ''' </summary>
        Private Const Eu141DtdMd5 As String = "91654e96e3bafc5e89df7f892477b246"
        Private Const Eu20DtdMd5 As String = "9dc9debb051a9e5762fc19a1f55132da"
        Private Const Eu301DtdMd5 As String = "290503bf171e7e2e80ef90f0bde5d91e"
        ''' <summary>
        ''' Eu301LeafMd5 and Eu31LeafMd5 hold the same value, so criterion 4.3 accepts the same leaf
        ''' module whether the DTD resolves to the 3.0.1 or the 3.1 family.
        ''' </summary>
        Private Const Eu301LeafMd5 As String = "23b854174e61c68044b9f53c0009af95"
        Private Const Eu301EnvelopeMd5 As String = "d0727ae0fb68b19edae49ab9e2e22a4a"
        Private Const Eu301StylesheetMd5 As String = "0107179c3739ebbd6b00ce492fe6e1e7"
        Private Const Eu31DtdMd5 As String = "f8e473246d58499f9ffff8e51a32380d"
        Private Const Eu31LeafMd5 As String = "23b854174e61c68044b9f53c0009af95"
        Private Const Eu31EnvelopeMd5 As String = "cf059a8f48c68fe4ce9ad2947ab854ca"
        Private Const Eu31StylesheetMd5 As String = "474f3fe1fdadb31c74477793e060383d"

        ''' <summary>
        ''' Family identified only from a DTD digest. Unknown is the zero default and stands for a
        ''' DTD that is missing, unreadable or matches no pinned value.
        ''' </summary>
        Private Enum RegulatoryAssetFamily
            Unknown = 0
            Ich32
            Eu141
            Eu20
            Eu301
            Eu31
        End Enum

        ''' <summary>
        ''' Every member is Shared, and the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' criterionId selects exactly one rule, which reports into a single findings list; the
        ''' result pairs that list with the rule's outcome. An unsupported id throws
        ''' InvalidDataException, but only after the stored root has resolved.
        ''' </summary>
        Public Shared Function Validate(
                criterionId As String,
                snapshot As EctdProjectSnapshot,
                operationContext As DossierOperationContext) As EctdEuVc82AssetValidationResult

            If snapshot Is Nothing Then
                Throw New ArgumentNullException(NameOf(snapshot))
            End If
            If operationContext Is Nothing Then
                Throw New ArgumentNullException(NameOf(operationContext))
            End If

            ' Shared by whichever rule method runs below; rules only append to it, and
            ' ValidateVersionOrder later scans it for Error entries.
            Dim findings As New List(Of EctdEuVc82AssetFinding)()
            ' Resolved before the criterion dispatch. A missing or unsafe stored root therefore
            ' yields one SOURCE_UNAVAILABLE error and Fail for any criterion id, even one the
            ' Select below would reject.
            Dim storedRoot = NormalizeStoredRoot(snapshot)
            If storedRoot.Length = 0 Then
                findings.Add(New EctdEuVc82AssetFinding(
                    EctdValidationSeverity.Error,
                    CodeFor(criterionId, "SOURCE_UNAVAILABLE"),
                    "The preserved source root is unavailable for the EU Validation Criteria asset check.",
                    String.Empty,
                    String.Empty,
                    Nothing))
                Return New EctdEuVc82AssetValidationResult(EctdEuVc82AssetOutcome.Fail, findings)
            End If

            Dim outcome As EctdEuVc82AssetOutcome
            ' Criteria follow one pattern per asset: x.1 checks the file name anywhere in the
            ' sequence, x.2 its exact canonical path and x.3 its digest. 1.4 and 3.4 compare each
            ' sequence with the previous numeric sequence, and 1.5 and 3.5 with the next, for the
            ' ICH and EU DTD respectively.
            Select Case criterionId
                Case "1.1"
                    outcome = ValidateAssetFileName(snapshot, storedRoot, criterionId, IchDtdPath, findings, operationContext)
                Case "1.2"
                    outcome = ValidateAssetPlacement(snapshot, storedRoot, criterionId, IchDtdPath, findings, operationContext)
                Case "1.3"
                    outcome = ValidateFixedChecksum(snapshot, storedRoot, criterionId, IchDtdPath, IchDtdMd5, findings, operationContext)
                Case "1.4"
                    outcome = ValidateVersionOrder(snapshot, storedRoot, criterionId, regional:=False, comparePrevious:=True, findings, operationContext)
                Case "1.5"
                    outcome = ValidateVersionOrder(snapshot, storedRoot, criterionId, regional:=False, comparePrevious:=False, findings, operationContext)
                Case "2.1"
                    outcome = ValidateAssetFileName(snapshot, storedRoot, criterionId, IchStylesheetPath, findings, operationContext)
                Case "2.2"
                    outcome = ValidateAssetPlacement(snapshot, storedRoot, criterionId, IchStylesheetPath, findings, operationContext)
                Case "2.3"
                    outcome = ValidateFixedChecksum(snapshot, storedRoot, criterionId, IchStylesheetPath, IchStylesheetMd5, findings, operationContext)
                Case "3.1"
                    outcome = ValidateAssetFileName(snapshot, storedRoot, criterionId, EuDtdPath, findings, operationContext)
                Case "3.2"
                    outcome = ValidateAssetPlacement(snapshot, storedRoot, criterionId, EuDtdPath, findings, operationContext)
                Case "3.3"
                    ' The EU DTD has no single pinned digest. Its digest picks the family, and the
                    ' declared version is then checked against that family.
                    outcome = ValidateRegionalDtdChecksum(snapshot, storedRoot, criterionId, findings, operationContext)
                Case "3.4"
                    outcome = ValidateVersionOrder(snapshot, storedRoot, criterionId, regional:=True, comparePrevious:=True, findings, operationContext)
                Case "3.5"
                    outcome = ValidateVersionOrder(snapshot, storedRoot, criterionId, regional:=True, comparePrevious:=False, findings, operationContext)
                Case "4.1"
                    outcome = ValidateAssetFileName(snapshot, storedRoot, criterionId, EuLeafModulePath, findings, operationContext)
                Case "4.2"
                    outcome = ValidateAssetPlacement(snapshot, storedRoot, criterionId, EuLeafModulePath, findings, operationContext)
                Case "4.3"
                    ' The digests of the leaf module, envelope module and EU stylesheet depend on
                    ' the DTD family of the same sequence, so the 3.0.1 and 3.1 expected values
                    ' are passed as a pair.
                    outcome = ValidateRegionalFamilyChecksum(snapshot, storedRoot, criterionId, EuLeafModulePath, Eu301LeafMd5, Eu31LeafMd5, findings, operationContext)
                Case "5.1"
                    outcome = ValidateAssetFileName(snapshot, storedRoot, criterionId, EuEnvelopeModulePath, findings, operationContext)
                Case "5.2"
                    outcome = ValidateAssetPlacement(snapshot, storedRoot, criterionId, EuEnvelopeModulePath, findings, operationContext)
                Case "5.3"
                    outcome = ValidateRegionalFamilyChecksum(snapshot, storedRoot, criterionId, EuEnvelopeModulePath, Eu301EnvelopeMd5, Eu31EnvelopeMd5, findings, operationContext)
                Case "6.1"
                    outcome = ValidateAssetFileName(snapshot, storedRoot, criterionId, EuStylesheetPath, findings, operationContext)
                Case "6.2"
                    outcome = ValidateAssetPlacement(snapshot, storedRoot, criterionId, EuStylesheetPath, findings, operationContext)
                Case "6.3"
                    outcome = ValidateRegionalFamilyChecksum(snapshot, storedRoot, criterionId, EuStylesheetPath, Eu301StylesheetMd5, Eu31StylesheetMd5, findings, operationContext)
                Case Else
                    Throw New InvalidDataException($"Unsupported EU Validation Criteria asset rule: {criterionId}")
            End Select

            Return New EctdEuVc82AssetValidationResult(outcome, findings)
        End Function

        ''' <summary>
        ''' Passes only when every sequence holds at least one regular file whose name equals the
        ''' asset's file name under ordinal comparison, at any depth; its folder is not checked
        ''' here. With no sequences the loop never runs and the result is Pass.
        ''' </summary>
        Private Shared Function ValidateAssetFileName(
                snapshot As EctdProjectSnapshot,
                storedRoot As String,
                criterionId As String,
                expectedAssetPath As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim failed As Boolean
            Dim expectedName = Path.GetFileName(expectedAssetPath)
            For Each sequence In OrderedSequences(snapshot)
                operationContext.ThrowIfCancellationRequested()
                ' An unresolvable root comes back as an empty string, which makes
                ' FindExactNamedAssets throw IOException. That sequence therefore gets SCAN_FAILED
                ' rather than FILENAME.
                Dim sequenceRoot = ResolveSequenceRoot(storedRoot, sequence)
                Dim exactNameMatches = False
                Try
                    exactNameMatches = FindExactNamedAssets(sequenceRoot, expectedName, operationContext).Count > 0
                Catch ex As Exception When IsAssetAccessException(ex)
                    findings.Add(CreateFinding(
                        criterionId,
                        "SCAN_FAILED",
                        "The preserved sequence could not be inspected safely for the required regulatory asset filename.",
                        sequence,
                        sequence.SourceRootRelativePath))
                    failed = True
                    ' Skips the FILENAME check, so a sequence that could not be scanned gets one
                    ' finding, not two.
                    Continue For
                End Try

                If Not exactNameMatches Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "FILENAME",
                        $"The required regulatory asset filename '{expectedName}' was not found with exact casing in the preserved sequence.",
                        sequence,
                        sequence.SourceRootRelativePath))
                    failed = True
                End If
            Next

            ' The failed flag collects over all sequences, so every failing sequence is reported
            ' before the outcome is returned.
            Return If(failed, EctdEuVc82AssetOutcome.Fail, EctdEuVc82AssetOutcome.Pass)
        End Function

        ''' <summary>
        ''' Each sequence must hold the asset at exactly its canonical relative path, with every
        ''' segment matching in casing and kind. A failure reports the expected path prefixed with
        ''' the sequence root, which shows where the file belongs.
        ''' </summary>
        Private Shared Function ValidateAssetPlacement(
                snapshot As EctdProjectSnapshot,
                storedRoot As String,
                criterionId As String,
                expectedAssetPath As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim failed As Boolean
            For Each sequence In OrderedSequences(snapshot)
                operationContext.ThrowIfCancellationRequested()
                ' An empty string here covers a missing sequence root, a casing mismatch, a
                ' reparse point, a wrong entry kind or an access error alike.
                If ResolveExactCanonicalAsset(storedRoot, sequence, expectedAssetPath).Length = 0 Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "PLACEMENT",
                        "The required regulatory asset is not present at its exact canonical sequence-local path.",
                        sequence,
                        RelativeAssetPath(sequence, expectedAssetPath)))
                    failed = True
                End If
            Next

            Return If(failed, EctdEuVc82AssetOutcome.Fail, EctdEuVc82AssetOutcome.Pass)
        End Function

        ''' <summary>
        ''' Used for ICH assets, which have one pinned digest regardless of family. An empty digest
        ''' means ReadCanonicalAssetMd5 already recorded ASSET_MISSING or READ_FAILED, so only the
        ''' flag is set and no second finding is added.
        ''' </summary>
        Private Shared Function ValidateFixedChecksum(
                snapshot As EctdProjectSnapshot,
                storedRoot As String,
                criterionId As String,
                expectedAssetPath As String,
                expectedMd5 As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim failed As Boolean
            For Each sequence In OrderedSequences(snapshot)
                operationContext.ThrowIfCancellationRequested()
                Dim actualMd5 = ReadCanonicalAssetMd5(storedRoot, sequence, criterionId, expectedAssetPath, findings, operationContext)
                If actualMd5.Length = 0 Then
                    failed = True
                ElseIf Not String.Equals(actualMd5, expectedMd5, StringComparison.Ordinal) Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "CHECKSUM",
                        "The regulatory asset checksum does not match the pinned published value.",
                        sequence,
                        RelativeAssetPath(sequence, expectedAssetPath)))
                    failed = True
                End If
            Next

            Return If(failed, EctdEuVc82AssetOutcome.Fail, EctdEuVc82AssetOutcome.Pass)
        End Function

        ''' <summary>
        ''' Per sequence, a missing or unreadable DTD or an unknown digest fails. A recognised
        ''' family then has its declared version checked, and every family other than 3.1 adds an
        ''' Information note and marks the result incomplete. Pass therefore requires every sequence
        ''' to be 3.1 with a "3.1" declaration.
        ''' </summary>
        Private Shared Function ValidateRegionalDtdChecksum(
                snapshot As EctdProjectSnapshot,
                storedRoot As String,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim failed As Boolean
            Dim incomplete As Boolean
            For Each sequence In OrderedSequences(snapshot)
                operationContext.ThrowIfCancellationRequested()
                Dim actualMd5 = ReadCanonicalAssetMd5(storedRoot, sequence, criterionId, EuDtdPath, findings, operationContext)
                If actualMd5.Length = 0 Then
                    failed = True
                    Continue For
                End If

                ' Unlike the fixed-checksum rule, the digest is not compared with one value; it
                ' must match any of the four EU DTD digests.
                Dim family = RegionalFamilyFromDtdMd5(actualMd5)
                If family = RegulatoryAssetFamily.Unknown Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "CHECKSUM",
                        "The EU Module 1 DTD checksum is not a pinned published 1.4.1, 2.0, 3.0.1-family, or 3.1-family value.",
                        sequence,
                        RelativeAssetPath(sequence, EuDtdPath)))
                    failed = True
                    Continue For
                End If

                ' Fail from the declaration check sets failed and Incomplete sets incomplete; Pass
                ' leaves both flags unchanged, so state from earlier sequences is kept.
                Dim versionOutcome = ValidateRegionalVersionDeclaration(sequence, family, criterionId, EuDtdPath, findings)
                If versionOutcome = EctdEuVc82AssetOutcome.Fail Then
                    failed = True
                ElseIf versionOutcome = EctdEuVc82AssetOutcome.Incomplete Then
                    incomplete = True
                End If

                ' Eu141 and Eu20 reach this point already marked incomplete by the declaration
                ' check. This adds the historical note for them and for Eu301.
                If family <> RegulatoryAssetFamily.Eu31 Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "HISTORICAL_PUBLISHED_CHECKSUM_MATCH",
                        "The preserved DTD matches a published historical EU Module 1 checksum; current acceptability cannot be inferred for a historical sequence without an incoming-sequence date and transition context.",
                        sequence,
                        RelativeAssetPath(sequence, EuDtdPath),
                        EctdValidationSeverity.Information))
                    incomplete = True
                End If
            Next

            Return AggregateOutcome(failed, incomplete)
        End Function

        ''' <summary>
        ''' The asset's own digest is read first, then the EU DTD digest of the same sequence. When
        ''' the asset is missing the DTD is not read, so that sequence gets only the asset's
        ''' finding.
        ''' </summary>
        Private Shared Function ValidateRegionalFamilyChecksum(
                snapshot As EctdProjectSnapshot,
                storedRoot As String,
                criterionId As String,
                expectedAssetPath As String,
                historicalMd5 As String,
                currentMd5 As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            Dim failed As Boolean
            Dim incomplete As Boolean
            For Each sequence In OrderedSequences(snapshot)
                operationContext.ThrowIfCancellationRequested()
                Dim actualMd5 = ReadCanonicalAssetMd5(storedRoot, sequence, criterionId, expectedAssetPath, findings, operationContext)
                If actualMd5.Length = 0 Then
                    failed = True
                    Continue For
                End If

                Dim dtdMd5 = ReadCanonicalAssetMd5(storedRoot, sequence, criterionId, EuDtdPath, findings, operationContext)
                If dtdMd5.Length = 0 Then
                    failed = True
                    Continue For
                End If

                Dim family = RegionalFamilyFromDtdMd5(dtdMd5)
                ' Unlike criterion 3.3, an unrecognised DTD does not fail this asset criterion; it
                ' is reported as Information and the result becomes incomplete.
                If family = RegulatoryAssetFamily.Unknown Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "DTD_FAMILY_UNRESOLVED",
                        "The associated EU Module 1 DTD does not match a pinned published asset family, so this checksum criterion is incomplete.",
                        sequence,
                        RelativeAssetPath(sequence, EuDtdPath),
                        EctdValidationSeverity.Information))
                    incomplete = True
                    Continue For
                End If

                ' Historical 1.4.1 and 2.0 DTDs have no pinned digests for the companion asset, so
                ' the asset digest is not compared at all.
                If family = RegulatoryAssetFamily.Eu141 OrElse family = RegulatoryAssetFamily.Eu20 Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "HISTORICAL_ASSET_CHECKSUM_UNASSESSED",
                        "The associated EU Module 1 DTD is an official historical 1.4.1 or 2.0 family. Its MOD/XSL checksum set is not yet pinned, so this criterion is incomplete rather than blocking.",
                        sequence,
                        RelativeAssetPath(sequence, expectedAssetPath),
                        EctdValidationSeverity.Information))
                    incomplete = True
                    Continue For
                End If

                ' Only Eu301 and Eu31 remain here. For example, with criterion 5.3 and a DTD that
                ' resolves to Eu301, the envelope must equal Eu301EnvelopeMd5; an Eu31 DTD would
                ' require Eu31EnvelopeMd5 instead.
                Dim expectedMd5 = If(family = RegulatoryAssetFamily.Eu301, historicalMd5, currentMd5)
                If Not String.Equals(actualMd5, expectedMd5, StringComparison.Ordinal) Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "CHECKSUM",
                        "The regulatory asset checksum does not match the published value associated with the preserved EU Module 1 DTD family.",
                        sequence,
                        RelativeAssetPath(sequence, expectedAssetPath)))
                    failed = True
                End If
            Next

            Return AggregateOutcome(failed, incomplete)
        End Function

        ''' <summary>
        ''' Compares DTD families of numerically adjacent sequences by AssetFamilyRank, leaving out
        ''' sequences whose number is not plain digits. Fewer than two numbered sequences give
        ''' NotApplicable. Any completed audit ends with a LIFECYCLE_AUDIT_PARTIAL note, so this
        ''' rule never returns Pass or plain Fail.
        ''' </summary>
        Private Shared Function ValidateVersionOrder(
                snapshot As EctdProjectSnapshot,
                storedRoot As String,
                criterionId As String,
                regional As Boolean,
                comparePrevious As Boolean,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome

            ' A list of pairs rather than a dictionary, so duplicate numbers can be kept and
            ' detected.
            Dim numberedSequences As New List(Of KeyValuePair(Of Integer, EctdStoredSequence))()
            Dim ambiguousNumerics As New HashSet(Of Integer)()
            For Each sequence In OrderedSequences(snapshot)
                Dim numericValue As Integer
                ' NumberStyles.None accepts only decimal digits, with no sign, spaces or
                ' separators. "0003" and "3" both parse to 3 and count as duplicates, while "00a1"
                ' is left out entirely.
                If Integer.TryParse(sequence.SequenceNumber, NumberStyles.None, CultureInfo.InvariantCulture, numericValue) Then
                    ' A value seen twice is marked ambiguous, but both entries stay in the list;
                    ' any comparison that touches either one is skipped below.
                    If numberedSequences.Any(Function(item) item.Key = numericValue) Then
                        ambiguousNumerics.Add(numericValue)
                    End If
                    numberedSequences.Add(New KeyValuePair(Of Integer, EctdStoredSequence)(numericValue, sequence))
                End If
            Next
            ' Re-sorts numerically, because OrderedSequences sorts the strings ordinally and puts
            ' "10" before "9". OrderBy is stable, so duplicates keep their relative order.
            numberedSequences = numberedSequences.OrderBy(Function(item) item.Key).ToList()

            ' Counted after filtering, so two sequences where only one number parses still give
            ' NotApplicable.
            If numberedSequences.Count < 2 Then
                Return EctdEuVc82AssetOutcome.NotApplicable
            End If

            Dim failed As Boolean
            Dim audited As Boolean
            ' Duplicates alone make the outcome at least incomplete.
            Dim incomplete = ambiguousNumerics.Count > 0
            If ambiguousNumerics.Count > 0 Then
                findings.Add(New EctdEuVc82AssetFinding(
                    EctdValidationSeverity.Information,
                    CodeFor(criterionId, "DUPLICATE_SEQUENCE_PARTIAL"),
                    "Duplicate numeric sequence identifiers prevent a conclusive adjacent-version audit.",
                    String.Empty,
                    String.Empty,
                    Nothing))
            End If

            For index = 0 To numberedSequences.Count - 1
                operationContext.ThrowIfCancellationRequested()
                ' With comparePrevious each entry is compared with the one before it, otherwise
                ' with the one after. The first or last entry has no partner and is skipped.
                Dim adjacentIndex = If(comparePrevious, index - 1, index + 1)
                If adjacentIndex < 0 OrElse adjacentIndex >= numberedSequences.Count Then
                    Continue For
                End If

                Dim sequence = numberedSequences(index).Value
                Dim adjacent = numberedSequences(adjacentIndex).Value
                If ambiguousNumerics.Contains(numberedSequences(index).Key) OrElse ambiguousNumerics.Contains(numberedSequences(adjacentIndex).Key) Then
                    Continue For
                End If

                ' Both DTDs are hashed for every pair, so a sequence in the middle of the list is
                ' read once as current and once as neighbour. Missing or unrecognised DTDs add
                ' findings through ReadCanonicalAssetMd5 or DetectDtdFamily.
                Dim family = DetectDtdFamily(storedRoot, sequence, regional, criterionId, findings, operationContext)
                Dim adjacentFamily = DetectDtdFamily(storedRoot, adjacent, regional, criterionId, findings, operationContext)
                ' A pair with either family unresolved cannot be ranked, so it only makes the
                ' result incomplete; any Error it produced is picked up after the loop.
                If family = RegulatoryAssetFamily.Unknown OrElse adjacentFamily = RegulatoryAssetFamily.Unknown Then
                    incomplete = True
                    Continue For
                End If

                audited = True
                ' Both directions catch the same regression from opposite sides. For example, if
                ' sequence 1 is Eu31 (rank 4) and sequence 2 is Eu301 (rank 3), comparing with the
                ' previous entry flags sequence 2 (3 < 4), and comparing with the next entry flags
                ' sequence 1 (4 > 3). Equal ranks never fail.
                If If(comparePrevious, AssetFamilyRank(family) < AssetFamilyRank(adjacentFamily), AssetFamilyRank(family) > AssetFamilyRank(adjacentFamily)) Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "VERSION_ORDER",
                        $"The DTD asset family is inconsistent with adjacent numeric sequence '{adjacent.SequenceNumber}'.",
                        sequence,
                        If(regional, sequence.RegionalXmlRelativePath, sequence.IndexXmlRelativePath)))
                    failed = True
                End If
            Next

            ' Error findings such as ASSET_MISSING from a skipped Unknown pair still fail the
            ' criterion. The list belongs to this single rule call, so only this rule's findings
            ' are seen.
            If findings.Any(Function(item) item.Severity = EctdValidationSeverity.Error) Then
                failed = True
            End If

            ' No pair was compared and nothing failed, so duplicates or unresolved families decide
            ' between Incomplete and NotApplicable.
            If Not audited AndAlso Not failed Then
                Return If(incomplete, EctdEuVc82AssetOutcome.Incomplete, EctdEuVc82AssetOutcome.NotApplicable)
            End If

            ' Reached whenever at least one pair was compared or an error was recorded, so a
            ' finished audit is always reported as partial and the result is marked incomplete.
            findings.Add(New EctdEuVc82AssetFinding(
                EctdValidationSeverity.Information,
                CodeFor(criterionId, "LIFECYCLE_AUDIT_PARTIAL"),
                "The version order was audited across the preserved snapshot; an incoming-sequence target and effective transition context are required for a conclusive regulatory result.",
                String.Empty,
                String.Empty,
                Nothing))
            incomplete = True
            Return AggregateOutcome(failed, incomplete)
        End Function

        ''' <summary>
        ''' Non-regional mode recognises only the pinned ICH digest, as Ich32; regional mode maps
        ''' the EU DTD digest through RegionalFamilyFromDtdMd5. An empty digest, already reported by
        ''' ReadCanonicalAssetMd5, gives Unknown without a second finding.
        ''' </summary>
        Private Shared Function DetectDtdFamily(
                storedRoot As String,
                sequence As EctdStoredSequence,
                regional As Boolean,
                criterionId As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As RegulatoryAssetFamily

            Dim dtdPath = If(regional, EuDtdPath, IchDtdPath)
            Dim dtdMd5 = ReadCanonicalAssetMd5(storedRoot, sequence, criterionId, dtdPath, findings, operationContext)
            If regional Then
                Dim regionalFamily = RegionalFamilyFromDtdMd5(dtdMd5)
                If regionalFamily = RegulatoryAssetFamily.Unknown AndAlso dtdMd5.Length > 0 Then
                    findings.Add(CreateFinding(
                        criterionId,
                        "DTD_FAMILY_UNRESOLVED",
                        "The EU Module 1 DTD checksum does not match a pinned published asset family.",
                        sequence,
                        RelativeAssetPath(sequence, dtdPath),
                        EctdValidationSeverity.Information))
                End If
                Return regionalFamily
            End If

            ' Only Ich32 or Unknown can come out of the non-regional path, so non-regional
            ' comparisons always have equal ranks and never raise VERSION_ORDER.
            If String.Equals(dtdMd5, IchDtdMd5, StringComparison.Ordinal) Then
                Return RegulatoryAssetFamily.Ich32
            End If

            If dtdMd5.Length > 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "DTD_FAMILY_UNRESOLVED",
                    "The ICH DTD checksum does not match the pinned eCTD 3.2 asset family.",
                    sequence,
                    RelativeAssetPath(sequence, dtdPath),
                    EctdValidationSeverity.Information))
            End If

            Return RegulatoryAssetFamily.Unknown
        End Function

        ''' <summary>
        ''' Returns Pass, Incomplete or Fail for one sequence. Historical 1.4.1 and 2.0 families are
        ''' Incomplete without the declaration being read. Otherwise the trimmed RegionalDtdVersion
        ''' must equal "3.0.1" for Eu301 or "3.1" for Eu31: " 3.1 " passes after trimming, while
        ''' "3.10" fails with VERSION_ASSET_MISMATCH.
        ''' </summary>
        Private Shared Function ValidateRegionalVersionDeclaration(
                sequence As EctdStoredSequence,
                family As RegulatoryAssetFamily,
                criterionId As String,
                assetPath As String,
                findings As ICollection(Of EctdEuVc82AssetFinding)) As EctdEuVc82AssetOutcome

            If family = RegulatoryAssetFamily.Eu141 OrElse family = RegulatoryAssetFamily.Eu20 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "HISTORICAL_VERSION_DECLARATION_UNASSESSED",
                    "The DTD asset matches an official historical 1.4.1 or 2.0 family, but its version declaration mapping is not yet pinned.",
                    sequence,
                    RelativeAssetPath(sequence, assetPath),
                    EctdValidationSeverity.Information))
                Return EctdEuVc82AssetOutcome.Incomplete
            End If

            ' A Nothing declaration is treated as empty and reported as missing rather than as a
            ' mismatch.
            Dim declaredVersion = If(sequence.RegionalDtdVersion, String.Empty).Trim()
            If declaredVersion.Length = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "VERSION_DECLARATION_MISSING",
                    "The DTD asset family is recognized, but the imported regional DTD version declaration is missing.",
                    sequence,
                    RelativeAssetPath(sequence, assetPath),
                    EctdValidationSeverity.Information))
                Return EctdEuVc82AssetOutcome.Incomplete
            End If

            ' The only caller filters out Unknown first, so any family other than Eu301 reaching
            ' this line is Eu31.
            Dim recognized = If(family = RegulatoryAssetFamily.Eu301, declaredVersion = "3.0.1", declaredVersion = "3.1")
            If recognized Then
                Return EctdEuVc82AssetOutcome.Pass
            End If

            findings.Add(CreateFinding(
                criterionId,
                "VERSION_ASSET_MISMATCH",
                "The imported regional DTD version declaration is inconsistent with the recognized published asset family.",
                sequence,
                RelativeAssetPath(sequence, assetPath),
                EctdValidationSeverity.Error))
            Return EctdEuVc82AssetOutcome.Fail
        End Function

        ''' <summary>
        ''' Returns the lower-case hex digest, or an empty string after adding exactly one Error
        ''' finding. That finding is ASSET_MISSING when the canonical path does not resolve, and
        ''' READ_FAILED when the file cannot be read, is empty or exceeds MaximumAssetBytes. Callers
        ''' treat the empty string as already reported.
        ''' </summary>
        Private Shared Function ReadCanonicalAssetMd5(
                storedRoot As String,
                sequence As EctdStoredSequence,
                criterionId As String,
                expectedAssetPath As String,
                findings As ICollection(Of EctdEuVc82AssetFinding),
                operationContext As DossierOperationContext) As String

            Dim assetPath = ResolveExactCanonicalAsset(storedRoot, sequence, expectedAssetPath)
            Dim relativePath = RelativeAssetPath(sequence, expectedAssetPath)
            If assetPath.Length = 0 Then
                findings.Add(CreateFinding(
                    criterionId,
                    "ASSET_MISSING",
                    "The regulatory asset required for checksum verification is missing, has non-canonical casing, or is unsafe.",
                    sequence,
                    relativePath))
                Return String.Empty
            End If

            Try
                Return ComputeMd5(assetPath, operationContext)
            Catch ex As Exception When IsAssetAccessException(ex) OrElse TypeOf ex Is CryptographicException
                findings.Add(CreateFinding(
                    criterionId,
                    "READ_FAILED",
                    "The regulatory asset could not be read safely for checksum verification.",
                    sequence,
                    relativePath))
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Depth-first walk with an explicit stack instead of recursion. It throws, rather than
        ''' returning a partial list, when the root is unavailable or the entry limit is passed, so
        ''' a truncated scan is never read as "not found".
        ''' </summary>
        Private Shared Function FindExactNamedAssets(
                sequenceRoot As String,
                expectedName As String,
                operationContext As DossierOperationContext) As IReadOnlyList(Of String)

            If sequenceRoot.Length = 0 Then
                Throw New IOException("The sequence root is unavailable.")
            End If

            Dim matches As New List(Of String)()
            Dim pending As New Stack(Of String)()
            pending.Push(sequenceRoot)
            Dim scannedEntries As Integer
            Do While pending.Count > 0
                operationContext.ThrowIfCancellationRequested()
                Dim directoryPath = pending.Pop()
                ' Each popped directory is passed to EnsureNoReparsePoints, with the sequence root
                ' as the base, before its entries are enumerated.
                EctdSequencePackageService.EnsureNoReparsePoints(sequenceRoot, directoryPath)
                For Each entry In New DirectoryInfo(directoryPath).EnumerateFileSystemInfos()
                    scannedEntries += 1
                    If scannedEntries > MaximumScannedEntries Then
                        Throw New IOException("The regulatory asset filename scan exceeded its entry limit.")
                    End If
                    ' Reparse entries are neither descended into nor matched, so a link can
                    ' neither lead the scan elsewhere nor count as the asset.
                    If (entry.Attributes And FileAttributes.ReparsePoint) <> 0 Then
                        Continue For
                    End If
                    If TypeOf entry Is DirectoryInfo Then
                        pending.Push(entry.FullName)
                    ElseIf TypeOf entry Is FileInfo AndAlso String.Equals(entry.Name, expectedName, StringComparison.Ordinal) Then
                        matches.Add(entry.FullName)
                    End If
                Next
            Loop

            ' Sorted ordinally for a deterministic order, though ValidateAssetFileName uses only
            ' the count.
            Return matches.OrderBy(Function(item) item, StringComparer.Ordinal).ToList()
        End Function

        ''' <summary>
        ''' Walks the asset path one segment at a time from the sequence root. Each segment must
        ''' match exactly one entry by ordinal name, must not be a reparse point, and must be a
        ''' directory for all but the last segment and a file for the last. For example,
        ''' "util/dtd/eu-regional.dtd" fails if the folder is named "Util" or if "dtd" is a file.
        ''' </summary>
        Private Shared Function ResolveExactCanonicalAsset(
                storedRoot As String,
                sequence As EctdStoredSequence,
                expectedAssetPath As String) As String

            Dim sequenceRoot = ResolveSequenceRoot(storedRoot, sequence)
            If sequenceRoot.Length = 0 Then
                Return String.Empty
            End If

            Try
                Dim currentPath = sequenceRoot
                ' Splitting on "/" relies on the asset constants using forward slashes only.
                Dim segments = expectedAssetPath.Split("/"c)
                For segmentIndex = 0 To segments.Length - 1
                    Dim segment = segments(segmentIndex)
                    Dim matches = New DirectoryInfo(currentPath).EnumerateFileSystemInfos().
                        Where(Function(entry) String.Equals(entry.Name, segment, StringComparison.Ordinal)).
                        ToList()
                    ' No match covers both an absent entry and one that exists only with different
                    ' casing.
                    If matches.Count <> 1 OrElse (matches(0).Attributes And FileAttributes.ReparsePoint) <> 0 Then
                        Return String.Empty
                    End If
                    Dim expectedSegmentIsDirectory = segmentIndex < segments.Length - 1
                    If expectedSegmentIsDirectory AndAlso TypeOf matches(0) IsNot DirectoryInfo Then
                        Return String.Empty
                    End If
                    If Not expectedSegmentIsDirectory AndAlso TypeOf matches(0) IsNot FileInfo Then
                        Return String.Empty
                    End If
                    currentPath = matches(0).FullName
                Next
                ' Final containment and reparse check against the stored root, not just the
                ' sequence root.
                If Not IsSafePath(storedRoot, currentPath) Then
                    Return String.Empty
                End If
                Return currentPath
            Catch ex As Exception When IsAssetAccessException(ex)
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Resolves SourceRootRelativePath under the stored root, where "." selects the stored root
        ''' itself; that is why equality is allowed in the safety check. Returns an empty string
        ''' when the path is rejected, absent or fails the check.
        ''' </summary>
        Private Shared Function ResolveSequenceRoot(storedRoot As String, sequence As EctdStoredSequence) As String
            Dim sequenceRoot = ResolveStoredPath(storedRoot, sequence.SourceRootRelativePath, allowRoot:=True)
            If sequenceRoot.Length = 0 OrElse Not Directory.Exists(sequenceRoot) OrElse Not IsSafePath(storedRoot, sequenceRoot, allowEqual:=True) Then
                Return String.Empty
            End If
            Return sequenceRoot
        End Function

        ''' <summary>
        ''' Opens the file read-only with shared read access and a sequential-scan hint, and rejects
        ''' sizes outside 1..MaximumAssetBytes before reading. It then hashes in 81,920-byte chunks,
        ''' checking for cancellation on each one, and returns the digest as lower-case hex to match
        ''' the pinned constants.
        ''' </summary>
        Private Shared Function ComputeMd5(pathValue As String, operationContext As DossierOperationContext) As String
            Using stream As New FileStream(pathValue, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, FileOptions.SequentialScan)
                Using md5 = IncrementalHash.CreateHash(HashAlgorithmName.MD5)
                    ' The length is taken from the already-open stream, so the size check applies
                    ' to the same file that is hashed.
                    If stream.Length <= 0 OrElse stream.Length > MaximumAssetBytes Then
                        Throw New IOException("The regulatory asset size is outside the validation boundary.")
                    End If
                    Dim buffer(81919) As Byte
                    Do
                        operationContext.ThrowIfCancellationRequested()
                        Dim count = stream.Read(buffer, 0, buffer.Length)
                        If count = 0 Then
                            Exit Do
                        End If
                        md5.AppendData(buffer, 0, count)
                    Loop
                    Return Convert.ToHexString(md5.GetHashAndReset()).ToLowerInvariant()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Exact ordinal match against the four EU DTD digests. Callers pass lower-case hex, and
        ''' upper-case input would resolve to Unknown here.
        ''' </summary>
        Private Shared Function RegionalFamilyFromDtdMd5(value As String) As RegulatoryAssetFamily
            If String.Equals(value, Eu141DtdMd5, StringComparison.Ordinal) Then
                Return RegulatoryAssetFamily.Eu141
            End If
            If String.Equals(value, Eu20DtdMd5, StringComparison.Ordinal) Then
                Return RegulatoryAssetFamily.Eu20
            End If
            If String.Equals(value, Eu301DtdMd5, StringComparison.Ordinal) Then
                Return RegulatoryAssetFamily.Eu301
            End If
            If String.Equals(value, Eu31DtdMd5, StringComparison.Ordinal) Then
                Return RegulatoryAssetFamily.Eu31
            End If
            Return RegulatoryAssetFamily.Unknown
        End Function

        ''' <summary>
        ''' Visible to the rest of the assembly: maps a digest string to its EU family version
        ''' label. The input is trimmed and lower-cased first, so surrounding spaces and upper-case
        ''' hex are accepted; Nothing or an unmatched value gives an empty string.
        ''' </summary>
        Friend Shared Function RecognizedRegionalDtdFamilyVersion(value As String) As String
            Select Case RegionalFamilyFromDtdMd5((If(value, String.Empty)).Trim().ToLowerInvariant())
                Case RegulatoryAssetFamily.Eu141
                    Return "1.4.1"
                Case RegulatoryAssetFamily.Eu20
                    Return "2.0"
                Case RegulatoryAssetFamily.Eu301
                    Return "3.0.1"
                Case RegulatoryAssetFamily.Eu31
                    Return "3.1"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>Orders published asset families without assuming a semantic difference: EU/ICH 3.2 and EU 1.4.1 share the ICH rank.</summary>
        Private Shared Function AssetFamilyRank(value As RegulatoryAssetFamily) As Integer
            ' Unknown ranks 0, but ValidateVersionOrder skips any pair containing Unknown before
            ' ranking.
            Select Case value
                Case RegulatoryAssetFamily.Ich32, RegulatoryAssetFamily.Eu141
                    Return 1
                Case RegulatoryAssetFamily.Eu20
                    Return 2
                Case RegulatoryAssetFamily.Eu301
                    Return 3
                Case RegulatoryAssetFamily.Eu31
                    Return 4
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Fail together with incomplete gives FailIncomplete; either one alone gives Fail or
        ''' Incomplete; neither gives Pass.
        ''' </summary>
        Private Shared Function AggregateOutcome(failed As Boolean, incomplete As Boolean) As EctdEuVc82AssetOutcome
            If failed AndAlso incomplete Then
                Return EctdEuVc82AssetOutcome.FailIncomplete
            End If
            If failed Then
                Return EctdEuVc82AssetOutcome.Fail
            End If
            If incomplete Then
                Return EctdEuVc82AssetOutcome.Incomplete
            End If
            Return EctdEuVc82AssetOutcome.Pass
        End Function

        ''' <summary>
        ''' Drops null entries and sorts by sequence number and then source root, both ordinal, so
        ''' findings come out in a stable order. A null Sequences collection is treated as empty.
        ''' </summary>
        Private Shared Function OrderedSequences(snapshot As EctdProjectSnapshot) As IEnumerable(Of EctdStoredSequence)
            Return (If(snapshot.Sequences, New List(Of EctdStoredSequence)())).
                Where(Function(item) item IsNot Nothing).
                OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal).
                ThenBy(Function(item) item.SourceRootRelativePath, StringComparer.Ordinal)
        End Function

        ''' <summary>
        ''' Returns the full stored path without a trailing separator. Returns an empty string when
        ''' the path is blank or absent, when EnsureNoReparsePoints rejects it, or when an access
        ''' exception occurs.
        ''' </summary>
        Private Shared Function NormalizeStoredRoot(snapshot As EctdProjectSnapshot) As String
            Try
                Dim storedRoot = snapshot.StoredSourcePath
                If String.IsNullOrWhiteSpace(storedRoot) OrElse Not Directory.Exists(storedRoot) Then
                    Return String.Empty
                End If
                ' The volume root of the stored path is passed as the base, so the check spans the
                ' whole path down to the stored root.
                EctdSequencePackageService.EnsureNoReparsePoints(Path.GetPathRoot(storedRoot), storedRoot)
                Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(storedRoot))
            Catch ex As Exception When IsAssetAccessException(ex)
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Accepts only relative paths made of non-empty segments other than "." and "..", with
        ''' either separator. For example, "seq/0001" under "D:\store" gives "D:\store\seq\0001",
        ''' while "seq//0001", "../x", a trailing slash and "C:\x" give an empty string. With
        ''' allowRoot a lone "." returns the root.
        ''' </summary>
        Private Shared Function ResolveStoredPath(root As String, relativePath As String, allowRoot As Boolean) As String
            If String.IsNullOrWhiteSpace(root) OrElse String.IsNullOrWhiteSpace(relativePath) OrElse Path.IsPathRooted(relativePath) Then
                Return String.Empty
            End If

            Dim normalized = relativePath.Replace("\"c, "/"c)
            If allowRoot AndAlso normalized = "." Then
                Return root
            End If

            Dim parts = normalized.Split("/"c)
            ' Segment checks happen before GetFullPath, so ".." is refused even where it would
            ' resolve back inside the root.
            If parts.Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then
                Return String.Empty
            End If

            Try
                Dim combined = Path.GetFullPath(Path.Combine(root, normalized.Replace("/"c, Path.DirectorySeparatorChar)))
                ' A path that normalises to the root itself is refused here; the "." case is
                ' handled above.
                If IsWithinRoot(root, combined, allowEqual:=False) Then
                    Return combined
                End If
            Catch ex As Exception When IsAssetAccessException(ex)
            End Try
            Return String.Empty
        End Function

        ''' <summary>
        ''' Combines the lexical containment test with EnsureNoReparsePoints, and treats any access
        ''' exception as a failed check.
        ''' </summary>
        Private Shared Function IsSafePath(storedRoot As String, pathValue As String, Optional allowEqual As Boolean = False) As Boolean
            Try
                If Not IsWithinRoot(storedRoot, pathValue, allowEqual) Then
                    Return False
                End If
                EctdSequencePackageService.EnsureNoReparsePoints(storedRoot, pathValue)
                Return True
            Catch ex As Exception When IsAssetAccessException(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Compares full paths through GetRelativePath. With root "D:\store", candidate
        ''' "D:\store\a" gives "a" (inside) and "D:\storex" gives "..\storex" (outside). A different
        ''' drive gives a rooted path (outside), and the root itself gives "." and returns
        ''' allowEqual.
        ''' </summary>
        Private Shared Function IsWithinRoot(root As String, candidate As String, allowEqual As Boolean) As Boolean
            Dim relative = Path.GetRelativePath(Path.TrimEndingDirectorySeparator(Path.GetFullPath(root)), Path.GetFullPath(candidate))
            If relative = "." Then
                Return allowEqual
            End If
            Return relative <> ".." AndAlso Not relative.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) AndAlso
                   Not Path.IsPathRooted(relative)
        End Function

        ''' <summary>
        ''' ArgumentException covers malformed path strings. These exception kinds become findings
        ''' or empty results, while every other exception, cancellation included, propagates.
        ''' </summary>
        Private Shared Function IsAssetAccessException(ex As Exception) As Boolean
            Return TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                   TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse
                   TypeOf ex Is PathTooLongException
        End Function

        ''' <summary>
        ''' Builds the forward-slash path reported in findings. A SourceRootRelativePath of
        ''' "seq\0001\" with "util/dtd/eu-regional.dtd" gives "seq/0001/util/dtd/eu-regional.dtd"; a
        ''' null, empty or "." root returns the asset path alone.
        ''' </summary>
        Private Shared Function RelativeAssetPath(sequence As EctdStoredSequence, assetPath As String) As String
            Dim sourceRoot = (If(sequence.SourceRootRelativePath, String.Empty)).Replace("\"c, "/"c).TrimEnd("/"c)
            If sourceRoot.Length = 0 OrElse sourceRoot = "." Then
                Return assetPath
            End If
            Return sourceRoot & "/" & assetPath
        End Function

        ''' <summary>
        ''' For example, criterion "3.3" with suffix "CHECKSUM" gives "EU_VC82_3_3_CHECKSUM".
        ''' </summary>
        Private Shared Function CodeFor(criterionId As String, suffix As String) As String
            Return $"EU_VC82_{criterionId.Replace("."c, "_"c)}_{suffix}"
        End Function

        ''' <summary>
        ''' Findings default to Error severity; callers pass Information explicitly for notes that
        ''' only make the result incomplete. A null sequence gives an empty sequence number, and
        ''' backslashes in the path become forward slashes.
        ''' </summary>
        Private Shared Function CreateFinding(
                criterionId As String,
                suffix As String,
                message As String,
                sequence As EctdStoredSequence,
                relativePath As String,
                Optional severity As EctdValidationSeverity = EctdValidationSeverity.Error) As EctdEuVc82AssetFinding

            Return New EctdEuVc82AssetFinding(
                severity,
                CodeFor(criterionId, suffix),
                message,
                If(sequence?.SequenceNumber, String.Empty),
                (If(relativePath, String.Empty)).Replace("\"c, "/"c),
                Nothing)
        End Function
    End Class
End Namespace
