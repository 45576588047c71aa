' Progress payload for functional Excel validation: step code, message, a Current-of-Total
' position and an optional step result.
Namespace Automation
''' <summary>Avanzamento della validazione funzionale Excel.</summary>
Public NotInheritable Class FunctionalValidationProgressInfo
  Public Property StepCode As String = String.Empty
  Public Property Message As String = String.Empty
  Public Property Current As Integer
  Public Property Total As Integer
  Public Property Result As FunctionalValidationStepResult = Nothing
End Class
End Namespace
