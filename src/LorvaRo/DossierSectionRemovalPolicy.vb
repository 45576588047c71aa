' Functions with no state that decide whether a dossier section may be removed.
' ResolveDossierSectionRemovalKind classifies the section, the protection checks test file
' statuses, and CanRemoveDossierSection combines the two results.
Imports System.Globalization

''' <summary>Provides pure rules shared by the dossier-tree user interface.</summary>
Public Module DossierSectionRemovalPolicy
    ''' <summary>
    ''' Regional takes precedence. A top-level 'm1' section whose country code is non-blank and is
    ''' not 'RC', compared without case, is RegionalModule. Top-level sections are never
    ''' DuplicateSection, and nested ones need more than one equivalent section.
    ''' </summary>
    Public Function ResolveDossierSectionRemovalKind(
        eaeuFolder As String,
        countryCode As String,
        isTopLevel As Boolean,
        equivalentSectionCount As Integer) As DossierSectionRemovalKind
        Dim normalizedFolder = If(eaeuFolder, "").Trim()
        Dim normalizedCountry = If(countryCode, "").Trim()

        If isTopLevel AndAlso
           String.Equals(normalizedFolder, "m1", StringComparison.OrdinalIgnoreCase) AndAlso
           normalizedCountry.Length > 0 AndAlso
           Not String.Equals(normalizedCountry, "RC", StringComparison.OrdinalIgnoreCase) Then
            Return DossierSectionRemovalKind.RegionalModule
        End If

        If Not isTopLevel AndAlso equivalentSectionCount > 1 Then
            Return DossierSectionRemovalKind.DuplicateSection
        End If

        Return DossierSectionRemovalKind.None
    End Function

    Public Function HasProtectedDossierFileStatus(
        sequenceInProtectionStatus As String,
        sequenceExProtectionStatus As String) As Boolean

        Return IsProtectedDossierFileStatus(sequenceInProtectionStatus) OrElse
               IsProtectedDossierFileStatus(sequenceExProtectionStatus)
    End Function

    ''' <summary>
    ''' Only integer statuses 1, 2, 3 and 5 are protected, so ' 3 ' is protected. Null, blank or
    ''' non-numeric text is not.
    ''' </summary>
    Public Function IsProtectedDossierFileStatus(value As String) As Boolean
        Dim numericStatus As Integer
        If Not Integer.TryParse(If(value, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, numericStatus) Then
            Return False
        End If

        Return numericStatus = 1 OrElse numericStatus = 2 OrElse numericStatus = 3 OrElse numericStatus = 5
    End Function

    ''' <summary>
    ''' A section of kind None is never removable, even without protected files.
    ''' </summary>
    Public Function CanRemoveDossierSection(
        removalKind As DossierSectionRemovalKind,
        hasProtectedFiles As Boolean) As Boolean

        Return removalKind <> DossierSectionRemovalKind.None AndAlso
               Not hasProtectedFiles
    End Function
End Module
