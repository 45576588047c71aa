' Outcome of a read-only project read, carrying session info and a page of project nodes with
' paging counters.
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>Результат чтения проекта без записи.</summary>
Public NotInheritable Class ReadProjectResult
    Public Property Success As Boolean
    Public Property Command As String = "read-project"
    Public Property OperationId As String = String.Empty
    Public Property Session As ProjectSessionInfo = Nothing
    ''' <summary>
    ''' Offset, Limit, TotalCount and ReturnedCount are plain integers, so unset values are 0.
    ''' </summary>
    Public Property Offset As Integer
    Public Property Limit As Integer
    Public Property TotalCount As Integer
    Public Property ReturnedCount As Integer
    Public Property Items As List(Of ProjectNodeInfo) = Nothing
    Public Property CompletedAtUtc As DateTime?
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class

End Namespace
