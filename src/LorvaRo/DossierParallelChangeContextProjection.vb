''' <summary>
''' Read-only snapshot of a file declaration affecting the parallel context.
''' </summary>
Public NotInheritable Class DossierParallelContextFileProjection
    ''' <summary>
    ''' Key shared with the parent/child map and with the delete and replace sets; Load skips rows
    ''' whose NodeId is blank, so it is never blank here.
    ''' </summary>
    Public Property NodeId As String
    ''' <summary>
    ''' True when the row's inclusion sequence is blank, unparseable or among the included ones, and
    ''' Load then clears it again when any ancestor is out of context.
    ''' </summary>
    Public Property IsInContext As Boolean
    Public Property Lifecycle As DossierFileLifecycleState
    ''' <summary>
    ''' Raw ImageIndex of the row, or -1 when it is null or not an integer.
    ''' </summary>
    Public Property CanonicalImageIndex As Integer
    Public Property Diagnostic As DossierFileDiagnosticState
End Class

''' <summary>
''' Computes file membership from stable data and logical lifecycle state in an already opened connection.
''' The closure of the included sequences is independent from effectiveness.
''' </summary>
Public NotInheritable Class DossierParallelChangeContextProjection
    ''' <summary>
    ''' Protect-type values that count as effective. A protect type of 0 counts as pending. Any
    ''' other value, such as 4, is neither, so LoadOperations ignores operations carrying it.
    ''' </summary>
    Private Shared ReadOnly EffectiveProtectTypes As New HashSet(Of Integer) From {1, 2, 3, 5}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the result in three passes: it collects the operation sets, reads every tree node
    ''' once, and then pushes out-of-context state down to descendants. Keys compare
    ''' case-insensitively. A null connection throws, and the connection must already be open.
    ''' </summary>
    Public Shared Function Load(connection As SQLite.SQLiteConnection, includedSequenceIds As IEnumerable(Of Guid), Optional includeUnassignedOperations As Boolean = False, Optional unassignedCountryCode As String = "") As Dictionary(Of String, DossierParallelContextFileProjection)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        Dim included As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' A null list counts as empty, and Guid.Empty entries are dropped. Ids are stored in "D"
        ' form so that they match the output of NormalizeGuidText for the node and operation
        ' columns.
        For Each sequenceId In If(includedSequenceIds, Enumerable.Empty(Of Guid)())
            If sequenceId <> Guid.Empty Then included.Add(sequenceId.ToString("D"))
        Next

        Dim effectiveDeleteNodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim pendingDeleteNodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim effectiveReplaceTargets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim pendingReplaceTargets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' This must run before the node pass, because ResolveLifecycle reads the four sets while
        ' each row is being read.
        LoadOperations(connection, included,
                       effectiveDeleteNodes, pendingDeleteNodes,
                       effectiveReplaceTargets, pendingReplaceTargets,
                       includeUnassignedOperations, unassignedCountryCode)

        Dim projections As New Dictionary(Of String, DossierParallelContextFileProjection)(StringComparer.OrdinalIgnoreCase)
        ' Rows with a null or blank MainNodeID are grouped under the "" key, because DbText
        ' returns "". A parent key does not have to be a node that exists.
        Dim childrenByParent As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Using command As New SQLite.SQLiteCommand("
SELECT NodeId,
       MainNodeID,
       SequenceInGuid,
       SequenceExGuid,
       FileOperationType,
       DossierFileNodeKind,
       DossierFileDiagnosticState,
       ImageIndex,
       SequenceInProtectTypeNx,
       ExclusionProtectType,
       FilePath,
       MainDrugRegistrationDocCode
FROM vTreeNodeData;", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim nodeId = DbText(reader, "NodeId")
                    ' A row without a NodeId is left out of both the projection map and the child
                    ' lists.
                    If String.IsNullOrWhiteSpace(nodeId) Then Continue While
                    Dim parentId = DbText(reader, "MainNodeID")
                    If Not childrenByParent.ContainsKey(parentId) Then
                        childrenByParent(parentId) = New List(Of String)()
                    End If
                    childrenByParent(parentId).Add(nodeId)

                    Dim imageIndex = DbInteger(reader, "ImageIndex", -1)
                    Dim storedKind = DossierFileNodeKindPersistence.Resolve(DbText(reader, "DossierFileNodeKind"), imageIndex, -1)
                    Dim storedDiagnostic = DossierFileDiagnosticPersistence.Resolve(DbText(reader, "DossierFileDiagnosticState"), imageIndex)
                    Dim sequenceIn = NormalizeGuidText(DbText(reader, "SequenceInGuid"))
                    Dim sequenceEx = NormalizeGuidText(DbText(reader, "SequenceExGuid"))
                    ' Only regular dossier files that name a file path or a registration doc code
                    ' get a lifecycle. Folders and empty declarations keep None.
                    Dim hasConcreteDeclaration = storedKind = DossierFileNodeKind.RegularDossierFile AndAlso (
                        Not String.IsNullOrWhiteSpace(DbText(reader, "FilePath")) OrElse
                        Not String.IsNullOrWhiteSpace(DbText(reader, "MainDrugRegistrationDocCode")))
                    ' A blank or unparseable SequenceInGuid normalizes to "", so the node is in
                    ' context whatever is included. For example, a node with sequence B is in
                    ' context only when B was passed to Load.
                    Dim inContext = String.IsNullOrWhiteSpace(sequenceIn) OrElse included.Contains(sequenceIn)
                    Dim projection = New DossierParallelContextFileProjection With {
                        .NodeId = nodeId,
                        .IsInContext = inContext,
                        .Lifecycle = DossierFileLifecycleState.None,
                        .CanonicalImageIndex = imageIndex,
                        .Diagnostic = storedDiagnostic
                    }

                    If hasConcreteDeclaration Then
                        If inContext Then
                            projection.Lifecycle = ResolveLifecycle(nodeId, sequenceEx,
                                                                    DbText(reader, "FileOperationType"),
                                                                    DbInteger(reader, "SequenceInProtectTypeNx", -1),
                                                                    DbInteger(reader, "ExclusionProtectType", -1),
                                                                    included,
                                                                    effectiveDeleteNodes, pendingDeleteNodes,
                                                                    effectiveReplaceTargets, pendingReplaceTargets)
                        End If
                    End If
                    ' For a repeated NodeId the projection from the last row is kept, and the id
                    ' is added to its parent's child list once per row.
                    projections(nodeId) = projection
                End While
            End Using
        End Using

        ' The queue starts with every node that is out of context because of its own inclusion
        ' sequence. The walk then visits its descendants breadth-first.
        Dim pending As New Queue(Of String)(From item In projections
                                            Where Not item.Value.IsInContext
                                            Select item.Key)
        While pending.Count > 0
            Dim parentId = pending.Dequeue()
            If Not childrenByParent.ContainsKey(parentId) Then Continue While
            For Each childId In childrenByParent(parentId)
                ' A child is changed and queued only while it is still in context. Each node is
                ' therefore queued at most once after the seeding, and the loop ends even if the
                ' parent links form a cycle. Example: A is out of context, B is a child of A and C
                ' is a child of B; B is cleared and queued, then C is cleared.
                If projections(childId).IsInContext Then
                    projections(childId).IsInContext = False
                    ' The lifecycle is reset so that a descendant made out of context looks the
                    ' same as a row that was out of context from the start.
                    projections(childId).Lifecycle = DossierFileLifecycleState.None
                    pending.Enqueue(childId)
                End If
            Next
        End While

        Return projections
    End Function

    Private Shared Sub LoadOperations(connection As SQLite.SQLiteConnection,
                                  included As HashSet(Of String),
                                  effectiveDeleteNodes As HashSet(Of String),
                                  pendingDeleteNodes As HashSet(Of String),
                                  effectiveReplaceTargets As HashSet(Of String),
                                  pendingReplaceTargets As HashSet(Of String),
                                  includeUnassignedOperations As Boolean,
                                  unassignedCountryCode As String)
        ' The operations table must exist before the SELECT below runs.
        DossierFileOperationStore.EnsureSchema(connection, Nothing)
        ' Cancelled operations are ignored. An operation with no matching sequence row, or a null
        ' protect type, reads as 0, so it counts as pending.
        Using command As New SQLite.SQLiteCommand("
SELECT o.OperationType,
       o.NodeId,
       o.TargetNodeId,
       o.SequenceNx,
       o.CountryCode,
       COALESCE(s.SequenceProtectTypeNx,0) AS ProtectType
FROM DossierFileOperations o
LEFT JOIN Sequences s ON s.SequenceNx=o.SequenceNx
WHERE o.CancelledAt IS NULL;", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim sequenceId = NormalizeGuidText(DbText(reader, "SequenceNx"))
                    ' A row is kept in two cases. In the first, unassigned operations are
                    ' requested, its sequence is blank, and either no country filter was given or
                    ' its country matches the filter. In the second, its sequence is non-blank and
                    ' included. Example: with the flag off, a row with a blank sequence is always
                    ' skipped.
                    If Not ((includeUnassignedOperations AndAlso String.IsNullOrWhiteSpace(sequenceId) AndAlso
                             (String.IsNullOrWhiteSpace(unassignedCountryCode) OrElse
                              DossierOperationScopePolicy.CountriesMatch(DbText(reader, "CountryCode"), unassignedCountryCode))) OrElse
                            (Not String.IsNullOrWhiteSpace(sequenceId) AndAlso included.Contains(sequenceId))) Then
                        Continue While
                    End If
                    Dim operation = DbText(reader, "OperationType").ToLowerInvariant()
                    Dim protect = DbInteger(reader, "ProtectType", 0)
                    ' Effective and pending cannot both be true, because 0 is not in the effective
                    ' set.
                    Dim effective = EffectiveProtectTypes.Contains(protect)
                    Dim pending = protect = 0
                    ' Deletes are keyed by their own NodeId and replacements by TargetNodeId. Any
                    ' other operation type is ignored. These ids are trimmed only, not normalized
                    ' as GUIDs.
                    If operation = "delete" Then
                        Dim nodeId = DbText(reader, "NodeId")
                        If effective Then
                            effectiveDeleteNodes.Add(nodeId)
                        ElseIf pending Then
                            pendingDeleteNodes.Add(nodeId)
                        End If
                    ElseIf operation = "replace" Then
                        Dim targetId = DbText(reader, "TargetNodeId")
                        If effective Then
                            effectiveReplaceTargets.Add(targetId)
                        ElseIf pending Then
                            pendingReplaceTargets.Add(targetId)
                        End If
                    End If
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Precedence runs from top to bottom: Rejected, then an effective exclusion, then a pending
    ''' operation, then a pending exclusion by file type, then Active, and finally Draft.
    ''' </summary>
    Private Shared Function ResolveLifecycle(nodeId As String,
                                         sequenceEx As String,
                                         fileOperationType As String,
                                         inclusionProtectType As Integer,
                                         exclusionProtectType As Integer,
                                         included As HashSet(Of String),
                                         effectiveDeleteNodes As HashSet(Of String),
                                         pendingDeleteNodes As HashSet(Of String),
                                         effectiveReplaceTargets As HashSet(Of String),
                                         pendingReplaceTargets As HashSet(Of String)) As DossierFileLifecycleState
        ' An inclusion protect type of 4 wins over every operation and exclusion.
        If inclusionProtectType = 4 Then Return DossierFileLifecycleState.Rejected
        If effectiveDeleteNodes.Contains(nodeId) OrElse effectiveReplaceTargets.Contains(nodeId) Then Return DossierFileLifecycleState.Excluded
        ' An exclusion sequence counts only when it is one of the included sequences.
        Dim exclusionIncluded = Not String.IsNullOrWhiteSpace(sequenceEx) AndAlso included.Contains(sequenceEx)
        If exclusionIncluded AndAlso EffectiveProtectTypes.Contains(exclusionProtectType) Then Return DossierFileLifecycleState.Excluded
        If pendingDeleteNodes.Contains(nodeId) Then Return DossierFileLifecycleState.PendingDelete
        If pendingReplaceTargets.Contains(nodeId) Then Return DossierFileLifecycleState.PendingReplace
        ' A pending exclusion relies on the row's own FileOperationType. Any value other than
        ' "delete" or "replacedby" falls through to the Active/Draft check.
        If exclusionIncluded AndAlso exclusionProtectType = 0 Then
            If String.Equals(fileOperationType, "delete", StringComparison.OrdinalIgnoreCase) Then Return DossierFileLifecycleState.PendingDelete
            If String.Equals(fileOperationType, "replacedby", StringComparison.OrdinalIgnoreCase) Then Return DossierFileLifecycleState.PendingReplace
        End If
        ' Example: inclusion protect type 2 with no operations and no exclusion gives Active. A
        ' protect type of 0, or -1 from a null, gives Draft.
        If EffectiveProtectTypes.Contains(inclusionProtectType) Then Return DossierFileLifecycleState.Active
        Return DossierFileLifecycleState.Draft
    End Function

    ''' <summary>
    ''' Null becomes "" and other values are trimmed. GetOrdinal throws if the column is missing
    ''' from the query.
    ''' </summary>
    Private Shared Function DbText(reader As SQLite.SQLiteDataReader, columnName As String) As String
        Dim ordinal = reader.GetOrdinal(columnName)
        If reader.IsDBNull(ordinal) Then Return ""
        Return Convert.ToString(reader.GetValue(ordinal), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Null, or text that does not parse as an integer, returns defaultValue. Callers use -1 for
    ''' the node columns and 0 for the operation protect type.
    ''' </summary>
    Private Shared Function DbInteger(reader As SQLite.SQLiteDataReader, columnName As String, defaultValue As Integer) As Integer
        Dim ordinal = reader.GetOrdinal(columnName)
        If reader.IsDBNull(ordinal) Then Return defaultValue
        Dim value As Integer
        If Integer.TryParse(Convert.ToString(reader.GetValue(ordinal), Globalization.CultureInfo.InvariantCulture), value) Then Return value
        Return defaultValue
    End Function

    ''' <summary>
    ''' Returns the lowercase hyphenated "D" form, or "" when the value is null or unparseable. This
    ''' lets set lookups line up with the included ids.
    ''' </summary>
    Private Shared Function NormalizeGuidText(value As String) As String
        Dim parsed As Guid
        If Guid.TryParse(If(value, "").Trim(), parsed) Then Return parsed.ToString("D")
        Return ""
    End Function
End Class
