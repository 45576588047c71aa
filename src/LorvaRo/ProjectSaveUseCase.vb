''' <summary>
''' Runs one user save from the protected sequence up to the completed session, in the order of
''' ProjectSaveUseCaseStage. Every step writes through one compensation journal; a failure or a
''' cancellation before the session is completed undoes them all.
''' </summary>
Friend NotInheritable Class ProjectSaveUseCase

    ''' <summary>
    ''' All five collaborators are required and fixed at construction; Execute drives them in stage
    ''' order, and the coordinator owns every database step from initialization to session
    ''' completion.
    ''' </summary>
    Private ReadOnly protectedSequencePipeline As IProjectProtectedSequenceSavePipeline
    Private ReadOnly fileSavePipelineFactory As IProjectFileSavePipelineFactory
    Private ReadOnly databasePreparationService As IProjectSaveDatabasePreparationService
    Private ReadOnly coordinator As IProjectSaveCoordinator
    Private ReadOnly auxiliaryFileSavePipeline As IProjectAuxiliaryFileSavePipeline

    Public Sub New(protectedSequencePipeline As IProjectProtectedSequenceSavePipeline,
                   fileSavePipelineFactory As IProjectFileSavePipelineFactory,
                   databasePreparationService As IProjectSaveDatabasePreparationService,
                   coordinator As IProjectSaveCoordinator,
                   auxiliaryFileSavePipeline As IProjectAuxiliaryFileSavePipeline)
        If protectedSequencePipeline Is Nothing Then Throw New ArgumentNullException(NameOf(protectedSequencePipeline))
        If fileSavePipelineFactory Is Nothing Then Throw New ArgumentNullException(NameOf(fileSavePipelineFactory))
        If databasePreparationService Is Nothing Then Throw New ArgumentNullException(NameOf(databasePreparationService))
        If coordinator Is Nothing Then Throw New ArgumentNullException(NameOf(coordinator))
        If auxiliaryFileSavePipeline Is Nothing Then Throw New ArgumentNullException(NameOf(auxiliaryFileSavePipeline))
        Me.protectedSequencePipeline = protectedSequencePipeline
        Me.fileSavePipelineFactory = fileSavePipelineFactory
        Me.databasePreparationService = databasePreparationService
        Me.coordinator = coordinator
        Me.auxiliaryFileSavePipeline = auxiliaryFileSavePipeline
    End Sub

    ''' <summary>
    ''' The coordinator this save runs through; the save completion finishes through it too.
    ''' </summary>
    Public ReadOnly Property SaveCoordinator As IProjectSaveCoordinator
        Get
            Return coordinator
        End Get
    End Property

    ''' <summary>
    ''' Returns Completed with the session, or a Cancelled outcome with the compensation result.
    ''' An exception from any step is rethrown after compensation.
    ''' </summary>
    Public Function Execute(request As ProjectSaveUseCaseRequest,
                            Optional callbacks As ProjectSaveUseCaseCallbacks = Nothing,
                            Optional diagnosticScope As DossierDiagnosticScope = Nothing) As ProjectSaveUseCaseResult
        ' A missing callbacks object is replaced with an empty one, so every later step can use
        ' the null-conditional invoke on single delegates without checking callbacks itself.
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then callbacks = New ProjectSaveUseCaseCallbacks()

        ' These results are declared outside the Using so they survive it for the final result;
        ' each stays Nothing when its stage is skipped or never reached.
        Dim protectedSequenceResult As ProjectProtectedSequenceSaveResult = Nothing
        Dim fileSaveResult As ProjectFileSaveResult = Nothing
        Dim databasePreparationResult As ProjectSaveDatabasePreparationResult = Nothing
        Dim treeSyncResult As ProjectDatabaseTreeSyncResult = Nothing
        Dim completedSession As ProjectSession = Nothing

        ' The journal is disposed on every exit from this block, including the early cancellation
        ' returns and the rethrow, and on those paths only after compensation has run.
        Using journal As New ProjectSaveCompensationJournal()
            Try
                ' The protected sequence stage is optional; when it is skipped, its result stays
                ' Nothing, which later suppresses its history entry and its Committed callback.
                ' Whenever ProtectedSequenceRequest is set, ProtectedSequenceCallbacks is
                ' dereferenced directly, so it must be supplied too.
                If request.ProtectedSequenceRequest IsNot Nothing Then
                    EnterStage(callbacks, ProjectSaveUseCaseStage.SavingProtectedSequence)
                    protectedSequenceResult = protectedSequencePipeline.Execute(request.ProtectedSequenceRequest, request.ProtectedSequenceCallbacks, diagnosticScope:=diagnosticScope, compensationJournal:=journal)
                    ' The registration changed the tree, so the snapshot is refreshed before files
                    ' and database read it.
                    request.ProtectedSequenceCallbacks.RefreshTreeSnapshot?.Invoke(request.Tree)
                End If

                ' Cancellation is recognised in two ways here: the pipeline reports it in its
                ' result, or the caller's flag is set once the files are written.
                If request.FileSaveRequest IsNot Nothing Then
                    EnterStage(callbacks, ProjectSaveUseCaseStage.SavingProjectFiles)
                    fileSaveResult = fileSavePipelineFactory.Execute(request.FileSaveRequest, compensationJournal:=journal, diagnosticScope:=diagnosticScope)
                    If fileSaveResult.Cancelled OrElse IsCancellationRequested(callbacks) Then
                        ' Compensation at this point undoes the file writes and, if it ran, the
                        ' protected sequence step; the database results are passed as Nothing
                        ' because those stages have not started.
                        Return Cancel(ProjectSaveUseCaseOutcome.CancelledWhileSavingFiles, journal, callbacks, fileSaveResult, Nothing, Nothing, protectedSequenceResult)
                    End If
                End If

                ' Database preparation runs on every save, even when both optional stages were
                ' skipped; the checkpoint delegate is handed over so the service can call it
                ' between its own steps.
                EnterStage(callbacks, ProjectSaveUseCaseStage.PreparingDatabase)
                databasePreparationResult = databasePreparationService.Execute(request.DatabasePreparationRequest, journal, callbacks.Checkpoint, diagnosticScope)
                ' DatabasePrepared fires before the coordinator writes anything; its counterpart
                ' DatabasePreparationCommitted fires only after the database is persisted.
                callbacks.DatabasePrepared?.Invoke(databasePreparationResult)

                EnterStage(callbacks, ProjectSaveUseCaseStage.InitializingDatabase)
                ' The caller protects its own copy of the database before the first write to it.
                callbacks.PrepareWorkspaceCompensation?.Invoke(journal, coordinator.DatabasePath)
                ' Initialization comes after the caller has been given the journal and the
                ' database path, and any failure from here on still goes through the Catch and its
                ' compensation.
                coordinator.InitializeDatabase(request.Tree, applicationVersion:=request.ApplicationVersion, diagnosticScope:=diagnosticScope)

                EnterStage(callbacks, ProjectSaveUseCaseStage.SavingMetadata)
                coordinator.SaveMetadata(request.Metadata, diagnosticScope)

                EnterStage(callbacks, ProjectSaveUseCaseStage.SynchronizingDatabaseModel)
                ' AllowDestructiveTreeReduction is passed straight through; this method does not
                ' decide whether rows may be removed.
                treeSyncResult = coordinator.SynchronizeDatabaseModel(request.Tree,
                                                                      request.Sequences,
                                                                      request.PendingReplacementLinkApplier,
                                                                      request.ApplicationVersion,
                                                                      diagnosticScope,
                                                                      request.AllowDestructiveTreeReduction)

                EnterStage(callbacks, ProjectSaveUseCaseStage.SavingServiceData)
                ' The previous count is 0 when synchronization returned nothing or no previous
                ' tree; for example, a first save of a 12-row tree records 0 and 12 in the history
                ' request.
                Dim previousNodeCount = If(treeSyncResult?.PreviousTree Is Nothing, 0, treeSyncResult.PreviousTree.Rows.Count)
                coordinator.WriteSaveHistory(request.HistoryFacts.CreateRequest(previousNodeCount, request.Tree.Rows.Count), diagnosticScope)
                ' A protected sequence history entry is written only when its stage ran and
                ' produced a non-empty event code, and it always follows the general save history.
                If protectedSequenceResult IsNot Nothing AndAlso protectedSequenceResult.HistoryEventCode.Length > 0 Then
                    request.ProtectedSequenceCallbacks.WriteHistory?.Invoke(protectedSequenceResult.HistoryEventCode, protectedSequenceResult.HistoryMessage)
                End If
                ' Log archiving and artifact copying come after the history writes; the artifact
                ' copy receives the journal, so its effects can be compensated with the rest.
                coordinator.ArchiveLogs(diagnosticScope)
                auxiliaryFileSavePipeline.CopyGeneratedArtifacts(request.AuxiliaryFileRequest, request.AuxiliaryFileCallbacks, diagnosticScope, journal)
                ' Without a readiness check the synchronized model counts as the tree being in the
                ' database.
                Dim databaseTreeIsReady = If(callbacks.IsDatabaseTreeReady Is Nothing, treeSyncResult IsNot Nothing, callbacks.IsDatabaseTreeReady.Invoke(coordinator.DatabasePath))
                ' Legacy data is archived using the readiness flag computed above, and the legacy
                ' XML is deleted only after that call returns; both calls receive the journal.
                auxiliaryFileSavePipeline.ArchiveLegacyProjectData(request.AuxiliaryFileRequest, databaseTreeIsReady, diagnosticScope, journal)
                auxiliaryFileSavePipeline.DeleteLegacyProjectXml(request.AuxiliaryFileRequest, diagnosticScope, journal)

                EnterStage(callbacks, ProjectSaveUseCaseStage.PreparingCommit)
                ' The last point where a cancellation is honoured: after it the database is written.
                If IsCancellationRequested(callbacks) Then
                    Return Cancel(ProjectSaveUseCaseOutcome.CancelledBeforeCommit, journal, callbacks, fileSaveResult, databasePreparationResult, treeSyncResult, protectedSequenceResult)
                End If
                ' SaveWorkspaceBuffer runs after the last cancellation check, so a cancelled save
                ' never reaches it.
                callbacks.SaveWorkspaceBuffer?.Invoke(coordinator.DatabasePath)

                EnterStage(callbacks, ProjectSaveUseCaseStage.PersistingDatabase)
                ' Persisting precedes DatabasePreparationCommitted and session completion; a
                ' failure in either still lands in the Catch and triggers compensation.
                coordinator.PersistBeforeSessionCompletion(diagnosticScope)
                callbacks.DatabasePreparationCommitted?.Invoke(databasePreparationResult)

                EnterStage(callbacks, ProjectSaveUseCaseStage.CompletingSession)
                ' completedSession is set only here; every cancelled result carries Nothing in its
                ' place.
                completedSession = coordinator.CompleteSession(diagnosticScope)
            Catch ex As Exception
                ' The failure is recorded before compensation runs, and only its message is
                ' recorded.
                diagnosticScope?.Step("project_save_compensation.before", "Error=" & ex.Message)
                Compensate(journal, callbacks)
                ' The bare Throw rethrows the original exception, with its stack trace, once the
                ' journal has been compensated.
                Throw
            End Try
        End Using
        ' Committed fires outside the Try and after the journal has been disposed, so an exception
        ' from it reaches the caller without any compensation.
        If protectedSequenceResult IsNot Nothing Then request.ProtectedSequenceCallbacks.Committed?.Invoke(protectedSequenceResult)

        ' A completed result carries no compensation result, because nothing was undone.
        Return New ProjectSaveUseCaseResult(ProjectSaveUseCaseOutcome.Completed,
                                            fileSaveResult,
                                            databasePreparationResult,
                                            treeSyncResult,
                                            completedSession,
                                            Nothing,
                                            protectedSequenceResult)
    End Function

    ''' <summary>
    ''' Serves both cancellation points: it compensates first, then reports the outcome with
    ''' whatever results were gathered and never a session.
    ''' </summary>
    Private Shared Function Cancel(outcome As ProjectSaveUseCaseOutcome,
                                   journal As ProjectSaveCompensationJournal,
                                   callbacks As ProjectSaveUseCaseCallbacks,
                                   fileSaveResult As ProjectFileSaveResult,
                                   databasePreparationResult As ProjectSaveDatabasePreparationResult,
                                   treeSyncResult As ProjectDatabaseTreeSyncResult,
                                   protectedSequenceResult As ProjectProtectedSequenceSaveResult) As ProjectSaveUseCaseResult
        Dim compensationResult = Compensate(journal, callbacks)
        Return New ProjectSaveUseCaseResult(outcome,
                                            fileSaveResult,
                                            databasePreparationResult,
                                            treeSyncResult,
                                            Nothing,
                                            compensationResult,
                                            protectedSequenceResult)
    End Function

    ''' <summary>
    ''' CompensationCompleted fires on the cancellation paths and on the failure path alike, with
    ''' the result the journal returns.
    ''' </summary>
    Private Shared Function Compensate(journal As ProjectSaveCompensationJournal, callbacks As ProjectSaveUseCaseCallbacks) As ProjectSaveCompensationResult
        Dim result = journal.Compensate()
        callbacks.CompensationCompleted?.Invoke(result)
        Return result
    End Function

    ''' <summary>
    ''' The checkpoint runs before the stage is announced, so an exception from it aborts the save
    ''' before StageChanged reports the new stage, and the Catch in Execute compensates.
    ''' </summary>
    Friend Shared Sub EnterStage(callbacks As ProjectSaveUseCaseCallbacks, stage As ProjectSaveUseCaseStage)
        callbacks.Checkpoint?.Invoke()
        callbacks.StageChanged?.Invoke(stage)
    End Sub

    ''' <summary>
    ''' With no delegate the caller never cancels; the file pipeline can still report cancellation
    ''' through its own result.
    ''' </summary>
    Private Shared Function IsCancellationRequested(callbacks As ProjectSaveUseCaseCallbacks) As Boolean
        Return callbacks.IsCancellationRequested IsNot Nothing AndAlso callbacks.IsCancellationRequested.Invoke()
    End Function

End Class
