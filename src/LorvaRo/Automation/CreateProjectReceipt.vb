' Data contracts for idempotent project creation: the input request, the normalized result, and a
' receipt persisted beside the project to check idempotent replays by request id and project GUID.
' The result reports a fresh creation and a replay through separate flags, nests project
' properties and status objects, and carries its error under the JSON name "error".
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace Automation
''' <summary>Parametri comuni per la creazione idempotente di un progetto LorvaRo.</summary>
Public NotInheritable Class CreateProjectRequest
    Public Property ProjectPath As String = String.Empty
    ''' <summary>
    ''' Defaults to "current" when the caller names no template.
    ''' </summary>
    Public Property Template As String = "current"
    ''' <summary>
    ''' Empty by default; no format or uniqueness check happens in this class.
    ''' </summary>
    Public Property RequestId As String = String.Empty
    Public Property RegistrationKind As String = String.Empty
    Public Property MedicineType As String = String.Empty
    Public Property ProductName As String = String.Empty
    Public Property InternationalNonproprietaryName As String = String.Empty
    Public Property Dosage As String = String.Empty
    Public Property DosageForm As String = String.Empty
    Public Property MarketingAuthorizationHolder As String = String.Empty
    Public Property ReferentCountryCode As String = String.Empty
End Class

''' <summary>Risultato normalizzato della creazione idempotente del progetto.</summary>
Public NotInheritable Class CreateProjectResult
    Public Property Success As Boolean
    Public Property Command As String = "create-project"
    Public Property ProjectPath As String = String.Empty
    Public Property RequestId As String = String.Empty
    Public Property RequestIdGenerated As Boolean
    Public Property ProjectGuid As String = String.Empty
    Public Property TemplateVersion As String = String.Empty
    Public Property Created As Boolean
    ''' <summary>
    ''' Separate from Created, so the result can mark a repeated request apart from a new project.
    ''' </summary>
    Public Property IdempotentReplay As Boolean
    Public Property Properties As ProjectPropertiesInfo = Nothing
    Public Property Status As ProjectStatusResult = Nothing
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class

''' <summary>Ricevuta persistita accanto al progetto per verificare gli idempotent replay.</summary>
Friend NotInheritable Class ProjectCreationReceipt
    ''' <summary>
    ''' Starts at 1; Friend scope keeps this receipt type visible only inside its own assembly.
    ''' </summary>
    Public Property SchemaVersion As Integer = 1
    Public Property RequestId As String = String.Empty
    Public Property ProjectGuid As String = String.Empty
    ''' <summary>
    ''' Not nullable, so an unset value is DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property CreatedAtUtc As DateTime
    Public Property AppVersion As String = String.Empty
    Public Property TemplateVersion As String = String.Empty
End Class
End Namespace
