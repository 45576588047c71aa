' TEMPORARY SKELETON (issues 7-15): replaced by the real classes.
Imports System.Data.SQLite
Imports LorvaRo.ApplicationServices

Namespace Automation
Friend Class HeadlessProjectSessionManager
    Implements IDisposable
    Public Function CloseProjectSession(request As CloseProjectSessionRequest) As CloseProjectSessionResult
        Throw New NotImplementedException()
    End Function
    Public Function CloseProjectSession(operationContext As DossierOperationContext, request As CloseProjectSessionRequest) As CloseProjectSessionResult
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
    Public Function GetSessions() As ProjectSessionsResult
        Throw New NotImplementedException()
    End Function
    Public Function OpenProject(request As OpenProjectRequest) As OpenProjectResult
        Throw New NotImplementedException()
    End Function
    Public Function OpenProject(operationContext As DossierOperationContext, request As OpenProjectRequest) As OpenProjectResult
        Throw New NotImplementedException()
    End Function
    Public Function ReadProject(request As ReadProjectRequest) As ReadProjectResult
        Throw New NotImplementedException()
    End Function
    Public Function ReadProject(operationContext As DossierOperationContext, request As ReadProjectRequest) As ReadProjectResult
        Throw New NotImplementedException()
    End Function
    Public Function SaveProject(request As SaveProjectRequest) As SaveProjectResult
        Throw New NotImplementedException()
    End Function
    Public Function SaveProject(operationContext As DossierOperationContext, request As SaveProjectRequest) As SaveProjectResult
        Throw New NotImplementedException()
    End Function
End Class

Friend NotInheritable Class HeadlessProjectOperationSessionManager
    Public Shared Function AcquireExclusive(operationContext As DossierOperationContext, projectPath As String) As HeadlessProjectOperationSession
        Throw New NotImplementedException()
    End Function
    Public Shared Sub Unregister(sessionId As String)
        Throw New NotImplementedException()
    End Sub
End Class

Friend Class HeadlessProjectExclusiveLease
    Implements IDisposable
    Public Property SessionId As String
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Friend NotInheritable Class HeadlessProjectDatabaseInitializer
    Public Shared Function Initialize(databasePath As String, initialData As DataTable, defaultDatabasePath As String, applicationVersion As String, workspace As ProjectDatabaseWorkspace) As SQLiteConnection
        Throw New NotImplementedException()
    End Function
End Class

Friend NotInheritable Class ProjectEditingService
    Public Shared Function Execute(request As ProjectChangesRequest, operationContext As DossierOperationContext, assetDirectory As String) As ProjectChangesResult
        Throw New NotImplementedException()
    End Function
End Class

Friend NotInheritable Class ProjectValidationService
    Public Shared Function Validate(request As ProjectValidationRequest) As ProjectValidationResult
        Throw New NotImplementedException()
    End Function
    Public Shared Function Validate(operationContext As DossierOperationContext, request As ProjectValidationRequest) As ProjectValidationResult
        Throw New NotImplementedException()
    End Function
End Class

Friend NotInheritable Class EnvironmentCapabilitiesService
    Public Shared Function GetCapabilities(assetDirectory As String) As EnvironmentCapabilitiesResult
        Throw New NotImplementedException()
    End Function
End Class

Public NotInheritable Class RegulatoryReverseValidationService
    Public Shared Function Validate(request As RegulatoryReverseValidationRequest, assetDirectory As String, Optional context As DossierOperationContext = Nothing) As RegulatoryReverseValidationResult
        Throw New NotImplementedException()
    End Function
End Class

Friend Enum SupportedRegulatoryXmlVersion
    V1_0 = 0
    V1_1 = 1
End Enum
End Namespace
