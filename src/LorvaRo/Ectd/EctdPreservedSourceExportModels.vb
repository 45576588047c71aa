' Data holders for exporting a preserved source to a folder or as a zip. The request carries the
' project folder, destination, mode and an integrity flag. The result reports paths, the operation
' ID, file and directory counts, total bytes and the completion time.
Namespace Ectd
Public Enum EctdPreservedSourceExportMode
    Folder
    Zip
End Enum


Public NotInheritable Class EctdPreservedSourceExportRequest
    Public Property ProjectFolder As String = String.Empty
    Public Property DestinationPath As String = String.Empty
    Public Property Mode As EctdPreservedSourceExportMode = EctdPreservedSourceExportMode.Folder
    ''' <summary>
    ''' The default is True, so integrity is required unless the caller sets this to False.
    ''' </summary>
    Public Property RequireValidIntegrity As Boolean = True
End Class


Public NotInheritable Class EctdPreservedSourceExportResult
    Public Property ProjectFolder As String = String.Empty
    Public Property PreservedSourcePath As String = String.Empty
    Public Property DestinationPath As String = String.Empty
    ''' <summary>
    ''' Without an initialiser this defaults to Folder, the enum's first member (value 0).
    ''' </summary>
    Public Property Mode As EctdPreservedSourceExportMode
    Public Property OperationId As String = String.Empty
    Public Property FileCount As Integer
    Public Property DirectoryCount As Integer
    Public Property TotalBytes As Long
    Public Property CompletedAtUtc As DateTimeOffset
End Class
End Namespace
