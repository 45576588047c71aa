' Gathers what one long-running dossier operation carries: its kind, an identifier, an optional
' project, a cancellation token, an optional progress sink and metadata. The constructor sets each
' value once, normalizing the identifier, copying the metadata and recording the start time in
' UTC. Work code calls ThrowIfCancellationRequested and Report as it runs, and each progress
' update carries this operation's identifier and kind.
Imports System.Threading
Imports System.Collections.ObjectModel

''' <summary>
''' Immutable context for one long-running dossier application operation.
''' </summary>
Public NotInheritable Class DossierOperationContext
    ''' <summary>
    ''' Every context built with null or empty metadata shares this one instance, so those contexts
    ''' allocate no dictionary of their own.
    ''' </summary>
    Private Shared ReadOnly EmptyMetadataValue As IReadOnlyDictionary(Of String, String) = _
        New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))

    Public Sub New(operationKind As DossierOperationKind,
                   Optional operationId As String = Nothing,
                   Optional project As ProjectContext = Nothing,
                   Optional cancellationToken As CancellationToken = Nothing,
                   Optional progress As IProgress(Of DossierOperationProgress) = Nothing,
                   Optional metadata As IReadOnlyDictionary(Of String, String) = Nothing)
        Me._OperationKind = operationKind
        Me._OperationId = NormalizeOperationId(operationId)
        Me._Project = project
        Me._CancellationToken = cancellationToken
        Me._Progress = progress
        ' Copying here means later changes to the caller's dictionary do not show through
        ' Metadata.
        Me._Metadata = CopyMetadata(metadata)
        Me._StartedAtUtc = DateTime.UtcNow
    End Sub

    Public ReadOnly Property OperationId As String
    Public ReadOnly Property OperationKind As DossierOperationKind
    Public ReadOnly Property Project As ProjectContext
    Public ReadOnly Property CancellationToken As CancellationToken
    Public ReadOnly Property Progress As IProgress(Of DossierOperationProgress)
    Public ReadOnly Property Metadata As IReadOnlyDictionary(Of String, String)
    Public ReadOnly Property StartedAtUtc As DateTime

    Public Sub ThrowIfCancellationRequested()
        CancellationToken.ThrowIfCancellationRequested()
    End Sub

    Public Sub Report(phase As String,
                      Optional completedUnits As Long = 0,
                      Optional totalUnits As Long = 0,
                      Optional message As String = "")
        ' With no progress sink this returns silently, so callers can report without checking
        ' first.
        If Progress Is Nothing Then
            Return
        End If

        Progress.Report(New DossierOperationProgress(
            Me.OperationId,
            Me.OperationKind,
            phase,
            completedUnits,
            totalUnits,
            message))
    End Sub

    ''' <summary>
    ''' No token is passed, so the default token is used; it is never cancelled, and
    ''' ThrowIfCancellationRequested never throws. With no progress sink, Report does nothing.
    ''' </summary>
    Public Shared Function Create(operationKind As DossierOperationKind,
                                  Optional project As ProjectContext = Nothing) As DossierOperationContext
        Return New DossierOperationContext(operationKind,
                                           Nothing,
                                           project,
                                           Nothing,
                                           Nothing,
                                           Nothing)
    End Function

    ''' <summary>
    ''' The input is trimmed first, so "  job-7 " becomes "job-7". Null, empty or whitespace-only
    ''' input yields a new GUID as 32 hex digits without hyphens. More than 200 characters after
    ''' trimming throws ArgumentException.
    ''' </summary>
    Private Shared Function NormalizeOperationId(value As String) As String
        Dim trimmed As String = If(value, String.Empty).Trim()
        If trimmed = String.Empty Then
            Return Guid.NewGuid().ToString("N")
        End If

        If trimmed.Length > 200 Then
            Throw New ArgumentException("Operation ID must not exceed 200 characters.", NameOf(value))
        End If

        Return trimmed
    End Function

    Private Shared Function CopyMetadata(source As IReadOnlyDictionary(Of String, String)) As IReadOnlyDictionary(Of String, String)
        If source Is Nothing OrElse source.Count = 0 Then
            Return EmptyMetadataValue
        End If

        ' Keys ignore case, so "Region" and "region" in the source collapse into one entry, and
        ' the one enumerated later wins.
        Dim copy As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each entry As KeyValuePair(Of String, String) In source
            copy(entry.Key) = entry.Value
        Next

        Return New ReadOnlyDictionary(Of String, String)(copy)
    End Function
End Class
