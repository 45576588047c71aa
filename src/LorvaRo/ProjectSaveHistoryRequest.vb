''' <summary>
''' Holds a fixed snapshot of one save: node counts before and after, flags for data cut, first
''' save, different folder and backup restore, plus the source folder and template version. Every
''' value is set once in the constructor and is read through getter-only properties, so the object
''' cannot change after construction.
''' </summary>
Friend NotInheritable Class ProjectSaveHistoryRequest
    ''' <summary>
    ''' ReadOnly backing fields can be assigned only in the constructor, which keeps the snapshot
    ''' unchangeable.
    ''' </summary>
    Private ReadOnly _PreviousNodeCount As Integer
    Private ReadOnly _CurrentNodeCount As Integer
    Private ReadOnly _IsActualDataCut As Boolean
    Private ReadOnly _IsFirstProjectSave As Boolean
    Private ReadOnly _IsSavedToDifferentFolder As Boolean
    Private ReadOnly _SourceProjectFolder As String
    Private ReadOnly _TemplateVersion As String
    Private ReadOnly _IsRestoringBackupVersion As Boolean

    Public Sub New(previousNodeCount As Integer,
                   currentNodeCount As Integer,
                   isActualDataCut As Boolean,
                   isFirstProjectSave As Boolean,
                   isSavedToDifferentFolder As Boolean,
                   sourceProjectFolder As String,
                   templateVersion As String,
                   isRestoringBackupVersion As Boolean)
        ' Both checks run before any field is assigned; zero is allowed but a negative count is
        ' not, so previousNodeCount = -1 throws ArgumentOutOfRangeException naming that parameter.
        If previousNodeCount < 0 Then Throw New ArgumentOutOfRangeException(NameOf(previousNodeCount))
        If currentNodeCount < 0 Then Throw New ArgumentOutOfRangeException(NameOf(currentNodeCount))
        _PreviousNodeCount = previousNodeCount
        _CurrentNodeCount = currentNodeCount
        _IsActualDataCut = isActualDataCut
        _IsFirstProjectSave = isFirstProjectSave
        _IsSavedToDifferentFolder = isSavedToDifferentFolder
        ' A Nothing folder or version becomes String.Empty, so these properties never return
        ' Nothing and readers need no null check; an empty string passed in is stored unchanged.
        _SourceProjectFolder = If(sourceProjectFolder, String.Empty)
        _TemplateVersion = If(templateVersion, String.Empty)
        _IsRestoringBackupVersion = isRestoringBackupVersion
    End Sub

    Public ReadOnly Property PreviousNodeCount As Integer
        Get
            Return _PreviousNodeCount
        End Get
    End Property

    Public ReadOnly Property CurrentNodeCount As Integer
        Get
            Return _CurrentNodeCount
        End Get
    End Property

    Public ReadOnly Property IsActualDataCut As Boolean
        Get
            Return _IsActualDataCut
        End Get
    End Property

    Public ReadOnly Property IsFirstProjectSave As Boolean
        Get
            Return _IsFirstProjectSave
        End Get
    End Property

    Public ReadOnly Property IsSavedToDifferentFolder As Boolean
        Get
            Return _IsSavedToDifferentFolder
        End Get
    End Property

    Public ReadOnly Property SourceProjectFolder As String
        Get
            Return _SourceProjectFolder
        End Get
    End Property

    Public ReadOnly Property TemplateVersion As String
        Get
            Return _TemplateVersion
        End Get
    End Property

    Public ReadOnly Property IsRestoringBackupVersion As Boolean
        Get
            Return _IsRestoringBackupVersion
        End Get
    End Property
End Class
