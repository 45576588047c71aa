''' <summary>
''' Severity and kind enums for dossier integrity findings; Information and MissingFilePath are the
''' 0 defaults.
''' </summary>
Public Enum DossierIntegrityFindingSeverity
    Information = 0
    Warning
    ''' <summary>
    ''' Error needs brackets because it is a Visual Basic keyword.
    ''' </summary>
    [Error]
End Enum

Public Enum DossierIntegrityFindingKind
    MissingFilePath = 0
    MissingFile
    InaccessibleFile
    InvalidFilePath
    HashCalculationFailed
    HashMismatch
    MissingHashMetadata
    HashMetadataPrepared
    DuplicateContent
    ReplacementConflict
    ExternalFilePath
    StructuralError
End Enum
