' Checks that the application identifier authored for a sequence matches both the identifier
' captured from an imported lifecycle binding and the one stored in the nearest earlier EU Module
' 1 sequence. RequireCandidate performs those two comparisons with ordinal, case-sensitive
' equality. RequireFreeze first requires a draft row and no earlier sequence still in Draft, then
' runs RequireCandidate with the identifier taken from the current row. Both methods only read and
' throw, and they change no data.
Imports System.Data.SQLite

Namespace Ectd
''' <summary>
''' Enforces one authored Module 1 application UUID across eTransmission
''' metadata, evidence imports and earlier authored sequences.
''' </summary>
Friend NotInheritable Class EctdEuModule1UuidContinuityPolicy
    ''' <summary>
    ''' Only shared members are used, so instances are blocked.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' With no imported binding and no earlier EU Module 1 sequence, any identifier passes. A
    ''' Nothing identifier fails any comparison against a non-null stored value, because
    ''' String.Equals treats null and non-null as unequal.
    ''' </summary>
    Friend Shared Sub RequireCandidate(connection As SQLiteConnection,
                                       transaction As SQLiteTransaction,
                                       sequence As EctdAuthoringSequence,
                                       applicationIdentifier As String)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If sequence Is Nothing Then Throw New ArgumentNullException(NameOf(sequence))

        Dim imported = EctdImportedLifecycleBindingStore.ReadForSequence(
            connection, transaction, sequence.SequenceId)
        ' The imported evidence is checked first. When both it and the predecessor disagree, the
        ' imported mismatch is the one reported.
        If imported IsNot Nothing _
           AndAlso Not String.Equals(imported.ImportedApplicationIdentifier,
                                     applicationIdentifier,
                                     StringComparison.Ordinal) Then
            Throw New EctdAuthoringException(
                "EU_MODULE1_UUID_IMPORTED_LIFECYCLE_MISMATCH",
                "The application UUID must be identical to the UUID captured from imported " &
                "sequence " & imported.EvidenceSequenceNumber & ".",
                sequence.SequenceId,
                sequence.Revision,
                Nothing)
        End If

        Dim prior = EctdAuthoringStore.ReadNearestPriorEuModule1Sequence(
            connection, transaction, sequence.SequenceId)
        ' The first EU Module 1 sequence in the lifecycle has no predecessor to match.
        If prior Is Nothing Then Return

        ' EctdEuModule1DraftStore.Read returns Nothing both for a missing row and for a
        ' never-created draft schema, and either case is reported as an invalid predecessor. Read
        ' throws its own schema errors before this check.
        Dim priorRow = EctdEuModule1DraftStore.Read(connection, transaction, prior.SequenceId)
        If priorRow Is Nothing Then
            Throw New EctdAuthoringException(
                "EU_MODULE1_UUID_PREDECESSOR_INVALID",
                "The previous EU Module 1 sequence does not contain readable application UUID metadata.",
                sequence.SequenceId,
                sequence.Revision,
                Nothing)
        End If

        Dim priorIdentifier = EctdEuModule1AuthoringService.ReadStoredApplicationIdentifierForContinuity(priorRow)
        If Not String.Equals(priorIdentifier, applicationIdentifier, StringComparison.Ordinal) Then
            Throw New EctdAuthoringException(
                "EU_MODULE1_UUID_LIFECYCLE_MISMATCH",
                "The application UUID must be identical to the UUID in previous sequence " &
                prior.SequenceNumber & " of the authored project lifecycle.",
                sequence.SequenceId,
                sequence.Revision,
                Nothing)
        End If
    End Sub

    Friend Shared Sub RequireFreeze(connection As SQLiteConnection,
                                    transaction As SQLiteTransaction,
                                    sequence As EctdAuthoringSequence,
                                    currentRow As EctdEuModule1DraftRow)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If sequence Is Nothing Then Throw New ArgumentNullException(NameOf(sequence))
        If currentRow Is Nothing Then
            Throw New EctdAuthoringException(
                "EU_MODULE1_METADATA_REQUIRED",
                "EU Module 1 metadata must be completed before freeze.",
                sequence.SequenceId,
                sequence.Revision,
                Nothing)
        End If

        ' The identifier is read before the earlier-draft check, so any failure while reading it
        ' surfaces first.
        Dim applicationIdentifier = EctdEuModule1AuthoringService.ReadCurrentApplicationIdentifierForContinuity(currentRow)
        Dim priorDraft = EctdAuthoringStore.ReadNearestPriorDraftSequence(
            connection, transaction, sequence.SequenceId)
        ' Any earlier sequence still in Draft blocks the freeze, so sequences in a lifecycle leave
        ' Draft in order.
        If priorDraft IsNot Nothing Then
            Throw New EctdAuthoringException(
                "EU_MODULE1_PREVIOUS_SEQUENCE_DRAFT",
                "Earlier sequence " & priorDraft.SequenceNumber &
                " in the authored project lifecycle must leave Draft before this sequence can be frozen.",
                sequence.SequenceId,
                sequence.Revision,
                Nothing)
        End If
        ' The continuity checks reuse RequireCandidate, so freeze applies the same imported and
        ' predecessor rules as authoring.
        RequireCandidate(connection, transaction, sequence, applicationIdentifier)
    End Sub
End Class
End Namespace
