''' <summary>
''' Completed project-save tree snapshot together with its request.
''' </summary>
Friend NotInheritable Class ProjectSaveTreeSnapshotResult
    Public ReadOnly Property Tree As DataTable

    Public ReadOnly Property SelectedNodesOnly As Boolean

    Public ReadOnly Property ExpansionState As IReadOnlyList(Of String)

    Public Sub New(tree As DataTable,
                   selectedNodesOnly As Boolean,
                   expansionState As IReadOnlyList(Of String))
        ' Both checks run before any assignment, so bad input throws before any field is set.
        If tree Is Nothing Then
            Throw New ArgumentNullException(NameOf(tree))
        End If
        If expansionState Is Nothing Then
            Throw New ArgumentNullException(NameOf(expansionState))
        End If

        Me.Tree = tree
        Me.SelectedNodesOnly = selectedNodesOnly
        ' Copies into a fresh read-only array, so strings a caller adds to its list afterwards
        ' never appear here; Tree, by contrast, keeps the caller's DataTable reference.
        Me.ExpansionState = Array.AsReadOnly(New List(Of String)(expansionState).ToArray)
    End Sub

End Class
