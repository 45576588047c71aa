''' <summary>
''' Friend contract for three auxiliary file steps of a project save: archiving legacy project data,
''' copying generated artifacts and deleting legacy project XML. All three are Subs, so none reports
''' its outcome through a return value. All accept an optional diagnostic scope and compensation
''' journal that default to Nothing.
''' </summary>
Friend Interface IProjectAuxiliaryFileSavePipeline
    ''' <summary>
    ''' Besides the request, the databaseTreeIsReady flag is the only required input.
    ''' </summary>
    Sub ArchiveLegacyProjectData(request As ProjectAuxiliaryFileSaveRequest,
                                 databaseTreeIsReady As Boolean,
                                 Optional diagnosticScope As DossierDiagnosticScope = Nothing,
                                 Optional compensationJournal As ProjectSaveCompensationJournal = Nothing)

    ''' <summary>
    ''' This is the only step of the three that takes callbacks.
    ''' </summary>
    Sub CopyGeneratedArtifacts(request As ProjectAuxiliaryFileSaveRequest,
                               callbacks As ProjectAuxiliaryFileSaveCallbacks,
                               Optional diagnosticScope As DossierDiagnosticScope = Nothing,
                               Optional compensationJournal As ProjectSaveCompensationJournal = Nothing)

    Sub DeleteLegacyProjectXml(request As ProjectAuxiliaryFileSaveRequest,
                               Optional diagnosticScope As DossierDiagnosticScope = Nothing,
                               Optional compensationJournal As ProjectSaveCompensationJournal = Nothing)
End Interface
