Namespace Automation
''' <summary>
''' Process-wide registry of exclusive headless operation sessions. Each session holds the
''' project's writer lease until it is disposed, and unregisters itself then.
''' </summary>
Friend NotInheritable Class HeadlessProjectOperationSessionManager
    Private Shared ReadOnly _syncRoot As New Object()
    Private Shared ReadOnly _sessions As New Dictionary(Of String, HeadlessProjectOperationSession)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The lock's IOException or UnauthorizedAccessException is let through, so the caller
    ''' classifies it (contention means another writer holds the project).
    ''' </summary>
    Public Shared Function AcquireExclusive(operationContext As DossierOperationContext, projectPath As String) As HeadlessProjectOperationSession
        If operationContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(operationContext))
        End If

        Dim normalizedPath = ProjectStatusService.NormalizeProjectPath(projectPath)
        Dim lease = HeadlessProjectExclusiveLease.Acquire(operationContext, normalizedPath)
        Dim session As HeadlessProjectOperationSession
        Try
            session = New HeadlessProjectOperationSession(operationContext, normalizedPath, lease)
        Catch
            lease.Dispose()
            Throw
        End Try

        SyncLock _syncRoot
            _sessions(session.SessionId) = session
            session.MarkRegistered()
        End SyncLock
        Return session
    End Function

    ''' <summary>
    ''' The error for a failed AcquireExclusive, with the codes export gives; openForWriteMessage
    ''' says which job contention refuses.
    ''' </summary>
    Public Shared Function DescribeAcquireFailure(ex As Exception, openForWriteMessage As String) As AutomationError
        Select Case ProjectWriteLockErrorPolicy.ClassifyProjectWriteLockFailure(ex)
            Case ProjectWriteLockFailureKind.Contention
                Return ProjectStatusService.CreateError("PROJECT_OPEN_FOR_WRITE", openForWriteMessage)
            Case ProjectWriteLockFailureKind.AccessDenied
                Return ProjectStatusService.CreateError("LOCK_ACCESS_DENIED", "The project operation lock cannot be acquired with the current account.", ex.Message)
            Case Else
                Return ProjectStatusService.CreateError("LOCK_ACQUISITION_FAILED", "The project operation lock could not be acquired.", ex.Message)
        End Select
    End Function

    Public Shared Sub Unregister(sessionId As String)
        SyncLock _syncRoot
            _sessions.Remove(If(sessionId, String.Empty))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The operations holding a project at this moment, as snapshots that outlive the sessions.
    ''' </summary>
    Public Shared Function GetActiveSessions() As List(Of HeadlessProjectOperationSnapshot)
        SyncLock _syncRoot
            Return _sessions.Values.Select(Function(session) session.CreateSnapshot()).ToList()
        End SyncLock
    End Function
End Class
End Namespace
