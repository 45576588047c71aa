' Holds the save-history facts that are fixed before node counts are known, and pairs them with a
' previous and current node count to build a ProjectSaveHistoryRequest. The constructor stores six
' values once, and CreateRequest forwards them unchanged after the two counts.
Imports System

Friend NotInheritable Class ProjectSaveHistoryFacts
    Public Sub New(
        isActualDataCut As Boolean,
        isFirstProjectSave As Boolean,
        isSavedToDifferentFolder As Boolean,
        sourceProjectFolder As String,
        templateVersion As String,
        isRestoringBackupVersion As Boolean)
        Me.IsActualDataCut = isActualDataCut
        Me.IsFirstProjectSave = isFirstProjectSave
        Me.IsSavedToDifferentFolder = isSavedToDifferentFolder
        ' A null folder or template version is stored as String.Empty, so these properties and any
        ' request built from them never carry Nothing.
        Me.SourceProjectFolder = If(sourceProjectFolder, String.Empty)
        Me.TemplateVersion = If(templateVersion, String.Empty)
        Me.IsRestoringBackupVersion = isRestoringBackupVersion

    End Sub

    Public ReadOnly Property IsActualDataCut As Boolean
    Public ReadOnly Property IsFirstProjectSave As Boolean
    Public ReadOnly Property IsSavedToDifferentFolder As Boolean
    Public ReadOnly Property SourceProjectFolder As String
    Public ReadOnly Property TemplateVersion As String
    Public ReadOnly Property IsRestoringBackupVersion As Boolean

    ''' <summary>
    ''' Each call builds a new request from the same stored facts, and the two counts are passed
    ''' through without any range or ordering check.
    ''' </summary>
    Public Function CreateRequest(previousNodeCount As Integer, currentNodeCount As Integer) As ProjectSaveHistoryRequest
        Return New ProjectSaveHistoryRequest(
            previousNodeCount,
            currentNodeCount,
            Me.IsActualDataCut,
            Me.IsFirstProjectSave,
            Me.IsSavedToDifferentFolder,
            Me.SourceProjectFolder,
            Me.TemplateVersion,
            Me.IsRestoringBackupVersion)

    End Function

End Class
