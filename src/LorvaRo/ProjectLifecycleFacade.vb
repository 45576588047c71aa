''' <summary>
''' Stateless entry point that wires the concrete open and save pipelines together.
''' </summary>
Friend NotInheritable Class ProjectLifecycleFacade

    ''' <summary>
    ''' The constructor is private, so no instance can be made and every member is called through
    ''' the class as a Shared function.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds an open pipeline from the legacy file paths and the optional database inputs,
    ''' then runs Prepare.
    ''' </summary>
    Public Shared Function PrepareOpen(ByVal context As ProjectContext,
                                       ByVal legacyDataXmlPath As String,
                                       ByVal legacyTreeXmlPath As String,
                                       ByVal legacyPropertiesPath As String,
                                       ByVal legacyMetadataReader As Func(Of String, ProjectMetadataRecord),
                                       Optional ByVal databaseTreeReader As Func(Of String, DataTable) = Nothing,
                                       Optional ByVal diagnosticScope As DossierDiagnosticScope = Nothing,
                                       Optional ByVal databaseWorkspace As ProjectDatabaseWorkspace = Nothing) As ProjectOpenPreparation

        ' A new open pipeline is built on every call. The legacy paths, the workspace and the tree
        ' reader go into its constructor, while the metadata reader and the diagnostic scope are
        ' held back for Prepare; optional arguments that were not supplied are passed on as
        ' Nothing.
        Dim pipeline As New ProjectOpenPipeline(context,
                                                legacyDataXmlPath,
                                                legacyTreeXmlPath,
                                                legacyPropertiesPath,
                                                databaseWorkspace,
                                                databaseTreeReader)

        ' The facade keeps no reference to the pipeline, so two calls with the same inputs prepare
        ' the project twice, independently.
        Return pipeline.Prepare(legacyMetadataReader, diagnosticScope)

    End Function

    ''' <summary>
    ''' The arguments are passed through unchanged and in the same order.
    ''' </summary>
    Public Shared Function PersistDatabase(ByVal workspace As ProjectDatabaseWorkspace,
                                           ByVal expectedDatabasePath As String,
                                           ByVal destinationPath As String,
                                           Optional ByVal operationContext As DossierOperationContext = Nothing) As Boolean
        ' The Boolean comes straight from ProjectWorkspacePersistenceService.Persist. The facade
        ' adds no check, retry or logging of its own.
        Return ProjectWorkspacePersistenceService.Persist(workspace, expectedDatabasePath, destinationPath, operationContext)
    End Function

    Public Shared Function CreateSavePreparationUseCase() As ProjectSavePreparationUseCase
        ' Created with a Nothing dependency.
        Return New ProjectSavePreparationUseCase(Nothing)
    End Function

    ''' <summary>
    ''' A fresh use case is returned on every call, so no state is shared between saves through this
    ''' facade.
    ''' </summary>
    Public Shared Function CreateSaveTreeSnapshotUseCase() As ProjectSaveTreeSnapshotUseCase
        Return New ProjectSaveTreeSnapshotUseCase()
    End Function

    ''' <summary>
    ''' Like the snapshot use case, this builds a new instance per call with no arguments.
    ''' </summary>
    Public Shared Function CreateSaveOutcomeUseCase() As ProjectSaveOutcomeUseCase
        Return New ProjectSaveOutcomeUseCase()
    End Function

    ''' <summary>
    ''' The coordinator is bound to expectedSession at construction, together with the target
    ''' folder, the database path, the database pipeline and the callbacks.
    ''' </summary>
    Public Shared Function CreateSaveCoordinator(ByVal expectedSession As ProjectSession,
                                                 ByVal targetProjectFolder As String,
                                                 ByVal targetDatabasePath As String,
                                                 ByVal databasePipeline As IProjectDatabaseSavePipeline,
                                                 ByVal callbacks As ProjectSaveCallbacks) As ProjectSaveCoordinator
        ' The parameters are handed over in their declared order. Changing the order here would
        ' mix up the two string paths without any compile error.
        Return New ProjectSaveCoordinator(expectedSession,
                                          targetProjectFolder,
                                          targetDatabasePath,
                                          databasePipeline,
                                          callbacks)
    End Function

    ''' <summary>
    ''' The same prepareFileSystemPath delegate goes to the protected sequence, database
    ''' preparation and auxiliary pipelines, so all three resolve paths the same way. Each call
    ''' builds its own coordinator, owned by the returned use case.
    ''' </summary>
    Public Shared Function CreateSaveUseCase(ByVal expectedSession As ProjectSession,
                                             ByVal targetProjectFolder As String,
                                             ByVal targetDatabasePath As String,
                                             ByVal databasePipeline As IProjectDatabaseSavePipeline,
                                             ByVal saveCallbacks As ProjectSaveCallbacks,
                                             ByVal prepareFileSystemPath As Func(Of String, String),
                                             ByVal saveOwnedDatabase As Func(Of String, String, Boolean)) As ProjectSaveUseCase
        ' The coordinator goes through CreateSaveCoordinator, so a direct coordinator and one
        ' owned by a use case are built the same way.
        Dim coordinator As ProjectSaveCoordinator = CreateSaveCoordinator(expectedSession,
                                                                          targetProjectFolder,
                                                                          targetDatabasePath,
                                                                          databasePipeline,
                                                                          saveCallbacks)

        ' saveOwnedDatabase reaches only the database preparation service. The file-save factory
        ' takes no arguments, so the tree and folders for each file pass must come from the use
        ' case later.
        Return New ProjectSaveUseCase(New ProjectProtectedSequenceSavePipeline(prepareFileSystemPath),
                                      New ProjectFileSavePipelineFactory(),
                                      New ProjectSaveDatabasePreparationService(prepareFileSystemPath, saveOwnedDatabase),
                                      coordinator,
                                      New ProjectAuxiliaryFileSavePipeline(prepareFileSystemPath))
    End Function

    ''' <summary>
    ''' Finishes a save made by the given use case, through that save's own coordinator, so the
    ''' final persist follows its completed session.
    ''' </summary>
    Public Shared Function CreateSaveCompletionCoordinator(ByVal saveUseCase As ProjectSaveUseCase) As ProjectSaveCompletionCoordinator
        ' Reads the coordinator from the given use case, so a Nothing saveUseCase throws a
        ' NullReferenceException here.
        Return New ProjectSaveCompletionCoordinator(saveUseCase.SaveCoordinator)
    End Function

End Class
