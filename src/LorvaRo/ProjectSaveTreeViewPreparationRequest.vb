''' <summary>
''' Descriptor used when preparing the project-save tree view.
''' </summary>
Friend NotInheritable Class ProjectSaveTreeViewPreparationRequest
    ''' <summary>
    ''' Fixed at construction; nothing else in the class can change it.
    ''' </summary>
    Public ReadOnly Property HasActiveFilter As Boolean

    Public Sub New(hasActiveFilter As Boolean)
        Me.HasActiveFilter = hasActiveFilter
    End Sub

End Class
