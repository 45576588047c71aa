' Input for building a sequence package. Public settings name the project, sequence, destination,
' output mode and asset locations. Friend-only members carry the regulatory pack reference, the
' expected asset receipts, the EctdEuModule1Policy, and a callback that takes the result and a
' stream.
Imports System.IO
Imports LorvaRo.RegulatoryPacks

Namespace Ectd
    Public NotInheritable Class EctdSequencePackageRequest
        Public Property ProjectFolder As String = String.Empty
        Public Property SequenceId As String = String.Empty
        Public Property DestinationPath As String = String.Empty
        Public Property OutputMode As EctdSequencePackageOutputMode
        Public Property AssetRootPath As String = String.Empty
        Public Property IchDtdRelativePath As String = String.Empty
        ''' <summary>
        ''' Starts empty rather than Nothing.
        ''' </summary>
        Public Property WhitelistedAssetRelativePaths As New List(Of String)()
        Friend Property RegulatoryPackReference As EctdRegulatoryPackReference
        ''' <summary>
        ''' String-keyed map; each receipt gives an expected SHA-256 string and size.
        ''' </summary>
        Friend Property ExpectedAssetReceipts As IReadOnlyDictionary(Of String, EctdExpectedPackageAssetReceipt)
        Friend Property EuModule1Policy As EctdEuModule1Policy
        Friend Property CanonicalArtifactRegistrar As Action(Of EctdSequencePackageResult, Stream)
    End Class

    Friend NotInheritable Class EctdExpectedPackageAssetReceipt
        Public Property Sha256 As String = String.Empty
        Public Property Size As Long
    End Class
End Namespace
