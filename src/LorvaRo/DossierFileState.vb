''' <summary>
''' Groups a node's kind, lifecycle and diagnostic states with three image indexes. IsFileNode is
''' true for every kind except NotFile, and ParticipatesInLifecycle is true for every lifecycle
''' except NotApplicable.
''' </summary>
Public NotInheritable Class DossierFileState
    Public Property NodeKind As DossierFileNodeKind
    Public Property Lifecycle As DossierFileLifecycleState
    Public Property Diagnostic As DossierFileDiagnosticState
    Public Property ImageIndex As Integer
    Public Property SelectedImageIndex As Integer
    Public Property UnderlyingImageIndex As Integer

    Public ReadOnly Property IsFileNode As Boolean
        Get
            Return NodeKind <> DossierFileNodeKind.NotFile
        End Get
    End Property

    Public ReadOnly Property ParticipatesInLifecycle As Boolean
        Get
            Return Lifecycle <> DossierFileLifecycleState.NotApplicable
        End Get
    End Property
End Class
