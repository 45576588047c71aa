''' <summary>
''' Recognises the drag payload by exact, case-sensitive match and turns a drop target's id text
''' into a Guid only when the target's section status is the one required.
''' </summary>
Public NotInheritable Class DossierNodeLinkDropPolicy
    Public Const DragPayload As String = "ChooseNodeId"
    Private Sub New()
    End Sub
    Public Shared Function IsDragPayload(value As Object) As Boolean
        Return String.Equals(TryCast(value, String), DragPayload, StringComparison.Ordinal)
    End Function
    Public Shared Function TryResolveTargetNodeId(nodeIdText As String, targetIsSection As Boolean, requireSection As Boolean, ByRef nodeId As Guid) As Boolean
        nodeId = Guid.Empty
        ' A mismatch returns False and leaves nodeId as Guid.Empty, as does id text that does not
        ' parse.
        If targetIsSection <> requireSection Then Return False
        Return Guid.TryParse(nodeIdText, nodeId)
    End Function
End Class
