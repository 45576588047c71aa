Namespace Ectd
''' <summary>
''' The first member of each of these enums is implicitly 0 and is its default.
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
