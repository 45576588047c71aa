''' <summary>
''' Settable record of one sequence's values; both strings default to empty, while the two Date?
''' properties stay Nothing until assigned, which keeps an unset date apart from any real date.
''' </summary>
Friend NotInheritable Class ProjectSequenceSaveRecord
    Public Property SequenceNx As Guid
    Public Property SequenceNum As Integer
    Public Property SequenceCountryCode As String = ""
    Public Property SequenceProtectTypeNx As Integer
    Public Property SequenceDescr As String = ""
    Public Property SeqNumResDate As Date?
    Public Property SeqIsApproved As Boolean
    Public Property SeqApplTypeNx As Integer
    Public Property SeqApplDate As Date?
End Class
