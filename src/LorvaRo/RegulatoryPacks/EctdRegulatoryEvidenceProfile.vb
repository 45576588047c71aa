' Holds the three parts of a loaded eCTD evidence profile (definition, source catalog and evidence
' catalog) plus a directory string that defaults to empty.
Imports LorvaRo.RegulatoryPacks

Namespace RegulatoryPacks

    Public NotInheritable Class EctdRegulatoryEvidenceProfile
        Public Property Profile As EctdRegulatoryProfileDefinition
        Public Property Sources As EctdRegulatorySourceCatalog
        Public Property Evidence As EctdRegulatoryEvidenceCatalog
        Public Property ProfileDirectory As String = String.Empty
    End Class
End Namespace
