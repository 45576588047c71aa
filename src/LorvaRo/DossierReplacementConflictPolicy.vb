''' <summary>
''' Detects legacy interactive replacements that target the same concrete dossier file.
''' </summary>
Public NotInheritable Class DossierReplacementConflictPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Groups replacement operation nodes whose effective targets resolve to the same identity.
    ''' </summary>
    Public Shared Function FindLegacyConflictGroups(
        snapshots As IEnumerable(Of DossierIntegrityFileSnapshot),
        replacementTargets As IReadOnlyDictionary(Of String, String)) As List(Of List(Of String))

        ' Null snapshots are dropped before either pass.
        Dim files = snapshots _
            .Where(Function([file] As DossierIntegrityFileSnapshot) [file] IsNot Nothing) _
            .ToList()
        ' Keys and targets are normalized so lookups by snapshot NodeId match. If two keys
        ' normalize to the same value, the later one overwrites the earlier.
        Dim activeReplacementTargetByOperation As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each replacement In replacementTargets
            activeReplacementTargetByOperation(NormalizeNodeId(replacement.Key)) = NormalizeNodeId(replacement.Value)
        Next
        ' Maps a country-qualified identifier, either DossierFileId or the stored LegacyMd5, to
        ' every node carrying it. This lets a hash-only replacement be traced back to a concrete
        ' node.
        Dim legacyCandidatesByIdentity As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each snapshot In files
            Dim targetId = NormalizeNodeId(snapshot.NodeId)
            If targetId = "" Then Continue For
            For Each identifier In {snapshot.DossierFileId, snapshot.StoredHashes.LegacyMd5}
                If String.IsNullOrWhiteSpace(identifier) Then Continue For
                Dim key = LegacyKey(snapshot.CountryCode, identifier)
                Dim targets As HashSet(Of String) = Nothing
                If Not legacyCandidatesByIdentity.TryGetValue(key, targets) Then
                    targets = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    legacyCandidatesByIdentity.Add(key, targets)
                End If
                targets.Add(targetId)
            Next
        Next

        Dim groups As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each snapshot In files
            ' Only replace operations with a node id that are neither rejected nor suppressed take
            ' part in grouping.
            If Not String.Equals(snapshot.OperationType, "replace", StringComparison.OrdinalIgnoreCase) OrElse
               snapshot.IsRejected OrElse snapshot.SuppressDuplicate OrElse
               String.IsNullOrWhiteSpace(snapshot.NodeId) Then Continue For
            ' An explicit target from the map gives "node:" plus its id. Without one, the linked
            ' hash is used. If exactly one node other than the operation itself carries that hash,
            ' the operation is folded onto that node. Example: operation X links hash h, and {X,
            ' Y} carry h; the other candidates are {Y}, so the identity becomes "node:Y" and X
            ' groups with any operation explicitly targeting Y.
            Dim targetIdentity As String = Nothing
            activeReplacementTargetByOperation.TryGetValue(NormalizeNodeId(snapshot.NodeId), targetIdentity)
            If Not String.IsNullOrWhiteSpace(targetIdentity) Then
                targetIdentity = "node:" & targetIdentity
            ElseIf String.IsNullOrWhiteSpace(snapshot.LinkedFileHash) Then
                Continue For
            Else
                targetIdentity = LegacyKey(snapshot.CountryCode, snapshot.LinkedFileHash)
                Dim candidateTargets As HashSet(Of String) = Nothing
                If legacyCandidatesByIdentity.TryGetValue(targetIdentity, candidateTargets) Then
                    Dim otherCandidates = candidateTargets.Where(Function(targetId) Not String.Equals(targetId, NormalizeNodeId(snapshot.NodeId), StringComparison.OrdinalIgnoreCase)).ToList()
                    If otherCandidates.Count = 1 Then
                        targetIdentity = "node:" & otherCandidates(0)
                    End If
                End If
            End If
            Dim members As List(Of String) = Nothing
            If Not groups.TryGetValue(targetIdentity, members) Then
                members = New List(Of String)()
                groups.Add(targetIdentity, members)
            End If
            ' An operation appears at most once per group, compared by normalized id.
            If Not members.Any(Function(id) String.Equals(NormalizeNodeId(id), NormalizeNodeId(snapshot.NodeId), StringComparison.OrdinalIgnoreCase)) Then
                members.Add(snapshot.NodeId)
            End If
        Next

        ' Only identities claimed by two or more distinct operations are returned as conflicts.
        Return groups.Values.Where(Function(members) members.Count > 1).ToList()
    End Function

    Private Shared Function LegacyKey(country As String, identifier As String) As String
        ' A blank country becomes "RC", so a missing country and "RC" produce the same key. The
        ' dictionaries ignore case, so country case does not split keys.
        Dim normalizedCountry = If(String.IsNullOrWhiteSpace(country), "RC", country.Trim())
        Return "legacy:" & normalizedCountry & ":" & identifier.Trim()
    End Function

    Private Shared Function NormalizeNodeId(value As String) As String
        Dim nodeId As Guid
        ' A GUID returns its "D" form and Guid.Empty returns "". Any other text is returned
        ' trimmed.
        If Guid.TryParse(value, nodeId) Then Return If(nodeId = Guid.Empty, "", nodeId.ToString("D"))
        Return If(value, "").Trim()
    End Function
End Class
