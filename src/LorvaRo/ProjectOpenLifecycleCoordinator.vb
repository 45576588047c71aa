''' <summary>
''' Drives one project-open attempt through its write-lock, session and access-lease steps, and
''' undoes them when the attempt is not marked complete. The sessionActivated and completed flags,
''' set by Activate and Complete, decide what RollbackIfIncomplete undoes. Without Complete, an
''' activated session leads to a lease rollback and a restore of the previous session. Otherwise
''' only the prepared lease is cancelled. The previous session and its saved flag come from the
''' constructor and are moved forward by RefreshBaselineIfChanged; they are what a rollback
''' restores.
''' </summary>
Friend NotInheritable Class ProjectOpenLifecycleCoordinator
    Private ReadOnly callbacks As ProjectOpenLifecycleCallbacks
    ''' <summary>
    ''' Baseline session handed to activation and restored on rollback; may be Nothing.
    ''' </summary>
    Private previousSession As ProjectSession
    Private previousProjectSaved As Boolean
    ''' <summary>
    ''' Set as soon as ActivateSession returns, so rollback restores the previous session even if
    ''' activating the lease then fails.
    ''' </summary>
    Private sessionActivated As Boolean
    ''' <summary>
    ''' Set only after CompleteAccessLeaseTransition returns without throwing; once True,
    ''' RollbackIfIncomplete does nothing.
    ''' </summary>
    Private completed As Boolean

    Public Sub New(previousSession As ProjectSession,
                   previousProjectSaved As Boolean,
                   callbacks As ProjectOpenLifecycleCallbacks)
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))
        Me.previousSession = previousSession
        Me.previousProjectSaved = previousProjectSaved
        Me.callbacks = callbacks
    End Sub

    Public Function PrepareWriteLockIfRequested(projectFolder As String,
                                                shouldCheckActiveUsers As Boolean,
                                                loadingBackupVersion As Boolean,
                                                candidateIsReadOnly As Boolean,
                                                ByRef resolvedIsReadOnly As Boolean,
                                                Optional diagnosticScope As DossierDiagnosticScope = Nothing) As Boolean
        ' Defaults to the caller's flag so every return path leaves a defined value.
        resolvedIsReadOnly = candidateIsReadOnly
        ' Skipping the user check or opening a backup version counts as success without invoking
        ' any callback.
        If Not shouldCheckActiveUsers OrElse loadingBackupVersion Then Return True

        If callbacks.TryPrepareWriteLock Is Nothing Then
            Throw New InvalidOperationException("Не задан callback подготовки блокировки проекта.")
        End If

        StepDiagnostic(diagnosticScope, "prepare_write_lock.before", String.Empty)
        Dim lockPreparation = callbacks.TryPrepareWriteLock.Invoke(projectFolder, candidateIsReadOnly)
        ' A Nothing preparation is treated like a refusal; resolvedIsReadOnly keeps the candidate
        ' value.
        If lockPreparation Is Nothing OrElse Not lockPreparation.Accepted Then
            StepDiagnostic(diagnosticScope, "prepare_write_lock.cancelled", String.Empty)
            Return False
        End If

        ' The callback's answer replaces the candidate, so the open can be turned read-only or
        ' writable here.
        resolvedIsReadOnly = lockPreparation.IsReadOnly
        StepDiagnostic(diagnosticScope, "prepare_write_lock.after", "ReadOnly=" & resolvedIsReadOnly.ToString())
        Return True
    End Function

    Public Sub RefreshBaselineIfChanged(currentSession As ProjectSession, currentProjectSaved As Boolean)
        ' Compares references, so a distinct but equivalent session object still counts as a
        ' change.
        If Not Object.ReferenceEquals(currentSession, previousSession) Then
            ' The baseline callback needs both sessions, so a change to or from Nothing only
            ' updates the stored baseline.
            If previousSession IsNot Nothing AndAlso currentSession IsNot Nothing Then
                callbacks.RefreshAccessLeaseBaseline?.Invoke(previousSession, currentSession)
            End If
            previousSession = currentSession
            ' With no session there is no saved state to restore, so the flag is forced to False.
            previousProjectSaved = If(currentSession Is Nothing, False, currentProjectSaved)
        End If
    End Sub

    Public Function Activate(preparedSession As ProjectSession) As ProjectSession
        If preparedSession Is Nothing Then Throw New ArgumentNullException(NameOf(preparedSession))
        If callbacks.ActivateSession Is Nothing Then
            Throw New InvalidOperationException("Не задан callback активации сессии проекта.")
        End If

        ' The stored baseline, not a caller-supplied session, is passed as the previous session.
        Dim activeSession = callbacks.ActivateSession.Invoke(previousSession, preparedSession)
        ' Marked before the lease callback is checked, so a missing ActivateAccessLease still
        ' triggers a full session restore on rollback.
        sessionActivated = True
        If callbacks.ActivateAccessLease Is Nothing Then
            Throw New InvalidOperationException("Не задан callback активации владения блокировкой проекта.")
        End If

        callbacks.ActivateAccessLease.Invoke(previousSession, activeSession)
        Return activeSession
    End Function

    Public Sub EnsureWriteLock(projectSession As ProjectSession,
                               backupGuid As String,
                               Optional diagnosticScope As DossierDiagnosticScope = Nothing)
        If projectSession Is Nothing Then Throw New ArgumentNullException(NameOf(projectSession))
        If callbacks.EnsureWriteLockAfterLoad Is Nothing Then
            Throw New InvalidOperationException("Не задан callback финализации блокировки проекта.")
        End If

        StepDiagnostic(diagnosticScope, "ensure_write_lock_after_load.before", String.Empty)
        callbacks.EnsureWriteLockAfterLoad.Invoke(projectSession, backupGuid)
    End Sub

    Public Sub Complete()
        If callbacks.CompleteAccessLeaseTransition Is Nothing Then
            Throw New InvalidOperationException("Не задан callback завершения владения блокировкой проекта.")
        End If

        ' If this throws, completed stays False and a later rollback still runs.
        callbacks.CompleteAccessLeaseTransition.Invoke()
        completed = True
    End Sub

    Public Sub RollbackIfIncomplete(openedDatabasePath As String, projectFolder As String)
        If completed Then Return

        ' After activation the whole lease transition is rolled back; before it, only the lease
        ' prepared for projectFolder is cancelled.
        If sessionActivated Then
            callbacks.RollbackAccessLeaseTransition?.Invoke()
        Else
            callbacks.CancelPreparedAccessLease?.Invoke(projectFolder)
        End If

        ' Before activation the session was never swapped, so there is nothing else to restore.
        If Not sessionActivated Then Return

        ' Restore failures, including a missing RestoreSession, go to ReportRestoreFailure instead
        ' of propagating; with no reporter they are swallowed.
        Try
            If callbacks.RestoreSession Is Nothing Then
                Throw New InvalidOperationException("Не задан callback восстановления сессии проекта.")
            End If
            callbacks.RestoreSession.Invoke(openedDatabasePath, previousSession)
            callbacks.RestoreProjectSaved?.Invoke(previousProjectSaved)
            ' Lease runtime is restored only when there was a previous session to return to.
            If previousSession IsNot Nothing Then
                callbacks.RestoreAccessLeaseRuntime?.Invoke(previousSession)
            End If
        Catch ex As Exception
            callbacks.ReportRestoreFailure?.Invoke(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Diagnostics are optional; a Nothing scope turns each step into a no-op.
    ''' </summary>
    Private Shared Sub StepDiagnostic(scope As DossierDiagnosticScope,
                                      stepName As String,
                                      details As String)
        If scope IsNot Nothing Then scope.Step(stepName, details)
    End Sub
End Class
