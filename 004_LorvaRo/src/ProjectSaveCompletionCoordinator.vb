''' <summary>
''' A post-save plan request is required, and the constructor throws without one.
''' </summary>
Friend NotInheritable Class ProjectSaveCompletionRequest
    Public Sub New(postSavePlanRequest As ProjectPostSavePlanRequest,
                   exportHtml As Boolean)
        If postSavePlanRequest Is Nothing Then Throw New ArgumentNullException(NameOf(postSavePlanRequest))
        Me.PostSavePlanRequest = postSavePlanRequest
        Me.ExportHtml = exportHtml
    End Sub

    Public ReadOnly Property PostSavePlanRequest As ProjectPostSavePlanRequest
    Public ReadOnly Property ExportHtml As Boolean
End Class

Friend NotInheritable Class ProjectSaveCompletionCallbacks
    Public Property RunFullReload As Action(Of ProjectContext, ProjectPostSavePlan)
    Public Property RunFastRefresh As Action(Of ProjectContext, ProjectPostSavePlan)
    Public Property ExportHtml As Action
    Public Property SaveProjectMarker As Action(Of ProjectContext)
End Class

''' <summary>
''' The plan and target context are required. HtmlExportFailure is optional, so an export error
''' can be carried next to HtmlExported.
''' </summary>
Friend NotInheritable Class ProjectSaveCompletionResult
    Public Sub New(postSavePlan As ProjectPostSavePlan,
                   targetContext As ProjectContext,
                   htmlExported As Boolean,
                   Optional htmlExportFailure As Exception = Nothing)
        If postSavePlan Is Nothing Then Throw New ArgumentNullException(NameOf(postSavePlan))
        If targetContext Is Nothing Then Throw New ArgumentNullException(NameOf(targetContext))
        Me.PostSavePlan = postSavePlan
        Me.TargetContext = targetContext
        Me.HtmlExported = htmlExported
        Me.HtmlExportFailure = htmlExportFailure
        ' This constructor is the only place it is set, so it is True on every instance.
        Me.FinalDatabasePersisted = True
    End Sub

    Public ReadOnly Property PostSavePlan As ProjectPostSavePlan
    Public ReadOnly Property TargetContext As ProjectContext
    Public ReadOnly Property HtmlExported As Boolean
    Public ReadOnly Property HtmlExportFailure As Exception
    Public ReadOnly Property FinalDatabasePersisted As Boolean
End Class
