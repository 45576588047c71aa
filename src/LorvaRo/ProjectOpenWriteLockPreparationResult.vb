''' <summary>
''' Immutable pair of flags, Accepted and IsReadOnly, set once through the constructor and exposed
''' as read-only properties.
''' </summary>
Friend NotInheritable Class ProjectOpenWriteLockPreparationResult

    Public Sub New(ByVal accepted As Boolean,
                   ByVal isReadOnly As Boolean)
        Me.Accepted = accepted
        Me.IsReadOnly = isReadOnly
    End Sub

    Public ReadOnly Property Accepted As Boolean
    Public ReadOnly Property IsReadOnly As Boolean

End Class
