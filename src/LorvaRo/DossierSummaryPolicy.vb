''' <summary>Политика presentation-agnostic правил итоговой строки досье в Core-слое.</summary>
Public NotInheritable Class DossierSummaryPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds one comma-separated line from the product fields after trimming each and turning null
    ''' into empty. Blank parts are dropped. The trade name is followed by the active substance in
    ''' parentheses only when both are present; otherwise whichever one exists is used. For example,
    ''' ("Aspirin", "acetylsalicylic acid", "", " tablets ", "Holder") gives "Aspirin
    ''' (acetylsalicylic acid), tablets, Holder".
    ''' </summary>
    Public Shared Function BuildProductDescription(productName As String,
                                                   internationalNonproprietaryName As String,
                                                   dosage As String,
                                                   dosageForm As String,
                                                   marketingAuthorizationHolder As String) As String
        ' The order of the Add calls sets the output order. When every input is blank, Join
        ' returns an empty string.
        Dim parts As New List(Of String)
        Dim tradeName = NormalizeText(productName)
        Dim activeSubstanceName = NormalizeText(internationalNonproprietaryName)

        If tradeName <> String.Empty Then
            If activeSubstanceName <> String.Empty Then
                parts.Add(tradeName & " (" & activeSubstanceName & ")")
            Else
                parts.Add(tradeName)
            End If
        ElseIf activeSubstanceName <> String.Empty Then
            parts.Add(activeSubstanceName)
        End If
        AddIfNotEmpty(parts, dosage)
        AddIfNotEmpty(parts, dosageForm)
        AddIfNotEmpty(parts, marketingAuthorizationHolder)

        Return String.Join(", ", parts)
    End Function

    ''' <summary>
    ''' The operation text is trimmed and compared case-insensitively. A null or blank operation in
    ''' Draft gives NewFile. Any pair not matched below, such as "delete" on a Draft file or
    ''' "replace" on PendingDelete, falls through to None.
    ''' </summary>
    Public Shared Function ResolveEditableOperation(operationType As String, lifecycle As DossierFileLifecycleState) As DossierSummaryEditableOperationKind
        Dim normalizedOperation = NormalizeText(operationType).ToLowerInvariant()
        Select Case lifecycle
            Case DossierFileLifecycleState.Draft
                If normalizedOperation = "replace" Then Return DossierSummaryEditableOperationKind.Replacement
                If normalizedOperation = String.Empty OrElse normalizedOperation = "new" Then Return DossierSummaryEditableOperationKind.NewFile
            Case DossierFileLifecycleState.PendingDelete
                If normalizedOperation = "delete" Then Return DossierSummaryEditableOperationKind.Exclusion
        End Select
        Return DossierSummaryEditableOperationKind.None
    End Function

    Private Shared Sub AddIfNotEmpty(parts As ICollection(Of String), value As String)
        Dim normalized = NormalizeText(value)
        If normalized <> String.Empty Then parts.Add(normalized)
    End Sub

    ''' <summary>
    ''' Turning null into empty lets every caller compare against String.Empty without its own null
    ''' checks.
    ''' </summary>
    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class
