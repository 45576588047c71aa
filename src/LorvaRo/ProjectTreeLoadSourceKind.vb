''' <summary>
''' Friend source of a loaded tree; Database is an alias of ProjectDatabase, value 0.
''' </summary>
Friend Enum ProjectTreeLoadSourceKind
    ProjectDatabase = 0
    LegacyDataXml
    LegacyTreeXml
    Database = ProjectDatabase
End Enum
