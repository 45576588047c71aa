Imports System.IO
Imports System.Text.Json
Imports System.Threading

Namespace Automation
''' <summary>
''' The exclusive hold of one headless operation on a project: the same write-session lease in
''' TRANS that desktop writers take, plus the writer record, so status reports open-write while it
''' lasts and a second writer, desktop or headless, fails with lock contention.
''' </summary>
Friend NotInheritable Class HeadlessProjectExclusiveLease
    Implements IDisposable

    Private _lease As ProjectWriteSessionLease

    Private Sub New(sessionId As String, lease As ProjectWriteSessionLease)
        Me.SessionId = sessionId
        _lease = lease
    End Sub

    Public ReadOnly Property SessionId As String

    ''' <summary>
    ''' Lock failures (IOException, UnauthorizedAccessException) propagate unchanged, so callers
    ''' classify them with ProjectWriteLockErrorPolicy.
    ''' </summary>
    Public Shared Function Acquire(operationContext As DossierOperationContext, projectPath As String) As HeadlessProjectExclusiveLease
        If operationContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(operationContext))
        End If

        Dim transFolder = Path.Combine(projectPath, "TRANS")
        Directory.CreateDirectory(transFolder)
        Dim lease = ProjectWriteSessionLease.Acquire(transFolder)
        Try
            Dim sessionId = Guid.NewGuid().ToString("D")
            Dim openedAtUtc = Date.UtcNow
            ' No ControlPipeName: a headless operation serves no close requests, it ends by itself.
            lease.WriteOwner(JsonSerializer.Serialize(New ProjectLockOwner With {
                .SessionId = sessionId,
                .OperationId = operationContext.OperationId,
                .OperationKind = operationContext.OperationKind.ToString(),
                .UserDisplayName = Environment.UserName,
                .WindowsUserName = Environment.UserName,
                .UserDomainName = Environment.UserDomainName,
                .HostName = Environment.MachineName,
                .ProcessId = Environment.ProcessId,
                .AppVersion = GetType(HeadlessProjectExclusiveLease).Assembly.GetName().Version?.ToString() & "",
                .OpenMode = "ReadWrite",
                .OpenedAtUtc = openedAtUtc,
                .LastHeartbeatUtc = openedAtUtc
            }))
            Return New HeadlessProjectExclusiveLease(sessionId, lease)
        Catch
            lease.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Clears the writer record and releases the lock; later calls do nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Interlocked.Exchange(_lease, Nothing)?.Dispose()
    End Sub
End Class
End Namespace
