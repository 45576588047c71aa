' Represents one sequence. Its number, root path and index XML path are fixed at construction. The
' DTD, regional, envelope and leaf details are settable afterwards.
Namespace Ectd
Public NotInheritable Class EctdSequence

    Friend Sub New(sequenceNumber As String, sourceRootPath As String, indexXmlPath As String)

        Me.SequenceNumber = sequenceNumber
        Me.SourceRootPath = sourceRootPath
        Me.IndexXmlPath = indexXmlPath

    End Sub

    Public ReadOnly Property SequenceNumber As String

    Public ReadOnly Property SourceRootPath As String

    Public ReadOnly Property IndexXmlPath As String

    Public Property IchDtdVersion As String

    Public Property IchDtdSystemId As String

    Public Property RegionalXmlPath As String

    Public Property RegionalDtdVersion As String

    Public Property RegionalDtdSystemId As String

    Public Property RegionalNamespaceUri As String

    ''' <summary>
    ''' This starts as Empty rather than Nothing, so a sequence without envelope data still returns
    ''' an object.
    ''' </summary>
    Public Property EuEnvelope As EctdEuEnvelopeMetadata = EctdEuEnvelopeMetadata.Empty

    ''' <summary>
    ''' This starts as a shared empty array, so Leaves is not Nothing unless it is set that way.
    ''' </summary>
    Public Property Leaves As IReadOnlyList(Of EctdLeaf) = Array.Empty(Of EctdLeaf)()

End Class
End Namespace
