''' <summary>
''' Sequence status values: Draft 0, Eval 1, Rejected 2, Approved 3.
''' </summary>
Public Enum EctdSequenceStatus
    Draft = 0
    Eval
    Rejected
    Approved
End Enum
