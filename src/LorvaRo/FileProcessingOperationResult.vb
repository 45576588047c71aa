' Tallies the outcome of one file-processing operation: counts set by the caller plus error
' messages gathered through AddError, with HasErrors and DidAnyWork derived from the counts.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Public NotInheritable Class FileProcessingOperationResult

    Public Property OperationKind As FileProcessingOperationKind
    Public Property OperationName As String = ""
    Public Property CandidateCount As Integer
    Public Property ProcessedCount As Integer
    Public Property SucceededCount As Integer
    Public Property SkippedCount As Integer
    Public Property ErrorCount As Integer
    Public Property IssueCount As Integer
    Public Property ChangedCount As Integer
    Public Property RemovedCount As Integer
    Public Property WasCancelled As Boolean
    Public ReadOnly Property ErrorMessages As New List(Of String)

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return ErrorCount > 0
        End Get
    End Property

    ''' <summary>
    ''' Skipped, issue and error counts do not count as work, so a run that only skipped files
    ''' reports False.
    ''' </summary>
    Public ReadOnly Property DidAnyWork As Boolean
        Get
            Return ProcessedCount > 0 OrElse SucceededCount > 0 OrElse ChangedCount > 0 OrElse RemovedCount > 0
        End Get
    End Property

    ''' <summary>
    ''' ErrorCount rises even for a blank message, so it can exceed ErrorMessages.Count; the
    ''' messages that are kept are trimmed.
    ''' </summary>
    Public Sub AddError(ByVal message As String)
        ErrorCount += 1
        If Not String.IsNullOrWhiteSpace(message) Then
            ErrorMessages.Add(message.Trim())
        End If
    End Sub

End Class
