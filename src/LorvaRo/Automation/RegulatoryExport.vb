Namespace Automation
''' <summary>Request to export one project sequence as a regulatory XML package in a ZIP file.</summary>
Public NotInheritable Class RegulatoryExportRequest
    Public Property ProjectPath As String = String.Empty
    Public Property RequestId As String = String.Empty
    ''' <summary>
    ''' Defaults to 0 when the request omits it.
    ''' </summary>
    Public Property SequenceNumber As Integer
    Public Property CountryCode As String = String.Empty

    Public Property OutputDirectory As String = String.Empty
    Public Property OutputName As String = String.Empty

    ''' <summary>Temporary working directory for the export.</summary>
    Public Property TemporaryDirectory As String = String.Empty
    Public Property AllowOutputInsideProject As Boolean
    Public Property PublishDirectly As Boolean
    Public Property ApplicationType As String = String.Empty
    Public Property XmlVersion As String = "1.0.0"
    ''' <summary>
    ''' Defaults to MD5. This is separate from the artifact's Sha256 value.
    ''' </summary>
    Public Property HashAlgorithm As String = "MD5"
    Public Property EDocId As String = String.Empty
End Class

''' <summary>A produced export artifact.</summary>
Public NotInheritable Class ExportArtifact
    Public Property Kind As String = "regulatory-zip"
    Public Property Path As String = String.Empty
    Public Property FileName As String = String.Empty
    ''' <summary>
    ''' Long, so sizes above Integer.MaxValue (about 2 GiB) still fit.
    ''' </summary>
    Public Property SizeBytes As Long
    Public Property Sha256 As String = String.Empty
End Class
End Namespace
