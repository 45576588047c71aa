' Plain data classes for a JSON-serialized starter catalog: a catalog holds profiles, and each
' profile holds source entries. The only logic is in the two JsonIgnore totals. They are computed
' on every read from the profiles flagged IncludedByDefault, so they are never written to or read
' from JSON.
Imports System.Text.Json.Serialization

Namespace RegulatoryPacks
''' <summary>
''' Curated eCTD/Module 1-3 starter manifest.
''' It deliberately stores only official source metadata and safe runtime asset names.
''' It does not contain PDF guides, sample dossiers or downloaded binary artifacts.
''' </summary>
Public NotInheritable Class EctdWorldStarterCatalog
    Public Property SchemaVersion As Integer
    ''' <summary>
    ''' String members start as String.Empty and lists start as new empty lists, so a freshly
    ''' constructed instance holds no Nothing values until one is assigned.
    ''' </summary>
    Public Property CatalogId As String = String.Empty
    Public Property CatalogVersion As String = String.Empty
    Public Property SnapshotDate As String = String.Empty
    Public Property SafeBudgetBytes As Long
    Public Property ContentPolicy As String = String.Empty
    Public Property RuntimeAssetsBundled As Boolean
    Public Property PdfGuidesBundled As Boolean
    Public Property SampleDossiersBundled As Boolean
    Public Property ExcludedContentKinds As New List(Of String)
    Public Property Profiles As New List(Of EctdWorldStarterProfile)

    ''' <summary>
    ''' The total sums EstimatedRuntimeBytesMin over default-included profiles only. For example,
    ''' included profiles of 10 and 20 plus an excluded one of 50 give 30, and an empty Profiles
    ''' list gives 0.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property EstimatedRuntimeMinimumBytes As Long
        Get
            Return Profiles.Where(Function(item) item.IncludedByDefault).Sum(Function(item) item.EstimatedRuntimeBytesMin)
        End Get
    End Property

    ''' <summary>
    ''' The same filter is applied to the maximum bounds, and LINQ Sum over Long throws
    ''' OverflowException if the total exceeds Long range.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property EstimatedRuntimeMaximumBytes As Long
        Get
            Return Profiles.Where(Function(item) item.IncludedByDefault).Sum(Function(item) item.EstimatedRuntimeBytesMax)
        End Get
    End Property
End Class

Public NotInheritable Class EctdWorldStarterProfile
    Public Property ProfileId As String = String.Empty
    Public Property DisplayName As String = String.Empty
    Public Property Authority As String = String.Empty
    Public Property Jurisdiction As String = String.Empty
    Public Property RegionCode As String = String.Empty
    Public Property StandardVersion As String = String.Empty
    Public Property RegionalVersion As String = String.Empty
    Public Property ValidationVersion As String = String.Empty
    ''' <summary>
    ''' This flag alone decides whether the profile's byte estimates count toward the catalog's
    ''' runtime totals.
    ''' </summary>
    Public Property IncludedByDefault As Boolean
    Public Property DeliveryStatus As String = String.Empty
    Public Property PublicationStatus As String = String.Empty
    Public Property EstimatedRuntimeBytesMin As Long
    Public Property EstimatedRuntimeBytesMax As Long
    Public Property NotesEn As String = String.Empty
    Public Property NotesRu As String = String.Empty
    Public Property Sources As New List(Of EctdWorldStarterSource)
End Class

''' <summary>
''' Each source records published metadata plus an optional checksum algorithm and value for the
''' named artifact.
''' </summary>
Public NotInheritable Class EctdWorldStarterSource
    Public Property SourceId As String = String.Empty
    Public Property Publisher As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Version As String = String.Empty
    Public Property Url As String = String.Empty
    Public Property ArtifactName As String = String.Empty
    Public Property IntegrityStatus As String = String.Empty
    Public Property ChecksumAlgorithm As String = String.Empty
    Public Property ChecksumValue As String = String.Empty
    Public Property ContentLength As Long
    Public Property RedistributionPolicy As String = String.Empty
End Class
End Namespace
