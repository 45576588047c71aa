' Friend outcome of an EuVc82 asset check; Pass is 0 and is the default.
Namespace Ectd.Validation
Friend Enum EctdEuVc82AssetOutcome
    Pass = 0
    Fail
    Incomplete
    NotApplicable
    FailIncomplete
End Enum
End Namespace
