' Projects the leaves of one eCTD project snapshot into an outline tree with five module nodes
' and, when needed, one unclassified node, plus section nodes and one document node per leaf. On
' creation, each referenced backbone XML file is parsed once, within limits on size, count, depth
' and path boundary, to recover the exact ancestor element path of each leaf. A diagnostic is
' recorded whenever a backbone is skipped. Leaves without a parsed path fall back to splitting
' their stored element path. Project then selects leaves by mode, places them by detected module
' and section keys, derives lifecycle and integrity status, and finally sorts every level and
' rolls up document counts.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Ectd

    ''' <summary>
    ''' Builds dossier outlines from one eCTD project snapshot.
    ''' Backbone XML is inspected only for exact source-event paths and source readability status.
    ''' </summary>
    Public NotInheritable Class EctdDossierOutlineIndex

        ''' <summary>
        ''' Limits on backbone inspection: bytes and characters per file, elements per file and in
        ''' total, file count, total bytes, ancestor depth and fallback path length. Going over a
        ''' per-file limit skips that file. Going over a total limit, or the file count, stops
        ''' inspection of all further backbones.
        ''' </summary>
        Private Const MaximumBackboneBytes As Long = 64L * 1024L * 1024L
        Private Const MaximumXmlCharacters As Long = 64L * 1024L * 1024L
        Private Const MaximumElementsPerBackbone As Integer = 250000
        Private Const MaximumBackboneCount As Integer = 4096
        Private Const MaximumTotalBackboneBytes As Long = 256L * 1024L * 1024L
        Private Const MaximumTotalElements As Long = 1000000
        Private Const MaximumStructureDepth As Integer = 128
        Private Const MaximumFallbackPathCharacters As Integer = 32768

        Private ReadOnly _snapshot As EctdProjectSnapshot
        ''' <summary>
        ''' Maps an event key to the ancestor segments parsed from backbone XML, ordered from the
        ''' document root down to the leaf's parent. An empty list is stored when the depth limit
        ''' was hit.
        ''' </summary>
        Private ReadOnly _pathsByEventKey As IReadOnlyDictionary(Of String, IReadOnlyList(Of StructureSegment))
        ''' <summary>
        ''' Diagnostics are gathered once at creation, and the same read-only list is handed to
        ''' every outline that Project returns.
        ''' </summary>
        Private ReadOnly _diagnostics As IReadOnlyList(Of String)
        ''' <summary>
        ''' Resolves the targets of replace, delete and append. When several leaves share an event
        ''' key, the first one in snapshot order is kept.
        ''' </summary>
        Private ReadOnly _leavesByEventKey As IReadOnlyDictionary(Of String, EctdStoredLeaf)
        ''' <summary>
        ''' Maps the event key of a retired leaf to "replace" or "delete", taken from the latest
        ''' sequence that targets it.
        ''' </summary>
        Private ReadOnly _retiringOperationsByTarget As IReadOnlyDictionary(Of String, String)
        ''' <summary>
        ''' Used by NormalizeText to fold any run of whitespace, including line breaks, into a
        ''' single space.
        ''' </summary>
        Private Shared ReadOnly CollapsibleWhitespace As New Regex("\s+", RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Matches a hyphen-separated part that is a numbering token such as "m3", "2" or "p", so
        ''' HumanizeElementName can drop leading numbering from element names.
        ''' </summary>
        Private Shared ReadOnly CodeToken As New Regex("^(?:m\d+|\d+|[a-z])$",
                                                       RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Order matters here: the fallback depth diagnostics need the parsed path map, and the
        ''' diagnostics list is frozen only after both steps have added to it. Cancellation can
        ''' interrupt backbone loading, and in that case no instance is built.
        ''' </summary>
        Private Sub New(snapshot As EctdProjectSnapshot, cancellationToken As Threading.CancellationToken)
            _snapshot = snapshot

            Dim sourceDiagnostics As New List(Of String)()
            _pathsByEventKey = LoadStructurePaths(snapshot, sourceDiagnostics, cancellationToken)
            AddFallbackDepthDiagnostics(snapshot, _pathsByEventKey, sourceDiagnostics)
            _diagnostics = New ReadOnlyCollection(Of String)(sourceDiagnostics)

            ' Grouping before ToDictionary keeps duplicate event keys from throwing, and
            ' group.First() keeps the first leaf in snapshot order.
            _leavesByEventKey =
                snapshot.Leaves _
                        .GroupBy(Function(leaf) EventKey(leaf), StringComparer.Ordinal) _
                        .ToDictionary(Function(group) group.Key,
                                      Function(group) group.First(),
                                      StringComparer.Ordinal)
            _retiringOperationsByTarget = BuildRetiringOperations(snapshot.Leaves)
        End Sub

        ''' <summary>
        ''' Validates arguments and checks cancellation before any file access. All XML parsing
        ''' happens inside the constructor, so a token cancelled during parsing surfaces as
        ''' OperationCanceledException from this call.
        ''' </summary>
        Public Shared Function Create(snapshot As EctdProjectSnapshot,
                                      Optional cancellationToken As Threading.CancellationToken = Nothing) _
            As EctdDossierOutlineIndex
            If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
            cancellationToken.ThrowIfCancellationRequested()
            Return New EctdDossierOutlineIndex(snapshot, cancellationToken)
        End Function

        ''' <summary>
        ''' Builds a fresh tree on each call, so outlines from different modes never share nodes and
        ''' the index itself stays unchanged. sequenceNumber is the chosen sequence in
        ''' SelectedSequence mode and an upper bound in the current view.
        ''' </summary>
        Public Function Project(mode As EctdDossierOutlineMode, Optional sequenceNumber As String = Nothing) As EctdDossierOutline
            Dim selectedLeaves = SelectLeaves(mode, sequenceNumber)
            Dim rootNodes As New List(Of EctdDossierOutlineNode)()
            Dim modulesByNumber As New Dictionary(Of Integer, EctdDossierOutlineNode)()

            ' Nodes for modules 1 to 5 are always created, so an empty module still appears with
            ' zero counts.
            For moduleNumber As Integer = 1 To 5
                Dim moduleNode = CreateModuleNode(moduleNumber)
                modulesByNumber(moduleNumber) = moduleNode
                rootNodes.Add(moduleNode)
            Next

            Dim unclassifiedNode As EctdDossierOutlineNode = Nothing

            ' Ordering by sequence, then element path, then title fixes the insertion order.
            ' Section nodes take their XmlElementPath from the first leaf that creates them, so
            ' this order decides which path a section shows. The final sibling order comes from
            ' SortAndCount.
            For Each leaf In selectedLeaves _
                                .OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal) _
                                .ThenBy(Function(item) item.XmlElementPath, StringComparer.Ordinal) _
                                .ThenBy(Function(item) item.Title, StringComparer.CurrentCultureIgnoreCase)

                Dim sectionPath = StructureForLeaf(leaf)
                Dim moduleNumber = DetectModuleNumber(leaf, sectionPath)
                Dim moduleNode As EctdDossierOutlineNode = Nothing
                ' DetectModuleNumber returns 0 when no module can be found, and 0 is not a key in
                ' the dictionary, so such a leaf goes to the unclassified node.
                If modulesByNumber.TryGetValue(moduleNumber, moduleNode) Then
                    AddDocumentToModule(moduleNode, leaf, sectionPath, moduleNumber, mode = EctdDossierOutlineMode.CurrentView)
                Else
                    ' Created lazily, so the unclassified node exists only when at least one leaf
                    ' needs it. Its element path comes from the first such leaf, and its sort key
                    ' "99" places it after modules "01" to "05".
                    If unclassifiedNode Is Nothing Then
                        unclassifiedNode = New EctdDossierOutlineNode("unclassified",
                                                                      EctdDossierOutlineNodeKind.Unclassified,
                                                                      "Unclassified",
                                                                      String.Empty,
                                                                      String.Empty,
                                                                      If(leaf.XmlElementPath, String.Empty),
                                                                      EmptyAttributes(),
                                                                      "99",
                                                                      Nothing,
                                                                      Nothing,
                                                                      EctdDossierIntegrityStatus.Unknown,
                                                                      False)
                        rootNodes.Add(unclassifiedNode)
                    End If

                    ' Passing module 0 keeps every section segment visible, because IsModuleRoot
                    ' strips nothing for 0.
                    AddDocumentToModule(unclassifiedNode, leaf, sectionPath, 0, mode = EctdDossierOutlineMode.CurrentView)
                End If
            Next

            SortAndCount(rootNodes)
            Return New EctdDossierOutline(rootNodes, selectedLeaves, _diagnostics)
        End Function

        ''' <summary>
        ''' Regional backbone reference leaves are excluded in every mode. A blank sequence number
        ''' in SelectedSequence mode yields an empty list rather than all leaves. Any mode other
        ''' than the two named ones is treated as the current view.
        ''' </summary>
        Private Function SelectLeaves(mode As EctdDossierOutlineMode, sequenceNumber As String) As List(Of EctdStoredLeaf)
            Select Case mode
                Case EctdDossierOutlineMode.SelectedSequence
                    Return If(String.IsNullOrWhiteSpace(sequenceNumber), New List(Of EctdStoredLeaf)(),
                              _snapshot.Leaves.Where(Function(leaf) Not leaf.IsRegionalBackboneReference AndAlso
                                                                    String.Equals(leaf.SequenceNumber, sequenceNumber, StringComparison.Ordinal)).ToList())

                Case EctdDossierOutlineMode.FullLifecycle
                    Return _snapshot.Leaves.Where(Function(leaf) Not leaf.IsRegionalBackboneReference).ToList()

                Case Else
                    Return BuildCurrentView(sequenceNumber)
            End Select
        End Function

        ''' <summary>
        ''' Replays lifecycle operations in sequence order to find the documents in force. new and
        ''' append add the leaf under its own event key; replace removes its target and adds itself;
        ''' delete only removes its target; unrecognised operations are ignored. For example, a new
        ''' leaf A in sequence 0000 and a leaf B in 0001 that replaces A leave only B.
        ''' </summary>
        Private Function BuildCurrentView(sequenceNumber As String) As List(Of EctdStoredLeaf)
            Dim currentLeaves As New Dictionary(Of String, EctdStoredLeaf)(StringComparer.Ordinal)

            ' Sequence numbers compare ordinally, so numeric order holds only for zero-padded
            ' values of equal width. The path and leaf ID tie-breaks make replays within one
            ' sequence deterministic.
            For Each leaf In _snapshot.Leaves _
                                .Where(Function(item) Not item.IsRegionalBackboneReference) _
                                .OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal) _
                                .ThenBy(Function(item) item.SourceXmlVirtualPath, StringComparer.Ordinal) _
                                .ThenBy(Function(item) item.LeafId, StringComparer.Ordinal)
                ' Leaves from sequences after the given one are skipped, giving the view as of
                ' that sequence. For example, with "0002", leaves in "0003" are ignored while
                ' "0002" itself is included.
                If Not String.IsNullOrWhiteSpace(sequenceNumber) AndAlso String.CompareOrdinal(leaf.SequenceNumber, sequenceNumber) > 0 Then
                    Continue For
                End If

                Select Case NormalizedOperation(leaf)
                    Case "new", "append"
                        currentLeaves(EventKey(leaf)) = leaf

                    Case "replace"
                        Dim targetKey = TargetEventKey(leaf)
                        ' If the target key is empty or not in the dictionary, the current set is
                        ' simply left unchanged.
                        If targetKey.Length > 0 Then currentLeaves.Remove(targetKey)
                        currentLeaves(EventKey(leaf)) = leaf

                    Case "delete"
                        Dim targetKey = TargetEventKey(leaf)
                        If targetKey.Length > 0 Then currentLeaves.Remove(targetKey)
                End Select
            Next

            Return New List(Of EctdStoredLeaf)(currentLeaves.Values)
        End Function

        ''' <summary>
        ''' Walks the visible segments downwards from the module node, reusing an existing
        ''' non-document child whose stable key matches and creating one otherwise, so leaves with
        ''' identical section paths share nodes. Each key is the parent key plus "/" plus the
        ''' segment key, giving for example "module:m3/sec:…/sec:…". The document key then appends
        ''' the leaf's event key.
        ''' </summary>
        Private Sub AddDocumentToModule(moduleNode As EctdDossierOutlineNode,
                                        leaf As EctdStoredLeaf,
                                        sectionPath As IReadOnlyList(Of StructureSegment),
                                        moduleNumber As Integer,
                                        projectedAsCurrent As Boolean)
            Dim parentNode = moduleNode
            Dim parentKey = moduleNode.StableKey

            For Each segment In VisibleSegments(sectionPath, moduleNumber)
                Dim currentSegment = segment
                Dim sectionKey = parentKey & "/" & currentSegment.StableKey
                ' This is a linear search over the children. Document nodes are excluded so that a
                ' section key never matches a document.
                Dim sectionNode = parentNode.MutableChildren.FirstOrDefault(
                    Function(item) item.Kind <> EctdDossierOutlineNodeKind.Document AndAlso
                                   String.Equals(item.StableKey, sectionKey, StringComparison.Ordinal))

                If sectionNode Is Nothing Then
                    sectionNode = New EctdDossierOutlineNode(sectionKey,
                                                             EctdDossierOutlineNodeKind.Section,
                                                             currentSegment.DisplayName,
                                                             SectionCode(currentSegment.LocalName),
                                                             currentSegment.LocalName,
                                                             leaf.XmlElementPath,
                                                             currentSegment.Attributes,
                                                             currentSegment.SortKey,
                                                             Nothing,
                                                             Nothing,
                                                             EctdDossierIntegrityStatus.Unknown,
                                                             False)
                    parentNode.MutableChildren.Add(sectionNode)
                End If

                parentNode = sectionNode
                parentKey = sectionKey
            Next

            Dim displayName = DocumentDisplayName(leaf)
            ' The sort key starts with "doc:", which orders after the section prefixes "10:" and
            ' "90:" under ordinal comparison, so documents are listed after subsections. Among
            ' themselves, documents order by sequence, display name and leaf ID.
            Dim documentNode = New EctdDossierOutlineNode(parentKey & "/" & EventKey(leaf),
                                                          EctdDossierOutlineNodeKind.Document,
                                                          displayName,
                                                          String.Empty,
                                                          "leaf",
                                                          leaf.XmlElementPath,
                                                          EmptyAttributes(),
                                                          "doc:" & leaf.SequenceNumber & ":" &
                                                          NormalizeKey(displayName) & ":" &
                                                          NormalizeKey(leaf.LeafId),
                                                          leaf,
                                                          LifecycleStatus(leaf, projectedAsCurrent),
                                                          IntegrityStatus(leaf),
                                                          projectedAsCurrent OrElse leaf.IsCurrent)
            parentNode.MutableChildren.Add(documentNode)
        End Sub

        ''' <summary>
        ''' Precedence is as follows. A replace, delete or append whose target is empty or unknown
        ''' is UnresolvedTarget. Otherwise a delete leaf is DeleteEvent. A leaf projected into the
        ''' current view or flagged current is Current. A leaf that was later retired is Deleted or
        ''' Replaced. Anything else is Historical.
        ''' </summary>
        Private Function LifecycleStatus(leaf As EctdStoredLeaf,
                                         projectedAsCurrent As Boolean) As EctdDossierLifecycleStatus
            Select Case NormalizedOperation(leaf)
                Case "replace", "delete", "append"
                    ' TargetEventKey is computed twice here, and both calls return the same key
                    ' for the same leaf.
                    If TargetEventKey(leaf).Length = 0 OrElse
                       Not _leavesByEventKey.ContainsKey(TargetEventKey(leaf)) Then
                        Return EctdDossierLifecycleStatus.UnresolvedTarget
                    End If
            End Select

            If NormalizedOperation(leaf) = "delete" Then Return EctdDossierLifecycleStatus.DeleteEvent
            If projectedAsCurrent OrElse leaf.IsCurrent Then Return EctdDossierLifecycleStatus.Current

            Dim retiringOperation As String = String.Empty
            If _retiringOperationsByTarget.TryGetValue(EventKey(leaf), retiringOperation) Then
                If retiringOperation = "delete" Then Return EctdDossierLifecycleStatus.Deleted
                If retiringOperation = "replace" Then Return EctdDossierLifecycleStatus.Replaced
            End If

            Return EctdDossierLifecycleStatus.Historical
        End Function

        ''' <summary>
        ''' Checks run in order: a checksum known to mismatch wins, then a missing file unless the
        ''' leaf is a delete, then a file known to exist. A delete leaf with a missing file, or any
        ''' leaf whose file existence is unknown, falls through to Unknown.
        ''' </summary>
        Private Shared Function IntegrityStatus(leaf As EctdStoredLeaf) As EctdDossierIntegrityStatus
            If leaf.ChecksumMatches.HasValue AndAlso Not leaf.ChecksumMatches.Value Then
                Return EctdDossierIntegrityStatus.ChecksumMismatch
            End If

            If leaf.DocumentExists.HasValue AndAlso
               Not leaf.DocumentExists.Value AndAlso
               Not String.Equals(NormalizedOperation(leaf), "delete", StringComparison.Ordinal) Then
                Return EctdDossierIntegrityStatus.MissingFile
            End If

            If leaf.DocumentExists.HasValue AndAlso leaf.DocumentExists.Value Then
                Return EctdDossierIntegrityStatus.Available
            End If

            Return EctdDossierIntegrityStatus.Unknown
        End Function

        ''' <summary>
        ''' Leaves are ordered by sequence, so a later replace or delete of the same target
        ''' overwrites an earlier one. Only replace and delete retire a target; append does not.
        ''' </summary>
        Private Shared Function BuildRetiringOperations(leaves As IEnumerable(Of EctdStoredLeaf)) As IReadOnlyDictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.Ordinal)

            For Each leaf In leaves.OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal)
                Dim operation = NormalizedOperation(leaf)
                If operation <> "replace" AndAlso operation <> "delete" Then Continue For

                Dim targetKey = TargetEventKey(leaf)
                If targetKey.Length > 0 Then result(targetKey) = operation
            Next

            Return result
        End Function

        ''' <summary>
        ''' Prefers the path parsed from backbone XML. A leaf whose backbone was skipped, or whose
        ''' ID was not found there, uses its stored element path instead.
        ''' </summary>
        Private Function StructureForLeaf(leaf As EctdStoredLeaf) As IReadOnlyList(Of StructureSegment)
            Dim parsedPath As IReadOnlyList(Of StructureSegment) = Nothing
            If _pathsByEventKey.TryGetValue(EventKey(leaf), parsedPath) Then Return parsedPath
            Return FallbackStructure(leaf)
        End Function

        ''' <summary>
        ''' Drops wrapper elements and the root element of the detected module, whose content the
        ''' module node already represents. Names are compared in lower case through
        ''' ToLowerInvariant.
        ''' </summary>
        Private Shared Function VisibleSegments(sectionPath As IReadOnlyList(Of StructureSegment),
                                                moduleNumber As Integer) As IEnumerable(Of StructureSegment)
            Dim visible As New List(Of StructureSegment)()

            For Each segment In sectionPath
                Select Case segment.LocalName.ToLowerInvariant()
                    Case "ectd", "eu-backbone", "m1-eu", "eu-envelope", "leaf"
                        Continue For

                    Case Else
                        If IsModuleRoot(segment.LocalName.ToLowerInvariant(), moduleNumber) Then Continue For
                        visible.Add(segment)
                End Select
            Next

            Return visible
        End Function

        ''' <summary>
        ''' Matches both the long module element names and the short "m2" to "m5" forms. Module 1
        ''' accepts only its long name, and any other number, such as 0, matches nothing.
        ''' </summary>
        Private Shared Function IsModuleRoot(localName As String, moduleNumber As Integer) As Boolean
            Select Case moduleNumber
                Case 1 : Return localName = "m1-administrative-information-and-prescribing-information"
                Case 2 : Return localName = "m2-common-technical-document-summaries" OrElse localName = "m2"
                Case 3 : Return localName = "m3-quality" OrElse localName = "m3"
                Case 4 : Return localName = "m4-nonclinical-study-reports" OrElse localName = "m4"
                Case 5 : Return localName = "m5-clinical-study-reports" OrElse localName = "m5"
                Case Else : Return False
            End Select
        End Function

        ''' <summary>
        ''' Tries three sources in order. An EU regional leaf, or a source path containing "/m1/",
        ''' gives 1. Next comes the first section segment named "m3" or "m3-…". Last is an "m1" to
        ''' "m5" folder in the document path or href. If nothing matches, the result is 0. For
        ''' example, "M4/425/study.pdf" yields 4.
        ''' </summary>
        Private Shared Function DetectModuleNumber(leaf As EctdStoredLeaf,
                                                   sectionPath As IReadOnlyList(Of StructureSegment)) As Integer
            If String.Equals(leaf.Source, "EuRegional", StringComparison.OrdinalIgnoreCase) OrElse
               If(leaf.SourceXmlVirtualPath, String.Empty).IndexOf("/m1/", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return 1
            End If

            For Each segment In sectionPath
                ' The anchor and "(?:-|$)" reject a name such as "m30" while accepting
                ' "m3-quality".
                Dim match = Regex.Match(segment.LocalName,
                                        "^m(?<module>[1-5])(?:-|$)",
                                        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                If match.Success Then Return Integer.Parse(match.Groups("module").Value, CultureInfo.InvariantCulture)
            Next

            Dim sourcePath = If(Not String.IsNullOrWhiteSpace(leaf.DocumentRelativePath),
                                leaf.DocumentRelativePath,
                                If(leaf.Href, String.Empty))
            Dim pathMatch = Regex.Match(sourcePath.Replace("\"c, "/"c),
                                        "(?:^|/)m(?<module>[1-5])(?:/|$)",
                                        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If pathMatch.Success Then Return Integer.Parse(pathMatch.Groups("module").Value, CultureInfo.InvariantCulture)
            Return 0
        End Function

        ''' <summary>
        ''' Index 0 is a placeholder, so titles(moduleNumber) lines up with modules 1 to 5. The
        ''' two-digit sort key orders modules "01" to "05" ordinally.
        ''' </summary>
        Private Shared Function CreateModuleNode(moduleNumber As Integer) As EctdDossierOutlineNode
            Dim titles() As String = {String.Empty,
                                      "Administrative information and prescribing information",
                                      "Common Technical Document summaries",
                                      "Quality",
                                      "Nonclinical study reports",
                                      "Clinical study reports"}

            Return New EctdDossierOutlineNode("module:m" & moduleNumber.ToString(CultureInfo.InvariantCulture),
                                              EctdDossierOutlineNodeKind.ModuleNode,
                                              titles(moduleNumber),
                                              moduleNumber.ToString(CultureInfo.InvariantCulture),
                                              "m" & moduleNumber.ToString(CultureInfo.InvariantCulture),
                                              String.Empty,
                                              EmptyAttributes(),
                                              moduleNumber.ToString("00", CultureInfo.InvariantCulture),
                                              Nothing,
                                              Nothing,
                                              EctdDossierIntegrityStatus.Unknown,
                                              False)
        End Function

        ''' <summary>
        ''' Recurses into the children before sorting and counting, so each node's totals come from
        ''' children that are already counted. Siblings are ordered by ordinal sort key, then by
        ''' display name ignoring case. A document counts 1, and 1 current when IsCurrent is set;
        ''' every other node sums its children.
        ''' </summary>
        Private Shared Sub SortAndCount(nodes As IEnumerable(Of EctdDossierOutlineNode))
            For Each node In nodes
                SortAndCount(node.MutableChildren)
                node.MutableChildren.Sort(
                    Function(left, right)
                        Dim result = StringComparer.Ordinal.Compare(left.SortKey, right.SortKey)
                        Return If(result <> 0,
                                  result,
                                  StringComparer.CurrentCultureIgnoreCase.Compare(left.DisplayName, right.DisplayName))
                    End Function)

                If node.Kind = EctdDossierOutlineNodeKind.Document Then
                    node.DocumentCount = 1
                    node.CurrentDocumentCount = If(node.IsCurrent, 1, 0)
                Else
                    node.DocumentCount = node.Children.Sum(Function(child) child.DocumentCount)
                    node.CurrentDocumentCount = node.Children.Sum(Function(child) child.CurrentDocumentCount)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns an empty map without a diagnostic when there is no stored source folder or the
        ''' project folder is blank. Every other skip adds a diagnostic. Leaves are grouped by
        ''' normalized backbone virtual path, so each backbone is loaded only once.
        ''' </summary>
        Private Shared Function LoadStructurePaths(snapshot As EctdProjectSnapshot,
                                                   diagnostics As ICollection(Of String),
                                                   cancellationToken As Threading.CancellationToken) _
            As IReadOnlyDictionary(Of String, IReadOnlyList(Of StructureSegment))
            Dim result As New Dictionary(Of String, IReadOnlyList(Of StructureSegment))(StringComparer.Ordinal)
            Dim sourceRoot = snapshot.StoredSourcePath

            If String.IsNullOrWhiteSpace(sourceRoot) OrElse Not Directory.Exists(sourceRoot) Then Return result

            ' Appending the separator before StartsWith requires the source to lie strictly inside
            ' the project folder. A sibling folder such as "proj2" next to "proj" does not pass.
            sourceRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(sourceRoot))
            Dim projectRoot As String
            Try
                If String.IsNullOrWhiteSpace(snapshot.ProjectFolder) Then Return result
                projectRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(snapshot.ProjectFolder))
                If Not sourceRoot.StartsWith(projectRoot & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    diagnostics.Add("The preserved eCTD source is outside the project boundary and was not inspected for the dossier tree.")
                    Return result
                End If
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                       TypeOf ex Is NotSupportedException OrElse
                                       TypeOf ex Is PathTooLongException
                diagnostics.Add("The eCTD project path is invalid and the preserved source was not inspected for the dossier tree.")
                Return result
            End Try

            Dim backboneCount As Integer = 0
            Dim totalBackboneBytes As Long = 0
            Dim totalElements As Long = 0
            For Each backboneGroup In snapshot.Leaves _
                                         .Where(Function(leaf) Not String.IsNullOrWhiteSpace(leaf.SourceXmlVirtualPath)) _
                                         .GroupBy(Function(leaf) NormalizeVirtualPath(leaf.SourceXmlVirtualPath), StringComparer.Ordinal)

                ' Cancellation is checked once per backbone and once per leaf element, but not
                ' during XmlDocument.Load.
                cancellationToken.ThrowIfCancellationRequested()
                backboneCount += 1
                If backboneCount > MaximumBackboneCount Then
                    diagnostics.Add("The dossier contains more backbone XML files than the dossier-tree inspection limit allows.")
                    Exit For
                End If

                ' The first leaf of the group supplies the stored relative path for the whole
                ' backbone, on the premise that leaves sharing a virtual path also share a file.
                Dim backboneLeaf = backboneGroup.First()
                Dim backbonePath = ResolveStoredXmlPath(sourceRoot, backboneLeaf.SourceXmlRelativePath)
                If backbonePath.Length = 0 OrElse Not File.Exists(backbonePath) Then
                    diagnostics.Add("Backbone XML is unavailable for the dossier tree: " & backboneLeaf.SourceXmlVirtualPath)
                    Continue For
                End If

                Try
                    ' Checks the file and each folder above it up to the project root, so a
                    ' reparse point at any level below the project keeps the file from being read.
                    If ContainsReparsePoint(projectRoot, backbonePath) Then
                        diagnostics.Add("Backbone XML uses a reparse point and was not inspected for the dossier tree: " &
                                        backboneLeaf.SourceXmlVirtualPath)
                        Continue For
                    End If

                    Dim backboneFile As New FileInfo(backbonePath)
                    If backboneFile.Length > MaximumBackboneBytes Then
                        diagnostics.Add("Backbone XML exceeds the dossier-tree inspection limit: " & backboneLeaf.SourceXmlVirtualPath)
                        Continue For
                    End If
                    ' Written as a subtraction so the comparison cannot overflow. For example,
                    ' with 200 MiB already counted, a 60 MiB file exceeds the 56 MiB that remain
                    ' and stops further inspection.
                    If backboneFile.Length > MaximumTotalBackboneBytes - totalBackboneBytes Then
                        diagnostics.Add("The dossier exceeds the total backbone XML size limit for dossier-tree inspection.")
                        Exit For
                    End If
                    totalBackboneBytes += backboneFile.Length

                    ' DTDs are ignored and no resolver is set, so external entities and schemas
                    ' are not fetched. Comments and processing instructions are not loaded. Going
                    ' past the character cap makes the reader throw an XmlException, which is
                    ' caught below.
                    Dim document As New XmlDocument() With {.XmlResolver = Nothing,
                                                            .PreserveWhitespace = False}
                    Dim readerSettings As New XmlReaderSettings With {
                        .DtdProcessing = DtdProcessing.Ignore,
                        .XmlResolver = Nothing,
                        .MaxCharactersInDocument = MaximumXmlCharacters,
                        .IgnoreComments = True,
                        .IgnoreProcessingInstructions = True}
                    Using reader = XmlReader.Create(backbonePath, readerSettings)
                        document.Load(reader)
                    End Using
                    ' The element count is measured only after the whole document has loaded. It
                    ' therefore limits what is walked and counted afterwards, not what is parsed.
                    Dim allElements = document.SelectNodes("//*")
                    If allElements Is Nothing OrElse allElements.Count > MaximumElementsPerBackbone Then
                        diagnostics.Add("Backbone XML exceeds the dossier-tree element limit: " & backboneLeaf.SourceXmlVirtualPath)
                        Continue For
                    End If
                    If allElements.Count > MaximumTotalElements - totalElements Then
                        diagnostics.Add("The dossier exceeds the total XML element limit for dossier-tree inspection.")
                        Exit For
                    End If
                    totalElements += allElements.Count

                    ' Only leaf elements whose IDs belong to snapshot leaves of this backbone get
                    ' a path. IDs are compared ordinally, and the XML ID attribute is trimmed
                    ' before the lookup.
                    Dim exactLeafIds As New HashSet(Of String)(
                        backboneGroup.Select(Function(item) item.LeafId),
                        StringComparer.Ordinal)

                    For Each leafElement In document.SelectNodes("//*[local-name()='leaf']").OfType(Of XmlElement)()
                        cancellationToken.ThrowIfCancellationRequested()
                        Dim leafId = AttributeByLocalName(leafElement, "ID")
                        If leafId.Length = 0 OrElse Not exactLeafIds.Contains(leafId) Then Continue For

                        Dim key = EventKey(backboneLeaf.SourceXmlVirtualPath, leafId)
                        ' If a backbone repeats an ID, the first leaf element in document order
                        ' keeps the path.
                        If Not result.ContainsKey(key) Then
                            result(key) = BuildStructureSegments(leafElement, backboneLeaf.SourceXmlVirtualPath, diagnostics)
                        End If
                    Next
                Catch ex As Exception When TypeOf ex Is IOException OrElse
                                           TypeOf ex Is UnauthorizedAccessException OrElse
                                           TypeOf ex Is XmlException OrElse
                                           TypeOf ex Is ArgumentException OrElse
                                           TypeOf ex Is NotSupportedException
                    diagnostics.Add("Backbone XML could not be inspected for the dossier tree: " & backboneLeaf.SourceXmlVirtualPath)
                End Try
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns an empty string, which the caller treats as unavailable, in these cases: a blank
        ''' or rooted path, a path that resolves outside the source root once ".." segments are
        ''' applied, a file that is not .xml, or a malformed path.
        ''' </summary>
        Private Shared Function ResolveStoredXmlPath(sourceRoot As String, relativePath As String) As String
            If String.IsNullOrWhiteSpace(relativePath) OrElse Path.IsPathRooted(relativePath) Then Return String.Empty

            Try
                Dim fullPath = Path.GetFullPath(Path.Combine(sourceRoot,
                                                             relativePath.Replace("/"c, Path.DirectorySeparatorChar)))
                If Not fullPath.StartsWith(sourceRoot & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) _
                   OrElse Not String.Equals(Path.GetExtension(fullPath), ".xml", StringComparison.OrdinalIgnoreCase) Then
                    Return String.Empty
                End If
                Return fullPath
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                       TypeOf ex Is NotSupportedException OrElse
                                       TypeOf ex Is PathTooLongException
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Walks from the candidate up through its parents, checking each level's attributes,
        ''' including those of the root itself. It returns False only on reaching the given root
        ''' with no reparse point on the way. Reaching a filesystem root without meeting that root
        ''' also returns True, so any path outside it is rejected.
        ''' </summary>
        Private Shared Function ContainsReparsePoint(trustedRoot As String, candidate As String) As Boolean
            Dim current As String = candidate
            Do While Not String.IsNullOrWhiteSpace(current)
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then Return True
                If String.Equals(current, trustedRoot, StringComparison.OrdinalIgnoreCase) Then Return False

                Dim parent = Path.GetDirectoryName(current)
                If String.IsNullOrWhiteSpace(parent) OrElse String.Equals(parent, current, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
                current = parent
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Collects the element ancestors of a leaf into a stack. Enumerating the stack yields the
        ''' outermost ancestor first, so segments run from the document root down to the leaf's
        ''' parent. Each segment's stable key combines namespace, local name, structural attributes,
        ''' a direct title for node-extension and a sibling ordinal. Each part is Base64url-encoded,
        ''' so the part text never contains the ":" separators between parts.
        ''' </summary>
        Private Shared Function BuildStructureSegments(leafElement As XmlElement,
                                                       sourceXmlVirtualPath As String,
                                                       diagnostics As ICollection(Of String)) As IReadOnlyList(Of StructureSegment)
            Dim ancestors As New Stack(Of XmlElement)()
            Dim parent = leafElement.ParentNode

            Do While TypeOf parent Is XmlElement
                ' At the depth limit an empty list is returned. It is still stored, so the leaf is
                ' placed directly under its module node rather than through the fallback path.
                If ancestors.Count >= MaximumStructureDepth Then
                    diagnostics.Add("A backbone XML section path exceeds the dossier-tree depth limit: " & sourceXmlVirtualPath)
                    Return Array.Empty(Of StructureSegment)()
                End If
                ancestors.Push(DirectCast(parent, XmlElement))
                parent = parent.ParentNode
            Loop

            Dim segments As New List(Of StructureSegment)()

            For Each ancestor In ancestors
                Dim attributes = StructuralAttributes(ancestor)
                Dim directTitle = If(String.Equals(ancestor.LocalName, "node-extension", StringComparison.OrdinalIgnoreCase),
                                     DirectChildRawText(ancestor, "title"),
                                     String.Empty)
                Dim siblingOrdinal = SemanticSiblingOrdinal(ancestor, attributes, directTitle)
                Dim stableKey = "sec:" & ExactKeyComponent(ancestor.NamespaceURI) & ":" &
                                ExactKeyComponent(ancestor.LocalName)

                If attributes.Count > 0 Then
                    stableKey &= "[" & String.Join(";",
                                                   attributes.
                                                       OrderBy(Function(pair) pair.Key, StringComparer.Ordinal).
                                                       Select(Function(pair) ExactKeyComponent(pair.Key) &
                                                                           "=" &
                                                                           ExactKeyComponent(pair.Value))) & "]"
                End If
                If directTitle.Length > 0 Then stableKey &= ":" & ExactKeyComponent(directTitle)
                ' A node-extension without a title is tied to its source backbone, so untitled
                ' extensions from different backbone files never merge. Other sections with equal
                ' keys merge across sequences.
                If String.Equals(ancestor.LocalName, "node-extension", StringComparison.OrdinalIgnoreCase) AndAlso
                   String.IsNullOrWhiteSpace(directTitle) Then
                    stableKey &= ":source:" & KeyComponent(NormalizeVirtualPath(sourceXmlVirtualPath))
                End If
                ' The first matching sibling gets no suffix; for example, the third identical
                ' sibling gets "~03".
                If siblingOrdinal > 1 Then
                    stableKey &= "~" & siblingOrdinal.ToString("00", CultureInfo.InvariantCulture)
                End If

                ' Identity uses the semantic ordinal, but the sort key uses the position among all
                ' element siblings, so display order follows document order.
                segments.Add(New StructureSegment(ancestor.LocalName,
                                                  stableKey,
                                                  SectionDisplayName(ancestor.LocalName, directTitle, attributes),
                                                  attributes,
                                                  SectionSortKey(ancestor.LocalName,
                                                                 ElementSiblingOrdinal(ancestor))))
            Next

            Return segments
        End Function

        ''' <summary>
        ''' Keeps attributes that distinguish sections, such as language or country. Namespace
        ''' declarations and per-leaf attributes like id, operation, href and checksum are dropped.
        ''' Namespaced attributes are keyed "{namespace}local", and the SortedDictionary keeps keys
        ''' in ordinal order.
        ''' </summary>
        Private Shared Function StructuralAttributes(element As XmlElement) As IReadOnlyDictionary(Of String, String)
            Dim result As New SortedDictionary(Of String, String)(StringComparer.Ordinal)

            For Each attribute As XmlAttribute In element.Attributes
                If attribute.Prefix = "xmlns" OrElse attribute.Name = "xmlns" Then Continue For

                Dim localName As String = If(attribute.LocalName, attribute.Name)
                Select Case localName.ToLowerInvariant()
                    Case "id", "operation", "modified-file", "href", "checksum", "checksum-type"
                        Continue For
                End Select

                Dim key As String = If(String.IsNullOrWhiteSpace(attribute.NamespaceURI),
                                       localName,
                                       "{" & attribute.NamespaceURI & "}" & localName)
                result(key) = If(attribute.Value, String.Empty)
            Next

            Return New ReadOnlyDictionary(Of String, String)(result)
        End Function

        ' CTD/eCTD backbone ordinals are governed by XML type, structural attributes and
        ' direct node-extension title, not by unrelated namespace-prefixed children.
        Private Shared Function SemanticSiblingOrdinal(element As XmlElement,
                                                       attributes As IReadOnlyDictionary(Of String, String),
                                                       directTitle As String) As Integer
            ' Counts earlier siblings that share the namespace, local name, attribute signature
            ' and direct title text, then adds one. For example, two earlier identical elements
            ' give 3.
            Dim ordinal As Integer = 1

            Dim previous = element.PreviousSibling
            Do While previous IsNot Nothing
                Dim previousElement = TryCast(previous, XmlElement)
                If previousElement IsNot Nothing AndAlso
                   String.Equals(previousElement.NamespaceURI, element.NamespaceURI, StringComparison.Ordinal) AndAlso
                   String.Equals(previousElement.LocalName, element.LocalName, StringComparison.Ordinal) AndAlso
                   String.Equals(AttributeSignature(StructuralAttributes(previousElement)),
                                 AttributeSignature(attributes),
                                 StringComparison.Ordinal) AndAlso
                   String.Equals(DirectChildRawText(previousElement, "title"),
                                 directTitle,
                                 StringComparison.Ordinal) Then
                    ordinal += 1
                End If
                previous = previous.PreviousSibling
            Loop

            Return ordinal
        End Function

        ''' <summary>
        ''' Produces the same "key=value;…" form used in stable keys, so equal attribute sets
        ''' compare equal as strings.
        ''' </summary>
        Private Shared Function AttributeSignature(attributes As IReadOnlyDictionary(Of String, String)) As String
            Return String.Join(";",
                               attributes.
                                   OrderBy(Function(pair) pair.Key, StringComparer.Ordinal).
                                   Select(Function(pair) ExactKeyComponent(pair.Key) & "=" &
                                                       ExactKeyComponent(pair.Value)))
        End Function

        ''' <summary>
        ''' Counts every element sibling whatever its name, so the result is the 1-based position
        ''' among elements. Text and comment nodes are skipped.
        ''' </summary>
        Private Shared Function ElementSiblingOrdinal(element As XmlElement) As Integer
            Dim ordinal As Integer = 1
            Dim previous = element.PreviousSibling

            Do While previous IsNot Nothing
                If previous.NodeType = XmlNodeType.Element Then ordinal += 1
                previous = previous.PreviousSibling
            Loop

            Return ordinal
        End Function

        ''' <summary>
        ''' Builds segments from the stored element path, skipping "leaf" parts, truncating overlong
        ''' text and stopping at the depth limit. Each key combines the normalized source path, the
        ''' depth and the part name, so fallback sections merge only within the same backbone at the
        ''' same depth. Depth also serves as the sort ordinal. For
        ''' "/ectd/m3-quality/m3-2-body-data/leaf", m3-2-body-data is at depth 3.
        ''' </summary>
        Private Shared Function FallbackStructure(leaf As EctdStoredLeaf) As IReadOnlyList(Of StructureSegment)
            Dim result As New List(Of StructureSegment)()
            Dim depth As Integer = 0
            Dim fallbackPath As String = If(leaf.XmlElementPath, String.Empty)
            If fallbackPath.Length > MaximumFallbackPathCharacters Then
                fallbackPath = fallbackPath.Substring(0, MaximumFallbackPathCharacters)
            End If

            For Each pathPart In fallbackPath.Split("/"c, StringSplitOptions.RemoveEmptyEntries)
                If String.Equals(pathPart, "leaf", StringComparison.OrdinalIgnoreCase) Then Continue For
                If depth >= MaximumStructureDepth Then Exit For
                depth += 1
                result.Add(New StructureSegment(pathPart,
                                        "fallback:" & KeyComponent(NormalizeVirtualPath(leaf.SourceXmlVirtualPath)) & ":" &
                                        depth.ToString(CultureInfo.InvariantCulture) & ":" &
                                        KeyComponent(pathPart),
                                        SectionDisplayName(pathPart, String.Empty, EmptyAttributes()),
                                        EmptyAttributes(),
                                        SectionSortKey(pathPart, depth)))
            Next

            Return result
        End Function

        ''' <summary>
        ''' Reports only leaves that have no parsed path and whose stored path FallbackStructure
        ''' would cut short, identifying each by source path and leaf ID.
        ''' </summary>
        Private Shared Sub AddFallbackDepthDiagnostics(snapshot As EctdProjectSnapshot,
                                                       parsedPaths As IReadOnlyDictionary(Of String, IReadOnlyList(Of StructureSegment)),
                                                       diagnostics As ICollection(Of String))
            For Each leaf In snapshot.Leaves
                If parsedPaths.ContainsKey(EventKey(leaf)) OrElse
                   Not IsFallbackPathExcessive(leaf.XmlElementPath) Then
                    Continue For
                End If

                diagnostics.Add("A stored XML section path exceeds the dossier-tree depth limit: " &
                                If(leaf.SourceXmlVirtualPath, String.Empty) & "#" &
                                If(leaf.LeafId, String.Empty))
            Next
        End Sub

        ''' <summary>
        ''' Counts the non-empty runs between slashes without splitting the string; for example,
        ''' "/a//b/" has depth 2. Text longer than the character limit counts as excessive at once.
        ''' </summary>
        Private Shared Function IsFallbackPathExcessive(pathValue As String) As Boolean
            If String.IsNullOrEmpty(pathValue) Then Return False
            If pathValue.Length > MaximumFallbackPathCharacters Then Return True

            Dim depth As Integer = 0
            Dim inSegment As Boolean = False
            For Each character In pathValue
                If character = "/"c Then
                    inSegment = False
                ElseIf Not inSegment Then
                    inSegment = True
                    depth += 1
                    If depth > MaximumStructureDepth Then Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' A node-extension with a title shows that title. Every other element gets a fixed or
        ''' humanized name, with structural attributes appended as "name=value" pairs in ordinal key
        ''' order, for example "Country-specific documents — country=de".
        ''' </summary>
        Private Shared Function SectionDisplayName(localName As String,
                                                   directTitle As String,
                                                   attributes As IReadOnlyDictionary(Of String, String)) As String
            If String.Equals(localName, "node-extension", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.IsNullOrWhiteSpace(directTitle) Then
                Return NormalizeText(directTitle)
            End If

            Dim baseName As String = ""
            Select Case localName.ToLowerInvariant()
                Case "specific" : baseName = "Country-specific documents"
                Case "pi-doc" : baseName = "Product information"
                Case Else : baseName = HumanizeElementName(localName)
            End Select

            If attributes.Count = 0 Then Return baseName

            Dim details = String.Join("; ",
                                      attributes.
                                          OrderBy(Function(pair) pair.Key, StringComparer.Ordinal).
                                          Select(Function(pair) AttributeDisplayName(pair.Key) & "=" & NormalizeText(pair.Value)))
            Return baseName & " — " & details
        End Function

        ''' <summary>
        ''' Drops leading numbering tokens and title-cases the rest, so "m3-2-p-1-description"
        ''' becomes "Description". If every part is a token, as in "m3-2", the raw name is returned.
        ''' </summary>
        Private Shared Function HumanizeElementName(localName As String) As String
            Dim parts = If(localName, String.Empty).
                Split("-"c, StringSplitOptions.RemoveEmptyEntries).
                ToList()
            Do While parts.Count > 0 AndAlso CodeToken.IsMatch(parts(0))
                parts.RemoveAt(0)
            Loop

            If parts.Count = 0 Then Return If(localName, String.Empty)

            Dim title = String.Join(" ", parts).ToLowerInvariant()
            Return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(title)
        End Function

        ''' <summary>
        ''' Reads the numbering prefix of an element name into a dotted code. The first part must be
        ''' m1 to m5; after that, digit parts pass through and single letters are upper-cased,
        ''' stopping at the first other part. "m3-2-p-1-description" gives "3.2.P.1", and a name
        ''' that does not start with a module token gives "".
        ''' </summary>
        Private Shared Function SectionCode(localName As String) As String
            Dim rawParts = If(localName, String.Empty).Split("-"c, StringSplitOptions.RemoveEmptyEntries)
            Dim codeParts As New List(Of String)()

            For Each rawPart In rawParts
                If codeParts.Count = 0 Then
                    Dim moduleMatch = Regex.Match(rawPart, "^m(?<number>[1-5])$",
                                                  RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                    If Not moduleMatch.Success Then Exit For
                    codeParts.Add(moduleMatch.Groups("number").Value)
                ElseIf rawPart.All(AddressOf Char.IsDigit) Then
                    codeParts.Add(rawPart)
                ElseIf rawPart.Length = 1 AndAlso Char.IsLetter(rawPart(0)) Then
                    codeParts.Add(rawPart.ToUpperInvariant())
                Else
                    Exit For
                End If
            Next

            Return String.Join(".", codeParts)
        End Function

        ''' <summary>
        ''' Coded names sort first under "10:", with each code part written as five characters: "0"
        ''' plus a four-digit number, or "1" plus a letter rank. Uncoded names fall under "90:",
        ''' ordered by ordinal and then name. For example, "m3-2-p-1" gives
        ''' "10:00003:00002:10002:00001:", so numbers precede letters and 2 precedes 10 at the same
        ''' level.
        ''' </summary>
        Private Shared Function SectionSortKey(localName As String, ordinal As Integer) As String
            Dim code As String = SectionCode(localName)
            If code.Length = 0 Then Return "90:" & ordinal.ToString("D6", CultureInfo.InvariantCulture) & ":" & NormalizeKey(localName)

            Dim result As New StringBuilder("10:")
            For Each codePart In code.Split("."c)
                Dim numericValue As Integer
                If Integer.TryParse(codePart,
                                    NumberStyles.None,
                                    CultureInfo.InvariantCulture,
                                    numericValue) Then
                    result.Append("0")
                    result.Append(numericValue.ToString("D4", CultureInfo.InvariantCulture))
                Else
                    result.Append("1")
                    result.Append(CtdLetterSortRank(codePart).ToString("D4", CultureInfo.InvariantCulture))
                End If
                result.Append(":")
            Next

            Return result.ToString()
        End Function

        ''' <summary>
        ''' Puts S, P, A and R first, in that order. Any other letter ranks 100 plus its character
        ''' code, so "B" is 166 and comes after all four.
        ''' </summary>
        Private Shared Function CtdLetterSortRank(value As String) As Integer
            Select Case (If(value, String.Empty)).ToUpperInvariant()
                Case "S"
                    Return 1
                Case "P"
                    Return 2
                Case "A"
                    Return 3
                Case "R"
                    Return 4
                Case Else
                    Return If(String.IsNullOrEmpty(value), 9999, 100 + AscW(Char.ToUpperInvariant(value(0))))
            End Select
        End Function

        ''' <summary>
        ''' Falls back from the trimmed title to the file name of the document path or href, then to
        ''' the leaf ID, and finally to "Document".
        ''' </summary>
        Private Shared Function DocumentDisplayName(leaf As EctdStoredLeaf) As String
            If Not String.IsNullOrWhiteSpace(leaf.Title) Then Return leaf.Title.Trim()

            Dim sourcePath = If(Not String.IsNullOrWhiteSpace(leaf.DocumentRelativePath),
                                leaf.DocumentRelativePath,
                                If(leaf.Href, String.Empty))
            If Not String.IsNullOrWhiteSpace(sourcePath) Then
                Dim fileName = Path.GetFileName(sourcePath.Replace("/"c, Path.DirectorySeparatorChar))
                If Not String.IsNullOrWhiteSpace(fileName) Then Return fileName
            End If

            Return If(Not String.IsNullOrWhiteSpace(leaf.LeafId), leaf.LeafId, "Document")
        End Function

        ''' <summary>
        ''' OperationRaw wins when present. The short and "…document" spellings map to the same four
        ''' words, and any other value is returned trimmed and lower-cased, so callers fall through
        ''' their cases.
        ''' </summary>
        Private Shared Function NormalizedOperation(leaf As EctdStoredLeaf) As String
            Dim raw = If(String.IsNullOrWhiteSpace(leaf.OperationRaw), leaf.Operation, leaf.OperationRaw).
                Trim().
                ToLowerInvariant()
            Select Case raw
                Case "new", "newdocument" : Return "new"
                Case "replace", "replacedocument" : Return "replace"
                Case "delete", "deletedocument" : Return "delete"
                Case "append", "appenddocument" : Return "append"
                Case Else : Return raw
            End Select
        End Function

        ''' <summary>
        ''' Both target fields must be present. Otherwise the empty string signals that no target
        ''' can be resolved.
        ''' </summary>
        Private Shared Function TargetEventKey(leaf As EctdStoredLeaf) As String
            If leaf Is Nothing OrElse
               String.IsNullOrWhiteSpace(leaf.ModifiedTargetXmlVirtualPath) OrElse
               String.IsNullOrWhiteSpace(leaf.ModifiedTargetLeafId) Then
                Return String.Empty
            End If
            Return EventKey(leaf.ModifiedTargetXmlVirtualPath, leaf.ModifiedTargetLeafId)
        End Function

        ''' <summary>
        ''' Identifies one leaf event. The backbone path is compared ignoring case and slash
        ''' direction, while the leaf ID is kept exact, so "0001\M1\eu\eu-regional.xml" and
        ''' "0001/m1/eu/eu-regional.xml" with the same ID give one key.
        ''' </summary>
        Public Shared Function EventKey(leaf As EctdStoredLeaf) As String
            If leaf Is Nothing Then Return String.Empty
            Return EventKey(leaf.SourceXmlVirtualPath, leaf.LeafId)
        End Function

        ''' <summary>
        ''' Base64url components contain neither ":" nor "/", so text in a path or ID cannot be
        ''' confused with the separators in event and node keys.
        ''' </summary>
        Private Shared Function EventKey(sourceXmlVirtualPath As String, leafId As String) As String
            Return "event:" & KeyComponent(NormalizeVirtualPath(sourceXmlVirtualPath)) & ":" &
                   ExactKeyComponent(leafId)
        End Function

        Private Shared Function NormalizeVirtualPath(value As String) As String
            Return (If(value, String.Empty)).Replace("\"c, "/"c).Trim().ToLowerInvariant()
        End Function

        ''' <summary>
        ''' Used for keys that should ignore differences in whitespace, Unicode composition form and
        ''' case.
        ''' </summary>
        Private Shared Function NormalizeKey(value As String) As String
            Return NormalizeText(value).Normalize(NormalizationForm.FormC).ToLowerInvariant()
        End Function

        Private Shared Function KeyComponent(value As String) As String
            Return Base64Url(Encoding.UTF8.GetBytes(NormalizeKey(value)))
        End Function

        ''' <summary>
        ''' Unlike KeyComponent, keeps the exact bytes, so values that differ only in case or
        ''' spacing give different keys.
        ''' </summary>
        Private Shared Function ExactKeyComponent(value As String) As String
            Return Base64Url(Encoding.UTF8.GetBytes(If(value, String.Empty)))
        End Function

        ''' <summary>
        ''' Standard Base64 with the padding removed and "+" and "/" swapped for "-" and "_", so the
        ''' result never contains a slash that would split node keys.
        ''' </summary>
        Private Shared Function Base64Url(bytes() As Byte) As String
            Return Convert.ToBase64String(bytes).
                TrimEnd("="c).
                Replace("+"c, "-"c).
                Replace("/"c, "_"c)
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return CollapsibleWhitespace.Replace((If(value, String.Empty)).Trim(), " ")
        End Function

        ''' <summary>
        ''' Matches the attribute's local name ignoring case and namespace, and returns the first
        ''' match trimmed, or "" when there is none.
        ''' </summary>
        Private Shared Function AttributeByLocalName(element As XmlElement, localName As String) As String
            For Each attribute As XmlAttribute In element.Attributes
                If String.Equals(attribute.LocalName, localName, StringComparison.OrdinalIgnoreCase) Then
                    Return (If(attribute.Value, String.Empty)).Trim()
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns the untrimmed inner text of the first direct child element with that local name,
        ''' ignoring case. Deeper descendants are not searched.
        ''' </summary>
        Private Shared Function DirectChildRawText(element As XmlElement, localName As String) As String
            If element Is Nothing Then Return String.Empty

            For Each child As XmlNode In element.ChildNodes
                If child.NodeType = XmlNodeType.Element AndAlso
                   String.Equals(child.LocalName, localName, StringComparison.OrdinalIgnoreCase) Then
                    Return If(child.InnerText, String.Empty)
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Strips the "{namespace}" prefix built by StructuralAttributes. A key that ends in "}" is
        ''' returned unchanged.
        ''' </summary>
        Private Shared Function AttributeDisplayName(key As String) As String
            Dim splitIndex As Integer = key.LastIndexOf("}"c)
            Return If(splitIndex >= 0 AndAlso splitIndex < key.Length - 1,
                      key.Substring(splitIndex + 1),
                      key)
        End Function

        ''' <summary>
        ''' Returns a new empty read-only dictionary on each call, so nodes never share one
        ''' instance.
        ''' </summary>
        Private Shared Function EmptyAttributes() As IReadOnlyDictionary(Of String, String)
            Return New ReadOnlyDictionary(Of String, String)(
                New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Holds one section level: element name, merge key, display name, structural attributes
        ''' and sort key. Null strings become empty, and the attributes are kept as given.
        ''' </summary>
        Private NotInheritable Class StructureSegment

            Public Sub New(localName As String,
                           stableKey As String,
                           displayName As String,
                           attributes As IReadOnlyDictionary(Of String, String),
                           sortKey As String)
                Me.LocalName = If(localName, String.Empty)
                Me.StableKey = If(stableKey, String.Empty)
                Me.DisplayName = If(displayName, String.Empty)
                Me.Attributes = attributes
                Me.SortKey = If(sortKey, String.Empty)
            End Sub

            Public ReadOnly Property LocalName As String
            Public ReadOnly Property StableKey As String
            Public ReadOnly Property DisplayName As String
            Public ReadOnly Property Attributes As IReadOnlyDictionary(Of String, String)
            Public ReadOnly Property SortKey As String

        End Class

    End Class

End Namespace
