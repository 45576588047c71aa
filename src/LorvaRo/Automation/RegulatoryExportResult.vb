Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text.Json.Serialization

Namespace Automation
    Public NotInheritable Class RegulatoryExportResult
        Public Property Success As Boolean
        Public Property Command As String = "export"
        Public Property Kind As String = "regulatory-zip"
        Public Property ProjectPath As String = String.Empty
        Public Property OperationId As String = String.Empty
        Public Property SessionId As String = String.Empty
        Public Property SequenceNumber As Integer
        ''' <summary>
        ''' This is nullable, so an unset source sequence stays Nothing instead of reading as zero.
        ''' </summary>
        Public Property SourceSequenceNumber As Integer?
        Public Property CountryCode As String = String.Empty
        Public Property SourceCountryCode As String = String.Empty
        Public Property ApplicationType As String = String.Empty
        Public Property ApplicationTypeCode As Integer?
        Public Property XmlVersion As String = String.Empty
        Public Property HashAlgorithm As String = String.Empty
        Public Property OutputDirectory As String = String.Empty
        Public Property OutputName As String = String.Empty
        Public Property TemporaryDirectory As String = String.Empty
        Public Property OutputInsideProject As Boolean
        Public Property PublicationMode As String = "atomic-rename"
        ''' <summary>
        ''' Starts as Nothing, not an empty list, so a caller must create the list before adding
        ''' artifacts.
        ''' </summary>
        Public Property Artifacts As List(Of ExportArtifact) = Nothing
        Public Property CompletedAtUtc As DateTime?
        ''' <summary>
        ''' Serialized under the JSON name "error" instead of the property name, and stays Nothing
        ''' until assigned.
        ''' </summary>
        <JsonPropertyName("error")>
        Public Property ErrorInfo As AutomationError = Nothing
    End Class
End Namespace
