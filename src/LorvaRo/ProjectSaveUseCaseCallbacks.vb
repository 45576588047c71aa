' Groups the hooks of a project save as settable delegate properties, and none of them is given a
' default here.
Imports System

Friend NotInheritable Class ProjectSaveUseCaseCallbacks
    Public Property Checkpoint As Action
    Public Property StageChanged As Action(Of ProjectSaveUseCaseStage)
    Public Property IsCancellationRequested As Func(Of Boolean)
    Public Property DatabasePrepared As Action(Of ProjectSaveDatabasePreparationResult)
    Public Property DatabasePreparationCommitted As Action(Of ProjectSaveDatabasePreparationResult)
    ''' <summary>
    ''' Takes a string and returns whether the database tree for it is ready.
    ''' </summary>
    Public Property IsDatabaseTreeReady As Func(Of String, Boolean)
    Public Property PrepareWorkspaceCompensation As Action(Of ProjectSaveCompensationJournal, String)
    Public Property SaveWorkspaceBuffer As Action(Of String)
    Public Property CompensationCompleted As Action(Of ProjectSaveCompensationResult)

End Class
