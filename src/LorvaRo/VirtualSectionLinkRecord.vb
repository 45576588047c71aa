''' <summary>
''' Запись связи между разделами.
''' </summary>
Public NotInheritable Class VirtualSectionLinkRecord

    ''' <summary>
    ''' Node ids are kept as strings. CreatedAt is stored as text, not parsed.
    ''' </summary>
    Public Property LinkId As Long
    Public Property TargetNodeId As String = ""
    Public Property SourceNodeId As String = ""
    Public Property Description As String = ""
    Public Property CreatedAt As String = ""

    ''' <summary>
    ''' Поясняющие строки для отображения.
    ''' </summary>
    Public Property TargetDisplay As String = ""
    Public Property SourceDisplay As String = ""
End Class
