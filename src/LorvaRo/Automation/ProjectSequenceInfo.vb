' One entry in a project's sequence list, with country, application type, status, dates and an
' export flag.
Namespace Automation
''' <summary>Единица списка последовательностей проекта.</summary>
Public NotInheritable Class ProjectSequenceInfo
    Public Property SequenceNumber As Integer
    Public Property CountryCode As String = String.Empty
    Public Property EffectiveCountryCode As String = String.Empty
    ''' <summary>
    ''' Nullable like Approved and ProtectionType, so absent values serialize as null, not zero or
    ''' false.
    ''' </summary>
    Public Property ApplicationTypeCode As Integer?
    Public Property ApplicationType As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property Approved As Boolean?
    Public Property ProtectionType As Integer?
    Public Property SequenceStatus As String = String.Empty
    ''' <summary>
    ''' Dates are stored as strings, not DateTime, so no format is enforced here.
    ''' </summary>
    Public Property SubmissionDate As String = String.Empty
    Public Property DecisionDate As String = String.Empty
    Public Property HasExportData As Boolean
End Class

End Namespace
