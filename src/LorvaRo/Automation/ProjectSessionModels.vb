' Request and result shapes for a project session. A project is opened by path, then read, saved
' or closed through a SessionId, which is the same field ProjectSessionInfo reports in the open
' result. Each request carries its own request id. ProjectSessionInfo describes an open session
' with node, file, load and save counts. ProjectNodeInfo describes one node with its dossier
' location, numbering codes, status and hashes. Every string property starts as an empty string,
' while the object and list references start as Nothing.
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>
''' Представляет содержимое ProjectSessionModels.
''' </summary>
Public NotInheritable Class OpenProjectRequest
    Public Property ProjectPath As String = String.Empty
    Public Property RequestId As String = String.Empty
    ''' <summary>
    ''' Bracketed because ReadOnly is a Visual Basic keyword. It defaults to True, so a request that
    ''' never sets it keeps True.
    ''' </summary>
    Public Property [ReadOnly] As Boolean = True
End Class

''' <summary>
''' Представляет содержимое ProjectSessionModels.
''' </summary>
Public NotInheritable Class ReadProjectRequest
    Public Property SessionId As String = String.Empty
    Public Property RequestId As String = String.Empty
    ''' <summary>
    ''' Paging values; a request that sets neither sends Offset 0 and Limit 200.
    ''' </summary>
    Public Property Offset As Integer
    Public Property Limit As Integer = 200
    Public Property FilesOnly As Boolean
    ''' <summary>
    ''' Left as Nothing by default rather than an empty list, so an absent list can be told apart
    ''' from an empty one.
    ''' </summary>
    Public Property NodeIds As List(Of String) = Nothing
End Class

''' <summary>
''' Представляет содержимое ProjectSessionModels.
''' </summary>
Public NotInheritable Class SaveProjectRequest
    Public Property SessionId As String = String.Empty
    Public Property RequestId As String = String.Empty
End Class

''' <summary>
''' Представляет содержимое ProjectSessionModels.
''' </summary>
Public NotInheritable Class CloseProjectSessionRequest
    Public Property SessionId As String = String.Empty
    Public Property RequestId As String = String.Empty
End Class

''' <summary>
''' Представляет содержимое ProjectSessionModels.
''' </summary>
Public NotInheritable Class ProjectSessionInfo
    Public Property SessionId As String = String.Empty
    Public Property ProjectPath As String = String.Empty
    Public Property ProjectGuid As String = String.Empty
    Public Property AccessMode As String = String.Empty
    Public Property OperationId As String = String.Empty
    Public Property OpenedAtUtc As Date
    Public Property NodeCount As Integer
    Public Property FileCount As Integer
    Public Property SourceLoadCount As Long
    Public Property PublishedSaveCount As Long
End Class

''' <summary>
''' Представляет содержимое ProjectSessionModels.
''' </summary>
Public NotInheritable Class ProjectNodeInfo
    Public Property NodeId As String = String.Empty
    Public Property ParentNodeId As String = String.Empty
    Public Property FileName As String = String.Empty
    Public Property DossierPath As String = String.Empty
    Public Property FilePath As String = String.Empty
    Public Property PhysicalPath As String = String.Empty
    Public Property DossierFileId As String = String.Empty
    Public Property MainCtdNumber As String = String.Empty
    Public Property OtdNumber As String = String.Empty
    Public Property DocumentCode As String = String.Empty
    Public Property CountryCode As String = String.Empty
    Public Property NodeKind As String = String.Empty
    Public Property ImageIndex As Integer
    Public Property SelectedImageIndex As Integer
    Public Property Status As String = String.Empty
    Public Property OperationType As String = String.Empty
    ''' <summary>
    ''' Four separate hash fields, each defaulting to an empty string, so a node may fill any subset
    ''' of them.
    ''' </summary>
    Public Property LegacyMd5 As String = String.Empty
    Public Property Md5 As String = String.Empty
    Public Property Sha1 As String = String.Empty
    Public Property Sha256 As String = String.Empty
    ''' <summary>
    ''' IsFile and ExistsOnDisk are independent flags, so a file node can still report ExistsOnDisk
    ''' as False.
    ''' </summary>
    Public Property IsFile As Boolean
    Public Property ExistsOnDisk As Boolean
End Class

''' <summary>
''' Представляет содержимое ProjectSessionModels.
''' </summary>
Public NotInheritable Class OpenProjectResult
    Public Property Success As Boolean
    ''' <summary>
    ''' Defaults to open-project, just as the change result defaults to apply-changes, so results
    ''' can be told apart by this field.
    ''' </summary>
    Public Property Command As String = "open-project"
    Public Property OperationId As String = String.Empty
    Public Property Session As ProjectSessionInfo = Nothing
    Public Property Properties As ProjectPropertiesInfo = Nothing
    Public Property Sequences As List(Of ProjectSequenceInfo) = Nothing
    Public Property StartedAtUtc As Date
    ''' <summary>
    ''' Nullable while StartedAtUtc is not, so a result can carry a start time without a completion
    ''' time.
    ''' </summary>
    Public Property CompletedAtUtc As Date?
    ''' <summary>
    ''' Written to and read from JSON under the name error rather than ErrorInfo.
    ''' </summary>
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class

End Namespace
