Namespace Ectd
''' <summary>
''' Folder is implicitly 0 in each of these enums and is their default.
''' </summary>
Public Enum EctdReviewExportKind
    LinkedHtml
    DossierFolder
End Enum

Public Enum EctdSequencePackageOutputMode
    Folder
    Zip
End Enum

End Namespace
