''' <summary>
''' Holds a split container's two panel minimums, splitter distance and available size as one
''' read-only value. The constructor stores the arguments as given, without checking them against
''' each other.
''' </summary>
Public NotInheritable Class SplitContainerLayoutBounds

    Public Sub New(panel1MinSize As Integer,
                   panel2MinSize As Integer,
                   splitterDistance As Integer,
                   availableSize As Integer)
        Me.Panel1MinSize = panel1MinSize
        Me.Panel2MinSize = panel2MinSize
        Me.SplitterDistance = splitterDistance
        Me.AvailableSize = availableSize
    End Sub

    Public ReadOnly Property Panel1MinSize As Integer

    Public ReadOnly Property Panel2MinSize As Integer

    Public ReadOnly Property SplitterDistance As Integer

    Public ReadOnly Property AvailableSize As Integer

End Class
