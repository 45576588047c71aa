' Kinds of PDF link; the default is InternalDocument, not Unknown, which is 4.
Namespace Ectd.Validation
Friend Enum EctdPdfLinkKind
    InternalDocument = 0
    ExternalDocument
    EmbeddedDocument
    JavaScript
    Unknown
    InternalDestination = InternalDocument
End Enum

End Namespace
