' Property card of a project draft, covering identity, dossier standard and regulatory versions,
' registration and medicine kind, and product details.
Namespace Automation
''' <summary>Карточка свойств project draft.</summary>
Public NotInheritable Class ProjectPropertiesInfo
    Public Property ProjectGuid As String = String.Empty
    ''' <summary>
    ''' Defaults to the eaeu-r022 standard identifier when nothing else is assigned.
    ''' </summary>
    Public Property DossierStandard As String = "eaeu-r022"
    Public Property StandardVersion As String = String.Empty
    Public Property Region As String = String.Empty
    Public Property RegionalModuleVersion As String = String.Empty
    Public Property RegulatoryProfileVersion As String = String.Empty
    ''' <summary>
    ''' Nullable, so it stays null when no creation time is known.
    ''' </summary>
    Public Property CreatedAt As DateTime?
    Public Property RegistrationKindCode As String = String.Empty
    Public Property RegistrationKind As String = String.Empty
    Public Property TemplateVersion As String = String.Empty
    ''' <summary>
    ''' Plain Integer, so an unset value is 0 rather than null, and MedicineType is held as a
    ''' separate string.
    ''' </summary>
    Public Property MedicineTypeCode As Integer
    Public Property MedicineType As String = String.Empty
    Public Property ProductName As String = String.Empty
    Public Property InternationalNonproprietaryName As String = String.Empty
    Public Property Dosage As String = String.Empty
    Public Property DosageForm As String = String.Empty
    Public Property MarketingAuthorizationHolder As String = String.Empty
    Public Property ReferentCountryCode As String = String.Empty
End Class

End Namespace
