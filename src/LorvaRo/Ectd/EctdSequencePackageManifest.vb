' Shapes of a package manifest: one header with dossier and regulatory pack identifiers, plus a
' list of per-file entries that each give a relative path, SHA-256 text and byte size.
Namespace Ectd
    Public NotInheritable Class EctdSequencePackageManifestEntry
        Public Property RelativePath As String = String.Empty
        Public Property Sha256 As String = String.Empty
        Public Property Size As Long
    End Class

    Public NotInheritable Class EctdSequencePackageManifest
        Public Property SchemaVersion As Integer = 1
        ''' <summary>
        ''' This default is the same literal that EctdSequencePackageResult.ScopeStatus always
        ''' returns.
        ''' </summary>
        Public Property ScopeStatus As String = "structural-preview-not-full-eu-vc-8.2"
        Public Property DossierStandard As String = "ectd"
        Public Property StandardVersion As String = "3.2.2"
        Public Property SequenceId As String = String.Empty
        Public Property SequenceNumber As String = String.Empty
        Public Property RegulatoryProfileId As String = String.Empty
        Public Property RegulatoryPackId As String = String.Empty
        Public Property RegulatoryPackVersion As String = String.Empty
        Public Property RegulatoryPackManifestSha256 As String = String.Empty
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so entries can be added directly.
        ''' </summary>
        Public Property Files As New List(Of EctdSequencePackageManifestEntry)()
    End Class
End Namespace
