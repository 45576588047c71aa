''' <summary>
''' Enums for back-validation candidate grouping and match scope; Active and SectionAndAttributes
''' are the 0 defaults.
''' </summary>
Public Enum BackValidationCandidateGroup
    Active = 0
    Inactive
    Rejected
End Enum

Public Enum BackValidationMatchScope
    SectionAndAttributes = 0
    Section
    Dossier
End Enum
