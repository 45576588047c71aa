' Asks to save Module 1 metadata for a sequence, carrying the sequence and draft revisions the
' caller expects.
Namespace Ectd
    Public NotInheritable Class EctdEuModule1DraftSaveRequest
        Public Property SequenceId As String = String.Empty
        Public Property ExpectedSequenceRevision As Long
        Public Property ExpectedRevision As Long
        Public Property Metadata As EctdEuModule1Metadata
    End Class
End Namespace
