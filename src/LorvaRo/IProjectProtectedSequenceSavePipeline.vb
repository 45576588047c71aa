''' <summary>
''' Friend contract that runs the protected-sequence part of a save from a request and callbacks and
''' returns a typed result.
''' </summary>
Friend Interface IProjectProtectedSequenceSavePipeline
    Function Execute(request As ProjectProtectedSequenceSaveRequest,
                     callbacks As ProjectProtectedSequenceSaveCallbacks,
                     Optional diagnosticScope As DossierDiagnosticScope = Nothing,
                     Optional compensationJournal As ProjectSaveCompensationJournal = Nothing) As ProjectProtectedSequenceSaveResult
End Interface
