' Contract for reading regulatory pack catalog state and installing a pack file, both cancellable
' through an optional token. It also declares a readiness enum whose default is EvidenceOnly.
Imports System.Threading

Namespace RegulatoryPacks
Public Enum EctdRegulatoryPackReadiness
    EvidenceOnly = 0
    StructuralPreviewReady
    RegionalStructuralAssetsComplete
End Enum

Public Interface IRegulatoryPackManagerBackend
    ReadOnly Property StorageRoot As String

    Function ReadState(Optional cancellationToken As CancellationToken = Nothing) As RegulatoryPackManagerSnapshot

    Function Install(packagePath As String, Optional cancellationToken As CancellationToken = Nothing) As RegulatoryContentPackInstallResult
End Interface
End Namespace
