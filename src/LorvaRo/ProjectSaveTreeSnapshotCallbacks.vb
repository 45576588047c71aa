''' <summary>
''' Callbacks needed to turn the current WinForms tree into a save snapshot.
''' </summary>
Friend NotInheritable Class ProjectSaveTreeSnapshotCallbacks
    ''' <summary>
    ''' Every delegate property starts as Nothing, and this class never checks or sets them, so a
    ''' caller must assign each one it will invoke.
    ''' </summary>
    Public Property ShowFullTreeState As Action

    Public Property StoreFilteredTree As Action

    Public Property RestoreFullTreeFromStoredData As Action

    Public Property MarkNonPdfFiles As Action

    Public Property ClearCheckboxes As Action

    Public Property AssignUniqueNodeIds As Action

    ''' <summary>
    ''' Returns the same IReadOnlyList(Of String) type that RestoreExpansionState accepts and that
    ''' the snapshot result stores as ExpansionState.
    ''' </summary>
    Public Property CaptureExpansionState As Func(Of IReadOnlyList(Of String))

    Public Property UnhighlightNodes As Action

    Public Property ExpandAllNodes As Action

    Public Property ScrollToTop As Action

    Public Property RestoreExpansionState As Action(Of IReadOnlyList(Of String))

    Public Property SetTreeInteractionEnabled As Action(Of Boolean)

    Public Property SnapshotCaptureStarting As Action

    Public Property CaptureTree As Func(Of Boolean, DataTable)

    Public Property NormalizeSnapshot As Action(Of DataTable)

    Public Property Checkpoint As Action

End Class
