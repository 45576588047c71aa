' Holds immutable records of regulatory packs, the bindings of applications and sequences to those
' packs, and each sequence's pack state, plus a snapshot that gathers all four kinds into
' read-only lists. Every value is set once in a constructor and exposed only through read-only
' properties, and the public types have Friend constructors, so only code in this assembly can
' create them. Bindings, statuses and the snapshot hold a pack snapshot by reference rather than
' copying it. Evidence is the one type that copies its data, cloning the manifest bytes both when
' it is built and when they are read.
Imports System.Collections.ObjectModel

Namespace Ectd
    ''' <summary>
    ''' The constructor stores all ten values exactly as given, without validation, so Nothing or
    ''' empty strings pass straight through to the properties.
    ''' </summary>
    Public NotInheritable Class EctdRegulatoryPackSnapshot
        Friend Sub New(manifestSha256 As String, packId As String, packVersion As String, profileId As String,
                       standard As String, standardVersion As String, region As String,
                       regionalModuleVersion As String, validationRulesVersion As String,
                       capturedAtUtc As DateTimeOffset)
            Me.ManifestSha256 = manifestSha256
            Me.PackId = packId
            Me.PackVersion = packVersion
            Me.ProfileId = profileId
            Me.Standard = standard
            Me.StandardVersion = standardVersion
            Me.Region = region
            Me.RegionalModuleVersion = regionalModuleVersion
            Me.ValidationRulesVersion = validationRulesVersion
            Me.CapturedAtUtc = capturedAtUtc
        End Sub

        Public ReadOnly Property ManifestSha256 As String
        Public ReadOnly Property PackId As String
        Public ReadOnly Property PackVersion As String
        Public ReadOnly Property ProfileId As String
        Public ReadOnly Property Standard As String
        Public ReadOnly Property StandardVersion As String
        Public ReadOnly Property Region As String
        Public ReadOnly Property RegionalModuleVersion As String
        Public ReadOnly Property ValidationRulesVersion As String
        Public ReadOnly Property CapturedAtUtc As DateTimeOffset
    End Class

    Public NotInheritable Class EctdRegulatoryPackEvidence
        ''' <summary>
        ''' This is a private copy of the caller's array, so changes the caller later makes to its
        ''' own array never reach this field; passing Nothing fails at the Clone call instead of
        ''' being stored.
        ''' </summary>
        Private ReadOnly _manifestBytes As Byte()

        Friend Sub New(pack As EctdRegulatoryPackSnapshot, manifestBytes As Byte())
            Me.Pack = pack
            _manifestBytes = DirectCast(manifestBytes.Clone(), Byte())
        End Sub

        Public ReadOnly Property Pack As EctdRegulatoryPackSnapshot

        ''' <summary>
        ''' Each call returns a new clone, so a caller can modify the result without affecting this
        ''' evidence or the arrays handed to other callers.
        ''' </summary>
        Public Function CopyManifestBytes() As Byte()
            Return DirectCast(_manifestBytes.Clone(), Byte())
        End Function
    End Class

    Public NotInheritable Class EctdApplicationPackBinding
        Friend Sub New(applicationId As String, pack As EctdRegulatoryPackSnapshot, revision As Long,
                       boundAtUtc As DateTimeOffset, updatedAtUtc As DateTimeOffset)
            Me.ApplicationId = applicationId
            ' This keeps the same snapshot instance that was passed in; that is harmless to share
            ' because the snapshot's properties cannot change.
            Me.Pack = pack
            Me.Revision = revision
            Me.BoundAtUtc = boundAtUtc
            Me.UpdatedAtUtc = updatedAtUtc
        End Sub

        Public ReadOnly Property ApplicationId As String
        Public ReadOnly Property Pack As EctdRegulatoryPackSnapshot
        Public ReadOnly Property Revision As Long
        Public ReadOnly Property BoundAtUtc As DateTimeOffset
        Public ReadOnly Property UpdatedAtUtc As DateTimeOffset
    End Class

    ''' <summary>
    ''' The constructor does no checks, so Binding holds whatever was passed, including Nothing.
    ''' </summary>
    Public NotInheritable Class EctdSequenceRegulatoryPackStatus
        Friend Sub New(sequenceId As String, sequenceStatus As EctdAuthoringSequenceStatus,
                       state As EctdSequenceRegulatoryPackState, binding As EctdSequencePackBinding)
            Me.SequenceId = sequenceId
            Me.SequenceStatus = sequenceStatus
            Me.State = state
            Me.Binding = binding
        End Sub

        Public ReadOnly Property SequenceId As String
        Public ReadOnly Property SequenceStatus As EctdAuthoringSequenceStatus
        Public ReadOnly Property State As EctdSequenceRegulatoryPackState
        Public ReadOnly Property Binding As EctdSequencePackBinding
    End Class

    ''' <summary>
    ''' This has the same shape as the application binding, plus an Origin value that records how
    ''' the binding came about.
    ''' </summary>
    Public NotInheritable Class EctdSequencePackBinding
        Friend Sub New(sequenceId As String, pack As EctdRegulatoryPackSnapshot,
                       origin As EctdRegulatoryPackBindingOrigin, revision As Long,
                       boundAtUtc As DateTimeOffset, updatedAtUtc As DateTimeOffset)
            Me.SequenceId = sequenceId
            Me.Pack = pack
            Me.Origin = origin
            Me.Revision = revision
            Me.BoundAtUtc = boundAtUtc
            Me.UpdatedAtUtc = updatedAtUtc
        End Sub

        Public ReadOnly Property SequenceId As String
        Public ReadOnly Property Pack As EctdRegulatoryPackSnapshot
        Public ReadOnly Property Origin As EctdRegulatoryPackBindingOrigin
        Public ReadOnly Property Revision As Long
        Public ReadOnly Property BoundAtUtc As DateTimeOffset
        Public ReadOnly Property UpdatedAtUtc As DateTimeOffset
    End Class

    ''' <summary>
    ''' SequenceRevision is stored separately from the binding's own Revision, and the two are not
    ''' compared or linked here.
    ''' </summary>
    Friend NotInheritable Class EctdFrozenSequencePackBinding
        Public Sub New(sequenceRevision As Long, binding As EctdSequencePackBinding)
            Me.SequenceRevision = sequenceRevision
            Me.Binding = binding
        End Sub

        Public ReadOnly Property SequenceRevision As Long
        Public ReadOnly Property Binding As EctdSequencePackBinding
    End Class

    Public NotInheritable Class EctdRegulatoryPackBindingSnapshot
        Friend Sub New(packs As IEnumerable(Of EctdRegulatoryPackSnapshot),
                       applicationBindings As IEnumerable(Of EctdApplicationPackBinding),
                       sequenceBindings As IEnumerable(Of EctdSequencePackBinding),
                       sequenceStatuses As IEnumerable(Of EctdSequenceRegulatoryPackStatus))
            ' Each list is built separately, and every input sequence is enumerated exactly once,
            ' inside this constructor.
            Me.Packs = Freeze(packs)
            Me.ApplicationBindings = Freeze(applicationBindings)
            Me.SequenceBindings = Freeze(sequenceBindings)
            Me.SequenceStatuses = Freeze(sequenceStatuses)
        End Sub

        Public ReadOnly Property Packs As IReadOnlyList(Of EctdRegulatoryPackSnapshot)
        Public ReadOnly Property ApplicationBindings As IReadOnlyList(Of EctdApplicationPackBinding)
        Public ReadOnly Property SequenceBindings As IReadOnlyList(Of EctdSequencePackBinding)
        Public ReadOnly Property SequenceStatuses As IReadOnlyList(Of EctdSequenceRegulatoryPackStatus)

        ''' <summary>
        ''' A Nothing input becomes an empty list; for example, passing Nothing for sequenceStatuses
        ''' gives SequenceStatuses.Count = 0. ToList copies the elements at this point, so later
        ''' changes to the source collection do not appear in the snapshot. The ReadOnlyCollection
        ''' wrapper throws NotSupportedException on writes made through IList.
        ''' </summary>
        Private Shared Function Freeze(Of T)(values As IEnumerable(Of T)) As IReadOnlyList(Of T)
            Return New ReadOnlyCollection(Of T)(If(values, Enumerable.Empty(Of T)()).ToList())
        End Function
    End Class
End Namespace
