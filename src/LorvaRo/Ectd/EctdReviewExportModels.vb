' Defines plain mutable carriers for a review export. A request describes the destination, export
' kind, outline mode, sequence and language. A record is kept for each document left out, and a
' result summarises what was written. Initializers give the string properties non-null starting
' values.
Option Strict On
Option Explicit On

Imports System

Namespace Ectd
    Public NotInheritable Class EctdReviewExportRequest
        Public Property DestinationPath As String = String.Empty
        Public Property Kind As EctdReviewExportKind = EctdReviewExportKind.LinkedHtml
        Public Property OutlineMode As EctdDossierOutlineMode = EctdDossierOutlineMode.CurrentView
        Public Property SequenceNumber As String = String.Empty
        ''' <summary>
        ''' The language defaults to "ru" rather than to an empty string.
        ''' </summary>
        Public Property LanguageCode As String = "ru"
        ''' <summary>
        ''' This has no default, so the resolver stays Nothing unless the caller sets one.
        ''' </summary>
        Public Property DisplayNameResolver As Func(Of EctdDossierOutlineNode, String)
    End Class

    Public NotInheritable Class EctdReviewExportSkippedDocument
        Public Property SequenceNumber As String = String.Empty
        Public Property SectionCode As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property DocumentRelativePath As String = String.Empty
        Public Property Reason As String = String.Empty
    End Class

    Public NotInheritable Class EctdReviewExportResult
        Public Property ProjectFolder As String = String.Empty
        Public Property DestinationPath As String = String.Empty
        Public Property HtmlPath As String = String.Empty
        ''' <summary>
        ''' No initializer here, so this defaults to the enum's zero value, LinkedHtml, the same
        ''' value as the request's default.
        ''' </summary>
        Public Property Kind As EctdReviewExportKind
        Public Property OperationId As String = String.Empty
        Public Property DocumentCount As Integer
        Public Property TotalBytes As Long
        ''' <summary>
        ''' This has no initializer, so it keeps DateTimeOffset's default value until it is set.
        ''' </summary>
        Public Property CompletedAtUtc As DateTimeOffset
        ''' <summary>
        ''' Each result starts with its own empty list, so skipped documents can be added without
        ''' creating one first.
        ''' </summary>
        Public Property SkippedDocuments As New List(Of EctdReviewExportSkippedDocument)()
    End Class
End Namespace
