' Holds the saved state of one sequence's Module 1 draft: metadata, revision, data hash,
' timestamps and the values it was validated against.
Namespace Ectd
    Public NotInheritable Class EctdEuModule1Draft
        Public Property SequenceId As String = String.Empty
        Public Property SchemaVersion As Integer
        Public Property Revision As Long
        Public Property DataSha256 As String = String.Empty
        Public Property ValidatedPackManifestSha256 As String = String.Empty
        Public Property ValidatedBindingRevision As Long
        Public Property ValidatedSequenceRevision As Long
        ''' <summary>
        ''' ValidatedAtUtc is nullable and starts as Nothing, while CreatedAtUtc and UpdatedAtUtc
        ''' start at DateTimeOffset.MinValue.
        ''' </summary>
        Public Property ValidatedAtUtc As DateTimeOffset?
        Public Property Metadata As EctdEuModule1Metadata
        Public Property CreatedAtUtc As DateTimeOffset
        Public Property UpdatedAtUtc As DateTimeOffset
    End Class
End Namespace
