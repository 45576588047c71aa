''' <summary>
''' Where session metadata came from; Database is 0 and is the default.
''' </summary>
Public Enum ProjectSessionMetadataSource
    Database = 0
    LegacyXml
    NewProject
End Enum
