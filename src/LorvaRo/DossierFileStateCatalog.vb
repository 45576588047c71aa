Option Strict On
Option Explicit On

''' <summary>
''' The one table of the tree's legacy image indexes. Every file image names a node kind, a
''' lifecycle state or a diagnostic state; the selected image is always the image plus one, so a
''' diagnostic image shown over a file keeps the file's own image in SelectedImageIndex − 1.
''' Sections use images 0 (closed) and 2 (open). The SQL in DossierFileLifecycleSql and the
''' persistence helpers take their literals from here.
''' </summary>
Friend NotInheritable Class DossierFileStateCatalog
    Private Const SectionClosedImageIndex As Integer = 0
    Private Const SectionOpenImageIndex As Integer = 2

    Private Shared ReadOnly LifecycleImageIndexes As New Dictionary(Of DossierFileLifecycleState, Integer) From {
        {DossierFileLifecycleState.Draft, 4},
        {DossierFileLifecycleState.Active, 6},
        {DossierFileLifecycleState.PendingDelete, 8},
        {DossierFileLifecycleState.PendingReplace, 18},
        {DossierFileLifecycleState.Excluded, 20},
        {DossierFileLifecycleState.Rejected, 24}
    }

    Private Shared ReadOnly DiagnosticImageIndexes As New Dictionary(Of DossierFileDiagnosticState, Integer) From {
        {DossierFileDiagnosticState.Temporary, 10},
        {DossierFileDiagnosticState.IntegrityFailure, 14},
        {DossierFileDiagnosticState.Missing, 16},
        {DossierFileDiagnosticState.Duplicate, 42},
        {DossierFileDiagnosticState.ReplacementConflict, 44}
    }

    ''' <summary>
    ''' These kinds keep a fixed image whatever their lifecycle, so they take no part in it.
    ''' </summary>
    Private Shared ReadOnly NodeKindImageIndexes As New Dictionary(Of DossierFileNodeKind, Integer) From {
        {DossierFileNodeKind.EmbeddedWordSource, 22},
        {DossierFileNodeKind.ApprovedDocumentScan, 32},
        {DossierFileNodeKind.RegulatorRequest, 34},
        {DossierFileNodeKind.RegulatoryXml, 40}
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' NotApplicable (None) has no image and gives −1.
    ''' </summary>
    Public Shared Function GetLifecycleImageIndex(state As DossierFileLifecycleState) As Integer
        Dim imageIndex As Integer
        Return If(LifecycleImageIndexes.TryGetValue(state, imageIndex), imageIndex, -1)
    End Function

    ''' <summary>
    ''' None has no image and gives −1.
    ''' </summary>
    Public Shared Function GetDiagnosticImageIndex(state As DossierFileDiagnosticState) As Integer
        Dim imageIndex As Integer
        Return If(DiagnosticImageIndexes.TryGetValue(state, imageIndex), imageIndex, -1)
    End Function

    ''' <summary>
    ''' A file image is selected as the image plus one, e.g. 14 becomes 15; a section shows the
    ''' open folder when selected. A negative index stays −1.
    ''' </summary>
    Public Shared Function GetSelectedImageIndex(imageIndex As Integer) As Integer
        If imageIndex < 0 Then Return -1
        If IsSectionImageIndex(imageIndex) Then Return SectionOpenImageIndex
        Return imageIndex + 1
    End Function

    Public Shared Function IsDiagnosticImageIndex(imageIndex As Integer) As Boolean
        Return DiagnosticImageIndexes.ContainsValue(imageIndex)
    End Function

    ''' <summary>
    ''' Every file image counts: the rows a save copies and checks as files.
    ''' </summary>
    Public Shared Function IsIntegrityCheckImageIndex(imageIndex As Integer) As Boolean
        Return IsBaseImageIndex(imageIndex) OrElse IsDiagnosticImageIndex(imageIndex)
    End Function

    Public Shared Function IsSectionImageIndex(imageIndex As Integer) As Boolean
        Return imageIndex = SectionClosedImageIndex OrElse imageIndex = SectionOpenImageIndex
    End Function

    Public Shared Function ResolveDiagnostic(legacyImageIndex As Integer) As DossierFileDiagnosticState
        For Each entry In DiagnosticImageIndexes
            If entry.Value = legacyImageIndex Then Return entry.Key
        Next
        Return DossierFileDiagnosticState.None
    End Function

    ''' <summary>
    ''' A failed check is an integrity failure. A passed check is clean unless both hashes are known
    ''' and differ (case-insensitively), which means the file found is not the one stored.
    ''' </summary>
    Public Shared Function ResolveIntegrityDiagnostic(integrityOk As Boolean, primaryHash As String, storedHash As String) As DossierFileDiagnosticState
        If Not integrityOk Then Return DossierFileDiagnosticState.IntegrityFailure
        If String.IsNullOrWhiteSpace(primaryHash) OrElse String.IsNullOrWhiteSpace(storedHash) Then Return DossierFileDiagnosticState.None
        If String.Equals(primaryHash.Trim(), storedHash.Trim(), StringComparison.OrdinalIgnoreCase) Then Return DossierFileDiagnosticState.None
        Return DossierFileDiagnosticState.IntegrityFailure
    End Function

    ''' <summary>
    ''' Same rule as the SQL legacy expression: a diagnostic image whose selected image − 1 is a
    ''' known base image lies over that base image, e.g. stored 14 and selected 21 give 20. A
    ''' negative selected index means unknown and is derived from the image.
    ''' </summary>
    Public Shared Function ResolveLegacy(imageIndex As Integer, selectedImageIndex As Integer) As DossierFileState
        Dim underlying = imageIndex
        If IsDiagnosticImageIndex(imageIndex) AndAlso IsBaseImageIndex(selectedImageIndex - 1) Then
            underlying = selectedImageIndex - 1
        End If

        Dim lifecycle = DossierFileLifecycleState.NotApplicable
        For Each entry In LifecycleImageIndexes
            If entry.Value = underlying Then lifecycle = entry.Key
        Next

        Return New DossierFileState() With {
            .NodeKind = ResolveNodeKind(underlying),
            .Lifecycle = lifecycle,
            .Diagnostic = ResolveDiagnostic(imageIndex),
            .ImageIndex = imageIndex,
            .SelectedImageIndex = If(selectedImageIndex >= 0, selectedImageIndex, GetSelectedImageIndex(imageIndex)),
            .UnderlyingImageIndex = underlying
        }
    End Function

    ''' <summary>
    ''' Lifecycle and diagnostic images are regular files; sections and unknown images are not files.
    ''' </summary>
    Public Shared Function ResolveNodeKind(underlyingImageIndex As Integer) As DossierFileNodeKind
        For Each entry In NodeKindImageIndexes
            If entry.Value = underlyingImageIndex Then Return entry.Key
        Next
        If LifecycleImageIndexes.ContainsValue(underlyingImageIndex) OrElse IsDiagnosticImageIndex(underlyingImageIndex) Then
            Return DossierFileNodeKind.RegularDossierFile
        End If
        Return DossierFileNodeKind.NotFile
    End Function

    Private Shared Function IsBaseImageIndex(imageIndex As Integer) As Boolean
        Return LifecycleImageIndexes.ContainsValue(imageIndex) OrElse NodeKindImageIndexes.ContainsValue(imageIndex)
    End Function
End Class
