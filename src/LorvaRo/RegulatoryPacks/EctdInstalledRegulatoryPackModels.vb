' Models an installed regulatory content pack once it has been resolved. Each asset joins its pack
' definition, its manifest file entry and a resolved path on disk. The pack holds those assets, a
' sorted list of missing asset ids, a readiness value, and an optional EU Module 1 policy and
' validation catalog. Callers look assets up by id without regard to case. OpenVerifiedAsset
' checks the file again against its recorded length and digests before it returns a stream rewound
' to the start, and it reports failures as RegulatoryContentPackException with a code.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Security.Cryptography

Namespace RegulatoryPacks

''' <summary>
''' An immutable record for one asset. The definition supplies identity, snapshot and published
''' checksum values, and the manifest entry supplies the expected length and SHA-256. The path is
''' Friend, so code outside the assembly cannot open the file without going through verification.
''' </summary>
Public NotInheritable Class EctdResolvedRegulatoryAsset

    Private ReadOnly _fullPath As String

    ''' <summary>
    ''' definition.Checksum is dereferenced here, so a definition without a checksum fails when the
    ''' asset is built, not when it is opened.
    ''' </summary>
    Friend Sub New(
        definition As EctdRegulatoryPackAsset,
        manifestFile As RegulatoryContentPackFile,
        fullPath As String)

        AssetId = definition.AssetId
        SourceId = definition.SourceId
        ContentPath = definition.ContentPath
        ' Length and ManifestSha256 come from the manifest entry, not the definition, and
        ' OpenVerifiedAsset checks the file against both.
        Length = manifestFile.Length
        ManifestSha256 = manifestFile.Sha256
        RuntimeRequirement = definition.RuntimeRequirement
        SnapshotSha256 = definition.SnapshotSha256
        PublishedChecksumAlgorithm = definition.Checksum.Algorithm
        PublishedChecksum = definition.Checksum.Value
        _fullPath = fullPath
    End Sub

    Public ReadOnly Property AssetId As String
    Public ReadOnly Property SourceId As String
    Public ReadOnly Property ContentPath As String
    Public ReadOnly Property Length As Long
    Public ReadOnly Property ManifestSha256 As String
    Public ReadOnly Property RuntimeRequirement As String
    Public ReadOnly Property SnapshotSha256 As String
    Public ReadOnly Property PublishedChecksumAlgorithm As String
    Public ReadOnly Property PublishedChecksum As String

    Friend ReadOnly Property FullPath As String
        Get
            Return _fullPath
        End Get
    End Property

End Class

''' <summary>
''' Aggregates the resolved assets and pack metadata, and is the single route by which callers read
''' asset content after it is checked on disk.
''' </summary>
Public NotInheritable Class EctdResolvedRegulatoryPack

    Private ReadOnly _installationPath As String
    Private ReadOnly _manifestBytes() As Byte
    Private ReadOnly _assets As IReadOnlyDictionary(Of String, EctdResolvedRegulatoryAsset)
    Private ReadOnly _missingAssetIds As IReadOnlyList(Of String)
    Private ReadOnly _euModule1Policy As EctdEuModule1Policy
    Private ReadOnly _euValidationCriteriaCatalog As EctdEuValidationCriteriaCatalog

    Friend Sub New(
        descriptor As RegulatoryContentPackDescriptor,
        profile As EctdRegulatoryEvidenceProfile,
        assets As IDictionary(Of String, EctdResolvedRegulatoryAsset),
        missingAssetIds As IEnumerable(Of String),
        readiness As EctdRegulatoryPackReadiness,
        Optional euModule1Policy As EctdEuModule1Policy = Nothing,
        Optional euValidationCriteriaCatalog As EctdEuValidationCriteriaCatalog = Nothing)

        _installationPath = descriptor.InstallationPath
        ' The manifest bytes are cloned on the way in and again in CopyManifestBytes, so neither
        ' the descriptor's array nor a caller's copy can change what this pack holds.
        _manifestBytes = CType(descriptor.ManifestBytes.Clone(), Byte())
        ProfileId = descriptor.Manifest.ProfileId
        PackId = descriptor.Manifest.PackId
        PackVersion = descriptor.Manifest.PackVersion
        ManifestSha256 = descriptor.ManifestSha256
        DisplayName = profile.Profile.DisplayName
        Standard = descriptor.Manifest.Standard
        StandardVersion = descriptor.Manifest.StandardVersion
        Region = descriptor.Manifest.Region
        RegionalModuleVersion = descriptor.Manifest.RegionalModuleVersion
        ValidationRulesVersion = descriptor.Manifest.ValidationRulesVersion
        ScopeStatus = profile.Profile.ScopeStatus
        SnapshotDate = profile.Profile.SnapshotDate
        ' The assets are copied into a dictionary keyed with OrdinalIgnoreCase, so lookups ignore
        ' case whatever comparer the caller's dictionary used. Two keys that differ only in case
        ' make this constructor throw.
        _assets = New ReadOnlyDictionary(Of String, EctdResolvedRegulatoryAsset)(
            New Dictionary(Of String, EctdResolvedRegulatoryAsset)(assets, StringComparer.OrdinalIgnoreCase))
        ' Sorting without regard to case gives a stable order for reporting, whatever order the
        ' ids arrived in.
        _missingAssetIds = New ReadOnlyCollection(Of String)(
            missingAssetIds.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList())
        _euModule1Policy = euModule1Policy
        _euValidationCriteriaCatalog = euValidationCriteriaCatalog
        Me.Readiness = readiness
    End Sub

    Public ReadOnly Property ProfileId As String
    Public ReadOnly Property PackId As String
    Public ReadOnly Property PackVersion As String
    Public ReadOnly Property ManifestSha256 As String
    Public ReadOnly Property DisplayName As String
    Public ReadOnly Property Standard As String
    Public ReadOnly Property StandardVersion As String
    Public ReadOnly Property Region As String
    Public ReadOnly Property RegionalModuleVersion As String
    Public ReadOnly Property ValidationRulesVersion As String
    Public ReadOnly Property ScopeStatus As String
    Public ReadOnly Property SnapshotDate As String

    Friend Function CopyManifestBytes() As Byte()
        Return CType(_manifestBytes.Clone(), Byte())
    End Function

    Public ReadOnly Property Assets As IReadOnlyDictionary(Of String, EctdResolvedRegulatoryAsset)
        Get
            Return _assets
        End Get
    End Property

    Public ReadOnly Property MissingAssetIds As IReadOnlyList(Of String)
        Get
            Return _missingAssetIds
        End Get
    End Property

    Public ReadOnly Property Readiness As EctdRegulatoryPackReadiness
    Public ReadOnly Property EuModule1Policy As EctdEuModule1Policy
        Get
            Return _euModule1Policy
        End Get
    End Property

    ''' <summary>
    ''' Unlike the EuModule1Policy property, this method never returns Nothing. It throws a coded
    ''' error when the pack was resolved without the policy.
    ''' </summary>
    Public Function RequireEuModule1Policy() As EctdEuModule1Policy
        If _euModule1Policy Is Nothing Then
            Throw New RegulatoryContentPackException(
                "EU_MODULE1_POLICY_NOT_INSTALLED",
                "The exact regulatory pack does not contain a verified EU Module 1 authoring policy.")
        End If

        Return _euModule1Policy
    End Function

    Public ReadOnly Property EuValidationCriteriaCatalog As EctdEuValidationCriteriaCatalog
        Get
            Return _euValidationCriteriaCatalog
        End Get
    End Property

    ''' <summary>
    ''' This mirrors RequireEuModule1Policy for the validation criteria catalog.
    ''' </summary>
    Public Function RequireEuValidationCriteriaCatalog() As EctdEuValidationCriteriaCatalog
        If _euValidationCriteriaCatalog Is Nothing Then
            Throw New RegulatoryContentPackException(
                "EU_VALIDATION_CATALOG_NOT_INSTALLED",
                "The exact regulatory pack does not contain a verified EU Validation Criteria 8.2 coverage catalog.")
        End If

        Return _euValidationCriteriaCatalog
    End Function

    ''' <summary>
    ''' Preview readiness depends only on whether the asset id is present, matched without regard to
    ''' case. The file is not verified here.
    ''' </summary>
    Public ReadOnly Property IsStructuralPreviewReady As Boolean
        Get
            Return _assets.ContainsKey("ich-ectd-322-dtd")
        End Get
    End Property

    Public Function RequireAsset(assetId As String) As EctdResolvedRegulatoryAsset
        ' A null id is treated as empty and surrounding spaces are removed, so " ich-ectd-322-dtd
        ' " still finds the asset. An empty or blank id always fails, with an empty name in the
        ' message.
        Dim normalized = If(assetId, String.Empty).Trim()
        Dim asset As EctdResolvedRegulatoryAsset = Nothing
        If normalized.Length = 0 OrElse Not _assets.TryGetValue(normalized, asset) Then
            Throw New RegulatoryContentPackException(
                "PACK_ASSET_NOT_INSTALLED",
                $"The exact regulatory pack does not contain the required asset: {normalized}")
        End If

        Return asset
    End Function

    Public Function OpenVerifiedAsset(assetId As String) As Stream
        Dim asset = RequireAsset(assetId)
        Dim stream As FileStream = Nothing
        Try
            ' Reparse points are checked before the file is opened, so the opened path stays
            ' inside the installation folder as resolved.
            EctdInstalledRegulatoryPackResolver.EnsureNoReparsePoints(_installationPath, asset.FullPath)
            ' FileShare.Read lets other readers share the file but blocks writers while the stream
            ' is open, so content cannot change between hashing and reading.
            stream = New FileStream(
                asset.FullPath,
                FileMode.Open,
                FileAccess.Read,
                FileShare.Read,
                bufferSize:=81920,
                options:=FileOptions.SequentialScan)

            ' The length comparison is a cheap check that runs before any hashing.
            If stream.Length <> asset.Length Then
                Throw AssetChanged(asset, "length")
            End If

            Dim manifestDigest = ComputeDigest(stream, "SHA256")
            If Not String.Equals(manifestDigest, asset.ManifestSha256, StringComparison.OrdinalIgnoreCase) Then
                Throw AssetChanged(asset, "manifest SHA-256")
            End If

            ' An empty SnapshotSha256 means no pinned snapshot. Otherwise the file's SHA-256 must
            ' also equal the pinned value.
            If asset.SnapshotSha256.Length > 0 AndAlso
               Not String.Equals(manifestDigest, asset.SnapshotSha256, StringComparison.OrdinalIgnoreCase) Then
                Throw AssetChanged(asset, "pinned snapshot SHA-256")
            End If

            ' When the published algorithm is exactly "SHA256", the digest already computed is
            ' reused. Any other name hashes the file a second time, and ComputeDigest rewinds the
            ' stream first.
            Dim publishedDigest = If(
                String.Equals(asset.PublishedChecksumAlgorithm, "SHA256", StringComparison.Ordinal),
                manifestDigest,
                ComputeDigest(stream, asset.PublishedChecksumAlgorithm))

            If Not String.Equals(publishedDigest, asset.PublishedChecksum, StringComparison.OrdinalIgnoreCase) Then
                Throw AssetChanged(asset, "published checksum")
            End If

            ' Hashing leaves the stream at its end, so it is rewound here. The caller owns the
            ' returned stream and must dispose it.
            stream.Position = 0
            Return stream
        Catch ex As RegulatoryContentPackException
            stream?.Dispose()
            Throw
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is CryptographicException
            ' I/O, access and cryptographic errors are wrapped as PACK_ASSET_UNAVAILABLE with the
            ' original as the inner exception. Any other exception type passes through without
            ' this wrapping.
            stream?.Dispose()
            Throw New RegulatoryContentPackException(
                "PACK_ASSET_UNAVAILABLE",
                $"The installed regulatory asset could not be opened and verified: {asset.AssetId}",
                ex)
        End Try
    End Function

    ''' <summary>
    ''' The stream is rewound first, so two digests can be taken in turn from one stream. The hex
    ''' result is lowercase, but callers compare digests without regard to case.
    ''' </summary>
    Private Shared Function ComputeDigest(input As Stream, algorithmName As String) As String
        input.Position = 0
        Using algorithm = CreateHashAlgorithm(algorithmName)
            Return Convert.ToHexString(algorithm.ComputeHash(input)).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Only MD5 and SHA256 are recognized. Any other name throws a coded pack exception, which
    ''' OpenVerifiedAsset treats as a verification failure.
    ''' </summary>
    Private Shared Function CreateHashAlgorithm(algorithmName As String) As HashAlgorithm
        Select Case algorithmName
            Case "MD5"
                Return MD5.Create()

            Case "SHA256"
                Return SHA256.Create()

            Case Else
                Throw New RegulatoryContentPackException(
                    "PACK_ASSET_CHECKSUM_UNSUPPORTED",
                    $"The regulatory asset uses an unsupported checksum algorithm: {algorithmName}")
        End Select
    End Function

    ''' <summary>
    ''' Builds a PACK_ASSET_CHANGED error naming the failed check, such as "length" or "published
    ''' checksum", so the message shows which comparison rejected the file.
    ''' </summary>
    Private Shared Function AssetChanged(
        asset As EctdResolvedRegulatoryAsset,
        checkName As String) As RegulatoryContentPackException

        Return New RegulatoryContentPackException(
            "PACK_ASSET_CHANGED",
            $"The installed regulatory asset failed its {checkName} check: {asset.AssetId}")
    End Function

End Class

End Namespace
