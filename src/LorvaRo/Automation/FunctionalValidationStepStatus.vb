' Lists the states of a functional validation step; Pending, value 0, is the default.
Namespace Automation
Public Enum FunctionalValidationStepStatus
    Pending = 0
    Running
    Passed
    Warning
    Failed
    Skipped
    Cancelled
End Enum
End Namespace
