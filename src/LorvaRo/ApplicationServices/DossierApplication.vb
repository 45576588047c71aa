' Exposes project operations behind one facade, with no user-interface dependency. Each operation
' method first checks the disposal flag. It then forwards the request either to a shared static
' service (editing, status, creation, validation, export, close, capabilities) or to the session
' manager owned by this instance. The raw service result is returned wrapped in a
' DossierApplicationCall, together with an outcome produced by a Classify helper. The helpers map
' error codes onto Success, Conflict, InvalidRequest or OperationalFailure. Dispose sets the flag
' once and disposes the session manager, and every later operation call throws.
Imports System.Threading
Imports LorvaRo.Automation

Namespace ApplicationServices

    ''' <summary>
    ''' Application facade over headless automation services without any presentation dependency.
    ''' </summary>
    Public NotInheritable Class DossierApplication
        Implements IDossierApplication

        ''' <summary>
        ''' Passed only to ApplyChanges, CreateProject and GetCapabilities. It may be Nothing,
        ''' because the constructor parameter defaults to Nothing and is stored without checks.
        ''' </summary>
        Private ReadOnly _assetDirectory As String
        ''' <summary>
        ''' One manager per facade instance, so sessions opened through one facade are listed, read,
        ''' saved and closed only through that same facade. Dispose releases it.
        ''' </summary>
        Private ReadOnly _sessionManager As HeadlessProjectSessionManager
        ''' <summary>
        ''' 0 while live and 1 once disposed. It is an Integer so that Interlocked.Exchange and
        ''' Volatile.Read can act on it.
        ''' </summary>
        Private _disposeState As Integer

        ''' <summary>
        ''' Creates an application facade over automation services.
        ''' </summary>
        ''' <param name="assetDirectory">Optional asset directory used by creation, validation and export services.</param>
        Public Sub New(Optional assetDirectory As String = Nothing)
            ' Stored exactly as given, with no validation or path normalisation.
            _assetDirectory = assetDirectory
            _sessionManager = New HeadlessProjectSessionManager()
        End Sub

        ''' <summary>Gets the asset directory configured for this application facade.</summary>
        Public ReadOnly Property AssetDirectory As String
            Get
                ' Does not call ThrowIfDisposed, so the value stays readable after Dispose.
                Return Me._assetDirectory
            End Get
        End Property

        ''' <summary>Applies a batch of controlled headless changes atomically to a project.</summary>
        Public Function ApplyChanges(request As ProjectChangesRequest,
                                     Optional operationContext As DossierOperationContext = Nothing) As DossierApplicationCall(Of ProjectChangesResult) Implements IDossierApplication.ApplyChanges
            ' The outcome here reads result.Success directly and inspects no error code.
            ' ApplyChanges can therefore only yield Success or OperationalFailure, never Conflict
            ' or InvalidRequest.
            ThrowIfDisposed()
            Dim result As ProjectChangesResult = ProjectEditingService.Execute(request, operationContext, Me._assetDirectory)
            Return New DossierApplicationCall(Of ProjectChangesResult)(result, If(result.Success, DossierApplicationOutcome.Success,
                                                                                 DossierApplicationOutcome.OperationalFailure))
        End Function

        ''' <summary>
        ''' Hands tests the same manager instance the facade uses. It skips the disposal check, so
        ''' tests can inspect the manager after Dispose.
        ''' </summary>
        Friend ReadOnly Property SessionManagerForTesting As HeadlessProjectSessionManager
            Get
                Return Me._sessionManager
            End Get
        End Property

        ''' <summary>Reads project status without throwing for expected problem-state outcomes.</summary>
        Public Function GetStatus(projectPath As String) As DossierApplicationCall(Of ProjectStatusResult) Implements IDossierApplication.GetStatus
            ThrowIfDisposed()
            ' ClassifyStatus looks at no error code, so every non-success status read, including a
            ' Nothing result, is reported as OperationalFailure.
            Dim result As ProjectStatusResult = ProjectStatusService.GetStatus(projectPath)
            Return New DossierApplicationCall(Of ProjectStatusResult)(result, ClassifyStatus(result))
        End Function

        ''' <summary>
        ''' Differs from the single-argument overload only in forwarding the operation context. Both
        ''' overloads share ClassifyStatus, so their outcomes match for the same result.
        ''' </summary>
        Public Function GetStatus(operationContext As DossierOperationContext,
                                  projectPath As String) As DossierApplicationCall(Of ProjectStatusResult) Implements IDossierApplication.GetStatus
            ThrowIfDisposed()
            Dim result As ProjectStatusResult = ProjectStatusService.GetStatus(operationContext, projectPath)
            Return New DossierApplicationCall(Of ProjectStatusResult)(result, ClassifyStatus(result))
        End Function

        ''' <summary>Creates a project while returning expected operational failures as structured results.</summary>
        Public Function CreateProject(request As CreateProjectRequest) As DossierApplicationCall(Of CreateProjectResult) Implements IDossierApplication.CreateProject
            ThrowIfDisposed()
            ' The asset directory is forwarded so that creation uses this facade's configured
            ' assets. ClassifyCreateProject then separates conflicts from bad requests.
            Dim result As CreateProjectResult = ProjectCreationService.CreateProject(request, Me._assetDirectory)
            Return New DossierApplicationCall(Of CreateProjectResult)(result, ClassifyCreateProject(result))
        End Function

        ''' <summary>
        ''' Same classification as the overload without a context; only the service overload that
        ''' receives the context differs.
        ''' </summary>
        Public Function CreateProject(operationContext As DossierOperationContext,
                                      request As CreateProjectRequest) As DossierApplicationCall(Of CreateProjectResult) Implements IDossierApplication.CreateProject
            ThrowIfDisposed()
            Dim result As CreateProjectResult = ProjectCreationService.CreateProject(operationContext, request, Me._assetDirectory)
            Return New DossierApplicationCall(Of CreateProjectResult)(result, ClassifyCreateProject(result))
        End Function

        ''' <summary>Validates a project while returning expected validation failures without exceptions.</summary>
        Public Function Validate(request As ProjectValidationRequest) As DossierApplicationCall(Of ProjectValidationResult) Implements IDossierApplication.Validate
            ThrowIfDisposed()
            ' The validation service receives only the request, not the facade's asset directory.
            Dim result As ProjectValidationResult = ProjectValidationService.Validate(request)
            Return New DossierApplicationCall(Of ProjectValidationResult)(result, ClassifyValidation(result))
        End Function

        Public Function Validate(operationContext As DossierOperationContext,
                                 request As ProjectValidationRequest) As DossierApplicationCall(Of ProjectValidationResult) Implements IDossierApplication.Validate
            ThrowIfDisposed()
            ' Same classifier as the overload without a context, so a project held open for write
            ' gives Conflict either way.
            Dim result As ProjectValidationResult = ProjectValidationService.Validate(operationContext, request)
            Return New DossierApplicationCall(Of ProjectValidationResult)(result, ClassifyValidation(result))
        End Function

        ''' <summary>Opens a persistent project session through the application facade.</summary>
        Public Function OpenProject(request As OpenProjectRequest) As DossierApplicationCall(Of OpenProjectResult) Implements IDossierApplication.OpenProject
            ThrowIfDisposed()
            ' Goes through the owned session manager rather than a static service, so the opened
            ' session is tracked by this facade and closed by Dispose.
            Dim result As OpenProjectResult = Me._sessionManager.OpenProject(request)
            Return New DossierApplicationCall(Of OpenProjectResult)(result, ClassifyOpenProject(result))
        End Function

        Public Function OpenProject(operationContext As DossierOperationContext,
                                    request As OpenProjectRequest) As DossierApplicationCall(Of OpenProjectResult) Implements IDossierApplication.OpenProject
            ThrowIfDisposed()
            ' Same classifier as the overload without a context.
            Dim result As OpenProjectResult = Me._sessionManager.OpenProject(operationContext, request)
            Return New DossierApplicationCall(Of OpenProjectResult)(result, ClassifyOpenProject(result))
        End Function

        ''' <summary>Reads the current document state of an open project session.</summary>
        Public Function ReadProject(request As ReadProjectRequest) As DossierApplicationCall(Of ReadProjectResult) Implements IDossierApplication.ReadProject
            ThrowIfDisposed()
            Dim result As ReadProjectResult = Me._sessionManager.ReadProject(request)
            ' Success and ErrorInfo are passed separately, so one classifier serves read, save and
            ' close-session results even though their result types differ. result itself is
            ' dereferenced here without a null check.
            Return New DossierApplicationCall(Of ReadProjectResult)(result, ClassifySessionOperation(result.Success, result.ErrorInfo))
        End Function

        Public Function ReadProject(operationContext As DossierOperationContext,
                                    request As ReadProjectRequest) As DossierApplicationCall(Of ReadProjectResult) Implements IDossierApplication.ReadProject
            ThrowIfDisposed()
            ' Identical classification to the overload without a context.
            Dim result As ReadProjectResult = Me._sessionManager.ReadProject(operationContext, request)
            Return New DossierApplicationCall(Of ReadProjectResult)(result, ClassifySessionOperation(result.Success, result.ErrorInfo))
        End Function

        ''' <summary>Saves an open project session through the session manager boundary.</summary>
        Public Function SaveProject(request As SaveProjectRequest) As DossierApplicationCall(Of SaveProjectResult) Implements IDossierApplication.SaveProject
            ThrowIfDisposed()
            ' Uses the shared session classifier, so a save on a missing or read-only session
            ' yields Conflict.
            Dim result As SaveProjectResult = Me._sessionManager.SaveProject(request)
            Return New DossierApplicationCall(Of SaveProjectResult)(result, ClassifySessionOperation(result.Success, result.ErrorInfo))
        End Function

        Public Function SaveProject(operationContext As DossierOperationContext,
                                    request As SaveProjectRequest) As DossierApplicationCall(Of SaveProjectResult) Implements IDossierApplication.SaveProject
            ThrowIfDisposed()
            ' Identical classification to the overload without a context.
            Dim result As SaveProjectResult = Me._sessionManager.SaveProject(operationContext, request)
            Return New DossierApplicationCall(Of SaveProjectResult)(result, ClassifySessionOperation(result.Success, result.ErrorInfo))
        End Function

        ''' <summary>Closes a persistent project session through the session manager boundary.</summary>
        Public Function CloseProjectSession(request As CloseProjectSessionRequest) As DossierApplicationCall(Of CloseProjectSessionResult) Implements IDossierApplication.CloseProjectSession
            ThrowIfDisposed()
            ' Ends a session held by the session manager. This is separate from CloseProject,
            ' which goes through ProjectCloseService and has its own error-code table.
            Dim result As CloseProjectSessionResult = Me._sessionManager.CloseProjectSession(request)
            Return New DossierApplicationCall(Of CloseProjectSessionResult)(result, ClassifySessionOperation(result.Success, result.ErrorInfo))
        End Function

        Public Function CloseProjectSession(operationContext As DossierOperationContext,
                                            request As CloseProjectSessionRequest) As DossierApplicationCall(Of CloseProjectSessionResult) Implements IDossierApplication.CloseProjectSession
            ThrowIfDisposed()
            ' Identical classification to the overload without a context.
            Dim result As CloseProjectSessionResult = Me._sessionManager.CloseProjectSession(operationContext, request)
            Return New DossierApplicationCall(Of CloseProjectSessionResult)(result, ClassifySessionOperation(result.Success, result.ErrorInfo))
        End Function

        ''' <summary>Returns the current project sessions owned by this application facade.</summary>
        Public Function GetProjectSessions() As DossierApplicationCall(Of ProjectSessionsResult) Implements IDossierApplication.GetProjectSessions
            ThrowIfDisposed()
            ' The outcome is fixed at Success. Nothing in the returned sessions list changes it,
            ' including an empty one.
            Dim result As ProjectSessionsResult = Me._sessionManager.GetSessions()
            Return New DossierApplicationCall(Of ProjectSessionsResult)(result, DossierApplicationOutcome.Success)
        End Function

        ''' <summary>Exports a dossier while returning expected export failures as structured results.</summary>
        Public Function Export(request As RegulatoryExportRequest) As DossierApplicationCall(Of RegulatoryExportResult) Implements IDossierApplication.Export
            ThrowIfDisposed()
            ' The export service receives only the request, not the facade's asset directory.
            Dim result As RegulatoryExportResult = RegulatoryExportService.Export(request)
            Return New DossierApplicationCall(Of RegulatoryExportResult)(result, ClassifyExport(result))
        End Function

        Public Function Export(operationContext As DossierOperationContext,
                               request As RegulatoryExportRequest) As DossierApplicationCall(Of RegulatoryExportResult) Implements IDossierApplication.Export
            ThrowIfDisposed()
            ' Same classifier as the overload without a context.
            Dim result As RegulatoryExportResult = RegulatoryExportService.Export(operationContext, request)
            Return New DossierApplicationCall(Of RegulatoryExportResult)(result, ClassifyExport(result))
        End Function

        ''' <summary>Closes a project without surfacing expected close failures as exceptions.</summary>
        Public Function CloseProject(request As CloseProjectRequest) As DossierApplicationCall(Of CloseProjectResult) Implements IDossierApplication.CloseProject
            ThrowIfDisposed()
            ' Uses ProjectCloseService, not the session manager, so sessions tracked by this
            ' facade are not touched by this call.
            Dim result As CloseProjectResult = ProjectCloseService.CloseProject(request)
            Return New DossierApplicationCall(Of CloseProjectResult)(result, ClassifyCloseProject(result))
        End Function

        Public Function CloseProject(operationContext As DossierOperationContext,
                                     request As CloseProjectRequest) As DossierApplicationCall(Of CloseProjectResult) Implements IDossierApplication.CloseProject
            ThrowIfDisposed()
            ' Same classifier as the overload without a context.
            Dim result As CloseProjectResult = ProjectCloseService.CloseProject(operationContext, request)
            Return New DossierApplicationCall(Of CloseProjectResult)(result, ClassifyCloseProject(result))
        End Function

        ''' <summary>Reads capability information for the current environment and asset directory.</summary>
        Public Function GetCapabilities() As DossierApplicationCall(Of EnvironmentCapabilitiesResult) Implements IDossierApplication.GetCapabilities
            ThrowIfDisposed()
            ' Like ApplyChanges, only result.Success decides the outcome, so the result is Success
            ' or OperationalFailure.
            Dim result As EnvironmentCapabilitiesResult = EnvironmentCapabilitiesService.GetCapabilities(_assetDirectory)
            Return New DossierApplicationCall(Of EnvironmentCapabilitiesResult)(result, If(result.Success, DossierApplicationOutcome.Success,
                                                                                          DossierApplicationOutcome.OperationalFailure))
        End Function

        ''' <summary>
        ''' A Nothing result counts as a failure rather than throwing. There is no code table, so
        ''' every failure is operational.
        ''' </summary>
        Friend Shared Function ClassifyStatus(result As ProjectStatusResult) As DossierApplicationOutcome
            If result IsNot Nothing AndAlso result.Success Then
                Return DossierApplicationOutcome.Success
            End If
            Return DossierApplicationOutcome.OperationalFailure
        End Function

        ''' <summary>
        ''' Trace: Success False with code "DIRECTORY_NOT_EMPTY" gives Conflict, "INVALID_PATH"
        ''' gives InvalidRequest, and an unlisted code or a missing ErrorInfo gives
        ''' OperationalFailure.
        ''' </summary>
        Friend Shared Function ClassifyCreateProject(result As CreateProjectResult) As DossierApplicationOutcome
            If result IsNot Nothing AndAlso result.Success Then
                Return DossierApplicationOutcome.Success
            End If
            ' The null-conditional chain yields Nothing when either the result or its ErrorInfo is
            ' missing. Nothing matches none of the listed codes, so it falls to Case Else.
            Select Case result?.ErrorInfo?.Code
                Case "PROJECT_ALREADY_EXISTS", "DIRECTORY_NOT_EMPTY", "CREATION_IN_PROGRESS"
                    Return DossierApplicationOutcome.Conflict
                Case "INVALID_PATH", "INVALID_ARGUMENT", "INVALID_REQUEST_ID", "UNSUPPORTED_TEMPLATE", "INVALID_PROJECT_PROPERTIES"
                    Return DossierApplicationOutcome.InvalidRequest
                Case Else
                    Return DossierApplicationOutcome.OperationalFailure
            End Select
        End Function

        ''' <summary>
        ''' PROJECT_NOT_FOUND is grouped with argument errors as InvalidRequest, while a project
        ''' currently open for write is a Conflict.
        ''' </summary>
        Friend Shared Function ClassifyValidation(result As ProjectValidationResult) As DossierApplicationOutcome
            If result IsNot Nothing AndAlso result.Success Then
                Return DossierApplicationOutcome.Success
            End If
            Select Case result?.ErrorInfo?.Code
                Case "PROJECT_OPEN_FOR_WRITE"
                    Return DossierApplicationOutcome.Conflict
                Case "INVALID_ARGUMENT", "PROJECT_NOT_FOUND"
                    Return DossierApplicationOutcome.InvalidRequest
                Case Else
                    Return DossierApplicationOutcome.OperationalFailure
            End Select
        End Function

        ''' <summary>
        ''' Missing, invalid or metadata-less projects are InvalidRequest, because the caller named
        ''' an unusable project. A write lock held elsewhere is Conflict.
        ''' </summary>
        Friend Shared Function ClassifyOpenProject(result As OpenProjectResult) As DossierApplicationOutcome
            If result IsNot Nothing AndAlso result.Success Then
                Return DossierApplicationOutcome.Success
            End If
            Select Case result?.ErrorInfo?.Code
                Case "INVALID_ARGUMENT", "PROJECT_NOT_FOUND", "PROJECT_INVALID", "PROJECT_METADATA_MISSING"
                    Return DossierApplicationOutcome.InvalidRequest
                Case "PROJECT_OPEN_FOR_WRITE"
                    Return DossierApplicationOutcome.Conflict
                Case Else
                    Return DossierApplicationOutcome.OperationalFailure
            End Select
        End Function

        ''' <summary>
        ''' Takes plain fields instead of a result object, so any session result type can be
        ''' classified. The caller must extract the fields, which dereferences the result before
        ''' this method runs.
        ''' </summary>
        Friend Shared Function ClassifySessionOperation(success As Boolean,
                                                        errorInfo As AutomationError) As DossierApplicationOutcome
            If success Then
                Return DossierApplicationOutcome.Success
            End If
            Select Case errorInfo?.Code
                Case "INVALID_ARGUMENT"
                    Return DossierApplicationOutcome.InvalidRequest
                ' An absent or read-only session is treated as a state conflict rather than a
                ' malformed request, even though the session id came from the caller.
                Case "SESSION_NOT_FOUND", "SESSION_READ_ONLY"
                    Return DossierApplicationOutcome.Conflict
                Case Else
                    Return DossierApplicationOutcome.OperationalFailure
            End Select
        End Function

        ''' <summary>
        ''' Conflict covers only a write-open project and an existing output. Every request-shape or
        ''' project-content problem in the long list is InvalidRequest, and unlisted codes are
        ''' OperationalFailure.
        ''' </summary>
        Friend Shared Function ClassifyExport(result As RegulatoryExportResult) As DossierApplicationOutcome
            If result IsNot Nothing AndAlso result.Success Then
                Return DossierApplicationOutcome.Success
            End If
            Select Case result?.ErrorInfo?.Code
                Case "PROJECT_OPEN_FOR_WRITE", "OUTPUT_ALREADY_EXISTS"
                    Return DossierApplicationOutcome.Conflict
                Case "INVALID_ARGUMENT", "INVALID_SEQUENCE", "OUTPUT_DIRECTORY_NOT_FOUND",
                     "TEMPORARY_DIRECTORY_NOT_FOUND",
                     "OUTPUT_INSIDE_PROJECT", "PROJECT_NOT_FOUND", "PROJECT_INVALID",
                     "REFERENT_COUNTRY_REQUIRED",
                     "REGISTRATION_KIND_REQUIRED", "PROJECT_METADATA_MISSING", "SEQUENCE_NOT_FOUND",
                     "APPLICATION_TYPE_REQUIRED", "APPLICATION_TYPE_AMBIGUOUS"
                    Return DossierApplicationOutcome.InvalidRequest
                Case Else
                    Return DossierApplicationOutcome.OperationalFailure
            End Select
        End Function

        ''' <summary>
        ''' This table is used only by CloseProject. CloseProjectSession results go through
        ''' ClassifySessionOperation instead.
        ''' </summary>
        Friend Shared Function ClassifyCloseProject(result As CloseProjectResult) As DossierApplicationOutcome
            If result IsNot Nothing AndAlso result.Success Then
                Return DossierApplicationOutcome.Success
            End If
            Select Case result?.ErrorInfo?.Code
                Case "INVALID_ARGUMENT", "INVALID_PATH", "INVALID_TIMEOUT", "SAVE_REQUIRED",
                     "UNSUPPORTED_SCOPE", "PROJECT_NOT_FOUND", "PROJECT_INVALID"
                    Return DossierApplicationOutcome.InvalidRequest
                ' Busy, not-open, reopened, mismatched-path and control-channel problems all
                ' describe the project's current state, so they map to Conflict.
                Case "PROJECT_BUSY", "PROJECT_NOT_OPEN", "PROJECT_NOT_OPEN_FOR_WRITE", "PROJECT_PATH_MISMATCH",
                     "CONTROL_CHANNEL_UNAVAILABLE", "CONTROL_ACCESS_DENIED", "REMOTE_CONTROL_UNAVAILABLE",
                     "PROJECT_REOPENED", "CLOSE_REJECTED"
                    Return DossierApplicationOutcome.Conflict
                Case Else
                    Return DossierApplicationOutcome.OperationalFailure
            End Select
        End Function

        ''' <summary>Disposes application-owned resources, including active project sessions.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Exchange returns the previous value, so only the first caller sees 0 and disposes
            ' the manager. Repeated or concurrent Dispose calls do nothing more.
            If Interlocked.Exchange(Me._disposeState, 1) = 0 Then
                Me._sessionManager.Dispose()
            End If
        End Sub

        Private Sub ThrowIfDisposed()
            ' Volatile.Read makes a flag set by Dispose on another thread visible here. The
            ' exception names the class rather than the instance.
            If Volatile.Read(Me._disposeState) <> 0 Then
                Throw New ObjectDisposedException(NameOf(DossierApplication))
            End If
        End Sub

    End Class

End Namespace
