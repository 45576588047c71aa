' Builds and normalizes display names for dossier tree sections. It appends or strips a localized
' "recognition country (XX)" suffix for section M1, and it carries a leading parenthesized
' attribute from a source name over to its translation. For names flagged as ambiguous, it
' substitutes fixed localized titles. The locale is the part of a variant name before its first
' hyphen or underscore, and section codes are compared after trailing dots and spaces are removed
' and letters are uppercased. Every public function treats Nothing as an empty string.
Imports System.Text.RegularExpressions

Public Module DossierTreeSectionNameDisplayPolicy

    ''' <summary>
    ''' Returns the trimmed name unchanged unless the section normalizes to M1, the name and country
    ''' are non-blank and the country is not RC. Any existing country suffix is stripped first so
    ''' that repeated calls replace the suffix rather than stack it. For example, ("M1.", "Regional
    ''' - recognition country (FR)", "de") gives "Regional - страна признания (DE)". The appended
    ''' label here is always the Russian one, whatever the locale.
    ''' </summary>
    Public Function EnsureRegionalModuleCountrySource(sectionCode As String, sourceName As String, countryCode As String) As String
        Dim safeName = If(sourceName, "").Trim()
        Dim safeCountryCode = If(countryCode, "").Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(safeName) OrElse
           Not String.Equals(NormalizeSectionCode(sectionCode), "M1", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(safeCountryCode) OrElse
           String.Equals(safeCountryCode, "RC", StringComparison.OrdinalIgnoreCase) Then
            Return safeName
        End If

        ' StripRegionalModuleCountry only recognizes a two-letter code, so a suffix built from a
        ' longer code will not be removed by a later call.
        Return StripRegionalModuleCountry(safeName) + " - страна признания (" + safeCountryCode + ")"
    End Function

    ''' <summary>
    ''' Copies a leading "(...)" attribute from the source name onto the translation with no space
    ''' between them. For example, source "3.2.P.1 (tablets) Description" with translation
    ''' "Description" gives "(tablets)Description".
    ''' </summary>
    Public Function PreserveLeadingAttributes(sourceName As String, translatedName As String) As String
        Dim safeTranslated = If(translatedName, "").Trim()
        ' A blank translation yields an empty result, never the attribute on its own.
        If String.IsNullOrWhiteSpace(safeTranslated) Then Return safeTranslated

        Dim leadingAttributes = ExtractLeadingAttributes(sourceName)
        If String.IsNullOrWhiteSpace(leadingAttributes) Then Return safeTranslated
        Return leadingAttributes + safeTranslated
    End Function

    ''' <summary>
    ''' For section M1 only, reads a trailing two-letter code in parentheses from the source name
    ''' and appends a label in the variant's locale. Any trailing "(XX)" counts, whether or not a
    ''' label precedes it. For example, a source ending in "(fr)" with variant "de-long" appends " -
    ''' Anerkennungsstaat (FR)".
    ''' </summary>
    Public Function PreserveRegionalModuleCountry(sectionCode As String, sourceName As String, translatedName As String, variantName As String) As String
        Dim safeTranslated = If(translatedName, "").Trim()
        If String.IsNullOrWhiteSpace(safeTranslated) OrElse
           Not String.Equals(NormalizeSectionCode(sectionCode), "M1", StringComparison.OrdinalIgnoreCase) Then
            Return safeTranslated
        End If

        Dim countryMatch = Regex.Match(If(sourceName, ""), "\(\s*([A-Z]{2})\s*\)\s*$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        If Not countryMatch.Success Then Return safeTranslated

        Dim countryCode = countryMatch.Groups(1).Value.ToUpperInvariant()
        Dim countryLabel As String
        ' An empty or unrecognized locale falls through to the English label.
        Select Case GetVariantLocale(variantName)
            Case "ru"
                countryLabel = "страна признания"
            Case "fr"
                countryLabel = "pays de reconnaissance"
            Case "de"
                countryLabel = "Anerkennungsstaat"
            Case "es"
                countryLabel = "país de reconocimiento"
            Case Else
                countryLabel = "recognition country"
        End Select

        Return safeTranslated + " - " + countryLabel + " (" + countryCode + ")"
    End Function

    ''' <summary>
    ''' Only names flagged as ambiguous are changed. A fixed title from the table wins first.
    ''' Without one, a name with no doc code gets a localized "Materials:" prefix, and otherwise the
    ''' trimmed name is returned as is.
    ''' </summary>
    Public Function ResolveDistinctExportName(displayName As String,
                                              sectionCode As String,
                                              docCode As String,
                                              variantName As String,
                                              isAmbiguous As Boolean) As String
        Dim safeName = If(displayName, "").Trim()
        If String.IsNullOrWhiteSpace(safeName) OrElse Not isAmbiguous Then Return safeName

        Dim preferredName = ResolvePreferredAmbiguousName(sectionCode, docCode, variantName)
        If Not String.IsNullOrWhiteSpace(preferredName) Then Return preferredName
        If String.IsNullOrWhiteSpace(docCode) Then Return BuildMaterialsName(safeName, variantName)
        Return safeName
    End Function

    ''' <summary>
    ''' Joins the parts with "|" into a comparison key: the section is normalized, the doc code is
    ''' uppercased and the folder name is lowercased. For example, ("3.2.p.1.", " 13055", "Folder")
    ''' gives "3.2.P.1|13055|folder".
    ''' </summary>
    Public Function BuildRecordIdentity(sectionCode As String, docCode As String, folderName As String) As String
        Return NormalizeSectionCode(sectionCode) + "|" +
               If(docCode, "").Trim().ToUpperInvariant() + "|" +
               If(folderName, "").Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Trims the value and collapses each run of whitespace, including tabs and newlines, into one
    ''' space; letter case is kept.
    ''' </summary>
    Public Function NormalizeDisplayNameKey(value As String) As String
        Return Regex.Replace(If(value, "").Trim(), "\s+", " ")
    End Function

    ''' <summary>
    ''' Removes a trailing " - &lt;label&gt; (XX)" in any of the five label languages,
    ''' case-insensitively and with flexible spacing. For example, "Name - Anerkennungsstaat ( DE )"
    ''' becomes "Name". Text matching the pattern anywhere but the end is left alone.
    ''' </summary>
    Public Function StripRegionalModuleCountry(value As String) As String
        Return Regex.Replace(If(value, "").Trim(),
                             "\s*-\s*(?:страна\s+признания|recognition\s+country|pays\s+de\s+reconnaissance|Anerkennungsstaat|país\s+de\s+reconocimiento)\s*\(\s*[A-Z]{2}\s*\)\s*$",
                             "",
                             RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant).Trim()
    End Function

    ''' <summary>
    ''' Looks up a fixed title by section, sometimes also by doc code or locale. It returns "" when
    ''' no rule matches, which the caller reads as no preferred name. Rules are checked in order and
    ''' the first match returns.
    ''' </summary>
    Private Function ResolvePreferredAmbiguousName(sectionCode As String,
                                                   docCode As String,
                                                   variantName As String) As String
        Dim normalizedSection = NormalizeSectionCode(sectionCode)
        Dim normalizedDoc = If(docCode, "").Trim().ToUpperInvariant()
        Dim locale = GetVariantLocale(variantName)
        ' Underscores are converted first, so both "de-long" and "de_long" select the long German
        ' title.
        Dim useLongTitle = If(variantName, "").Replace("_", "-").EndsWith("-long", StringComparison.OrdinalIgnoreCase)

        If normalizedSection = "1.6.2" AndAlso normalizedDoc = "04004" AndAlso locale = "de" Then
            Return If(useLongTitle, "Herstellungslizenz für Arzneimittel", "Herstellungslizenz")
        End If
        If normalizedSection = "2.3.A.2" Then
            Select Case locale
                Case "ru" : Return "Резюме оценки безопасности посторонних агентов"
                Case "fr" : Return "Résumé de l'évaluation de la sécurité des agents fortuits"
                Case "de" : Return "Zusammenfassung der Sicherheitsbewertung zufälliger Wirkstoffe"
                Case "es" : Return "Resumen de la evaluación de seguridad de agentes adventicios"
                Case Else : Return "Adventitious agents safety assessment summary"
            End Select
        End If
        If normalizedSection = "2.4" AndAlso locale = "es" Then Return "Descripción general no clínica"
        If normalizedSection = "2.5" AndAlso locale = "es" Then Return "Descripción general clínica"
        If normalizedSection = "3.2.P.4.6" Then
            Select Case locale
                Case "ru" : Return "Новые вспомогательные вещества лекарственного препарата"
                Case "fr" : Return "Nouveaux excipients du médicament"
                Case "de" : Return "Neuartige Hilfsstoffe im Arzneimittel"
                Case "es" : Return "Nuevos excipientes del medicamento"
                Case Else : Return "Novel excipients in the medicinal product"
            End Select
        End If
        ' The context string picks the wording variant; each helper treats any context other than
        ' "api" or "product" as solvent.
        If normalizedSection = "3.2.S.2.4" Then Return BuildCriticalStepsName(locale, "api")
        If normalizedSection = "3.2.P.3.4" Then Return BuildCriticalStepsName(locale, "product")
        If normalizedSection = "3.2.A.3.4" AndAlso normalizedDoc = "13055" Then Return BuildCriticalStepsName(locale, "solvent")
        If normalizedSection = "3.2.P.6" Then Return BuildReferenceStandardsName(locale, "product")
        If normalizedSection = "3.2.A.3.6" AndAlso normalizedDoc = "13064" Then Return BuildReferenceStandardsName(locale, "solvent")
        If normalizedSection = "3.2.P.8.2" Then Return BuildStabilityProgrammeName(locale, "product")
        If normalizedSection = "3.2.A.3.9" AndAlso normalizedDoc = "13070" Then Return BuildStabilityProgrammeName(locale, "solvent")
        If normalizedSection = "3.2.P.2.4" Then
            Select Case locale
                Case "ru" : Return "Обоснование системы упаковки лекарственного препарата"
                Case "fr" : Return "Justification du système de fermeture du médicament"
                Case "de" : Return "Begründung des Behältnisverschlusssystems des Fertigarzneimittels"
                Case "es" : Return "Justificación del sistema de cierre del envase del medicamento"
                Case Else : Return "Rationale for the drug product container closure system"
            End Select
        End If
        If normalizedSection = "M5" Then
            Select Case locale
                Case "ru" : Return "Модуль клинических отчетов"
                Case "fr" : Return "Module des rapports d'études cliniques"
                Case "de" : Return "Modul für klinische Studienberichte"
                Case "es" : Return "Módulo de informes de estudios clínicos"
                Case Else : Return "Clinical reports module"
            End Select
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Prefixes the existing name with a localized "Materials" word. Unknown locales get the
    ''' English prefix.
    ''' </summary>
    Private Function BuildMaterialsName(displayName As String, variantName As String) As String
        Select Case GetVariantLocale(variantName)
            Case "ru"
                Return "Материалы: " + displayName
            Case "fr"
                Return "Documents : " + displayName
            Case "de"
                Return "Unterlagen: " + displayName
            Case "es"
                Return "Documentos: " + displayName
            Case Else
                Return "Materials: " + displayName
        End Select
    End Function

    ''' <summary>
    ''' Only fr, de and es have their own wording, so every other locale, ru included, gets the
    ''' English text.
    ''' </summary>
    Private Function BuildCriticalStepsName(localeName As String, contextName As String) As String
        Select Case localeName
            Case "fr"
                Select Case contextName
                    Case "api"
                        Return "Contrôle des étapes critiques lors de la fabrication de la substance active"
                    Case "product"
                        Return "Contrôle des étapes critiques lors de la fabrication du médicament"
                    Case Else
                        Return "Contrôle des étapes critiques lors de la fabrication des solvants"
                End Select
            Case "de"
                Select Case contextName
                    Case "api"
                        Return "Kontrolle kritischer Schritte bei der Wirkstoffherstellung"
                    Case "product"
                        Return "Kontrolle kritischer Schritte bei der Arzneimittelherstellung"
                    Case Else
                        Return "Kontrolle kritischer Schritte bei der Lösungsmittelherstellung"
                End Select
            Case "es"
                Select Case contextName
                    Case "api"
                        Return "Control de etapas críticas en la fabricación de la sustancia activa"
                    Case "product"
                        Return "Control de etapas críticas en la fabricación del medicamento"
                    Case Else
                        Return "Control de etapas críticas en la fabricación de disolventes"
                End Select
            Case Else
                Select Case contextName
                    Case "api"
                        Return "Control of critical steps during active substance manufacture"
                    Case "product"
                        Return "Control of critical steps during medicinal product manufacture"
                    Case Else
                        Return "Control of critical steps during solvent manufacture"
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Any context other than "product" produces the solvent wording.
    ''' </summary>
    Private Function BuildReferenceStandardsName(localeName As String, contextName As String) As String
        Select Case localeName
            Case "fr"
                Return If(contextName = "product", "Étalons et matériaux de référence du médicament", "Étalons et matériaux de référence des solvants")
            Case "de"
                Return If(contextName = "product", "Referenzstandards und Materialien des Arzneimittels", "Referenzstandards und Materialien der Lösungsmittel")
            Case "es"
                Return If(contextName = "product", "Estándares y materiales de referencia del medicamento", "Estándares y materiales de referencia de los disolventes")
            Case Else
                Return If(contextName = "product", "Reference standards and materials for the medicinal product", "Reference standards and materials for solvents")
        End Select
    End Function

    ''' <summary>
    ''' Follows the same locale and context rules as BuildReferenceStandardsName.
    ''' </summary>
    Private Function BuildStabilityProgrammeName(localeName As String, contextName As String) As String
        Select Case localeName
            Case "fr"
                Return If(contextName = "product", "Programme de stabilité post-autorisation du médicament", "Programme de stabilité post-autorisation des solvants")
            Case "de"
                Return If(contextName = "product", "Stabilitätsprogramm nach der Zulassung für das Arzneimittel", "Stabilitätsprogramm nach der Zulassung für Lösungsmittel")
            Case "es"
                Return If(contextName = "product", "Programa de estabilidad postautorización del medicamento", "Programa de estabilidad postautorización de los disolventes")
            Case Else
                Return If(contextName = "product", "Post-authorisation stability programme for the medicinal product", "Post-authorisation stability programme for solvents")
        End Select
    End Function

    ''' <summary>
    ''' Skips a section-code prefix such as "M2" or "3.2.S.1", then returns a parenthesized group
    ''' only if it starts the remaining text; otherwise it returns "".
    ''' </summary>
    Private Function ExtractLeadingAttributes(value As String) As String
        Dim safeValue = If(value, "").Trim()
        If String.IsNullOrWhiteSpace(safeValue) Then Return ""

        Dim sectionMatch = Regex.Match(safeValue,
                                       "^(?:M\d+|(?:\d+\.)+\d*[A-Z]?(?:\.\d+)*\.?)(?:\s*-\s*|\s+)",
                                       RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        ' The prefix must be followed by a dash or whitespace. For example, "3.2.P.1(x)" is not
        ' stripped, so no bracket is found at the start and the result is "".
        If sectionMatch.Success Then safeValue = safeValue.Substring(sectionMatch.Length).Trim()

        ' The group ends at the first ")", so nested parentheses are cut short.
        Dim leadingBracket = Regex.Match(safeValue, "^\([^)]*\)")
        Return If(leadingBracket.Success, leadingBracket.Value, "")
    End Function

    ''' <summary>
    ''' "de-DE" and "de_long" both give "de". A value with no separator, such as "en", or one
    ''' starting with a hyphen gives "", which every caller treats as English.
    ''' </summary>
    Private Function GetVariantLocale(variantName As String) As String
        Dim safeValue = If(variantName, "").Trim().Replace("_", "-").ToLowerInvariant()
        Dim separator = safeValue.IndexOf("-"c)
        Return If(separator > 0, safeValue.Substring(0, separator), "")
    End Function

    ''' <summary>
    ''' Removes every space, not only outer ones. For example, "3.2. P. 4.6." becomes "3.2.P.4.6".
    ''' Tabs are not removed.
    ''' </summary>
    Private Function NormalizeSectionCode(value As String) As String
        Return TrimSectionCode(value).Replace(" ", "").ToUpperInvariant()
    End Function

    Private Function TrimSectionCode(value As String) As String
        Dim result = If(value, "").Trim()
        ' Removes all trailing dots, so "M1.." becomes "M1". Outer whitespace is trimmed
        ' beforehand, so "M1. " also ends as "M1".
        Do While result.EndsWith(".", StringComparison.Ordinal)
            result = result.Substring(0, result.Length - 1)
        Loop
        Return result
    End Function

End Module
