''' <summary>
''' Immutable request and result objects, plus two mutable holders of callbacks, that carry data
''' into and out of the project save steps: preparation, file preflight, backup, and the final
''' success or failure presentation. The constructors turn Nothing strings into empty strings, so
''' consumers can read the text without null checks. The two backup results that carry a message
''' also trim its whitespace. Each result type exposes IsReady, which compares Outcome with its
''' Ready member, so callers can branch on one flag and still read the detailed outcome. The
''' callback holders keep delegates that stay Nothing until a caller assigns them.
''' </summary>
Friend NotInheritable Class ProjectSaveSuccessPresentationRequest
    Public Sub New(reportText As String, reportHasErrors As Boolean, automationMode As Boolean, showSuccessfulReport As Boolean, completionMessage As String, targetProjectFolder As String)
        ' A Nothing report text becomes empty, so a presenter can test or show ReportText
        ' directly. CompletionMessage and TargetProjectFolder below are treated the same way.
        Me.ReportText = If(reportText, String.Empty)
        Me.ReportHasErrors = reportHasErrors
        Me.AutomationMode = automationMode
        Me.ShowSuccessfulReport = showSuccessfulReport
        Me.CompletionMessage = If(completionMessage, String.Empty)
        Me.TargetProjectFolder = If(targetProjectFolder, String.Empty)
    End Sub

    Public ReadOnly Property ReportText As String
    Public ReadOnly Property ReportHasErrors As Boolean
    Public ReadOnly Property AutomationMode As Boolean
    Public ReadOnly Property ShowSuccessfulReport As Boolean
    Public ReadOnly Property CompletionMessage As String
    Public ReadOnly Property TargetProjectFolder As String
End Class

''' <summary>
''' Unlike the success request, this carries no completion message or target folder; it requires the
''' exception that ended the save instead.
''' </summary>
Friend NotInheritable Class ProjectSaveFailurePresentationRequest
    Public Sub New(reportText As String, reportHasErrors As Boolean, automationMode As Boolean, failure As Exception)
        ' A request without an exception is rejected here, so Failure is never Nothing on a
        ' constructed instance.
        If failure Is Nothing Then
            Throw New ArgumentNullException(NameOf(failure))
        End If

        Me.ReportText = If(reportText, String.Empty)
        Me.ReportHasErrors = reportHasErrors
        Me.AutomationMode = automationMode
        Me.Failure = failure
    End Sub

    Public ReadOnly Property ReportText As String
    Public ReadOnly Property ReportHasErrors As Boolean
    Public ReadOnly Property AutomationMode As Boolean
    Public ReadOnly Property Failure As Exception
End Class

''' <summary>
''' Every property is a settable delegate that starts as Nothing, and nothing in this class supplies
''' defaults. Code invoking a callback must make sure it was assigned.
''' </summary>
Friend NotInheritable Class ProjectSaveOutcomeCallbacks
    Public Property ShowReport As Action(Of String, Boolean)
    Public Property FinalizeAutomation As Action(Of Boolean, String, String)
    Public Property AddAutomationError As Action(Of String)
    Public Property ShowFailure As Action(Of Exception, String)
    Public Property ClearProgress As Action
    Public Property SetFormEnabled As Action(Of Boolean)
    Public Property SetTreeEnabled As Action(Of Boolean)
    Public Property SetPreventClose As Action(Of Boolean)
    Public Property SetSaveReminderShown As Action(Of Boolean)
    ''' <summary>
    ''' This is the only callback in the class that returns a value: a Boolean from its Func.
    ''' </summary>
    Public Property RestoreOriginalView As Func(Of Boolean)
    Public Property RestoreExpansion As Action
    Public Property RestoreModifiedTreeView As Action
    Public Property AddRecentProject As Action(Of String)
    Public Property Checkpoint As Action
End Class

Friend NotInheritable Class ProjectSavePreparedResolution
    Public Sub New(outcome As ProjectSavePreparedResolutionOutcome, plan As ProjectSavePreparedPreflightPlan)
        ' Plan is required whatever the Outcome is, so a resolution always carries a preflight
        ' plan, even when it is not ready.
        If plan Is Nothing Then
            Throw New ArgumentNullException(NameOf(plan))
        End If

        Me.Outcome = outcome
        Me.Plan = plan
    End Sub

    Public ReadOnly Property Outcome As ProjectSavePreparedResolutionOutcome
    Public ReadOnly Property Plan As ProjectSavePreparedPreflightPlan
    Public ReadOnly Property IsReady As Boolean
        Get
            ' IsReady is true only for the Ready outcome; every other outcome value reads as not
            ' ready.
            Return Outcome = ProjectSavePreparedResolutionOutcome.Ready
        End Get
    End Property
End Class

Friend NotInheritable Class ProjectSaveFilesPreflightRequest
    Public Sub New(targetProjectFolder As String)
        Me.TargetProjectFolder = If(targetProjectFolder, String.Empty)
    End Sub

    Public ReadOnly Property TargetProjectFolder As String
End Class

Friend NotInheritable Class ProjectSaveFilesPreflightResult
    Public Sub New(outcome As ProjectSaveFilesPreflightOutcome, changedFilesDecision As ProjectSaveChangedFilesPreflightDecision)
        Me.Outcome = outcome
        Me.ChangedFilesDecision = changedFilesDecision
    End Sub

    Public ReadOnly Property Outcome As ProjectSaveFilesPreflightOutcome
    Public ReadOnly Property ChangedFilesDecision As ProjectSaveChangedFilesPreflightDecision
    ''' <summary>
    ''' This uses the same readiness rule as the prepared resolution: only Outcome decides, and
    ''' ChangedFilesDecision plays no part.
    ''' </summary>
    Public ReadOnly Property IsReady As Boolean
        Get
            Return Outcome = ProjectSaveFilesPreflightOutcome.Ready
        End Get
    End Property
End Class

Friend NotInheritable Class ProjectSaveBackupPreparationRequest
    ''' <summary>
    ''' The three flags are stored independently, and the constructor enforces no relation between
    ''' them.
    ''' </summary>
    Public Sub New(targetProjectFolder As String, partialSaveOrCut As Boolean, skipBackupBeforeSave As Boolean, createBackupBeforeEverySave As Boolean)
        Me.TargetProjectFolder = If(targetProjectFolder, String.Empty)
        Me.PartialSaveOrCut = partialSaveOrCut
        Me.SkipBackupBeforeSave = skipBackupBeforeSave
        Me.CreateBackupBeforeEverySave = createBackupBeforeEverySave
    End Sub

    Public ReadOnly Property TargetProjectFolder As String
    Public ReadOnly Property PartialSaveOrCut As Boolean
    Public ReadOnly Property SkipBackupBeforeSave As Boolean
    Public ReadOnly Property CreateBackupBeforeEverySave As Boolean
End Class

Friend NotInheritable Class ProjectSaveBackupOperationResult
    Public Sub New(succeeded As Boolean, errorMessage As String)
        Me.Succeeded = succeeded
        ' For example, "  disk full " becomes "disk full" and Nothing becomes empty. An empty
        ' ErrorMessage therefore means no text or only whitespace was given.
        Me.ErrorMessage = If(errorMessage, String.Empty).Trim()
    End Sub

    Public ReadOnly Property Succeeded As Boolean
    Public ReadOnly Property ErrorMessage As String
End Class

Friend NotInheritable Class ProjectSaveBackupPreparationResult
    Public Sub New(outcome As ProjectSaveBackupPreparationOutcome, backupKind As ProjectSaveBackupKind, backupAttempted As Boolean, message As String)
        Me.Outcome = outcome
        Me.BackupKind = backupKind
        ' BackupAttempted is recorded apart from Outcome, so a result can say whether a backup was
        ' tried regardless of whether preparation ended Ready.
        Me.BackupAttempted = backupAttempted
        ' The message is trimmed in the same way as ErrorMessage in the backup operation result,
        ' and Nothing becomes empty.
        Me.Message = If(message, String.Empty).Trim()
    End Sub

    Public ReadOnly Property Outcome As ProjectSaveBackupPreparationOutcome
    Public ReadOnly Property BackupKind As ProjectSaveBackupKind
    Public ReadOnly Property BackupAttempted As Boolean
    Public ReadOnly Property Message As String
    Public ReadOnly Property IsReady As Boolean
        Get
            Return Outcome = ProjectSaveBackupPreparationOutcome.Ready
        End Get
    End Property
End Class

''' <summary>
''' Five members are Func delegates that return values to whoever invokes them. Four of them return
''' a Boolean, and CreateBackup returns a backup operation result for the given backup kind. All
''' members stay Nothing until assigned.
''' </summary>
Friend NotInheritable Class ProjectSavePreparationCallbacks
    Public Property ConfirmBackupRestore As Func(Of Boolean)
    Public Property AuthorizeBackupRestore As Func(Of Boolean, Boolean)
    Public Property ConfirmChangedFiles As Func(Of Boolean)
    Public Property TargetFolderExists As Func(Of String, Boolean)
    Public Property BackupStageChanged As Action(Of ProjectSaveBackupKind)
    Public Property CreateBackup As Func(Of ProjectSaveBackupKind, ProjectSaveBackupOperationResult)
    Public Property Checkpoint As Action
End Class
