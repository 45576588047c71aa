' Declares the data model for regulatory content packs: a JSON manifest naming the pack, its
' standard, region and application range, plus the files it contains and the other packs it
' depends on. The limits class holds size, count, path-length and extension caps. The descriptor,
' inspection, install-result and catalog types carry a parsed manifest together with its raw bytes
' and SHA-256 text, and the exception carries a string error code alongside its message.
Imports System.Text.Json.Serialization

Namespace RegulatoryPacks
''' <summary>
''' Identifies a required pack by id and version, and pins the exact manifest through its SHA-256
''' text.
''' </summary>
Public NotInheritable Class RegulatoryContentPackDependency
    <JsonPropertyName("packId")> Public Property PackId As String = String.Empty
    <JsonPropertyName("packVersion")> Public Property PackVersion As String = String.Empty
    <JsonPropertyName("manifestSha256")> Public Property ManifestSha256 As String = String.Empty
End Class

''' <summary>
''' One content entry: its relative path, its expected byte length and its SHA-256 text.
''' </summary>
Public NotInheritable Class RegulatoryContentPackFile
    <JsonPropertyName("path")> Public Property Path As String = String.Empty
    <JsonPropertyName("length")> Public Property Length As Long
    <JsonPropertyName("sha256")> Public Property Sha256 As String = String.Empty
End Class

Public NotInheritable Class RegulatoryContentPackManifest
    Public Const CurrentSchemaVersion As Integer = 1

    ''' <summary>
    ''' System.Text.Json keeps the initializer value for properties absent from the JSON, so a
    ''' manifest without "schemaVersion" reads as 1.
    ''' </summary>
    <JsonPropertyName("schemaVersion")> Public Property SchemaVersion As Integer = CurrentSchemaVersion
    <JsonPropertyName("packId")> Public Property PackId As String = String.Empty
    <JsonPropertyName("packVersion")> Public Property PackVersion As String = String.Empty
    <JsonPropertyName("profileId")> Public Property ProfileId As String = String.Empty
    <JsonPropertyName("standard")> Public Property Standard As String = String.Empty
    <JsonPropertyName("standardVersion")> Public Property StandardVersion As String = String.Empty
    <JsonPropertyName("region")> Public Property Region As String = String.Empty
    <JsonPropertyName("regionalModuleVersion")> Public Property RegionalModuleVersion As String = String.Empty
    <JsonPropertyName("validationRulesVersion")> Public Property ValidationRulesVersion As String = String.Empty
    <JsonPropertyName("minimumApplicationVersion")> Public Property MinimumApplicationVersion As String = String.Empty
    <JsonPropertyName("maximumApplicationVersion")> Public Property MaximumApplicationVersion As String = String.Empty
    ''' <summary>
    ''' With no initializer, a missing "createdAtUtc" leaves the DateTimeOffset default value.
    ''' </summary>
    <JsonPropertyName("createdAtUtc")> Public Property CreatedAtUtc As DateTimeOffset
    <JsonPropertyName("dependencies")> Public Property Dependencies As New List(Of RegulatoryContentPackDependency)()
    <JsonPropertyName("files")> Public Property Files As New List(Of RegulatoryContentPackFile)()
End Class

Public NotInheritable Class RegulatoryContentPackLimits
    Public Property MaximumEntryCount As Integer = 20000
    ''' <summary>
    ''' The products are Integer arithmetic widened to Long: 1 MiB is 1,048,576, 128 MiB is
    ''' 134,217,728 and 512 MiB is 536,870,912, all below Int32.MaxValue; a product above it would
    ''' overflow before widening.
    ''' </summary>
    Public Property MaximumManifestBytes As Long = 1 * 1024 * 1024
    Public Property MaximumSingleContentFileBytes As Long = 128 * 1024 * 1024
    Public Property MaximumTotalContentBytes As Long = 512 * 1024 * 1024
    ''' <summary>
    ''' Unlike the other limits, this one has no initializer and starts at zero.
    ''' </summary>
    Public Property MaximumSourcePackageBytes As Long
    Public Property MaximumRelativePathLength As Integer = 512
    ''' <summary>
    ''' Each limits instance builds its own set, so editing one instance's extensions leaves other
    ''' instances unchanged.
    ''' </summary>
    Public Property AllowedContentExtensions As ISet(Of String) = CreateDefaultAllowedExtensions()

    Private Shared Function CreateDefaultAllowedExtensions() As ISet(Of String)
        ' Entries include the leading dot, and the ordinal case-insensitive comparer makes ".PDF"
        ' match ".pdf".
        Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            ".css",
            ".csv",
            ".dtd",
            ".ent",
            ".gif",
            ".htm",
            ".html",
            ".jpeg",
            ".jpg",
            ".json",
            ".mod",
            ".pdf",
            ".png",
            ".rng",
            ".sch",
            ".svg",
            ".txt",
            ".xml",
            ".xsd",
            ".xsl",
            ".xslt"
        }
    End Function
End Class

Public NotInheritable Class RegulatoryContentPackDescriptor
    Public Property Manifest As RegulatoryContentPackManifest
    ''' <summary>
    ''' Starts as an empty array rather than Nothing.
    ''' </summary>
    Public Property ManifestBytes As Byte() = Array.Empty(Of Byte)()
    Public Property ManifestSha256 As String = String.Empty
    Public Property InstallationPath As String = String.Empty
    Public Property ContentRootPath As String = String.Empty
End Class

Public NotInheritable Class RegulatoryContentPackInspection
    Public Property Manifest As RegulatoryContentPackManifest
    Public Property ManifestBytes As Byte() = Array.Empty(Of Byte)()
    Public Property ManifestSha256 As String = String.Empty
End Class

Public NotInheritable Class RegulatoryContentPackInstallResult
    Public Property Descriptor As RegulatoryContentPackDescriptor
    Public Property AlreadyInstalled As Boolean
End Class

Public NotInheritable Class RegulatoryContentPackCatalogIssue
    Public Property InstallationPath As String = String.Empty
    Public Property ErrorCode As String = String.Empty
    Public Property Message As String = String.Empty
End Class

Public NotInheritable Class RegulatoryContentPackCatalogSnapshot
    ''' <summary>
    ''' The read-only lists cannot be replaced, only filled, so a snapshot always exposes non-null
    ''' collections.
    ''' </summary>
    Public ReadOnly Property Packs As New List(Of RegulatoryContentPackDescriptor)()
    Public ReadOnly Property Issues As New List(Of RegulatoryContentPackCatalogIssue)()
End Class

''' <summary>
''' Because it derives from IOException, handlers that catch IOException also catch these errors.
''' </summary>
Public NotInheritable Class RegulatoryContentPackException
    Inherits IO.IOException

    Public Sub New(errorCode As String, message As String)
        MyBase.New(message)
        ' A Nothing code is stored as an empty string, so ErrorCode is never Nothing.
        Me.ErrorCode = If(errorCode, String.Empty)
    End Sub

    Public Sub New(errorCode As String, message As String, innerException As Exception)
        MyBase.New(message, innerException)
        Me.ErrorCode = If(errorCode, String.Empty)
    End Sub

    Public ReadOnly Property ErrorCode As String
End Class
End Namespace
