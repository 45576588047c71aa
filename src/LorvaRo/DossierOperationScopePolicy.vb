''' <summary>
''' Puts country codes into one trimmed, upper-case form so that two codes can be compared.
''' </summary>
Public NotInheritable Class DossierOperationScopePolicy

    Private Sub New()
    End Sub

    Public Shared Function NormalizeCountry(value As String) As String
        Dim normalized = (If(value, String.Empty)).Trim().ToUpperInvariant()
        ' Null or blank input becomes "RC", so null matches "rc".
        If normalized = String.Empty Then Return "RC"
        Return normalized
    End Function

    Public Shared Function CountriesMatch(documentCountry As String, workingCountry As String) As Boolean
        ' Both sides are normalized first, so " de" matches "DE".
        Return String.Equals(NormalizeCountry(documentCountry), NormalizeCountry(workingCountry), StringComparison.Ordinal)
    End Function
End Class
