' Enums for the Ectd dossier outline: file integrity, lifecycle status, display mode and node
' kind. Each one defaults to its first member, which has value 0.
Namespace Ectd
Public Enum EctdDossierIntegrityStatus
    Unknown = 0
    Available
    MissingFile
    ChecksumMismatch
End Enum

Public Enum EctdDossierLifecycleStatus
    Current = 0
    Replaced
    Deleted
    Historical
    DeleteEvent
    UnresolvedTarget
End Enum

Public Enum EctdDossierOutlineMode
    CurrentView = 0
    SelectedSequence
    FullLifecycle
End Enum

Public Enum EctdDossierOutlineNodeKind
    ModuleNode = 0
    Section
    Document
    Unclassified
End Enum
End Namespace
