' Holds one node of an outline tree. Text inputs that are null become empty strings, and a null
' attribute map becomes an empty read-only map that ignores case. Descriptive metadata and
' statuses are fixed at construction. Only the two document counts and the child list can change
' afterwards: the children are read-only to public callers but can be changed by code in the same
' assembly through MutableChildren.
Imports System.Collections.ObjectModel

Namespace Ectd
''' <summary>
''' One node in the read-only lifecycle outline.
''' </summary>
Public NotInheritable Class EctdDossierOutlineNode
    ''' <summary>
    ''' One backing list serves both Children and MutableChildren, so items added through
    ''' MutableChildren appear in Children at once.
    ''' </summary>
    Private ReadOnly _children As New List(Of EctdDossierOutlineNode)()

    Friend Sub New(
        stableKey As String,
        kind As EctdDossierOutlineNodeKind,
        displayName As String,
        sectionCode As String,
        xmlLocalName As String,
        xmlElementPath As String,
        attributes As IReadOnlyDictionary(Of String, String),
        sortKey As String,
        leaf As EctdStoredLeaf,
        lifecycleStatus As EctdDossierLifecycleStatus?,
        integrityStatus As EctdDossierIntegrityStatus,
        Optional isCurrent As Boolean = False)
        ' Null strings are stored as String.Empty, so these properties never return Nothing.
        Me.StableKey = If(stableKey, String.Empty)
        Me.Kind = kind
        Me.DisplayName = If(displayName, String.Empty)
        Me.SectionCode = If(sectionCode, String.Empty)
        Me.XmlLocalName = If(xmlLocalName, String.Empty)
        Me.XmlElementPath = If(xmlElementPath, String.Empty)
        ' Only this fallback map ignores case; a dictionary passed in keeps its own comparer.
        Me.Attributes = If(attributes, New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)))
        Me.SortKey = If(sortKey, String.Empty)
        Me.Leaf = leaf
        Me.LifecycleStatus = lifecycleStatus
        Me.IntegrityStatus = integrityStatus
        Me.IsCurrent = isCurrent
    End Sub

    Public ReadOnly Property StableKey As String

    Public ReadOnly Property Kind As EctdDossierOutlineNodeKind

    Public ReadOnly Property DisplayName As String

    Public ReadOnly Property SectionCode As String

    Public ReadOnly Property XmlLocalName As String

    Public ReadOnly Property XmlElementPath As String

    Public ReadOnly Property Attributes As IReadOnlyDictionary(Of String, String)

    Public ReadOnly Property SortKey As String

    Public ReadOnly Property Leaf As EctdStoredLeaf

    Public ReadOnly Property LifecycleStatus As EctdDossierLifecycleStatus?

    Public ReadOnly Property IntegrityStatus As EctdDossierIntegrityStatus

    Public ReadOnly Property IsCurrent As Boolean

    ''' <summary>
    ''' Unlike the descriptive properties, both counts stay settable after construction.
    ''' </summary>
    Public Property DocumentCount As Integer

    Public Property CurrentDocumentCount As Integer

    ''' <summary>
    ''' Returns the live list rather than a snapshot, so it reflects later additions.
    ''' </summary>
    Public ReadOnly Property Children As IReadOnlyList(Of EctdDossierOutlineNode)
        Get
            Return _children
        End Get
    End Property

    Friend ReadOnly Property MutableChildren As List(Of EctdDossierOutlineNode)
        Get
            Return _children
        End Get
    End Property
End Class
End Namespace
