' Part of the STAND-IN for the desktop window, which is not in the repository (see Program.vb).
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text.Json
Imports LorvaRo
Imports LorvaRo.Automation

''' <summary>
''' One project held open by the window: its lock in TRANS, its owner record and its database
''' loaded into the shared ProjectDatabaseWorkspace, as the desktop holds them.
''' </summary>
Friend NotInheritable Class DesktopProjectWindow
    Implements IDisposable

    Private ReadOnly _databasePath As String
    Private _lease As ProjectWriteSessionLease
    Private _readLock As FileStream
    Private _readOwnerPath As String

    Private Sub New(projectPath As String, readOnlyMode As Boolean)
        Me.ProjectPath = projectPath
        Me.ReadOnlyMode = readOnlyMode
        _databasePath = Path.Combine(projectPath, ProjectStatusService.ProjectDatabaseRelativePath)
    End Sub

    Public ReadOnly Property ProjectPath As String
    Public ReadOnly Property ReadOnlyMode As Boolean
    Public ReadOnly Property SessionId As String = Guid.NewGuid().ToString("D")
    Public ReadOnly Property ControlPipeName As String = "lorvaro-control-" & Guid.NewGuid().ToString("N")

    Public Shared Function Open(projectFolder As String, readOnlyMode As Boolean) As DesktopProjectWindow
        Dim status = ProjectStatusService.GetStatus(projectFolder)
        If Not status.Success Then Throw New DesktopWindowException(status.ErrorInfo?.Code, status.ErrorInfo?.Message, 4)
        If Not status.ProjectExists Then Throw New DesktopWindowException("PROJECT_NOT_FOUND", "Project folder was not found.", 4)
        If Not status.ProjectValid Then Throw New DesktopWindowException("PROJECT_INVALID", "The folder is not a valid project.", 4)

        Dim window As New DesktopProjectWindow(status.ProjectPath, readOnlyMode)
        Try
            window.Lock()
            ProjectDatabaseWorkspace.SharedWorkspace.Load(window._databasePath)
            Return window
        Catch ex As IOException When ProjectWriteLockErrorPolicy.ClassifyProjectWriteLockFailure(ex) = ProjectWriteLockFailureKind.Contention
            window.Dispose()
            Throw New DesktopWindowException("PROJECT_OPEN_FOR_WRITE", "Another window has the project open for writing.", 3)
        Catch
            window.Dispose()
            Throw
        End Try
    End Function

    Private Sub Lock()
        Dim transFolder = Path.Combine(ProjectPath, "TRANS")
        Directory.CreateDirectory(transFolder)
        If ReadOnlyMode Then
            ' Only an exclusive handle makes the status probe see a live reader on every system.
            _readLock = New FileStream(Path.Combine(transFolder, ProjectReadSessionProtocol.GetLockFileName(SessionId)),
                                       FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            _readOwnerPath = Path.Combine(transFolder, ProjectReadSessionProtocol.GetOwnerFileName(SessionId))
            File.WriteAllText(_readOwnerPath, JsonSerializer.Serialize(CreateOwner("ReadOnly")))
        Else
            _lease = ProjectWriteSessionLease.Acquire(transFolder)
            _lease.WriteOwner(JsonSerializer.Serialize(CreateOwner("ReadWrite")))
        End If
    End Sub

    Private Function CreateOwner(openMode As String) As ProjectLockOwner
        Dim operation = DossierOperationContext.Create(DossierOperationKind.OpenProject)
        Return New ProjectLockOwner With {
            .SessionId = SessionId,
            .OperationId = operation.OperationId,
            .OperationKind = operation.OperationKind.ToString(),
            .UserDisplayName = Environment.UserName,
            .WindowsUserName = Environment.UserName,
            .UserDomainName = Environment.UserDomainName,
            .HostName = Environment.MachineName,
            .ProcessId = Environment.ProcessId,
            .AppVersion = GetType(ProjectStatusService).Assembly.GetName().Version.ToString(),
            .OpenMode = openMode,
            .ControlPipeName = ControlPipeName,
            .OpenedAtUtc = operation.StartedAtUtc,
            .LastHeartbeatUtc = operation.StartedAtUtc
        }
    End Function

    ''' <summary>
    ''' Answers a close-project request. A save runs before the answer; when the answer accepts,
    ''' the caller releases the project.
    ''' </summary>
    Public Function RequestClose(requestJson As String) As ProjectControlCloseResponse
        Dim method As String = Nothing
        Dim requestedPath As String = Nothing
        Dim save As Boolean
        Using document = JsonDocument.Parse(requestJson)
            Dim value As JsonElement
            If document.RootElement.TryGetProperty("method", value) Then method = value.GetString()
            If document.RootElement.TryGetProperty("projectPath", value) Then requestedPath = value.GetString()
            save = document.RootElement.TryGetProperty("save", value) AndAlso value.ValueKind = JsonValueKind.True
        End Using

        Dim response As New ProjectControlCloseResponse With {
            .ProjectPath = ProjectPath,
            .SaveRequested = save,
            .DiscardRequested = Not save
        }
        If method <> "close-project" Then Return Refuse(response, "UNSUPPORTED_METHOD", "The window answers only close-project.")
        If String.IsNullOrWhiteSpace(requestedPath) OrElse
           Not String.Equals(ProjectStatusService.NormalizeProjectPath(requestedPath), ProjectPath, StringComparison.OrdinalIgnoreCase) Then
            Return Refuse(response, "PROJECT_PATH_MISMATCH", "This window has another project open.")
        End If
        If save AndAlso ReadOnlyMode Then Return Refuse(response, "PROJECT_NOT_OPEN_FOR_WRITE", "The project is open read-only in this window.")

        If save Then
            Try
                ProjectWorkspacePersistenceService.Persist(ProjectDatabaseWorkspace.SharedWorkspace, _databasePath, _databasePath,
                                                           DossierOperationContext.Create(DossierOperationKind.SaveProject))
            Catch ex As Exception
                Return Refuse(response, "SAVE_FAILED", "The project could not be saved: " & ex.Message)
            End Try
            response.SavePerformed = True
        End If
        response.Success = True
        response.CloseRequested = True
        Return response
    End Function

    Private Shared Function Refuse(response As ProjectControlCloseResponse, code As String, message As String) As ProjectControlCloseResponse
        response.Code = code
        response.Message = message
        Return response
    End Function

    ''' <summary>
    ''' Drops unsaved work and releases the lock; a read session also removes its record files.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ProjectDatabaseWorkspace.SharedWorkspace.Close(_databasePath)
        _lease?.Dispose()
        _lease = Nothing
        If _readLock IsNot Nothing Then
            Dim lockPath = _readLock.Name
            _readLock.Dispose()
            _readLock = Nothing
            File.Delete(lockPath)
            If _readOwnerPath IsNot Nothing Then File.Delete(_readOwnerPath)
        End If
    End Sub

End Class
