''' <summary>
''' Normalizes dropped file paths before direct processing.
''' </summary>
Public NotInheritable Class FileDropPathPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Removes empty and duplicate dropped paths while preserving drop order.
    ''' </summary>
    Public Shared Function Normalize(value As Object) As String()
        ' Any value that is not a String array, including Nothing, yields an empty array.
        Dim droppedPaths = TryCast(value, String())
        If droppedPaths Is Nothing OrElse droppedPaths.Length = 0 Then Return Array.Empty(Of String)()

        Dim result As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item In droppedPaths
            Dim path = If(item, "").Trim()
            ' Null items count as empty. Duplicates are compared after trimming and without regard
            ' to case, and the first one is kept: {" a.xml", "A.XML"} gives {"a.xml"}.
            If path = "" OrElse Not seen.Add(path) Then Continue For
            result.Add(path)
        Next

        Return result.ToArray()
    End Function
End Class
