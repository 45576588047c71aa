' Decides whether an existing destination file should block writing a file there. Both paths are
' expanded to full form and compared without regard to case, so a destination that is the source
' itself is not a conflict.
Imports System
Imports System.IO

Public NotInheritable Class DossierFileHashUpdatePolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Blank input, or a path that GetFullPath rejects, gives False instead of an exception. Only
    ''' path text is compared.
    ''' </summary>
    Public Shared Function PathsReferToSameFile(sourcePath As String, destinationPath As String) As Boolean
        If String.IsNullOrWhiteSpace(sourcePath) OrElse String.IsNullOrWhiteSpace(destinationPath) Then Return False
        Try
            Dim sourceFull As String = Path.GetFullPath(sourcePath)
            Dim destinationFull As String = Path.GetFullPath(destinationPath)
            Return String.Equals(sourceFull, destinationFull, StringComparison.OrdinalIgnoreCase)
        Catch pathException As Exception When TypeOf pathException Is ArgumentException OrElse TypeOf pathException Is NotSupportedException OrElse TypeOf pathException Is PathTooLongException
            Return False
        End Try
    End Function

    Public Shared Function ExistingDestinationIsConflict(sourcePath As String,
                                                         destinationPath As String,
                                                         destinationExists As Boolean) As Boolean
        ' A missing destination is never a conflict.
        Return destinationExists AndAlso Not PathsReferToSameFile(sourcePath, destinationPath)
    End Function
End Class
