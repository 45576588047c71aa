''' <summary>
''' Carries the result of loading a project tree: the session, its tree table, the source path and
''' the kind of source it came from. The constructor rejects a Nothing session and a blank or
''' whitespace source path, but accepts a Nothing tree table. Any source kind other than Database
''' means the database still needs initializing.
''' </summary>
Friend NotInheritable Class ProjectOpenPreparation
    Public ReadOnly Property Session As ProjectSession
    Public ReadOnly Property TreeData As DataTable
    Public ReadOnly Property SourcePath As String
    Public ReadOnly Property SourceKind As ProjectTreeLoadSourceKind
    Public ReadOnly Property RequiresDatabaseInitialization As Boolean
        Get
            Return SourceKind <> ProjectTreeLoadSourceKind.Database
        End Get
    End Property

    Public Sub New(session As ProjectSession,
                   treeData As DataTable,
                   sourcePath As String,
                   sourceKind As ProjectTreeLoadSourceKind)
        If session Is Nothing Then
            Throw New ArgumentNullException(NameOf(session))
        End If
        If String.IsNullOrWhiteSpace(sourcePath) Then
            Throw New ArgumentException("Источник дерева проекта не может быть пустым.", NameOf(sourcePath))
        End If

        Me.Session = session
        Me.TreeData = treeData
        Me.SourcePath = sourcePath
        Me.SourceKind = sourceKind
    End Sub
End Class
