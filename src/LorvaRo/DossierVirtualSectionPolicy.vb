' Decides whether selected dossier sections may be combined into one virtual summary section, and
' supplies the related helpers for the command state, link cycle checks and virtual node ids.
' ValidateCandidates checks a selection and fills a VirtualSectionCompatibilityResult, and
' WouldCreateCycle tests a proposed link against the existing links. TryParseVirtualNodeId splits
' a "VIRT-" id into its link id and real node id. Ids and keys are compared through Normalize and
' AllEqual, so they are trimmed, Nothing counts as empty, and case is ignored. Every member is
' shared, and the private constructor keeps the class from being instantiated.
Imports System.Globalization

Public NotInheritable Class DossierVirtualSectionPolicy
    Private Sub New()
    End Sub

    Public Shared Function ResolveCreateCommandState(selectedNodeCount As Integer, selectedSectionsOnly As Boolean, projectStarted As Boolean, projectReadOnly As Boolean) As VirtualSectionCreateCommandState
        ' The command shows only when more than one node is selected and all of them are sections.
        ' It is enabled only if, in addition, the project is started and writable, so a single
        ' selected node leaves it hidden and disabled.
        Dim visible As Boolean = selectedSectionsOnly AndAlso selectedNodeCount > 1
        Return New VirtualSectionCreateCommandState() With {
            .IsVisible = visible,
            .IsEnabled = visible AndAlso projectStarted AndAlso Not projectReadOnly
        }
    End Function

    Public Shared Function ValidateCandidates(candidates As IEnumerable(Of VirtualSectionCandidate)) As VirtualSectionCompatibilityResult
        Dim result As New VirtualSectionCompatibilityResult()
        ' A Nothing sequence counts as empty, and Nothing entries are dropped before counting, so
        ' a list of one section plus Nothing fails the two-item minimum.
        Dim items As List(Of VirtualSectionCandidate) = (If(candidates, Enumerable.Empty(Of VirtualSectionCandidate)())).Where(Function(candidate) candidate IsNot Nothing).ToList()
        If items.Count < 2 Then
            result.Message = "Select at least two dossier sections."
            Return result
        End If
        ' Duplicates are detected after trimming and ignoring case, so " A1" and "a1" count as the
        ' same section. Each check returns at the first failure, so the message reports only the
        ' first problem found.
        Dim seenNodeIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each candidate In items
            Dim nodeId As String = Normalize(candidate.NodeId)
            If String.IsNullOrWhiteSpace(nodeId) Then
                result.Message = "Every selected section must have a NodeId."
                Return result
            End If
            If Not seenNodeIds.Add(nodeId) Then
                result.Message = "The same section was selected more than once."
                Return result
            End If
        Next
        ' Keys are tried in order of precedence. When every candidate has a TemplateKey, that key
        ' alone decides the result, and DefaultId and the structural fields are never consulted.
        If items.All(Function(candidate) Not String.IsNullOrWhiteSpace(candidate.TemplateKey)) Then
            If AllEqual(items.Select(Function(candidate) candidate.TemplateKey)) Then
                CompleteCompatibilityResult(result, items)
            Else
                result.Message = "The selected sections belong to different structure templates."
            End If
            Return result
        End If
        ' DefaultId is used only when every candidate has one. A mismatch does not reject the
        ' selection; it falls through to the structural check.
        If items.All(Function(candidate) Not String.IsNullOrWhiteSpace(candidate.DefaultId)) Then
            If AllEqual(items.Select(Function(candidate) candidate.DefaultId)) Then
                CompleteCompatibilityResult(result, items)
                Return result
            End If
        End If
        ' SectionNumber, EaesDocCode and EaesFolderName must each match across all candidates,
        ' with blank matching blank. At least one of the three must be non-blank somewhere, so
        ' candidates with all three fields blank are rejected.
        Dim hasStructuralKey As Boolean = AllEqual(items.Select(Function(candidate) candidate.SectionNumber)) AndAlso
            AllEqual(items.Select(Function(candidate) candidate.EaesDocCode)) AndAlso
            AllEqual(items.Select(Function(candidate) candidate.EaesFolderName)) AndAlso
            items.Any(Function(candidate) Not String.IsNullOrWhiteSpace(candidate.SectionNumber) OrElse
                                            Not String.IsNullOrWhiteSpace(candidate.EaesDocCode) OrElse
                                            Not String.IsNullOrWhiteSpace(candidate.EaesFolderName))
        If Not hasStructuralKey Then
            result.Message = "Only sections of the same structural type can be combined in one summary view."
            Return result
        End If
        CompleteCompatibilityResult(result, items)
        Return result
    End Function

    Public Shared Function WouldCreateCycle(existingLinks As IEnumerable(Of VirtualSectionLinkRecord),
                                            sourceNodeId As String,
                                            targetNodeId As String) As Boolean
        Dim source As String = Normalize(sourceNodeId)
        Dim target As String = Normalize(targetNodeId)
        ' Blank ids and self-links are reported as cycles, so callers refuse them.
        If String.IsNullOrWhiteSpace(source) OrElse String.IsNullOrWhiteSpace(target) Then Return True
        If String.Equals(source, target, StringComparison.OrdinalIgnoreCase) Then Return True

        ' Maps each link source to its targets, skipping Nothing links and links with a blank end.
        Dim adjacency As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each link As VirtualSectionLinkRecord In If(existingLinks, Enumerable.Empty(Of VirtualSectionLinkRecord)())
            If link Is Nothing Then Continue For
            Dim linkSource As String = Normalize(link.SourceNodeId)
            Dim linkTarget As String = Normalize(link.TargetNodeId)
            If String.IsNullOrWhiteSpace(linkSource) OrElse String.IsNullOrWhiteSpace(linkTarget) Then Continue For
            If Not adjacency.ContainsKey(linkSource) Then
                adjacency(linkSource) = New List(Of String)()
            End If
            adjacency(linkSource).Add(linkTarget)
        Next

        ' Breadth-first search from the target: if the source is reachable, adding source→target
        ' closes a loop. With A→B and B→C, proposing C→A searches from A through B to C, finds the
        ' source and returns True. The visited set stops the search from looping on cycles already
        ' present.
        Dim pending As New Queue(Of String)()
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        pending.Enqueue(target)
        While pending.Count > 0
            Dim current As String = pending.Dequeue()
            If Not visited.Add(current) Then Continue While
            If String.Equals(current, source, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            Dim children As List(Of String) = Nothing
            If adjacency.TryGetValue(current, children) Then
                For Each child As String In children
                    pending.Enqueue(child)
                Next
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' Expects "VIRT-&lt;linkId&gt;-&lt;realNodeId&gt;". The split limit of 3 keeps any further
    ''' hyphens, so "VIRT-12-SEC-4" yields 12 and "SEC-4". On failure, realNodeId keeps the input,
    ''' or "" when the input is Nothing.
    ''' </summary>
    Public Shared Function TryParseVirtualNodeId(nodeId As String, ByRef linkId As Long, ByRef realNodeId As String) As Boolean
        linkId = 0
        realNodeId = If(nodeId, "")
        If String.IsNullOrWhiteSpace(nodeId) Then Return False
        If Not nodeId.StartsWith("VIRT-", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim parts As String() = nodeId.Split("-"c, 3)
        If parts.Length <> 3 Then Return False
        If Not Long.TryParse(parts(1), NumberStyles.Integer, CultureInfo.InvariantCulture, linkId) Then Return False
        ' Long.TryParse has already written linkId, so it is reset here to report 0 on failure.
        If String.IsNullOrWhiteSpace(parts(2)) Then
            linkId = 0
            Return False
        End If
        realNodeId = parts(2)
        Return True
    End Function

    ''' <summary>
    ''' Differences in Attributes or ParentNodeId do not block combining the sections; they are only
    ''' flagged for the caller.
    ''' </summary>
    Private Shared Sub CompleteCompatibilityResult(result As VirtualSectionCompatibilityResult, items As IList(Of VirtualSectionCandidate))
        result.IsCompatible = True
        result.HasDifferentAttributes = Not AllEqual(items.Select(Function(candidate) candidate.Attributes))
        result.HasDifferentParents = Not AllEqual(items.Select(Function(candidate) candidate.ParentNodeId))
    End Sub

    ''' <summary>
    ''' An empty sequence returns False. Otherwise each normalized value is compared, ignoring case,
    ''' with the first one.
    ''' </summary>
    Private Shared Function AllEqual(values As IEnumerable(Of String)) As Boolean
        Dim normalized As List(Of String) = (If(values, Enumerable.Empty(Of String)())).Select(Function(value) Normalize(value)).ToList()
        Return normalized.Count > 0 AndAlso normalized.All(Function(value) String.Equals(value, normalized(0), StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function Normalize(value As String) As String
        Return (If(value, "")).Trim()
    End Function
End Class
