''' <summary>
''' Создает и запускает pipeline сохранения файлов проекта.
''' </summary>
Friend NotInheritable Class ProjectFileSavePipelineFactory
    Implements IProjectFileSavePipelineFactory

    ''' <summary>
    ''' Выполняет сохранение файлов проекта.
    ''' </summary>
    ''' <param name="request">Параметры сохранения файлов.</param>
    ''' <param name="compensationJournal">Журнал компенсации операций сохранения.</param>
    ''' <param name="diagnosticScope">Область диагностического спана сохранения проекта.</param>
    ''' <returns>Результат сохранения файлов.</returns>
    Public Function Execute(request As ProjectFileSaveRequest, Optional compensationJournal As ProjectSaveCompensationJournal = Nothing, Optional diagnosticScope As DossierDiagnosticScope = Nothing) As ProjectFileSaveResult Implements IProjectFileSavePipelineFactory.Execute
        ' A null request fails here, before any pipeline or file work starts.
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

        ' A new pipeline is built on every call, so no state carries over between saves. An
        ' omitted journal or diagnostic scope is passed on as Nothing.
        Dim pipeline = New ProjectFileSavePipeline(request.Tree, request.SourceContext, request.TargetProjectFolder, request.MaximumSequenceNumber, request.ExportAll, request.PathLongPrefix, request.Callbacks, diagnosticScope, compensationJournal)
        Return pipeline.Execute()
    End Function

End Class
