''' <summary>
''' Descriptor used for snapshot capture of selected nodes or the full tree.
''' </summary>
Friend NotInheritable Class ProjectSaveTreeSnapshotRequest
    ''' <summary>
    ''' Fixed at construction, so one request cannot switch between selected nodes and the full
    ''' tree.
    ''' </summary>
    Public ReadOnly Property SelectedNodesOnly As Boolean

    Public Sub New(selectedNodesOnly As Boolean)
        Me.SelectedNodesOnly = selectedNodesOnly
    End Sub

End Class
