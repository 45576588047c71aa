''' <summary>
''' Enums for content output: action, format, layout, section naming and summary edit kind. First
''' members are 0, for example AddToDossier and Docx.
''' </summary>
Public Enum DossierContentOutputAction
    AddToDossier
    OpenFile
    SaveToFolder
End Enum

Public Enum DossierContentOutputFormat
    Docx
    Pdf
    Xlsx
    Html
End Enum

Public Enum DossierContentLayoutMode
    Classic
    Tree
    Register
    CompactTree
    ChangesRegister
    TechnicalRegister
End Enum

Public Enum DossierContentSectionNameMode
    DossierTreeFull
    ExportShortRu
    ExportShortEn
End Enum

Public Enum DossierSummaryEditableOperationKind
    None = 0
    NewFile
    Replacement
    Exclusion
End Enum
