''' <summary>
''' Carries one history entry as settable properties; strings start empty, Outcome starts as
''' "Success", Severity as "Info", and AffectedCount as -1 until a caller assigns them.
''' </summary>
Friend NotInheritable Class ProjectSaveHistoryEvent
    Public Property ProjectFolder As String = ""
    Public Property ActionType As String = ""
    Public Property Message As String = ""
    Public Property Category As String = ""
    Public Property Outcome As String = "Success"
    Public Property Severity As String = "Info"
    Public Property AffectedCount As Integer = -1
    Public Property DetailsJson As String = ""
    Public Property DatabasePath As String = ""
End Class
