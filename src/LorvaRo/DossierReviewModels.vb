''' <summary>
''' Константы типов проверки.
''' </summary>
Public NotInheritable Class DossierReviewKinds
    ''' <summary>
    ''' Review kinds are plain strings, so they are compared and stored as text rather than as enum
    ''' values.
    ''' </summary>
    Public Const RegulatorResponse As String = "regulator-response"
    Public Const PreExport As String = "pre-export"
    Public Const Consistency As String = "consistency"
    Public Const LifecyclePlacement As String = "lifecycle-placement"
    Public Const Terminology As String = "terminology"

    ''' <summary>
    ''' The private constructor prevents instances. The class only groups constants.
    ''' </summary>
    Private Sub New()
    End Sub
End Class

''' <summary>
''' Константы источников области проверки.
''' </summary>
Public NotInheritable Class DossierReviewScopeKinds
    Public Const SelectedNodes As String = "selected-nodes"
    Public Const CurrentSequence As String = "current-sequence"
    Public Const CurrentDocuments As String = "current-documents"
    Public Const FullLifecycle As String = "full-lifecycle"

    Private Sub New()
    End Sub
End Class

''' <summary>
''' Константы состояний AI-проверки.
''' </summary>
Public NotInheritable Class DossierReviewStates
    ''' <summary>
    ''' Run states are stored as strings. PartiallyCompleted is stored as "partial", not as its
    ''' member name.
    ''' </summary>
    Public Const Draft As String = "draft"
    Public Const Prepared As String = "prepared"
    Public Const Running As String = "running"
    Public Const Completed As String = "completed"
    Public Const PartiallyCompleted As String = "partial"
    Public Const Cancelled As String = "cancelled"
    Public Const Failed As String = "failed"

    Private Sub New()
    End Sub
End Class

''' <summary>
''' Константы состояний замечаний результата проверки.
''' </summary>
Public NotInheritable Class DossierReviewFindingStates
    ''' <summary>
    ''' New is bracketed because it is a Visual Basic keyword. Its stored value is "new".
    ''' </summary>
    Public Const [New] As String = "new"
    Public Const Accepted As String = "accepted"
    Public Const Rejected As String = "rejected"
    Public Const Fixed As String = "fixed"
    Public Const NeedsReview As String = "needs-review"

    Private Sub New()
    End Sub
End Class

''' <summary>
''' Константы критичности замечаний AI-проверки.
''' </summary>
Public NotInheritable Class DossierReviewSeverity
    ''' <summary>
    ''' These values double as CSS class names in the HTML export, where each gives a finding row
    ''' its background colour.
    ''' </summary>
    Public Const Critical As String = "critical"
    Public Const Major As String = "major"
    Public Const Information As String = "information"

    Private Sub New()
    End Sub
End Class

''' <summary>
''' Describes which part of the dossier a review covers. By default it uses the selected-nodes kind
''' with a matching display name.
''' </summary>
Public Class DossierReviewScope
    Public Property Kind As String = DossierReviewScopeKinds.SelectedNodes
    Public Property DisplayName As String = "Выбранные документы и разделы"
    Public Property ResolvedSequenceNumber As String = ""
    ''' <summary>
    ''' Both lists start out empty rather than null, so callers can add identifiers without creating
    ''' them first.
    ''' </summary>
    Public Property SelectedNodeIds As List(Of String) = New List(Of String)()
    Public Property DocumentNodeIds As List(Of String) = New List(Of String)()
End Class
