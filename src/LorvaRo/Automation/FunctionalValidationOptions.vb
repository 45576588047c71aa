' Settings for a validation run: asset and working directories, and whether a failed workspace is
' kept.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Automation
Public NotInheritable Class FunctionalValidationOptions

    Public Property AssetDirectory As String = String.Empty

    Public Property WorkingRoot As String = String.Empty

    Public Property KeepWorkspaceOnFailure As Boolean = True

End Class
End Namespace
