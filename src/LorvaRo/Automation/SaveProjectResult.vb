' Outcome of saving a project draft, with session info, a persisted flag, the database path and
' the save time.
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>Результат сохранения project draft.</summary>
Public NotInheritable Class SaveProjectResult
    Public Property Success As Boolean
    Public Property Command As String = "save-project"
    Public Property OperationId As String = String.Empty
    Public Property Session As ProjectSessionInfo = Nothing
    ''' <summary>
    ''' Kept apart from Success, so the two flags can be reported independently.
    ''' </summary>
    Public Property Persisted As Boolean
    Public Property DatabasePath As String = String.Empty
    Public Property SavedAtUtc As DateTime?
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class

End Namespace
