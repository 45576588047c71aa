' Stores a dossier file's diagnostic state as text in a dedicated column and keeps it in step with
' the older image-index columns on data rows. Serialize and Resolve convert between the enum and
' fixed lowercase strings, and Resolve falls back to the legacy image index when the stored text
' is not recognised. BuildBackfillSql produces an UPDATE that fills the text column from
' ImageIndex for older rows. The two row methods write or clear the text and both index columns
' together.
Imports System.Globalization

Public NotInheritable Class DossierFileDiagnosticPersistence
    Public Const ColumnName As String = "DossierFileDiagnosticState"
    Public Const TemporaryValue As String = "temporary"
    Public Const IntegrityFailureValue As String = "integrity-failure"
    Public Const MissingValue As String = "missing"
    Public Const DuplicateValue As String = "duplicate"
    Public Const ReplacementConflictValue As String = "replacement-conflict"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' States not listed here serialize to an empty string, the same value ClearDiagnosticFromRow
    ''' writes for no diagnostic.
    ''' </summary>
    Public Shared Function Serialize(ByVal state As DossierFileDiagnosticState) As String
        Select Case state
        Case DossierFileDiagnosticState.Temporary
            Return TemporaryValue
        Case DossierFileDiagnosticState.IntegrityFailure
            Return IntegrityFailureValue
        Case DossierFileDiagnosticState.Missing
            Return MissingValue
        Case DossierFileDiagnosticState.Duplicate
            Return DuplicateValue
        Case DossierFileDiagnosticState.ReplacementConflict
            Return ReplacementConflictValue
        End Select
        Return ""
    End Function

    Public Shared Function Resolve(ByVal storedValue As String, ByVal legacyImageIndex As Integer) As DossierFileDiagnosticState
        ' Null becomes empty, and the value is trimmed and lowercased first, so " Missing "
        ' matches MissingValue and yields Missing; empty or unknown text drops through to the
        ' legacy index.
        Select Case (If(storedValue, "")).Trim().ToLowerInvariant()
        Case TemporaryValue
            Return DossierFileDiagnosticState.Temporary
        Case IntegrityFailureValue
            Return DossierFileDiagnosticState.IntegrityFailure
        Case MissingValue
            Return DossierFileDiagnosticState.Missing
        Case DuplicateValue
            Return DossierFileDiagnosticState.Duplicate
        Case ReplacementConflictValue
            Return DossierFileDiagnosticState.ReplacementConflict
        End Select
        Return DossierFileStateCatalog.ResolveDiagnostic(legacyImageIndex)
    End Function

    Public Shared Function BuildBackfillSql() As String
        ' Produces "10,14,16,42,44" for the IN clause; it matches the indices handled by the CASE
        ' branches below.
        Dim legacyIndices As String = String.Join(
            ",",
            {
                10,
                14,
                16,
                42,
                44
            }.Select(Function(index) index.ToString(CultureInfo.InvariantCulture)))

        ' Only rows whose column is NULL or blank and whose ImageIndex is in the list are updated,
        ' so running it again leaves filled values alone. For example, a row with ImageIndex 16
        ' and a NULL column gets 'missing'. COALESCE covers the NULL case because TRIM of NULL is
        ' NULL.
        Return $"UPDATE TreeNodeData SET [{ColumnName}] = CASE " &
            $"WHEN ImageIndex={10.ToString(CultureInfo.InvariantCulture)} THEN '{TemporaryValue}' " &
            $"WHEN ImageIndex={14.ToString(CultureInfo.InvariantCulture)} THEN '{IntegrityFailureValue}' " &
            $"WHEN ImageIndex={16.ToString(CultureInfo.InvariantCulture)} THEN '{MissingValue}' " &
            $"WHEN ImageIndex={42.ToString(CultureInfo.InvariantCulture)} THEN '{DuplicateValue}' " &
            $"WHEN ImageIndex={44.ToString(CultureInfo.InvariantCulture)} THEN '{ReplacementConflictValue}' " &
            "ELSE '' END " &
            $"WHERE COALESCE(TRIM([{ColumnName}]), '') = '' AND ImageIndex IN ({legacyIndices});"
    End Function

    Public Shared Sub ApplyDiagnosticToRow(ByVal row As DataRow, ByVal state As DossierFileDiagnosticState)
        If row Is Nothing OrElse row.Table Is Nothing Then
            Throw New ArgumentNullException(NameOf(row))
        End If

        ' The catalog index doubles as validation: a negative result means the state has no image,
        ' and it is rejected before any column is written.
        Dim imageIndex As Integer = DossierFileStateCatalog.GetDiagnosticImageIndex(state)
        If imageIndex < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(state), state, "Unsupported dossier file diagnostic state.")
        End If

        ' Each column is written only if the table has it, so rows from tables without the
        ' diagnostic column still get their image indices updated.
        If row.Table.Columns.Contains(ColumnName) Then
            row(ColumnName) = Serialize(state)
        End If
        If row.Table.Columns.Contains("ImageIndex") Then
            row("ImageIndex") = imageIndex
        End If
        If row.Table.Columns.Contains("SelectedImageIndex") Then
            row("SelectedImageIndex") = DossierFileStateCatalog.GetSelectedImageIndex(imageIndex)
        End If
    End Sub

    Public Shared Sub ClearDiagnosticFromRow(ByVal row As DataRow, ByVal restoredImageIndex As Integer)
        If row Is Nothing Then
            Throw New ArgumentNullException(NameOf(row))
        End If
        ' Accepting a diagnostic index here would leave the row looking diagnosed while its text
        ' column is blank, so only non-negative, non-diagnostic indices pass.
        If restoredImageIndex < 0 OrElse DossierFileStateCatalog.IsDiagnosticImageIndex(restoredImageIndex) Then
            Throw New ArgumentOutOfRangeException(NameOf(restoredImageIndex), restoredImageIndex, "A non-diagnostic image index is required.")
        End If

        If row.Table.Columns.Contains(ColumnName) Then
            row(ColumnName) = ""
        End If
        If row.Table.Columns.Contains("ImageIndex") Then
            row("ImageIndex") = restoredImageIndex
        End If
        If row.Table.Columns.Contains("SelectedImageIndex") Then
            ' The selected index is derived from the restored one through the catalog, the same
            ' way ApplyDiagnosticToRow sets it.
            row("SelectedImageIndex") = DossierFileStateCatalog.GetSelectedImageIndex(restoredImageIndex)
        End If
    End Sub
End Class
