''' <summary>
''' Holds three delegates: one takes a history event, one takes two strings and a diagnostic scope,
''' and one builds and returns a session from a session, context, metadata record and scope.
''' </summary>
Friend NotInheritable Class ProjectSaveCallbacks
    Public Property WriteHistory As Action(Of ProjectSaveHistoryEvent)
    Public Property ArchiveLogs As Action(Of String, String, DossierDiagnosticScope)
    Public Property CompleteSession As Func(Of ProjectSession, ProjectContext, ProjectMetadataRecord, DossierDiagnosticScope, ProjectSession)
End Class
