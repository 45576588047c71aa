' Authoring sequence status with explicit values 0 to 5; Draft is the default.
Namespace Ectd
Public Enum EctdAuthoringSequenceStatus
    Draft = 0
    Frozen = 1
    Published = 2
    Submitted = 3
    Accepted = 4
    Rejected = 5
End Enum
End Namespace
