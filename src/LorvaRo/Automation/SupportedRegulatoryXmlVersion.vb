Namespace Automation
''' <summary>
''' The R.022 XML versions the package inspection reads; each value is a RegulatoryXmlSchemaCatalog
''' schema index.
''' </summary>
Friend Enum SupportedRegulatoryXmlVersion
    V1_0 = RegulatoryXmlSchemaCatalog.Version100Index
    V1_1 = RegulatoryXmlSchemaCatalog.Version110Index
End Enum
End Namespace
