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

''' <summary>
''' Finishes a save after CompleteSession, in the order of ProjectSaveUseCaseStage: the full reload
''' or the fast refresh chosen by the post-save plan, the HTML export, the project marker and the
''' final persist of the database.
''' </summary>
Friend NotInheritable Class ProjectSaveCompletionCoordinator

    Private ReadOnly saveCoordinator As IProjectSaveCoordinator

    ''' <summary>
    ''' Takes the coordinator that ran the save, because PersistFinal is allowed only after its own
    ''' CompleteSession.
    ''' </summary>
    Public Sub New(saveCoordinator As IProjectSaveCoordinator)
        If saveCoordinator Is Nothing Then Throw New ArgumentNullException(NameOf(saveCoordinator))
        Me.saveCoordinator = saveCoordinator
    End Sub

    ''' <summary>
    ''' Stages are reported through the callbacks given to the save. A failed HTML export is
    ''' returned in the result and the save goes on; an exception from any other step is not
    ''' caught.
    ''' </summary>
    Public Function Execute(request As ProjectSaveCompletionRequest,
                            callbacks As ProjectSaveCompletionCallbacks,
                            Optional saveCallbacks As ProjectSaveUseCaseCallbacks = Nothing,
                            Optional diagnosticScope As DossierDiagnosticScope = Nothing) As ProjectSaveCompletionResult
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))
        If saveCallbacks Is Nothing Then saveCallbacks = New ProjectSaveUseCaseCallbacks()

        Dim plan = New ProjectPostSavePlanService().CreatePlan(request.PostSavePlanRequest)
        Dim targetContext = saveCoordinator.TargetContext
        If plan.RunFullReload Then
            ProjectSaveUseCase.EnterStage(saveCallbacks, ProjectSaveUseCaseStage.ReloadingProject)
            callbacks.RunFullReload?.Invoke(targetContext, plan)
        Else
            ProjectSaveUseCase.EnterStage(saveCallbacks, ProjectSaveUseCaseStage.RefreshingInterface)
            callbacks.RunFastRefresh?.Invoke(targetContext, plan)
        End If

        Dim htmlExported = False
        Dim htmlExportFailure As Exception = Nothing
        If request.ExportHtml Then
            ProjectSaveUseCase.EnterStage(saveCallbacks, ProjectSaveUseCaseStage.ExportingHtml)
            Try
                callbacks.ExportHtml?.Invoke()
                htmlExported = True
            Catch ex As Exception
                htmlExportFailure = ex
            End Try
        End If

        ProjectSaveUseCase.EnterStage(saveCallbacks, ProjectSaveUseCaseStage.SavingProjectMarker)
        callbacks.SaveProjectMarker?.Invoke(targetContext)

        ProjectSaveUseCase.EnterStage(saveCallbacks, ProjectSaveUseCaseStage.FinalizingDatabase)
        saveCoordinator.PersistFinal(diagnosticScope)

        Return New ProjectSaveCompletionResult(plan, targetContext, htmlExported, htmlExportFailure)
    End Function

End Class
