''' <summary>
''' Публично сохраняет или переносит проектную базу-владелец на указанный путь.
''' </summary>
Public NotInheritable Class ProjectWorkspacePersistenceService
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Сохраняет промежуточные изменения проектной базы в документ пользователя и проверяет результат.
    ''' </summary>
    Public Shared Function Persist(workspace As ProjectDatabaseWorkspace,
                                   expectedDatabasePath As String,
                                   destinationPath As String,
                                   Optional operationContext As DossierOperationContext = Nothing) As Boolean
        If workspace Is Nothing Then Throw New ArgumentNullException(NameOf(workspace))
        If String.IsNullOrWhiteSpace(expectedDatabasePath) Then Throw New ArgumentException("Путь базы-владельца не может быть пустым.", NameOf(expectedDatabasePath))
        If String.IsNullOrWhiteSpace(destinationPath) Then Throw New ArgumentException("Путь назначения не может быть пустым.", NameOf(destinationPath))

        ' Cancellation is checked here once, before anything is written.
        operationContext?.ThrowIfCancellationRequested()
        operationContext?.Report("project-database.persist.start", 0L, 0L, String.Empty)
        ' Success is judged by the published save counter rising across Save, so a call that
        ' publishes nothing returns False instead of failing.
        Dim publishedBefore = workspace.PublishedSaveCount
        workspace.Save(expectedDatabasePath, destinationPath)
        ' The file at the full destination path is verified whether or not the counter changed.
        ProjectDatabaseWorkspace.VerifyDatabaseFile(System.IO.Path.GetFullPath(destinationPath))
        Dim persisted = workspace.PublishedSaveCount > publishedBefore
        ' The completion report carries "persisted" or "unchanged" as its text, matching the
        ' return value.
        operationContext?.Report("project-database.persist.complete", 0L, 0L, If(persisted, "persisted", "unchanged"))
        Return persisted
    End Function

End Class
