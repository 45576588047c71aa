' Declares the application-level entry points for dossier project work and an outcome enum for
' them. Every operation returns a DossierApplicationCall that wraps its own typed result from the
' Automation namespace. Nine operations come as overload pairs: one plain, and one taking a
' DossierOperationContext as its first parameter. ApplyChanges instead takes the context as an
' optional last parameter, and GetProjectSessions and GetCapabilities take no context at all.
' Because the interface inherits IDisposable, whoever obtains an implementation is responsible for
' disposing it.
Namespace ApplicationServices
''' <summary>
''' Success is 0, so an uninitialized outcome reads as success; InvalidRequest is 1, Conflict 2 and
''' OperationalFailure 3.
''' </summary>
Public Enum DossierApplicationOutcome
    Success = 0
    InvalidRequest
    Conflict
    OperationalFailure
    ''' <summary>
    ''' An alias that shares value 1 with InvalidRequest, so the two compare equal and ToString may
    ''' print either name.
    ''' </summary>
    InvalidArguments = InvalidRequest
End Enum

Public Interface IDossierApplication
    Inherits IDisposable

    ''' <summary>
    ''' Omitting the context passes Nothing; unlike most operations, there is no separate overload
    ''' with a leading context.
    ''' </summary>
    Function ApplyChanges(request As Automation.ProjectChangesRequest, Optional operationContext As DossierOperationContext = Nothing) As DossierApplicationCall(Of Automation.ProjectChangesResult)

    ''' <summary>
    ''' Takes the project path as a plain string rather than a request object; the overload below
    ''' adds a leading context.
    ''' </summary>
    Function GetStatus(projectPath As String) As DossierApplicationCall(Of Automation.ProjectStatusResult)

    Function GetStatus(operationContext As DossierOperationContext, projectPath As String) As DossierApplicationCall(Of Automation.ProjectStatusResult)

    Function CreateProject(request As Automation.CreateProjectRequest) As DossierApplicationCall(Of Automation.CreateProjectResult)

    Function CreateProject(operationContext As DossierOperationContext, request As Automation.CreateProjectRequest) As DossierApplicationCall(Of Automation.CreateProjectResult)

    Function Validate(request As Automation.ProjectValidationRequest) As DossierApplicationCall(Of Automation.ProjectValidationResult)

    Function Validate(operationContext As DossierOperationContext, request As Automation.ProjectValidationRequest) As DossierApplicationCall(Of Automation.ProjectValidationResult)

    Function OpenProject(request As Automation.OpenProjectRequest) As DossierApplicationCall(Of Automation.OpenProjectResult)

    Function OpenProject(operationContext As DossierOperationContext, request As Automation.OpenProjectRequest) As DossierApplicationCall(Of Automation.OpenProjectResult)

    Function ReadProject(request As Automation.ReadProjectRequest) As DossierApplicationCall(Of Automation.ReadProjectResult)

    Function ReadProject(operationContext As DossierOperationContext, request As Automation.ReadProjectRequest) As DossierApplicationCall(Of Automation.ReadProjectResult)

    Function SaveProject(request As Automation.SaveProjectRequest) As DossierApplicationCall(Of Automation.SaveProjectResult)

    Function SaveProject(operationContext As DossierOperationContext, request As Automation.SaveProjectRequest) As DossierApplicationCall(Of Automation.SaveProjectResult)

    Function CloseProjectSession(request As Automation.CloseProjectSessionRequest) As DossierApplicationCall(Of Automation.CloseProjectSessionResult)

    Function CloseProjectSession(operationContext As DossierOperationContext, request As Automation.CloseProjectSessionRequest) As DossierApplicationCall(Of Automation.CloseProjectSessionResult)

    Function GetProjectSessions() As DossierApplicationCall(Of Automation.ProjectSessionsResult)

    Function Export(request As Automation.RegulatoryExportRequest) As DossierApplicationCall(Of Automation.RegulatoryExportResult)

    Function Export(operationContext As DossierOperationContext, request As Automation.RegulatoryExportRequest) As DossierApplicationCall(Of Automation.RegulatoryExportResult)

    Function CloseProject(request As Automation.CloseProjectRequest) As DossierApplicationCall(Of Automation.CloseProjectResult)

    Function CloseProject(operationContext As DossierOperationContext, request As Automation.CloseProjectRequest) As DossierApplicationCall(Of Automation.CloseProjectResult)

    Function GetCapabilities() As DossierApplicationCall(Of Automation.EnvironmentCapabilitiesResult)
End Interface
End Namespace
