''' <summary>
''' Plain data holders for archive recovery results: each item pairs one request with its success,
''' restore flags and message, and the report gathers those items with source errors and a work
''' folder.
''' </summary>
Public Class DossierArchiveRecoveryItem
    Public Property Request As DossierArchiveRecoveryRequest
    Public Property Succeeded As Boolean
    Public Property Restored As Boolean
    ''' <summary>
    ''' Starts as the no-match key, so an item whose key is never assigned reports no match.
    ''' </summary>
    Public Property MessageKey As String = "archive_recovery.no_match"
    Public Property Details As String = ""
    Public Property Source As String = ""
    Public Property BackupPath As String = ""
End Class

Public Class DossierArchiveRecoveryReport
    Public Property Items As New List(Of DossierArchiveRecoveryItem)
    Public Property SourceErrors As New List(Of String)
    Public Property WorkFolder As String
End Class
