''' <summary>
''' Holds a tree item's name, date and sequence text, plus its original position.
''' </summary>
Public NotInheritable Class DossierTreeSortItem

    Public Property SourceIndex As Integer
    Public Property Name As String
    Public Property DateText As String
    Public Property SequenceText As String

End Class
