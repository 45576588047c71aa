''' <summary>
''' Enums for document template scope, status and import conflict handling; each defaults to its 0
''' member.
''' </summary>
Public Enum DocumentTemplateScope
    Personal = 0
    Project
    Organization
End Enum

Public Enum DocumentTemplateStatus
    Draft = 0
    Approved
    Archived
End Enum

Public Enum TemplateImportConflictMode
    Skip = 0
    Replace
    KeepBoth
End Enum
