' Builds SQLite CASE expressions that pick a tree image index for a dossier file row, and splices
' them into SQL templates in place of $...$ tokens. BuildUnderlyingImageIndexExpression derives
' the index from node kind, sequence protect types and pending or effective delete and replace
' operations. BuildLifecycleImageIndexExpression wraps it so that diagnostic states take
' precedence, and BuildSelectedImageIndexExpression adds 1 to that result. Unless callers pass
' other expressions, the generated SQL refers to the aliases t, sIN, sEX, vFirstNextNode and
' sINFirstNextNode, so the receiving query must define them.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text

Public NotInheritable Class DossierFileLifecycleSql
    ''' <summary>
    ''' Placeholders searched by ExpandLifecycleExpressions and ExpandKnownImageIndexTokens; every
    ''' occurrence in a template is replaced by generated SQL or by a literal number.
    ''' </summary>
    Public Const LifecycleImageIndexToken As String = "$LifecycleImageIndexExpression$"
    Public Const LifecycleSelectedImageIndexToken As String = "$LifecycleSelectedImageIndexExpression$"
    Public Const UnderlyingImageIndexToken As String = "$DossierFileUnderlyingImageIndexExpression$"
    Public Const UnderlyingImageIndexColumnName As String = "DossierFileUnderlyingImageIndex"
    Public Const EmbeddedWordSourceImageIndexToken As String = "$EmbeddedWordSourceImageIndex$"
    Public Const RejectedImageIndexToken As String = "$RejectedImageIndex$"
    ''' <summary>
    ''' The four EXISTS snippets are correlated on t.NodeId. The Effective ones match a
    ''' non-cancelled operation whose sequence protect type is 1, 2, 3 or 5, with a missing sequence
    ''' counted as 0. The Pending ones match a non-cancelled operation that has no sequence or a
    ''' protect type of 0 or NULL. Delete checks the operation's own NodeId, while replace checks
    ''' TargetNodeId.
    ''' </summary>
    Public Const EffectiveDeleteExistsExpression As String = "EXISTS (SELECT 1 FROM DossierFileOperations dfoEffective LEFT JOIN Sequences dfoEffectiveSequence ON dfoEffectiveSequence.SequenceNx=dfoEffective.SequenceNx WHERE dfoEffective.OperationType='delete' AND dfoEffective.NodeId=t.NodeId AND dfoEffective.CancelledAt IS NULL AND COALESCE(dfoEffectiveSequence.SequenceProtectTypeNx,0) IN (1,2,3,5))"
    Public Const PendingDeleteExistsExpression As String = "EXISTS (SELECT 1 FROM DossierFileOperations dfoPending LEFT JOIN Sequences dfoPendingSequence ON dfoPendingSequence.SequenceNx=dfoPending.SequenceNx WHERE dfoPending.OperationType='delete' AND dfoPending.NodeId=t.NodeId AND dfoPending.CancelledAt IS NULL AND (dfoPending.SequenceNx IS NULL OR COALESCE(dfoPendingSequence.SequenceProtectTypeNx,0)=0))"
    ''' <summary>
    ''' The replace variants also inner-join TreeNodeData, so a replace operation counts only while
    ''' its own node row exists.
    ''' </summary>
    Public Const EffectiveReplaceExistsExpression As String = "EXISTS (SELECT 1 FROM DossierFileOperations rfoEffective INNER JOIN TreeNodeData rfoEffectiveNode ON rfoEffectiveNode.NodeId=rfoEffective.NodeId LEFT JOIN Sequences rfoEffectiveSequence ON rfoEffectiveSequence.SequenceNx=rfoEffective.SequenceNx WHERE rfoEffective.OperationType='replace' AND rfoEffective.TargetNodeId=t.NodeId AND rfoEffective.CancelledAt IS NULL AND COALESCE(rfoEffectiveSequence.SequenceProtectTypeNx,0) IN (1,2,3,5))"
    Public Const PendingReplaceExistsExpression As String = "EXISTS (SELECT 1 FROM DossierFileOperations rfoPending INNER JOIN TreeNodeData rfoPendingNode ON rfoPendingNode.NodeId=rfoPending.NodeId LEFT JOIN Sequences rfoPendingSequence ON rfoPendingSequence.SequenceNx=rfoPending.SequenceNx WHERE rfoPending.OperationType='replace' AND rfoPending.TargetNodeId=t.NodeId AND rfoPending.CancelledAt IS NULL AND (rfoPending.SequenceNx IS NULL OR COALESCE(rfoPendingSequence.SequenceProtectTypeNx,0)=0))"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reports whether a view's column list has both OperationType and OperationId, matched
    ''' case-insensitively. A null list gives False, and duplicate names do no harm.
    ''' </summary>
    Public Shared Function HasCurrentSequenceRecordsViewColumns(columnNames As IEnumerable(Of String)) As Boolean
        If columnNames Is Nothing Then Return False
        Dim currentColumns As New HashSet(Of String)(columnNames, StringComparer.OrdinalIgnoreCase)
        Return currentColumns.Contains("OperationType") AndAlso currentColumns.Contains("OperationId")
    End Function

    ''' <summary>
    ''' SQL CASE takes the first WHEN that matches, so the order of branches below is the
    ''' precedence. It runs from special node kinds, to rows lacking a file path or document code,
    ''' to rejection, effective exclusions, pending operations, and finally protect-type
    ''' combinations. Each parameter is pasted in as raw SQL text, so it must be a valid expression
    ''' in the caller's query.
    ''' </summary>
    Public Shared Function BuildUnderlyingImageIndexExpression(Optional storedImageExpression As String = "t.ImageIndex",
                                                                Optional selectedImageExpression As String = "t.SelectedImageIndex",
                                                                Optional nodeKindExpression As String = "t.DossierFileNodeKind",
                                                                Optional filePathExpression As String = "t.FilePath",
                                                                Optional documentCodeExpression As String = "t.MainDrugRegistrationDocCode",
                                                                Optional inclusionProtectTypeExpression As String = "sIN.SequenceProtectTypeNx",
                                                                Optional exclusionProtectTypeExpression As String = "sEX.SequenceProtectTypeNx",
                                                                Optional fileOperationExpression As String = "t.FileOperationType",
                                                                Optional firstReplacementNodeIdExpression As String = "vFirstNextNode.FirstNotRejectedNodeId",
                                                                Optional replacementInclusionProtectTypeExpression As String = "sINFirstNextNode.SequenceProtectTypeNx",
                                                                Optional hasEffectiveDeleteExpression As String = EffectiveDeleteExistsExpression,
                                                                Optional hasPendingDeleteExpression As String = PendingDeleteExistsExpression,
                                                                Optional hasEffectiveReplaceExpression As String = EffectiveReplaceExistsExpression,
                                                                Optional hasPendingReplaceExpression As String = PendingReplaceExistsExpression) As String
        ' Lifecycle literals come from DossierFileStateCatalog, so these numbers in the SQL follow
        ' that catalog; the node-kind indexes are fixed numbers written here.
        Dim draftImageIndexLiteral As String = ImageIndexLiteral(DossierFileLifecycleState.Draft)
        Dim activeImageIndexLiteral As String = ImageIndexLiteral(DossierFileLifecycleState.Active)
        Dim pendingDeleteImageIndexLiteral As String = ImageIndexLiteral(DossierFileLifecycleState.PendingDelete)
        Dim pendingReplaceImageIndexLiteral As String = ImageIndexLiteral(DossierFileLifecycleState.PendingReplace)
        Dim excludedImageIndexLiteral As String = ImageIndexLiteral(DossierFileLifecycleState.Excluded)
        Dim rejectedImageIndexLiteral As String = ImageIndexLiteral(DossierFileLifecycleState.Rejected)
        Dim embeddedWordSourceImageIndexLiteral As String = IndexLiteral(22)
        Dim expression As New StringBuilder()
        expression.AppendLine("CASE")
        expression.Append("    WHEN ").Append(nodeKindExpression).Append("='").Append("embedded-word-source").Append("' THEN ").AppendLine(embeddedWordSourceImageIndexLiteral)
        expression.Append("    WHEN ").Append(nodeKindExpression).Append("='").Append("approved-document-scan").Append("' THEN ").AppendLine(IndexLiteral(32))
        expression.Append("    WHEN ").Append(nodeKindExpression).Append("='").Append("regulator-request").Append("' THEN ").AppendLine(IndexLiteral(34))
        expression.Append("    WHEN ").Append(nodeKindExpression).Append("='").Append("regulatory-xml").Append("' THEN ").AppendLine(IndexLiteral(40))
        ' A NULL or empty path or document code skips every sequence-based branch and falls back
        ' to the stored image columns through the legacy expression.
        expression.Append("    WHEN COALESCE(NULLIF(").Append(filePathExpression).Append(",''),'') = '' OR COALESCE(").Append(documentCodeExpression).Append(",'')='' THEN ").AppendLine(BuildLegacyUnderlyingImageExpression(storedImageExpression, selectedImageExpression))
        ' This is checked before any delete or replace test, so an inclusion protect type of 4
        ' shows as rejected even if operations are pending on the node.
        expression.Append("    WHEN ").Append(inclusionProtectTypeExpression).Append(" IN (4) THEN ").AppendLine(rejectedImageIndexLiteral)
        ' Effective delete and replace come before the pending checks, so a node with both an
        ' effective and a pending operation shows as excluded.
        expression.Append("    WHEN ").Append(hasEffectiveDeleteExpression).Append(" THEN ").AppendLine(excludedImageIndexLiteral)
        expression.Append("    WHEN ").Append(hasEffectiveReplaceExpression).Append(" THEN ").AppendLine(excludedImageIndexLiteral)
        expression.Append("    WHEN ").Append(exclusionProtectTypeExpression).Append(" IN (1,2,3,5) THEN ").AppendLine(excludedImageIndexLiteral)
        expression.Append("    WHEN ").Append(hasPendingDeleteExpression).Append(" THEN ").AppendLine(pendingDeleteImageIndexLiteral)
        expression.Append("    WHEN ").Append(hasPendingReplaceExpression).Append(" THEN ").AppendLine(pendingReplaceImageIndexLiteral)
        ' These use the row's own FileOperationType value. 'replacedby' counts only when a first
        ' replacement node was found, while 'delete' needs no partner.
        expression.Append("    WHEN (").Append(exclusionProtectTypeExpression).Append(" IN (0,1) OR ").Append(exclusionProtectTypeExpression).Append(" IS NULL) AND ").Append(fileOperationExpression).Append("='replacedby' AND ").Append(firstReplacementNodeIdExpression).Append(" IS NOT NULL THEN ").AppendLine(pendingReplaceImageIndexLiteral)
        expression.Append("    WHEN (").Append(exclusionProtectTypeExpression).Append(" IN (0,1,4) OR ").Append(exclusionProtectTypeExpression).Append(" IS NULL) AND ").Append(fileOperationExpression).Append("='delete' THEN ").AppendLine(pendingDeleteImageIndexLiteral)
        ' For a row with no exclusion sequence and no row-level pending operation, the result is
        ' active when the inclusion protect type is 1, 2, 3 or 5. Otherwise it is draft, including
        ' a NULL inclusion type, since NULL IN (...) is not true.
        expression.Append("    WHEN ").Append(exclusionProtectTypeExpression).Append(" IS NULL AND NOT ((COALESCE(").Append(fileOperationExpression).Append(",'')='replacedby' AND ").Append(firstReplacementNodeIdExpression).Append(" IS NOT NULL) OR COALESCE(").Append(fileOperationExpression).AppendLine(",'')='delete') THEN")
        expression.AppendLine("        CASE")
        expression.Append("            WHEN ").Append(inclusionProtectTypeExpression).Append(" IN (1,2,3,5) THEN ").AppendLine(activeImageIndexLiteral)
        expression.Append("            ELSE ").AppendLine(draftImageIndexLiteral)
        expression.AppendLine("        END")
        ' This handles exclusion protect type 4 with an included node. No replacement node keeps
        ' it active, and an included replacement excludes it. A replacement with protect type 0 or
        ' NULL marks it pending replace, and any other replacement type leaves it draft.
        expression.Append("    WHEN ").Append(exclusionProtectTypeExpression).AppendLine("=4 THEN")
        expression.AppendLine("        CASE")
        expression.Append("            WHEN ").Append(inclusionProtectTypeExpression).AppendLine(" IN (1,2,3,5) THEN")
        expression.AppendLine("                CASE")
        expression.Append("                    WHEN ").Append(firstReplacementNodeIdExpression).Append(" IS NULL THEN ").AppendLine(activeImageIndexLiteral)
        expression.Append("                    WHEN ").Append(replacementInclusionProtectTypeExpression).Append(" IN (1,2,3,5) THEN ").AppendLine(excludedImageIndexLiteral)
        expression.Append("                    WHEN COALESCE(").Append(replacementInclusionProtectTypeExpression).Append(",0) IN (0) THEN ").AppendLine(pendingReplaceImageIndexLiteral)
        expression.Append("                    ELSE ").AppendLine(draftImageIndexLiteral)
        expression.AppendLine("                END")
        expression.Append("            ELSE ").AppendLine(draftImageIndexLiteral)
        expression.AppendLine("        END")
        ' Anything unmatched ends as draft, for example an exclusion protect type of 0 with no
        ' pending or row-level operation.
        expression.Append("    ELSE ").AppendLine(draftImageIndexLiteral)
        expression.Append("END")
        Return expression.ToString()
    End Function

    ''' <summary>
    ''' Diagnostic states override everything else. Any other value, including NULL, defers to the
    ''' underlying expression, which is wrapped in parentheses so it nests as one operand. The
    ''' underlying expression keeps its default aliases, so only the four EXISTS snippets can be
    ''' varied here.
    ''' </summary>
    Public Shared Function BuildLifecycleImageIndexExpression(Optional hasEffectiveDeleteExpression As String = EffectiveDeleteExistsExpression,
                                                              Optional hasPendingDeleteExpression As String = PendingDeleteExistsExpression,
                                                              Optional hasEffectiveReplaceExpression As String = EffectiveReplaceExistsExpression,
                                                              Optional hasPendingReplaceExpression As String = PendingReplaceExistsExpression) As String
        Dim underlyingImageIndexExpression As String = BuildUnderlyingImageIndexExpression(hasEffectiveDeleteExpression:=hasEffectiveDeleteExpression,
                                                                                           hasPendingDeleteExpression:=hasPendingDeleteExpression,
                                                                                           hasEffectiveReplaceExpression:=hasEffectiveReplaceExpression,
                                                                                           hasPendingReplaceExpression:=hasPendingReplaceExpression)
        Dim expression As New StringBuilder()
        expression.AppendLine("CASE")
        ' These five literals are the same numbers the legacy expression treats as diagnostic
        ' stored images.
        expression.Append("    WHEN t.").Append("DossierFileDiagnosticState").Append("='").Append("temporary").Append("' THEN ").AppendLine(IndexLiteral(10))
        expression.Append("    WHEN t.").Append("DossierFileDiagnosticState").Append("='").Append("integrity-failure").Append("' THEN ").AppendLine(IndexLiteral(14))
        expression.Append("    WHEN t.").Append("DossierFileDiagnosticState").Append("='").Append("missing").Append("' THEN ").AppendLine(IndexLiteral(16))
        expression.Append("    WHEN t.").Append("DossierFileDiagnosticState").Append("='").Append("duplicate").Append("' THEN ").AppendLine(IndexLiteral(42))
        expression.Append("    WHEN t.").Append("DossierFileDiagnosticState").Append("='").Append("replacement-conflict").Append("' THEN ").AppendLine(IndexLiteral(44))
        expression.Append("    ELSE (").Append(underlyingImageIndexExpression).AppendLine(")")
        expression.Append("END")
        Return expression.ToString()
    End Function

    Public Shared Function BuildSelectedImageIndexExpression(Optional hasEffectiveDeleteExpression As String = EffectiveDeleteExistsExpression,
                                                             Optional hasPendingDeleteExpression As String = PendingDeleteExistsExpression,
                                                             Optional hasEffectiveReplaceExpression As String = EffectiveReplaceExistsExpression,
                                                             Optional hasPendingReplaceExpression As String = PendingReplaceExistsExpression) As String
        ' The selected index is the lifecycle result plus one; for example, a lifecycle result of
        ' 14 gives 15.
        Return "(" & BuildLifecycleImageIndexExpression(hasEffectiveDeleteExpression, hasPendingDeleteExpression, hasEffectiveReplaceExpression, hasPendingReplaceExpression) & ") + 1"
    End Function

    ''' <summary>
    ''' The two fixed-literal tokens are replaced first, then each expression token gets a freshly
    ''' built expression using the default EXISTS snippets. A template without tokens comes back
    ''' unchanged, and a null template throws.
    ''' </summary>
    Public Shared Function ExpandLifecycleExpressions(sqlTemplate As String) As String
        If sqlTemplate Is Nothing Then Throw New ArgumentNullException(NameOf(sqlTemplate))
        Return ExpandKnownImageIndexTokens(sqlTemplate) _
            .Replace(UnderlyingImageIndexToken, BuildUnderlyingImageIndexExpression(hasEffectiveDeleteExpression:=EffectiveDeleteExistsExpression,
                                                                                    hasPendingDeleteExpression:=PendingDeleteExistsExpression,
                                                                                    hasEffectiveReplaceExpression:=EffectiveReplaceExistsExpression,
                                                                                    hasPendingReplaceExpression:=PendingReplaceExistsExpression)) _
            .Replace(LifecycleImageIndexToken, BuildLifecycleImageIndexExpression(EffectiveDeleteExistsExpression, PendingDeleteExistsExpression, EffectiveReplaceExistsExpression, PendingReplaceExistsExpression)) _
            .Replace(LifecycleSelectedImageIndexToken, BuildSelectedImageIndexExpression(EffectiveDeleteExistsExpression, PendingDeleteExistsExpression, EffectiveReplaceExistsExpression, PendingReplaceExistsExpression))
    End Function

    ''' <summary>
    ''' Handles only the two tokens that expand to single numbers. The embedded-word-source value
    ''' equals the one the underlying expression emits for that node kind.
    ''' </summary>
    Public Shared Function ExpandKnownImageIndexTokens(sqlTemplate As String) As String
        If sqlTemplate Is Nothing Then Throw New ArgumentNullException(NameOf(sqlTemplate))
        Return sqlTemplate _
            .Replace(EmbeddedWordSourceImageIndexToken, IndexLiteral(22)) _
            .Replace(RejectedImageIndexToken, ImageIndexLiteral(DossierFileLifecycleState.Rejected))
    End Function

    ''' <summary>
    ''' Maps a lifecycle state to its number through DossierFileStateCatalog and formats it as SQL
    ''' text.
    ''' </summary>
    Private Shared Function ImageIndexLiteral(state As DossierFileLifecycleState) As String
        Return IndexLiteral(DossierFileStateCatalog.GetLifecycleImageIndex(state))
    End Function

    ''' <summary>
    ''' Invariant culture keeps the digits and sign independent of the current thread culture, so
    ''' the generated SQL text does not vary with locale.
    ''' </summary>
    Private Shared Function IndexLiteral(imageIndex As Integer) As String
        Return imageIndex.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Used for rows without a path or document code. If the stored image is in the first list and
    ''' the selected image minus one is in the second list, the result is that selected-minus-one
    ''' number; otherwise the stored image is returned as is. For example, stored 14 with selected 5
    ''' gives 4, while stored 14 with selected 15 stays 14 because 14 is not in the second list.
    ''' </summary>
    Private Shared Function BuildLegacyUnderlyingImageExpression(storedImageExpression As String, selectedImageExpression As String) As String
        Dim selectedIndexes As String = String.Join(",", {10, 14, 16, 42, 44}.Select(Function(index As Integer) IndexLiteral(index)))
        Dim unselectedIndexes As String = String.Join(",", {4, 6, 8, 18, 20, 22, 24, 32, 34, 40}.Select(Function(index As Integer) IndexLiteral(index)))
        Return "CASE WHEN " & storedImageExpression & " IN (" & selectedIndexes & ") AND (" & selectedImageExpression & " - 1) IN (" & unselectedIndexes & ") THEN (" & selectedImageExpression & " - 1) ELSE " & storedImageExpression & " END"
    End Function
End Class
