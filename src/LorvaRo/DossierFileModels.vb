''' <summary>
''' Enums that classify dossier files by add target, diagnostic state, lifecycle state and node
''' kind.
''' </summary>
Public Enum DossierFileAddTargetKind
    ''' <summary>
    ''' Unsupported is -1, so a zero-filled value means RegularDossierSection, not Unsupported.
    ''' </summary>
    Unsupported = -1
    RegularDossierSection = 0
    ApprovedDocumentScans
    RegulatorRequests
    RegulatoryXmlArchive
End Enum

Public Enum DossierFileDiagnosticState
    None = 0
    Temporary
    IntegrityFailure
    Missing
    Duplicate
    ReplacementConflict
End Enum

Public Enum DossierFileLifecycleState
    None = 0
    Draft
    Active
    PendingDelete
    PendingReplace
    Excluded
    Rejected
    NotApplicable = None
End Enum

Public Enum DossierFileNodeKind
    None = 0
    RegularDossierFile
    EmbeddedWordSource
    ApprovedDocumentScan
    RegulatorRequest
    RegulatoryXml
    NotFile = None
End Enum
