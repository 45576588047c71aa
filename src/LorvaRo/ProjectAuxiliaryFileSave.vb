Imports System.IO

''' <summary>
''' Параметры этапа вспомогательного сохранения проекта.
''' </summary>
Friend NotInheritable Class ProjectAuxiliaryFileSaveRequest

    ''' <summary>
    ''' Создает параметры вспомогательного сохранения.
    ''' </summary>
    ''' <param name="projectFolder">Папка сохраняемого проекта.</param>
    ''' <param name="temporaryProjectFolder">Временная папка проекта.</param>
    ''' <param name="projectDataFileBaseName">Базовое имя файлов проекта.</param>
    Public Sub New(projectFolder As String, temporaryProjectFolder As String, projectDataFileBaseName As String)
        ' Null values become String.Empty, so path building never receives Nothing.
        Me.ProjectFolder = If(projectFolder, String.Empty)
        Me.TemporaryProjectFolder = If(temporaryProjectFolder, String.Empty)
        Me.ProjectDataFileBaseName = If(projectDataFileBaseName, String.Empty)
    End Sub

    ''' <summary>
    ''' Получает папку сохраняемого проекта.
    ''' </summary>
    Public ReadOnly Property ProjectFolder As String

    ''' <summary>
    ''' Получает временную папку проекта.
    ''' </summary>
    Public ReadOnly Property TemporaryProjectFolder As String

    ''' <summary>
    ''' Получает базовое имя файлов проекта.
    ''' </summary>
    Public ReadOnly Property ProjectDataFileBaseName As String

End Class

''' <summary>
''' Коллбеки вспомогательного сохранения проекта.
''' </summary>
Friend NotInheritable Class ProjectAuxiliaryFileSaveCallbacks
    ''' <summary>
    ''' Обработчик safe checkpoint.
    ''' </summary>
    Public Property Checkpoint As Action

    ''' <summary>
    ''' Копирует содержимое одной папки в другую.
    ''' </summary>
    Public Property CopyDirectoryContents As Action(Of String, String)

End Class

''' <summary>
''' Pipeline вспомогательных файлов проекта.
''' </summary>
Friend NotInheritable Class ProjectAuxiliaryFileSavePipeline
    Implements IProjectAuxiliaryFileSavePipeline

    ''' <summary>
    ''' Every file-system call goes through this delegate, while diagnostic messages show the
    ''' unprepared path.
    ''' </summary>
    Private ReadOnly prepareFileSystemPath As Func(Of String, String)

    ''' <summary>
    ''' Создает pipeline.
    ''' </summary>
    ''' <param name="prepareFileSystemPath">Подготовка файлового пути Windows.</param>
    Public Sub New(prepareFileSystemPath As Func(Of String, String))
        ' The delegate is required because no file operation here works without it.
        If prepareFileSystemPath Is Nothing Then Throw New ArgumentNullException(NameOf(prepareFileSystemPath))

        Me.prepareFileSystemPath = prepareFileSystemPath
    End Sub

    ''' <summary>
    ''' Переименовывает старый XML проекта в legacy-архив после сохранения данных в базу.
    ''' </summary>
    ''' <param name="request">Параметры вспомогательного сохранения.</param>
    ''' <param name="databaseTreeIsReady">Признак готовности дерева проекта в базе.</param>
    ''' <param name="diagnosticScope">Область диагностического спана сохранения проекта.</param>
    ''' <param name="compensationJournal">Журнал компенсации файловых операций.</param>
    Public Sub ArchiveLegacyProjectData(request As ProjectAuxiliaryFileSaveRequest, databaseTreeIsReady As Boolean, Optional diagnosticScope As DossierDiagnosticScope = Nothing, Optional compensationJournal As ProjectSaveCompensationJournal = Nothing) Implements IProjectAuxiliaryFileSavePipeline.ArchiveLegacyProjectData
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        ' The old XML is only archived once the tree is in the database; until then it is left
        ' untouched.
        If Not databaseTreeIsReady Then Return

        Dim sourcePath As String = Path.Combine(request.ProjectFolder, request.ProjectDataFileBaseName + ".xml")
        If Not File.Exists(PreparePath(sourcePath)) Then Return

        ' For example, base name Dossier moves Dossier.xml to old_Dossier.xml in the same
        ' folder.
        Dim archivePath As String = Path.Combine(request.ProjectFolder, "old_" + request.ProjectDataFileBaseName + ".xml")
        ' Both files are protected before the move, so the journal holds their prior state
        ' even if the move fails partway.
        compensationJournal?.ProtectFile(PreparePath(sourcePath))
        ' The archive path is protected as well because the move overwrites an existing old_
        ' file, and its previous content must be restorable.
        compensationJournal?.ProtectFile(PreparePath(archivePath))
        ' Any exception from the diagnostic step or the move is swallowed, so the method
        ' returns normally even if the XML stays in place.
        Try
            RaiseDiagnosticStep(diagnosticScope, "move_old_project_data_xml.before", "Source=" + sourcePath)
            ' Overwrite is True, so an earlier old_ archive is replaced rather than blocking
            ' the move.
            File.Move(PreparePath(sourcePath), PreparePath(archivePath), True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Копирует сгенерированные текстовые артефакты в папку проекта.
    ''' </summary>
    ''' <param name="request">Параметры вспомогательного сохранения.</param>
    ''' <param name="callbacks">Коллбеки вспомогательного сохранения.</param>
    ''' <param name="diagnosticScope">Область диагностического спана сохранения проекта.</param>
    ''' <param name="compensationJournal">Журнал компенсации операций этапа.</param>
    Public Sub CopyGeneratedArtifacts(request As ProjectAuxiliaryFileSaveRequest, callbacks As ProjectAuxiliaryFileSaveCallbacks, Optional diagnosticScope As DossierDiagnosticScope = Nothing, Optional compensationJournal As ProjectSaveCompensationJournal = Nothing) Implements IProjectAuxiliaryFileSavePipeline.CopyGeneratedArtifacts
        ValidateArguments(request, callbacks)

        Dim pdfTextLayerSourcePath As String = Path.Combine(request.TemporaryProjectFolder, "PdfTextLayer.xml")
        Dim pdfTextLayerTargetPath As String = Path.Combine(request.ProjectFolder, "PdfTextLayer.xml")
        RaiseDiagnosticStep(diagnosticScope, "copy_pdf_text_layer.before", "Source=" + pdfTextLayerSourcePath)
        If File.Exists(PreparePath(pdfTextLayerSourcePath)) Then
            ' The target is protected before the copy because the copy overwrites it.
            compensationJournal?.ProtectFile(PreparePath(pdfTextLayerTargetPath))
            ' Unlike the archive and delete steps, a copy failure here is not caught and
            ' propagates to the caller.
            File.Copy(PreparePath(pdfTextLayerSourcePath), PreparePath(pdfTextLayerTargetPath), True)
        End If

        Dim doclingSourcePath As String = Path.Combine(request.TemporaryProjectFolder, "DoclingText")
        Dim doclingTargetPath As String = Path.Combine(request.ProjectFolder, "DoclingText")
        RaiseDiagnosticStep(diagnosticScope, "copy_docling_text_folder.before", "Source=" + doclingSourcePath + "; Target=" + doclingTargetPath)
        ' The folder merge is skipped silently when either the source folder or the copy
        ' callback is missing.
        If Directory.Exists(PreparePath(doclingSourcePath)) AndAlso callbacks.CopyDirectoryContents IsNot Nothing Then
            ' The merge is registered before copying, so files added or replaced in the target
            ' can be rolled back.
            compensationJournal?.ProtectDirectoryMerge(PreparePath(doclingSourcePath), PreparePath(doclingTargetPath))
            callbacks.CopyDirectoryContents.Invoke(PreparePath(doclingSourcePath), PreparePath(doclingTargetPath))
        End If

        ' The checkpoint runs even when nothing was copied, but it is not reached if a copy
        ' throws.
        InvokeCallback(callbacks.Checkpoint)
    End Sub

    ''' <summary>
    ''' Удаляет старый project.xml папки проекта.
    ''' </summary>
    ''' <param name="request">Параметры вспомогательного сохранения.</param>
    ''' <param name="diagnosticScope">Область диагностического спана сохранения проекта.</param>
    ''' <param name="compensationJournal">Журнал компенсации операции файла.</param>
    Public Sub DeleteLegacyProjectXml(request As ProjectAuxiliaryFileSaveRequest, Optional diagnosticScope As DossierDiagnosticScope = Nothing, Optional compensationJournal As ProjectSaveCompensationJournal = Nothing) Implements IProjectAuxiliaryFileSavePipeline.DeleteLegacyProjectXml
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

        Dim oldXmlPath As String = Path.Combine(request.ProjectFolder, "project.xml")
        RaiseDiagnosticStep(diagnosticScope, "delete_legacy_project_xml.before", "Path=" + oldXmlPath)
        If File.Exists(PreparePath(oldXmlPath)) Then
            ' The file is protected before deletion so it can be restored on rollback.
            compensationJournal?.ProtectFile(PreparePath(oldXmlPath))
            ' A failed delete is swallowed, so the save continues with project.xml still
            ' present.
            Try
                File.Delete(PreparePath(oldXmlPath))
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub ValidateArguments(request As ProjectAuxiliaryFileSaveRequest, callbacks As ProjectAuxiliaryFileSaveCallbacks)
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))
    End Sub

    ''' <summary>
    ''' Journal entries and file operations both use the prepared form, so their paths match
    ''' exactly.
    ''' </summary>
    Private Function PreparePath(pathValue As String) As String
        Return prepareFileSystemPath.Invoke(pathValue)
    End Function

    Private Shared Sub InvokeCallback(callback As Action)
        If callback IsNot Nothing Then callback.Invoke()
    End Sub

    Private Shared Sub RaiseDiagnosticStep(diagnosticScope As DossierDiagnosticScope, phase As String, details As String)
        If diagnosticScope IsNot Nothing Then diagnosticScope.Step(phase, details)
    End Sub

End Class
