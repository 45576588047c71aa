' Holds one operation history entry for a dossier file as plain settable properties. Text fields
' default to empty rather than null, the sequence numbers are nullable, and IsCancelled is derived
' from CancelledAt.
Option Strict On
Option Explicit On

Public NotInheritable Class DossierFileOperationHistoryRecord

    Public Property OperationId As String = String.Empty
    Public Property OperationType As String = String.Empty
    Public Property SequenceNx As String = String.Empty
    Public Property SequenceNum As Integer?
    Public Property SequenceProtectTypeNx As Integer?
    Public Property CountryCode As String = String.Empty
    Public Property CreatedAt As String = String.Empty
    Public Property CancelledAt As String = String.Empty
    Public Property ReplacingNodeId As String = String.Empty
    Public Property ReplacingFileName As String = String.Empty

    ''' <summary>
    ''' CancelledAt is kept as text, and an empty or whitespace-only value counts as not cancelled.
    ''' </summary>
    Public ReadOnly Property IsCancelled As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(CancelledAt)
        End Get
    End Property

End Class
