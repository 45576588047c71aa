''' <summary>
''' Kinds of write-lock failure; Unknown is 0 and is the default.
''' </summary>
Public Enum ProjectWriteLockFailureKind
    Unknown = 0
    Contention
    AccessDenied
    FileSystemFailure
End Enum
