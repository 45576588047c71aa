' Describes one leaf read from a sequence's XML. Its location, operation, target file, checksum
' and attributes are fixed at construction. Settable properties hold later results: the resolved
' document path, existence and checksum checks, and the modified target. Identity pairs the XML
' virtual path with the leaf ID.
Imports System.Collections.ObjectModel

Namespace Ectd
Public NotInheritable Class EctdLeaf

    Friend Sub New(sequenceNumber As String,
                   source As EctdLeafSource,
                   sourceXmlPath As String,
                   sourceXmlVirtualPath As String,
                   xmlElementPath As String,
                   leafId As String,
                   operation As EctdLeafOperation,
                   operationRaw As String,
                   modifiedFile As String,
                   href As String,
                   title As String,
                   checksum As String,
                   checksumType As String,
                   attributes As IEnumerable(Of EctdXmlAttribute))

        Me.SequenceNumber = sequenceNumber
        Me.Source = source
        Me.SourceXmlPath = sourceXmlPath
        Me.SourceXmlVirtualPath = sourceXmlVirtualPath
        Me.XmlElementPath = xmlElementPath
        Me.LeafId = leafId
        ' The parsed operation and the raw text it came from are stored side by side. The raw
        ' string stays available whatever enum value was chosen.
        Me.Operation = operation
        Me.OperationRaw = operationRaw
        Me.ModifiedFile = modifiedFile
        Me.Href = href
        Me.Title = title
        Me.Checksum = checksum
        Me.ChecksumType = checksumType
        ' The attributes are copied into a read-only list, so callers cannot add or remove them. A
        ' Nothing argument throws.
        Me.Attributes = New ReadOnlyCollection(Of EctdXmlAttribute)(attributes.ToList())

    End Sub

    Public ReadOnly Property SequenceNumber As String

    Public ReadOnly Property Source As EctdLeafSource

    Public ReadOnly Property SourceXmlPath As String

    Public ReadOnly Property SourceXmlVirtualPath As String

    Public ReadOnly Property XmlElementPath As String

    Public ReadOnly Property LeafId As String

    Public ReadOnly Property Operation As EctdLeafOperation

    Public ReadOnly Property OperationRaw As String

    Public ReadOnly Property ModifiedFile As String

    Public ReadOnly Property Href As String

    Public ReadOnly Property Title As String

    Public ReadOnly Property Checksum As String

    Public ReadOnly Property ChecksumType As String

    Public ReadOnly Property Attributes As IReadOnlyList(Of EctdXmlAttribute)

    Public Property VirtualDocumentPath As String

    Public Property ResolvedDocumentPath As String

    ''' <summary>
    ''' This stays Nothing until a value is assigned, which keeps the unset case distinct from
    ''' False. ChecksumMatches below works the same way.
    ''' </summary>
    Public Property DocumentExists As Boolean?

    Public Property ChecksumMatches As Boolean?

    ''' <summary>
    ''' This uses the same type as Identity, so it can hold another leaf's Identity value.
    ''' </summary>
    Public Property ModifiedTarget As EctdLeafIdentity

    Public Property IsRegionalBackboneReference As Boolean

    Public ReadOnly Property Identity As EctdLeafIdentity
        Get
            ' A new identity is built on each read from SourceXmlVirtualPath and LeafId. Two
            ' leaves with the same ID in different XML files get different identities, and
            ' SequenceNumber plays no part.
            Return New EctdLeafIdentity(SourceXmlVirtualPath, LeafId)
        End Get
    End Property

End Class
End Namespace
