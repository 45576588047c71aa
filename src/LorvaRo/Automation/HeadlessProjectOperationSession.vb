' Binds one dossier operation on a project path to an exclusive lease and a new database
' workspace, and exposes that workspace until the session is disposed. CreateSnapshot copies the
' identity fields into a plain object that holds no lease or workspace. MarkRegistered is expected
' once the session manager holds the session, so that Dispose unregisters it. Dispose runs once
' and releases the workspace, then the lease, then the registration.
Imports System.Threading

Namespace Automation
Public NotInheritable Class HeadlessProjectOperationSession
    Implements IDisposable

    Private ReadOnly _lease As HeadlessProjectExclusiveLease
    Private _workspace As ProjectDatabaseWorkspace
    Private _disposeState As Integer
    Private _registered As Boolean

    Friend Sub New(operationContext As DossierOperationContext, projectPath As String, lease As HeadlessProjectExclusiveLease)
        If operationContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(operationContext))
        End If
        If lease Is Nothing Then
            Throw New ArgumentNullException(NameOf(lease))
        End If

        ' The session reuses the lease's identifier, so Dispose unregisters under the same key.
        Me.SessionId = lease.SessionId
        Me.OperationId = operationContext.OperationId
        Me.OperationKind = operationContext.OperationKind
        Me.ProjectPath = projectPath
        Me.StartedAtUtc = Date.UtcNow
        _lease = lease
        _workspace = New ProjectDatabaseWorkspace()
    End Sub

    Public ReadOnly Property SessionId As String
    Public ReadOnly Property OperationId As String
    Public ReadOnly Property OperationKind As DossierOperationKind
    Public ReadOnly Property ProjectPath As String
    Public ReadOnly Property StartedAtUtc As Date

    Public ReadOnly Property Workspace As ProjectDatabaseWorkspace
        Get
            ' The flag is checked first, so the workspace is refused as soon as Dispose begins,
            ' even before _workspace is cleared.
            If Volatile.Read(_disposeState) <> 0 OrElse _workspace Is Nothing Then
                Throw New ObjectDisposedException(NameOf(HeadlessProjectOperationSession))
            End If

            Return _workspace
        End Get
    End Property

    Friend Function CreateSnapshot() As HeadlessProjectOperationSnapshot
        Return New HeadlessProjectOperationSnapshot With {
            .SessionId = Me.SessionId,
            .OperationId = Me.OperationId,
            .OperationKind = Me.OperationKind,
            .ProjectPath = Me.ProjectPath,
            .StartedAtUtc = Me.StartedAtUtc
        }
    End Function

    Friend Sub MarkRegistered()
        _registered = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Exchange sets the flag to 1 and returns the old value, so a repeated or concurrent call
        ' returns here and cleanup runs at most once.
        If Interlocked.Exchange(_disposeState, 1) <> 0 Then
            Return
        End If
        Try
            If _workspace IsNot Nothing Then
                _workspace.Dispose()
            End If
        Finally
            _workspace = Nothing
            ' The nested Finally blocks release the lease and the registration even if disposing
            ' the workspace or the lease throws.
            Try
                _lease.Dispose()
            Finally
                If _registered Then
                    HeadlessProjectOperationSessionManager.Unregister(Me.SessionId)
                End If
            End Try
        End Try
    End Sub
End Class

Public NotInheritable Class HeadlessProjectOperationSnapshot
    ''' <summary>
    ''' CreateSnapshot overwrites every property, so these defaults apply only to snapshots built
    ''' elsewhere.
    ''' </summary>
    Public Property SessionId As String = String.Empty
    Public Property OperationId As String = String.Empty
    Public Property OperationKind As DossierOperationKind
    Public Property ProjectPath As String = String.Empty
    Public Property StartedAtUtc As Date
End Class
End Namespace
