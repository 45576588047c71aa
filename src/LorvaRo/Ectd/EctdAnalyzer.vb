' Parses every discovered eCTD 3.2.2 sequence into sequences of leaves, links lifecycle operations
' between sequences, and builds the current view of the dossier. Analyze drives a fixed pipeline.
' Discovery supplies sequence folders. ParseSequence loads each ICH index.xml and any EU regional
' backbone and turns every leaf element into an EctdLeaf with a resolved document path.
' ResolveLifecycleReferences then binds each modified-file to an earlier leaf, and
' BuildCurrentView replays new, append, replace and delete in sequence order. A single findings
' list is passed through every step and collects all problems, so parsing continues past bad input
' instead of throwing.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Ectd
''' <summary>
''' Analyses ICH eCTD 3.2.2 package datasets in an extracted package or filesystem view.
''' </summary>
Public NotInheritable Class EctdAnalyzer
    ''' <summary>
    ''' Expected namespace URI of the ICH root element; any other value only raises a warning and
    ''' parsing continues.
    ''' </summary>
    Private Const IchNamespace As String = "http://www.ich.org/ectd"

    ''' <summary>
    ''' The XML reader ignores DTDs, so the DOCTYPE system identifier is recovered from the raw text
    ''' by this pattern instead. The named group captures the quoted value after SYSTEM, in either
    ''' single or double quotes.
    ''' </summary>
    Private Shared ReadOnly DoctypeSystemPattern As New Regex(
        "<!DOCTYPE[^>]+SYSTEM\s+[""'](?<system>[^""']+)[""']",
        RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Private constructor: the class exposes only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Analyses all discoverable sequences and applies ICH current-sequence logic.
    ''' </summary>
    Public Shared Function Analyze(sourcePath As String, Optional options As EctdAnalysisOptions = Nothing) As EctdAnalysisResult
        ' A null options argument falls back to the defaults. MaxXmlCharacters becomes the
        ' reader's MaxCharactersInDocument, where zero would mean no limit, so only positive
        ' values are accepted.
        options = If(options, New EctdAnalysisOptions())
        If options.MaxXmlCharacters <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(options), "MaxXmlCharacters must be positive.")
        End If

        ' Discovery findings are copied first so that every later finding follows them in order.
        Dim discovery = EctdDiscoveryService.Discover(sourcePath)
        Dim findings = New List(Of EctdFinding)(discovery.Findings)
        Dim sequences = New List(Of EctdSequence)()

        ' A sequence whose index cannot be loaded or has a wrong root yields Nothing and is left
        ' out, and its leaves are never seen by the lifecycle steps.
        For Each sequenceLocation In discovery.Sequences
            Dim sequence = ParseSequence(sequenceLocation, options, findings)
            If sequence IsNot Nothing Then sequences.Add(sequence)
        Next

        ' This must run before BuildCurrentView, because it sets each leaf's ModifiedTarget, which
        ' the current view uses to remove or check targets.
        ResolveLifecycleReferences(sequences, findings)
        Dim currentLeaves = BuildCurrentView(sequences, findings)
        Return New EctdAnalysisResult(discovery.SourcePath, discovery.Layout, sequences, currentLeaves, findings)
    End Function

    Private Shared Function ParseSequence(
            location As EctdSequenceLocation,
            options As EctdAnalysisOptions,
            findings As ICollection(Of EctdFinding)) As EctdSequence
        ' Load failures are already recorded as findings by LoadXmlSafely, so a Nothing result
        ' simply ends this sequence.
        Dim document = LoadXmlSafely(location.IndexXmlPath, location.SequenceNumber, options, findings)
        If document Is Nothing Then Return Nothing

        Dim root = document.DocumentElement
        ' The root element is matched by local name, ignoring case, so a prefixed or differently
        ' cased ectd root is still accepted here. The namespace is checked separately below.
        If root Is Nothing OrElse Not String.Equals(root.LocalName, "ectd", StringComparison.OrdinalIgnoreCase) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_ICH_ROOT_INVALID",
                "The sequence index does not contain an eCTD root element.",
                location.SequenceNumber, location.IndexXmlPath, Nothing))
            Return Nothing
        End If

        If Not String.Equals(root.NamespaceURI, IchNamespace, StringComparison.Ordinal) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Warning, "ECTD_ICH_NAMESPACE_UNEXPECTED",
                $"Unexpected ICH namespace '{root.NamespaceURI}'.",
                location.SequenceNumber, location.IndexXmlPath, Nothing))
        End If

        ' A missing dtd-version attribute reads as an empty string, which then fails the "3.2"
        ' check below and is reported with an empty version in the message.
        Dim sequence As New EctdSequence(location.SequenceNumber, location.SequenceRootPath, location.IndexXmlPath) With {
            .IchDtdVersion = GetAttributeByLocalName(root, "dtd-version"),
            .IchDtdSystemId = ExtractDoctypeSystemId(location.IndexXmlPath)
        }

        If Not String.Equals(sequence.IchDtdVersion, "3.2", StringComparison.Ordinal) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_ICH_VERSION_UNSUPPORTED",
                $"ICH dtd-version '{sequence.IchDtdVersion}' is not supported by the eCTD 3.2.2 analyzer.",
                location.SequenceNumber, location.IndexXmlPath, Nothing))
        End If

        Dim leaves = New List(Of EctdLeaf)()
        ' Leaves from the ICH index are added first. Leaves from the EU backbone are appended to
        ' the same list later, so a sequence's leaf order is index leaves, then regional leaves.
        leaves.AddRange(ParseLeaves(document, location, location.IndexXmlPath, EctdLeafSource.IchIndex, options, findings))
        ' An ICH leaf whose href ends in eu-regional.xml points at the regional backbone rather
        ' than a document. It is flagged so that BuildCurrentView leaves it out of the current
        ' view.
        Dim euRegionalIndexReferences = leaves.
            Where(Function(leaf) IsEuRegionalReference(leaf.Href)).
            ToList()
        For Each euReference In euRegionalIndexReferences
            euReference.IsRegionalBackboneReference = True
        Next

        If euRegionalIndexReferences.Count > 1 Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Warning, "ECTD_MULTIPLE_EU_REGIONAL_BACKBONES",
                "The ICH index references more than one EU regional backbone; the first one is analyzed.",
                location.SequenceNumber, location.IndexXmlPath, Nothing))
        End If

        ' Only the first regional reference is followed. When the index has none, the conventional
        ' m1/eu/eu-regional.xml under the sequence root is tried instead.
        Dim euRegionalPath As String = Nothing
        If euRegionalIndexReferences.Count > 0 Then
            ' ResolvedDocumentPath stays Nothing when PrepareDocumentReference rejected the href,
            ' for example as external or outside the sequence. That case then reports
            ' ECTD_EU_REGIONAL_MISSING below.
            euRegionalPath = euRegionalIndexReferences(0).ResolvedDocumentPath
        Else
            Dim fallbackPath = Path.Combine(location.SequenceRootPath, "m1", "eu", "eu-regional.xml")
            If File.Exists(fallbackPath) Then euRegionalPath = fallbackPath
        End If

        ' A missing fallback file is not an error; only a regional backbone that the index
        ' actually referenced is required to exist.
        If Not String.IsNullOrEmpty(euRegionalPath) AndAlso File.Exists(euRegionalPath) Then
            ParseEuRegional(sequence, location, euRegionalPath, leaves, options, findings)
        ElseIf euRegionalIndexReferences.Count > 0 Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_EU_REGIONAL_MISSING",
                "The referenced EU regional backbone was not found.",
                location.SequenceNumber, euRegionalPath, euRegionalIndexReferences(0).LeafId))
        End If

        sequence.Leaves = New ReadOnlyCollection(Of EctdLeaf)(leaves)
        Return sequence
    End Function

    ''' <summary>
    ''' Fills the sequence's regional metadata and appends the backbone's leaves to the caller's
    ''' list, which the caller then freezes as sequence.Leaves.
    ''' </summary>
    Private Shared Sub ParseEuRegional(
            sequence As EctdSequence,
            location As EctdSequenceLocation,
            regionalPath As String,
            leaves As ICollection(Of EctdLeaf),
            options As EctdAnalysisOptions,
            findings As ICollection(Of EctdFinding))
        Dim document = LoadXmlSafely(regionalPath, location.SequenceNumber, options, findings)
        If document Is Nothing Then Return

        Dim root = document.DocumentElement
        ' As with the ICH root, a wrong root returns before any regional property is set, so
        ' RegionalXmlPath stays unset for that sequence.
        If root Is Nothing OrElse Not String.Equals(root.LocalName, "eu-backbone", StringComparison.OrdinalIgnoreCase) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_EU_ROOT_INVALID",
                "The regional XML does not contain an EU backbone root element.",
                location.SequenceNumber, regionalPath, Nothing))
            Return
        End If

        sequence.RegionalXmlPath = regionalPath
        sequence.RegionalDtdVersion = GetAttributeByLocalName(root, "dtd-version")
        sequence.RegionalDtdSystemId = ExtractDoctypeSystemId(regionalPath)
        sequence.RegionalNamespaceUri = root.NamespaceURI
        sequence.EuEnvelope = ParseEnvelope(document)
        ' An envelope without a sequence number is not compared. Otherwise the match is exact and
        ' ordinal, so "0001" against a folder named "1" is reported as a mismatch.
        If Not String.IsNullOrWhiteSpace(sequence.EuEnvelope.SequenceNumber) AndAlso
           Not String.Equals(sequence.EuEnvelope.SequenceNumber, sequence.SequenceNumber, StringComparison.Ordinal) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Warning, "ECTD_ENVELOPE_SEQUENCE_MISMATCH",
                $"Envelope sequence '{sequence.EuEnvelope.SequenceNumber}' does not match folder '{sequence.SequenceNumber}'.",
                sequence.SequenceNumber, regionalPath, Nothing))
        End If

        For Each leaf In ParseLeaves(document, location, regionalPath, EctdLeafSource.EuRegional, options, findings)
            leaves.Add(leaf)
        Next
    End Sub

    ''' <summary>
    ''' Turns each leaf element of one backbone document into an EctdLeaf and resolves its href
    ''' against the sequence folder.
    ''' </summary>
    Private Shared Function ParseLeaves(
            document As XmlDocument,
            location As EctdSequenceLocation,
            xmlPath As String,
            source As EctdLeafSource,
            options As EctdAnalysisOptions,
            findings As ICollection(Of EctdFinding)) As IEnumerable(Of EctdLeaf)
        Dim result = New List(Of EctdLeaf)()
        ' Builds a package-relative, slash-separated name for the backbone. For example, the root
        ' "…/0001" with xmlPath "…/0001/m1/eu/eu-regional.xml" gives "0001/m1/eu/eu-regional.xml".
        ' ResolveModifiedIdentity resolves modified-file values against this name.
        Dim relativeXmlPath = Path.GetRelativePath(location.SequenceRootPath, xmlPath)
        Dim sourceVirtualPath = location.SequenceNumber & "/" & relativeXmlPath.Replace("\"c, "/"c)
        ' Matches leaf elements at any depth by local name only, so leaves in any namespace or
        ' prefix are collected.
        Dim nodes = document.SelectNodes("//*[local-name()='leaf']")
        For Each node As XmlNode In nodes
            Dim element = TryCast(node, XmlElement)
            If element Is Nothing Then Continue For

            Dim attributes = ReadAttributes(element)
            Dim leafId = GetAttributeByLocalName(element, "ID")
            Dim operationText = GetAttributeByLocalName(element, "operation")
            Dim operation = ParseOperation(operationText)
            Dim leaf As New EctdLeaf(
                location.SequenceNumber,
                source,
                xmlPath,
                sourceVirtualPath,
                BuildElementPath(element),
                leafId,
                operation,
                operationText,
                GetAttributeByLocalName(element, "modified-file"),
                GetAttributeByLocalName(element, "href"),
                GetDirectChildValue(element, "title"),
                GetAttributeByLocalName(element, "checksum"),
                GetAttributeByLocalName(element, "checksum-type"),
                attributes)

            ' A leaf without an ID is still kept and resolved. It is reported here, and
            ' ResolveLifecycleReferences skips it when indexing, so nothing can target it.
            If String.IsNullOrWhiteSpace(leafId) Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_LEAF_ID_MISSING",
                    "A leaf does not have an ID attribute.", location.SequenceNumber, xmlPath, Nothing))
            End If

            If operation = EctdLeafOperation.Unknown Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_LEAF_OPERATION_UNSUPPORTED",
                    $"Leaf operation '{operationText}' is not supported.",
                    location.SequenceNumber, xmlPath, leafId))
            End If

            ' Href problems only add findings. The leaf is added to the result in every case,
            ' possibly without a resolved path.
            PrepareDocumentReference(leaf, location, options, findings)
            result.Add(leaf)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Resolves a leaf's href to a file inside the sequence folder and optionally checks that the
    ''' file exists and matches its checksum.
    ''' </summary>
    Private Shared Sub PrepareDocumentReference(
            leaf As EctdLeaf,
            location As EctdSequenceLocation,
            options As EctdAnalysisOptions,
            findings As ICollection(Of EctdFinding))
        ' Delete leaves may omit the href because they carry no document. Every other operation
        ' must have one.
        If String.IsNullOrWhiteSpace(leaf.Href) Then
            If leaf.Operation <> EctdLeafOperation.DeleteDocument Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_LEAF_HREF_MISSING",
                    "A non-delete leaf does not have an xlink:href attribute.",
                    leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
            End If
            Return
        End If

        ' The fragment after "#" is dropped, since only the file part is resolved.
        Dim hrefPath = leaf.Href.Split("#"c)(0)
        ' Any href that parses as an absolute URI is rejected and never opened.
        If Uri.TryCreate(hrefPath, UriKind.Absolute, Nothing) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_EXTERNAL_HREF_REJECTED",
                "External document references are not read by the analyzer.",
                leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
            Return
        End If

        Try
            ' Percent-escapes are decoded before combining. For example, "m2/my%20doc.pdf" becomes
            ' "m2/my doc.pdf", with the platform separator. The href is resolved relative to the
            ' folder of the XML that declared it, not the sequence root.
            hrefPath = Uri.UnescapeDataString(hrefPath).Replace("/"c, Path.DirectorySeparatorChar)
            Dim candidatePath = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(leaf.SourceXmlPath), hrefPath))
            ' GetFullPath has collapsed any ".." segments, so an href such as "../../other/x.pdf"
            ' that climbs out of the sequence folder is rejected here before any path is stored.
            If Not IsWithinDirectory(location.SequenceRootPath, candidatePath) Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_HREF_OUTSIDE_SEQUENCE",
                    "A document reference points outside its sequence directory.",
                    leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
                Return
            End If

            leaf.ResolvedDocumentPath = candidatePath
            leaf.VirtualDocumentPath = leaf.SequenceNumber & "/" & Path.GetRelativePath(location.SequenceRootPath, candidatePath).Replace("\"c, "/"c)
            ' DocumentExists is set only when one of the verification options is on. Otherwise it
            ' stays without a value, meaning "not checked" rather than "missing".
            If options.VerifyReferencedFiles OrElse options.VerifyChecksums Then
                leaf.DocumentExists = File.Exists(candidatePath)
                If Not leaf.DocumentExists.Value Then
                    findings.Add(New EctdFinding(
                        EctdFindingSeverity.Error, "ECTD_HREF_TARGET_MISSING",
                        "The document referenced by a leaf does not exist.",
                        leaf.SequenceNumber, candidatePath, leaf.LeafId))
                    ' A missing file returns before checksum verification, so no separate checksum
                    ' finding is added for it.
                    Return
                End If
            End If

            If options.VerifyChecksums Then
                VerifyChecksum(leaf, findings)
            End If
        Catch ex As ArgumentException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_HREF_INVALID", ex.Message,
                leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
        Catch ex As PathTooLongException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_HREF_INVALID", ex.Message,
                leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
        Catch ex As NotSupportedException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_HREF_INVALID", ex.Message,
                leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
        Catch ex As UriFormatException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_HREF_INVALID", ex.Message,
                leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
        End Try
    End Sub

    ''' <summary>
    ''' Verifies MD5 checksums only. Other declared types produce a warning, and ChecksumMatches
    ''' then stays without a value.
    ''' </summary>
    Private Shared Sub VerifyChecksum(leaf As EctdLeaf, findings As ICollection(Of EctdFinding))
        If String.IsNullOrWhiteSpace(leaf.Checksum) OrElse String.IsNullOrWhiteSpace(leaf.ChecksumType) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_CHECKSUM_MISSING",
                "The referenced document does not have checksum metadata.",
                leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
            Return
        End If

        If Not String.Equals(leaf.ChecksumType, "md5", StringComparison.OrdinalIgnoreCase) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Warning, "ECTD_CHECKSUM_TYPE_UNSUPPORTED",
                $"Checksum type '{leaf.ChecksumType}' was not verified.",
                leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
            Return
        End If

        Try
            Dim actual As String
            ' The file is opened read-only and shares write and delete access, so a file held open
            ' elsewhere can still be hashed.
            Using stream = File.Open(leaf.ResolvedDocumentPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using md5 = System.Security.Cryptography.MD5.Create()
                    ' Convert.ToHexString yields uppercase hex, and the comparison below ignores
                    ' case, so a lowercase checksum in the XML still matches.
                    actual = Convert.ToHexString(md5.ComputeHash(stream))
                    leaf.ChecksumMatches = String.Equals(actual, leaf.Checksum, StringComparison.OrdinalIgnoreCase)
                End Using
            End Using

            ' ChecksumMatches was set just above, so this reports exactly the case where the hash
            ' differs.
            If leaf.ChecksumMatches.HasValue AndAlso Not leaf.ChecksumMatches.Value Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_CHECKSUM_MISMATCH",
                    "The referenced document does not match its MD5 checksum.",
                    leaf.SequenceNumber, leaf.ResolvedDocumentPath, leaf.LeafId))
            End If
        Catch ex As IOException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_CHECKSUM_READ_FAILED", ex.Message,
                leaf.SequenceNumber, leaf.ResolvedDocumentPath, leaf.LeafId))
        Catch ex As UnauthorizedAccessException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_CHECKSUM_READ_FAILED", ex.Message,
                leaf.SequenceNumber, leaf.ResolvedDocumentPath, leaf.LeafId))
        End Try
    End Sub

    ''' <summary>
    ''' Links every modified-file to the leaf it names and checks that the target exists and comes
    ''' from an earlier sequence.
    ''' </summary>
    Private Shared Sub ResolveLifecycleReferences(
            sequences As IReadOnlyList(Of EctdSequence),
            findings As ICollection(Of EctdFinding))
        ' First pass: indexes every leaf with an ID across all sequences by its identity key. The
        ' first occurrence wins, and later ones with the same key are reported as duplicates.
        Dim previousLeavesById As New Dictionary(Of String, EctdLeaf)(StringComparer.Ordinal)
        For Each leaf In sequences.SelectMany(Function(sequence) sequence.Leaves)
            If String.IsNullOrWhiteSpace(leaf.LeafId) Then Continue For
            If previousLeavesById.ContainsKey(leaf.Identity.Key) Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_DUPLICATE_LEAF_ID",
                    "The same leaf ID occurs more than once in one backbone XML.",
                    leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
            Else
                previousLeavesById.Add(leaf.Identity.Key, leaf)
            End If
        Next

        ' Second pass: validates each leaf's modified-file against the index built above. Regional
        ' backbone references are included, since only BuildCurrentView skips them.
        For Each leaf In sequences.SelectMany(Function(sequence) sequence.Leaves)
            Dim requiresModifiedFile =
                leaf.Operation = EctdLeafOperation.ReplaceDocument OrElse
                leaf.Operation = EctdLeafOperation.DeleteDocument OrElse
                leaf.Operation = EctdLeafOperation.AppendDocument
            ' A new leaf without modified-file is the normal case and is passed over silently.
            ' Replace, delete and append leaves must have one.
            If String.IsNullOrWhiteSpace(leaf.ModifiedFile) Then
                If requiresModifiedFile Then
                    findings.Add(New EctdFinding(
                        EctdFindingSeverity.Error, "ECTD_MODIFIED_FILE_MISSING",
                        "A replace, delete, or append leaf does not identify the modified leaf.",
                        leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
                End If
                Continue For
            End If

            If leaf.Operation = EctdLeafOperation.NewDocument Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Warning, "ECTD_NEW_HAS_MODIFIED_FILE",
                    "A new leaf unexpectedly contains modified-file.",
                    leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
            End If

            ' A new leaf that does carry modified-file is warned about above, but its target is
            ' still resolved and linked.
            Dim target = ResolveModifiedIdentity(leaf)
            If target Is Nothing Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_MODIFIED_FILE_INVALID",
                    "The modified-file reference is not a valid relative eCTD leaf reference.",
                    leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
                Continue For
            End If

            ' ModifiedTarget is stored even when the lookup below fails, so BuildCurrentView still
            ' acts on it and warns that the target is not current.
            leaf.ModifiedTarget = target
            Dim targetLeaf As EctdLeaf = Nothing
            If Not previousLeavesById.TryGetValue(target.Key, targetLeaf) Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_MODIFIED_TARGET_MISSING",
                    $"The modified leaf '{target.SourceXmlVirtualPath}#{target.LeafId}' was not found.",
                    leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
            ElseIf String.CompareOrdinal(targetLeaf.SequenceNumber, leaf.SequenceNumber) >= 0 Then
                findings.Add(New EctdFinding(
                    EctdFindingSeverity.Error, "ECTD_MODIFIED_TARGET_NOT_PREVIOUS",
                    "The modified leaf is not in an earlier sequence.",
                    leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replays lifecycle operations in sequence order to build the set of leaves still in force,
    ''' keyed by identity.
    ''' </summary>
    Private Shared Function BuildCurrentView(
            sequences As IReadOnlyList(Of EctdSequence),
            findings As ICollection(Of EctdFinding)) As IReadOnlyList(Of EctdLeaf)
        Dim current As New Dictionary(Of String, EctdLeaf)(StringComparer.Ordinal)

        ' Sequences are sorted here by ordinal sequence number, regardless of discovery order.
        ' Within a sequence, leaves keep document order.
        For Each sequence In sequences.OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal)
            For Each leaf In sequence.Leaves
                If leaf.IsRegionalBackboneReference Then Continue For

                ' Leaves with an Unknown operation match no case and never enter or change the
                ' current view.
                Select Case leaf.Operation
                    Case EctdLeafOperation.NewDocument
                        ' Worked example: 0000 adds leaf A. Then 0001 replaces it with leaf B,
                        ' whose modified-file resolves to A's key, so A is removed and B is added
                        ' under its own key. A later delete naming B then empties that entry.
                        current(leaf.Identity.Key) = leaf
                    ' Append keeps its target in the view and adds the appending leaf alongside
                    ' it.
                    Case EctdLeafOperation.AppendDocument
                        ReportTargetNotCurrent(leaf, current, findings)
                        current(leaf.Identity.Key) = leaf
                    Case EctdLeafOperation.ReplaceDocument
                        ReportTargetNotCurrent(leaf, current, findings)
                        If leaf.ModifiedTarget IsNot Nothing Then current.Remove(leaf.ModifiedTarget.Key)
                        current(leaf.Identity.Key) = leaf
                    Case EctdLeafOperation.DeleteDocument
                        ReportTargetNotCurrent(leaf, current, findings)
                        If leaf.ModifiedTarget IsNot Nothing Then current.Remove(leaf.ModifiedTarget.Key)
                End Select
            Next
        Next

        ' The result is ordered by element path, then title, then sequence number, all ordinal, so
        ' the output does not depend on dictionary order.
        Return New ReadOnlyCollection(Of EctdLeaf)(
            current.Values.OrderBy(Function(leaf) leaf.XmlElementPath, StringComparer.Ordinal) _
                .ThenBy(Function(leaf) leaf.Title, StringComparer.Ordinal) _
                .ThenBy(Function(leaf) leaf.SequenceNumber, StringComparer.Ordinal).ToList())
    End Function

    ''' <summary>
    ''' Warns when a lifecycle operation targets a leaf that was never current or has already been
    ''' replaced or deleted.
    ''' </summary>
    Private Shared Sub ReportTargetNotCurrent(
            leaf As EctdLeaf,
            current As IReadOnlyDictionary(Of String, EctdLeaf),
            findings As ICollection(Of EctdFinding))
        If leaf.ModifiedTarget IsNot Nothing AndAlso Not current.ContainsKey(leaf.ModifiedTarget.Key) Then
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Warning, "ECTD_MODIFIED_TARGET_NOT_CURRENT",
                "The lifecycle operation targets a leaf that is not in the current view.",
                leaf.SequenceNumber, leaf.SourceXmlPath, leaf.LeafId))
        End If
    End Sub

    ''' <summary>
    ''' Resolves a modified-file value such as "../0000/index.xml#A" against the referring leaf's
    ''' virtual XML path. It returns Nothing for any form it cannot resolve.
    ''' </summary>
    Private Shared Function ResolveModifiedIdentity(leaf As EctdLeaf) As EctdLeafIdentity
        Dim separatorIndex = leaf.ModifiedFile.LastIndexOf("#"c)
        ' A value with no "#" or with nothing after it has no leaf ID and is rejected.
        If separatorIndex < 0 OrElse separatorIndex = leaf.ModifiedFile.Length - 1 Then Return Nothing

        Dim relativeXmlPath = leaf.ModifiedFile.Substring(0, separatorIndex).Replace("\"c, "/"c)
        Dim leafId As String
        Try
            ' LastIndexOf is used, so only the text after the final "#" becomes the ID, and it is
            ' percent-decoded.
            leafId = Uri.UnescapeDataString(leaf.ModifiedFile.Substring(separatorIndex + 1))
        Catch ex As UriFormatException
            Return Nothing
        End Try

        ' Absolute URIs and paths starting with "/" are rejected, because only relative references
        ' are resolved.
        If Uri.TryCreate(relativeXmlPath, UriKind.Absolute, Nothing) OrElse relativeXmlPath.StartsWith("/", StringComparison.Ordinal) Then Return Nothing

        ' Resolution starts from the folder of the referring XML. For example, "0001/index.xml"
        ' becomes ["0001"], then ".." gives [], "0000" gives ["0000"] and "index.xml" gives
        ' ["0000","index.xml"], which yields the identity "0000/index.xml" with ID A.
        Dim parts = New List(Of String)(leaf.SourceXmlVirtualPath.Replace("\"c, "/"c).Split("/"c))
        If parts.Count = 0 Then Return Nothing
        parts.RemoveAt(parts.Count - 1)

        For Each segment In relativeXmlPath.Split("/"c)
            If String.IsNullOrEmpty(segment) OrElse segment = "." Then Continue For
            If segment = ".." Then
                ' A ".." that would climb above the package root makes the whole reference
                ' invalid.
                If parts.Count = 0 Then Return Nothing
                parts.RemoveAt(parts.Count - 1)
            Else
                Try
                    ' Each segment is percent-decoded on its own, so an escaped "/" stays inside
                    ' one segment.
                    parts.Add(Uri.UnescapeDataString(segment))
                Catch ex As UriFormatException
                    Return Nothing
                End Try
            End If
        Next

        If parts.Count = 0 Then Return Nothing
        Return New EctdLeafIdentity(String.Join("/", parts), leafId)
    End Function

    ''' <summary>
    ''' Loads XML with DTD processing and external resolution disabled. Any read or parse failure
    ''' becomes a finding and a Nothing result instead of an exception.
    ''' </summary>
    Private Shared Function LoadXmlSafely(
            xmlPath As String,
            sequenceNumber As String,
            options As EctdAnalysisOptions,
            findings As ICollection(Of EctdFinding)) As XmlDocument
        Try
            ' DTDs are ignored, so no entity expansion takes place (MaxCharactersFromEntities 0).
            ' MaxCharactersInDocument caps input size, and larger files fail with an XmlException
            ' that is caught below.
            Dim settings As New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Ignore,
                .XmlResolver = Nothing,
                .MaxCharactersInDocument = options.MaxXmlCharacters,
                .MaxCharactersFromEntities = 0,
                .IgnoreComments = False,
                .IgnoreWhitespace = False
            }
            ' The document's resolver is cleared as well, so Load does not fetch external
            ' resources through the document.
            Dim document As New XmlDocument() With {.XmlResolver = Nothing}
            Using stream = File.Open(xmlPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                ' xmlPath is passed as the base URI, so XmlException messages name the file.
                Using reader = XmlReader.Create(stream, settings, xmlPath)
                    document.Load(reader)
                End Using
            End Using
            Return document
        Catch ex As XmlException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_XML_READ_FAILED", ex.Message,
                sequenceNumber, xmlPath, Nothing))
            Return Nothing
        Catch ex As IOException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_XML_READ_FAILED", ex.Message,
                sequenceNumber, xmlPath, Nothing))
            Return Nothing
        Catch ex As UnauthorizedAccessException
            findings.Add(New EctdFinding(
                EctdFindingSeverity.Error, "ECTD_XML_READ_FAILED", ex.Message,
                sequenceNumber, xmlPath, Nothing))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the first eu-envelope element and every descendant except elements named leaf as
    ''' flat path/value entries. With no envelope, a shared Empty instance is returned.
    ''' </summary>
    Private Shared Function ParseEnvelope(document As XmlDocument) As EctdEuEnvelopeMetadata
        Dim node = TryCast(
            document.SelectSingleNode("//*[local-name()='eu-envelope']"), XmlElement)
        If node Is Nothing Then Return EctdEuEnvelopeMetadata.Empty

        Dim values As New List(Of EctdEnvelopeValue)()
        AddEnvelopeValue(node, values)
        For Each descendant In node.SelectNodes(".//*").OfType(Of XmlElement)()
            If Not String.Equals(descendant.LocalName, "leaf", StringComparison.OrdinalIgnoreCase) Then
                AddEnvelopeValue(descendant, values)
            End If
        Next

        Return New EctdEuEnvelopeMetadata(values)
    End Function

    ''' <summary>
    ''' Only the element's own text and CDATA children are concatenated, and nested element text is
    ''' not. For example, "&lt;a&gt; x &lt;b&gt;y&lt;/b&gt; z &lt;/a&gt;" gives "x  z".
    ''' </summary>
    Private Shared Sub AddEnvelopeValue(element As XmlElement, values As ICollection(Of EctdEnvelopeValue))
        Dim textBuilder As New StringBuilder()
        For Each child As XmlNode In element.ChildNodes
            If child.NodeType = XmlNodeType.Text OrElse child.NodeType = XmlNodeType.CDATA Then
                textBuilder.Append(child.Value)
            End If
        Next

        values.Add(New EctdEnvelopeValue(
            BuildElementPath(element),
            element.LocalName,
            element.NamespaceURI,
            textBuilder.ToString().Trim(),
            ReadAttributes(element)))
    End Sub

    ''' <summary>
    ''' Copies every attribute, including namespace declarations, with both qualified and local
    ''' names.
    ''' </summary>
    Private Shared Function ReadAttributes(element As XmlElement) As List(Of EctdXmlAttribute)
        Dim result As New List(Of EctdXmlAttribute)()
        For Each attribute As XmlAttribute In element.Attributes
            result.Add(New EctdXmlAttribute(
                attribute.Name, attribute.LocalName, attribute.NamespaceURI, attribute.Value))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Matches by local name ignoring case and namespace, so "xlink:href" is found as "href". The
    ''' first match wins. Absence returns an empty string rather than Nothing, which is why callers
    ''' test with IsNullOrWhiteSpace.
    ''' </summary>
    Private Shared Function GetAttributeByLocalName(element As XmlElement, localName As String) As String
        For Each attribute As XmlAttribute In element.Attributes
            If String.Equals(attribute.LocalName, localName, StringComparison.OrdinalIgnoreCase) Then
                Return attribute.Value
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the trimmed text of the first direct child with that local name, such as a leaf's
    ''' title, or an empty string.
    ''' </summary>
    Private Shared Function GetDirectChildValue(element As XmlElement, localName As String) As String
        For Each child As XmlNode In element.ChildNodes
            If child.NodeType = XmlNodeType.Element AndAlso
               String.Equals(child.LocalName, localName, StringComparison.OrdinalIgnoreCase) Then
                Return child.InnerText.Trim()
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Walks parent elements up to the document node. For example, a leaf under m2 under ectd gives
    ''' "/ectd/m2/leaf". No sibling index is added, so siblings share the same path, which is one
    ''' reason the current view also sorts by title.
    ''' </summary>
    Private Shared Function BuildElementPath(element As XmlElement) As String
        Dim parts As New Stack(Of String)()
        Dim current As XmlNode = element
        Do While current IsNot Nothing AndAlso current.NodeType = XmlNodeType.Element
            parts.Push(current.LocalName)
            current = current.ParentNode
        Loop
        Return "/" & String.Join("/", parts)
    End Function

    ''' <summary>
    ''' Parsing trims and ignores case, so " Replace " is accepted. Null or any other value maps to
    ''' Unknown.
    ''' </summary>
    Private Shared Function ParseOperation(value As String) As EctdLeafOperation
        Select Case If(value, String.Empty).Trim().ToLowerInvariant()
            Case "new" : Return EctdLeafOperation.NewDocument
            Case "replace" : Return EctdLeafOperation.ReplaceDocument
            Case "delete" : Return EctdLeafOperation.DeleteDocument
            Case "append" : Return EctdLeafOperation.AppendDocument
            Case Else : Return EctdLeafOperation.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Matches a reference whose path part is exactly eu-regional.xml or ends in
    ''' "/eu-regional.xml". The slash keeps a name like "x-eu-regional.xml" from matching.
    ''' </summary>
    Private Shared Function IsEuRegionalReference(href As String) As Boolean
        If String.IsNullOrWhiteSpace(href) Then Return False
        Dim referencePath = href.Split("#"c)(0).Replace("\"c, "/"c)
        Return referencePath.EndsWith("/eu-regional.xml", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(referencePath, "eu-regional.xml", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compares full paths ignoring case. Appending a separator to the root stops a sibling folder
    ''' like "…/00010" from passing as inside "…/0001".
    ''' </summary>
    Private Shared Function IsWithinDirectory(rootPath As String, candidatePath As String) As Boolean
        Dim normalizedRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(rootPath))
        Dim normalizedCandidate = Path.GetFullPath(candidatePath)
        If String.Equals(normalizedRoot, normalizedCandidate, StringComparison.OrdinalIgnoreCase) Then Return True
        Return normalizedCandidate.StartsWith(normalizedRoot & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads at most the first 65,536 characters, which is where a DOCTYPE appears, and returns the
    ''' SYSTEM identifier or an empty string.
    ''' </summary>
    Private Shared Function ExtractDoctypeSystemId(xmlPath As String) As String
        Try
            Using stream = File.Open(xmlPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete),
                  reader As New StreamReader(stream, Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                ' VB array bounds are inclusive, so buffer(65535) holds 65,536 characters.
                Dim buffer(65535) As Char
                Dim count = reader.ReadBlock(buffer, 0, buffer.Length)
                Dim match = DoctypeSystemPattern.Match(New String(buffer, 0, count))
                If match.Success Then Return match.Groups("system").Value
            End Using
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try

        ' An unreadable file or a missing DOCTYPE both give an empty string; no finding is added
        ' here.
        Return String.Empty
    End Function
End Class
End Namespace
