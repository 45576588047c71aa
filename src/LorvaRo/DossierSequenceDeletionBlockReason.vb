''' <summary>
''' Reasons a sequence deletion is blocked; None is 0 and is the default.
''' </summary>
Public Enum DossierSequenceDeletionBlockReason
    None = 0
    SequenceNotFound
    InvalidSequenceNumber
    ProtectionMustBeN0
    SequenceIsNotLast
    SequenceHasReferences
End Enum
