''' <summary>
''' Works out a node's version number by counting how many replacement links lead back from it
''' through earlier nodes.
''' </summary>
Public NotInheritable Class DossierNodeVersionPolicy
    Private Sub New()
    End Sub
    Public Shared Function ResolveUnsavedVersion(nodeId As String, replacementLinks As IReadOnlyDictionary(Of String, String)) As Integer
        If String.IsNullOrWhiteSpace(nodeId) OrElse replacementLinks Is Nothing Then Return 1
        Dim version = 1
        Dim current = nodeId.Trim()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim previous As String = Nothing
        ' Each step moves from a node to the one it replaced, e.g. links C→B and B→A give version
        ' 3 for "C". Keys match case-insensitively, and the walk ends at a missing or blank link.
        While seen.Add(current)
            previous = Nothing
            If Not replacementLinks.TryGetValue(current, previous) OrElse String.IsNullOrWhiteSpace(previous) Then Exit While
            previous = previous.Trim()
            ' A link back to an id already walked ends the count without adding to it, so a cycle
            ' cannot loop forever.
            If seen.Contains(previous) Then Exit While
            version += 1
            current = previous
        End While
        Return version
    End Function
End Class
