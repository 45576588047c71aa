' Holds the outcome of closing a project session for System.Text.Json serialization.
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>Результат закрытия проект-сессии.</summary>
Public NotInheritable Class CloseProjectSessionResult
    Public Property Success As Boolean
    Public Property Command As String = "close-project-session"
    Public Property OperationId As String = String.Empty
    Public Property SessionId As String = String.Empty
    Public Property ProjectPath As String = String.Empty
    Public Property AlreadyClosed As Boolean
    ''' <summary>
    ''' Nullable, so it serializes as null when no close time is set.
    ''' </summary>
    Public Property ClosedAtUtc As DateTime?
    ''' <summary>
    ''' Renamed so the JSON key is error instead of the property name.
    ''' </summary>
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class

End Namespace
