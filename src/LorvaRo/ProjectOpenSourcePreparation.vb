''' <summary>
''' Collects the folders, backup details and file paths resolved for opening a project. Every string
''' property starts empty rather than Nothing. The preparation counts as accepted only while Failure
''' equals ProjectOpenSourceFailure.None, so setting any other failure value rejects it.
''' </summary>
Friend NotInheritable Class ProjectOpenSourcePreparation
    Public Property Failure As ProjectOpenSourceFailure
    Public Property OriginalProjectFolder As String = String.Empty
    Public Property ProjectFolder As String = String.Empty
    Public Property LoadingBackupVersion As Boolean
    Public Property BackupGuid As String = String.Empty
    Public Property BackupArchivePath As String = String.Empty
    Public Property TemporaryRootFolder As String = String.Empty
    Public Property TemporaryBackupFolder As String = String.Empty
    Public Property ProjectTreeXmlPath As String = String.Empty
    Public Property ProjectDataXmlPath As String = String.Empty
    Public Property DatabasePath As String = String.Empty
    Public Property PropertiesPath As String = String.Empty

    Public ReadOnly Property Accepted As Boolean
        Get
            Return Failure = ProjectOpenSourceFailure.None
        End Get
    End Property
End Class
