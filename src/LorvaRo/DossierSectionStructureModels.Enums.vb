''' <summary>
''' Enums for section removal kind, structure origin and structure state, each defaulting to its 0
''' member.
''' </summary>
Public Enum DossierSectionRemovalKind
    None = 0
    RegionalModule
    DuplicateSection
End Enum

Public Enum DossierSectionStructureOrigin
    Standard = 0
    Custom
    System
End Enum

Public Enum DossierSectionStructureState
    Active = 0
    Hidden
    Excluded
End Enum
