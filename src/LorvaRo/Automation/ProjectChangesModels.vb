' Data shapes for an apply-changes command. The request names a project by path and GUID, carries
' a request id, a dry-run flag and a list of changes. The result repeats those identifiers and
' reports success, whether anything was persisted, whether the request was an idempotent replay, a
' backup path and a list of per-item outcomes. The Imports supplies the attribute that renames the
' error property in JSON.
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>
''' Представляет содержимое ProjectChangesModels.
''' </summary>
Public NotInheritable Class ProjectChangesRequest
    Public Property ProjectPath As String = ""
    Public Property ProjectGuid As String = ""
    Public Property RequestId As String = ""
    Public Property DryRun As Boolean
    Public Property Changes As List(Of ProjectChange) = New List(Of ProjectChange)
End Class

''' <summary>
''' Представляет содержимое ProjectChangesModels.
''' </summary>
Public NotInheritable Class ProjectChangeItem
    Public Property Kind As String = ""
    Public Property NodeId As String = ""
    Public Property TargetNodeId As String = ""
    Public Property FilePath As String = ""
    Public Property Sha256 As String = ""
    ''' <summary>
    ''' Nullable, so an item can carry no sequence number at all, which is distinct from zero.
    ''' </summary>
    Public Property SequenceNumber As Integer?
    Public Property CountryCode As String = ""
    Public Property PreviousSequenceStatus As String = ""
    Public Property SequenceStatus As String = ""
    ''' <summary>
    ''' Unlike the string properties, Items and Warnings start as Nothing, so code must check them
    ''' before enumerating. Items lets an item nest child items of its own type.
    ''' </summary>
    Public Property Items As List(Of ProjectChangeItem)
    Public Property Warnings As List(Of String)
End Class

''' <summary>
''' Представляет содержимое ProjectChangesModels.
''' </summary>
Public NotInheritable Class ProjectChangesResult
    Public Property Success As Boolean
    Public Property Command As String = "apply-changes"
    Public Property RequestId As String = ""
    Public Property ProjectPath As String = ""
    Public Property ProjectGuid As String = ""
    Public Property DryRun As Boolean
    Public Property Persisted As Boolean
    Public Property IdempotentReplay As Boolean
    Public Property BackupPath As String = ""
    Public Property Items As List(Of ProjectChangeItem) = New List(Of ProjectChangeItem)
    Public Property CompletedAtUtc As Date?
    ''' <summary>
    ''' Written to and read from JSON under the name error rather than ErrorInfo.
    ''' </summary>
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError
End Class
End Namespace
