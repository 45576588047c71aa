''' <summary>
''' Data carriers for a dossier file integrity check: per-file input snapshots, per-file outcomes,
''' individual findings, progress reports, hash read outcomes, duplicate candidates and an aggregate
''' check result. The aggregate result holds lists of file results and findings and recomputes every
''' count from them on each read, so nothing is cached and counts follow the lists as items are
''' added. Every String property starts as an empty string rather than Nothing. Apart from the
''' aggregate's derived properties, these types hold no behaviour.
''' </summary>
Public NotInheritable Class DossierIntegrityFileSnapshot
    Public Property NodeId As String = String.Empty
    Public Property FileName As String = String.Empty
    Public Property DossierPath As String = String.Empty
    Public Property StoredPath As String = String.Empty
    Public Property PhysicalPath As String = String.Empty
    ''' <summary>
    ''' Starts as a fresh instance, so it is not Nothing unless a caller assigns Nothing.
    ''' </summary>
    Public Property StoredHashes As New DossierIntegrityHashes()
    Public Property DossierFileId As String = String.Empty
    Public Property CountryCode As String = String.Empty
    Public Property IsDuplicateCandidate As Boolean
    Public Property SuppressDuplicate As Boolean
    Public Property IsInScope As Boolean
    Public Property OperationType As String = String.Empty
    Public Property LinkedFileHash As String = String.Empty
    Public Property IsRejected As Boolean
End Class

Public NotInheritable Class DossierIntegrityFinding
    Public Property NodeId As String = String.Empty
    Public Property FileName As String = String.Empty
    Public Property DossierPath As String = String.Empty
    Public Property PhysicalPath As String = String.Empty
    Public Property Kind As DossierIntegrityFindingKind
    Public Property Severity As DossierIntegrityFindingSeverity
    Public Property Details As String = String.Empty
    Public Property ExpectedValue As String = String.Empty
    Public Property ActualValue As String = String.Empty
End Class

Public NotInheritable Class DossierIntegrityFileResult
    Public Property Snapshot As DossierIntegrityFileSnapshot
    ''' <summary>
    ''' Has no initializer, unlike PreparedHashes, so it stays Nothing until a caller sets it.
    ''' </summary>
    Public Property ActualHashes As DossierIntegrityHashes
    Public Property IsVerified As Boolean
    Public Property PreparedHashes As New DossierIntegrityHashes()
    ''' <summary>
    ''' Set separately from PreparedHashes rather than derived from it; the check result sums this
    ''' value across files.
    ''' </summary>
    Public Property PreparedHashCount As Integer
End Class

Public NotInheritable Class DossierIntegrityProgressInfo
    Public Property ProcessedCount As Integer
    Public Property TotalCount As Integer
    Public Property CurrentFilePath As String = String.Empty
End Class

Public NotInheritable Class DossierIntegrityHashReadResult
    Public Property Status As DossierIntegrityHashReadStatus
    Public Property Hashes As DossierIntegrityHashes
    Public Property ErrorMessage As String = String.Empty
End Class

Public NotInheritable Class DossierIntegrityDuplicateCandidate
    Public Property NodeId As String = String.Empty
    Public Property ContentHash As String = String.Empty
    Public Property DossierFileId As String = String.Empty
    Public Property CountryCode As String = String.Empty
    Public Property Eligible As Boolean
End Class

Public NotInheritable Class DossierIntegrityCheckResult
    Public Property ScopeDescription As String = String.Empty
    Public Property StartedAt As Date
    Public Property CompletedAt As Date
    Public Property WasCancelled As Boolean
    Public Property WasApplied As Boolean
    Public Property IsReadOnly As Boolean
    ''' <summary>
    ''' Both lists start empty and are never Nothing by default, so the counting properties below
    ''' can enumerate them directly.
    ''' </summary>
    Public Property FileResults As New List(Of DossierIntegrityFileResult)()
    Public Property Findings As New List(Of DossierIntegrityFinding)()

    Public ReadOnly Property CheckedFileCount As Integer
        Get
            Return FileResults.Count
        End Get
    End Property

    Public ReadOnly Property VerifiedFileCount As Integer
        Get
            ' Re-enumerates FileResults on every read, so the cost grows with the number of
            ' checked files.
            Return FileResults.Where(Function(item) item.IsVerified).Count()
        End Get
    End Property

    Public ReadOnly Property ErrorCount As Integer
        Get
            ' Each severity is counted on its own; a finding whose severity is none of Error,
            ' Warning or Information is counted by none of these three properties.
            Return Findings.Where(Function(item) item.Severity = DossierIntegrityFindingSeverity.Error).Count()
        End Get
    End Property

    Public ReadOnly Property WarningCount As Integer
        Get
            Return Findings.Where(Function(item) item.Severity = DossierIntegrityFindingSeverity.Warning).Count()
        End Get
    End Property

    Public ReadOnly Property InformationCount As Integer
        Get
            Return Findings.Where(Function(item) item.Severity = DossierIntegrityFindingSeverity.Information).Count()
        End Get
    End Property

    Public ReadOnly Property PreparedHashCount As Integer
        Get
            ' Enumerable.Sum over Integer uses checked arithmetic, so a total beyond
            ' Integer.MaxValue throws OverflowException instead of wrapping.
            Return FileResults.Sum(Function(item) item.PreparedHashCount)
        End Get
    End Property

    Public ReadOnly Property Duration As TimeSpan
        Get
            ' Clamps to zero when the end is not after the start; for example, CompletedAt left at
            ' its default Date while StartedAt is set gives TimeSpan.Zero rather than a negative
            ' span.
            Return If(CompletedAt <= StartedAt, TimeSpan.Zero, CompletedAt - StartedAt)
        End Get
    End Property

    Public ReadOnly Property HasProblems As Boolean
        Get
            ' Information findings do not count as problems, so a result with only Information
            ' findings returns False.
            Return ErrorCount > 0 OrElse WarningCount > 0
        End Get
    End Property
End Class
