' Read-only outcome of a packaging run, constructed only from inside the assembly. The constructor
' turns null strings into empty ones and copies the given entries into a new list inside a
' ReadOnlyCollection. Later changes to the caller's sequence therefore do not show through Files,
' but the entry objects are shared and stay mutable.
Imports System.Collections.ObjectModel

Namespace Ectd
    Public NotInheritable Class EctdSequencePackageResult
        Friend Sub New(destinationPath As String,
                       outputMode As EctdSequencePackageOutputMode,
                       sequenceId As String,
                       sequenceNumber As String,
                       manifestRelativePath As String,
                       artifactReceipt As EctdArtifactReceipt,
                       files As IEnumerable(Of EctdSequencePackageManifestEntry))
            Me.DestinationPath = If(destinationPath, String.Empty)
            Me.OutputMode = outputMode
            Me.SequenceId = If(sequenceId, String.Empty)
            Me.SequenceNumber = If(sequenceNumber, String.Empty)
            Me.ManifestRelativePath = If(manifestRelativePath, String.Empty)
            ' Stored as given and may be Nothing, unlike the string fields.
            Me.ArtifactReceipt = artifactReceipt
            ' A null files argument gives an empty list; ToList runs a lazy sequence once, here.
            Me.Files = New ReadOnlyCollection(Of EctdSequencePackageManifestEntry)(
                If(files, Enumerable.Empty(Of EctdSequencePackageManifestEntry)()).ToList())
        End Sub

        Public ReadOnly Property DestinationPath As String
        Public ReadOnly Property OutputMode As EctdSequencePackageOutputMode
        Public ReadOnly Property SequenceId As String
        Public ReadOnly Property SequenceNumber As String
        Public ReadOnly Property ManifestRelativePath As String
        Public ReadOnly Property ArtifactReceipt As EctdArtifactReceipt
        Public ReadOnly Property Files As IReadOnlyList(Of EctdSequencePackageManifestEntry)

        ''' <summary>
        ''' Returns a fixed literal that ignores the constructor input and matches the
        ''' EctdSequencePackageManifest.ScopeStatus default.
        ''' </summary>
        Public ReadOnly Property ScopeStatus As String
            Get
                Return "structural-preview-not-full-eu-vc-8.2"
            End Get
        End Property
    End Class
End Namespace
