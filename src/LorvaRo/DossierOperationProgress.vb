''' <summary>
''' Provider-neutral progress report delivered through IProgress&lt;DossierOperationProgress&gt;.
''' </summary>
Public NotInheritable Class DossierOperationProgress

    Public ReadOnly Property OperationId As String
    Public ReadOnly Property OperationKind As DossierOperationKind
    Public ReadOnly Property Phase As String
    Public ReadOnly Property CompletedUnits As Long
    Public ReadOnly Property TotalUnits As Long
    Public ReadOnly Property Message As String
    Public ReadOnly Property TimestampUtc As Date

    ''' <summary>
    ''' Nothing strings are replaced with empty strings, so OperationId, Phase and Message are never
    ''' Nothing. Units default to 0, and no range or ordering check is made between CompletedUnits
    ''' and TotalUnits.
    ''' </summary>
    Public Sub New(operationId As String,
                   operationKind As DossierOperationKind,
                   phase As String,
                   Optional completedUnits As Long = 0,
                   Optional totalUnits As Long = 0,
                   Optional message As String = "")
        Me.OperationId = If(operationId, String.Empty)
        Me.OperationKind = operationKind
        Me.Phase = If(phase, String.Empty)
        Me.CompletedUnits = completedUnits
        Me.TotalUnits = totalUnits
        Me.Message = If(message, String.Empty)
        ' Stamped at construction, not when the report reaches the IProgress handler.
        Me.TimestampUtc = Date.UtcNow
    End Sub

End Class
