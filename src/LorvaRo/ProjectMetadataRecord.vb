''' <summary>
''' Carries project metadata as a plain mutable record. String properties start as empty strings
''' rather than Nothing, except DossierStandard, which starts as "eaeu-r022". CreateDate and
''' MedicineTypeNx keep their type defaults until assigned. The IDE1006 naming-rule warning is
''' switched off around the whole property block.
''' </summary>
Public NotInheritable Class ProjectMetadataRecord
#Disable Warning IDE1006
    Public Property ProjectGuid As String = String.Empty
    Public Property DossierStandard As String = "eaeu-r022"
    Public Property StandardVersion As String = String.Empty
    Public Property Region As String = String.Empty
    Public Property RegionalModuleVersion As String = String.Empty
    Public Property RegulatoryProfileVersion As String = String.Empty
    Public Property CreateDate As Date
    Public Property RegistrationKindCode As String = String.Empty

    Public Property SaveType As String = String.Empty
    Public Property TemplateVersion As String = String.Empty
    Public Property MedicineTypeNx As Integer
    Public Property ProductName As String = String.Empty
    Public Property InternationalNonproprietaryName As String = String.Empty
    Public Property Dosage As String = String.Empty
    Public Property DosageForm As String = String.Empty
    Public Property MarketingAuthorizationHolder As String = String.Empty
    Public Property LastRequestGuid As String = String.Empty
    Public Property RcCountryCode2 As String = String.Empty

#Enable Warning IDE1006

End Class
