Imports System.IO

''' <summary>
''' Runs the checks and the backup that come before a save writes anything. The decisions come
''' from ProjectSavePreflightService; the prompts, the folder check and the backup itself come
''' from the callbacks.
''' </summary>
Friend NotInheritable Class ProjectSavePreparationUseCase

    Private ReadOnly preflightService As ProjectSavePreflightService

    ''' <summary>
    ''' Nothing gives a new ProjectSavePreflightService.
    ''' </summary>
    Public Sub New(preflightService As ProjectSavePreflightService)
        Me.preflightService = If(preflightService, New ProjectSavePreflightService())
    End Sub

    Public Function EvaluateInitial(request As ProjectSaveInitialPreflightRequest) As ProjectSaveInitialPreflightDecision
        Return preflightService.EvaluateInitial(request)
    End Function

    ''' <summary>
    ''' Checks the path first, then the backup restore: a decision that needs the user asks
    ''' ConfirmBackupRestore, and every restore that may go ahead is then put to
    ''' AuthorizeBackupRestore with the automation flag. The plan is returned in every case.
    ''' </summary>
    Public Function ResolvePrepared(request As ProjectSavePreparedPreflightRequest,
                                    callbacks As ProjectSavePreparationCallbacks) As ProjectSavePreparedResolution
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))
        Dim plan = preflightService.EvaluatePrepared(request)

        If plan.PathDecision = ProjectSavePathPreflightDecision.BlockedBecausePathIsTooLong Then
            Return New ProjectSavePreparedResolution(ProjectSavePreparedResolutionOutcome.PathTooLong, plan)
        End If

        Select Case plan.BackupRestoreDecision
            Case ProjectSaveBackupRestorePreflightDecision.BlockedInAutomation
                Return New ProjectSavePreparedResolution(ProjectSavePreparedResolutionOutcome.BackupRestoreBlockedInAutomation, plan)
            Case ProjectSaveBackupRestorePreflightDecision.RequiresInteractiveConfirmation
                If callbacks.ConfirmBackupRestore Is Nothing OrElse Not callbacks.ConfirmBackupRestore.Invoke() Then
                    Return New ProjectSavePreparedResolution(ProjectSavePreparedResolutionOutcome.BackupRestoreConfirmationDeclined, plan)
                End If
        End Select

        If plan.BackupRestoreDecision <> ProjectSaveBackupRestorePreflightDecision.NotRequested AndAlso
           callbacks.AuthorizeBackupRestore IsNot Nothing AndAlso
           Not callbacks.AuthorizeBackupRestore.Invoke(request.AutomationMode) Then
            Return New ProjectSavePreparedResolution(ProjectSavePreparedResolutionOutcome.BackupRestoreAuthorizationDenied, plan)
        End If

        callbacks.Checkpoint?.Invoke()
        Return New ProjectSavePreparedResolution(ProjectSavePreparedResolutionOutcome.Ready, plan)
    End Function

    ''' <summary>
    ''' Applies the changed-files decision of the prepared plan (a blocked one, or a declined
    ''' confirmation, rejects the save), then requires the target folder to exist.
    ''' </summary>
    Public Function CheckFiles(request As ProjectSaveFilesPreflightRequest,
                               changedFilesDecision As ProjectSaveChangedFilesPreflightDecision,
                               callbacks As ProjectSavePreparationCallbacks) As ProjectSaveFilesPreflightResult
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))

        Select Case changedFilesDecision
            Case ProjectSaveChangedFilesPreflightDecision.BlockedInAutomation
                Return New ProjectSaveFilesPreflightResult(ProjectSaveFilesPreflightOutcome.ChangedFilesRejected, changedFilesDecision)
            Case ProjectSaveChangedFilesPreflightDecision.RequiresInteractiveConfirmation
                If callbacks.ConfirmChangedFiles Is Nothing OrElse Not callbacks.ConfirmChangedFiles.Invoke() Then
                    Return New ProjectSaveFilesPreflightResult(ProjectSaveFilesPreflightOutcome.ChangedFilesRejected, changedFilesDecision)
                End If
        End Select

        Dim targetFolderExists = If(callbacks.TargetFolderExists Is Nothing,
                                    Directory.Exists(request.TargetProjectFolder),
                                    callbacks.TargetFolderExists.Invoke(request.TargetProjectFolder))
        If Not targetFolderExists Then
            Return New ProjectSaveFilesPreflightResult(ProjectSaveFilesPreflightOutcome.TargetFolderMissing, changedFilesDecision)
        End If

        callbacks.Checkpoint?.Invoke()
        Return New ProjectSaveFilesPreflightResult(ProjectSaveFilesPreflightOutcome.Ready, changedFilesDecision)
    End Function

    ''' <summary>
    ''' A partial save or data cut always takes a BeforeActualDataCut backup, and the save stops
    ''' when it fails. Otherwise a BeforeSave backup is taken when every save asks for one and it
    ''' is not skipped; its failure is reported in Message but does not stop the save.
    ''' </summary>
    Public Function PrepareBackup(request As ProjectSaveBackupPreparationRequest,
                                  callbacks As ProjectSavePreparationCallbacks) As ProjectSaveBackupPreparationResult
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))

        Dim backupKind = ProjectSaveBackupKind.None
        If request.PartialSaveOrCut Then
            backupKind = ProjectSaveBackupKind.BeforeActualDataCut
        ElseIf request.CreateBackupBeforeEverySave AndAlso Not request.SkipBackupBeforeSave Then
            backupKind = ProjectSaveBackupKind.BeforeSave
        End If
        If backupKind = ProjectSaveBackupKind.None Then
            Return New ProjectSaveBackupPreparationResult(ProjectSaveBackupPreparationOutcome.Ready, backupKind, False, String.Empty)
        End If
        If callbacks.CreateBackup Is Nothing Then
            Throw New InvalidOperationException("Не задан callback создания резервной копии проекта.")
        End If

        callbacks.BackupStageChanged?.Invoke(backupKind)
        Dim backup = callbacks.CreateBackup.Invoke(backupKind)
        callbacks.Checkpoint?.Invoke()
        If backup IsNot Nothing AndAlso backup.Succeeded Then
            Return New ProjectSaveBackupPreparationResult(ProjectSaveBackupPreparationOutcome.Ready, backupKind, True, String.Empty)
        End If

        Dim message = If(backup?.ErrorMessage, String.Empty)
        If backupKind = ProjectSaveBackupKind.BeforeActualDataCut Then
            Return New ProjectSaveBackupPreparationResult(ProjectSaveBackupPreparationOutcome.RequiredBackupFailed, backupKind, True, message)
        End If
        Return New ProjectSaveBackupPreparationResult(ProjectSaveBackupPreparationOutcome.Ready, backupKind, True, message)
    End Function

End Class
