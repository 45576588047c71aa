''' <summary>
''' Defines the readable name used for a concrete dossier-file replacement.
''' </summary>
Public NotInheritable Class DossierReplacementFileNamePolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Resolves the readable name to persist for a replacement operation.
    ''' </summary>
    Public Shared Function ResolveReadableName(sourcePath As String,
                                               requestedReadableName As String,
                                               operation As String,
                                               preserveSourceFileName As Boolean,
                                               useReadableNameObligate As Boolean) As String
        ' The source file name is used only for replace operations that preserve source names
        ' without an obligatory readable name. Otherwise the requested name stands.
        If Not preserveSourceFileName OrElse useReadableNameObligate OrElse
           Not String.Equals(operation, "replace", StringComparison.OrdinalIgnoreCase) Then
            Return requestedReadableName
        End If

        Dim sourceReadableName = IO.Path.GetFileNameWithoutExtension(sourcePath)
        ' A path that yields no name keeps the requested name. Only the last extension is dropped:
        ' "a.tar.gz" gives "a.tar".
        If String.IsNullOrWhiteSpace(sourceReadableName) Then Return requestedReadableName
        Return sourceReadableName
    End Function
End Class
