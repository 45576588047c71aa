' TEMPORARY SKELETON: replaced by the real classes.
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

End Namespace
