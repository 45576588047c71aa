''' <summary>
''' Enums that name the stages, outcomes and preflight decisions of a project save; some are Friend
''' and some Public. Apart from the stage list, each enum puts its go-ahead or nothing-found case at
''' 0, so a default value reads as that case. The stage list numbers SavingProtectedSequence as 0
''' through FinalizingDatabase as 14.
''' </summary>
Friend Enum ProjectSaveUseCaseStage
    SavingProtectedSequence = 0
    SavingProjectFiles
    PreparingDatabase
    InitializingDatabase
    SavingMetadata
    SynchronizingDatabaseModel
    SavingServiceData
    PreparingCommit
    PersistingDatabase
    CompletingSession
    ReloadingProject
    RefreshingInterface
    ExportingHtml
    SavingProjectMarker
    FinalizingDatabase
End Enum

Friend Enum ProjectSaveUseCaseOutcome
    Completed = 0
    CancelledWhileSavingFiles
    CancelledBeforeCommit
End Enum

Friend Enum ProjectSaveFilesPreflightOutcome
    Ready = 0
    ChangedFilesRejected
    TargetFolderMissing
End Enum

Friend Enum ProjectSaveBackupKind
    None = 0
    BeforeSave
    BeforeActualDataCut
End Enum

Friend Enum ProjectSaveBackupPreparationOutcome
    Ready = 0
    RequiredBackupFailed
End Enum

Friend Enum ProjectSavePreparedResolutionOutcome
    Ready = 0
    PathTooLong
    BackupRestoreBlockedInAutomation
    BackupRestoreConfirmationDeclined
    BackupRestoreAuthorizationDenied
End Enum

Public Enum ProjectSaveBackupRestorePreflightDecision
    NotRequested = 0
    AllowedInAutomation
    RequiresInteractiveConfirmation
    BlockedInAutomation
End Enum

Public Enum ProjectSaveChangedFilesPreflightDecision
    NotDetected = 0
    AllowedInAutomationWithWarning
    RequiresInteractiveConfirmation
    BlockedInAutomation
End Enum

''' <summary>
''' Values are explicit and no member has value 2, so a cast of 2 matches no named decision;
''' DuplicateFilesBlockSave is 3.
''' </summary>
Public Enum ProjectSaveInitialPreflightDecision
    Allowed = 0
    ProjectNotWritable = 1
    DuplicateFilesBlockSave = 3
    DuplicateReplacementFilesBlockSave = 4
End Enum

Public Enum ProjectSavePathPreflightDecision
    Allowed = 0
    AllowedByLongPathSupport
    BlockedBecausePathIsTooLong
End Enum
