''' <summary>
''' Immutable description of one dossier content field: its name, caption key, whether it shows by
''' default and whether it can be grouped, all fixed at construction.
''' </summary>
Public NotInheritable Class DossierContentFieldDescriptor
    Public Sub New(ByVal name As String, ByVal captionKey As String, ByVal defaultVisible As Boolean, ByVal canGroup As Boolean)
        Me.Name = name
        Me.CaptionKey = captionKey
        Me.DefaultVisible = defaultVisible
        Me.CanGroup = canGroup
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property CaptionKey As String
    Public ReadOnly Property DefaultVisible As Boolean
    Public ReadOnly Property CanGroup As Boolean
End Class
