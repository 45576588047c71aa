' Status and kind enums for Ectd validation rules; a default status is Applied and a default kind
' is ProjectIntegrity.
Namespace Ectd.Validation
Public Enum EctdValidationRuleExecutionStatus
    Applied = 0
    Disabled
    NotApplicable
    SkippedPrerequisite
    PartiallyApplied
End Enum

Public Enum EctdValidationRuleKind
    ProjectIntegrity = 0
    SequenceNumberFormat
    SequenceDuplicate
    SequenceGap
    RequiredIndexXml
    LeafHref
    LeafChecksum
    LeafOperation
    ModifiedTargetConsistency
    CurrentViewLifecycle
    BasicRelativePath
    ImportedIndexDtd
    ImportedRegionalDtd
    EuVc82RegulatoryAsset
    EuVc82Backbone
    ''' <summary>
    ''' An alias with value 0, the same as ProjectIntegrity, so the two cannot be told apart at run
    ''' time.
    ''' </summary>
    IntegrityPrerequisite = ProjectIntegrity
End Enum

End Namespace
