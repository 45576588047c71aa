' Plain data classes that carry the input and output of two automation commands: inspecting a
' regulatory package, and reverse-validating a package against a project. They are shaped for
' System.Text.Json serialization. The reverse-validation result nests a whole inspection result in
' Package, so its documents and findings travel with the project comparison.
Imports System.Text.Json.Serialization

Namespace Automation

Public NotInheritable Class RegulatoryPackageRequest

    Public Property SourcePath As String = ""
    ''' <summary>
    ''' Schema checking is on unless the caller turns it off, and a deserialized request that omits
    ''' this field keeps the True initializer.
    ''' </summary>
    Public Property CheckSchema As Boolean = True
    ''' <summary>
    ''' This is a Long, unlike the entry count, so expanded sizes beyond Integer range can be
    ''' expressed.
    ''' </summary>
    Public Property MaxExpandedBytes As Long
    Public Property MaxArchiveEntries As Integer

End Class

Public NotInheritable Class RegulatoryPackageDocument

    Public Property DocumentId As String = ""
    Public Property Name As String = ""
    Public Property DocumentCode As String = ""
    Public Property Operation As String = ""
    Public Property SequenceNumber As Integer
    Public Property ReplacedDocumentId As String = ""
    Public Property DocumentDate As String = ""
    Public Property FileReference As String = ""
    Public Property Checksum As String = ""
    Public Property HashAlgorithm As String = ""
    Public Property ActualSha256 As String = ""
    Public Property Attributes As New Dictionary(Of String, String)
    ''' <summary>
    ''' This is excluded from JSON, so the local file location stays in memory and is never written
    ''' into serialized results.
    ''' </summary>
    <JsonIgnore>
    Public Property MaterializedPath As String = ""

End Class

Public NotInheritable Class RegulatoryPackageInspectionResult

    Public Property Success As Boolean
    Public Property Valid As Boolean
    ''' <summary>
    ''' Preset for each result class, so serialized output names its command without the caller
    ''' setting it.
    ''' </summary>
    Public Property Command As String = "inspect-package"
    Public Property SourcePath As String = ""
    Public Property SourceSha256 As String = ""
    Public Property XmlVersion As String = ""
    Public Property CountryCode As String = ""
    Public Property SchemaChecked As Boolean
    Public Property SchemaValid As Boolean
    Public Property Documents As New List(Of RegulatoryPackageDocument)
    Public Property Findings As New List(Of String)
    ''' <summary>
    ''' Written under the JSON key error instead of the property name.
    ''' </summary>
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError

End Class

Public NotInheritable Class RegulatoryReverseValidationRequest

    Public Property ProjectPath As String = ""
    Public Property ProjectGuid As String = ""
    Public Property SourcePath As String = ""
    Public Property CountryCode As String = ""
    ''' <summary>
    ''' Nullable, so an omitted sequence number stays Nothing and can be told apart from an explicit
    ''' zero.
    ''' </summary>
    Public Property SourceSequenceNumber As Integer?
    Public Property CheckSchema As Boolean = True
    Public Property MaxExpandedBytes As Long
    Public Property MaxArchiveEntries As Integer

End Class

Public NotInheritable Class RegulatoryReverseValidationResult

    Public Property Success As Boolean
    Public Property Matches As Boolean
    Public Property Command As String = "reverse-validate"
    Public Property ProjectPath As String = ""
    Public Property Package As RegulatoryPackageInspectionResult
    Public Property ExpectedDocumentCount As Integer
    Public Property MatchedDocumentCount As Integer
    Public Property Differences As New List(Of String)
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError

End Class

End Namespace
