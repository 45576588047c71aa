''' <summary>
''' Holds a dossier node's id, an attribute kind and several name or text values as settable
''' strings; every property starts as an empty string rather than Nothing, and the class cannot be
''' inherited.
''' </summary>
Public NotInheritable Class DossierNodeAttributesRecord

    Public Property NodeId As String = String.Empty

    Public Property AttributeKind As String = String.Empty

    Public Property ActiveSubstanceName As String = String.Empty

    Public Property ManufacturerName As String = String.Empty

    Public Property AuxiliarySubstanceName As String = String.Empty

    Public Property DrugProductName As String = String.Empty

    Public Property IndicationText As String = String.Empty

    Public Property CustomAttributeText As String = String.Empty

End Class
