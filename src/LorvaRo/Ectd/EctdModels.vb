' Severity, leaf operation, leaf source and source layout enums for Ectd data; in each, the first
' member is 0.
Namespace Ectd
Public Enum EctdFindingSeverity
    Information = 0
    Warning
    [Error]
End Enum

Public Enum EctdLeafOperation
    Unknown = 0
    NewDocument
    ReplaceDocument
    DeleteDocument
    AppendDocument
End Enum

Public Enum EctdLeafSource
    IchIndex = 0
    EuRegional
End Enum

Public Enum EctdSourceLayout
    Unknown = 0
    LifecycleRoot
    SplitSequenceRoots
    Empty
    ''' <summary>
    ''' An alias of SplitSequenceRoots, value 2, so both names compare equal.
    ''' </summary>
    SequenceContainer = SplitSequenceRoots
End Enum
End Namespace
