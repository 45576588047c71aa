' Plain data classes with no behavior, grouped under three root types: a profile definition, a
' source catalog and an evidence catalog. Each root carries its own SchemaVersion, ProfileId and
' SnapshotDate. The roots refer to sources only through SourceId strings on assets and SourceIds
' on claims, and nothing here checks that those strings match. Every string property starts as
' String.Empty, and every nested object and list is created up front, so a new instance has no
' Nothing members until a caller assigns one.
Imports System.Collections.Generic

Namespace RegulatoryPacks

    ''' <summary>
    ''' Root of a profile, combining pack, standard, region and study tagging file identities with a
    ''' list of limitations.
    ''' </summary>
    Public NotInheritable Class EctdRegulatoryProfileDefinition
        ''' <summary>
        ''' Integer with no initializer, so it stays 0 until set, which a caller could tell apart
        ''' from any real version number.
        ''' </summary>
        Public Property SchemaVersion As Integer
        Public Property ProfileId As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property Pack As New EctdRegulatoryPackIdentity()
        Public Property Standard As New EctdRegulatoryStandardIdentity()
        Public Property Region As New EctdRegulatoryRegionIdentity()
        Public Property StudyTaggingFile As New EctdStudyTaggingFileIdentity()
        ''' <summary>
        ''' Dates in these classes are kept as raw strings and are never parsed or checked for
        ''' format here.
        ''' </summary>
        Public Property SnapshotDate As String = String.Empty
        Public Property ScopeStatus As String = String.Empty
        Public Property Limitations As New List(Of EctdRegulatoryLimitation)()
    End Class

    Public NotInheritable Class EctdRegulatoryPackIdentity
        Public Property PackId As String = String.Empty
        Public Property PackVersion As String = String.Empty
        ''' <summary>
        ''' Unlike the string dates, this is a DateTimeOffset; left unset it holds the type default,
        ''' 0001-01-01 at offset zero.
        ''' </summary>
        Public Property CreatedAtUtc As DateTimeOffset
        Public Property MinimumApplicationVersion As String = String.Empty
        Public Property MaximumApplicationVersion As String = String.Empty
    End Class

    Public NotInheritable Class EctdRegulatoryStandardIdentity
        Public Property Name As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property Maintainer As String = String.Empty
    End Class

    Public NotInheritable Class EctdRegulatoryRegionIdentity
        Public Property Code As String = String.Empty
        Public Property Module1ImplementationGuideVersion As String = String.Empty
        Public Property Module1DtdVersion As String = String.Empty
        Public Property ValidationCriteriaVersion As String = String.Empty
        Public Property EffectiveFrom As String = String.Empty
    End Class

    Public NotInheritable Class EctdStudyTaggingFileIdentity
        Public Property SpecificationVersion As String = String.Empty
        Public Property DtdVersion As String = String.Empty
        Public Property StylesheetVersion As String = String.Empty
        Public Property ValidValuesVersion As String = String.Empty
    End Class

    ''' <summary>
    ''' Each limitation is a code, status and message triple, with all three left as free text.
    ''' </summary>
    Public NotInheritable Class EctdRegulatoryLimitation
        Public Property Code As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property Message As String = String.Empty
    End Class

    ''' <summary>
    ''' Lists upstream sources next to the pack assets drawn from them; an asset names its source
    ''' only by the SourceId string.
    ''' </summary>
    Public NotInheritable Class EctdRegulatorySourceCatalog
        Public Property SchemaVersion As Integer
        Public Property ProfileId As String = String.Empty
        Public Property SnapshotDate As String = String.Empty
        Public Property Sources As New List(Of EctdRegulatorySource)()
        Public Property PackAssets As New List(Of EctdRegulatoryPackAsset)()
    End Class

    Public NotInheritable Class EctdRegulatorySource
        Public Property SourceId As String = String.Empty
        Public Property Publisher As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property PublishedDate As String = String.Empty
        Public Property EffectiveFrom As String = String.Empty
        Public Property Url As String = String.Empty
        Public Property LicenseId As String = String.Empty
        Public Property DownloadPolicy As String = String.Empty
        ''' <summary>
        ''' Hash text kept as given; nothing in this class computes or compares it.
        ''' </summary>
        Public Property SnapshotSha256 As String = String.Empty
        ''' <summary>
        ''' Long with no initializer, so an unset length reads as 0.
        ''' </summary>
        Public Property ContentLength As Long
    End Class

    Public NotInheritable Class EctdRegulatoryPackAsset
        Public Property AssetId As String = String.Empty
        Public Property SourceId As String = String.Empty
        Public Property DownloadUrl As String = String.Empty
        Public Property ArchiveEntry As String = String.Empty
        Public Property ContentPath As String = String.Empty
        Public Property RuntimeRequirement As String = String.Empty
        Public Property SnapshotSha256 As String = String.Empty
        ''' <summary>
        ''' A second checksum record, separate from SnapshotSha256 above, holding an algorithm name,
        ''' a value and a claim URL.
        ''' </summary>
        Public Property Checksum As New EctdRegulatoryPublishedChecksum()
    End Class

    Public NotInheritable Class EctdRegulatoryPublishedChecksum
        Public Property Algorithm As String = String.Empty
        Public Property Value As String = String.Empty
        Public Property ClaimUrl As String = String.Empty
    End Class

    ''' <summary>
    ''' Holds evidence claims for the same kind of ProfileId and SnapshotDate pairing used by the
    ''' other two catalogs.
    ''' </summary>
    Public NotInheritable Class EctdRegulatoryEvidenceCatalog
        Public Property SchemaVersion As Integer
        Public Property ProfileId As String = String.Empty
        Public Property SnapshotDate As String = String.Empty
        Public Property Claims As New List(Of EctdRegulatoryEvidenceClaim)()
    End Class

    Public NotInheritable Class EctdRegulatoryEvidenceClaim
        Public Property EvidenceId As String = String.Empty
        Public Property Topic As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property Statement As String = String.Empty
        ''' <summary>
        ''' A claim may cite several sources; the list starts empty rather than Nothing, so callers
        ''' can add to it without a null check.
        ''' </summary>
        Public Property SourceIds As New List(Of String)()
        Public Property Locator As String = String.Empty
    End Class

End Namespace
