' Holds one row of the append-only bound artifact ledger, tying a sequence revision and pack
' binding to an exact artifact path, digest, size and package manifest digest.
Option Strict On
Option Explicit On

Namespace Ectd

    Friend NotInheritable Class EctdBoundPackageArtifactRecord
        Public Property SequenceId As String = String.Empty
        Public Property SequenceRevision As Long
        Public Property BindingManifestSha256 As String = String.Empty
        Public Property BindingRevision As Long
        Public Property ArtifactRelativePath As String = String.Empty
        Public Property ArtifactSha256 As String = String.Empty
        Public Property ArtifactSize As Long
        Public Property PackageManifestSha256 As String = String.Empty
        ''' <summary>
        ''' Not compared when deciding whether two records are the same.
        ''' </summary>
        Public Property RecordedAtUtc As DateTimeOffset
    End Class

End Namespace
