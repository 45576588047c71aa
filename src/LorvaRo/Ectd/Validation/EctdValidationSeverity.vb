' Validation severity; Information is 0, and Error is bracketed because it is a keyword.
Namespace Ectd.Validation
Public Enum EctdValidationSeverity
    Information = 0
    Warning
    [Error]
End Enum
End Namespace
