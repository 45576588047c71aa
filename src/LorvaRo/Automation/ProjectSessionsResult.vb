' Outcome of reading project sessions, carrying the session list and the observation time.
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>Результат чтения проект-сессий.</summary>
Public NotInheritable Class ProjectSessionsResult
    Public Property Success As Boolean
    Public Property Command As String = "project-sessions"
    Public Property Sessions As List(Of ProjectSessionInfo) = Nothing
    ''' <summary>
    ''' Non-nullable, so it is DateTime.MinValue unless assigned.
    ''' </summary>
    Public Property ObservedAtUtc As DateTime
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class

End Namespace
