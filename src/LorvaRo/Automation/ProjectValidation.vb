' Defines the request and reply shapes for the "validate" automation command. A request names one
' project path and carries a hash-check flag. The result reports overall and database validity,
' counts per severity and a list of findings, each tying a node or file to an expected and an
' actual value.
Namespace Automation
''' <summary>
''' Request for validating one existing project through the automation host.
''' </summary>
Public NotInheritable Class ProjectValidationRequest
    Public Property ProjectPath As String = String.Empty
    Public Property RequestId As String = String.Empty

    ''' <summary>Whether file hashes are checked; enabled by default.</summary>
    Public Property CheckFileHashes As Boolean = True
End Class

''' <summary>One validation finding for a project node or file.</summary>
Public NotInheritable Class ProjectValidationFindingInfo
    Public Property NodeId As String = String.Empty
    Public Property FileName As String = String.Empty
    Public Property DossierPath As String = String.Empty
    Public Property PhysicalPath As String = String.Empty
    ''' <summary>
    ''' Kind and Severity are free strings, so whatever values a producer emits pass through without
    ''' any checking here.
    ''' </summary>
    Public Property Kind As String = String.Empty
    Public Property Severity As String = String.Empty
    Public Property Details As String = String.Empty
    Public Property ExpectedValue As String = String.Empty
    Public Property ActualValue As String = String.Empty
End Class

''' <summary>Structured validation result for project checks.</summary>
Public NotInheritable Class ProjectValidationResult
    Public Property Success As Boolean
    Public Property Command As String = "validate"
    Public Property ProjectPath As String = String.Empty
    Public Property OperationId As String = String.Empty
    Public Property SessionId As String = String.Empty
    Public Property Valid As Boolean
    Public Property DatabaseValid As Boolean
    ''' <summary>
    ''' Records whether hash checks ran for this result, separately from what the request asked for
    ''' through CheckFileHashes.
    ''' </summary>
    Public Property FileHashesChecked As Boolean
    Public Property CheckedFileCount As Integer
    Public Property VerifiedFileCount As Integer
    Public Property ErrorCount As Integer
    Public Property WarningCount As Integer
    Public Property InformationCount As Integer
    Public Property Findings As List(Of ProjectValidationFindingInfo) = Nothing
    Public Property StartedAtUtc As Date
    ''' <summary>
    ''' Nullable, so a result can carry a start time with no completion time.
    ''' </summary>
    Public Property CompletedAtUtc As Date?

    <System.Text.Json.Serialization.JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class
End Namespace
