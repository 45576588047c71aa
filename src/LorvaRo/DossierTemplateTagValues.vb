''' <summary>
''' Carries string values for a set of dossier fields, each starting as empty so an unset field
''' reads as blank rather than null. Beside it, an immutable record holds row counts from two
''' snapshots of a tree and a suspicion flag. The counts cover all rows, file rows and inactive
''' rows. Nothing in this code computes or checks these values; callers fill them in and read them
''' back.
''' </summary>
Public Class DossierTemplateTagValues
    Public Property ProjectGuid As String = String.Empty
    Public Property EDocRefId As String = String.Empty
    Public Property CreationDate As String = String.Empty
    Public Property RegistrationKindCode As String = String.Empty
    Public Property RegistrationKindName As String = String.Empty
    Public Property MedicineType As String = String.Empty
    Public Property ProductName As String = String.Empty
    Public Property InternationalNonproprietaryName As String = String.Empty
    Public Property Dosage As String = String.Empty
    Public Property DosageForm As String = String.Empty
    Public Property MarketingAuthorizationHolder As String = String.Empty
    Public Property RecognitionCountry As String = String.Empty
    Public Property RecognitionCountryName As String = String.Empty
    Public Property DocNum As String = String.Empty
    Public Property DocName As String = String.Empty
    Public Property CurrentDate As String = String.Empty
    Public Property SequenceNumber As String = String.Empty
    Public Property Version As String = String.Empty
    Public Property Text As String = String.Empty
End Class

''' <summary>
''' Every value is fixed once by the constructor and exposed through read-only properties, so an
''' instance cannot change after it is built.
''' </summary>
Public NotInheritable Class DossierTreeReductionAnalysis
    ''' <summary>
    ''' The eight arguments are stored as given, with no range checks. Consistency between them is
    ''' not enforced here: for example, missing counts not exceeding previous counts, or
    ''' IsSuspicious agreeing with the numbers.
    ''' </summary>
    Public Sub New(previousRowCount As Integer,
                   currentRowCount As Integer,
                   missingRowCount As Integer,
                   previousFileRowCount As Integer,
                   missingFileRowCount As Integer,
                   previousInactiveRowCount As Integer,
                   missingInactiveRowCount As Integer,
                   isSuspicious As Boolean)
        Me.PreviousRowCount = previousRowCount
        Me.CurrentRowCount = currentRowCount
        Me.MissingRowCount = missingRowCount
        Me.PreviousFileRowCount = previousFileRowCount
        Me.MissingFileRowCount = missingFileRowCount
        Me.PreviousInactiveRowCount = previousInactiveRowCount
        Me.MissingInactiveRowCount = missingInactiveRowCount
        Me.IsSuspicious = isSuspicious
    End Sub

    Public ReadOnly Property PreviousRowCount As Integer
    Public ReadOnly Property CurrentRowCount As Integer
    Public ReadOnly Property MissingRowCount As Integer
    Public ReadOnly Property PreviousFileRowCount As Integer
    Public ReadOnly Property MissingFileRowCount As Integer
    Public ReadOnly Property PreviousInactiveRowCount As Integer
    Public ReadOnly Property MissingInactiveRowCount As Integer
    ''' <summary>
    ''' The flag is taken from the caller as is and is not derived from the counts above.
    ''' </summary>
    Public ReadOnly Property IsSuspicious As Boolean
End Class
