''' <summary>
''' Rules that determine whether a country can be selected manually as recognized.
''' </summary>
Public Module DossierRecognitionCountryPolicy
    ''' <summary>
    ''' Determines whether a recognition can use the candidate country.
    ''' </summary>
    Public Function IsRecognitionCountrySelectable(candidateCountryCode As String,
                                                   referentCountryCode As String,
                                                   Optional existingRegionalCountryCodes As IEnumerable(Of String) = Nothing) As Boolean
        Dim candidate = If(candidateCountryCode, "").Trim()
        Dim referent = If(referentCountryCode, "").Trim()

        ' A blank candidate or "RC" is never selectable. The referent check is skipped when no
        ' referent is given. Existing codes are trimmed, and null entries become "". All
        ' comparisons ignore case, so a candidate of " fr " is rejected when the existing codes
        ' contain "FR".
        If candidate.Length = 0 OrElse String.Equals(candidate, "RC", StringComparison.OrdinalIgnoreCase) Then Return False
        If referent.Length > 0 AndAlso String.Equals(candidate, referent, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If existingRegionalCountryCodes IsNot Nothing Then
            For Each existingCode In existingRegionalCountryCodes
                Dim normalizedExistingCode = If(existingCode, "").Trim()
                If String.Equals(candidate, normalizedExistingCode, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function
End Module
