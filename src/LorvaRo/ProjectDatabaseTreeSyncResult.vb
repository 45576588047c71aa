''' <summary>
''' Holds the previous tree and the difference tree as two DataTables that are set once in the
''' constructor and read-only afterwards.
''' </summary>
Friend NotInheritable Class ProjectDatabaseTreeSyncResult
    Public Sub New(previousTree As DataTable, differenceTree As DataTable)
        Me.PreviousTree = previousTree
        Me.DifferenceTree = differenceTree
    End Sub

    Public ReadOnly Property PreviousTree As DataTable
    Public ReadOnly Property DifferenceTree As DataTable
End Class
