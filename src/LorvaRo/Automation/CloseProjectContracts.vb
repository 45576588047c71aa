' Plain data contracts for closing a LorvaRo project: a request with defaults, a normalized
' result, and the raw response of the WriterBridge project.control.close command. None of the
' classes holds logic; they only carry values and, through System.Text.Json attributes, set a JSON
' property name.
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>Parametri comuni per la chiusura di un progetto LorvaRo.</summary>
Public NotInheritable Class CloseProjectRequest
    Public Property ProjectPath As String = String.Empty
    ''' <summary>
    ''' Defaults to True, so a request that leaves Save out asks for a save.
    ''' </summary>
    Public Property Save As Boolean = True
    ''' <summary>
    ''' Defaults to 120 seconds; nothing here checks the range.
    ''' </summary>
    Public Property TimeoutSeconds As Integer = 120
    Public Property Scope As String = "writer"
End Class

''' <summary>Risultato normalizzato della chiusura di un progetto LorvaRo.</summary>
Public NotInheritable Class CloseProjectResult
    Public Property Success As Boolean
    Public Property Command As String = "close"
    Public Property ProjectPath As String = String.Empty
    Public Property SaveRequested As Boolean
    Public Property SavePerformed As Boolean
    Public Property CloseRequested As Boolean
    Public Property AlreadyClosed As Boolean
    Public Property Scope As String = "writer"
    Public Property TargetedSessions As Integer
    Public Property ClosedSessions As Integer
    Public Property InitialStatus As ProjectStatusResult = Nothing
    Public Property FinalStatus As ProjectStatusResult = Nothing
    ''' <summary>
    ''' Nullable, so it stays Nothing and serializes as null unless it is set.
    ''' </summary>
    Public Property CompletedAtUtc As DateTime?
    ''' <summary>
    ''' Written to and read from JSON as "error" rather than under the property name.
    ''' </summary>
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class

''' <summary>Risposta raw del comando WriterBridge project.control.close.</summary>
Public NotInheritable Class ProjectControlCloseResponse
    Public Property Success As Boolean
    Public Property Code As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property ProjectPath As String = String.Empty
    Public Property SaveRequested As Boolean
    ''' <summary>
    ''' Present only in the raw response; CloseProjectResult has no matching property.
    ''' </summary>
    Public Property DiscardRequested As Boolean
    Public Property SavePerformed As Boolean
    Public Property CloseRequested As Boolean
End Class
End Namespace
