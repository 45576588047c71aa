''' <summary>
''' Normalizes project regulatory identifiers by trimming them and lower-casing them invariantly.
''' Versions are only trimmed. A null, empty or whitespace dossier standard maps to "eaeu-r022". As
''' a result, IsEctd is true only for inputs that normalize to exactly "ectd", such as " ECTD ", and
''' an empty standard is never eCTD.
''' </summary>
Public NotInheritable Class ProjectRegulatoryProfile
    Public Const LegacyEaeuDossierStandard As String = "eaeu-r022"
    Public Const EctdDossierStandard As String = "ectd"

    Private Sub New()
    End Sub

    Public Shared Function NormalizeDossierStandard(value As String) As String
        Dim normalizedValue As String = (If(value, String.Empty)).Trim().ToLowerInvariant()
        If normalizedValue = String.Empty Then
            Return LegacyEaeuDossierStandard
        End If
        Return normalizedValue
    End Function

    Public Shared Function NormalizeIdentifier(value As String) As String
        Return (If(value, String.Empty)).Trim().ToLowerInvariant()
    End Function

    Public Shared Function NormalizeVersion(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function

    Public Shared Function IsEctd(dossierStandard As String) As Boolean
        Return String.Equals(NormalizeDossierStandard(dossierStandard), EctdDossierStandard, StringComparison.Ordinal)
    End Function
End Class
