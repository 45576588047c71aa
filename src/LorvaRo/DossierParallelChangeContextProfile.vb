''' <summary>
''' Holds a named working context and the set of sequence ids it includes.
''' </summary>
Public NotInheritable Class DossierParallelChangeContextProfile
    Public Property ProfileId As Guid
    Public Property ContextName As String
    Public Property WorkingContextKey As String
    Public Property IncludedSequenceIds As New HashSet(Of Guid)
    Public Overrides Function ToString() As String
        ' A null name shows as empty text.
        Return If(ContextName, "")
    End Function
End Class
