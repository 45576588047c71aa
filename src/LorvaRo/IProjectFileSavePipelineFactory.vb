''' <summary>
''' Runs one project file save from a request and returns its result.
''' </summary>
Friend Interface IProjectFileSavePipelineFactory
    ''' <summary>
    ''' The compensation journal and the diagnostic scope are both optional and default to Nothing.
    ''' </summary>
    Function Execute(request As ProjectFileSaveRequest,
                     Optional compensationJournal As ProjectSaveCompensationJournal = Nothing,
                     Optional diagnosticScope As DossierDiagnosticScope = Nothing) As ProjectFileSaveResult
End Interface
