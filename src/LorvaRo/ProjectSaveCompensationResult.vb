''' <summary>
''' Carries counts of restored files, deleted files, removed directories and reverted actions, plus
''' a list of failure messages. The messages are copied into a new list, and a null sequence gives
''' an empty list. Succeeded is true exactly when that list is empty; the counts do not affect it.
''' </summary>
Friend NotInheritable Class ProjectSaveCompensationResult
    Friend Sub New(restoredFiles As Integer,
                   deletedFiles As Integer,
                   removedDirectories As Integer,
                   revertedActions As Integer,
                   failures As IEnumerable(Of String))
        Me.RestoredFiles = restoredFiles
        Me.DeletedFiles = deletedFiles
        Me.RemovedDirectories = removedDirectories
        Me.RevertedActions = revertedActions
        Me.Failures = New List(Of String)(If(failures, Array.Empty(Of String)()))
    End Sub

    Public ReadOnly Property RestoredFiles As Integer
    Public ReadOnly Property DeletedFiles As Integer
    Public ReadOnly Property RemovedDirectories As Integer
    Public ReadOnly Property RevertedActions As Integer
    Public ReadOnly Property Failures As IReadOnlyList(Of String)
    Public ReadOnly Property Succeeded As Boolean
        Get
            Return Failures.Count = 0
        End Get
    End Property
End Class
