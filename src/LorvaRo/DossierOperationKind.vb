''' <summary>
''' Identifies which dossier operation is running; Unknown is 0, so an unset kind reads as Unknown.
''' </summary>
Public Enum DossierOperationKind
    Unknown = 0
    Status
    CreateProject
    OpenProject
    SaveProject
    ValidateProject
    RegulatoryExport
    CloseProject
    ReadProject
    CloseProjectSession
    EctdImport
    EctdIntegrityVerification
    EctdPreservedSourceExport
    EctdValidation
    EctdAuthoring
    EctdSequencePublish
    EctdRegulatoryPackManagement
    EctdReviewExport
    General
    ''' <summary>
    ''' An alias sharing EctdSequencePublish's value, so both names denote one operation.
    ''' </summary>
    EctdPublish = EctdSequencePublish
End Enum
