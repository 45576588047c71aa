''' <summary>
''' Friend contract that prepares the database before a save; an optional checkpoint Action and
''' compensation journal can be supplied.
''' </summary>
Friend Interface IProjectSaveDatabasePreparationService
    Function Execute(request As ProjectSaveDatabasePreparationRequest,
                      Optional compensationJournal As ProjectSaveCompensationJournal = Nothing,
                      Optional checkpoint As Action = Nothing,
                      Optional diagnosticScope As DossierDiagnosticScope = Nothing) As ProjectSaveDatabasePreparationResult
End Interface
