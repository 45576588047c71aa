' Plain data classes describing EU Module 1 metadata: a root holding submission envelopes and leaf
' placements, with each placement carrying node extensions. On a freshly constructed instance
' every string property is empty and every list is empty but present. Preflight compares each
' envelope's SubmissionType and SubmissionUnitType with the sequence's values.
Namespace Ectd
    Public NotInheritable Class EctdEuModule1Metadata
        ''' <summary>
        ''' A new instance starts at schema version 1 and DTD version "3.1" unless these are
        ''' overwritten.
        ''' </summary>
        Public Property SchemaVersion As Integer = 1
        Public Property DtdVersion As String = "3.1"
        Public Property Envelopes As New List(Of EctdEuModule1Envelope)()
        Public Property Placements As New List(Of EctdEuModule1LeafPlacement)()
    End Class

    Public NotInheritable Class EctdEuModule1LeafPlacement
        Public Property SectionCode As String = String.Empty
        Public Property CountryCode As String = String.Empty
        Public Property LanguageCode As String = String.Empty
        Public Property DocumentTypeCode As String = String.Empty
        Public Property NodeExtensions As New List(Of EctdEuModule1NodeExtension)()
        Public Property DocumentPath As String = String.Empty
        Public Property LeafXmlLanguage As String = String.Empty
        Public Property ApplicationVersion As String = String.Empty
        Public Property DocumentVersion As String = String.Empty
        Public Property FontLibrary As String = String.Empty
        Public Property Keywords As String = String.Empty
        Public Property LeafRecordId As String = String.Empty
        ''' <summary>
        ''' Has no initializer, so it is 0 until set, unlike the string fields beside it.
        ''' </summary>
        Public Property ExpectedLeafRevision As Long
    End Class

    Public NotInheritable Class EctdEuModule1NodeExtension
        Public Property Key As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property XmlId As String = String.Empty
        Public Property XmlLanguage As String = String.Empty
    End Class

    Public NotInheritable Class EctdEuModule1Envelope
        Public Property CountryCode As String = String.Empty
        Public Property ApplicationIdentifier As String = String.Empty
        Public Property SubmissionType As String = String.Empty
        Public Property SubmissionMode As String = String.Empty
        Public Property SubmissionNumber As String = String.Empty
        ''' <summary>
        ''' Multi-valued fields are lists created empty, so callers can add items without creating
        ''' the list first.
        ''' </summary>
        Public Property ProcedureTrackingNumbers As New List(Of String)()
        Public Property SubmissionUnitType As String = String.Empty
        Public Property Applicant As String = String.Empty
        Public Property AgencyCode As String = String.Empty
        Public Property ProcedureType As String = String.Empty
        Public Property InventedNames As New List(Of String)()
        Public Property InnNames As New List(Of String)()
        Public Property RelatedSequences As New List(Of String)()
        Public Property SubmissionDescription As String = String.Empty
    End Class
End Namespace
