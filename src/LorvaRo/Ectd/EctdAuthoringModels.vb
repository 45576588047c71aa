' Holds the data records for eCTD authoring: sequences, leaves and audit events, plus a snapshot
' that bundles them with applications, activities and imported lifecycle bindings. The records are
' mutable property bags whose string properties start as empty strings, so they read as Nothing
' only if a caller assigns it. The snapshot copies each input collection once, when it is built,
' into a read-only list. Later changes to the source collections do not reach the snapshot, but
' the record objects inside it are shared, not cloned.
Imports System.Collections.ObjectModel

Namespace Ectd


''' <summary>
''' The four nullable timestamps stay Nothing until assigned. CreatedAtUtc and UpdatedAtUtc are
''' non-nullable and default to DateTimeOffset.MinValue, and Revision defaults to 0.
''' </summary>
Public NotInheritable Class EctdAuthoringSequence
    Public Property SequenceId As String = String.Empty
    Public Property ActivityId As String = String.Empty
    Public Property SequenceNumber As String = String.Empty
    Public Property Status As EctdAuthoringSequenceStatus
    Public Property SubmissionType As String = String.Empty
    Public Property SubmissionUnitType As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property Revision As Long
    Public Property Artifact As EctdArtifactReceipt
    Public Property CreatedAtUtc As DateTimeOffset
    Public Property UpdatedAtUtc As DateTimeOffset
    Public Property FrozenAtUtc As DateTimeOffset?
    Public Property PublishedAtUtc As DateTimeOffset?
    Public Property SubmittedAtUtc As DateTimeOffset?
    Public Property DecidedAtUtc As DateTimeOffset?
End Class

''' <summary>
''' Target and Document have no initializer, so they are Nothing until set. Operation starts at its
''' enum's zero value.
''' </summary>
Public NotInheritable Class EctdAuthoringLeaf
    Public Property LeafRecordId As String = String.Empty
    Public Property SequenceId As String = String.Empty
    Public Property SourceXmlVirtualPath As String = String.Empty
    Public Property LeafId As String = String.Empty
    Public Property BackboneRole As String = String.Empty
    Public Property SectionPath As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Operation As EctdLeafOperation
    Public Property Target As EctdAuthoringLeafTargetIdentity
    Public Property Document As EctdAuthoringDocumentReference
    Public Property Revision As Long
    Public Property CreatedAtUtc As DateTimeOffset
    Public Property UpdatedAtUtc As DateTimeOffset
End Class

Public NotInheritable Class EctdAuthoringEvent
    Public Property EventId As Long
    Public Property TimestampUtc As DateTimeOffset
    Public Property EntityType As String = String.Empty
    Public Property EntityId As String = String.Empty
    Public Property Action As String = String.Empty
    Public Property OldStatus As String = String.Empty
    Public Property NewStatus As String = String.Empty
    Public Property OperationId As String = String.Empty
    ''' <summary>
    ''' Defaults to "{}", an empty JSON object rather than an empty string, so a JSON parser reading
    ''' an unset value still gets a valid object.
    ''' </summary>
    Public Property MetadataJson As String = "{}"
End Class

Public NotInheritable Class EctdAuthoringSnapshot
    Public Sub New(
        applications As IEnumerable(Of EctdAuthoringApplication),
        activities As IEnumerable(Of EctdRegulatoryActivity),
        sequences As IEnumerable(Of EctdAuthoringSequence),
        leaves As IEnumerable(Of EctdAuthoringLeaf),
        events As IEnumerable(Of EctdAuthoringEvent),
        Optional importedLifecycleBindings As IEnumerable(Of EctdImportedLifecycleBinding) = Nothing
    )
        _Applications = Freeze(applications)
        _Activities = Freeze(activities)
        _Sequences = Freeze(sequences)
        _Leaves = Freeze(leaves)
        _Events = Freeze(events)
        ' Only this argument is optional. Passing nothing still yields an empty list, because
        ' Freeze replaces Nothing for every collection.
        _ImportedLifecycleBindings = Freeze(importedLifecycleBindings)
    End Sub

    Public ReadOnly Property Applications As IReadOnlyList(Of EctdAuthoringApplication)
    Public ReadOnly Property Activities As IReadOnlyList(Of EctdRegulatoryActivity)
    Public ReadOnly Property Sequences As IReadOnlyList(Of EctdAuthoringSequence)
    Public ReadOnly Property Leaves As IReadOnlyList(Of EctdAuthoringLeaf)
    Public ReadOnly Property Events As IReadOnlyList(Of EctdAuthoringEvent)
    Public ReadOnly Property ImportedLifecycleBindings As IReadOnlyList(Of EctdImportedLifecycleBinding)

    Private Shared Function Freeze(Of T)(values As IEnumerable(Of T)) As IReadOnlyList(Of T)
        ' If(values, Empty) turns a Nothing input into an empty list with Count 0. ToList
        ' enumerates a lazy sequence right away and copies it, and ReadOnlyCollection rejects
        ' writes made through IList with NotSupportedException.
        Return New ReadOnlyCollection(Of T)(If(values, Enumerable.Empty(Of T)()).ToList())
    End Function
End Class

End Namespace
