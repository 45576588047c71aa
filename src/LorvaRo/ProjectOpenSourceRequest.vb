''' <summary>
''' Immutable input for resolving where a project is opened from: the project folder, an optional
''' backup identifier, the temporary folder, project identity and path-length settings. The
''' constructor turns each Nothing string into an empty string, so readers can use string members
''' without null checks. The length limit and long-path flag are stored as given, with no range
''' check.
''' </summary>
Friend NotInheritable Class ProjectOpenSourceRequest
    Public ReadOnly Property ProjectFolder As String
    Public ReadOnly Property BackupGuid As String
    Public ReadOnly Property ApplicationTempFolder As String
    Public ReadOnly Property ProjectId As String
    Public ReadOnly Property ProjectDataFileBaseName As String
    Public ReadOnly Property MaximumProjectPathLength As Integer
    Public ReadOnly Property LongPathsEnabled As Boolean

    Public Sub New(projectFolder As String,
                   backupGuid As String,
                   applicationTempFolder As String,
                   projectId As String,
                   projectDataFileBaseName As String,
                   maximumProjectPathLength As Integer,
                   longPathsEnabled As Boolean)
        Me.ProjectFolder = If(projectFolder, String.Empty)
        Me.BackupGuid = If(backupGuid, String.Empty)
        Me.ApplicationTempFolder = If(applicationTempFolder, String.Empty)
        Me.ProjectId = If(projectId, String.Empty)
        Me.ProjectDataFileBaseName = If(projectDataFileBaseName, String.Empty)
        Me.MaximumProjectPathLength = maximumProjectPathLength
        Me.LongPathsEnabled = longPathsEnabled
    End Sub
End Class
