''' <summary>
''' Brings the tree view into its full, unfiltered state and captures the DataTable a save works
''' on. The view itself is reached only through the callbacks.
''' </summary>
Friend NotInheritable Class ProjectSaveTreeSnapshotUseCase

    ''' <summary>
    ''' A filtered view is stored first and the full tree rebuilt from the stored data; otherwise
    ''' the full tree state is shown. Then non-PDF files are marked and node ids made unique.
    ''' </summary>
    Public Sub PrepareTreeView(request As ProjectSaveTreeViewPreparationRequest,
                               callbacks As ProjectSaveTreeSnapshotCallbacks)
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))

        If request.HasActiveFilter Then
            callbacks.StoreFilteredTree?.Invoke()
            callbacks.RestoreFullTreeFromStoredData?.Invoke()
        Else
            callbacks.ShowFullTreeState?.Invoke()
        End If
        callbacks.Checkpoint?.Invoke()
        callbacks.MarkNonPdfFiles?.Invoke()
        callbacks.AssignUniqueNodeIds?.Invoke()
        callbacks.Checkpoint?.Invoke()
    End Sub

    ''' <summary>
    ''' Locks the tree, remembers its expansion, expands every node and captures the snapshot.
    ''' The tree stays locked for the save; on failure it is unlocked and its expansion restored
    ''' here.
    ''' </summary>
    Public Function Capture(request As ProjectSaveTreeSnapshotRequest,
                            callbacks As ProjectSaveTreeSnapshotCallbacks) As ProjectSaveTreeSnapshotResult
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))
        If callbacks.CaptureTree Is Nothing Then Throw New InvalidOperationException("Не задан callback снимка дерева проекта.")

        callbacks.SetTreeInteractionEnabled?.Invoke(False)
        Dim expansionState As IReadOnlyList(Of String) = If(callbacks.CaptureExpansionState?.Invoke(), Array.Empty(Of String)())
        Try
            callbacks.UnhighlightNodes?.Invoke()
            ' Check boxes mark a selection; a full snapshot must not carry them.
            If Not request.SelectedNodesOnly Then callbacks.ClearCheckboxes?.Invoke()
            callbacks.ExpandAllNodes?.Invoke()
            callbacks.ScrollToTop?.Invoke()
            callbacks.Checkpoint?.Invoke()

            callbacks.SnapshotCaptureStarting?.Invoke()
            Dim tree = callbacks.CaptureTree.Invoke(request.SelectedNodesOnly)
            If tree Is Nothing Then Throw New InvalidOperationException("Снимок дерева проекта не получен.")
            callbacks.NormalizeSnapshot?.Invoke(tree)
            callbacks.Checkpoint?.Invoke()
            Return New ProjectSaveTreeSnapshotResult(tree, request.SelectedNodesOnly, expansionState)
        Catch
            callbacks.RestoreExpansionState?.Invoke(expansionState)
            callbacks.SetTreeInteractionEnabled?.Invoke(True)
            Throw
        End Try
    End Function

End Class
