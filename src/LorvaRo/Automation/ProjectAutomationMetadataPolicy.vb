' Turns a project-creation request into a validated metadata record and turns a stored record back
' into a properties view with readable names. BuildMetadata runs each raw field through the parse
' and normalize helpers and throws ArgumentException at the first invalid value. ToInfo goes the
' other way and uses GetRegistrationKindName and GetMedicineTypeName to turn the stored codes back
' into names. Every member is Shared, and the class keeps no state beyond one constant.
Imports System.Text.RegularExpressions

Namespace Automation
''' <summary>
''' Converts raw automation input into canonical project properties.
''' </summary>
Public NotInheritable Class ProjectAutomationMetadataPolicy
    ''' <summary>
    ''' The message in NormalizeText also hard-codes 250, so changing this limit means changing that
    ''' text too.
    ''' </summary>
    Private Const MaximumTextLength As Integer = 250

    ''' <summary>
    ''' The private constructor stops instances from being created, so callers use only the Shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function BuildMetadata(
            request As CreateProjectRequest,
            projectGuid As String,
            templateVersion As String) As ProjectMetadataRecord
        ' Only the request is checked for null; projectGuid and templateVersion are stored exactly
        ' as passed.
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        ' Initializers run in order, so the first invalid field throws and no record is returned.
        ' CreateDate is local time, SaveType and LastRequestGuid are fixed, and the regulatory
        ' profile fields are not assigned here.
        Return New ProjectMetadataRecord With {
            .ProjectGuid = projectGuid,
            .CreateDate = DateTime.Now,
            .RegistrationKindCode = ParseRegistrationKind(request.RegistrationKind),
            .SaveType = "numericpart",
            .TemplateVersion = templateVersion,
            .MedicineTypeNx = ParseMedicineType(request.MedicineType),
            .ProductName = NormalizeText(request.ProductName, "product name"),
            .InternationalNonproprietaryName = NormalizeText(
                request.InternationalNonproprietaryName,
                "international nonproprietary name"),
            .Dosage = NormalizeText(request.Dosage, "dosage"),
            .DosageForm = NormalizeText(request.DosageForm, "dosage form"),
            .MarketingAuthorizationHolder = NormalizeText(
                request.MarketingAuthorizationHolder,
                "marketing authorization holder"),
            .LastRequestGuid = String.Empty,
            .RcCountryCode2 = NormalizeCountryCode(request.ReferentCountryCode)
        }
    End Function

    ''' <summary>
    ''' A null record yields a null result rather than an exception.
    ''' </summary>
    Public Shared Function ToInfo(metadata As ProjectMetadataRecord) As ProjectPropertiesInfo
        If metadata Is Nothing Then
            Return Nothing
        End If

        ' CreatedAt becomes Nothing when CreateDate equals its default value, so an unset date is
        ' not shown as a real timestamp.
        Dim info As New ProjectPropertiesInfo With {
            .ProjectGuid = metadata.ProjectGuid,
            .DossierStandard = ProjectRegulatoryProfile.NormalizeDossierStandard(
                metadata.DossierStandard),
            .StandardVersion = ProjectRegulatoryProfile.NormalizeVersion(
                metadata.StandardVersion),
            .Region = ProjectRegulatoryProfile.NormalizeIdentifier(metadata.Region),
            .RegionalModuleVersion = ProjectRegulatoryProfile.NormalizeVersion(
                metadata.RegionalModuleVersion),
            .RegulatoryProfileVersion = ProjectRegulatoryProfile.NormalizeVersion(
                metadata.RegulatoryProfileVersion),
            .CreatedAt = If(
                metadata.CreateDate <> Nothing,
                CType(metadata.CreateDate, Date?),
                Nothing)
        }
        info.RegistrationKindCode = metadata.RegistrationKindCode
        info.RegistrationKind = GetRegistrationKindName(metadata.RegistrationKindCode)
        info.TemplateVersion = metadata.TemplateVersion
        info.MedicineTypeCode = metadata.MedicineTypeNx
        info.MedicineType = GetMedicineTypeName(metadata.MedicineTypeNx)
        info.ProductName = metadata.ProductName
        info.InternationalNonproprietaryName = metadata.InternationalNonproprietaryName
        info.Dosage = metadata.Dosage
        info.DosageForm = metadata.DosageForm
        info.MarketingAuthorizationHolder = metadata.MarketingAuthorizationHolder
        ' The country code is trimmed and upper-cased again, and null becomes empty, so records
        ' that did not pass through BuildMetadata still come out in the same form.
        info.ReferentCountryCode = (If(metadata.RcCountryCode2, String.Empty)).Trim.ToUpperInvariant
        Return info
    End Function

    ''' <summary>
    ''' Matching is trimmed and case-insensitive, and null or blank input defaults to "01". For
    ''' example, " DCP " becomes "dcp" and returns "02".
    ''' </summary>
    Public Shared Function ParseRegistrationKind(value As String) As String
        Select Case (If(value, String.Empty)).Trim.ToLowerInvariant
            Case "", "01", "mutual-recognition", "mutual_recognition", "mrp"
                Return "01"
            Case "02", "decentralized", "decentralised", "dcp"
                Return "02"
            Case Else
                Throw New ArgumentException(
                    "Registration kind must be mutual-recognition (01) or decentralized (02).")
        End Select
    End Function

    ''' <summary>
    ''' Numeric input wins over names. "7" returns 7, while "12" and "-1" parse as integers but
    ''' throw the range error. "Herbal" falls through to the name match and returns 7.
    ''' </summary>
    Public Shared Function ParseMedicineType(value As String) As Integer
        Dim normalized = (If(value, String.Empty)).Trim.ToLowerInvariant
        If normalized = String.Empty Then
            Return 0
        End If

        Dim number As Integer
        If Integer.TryParse(normalized, number) Then
            If number < 0 OrElse number > 9 Then
                Throw New ArgumentException("Medicine type code must be between 0 and 9.")
            End If

            Return number
        End If

        Select Case normalized
            Case "original" : Return 0
            Case "generic" : Return 1
            Case "hybrid" : Return 2
            Case "biosimilar" : Return 3
            ' All three aliases map to 4, which GetMedicineTypeName reads back as "vaccines", so
            ' an input of "sera" comes back as "vaccines".
            Case "vaccine", "vaccines", "sera" : Return 4
            Case "homeopathic" : Return 5
            Case "homeopathic-simplified" : Return 6
            Case "herbal" : Return 7
            Case "herbal-simplified" : Return 8
            Case "well-established" : Return 9
            Case Else
                Throw New ArgumentException(
                    "Unknown medicine type: " & value)
        End Select
    End Function

    ''' <summary>
    ''' This is the reverse of ParseRegistrationKind, but it returns "unknown" for unmatched codes
    ''' instead of throwing.
    ''' </summary>
    Public Shared Function GetRegistrationKindName(code As String) As String
        Select Case (If(code, String.Empty)).Trim
            Case "01" : Return "mutual-recognition"
            Case "02" : Return "decentralized"
            Case Else : Return "unknown"
        End Select
    End Function

    Public Shared Function GetMedicineTypeName(code As Integer) As String
        ' Each name's array index is its code, so this order must match the numbers returned in
        ' ParseMedicineType.
        Dim names() As String = {
            "original",
            "generic",
            "hybrid",
            "biosimilar",
            "vaccines",
            "homeopathic",
            "homeopathic-simplified",
            "herbal",
            "herbal-simplified",
            "well-established"
        }

        ' Out-of-range codes such as 10 or -1 return "unknown" instead of raising an index error.
        If code < 0 OrElse code >= names.Length Then
            Return "unknown"
        End If
        Return names(code)
    End Function

    ''' <summary>
    ''' Null becomes empty, and the length is checked after trimming, so 250 characters with
    ''' surrounding spaces still pass. The character check message names the offending characters.
    ''' </summary>
    Private Shared Function NormalizeText(value As String, fieldName As String) As String
        Dim normalized = (If(value, String.Empty)).Trim
        If normalized.Length > MaximumTextLength Then
            Throw New ArgumentException(fieldName & " must not exceed 250 characters.")
        End If

        If DossierPropertiesInputPolicy.ContainsDisallowedCharacters(normalized) Then
            Throw New ArgumentException(
                fieldName &
                " contains unsupported characters: " &
                DossierPropertiesInputPolicy.GetDisallowedCharacters(normalized))
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' A blank code is allowed and stored as empty. Otherwise it must be exactly two letters A–Z
    ''' after upper-casing, so " de " becomes "DE" and "D1" throws.
    ''' </summary>
    Private Shared Function NormalizeCountryCode(value As String) As String
        Dim normalized = (If(value, String.Empty)).Trim.ToUpperInvariant
        If normalized = String.Empty Then
            Return String.Empty
        End If

        If Not Regex.IsMatch(normalized, "^[A-Z]{2}$", RegexOptions.CultureInvariant) Then
            Throw New ArgumentException(
                "Referent country code must contain two Latin letters.")
        End If

        Return normalized
    End Function
End Class
End Namespace
