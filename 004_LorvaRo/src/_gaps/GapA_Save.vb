' TEMPORARY SKELETON (issue 3): replaced by the real classes.
Imports DocumentFormat.OpenXml.Wordprocessing

Friend NotInheritable Class ProjectSaveCompensationJournal
    Public Sub ProtectDirectoryCreation(path As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProtectDirectoryMerge(sourcePath As String, targetPath As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProtectFile(path As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub RegisterRollback(description As String, rollback As Action)
        Throw New NotImplementedException()
    End Sub
End Class

Friend Class ProjectProtectedSequenceArchiveConflictException
    Inherits Exception
    Public Sub New(reason As String, sourcePath As String, storedPath As String)
        MyBase.New(reason)
    End Sub
End Class

Friend Class ProjectSavePreparationUseCase
    Public Sub New(dependency As Object)
    End Sub
End Class
Friend Class ProjectSaveTreeSnapshotUseCase
End Class
Friend Class ProjectSaveOutcomeUseCase
End Class
Friend Class ProjectSaveUseCase
    Public Sub New(protectedSequencePipeline As IProjectProtectedSequenceSavePipeline, fileSavePipelineFactory As IProjectFileSavePipelineFactory, databasePreparationService As IProjectSaveDatabasePreparationService, coordinator As IProjectSaveCoordinator, auxiliaryFileSavePipeline As IProjectAuxiliaryFileSavePipeline)
    End Sub
End Class

Friend Class ProjectOpenPipeline
    Public Sub New(context As ProjectContext, legacyDataXmlPath As String, legacyTreeXmlPath As String, legacyPropertiesPath As String, databaseWorkspace As ProjectDatabaseWorkspace, databaseTreeReader As Func(Of String, DataTable))
    End Sub
    Public Function Prepare(legacyMetadataReader As Func(Of String, ProjectMetadataRecord), diagnosticScope As DossierDiagnosticScope) As ProjectOpenPreparation
        Throw New NotImplementedException()
    End Function
End Class

Friend Class DossierReviewAiRequirement
End Class

Partial Public Class WordTableExporter
    Private Shared Sub ApplyPageSettings(sectionProperties As SectionProperties, pageSettings As WordTableExporter.PageSettings)
        Throw New NotImplementedException()
    End Sub
End Class
