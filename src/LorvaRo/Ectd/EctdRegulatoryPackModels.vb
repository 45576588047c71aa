Namespace Ectd
''' <summary>
''' ApplicationDefault is 0, so an unset origin reads as the application default rather than as an
''' explicit sequence binding.
''' </summary>
Public Enum EctdRegulatoryPackBindingOrigin
    ApplicationDefault = 0
    ExplicitSequence
End Enum

''' <summary>
''' UnboundDraft is 0, the value an unset state holds.
''' </summary>
Public Enum EctdSequenceRegulatoryPackState
    ''' <summary>История до появления привязки; в UI доступно только безопасное закрепление, но не замена пакета.</summary>
    UnboundDraft = 0
    ''' <summary>Черновая последовательность уже привязана к точной версии пакета, которую можно явно обновить.</summary>
    BoundDraft
    ''' <summary>Финальная последовательность закреплена и изменяется лишь через управляемое локирование пакета.</summary>
    BoundLocked
    ''' <summary>Старая финальная последовательность без пина остаётся проверяемой по действующим правилам.</summary>
    LegacyUnpinned
    Missing
    LegacyMissing
    LegacyDraftEvidence
    LegacyFrozenEvidence
End Enum

Public Interface IEctdRegulatoryPackSelectionBackend
    Function ReadState(projectFolder As String, Optional operationContext As DossierOperationContext = Nothing) As EctdRegulatoryPackSelectionSnapshot

    ''' <summary>
    ''' expectedBindingRevision is a nullable Long, so Nothing is a value distinct from every
    ''' revision number, including 0.
    ''' </summary>
    Function BindApplication(projectFolder As String, applicationId As String, exactReference As RegulatoryPacks.EctdRegulatoryPackReference, expectedBindingRevision As Long?, Optional operationContext As DossierOperationContext = Nothing) As EctdApplicationPackBinding

    Function BindSequence(projectFolder As String, sequenceId As String, exactReference As RegulatoryPacks.EctdRegulatoryPackReference, expectedBindingRevision As Long?, Optional operationContext As DossierOperationContext = Nothing) As EctdSequencePackBinding
End Interface
End Namespace
