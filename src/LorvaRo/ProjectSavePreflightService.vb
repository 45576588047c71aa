''' <summary>
''' Decides whether a project save may proceed, in two stages. EvaluateInitial checks writability
''' and duplicate files and returns one decision. EvaluatePrepared takes path-length, backup-version
''' and changed-file facts and returns a plan of three separate decisions. The request classes are
''' immutable carriers built through their constructors. The service holds no state, so each call
''' depends only on its request.
''' </summary>
Public NotInheritable Class ProjectSaveInitialPreflightRequest
    Public Sub New(canWriteProject As Boolean, hasDuplicateFiles As Boolean, hasDuplicateReplacementFiles As Boolean)
        _CanWriteProject = canWriteProject
        _HasDuplicateFiles = hasDuplicateFiles
        _HasDuplicateReplacementFiles = hasDuplicateReplacementFiles
    End Sub

    Private _CanWriteProject As Boolean
    Private _HasDuplicateFiles As Boolean
    Private _HasDuplicateReplacementFiles As Boolean

    Public ReadOnly Property CanWriteProject As Boolean
        Get
            Return _CanWriteProject
        End Get
    End Property

    Public ReadOnly Property HasDuplicateFiles As Boolean
        Get
            Return _HasDuplicateFiles
        End Get
    End Property

    Public ReadOnly Property HasDuplicateReplacementFiles As Boolean
        Get
            Return _HasDuplicateReplacementFiles
        End Get
    End Property
End Class

''' <summary>
''' Carries the facts EvaluatePrepared needs. Path lengths are compared as plain integers with no
''' unit conversion.
''' </summary>
Public NotInheritable Class ProjectSavePreparedPreflightRequest
    Public Sub New(targetFilesPathLength As Integer, maximumProjectPathLength As Integer, longFileSystemPathsAreEnabled As Boolean, isBackupVersion As Boolean, automationMode As Boolean, allowRestoreBackupVersion As Boolean, hasMissingOrChangedFiles As Boolean, allowMissingOrChangedFiles As Boolean)
        _TargetFilesPathLength = targetFilesPathLength
        _MaximumProjectPathLength = maximumProjectPathLength
        _LongFileSystemPathsAreEnabled = longFileSystemPathsAreEnabled
        _IsBackupVersion = isBackupVersion
        _AutomationMode = automationMode
        _AllowRestoreBackupVersion = allowRestoreBackupVersion
        _HasMissingOrChangedFiles = hasMissingOrChangedFiles
        _AllowMissingOrChangedFiles = allowMissingOrChangedFiles
    End Sub

    Private _TargetFilesPathLength As Integer
    Private _MaximumProjectPathLength As Integer
    Private _LongFileSystemPathsAreEnabled As Boolean
    Private _IsBackupVersion As Boolean
    Private _AutomationMode As Boolean
    Private _AllowRestoreBackupVersion As Boolean
    Private _HasMissingOrChangedFiles As Boolean
    Private _AllowMissingOrChangedFiles As Boolean

    Public ReadOnly Property TargetFilesPathLength As Integer
        Get
            Return _TargetFilesPathLength
        End Get
    End Property

    Public ReadOnly Property MaximumProjectPathLength As Integer
        Get
            Return _MaximumProjectPathLength
        End Get
    End Property

    Public ReadOnly Property LongFileSystemPathsAreEnabled As Boolean
        Get
            Return _LongFileSystemPathsAreEnabled
        End Get
    End Property

    Public ReadOnly Property IsBackupVersion As Boolean
        Get
            Return _IsBackupVersion
        End Get
    End Property

    Public ReadOnly Property AutomationMode As Boolean
        Get
            Return _AutomationMode
        End Get
    End Property

    Public ReadOnly Property AllowRestoreBackupVersion As Boolean
        Get
            Return _AllowRestoreBackupVersion
        End Get
    End Property

    Public ReadOnly Property HasMissingOrChangedFiles As Boolean
        Get
            Return _HasMissingOrChangedFiles
        End Get
    End Property

    Public ReadOnly Property AllowMissingOrChangedFiles As Boolean
        Get
            Return _AllowMissingOrChangedFiles
        End Get
    End Property
End Class

''' <summary>
''' Holds the three independent outcomes of EvaluatePrepared; combining them into a save or block is
''' left to the caller.
''' </summary>
Public NotInheritable Class ProjectSavePreparedPreflightPlan
    Public Sub New(pathDecision As ProjectSavePathPreflightDecision, backupRestoreDecision As ProjectSaveBackupRestorePreflightDecision, changedFilesDecision As ProjectSaveChangedFilesPreflightDecision)
        _PathDecision = pathDecision
        _BackupRestoreDecision = backupRestoreDecision
        _ChangedFilesDecision = changedFilesDecision
    End Sub

    Private _PathDecision As ProjectSavePathPreflightDecision
    Private _BackupRestoreDecision As ProjectSaveBackupRestorePreflightDecision
    Private _ChangedFilesDecision As ProjectSaveChangedFilesPreflightDecision

    Public ReadOnly Property PathDecision As ProjectSavePathPreflightDecision
        Get
            Return _PathDecision
        End Get
    End Property

    Public ReadOnly Property BackupRestoreDecision As ProjectSaveBackupRestorePreflightDecision
        Get
            Return _BackupRestoreDecision
        End Get
    End Property

    Public ReadOnly Property ChangedFilesDecision As ProjectSaveChangedFilesPreflightDecision
        Get
            Return _ChangedFilesDecision
        End Get
    End Property
End Class

Public NotInheritable Class ProjectSavePreflightService
    ''' <summary>
    ''' Checks run in a fixed order and the first failure wins. For example, a read-only project
    ''' that also has duplicate files reports ProjectNotWritable.
    ''' </summary>
    Public Function EvaluateInitial(request As ProjectSaveInitialPreflightRequest) As ProjectSaveInitialPreflightDecision
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        If Not request.CanWriteProject Then
            Return ProjectSaveInitialPreflightDecision.ProjectNotWritable
        End If

        If request.HasDuplicateFiles Then
            Return ProjectSaveInitialPreflightDecision.DuplicateFilesBlockSave
        End If

        If request.HasDuplicateReplacementFiles Then
            Return ProjectSaveInitialPreflightDecision.DuplicateReplacementFilesBlockSave
        End If

        Return ProjectSaveInitialPreflightDecision.Allowed
    End Function

    ''' <summary>
    ''' All three decisions are always computed; a blocking path decision does not skip the other
    ''' two.
    ''' </summary>
    Public Function EvaluatePrepared(request As ProjectSavePreparedPreflightRequest) As ProjectSavePreparedPreflightPlan
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        Dim pathDecision As ProjectSavePathPreflightDecision = EvaluatePath(request)
        Dim backupRestoreDecision As ProjectSaveBackupRestorePreflightDecision = EvaluateBackupRestore(request)
        Dim changedFilesDecision As ProjectSaveChangedFilesPreflightDecision = EvaluateChangedFiles(request)

        Return New ProjectSavePreparedPreflightPlan(pathDecision, backupRestoreDecision, changedFilesDecision)
    End Function

    Private Shared Function EvaluatePath(request As ProjectSavePreparedPreflightRequest) As ProjectSavePathPreflightDecision
        ' A length equal to the maximum is allowed, so 260 against a maximum of 260 passes, while
        ' 261 depends on long-path support.
        If request.TargetFilesPathLength <= request.MaximumProjectPathLength Then
            Return ProjectSavePathPreflightDecision.Allowed
        End If

        If request.LongFileSystemPathsAreEnabled Then
            Return ProjectSavePathPreflightDecision.AllowedByLongPathSupport
        End If

        Return ProjectSavePathPreflightDecision.BlockedBecausePathIsTooLong
    End Function

    Private Shared Function EvaluateBackupRestore(request As ProjectSavePreparedPreflightRequest) As ProjectSaveBackupRestorePreflightDecision
        If Not request.IsBackupVersion Then
            Return ProjectSaveBackupRestorePreflightDecision.NotRequested
        End If

        ' Outside automation a backup version always needs confirmation, regardless of
        ' AllowRestoreBackupVersion.
        If Not request.AutomationMode Then
            Return ProjectSaveBackupRestorePreflightDecision.RequiresInteractiveConfirmation
        End If

        If request.AllowRestoreBackupVersion Then
            Return ProjectSaveBackupRestorePreflightDecision.AllowedInAutomation
        End If

        Return ProjectSaveBackupRestorePreflightDecision.BlockedInAutomation
    End Function

    Private Shared Function EvaluateChangedFiles(request As ProjectSavePreparedPreflightRequest) As ProjectSaveChangedFilesPreflightDecision
        If Not request.HasMissingOrChangedFiles Then
            Return ProjectSaveChangedFilesPreflightDecision.NotDetected
        End If

        ' Same ladder as the backup check: interactive mode always asks, and automation follows
        ' the allow flag.
        If Not request.AutomationMode Then
            Return ProjectSaveChangedFilesPreflightDecision.RequiresInteractiveConfirmation
        End If

        If request.AllowMissingOrChangedFiles Then
            Return ProjectSaveChangedFilesPreflightDecision.AllowedInAutomationWithWarning
        End If

        Return ProjectSaveChangedFilesPreflightDecision.BlockedInAutomation
    End Function
End Class
