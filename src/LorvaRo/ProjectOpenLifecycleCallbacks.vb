''' <summary>
''' Holds the delegates that the open-lifecycle coordinator calls to lock, activate, complete or
''' roll back a project open. The coordinator throws when a required delegate is unset and skips
''' optional ones with a null-conditional call.
''' </summary>
Friend NotInheritable Class ProjectOpenLifecycleCallbacks
    ''' <summary>
    ''' Takes the project folder and the candidate read-only flag; a Nothing result or one not
    ''' Accepted makes the coordinator report False.
    ''' </summary>
    Public Property TryPrepareWriteLock As Func(Of String, Boolean, ProjectOpenWriteLockPreparationResult)
    Public Property EnsureWriteLockAfterLoad As Action(Of ProjectSession, String)
    Public Property ActivateAccessLease As Action(Of ProjectSession, ProjectSession)
    Public Property CompleteAccessLeaseTransition As Action
    Public Property CancelPreparedAccessLease As Action(Of String)
    Public Property RollbackAccessLeaseTransition As Action
    Public Property RefreshAccessLeaseBaseline As Action(Of ProjectSession, ProjectSession)
    Public Property RestoreAccessLeaseRuntime As Action(Of ProjectSession)
    Public Property ActivateSession As Func(Of ProjectSession, ProjectSession, ProjectSession)
    Public Property RestoreSession As Action(Of String, ProjectSession)
    Public Property RestoreProjectSaved As Action(Of Boolean)
    Public Property ReportRestoreFailure As Action(Of Exception)
End Class
