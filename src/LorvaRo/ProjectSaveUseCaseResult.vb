' Immutable record of how a project save ended, carrying the outcome together with the per-stage
' results, any of which the constructor accepts as Nothing. The derived flags read only Outcome
' and CompletedSession.
Imports System.Data.SQLite

''' <summary>
''' Итог команды сохранения проекта. Успешный путь может быть только один, неуспешные — явные.
''' </summary>
Friend NotInheritable Class ProjectSaveUseCaseResult
    Friend Sub New(
        outcome As ProjectSaveUseCaseOutcome,
        fileSaveResult As ProjectFileSaveResult,
        databasePreparationResult As ProjectSaveDatabasePreparationResult,
        treeSyncResult As ProjectDatabaseTreeSyncResult,
        completedSession As ProjectSession,
        compensationResult As ProjectSaveCompensationResult,
        protectedSequenceResult As ProjectProtectedSequenceSaveResult)
        Me.Outcome = outcome
        Me.FileSaveResult = fileSaveResult
        Me.DatabasePreparationResult = databasePreparationResult
        Me.TreeSyncResult = treeSyncResult
        Me.CompletedSession = completedSession
        Me.CompensationResult = compensationResult
        Me.ProtectedSequenceResult = protectedSequenceResult
    End Sub

    Public ReadOnly Property Outcome As ProjectSaveUseCaseOutcome
    Public ReadOnly Property FileSaveResult As ProjectFileSaveResult
    Public ReadOnly Property DatabasePreparationResult As ProjectSaveDatabasePreparationResult
    Public ReadOnly Property TreeSyncResult As ProjectDatabaseTreeSyncResult
    Public ReadOnly Property CompletedSession As ProjectSession
    Public ReadOnly Property CompensationResult As ProjectSaveCompensationResult
    Public ReadOnly Property ProtectedSequenceResult As ProjectProtectedSequenceSaveResult

    Public ReadOnly Property IsCompleted As Boolean
        Get
            Return Outcome = ProjectSaveUseCaseOutcome.Completed
        End Get
    End Property

    ''' <summary>
    ''' Any outcome other than Completed counts as cancelled, so IsCompleted and IsCancelled are
    ''' always opposite; the particular failure must be read from Outcome.
    ''' </summary>
    Public ReadOnly Property IsCancelled As Boolean
        Get
            Return Outcome <> ProjectSaveUseCaseOutcome.Completed
        End Get
    End Property

    ''' <summary>
    ''' A completed outcome alone is not enough: the database counts as committed only when a
    ''' session was also supplied, e.g. Completed with Nothing for the session gives False.
    ''' </summary>
    Public ReadOnly Property DatabaseCommitted As Boolean
        Get
            Return IsCompleted AndAlso CompletedSession IsNot Nothing
        End Get
    End Property
End Class
