''' <summary>
''' File processing operation kinds; CountPages is 0 and is the default.
''' </summary>
Public Enum FileProcessingOperationKind
    CountPages = 0
    CalculateFileSizes
    SynchronizePdfIndex
    ExtractDoclingText
    MarkForDeletion
    UnmarkDeletion
    CheckIntegrity
End Enum
