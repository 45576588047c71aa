' Holds the settings, the single findings and the summary outcome of an eCTD project integrity
' check. Both finding and result turn null strings into empty ones. The result takes a fixed copy
' of its findings when it is built. Its validity is worked out from those findings each time it is
' read, not stored.
Namespace Ectd

    Public NotInheritable Class EctdProjectIntegrityOptions

        Public Property VerifySha256 As Boolean = True

    End Class

    ''' <summary>
    ''' A single finding produced by the integrity checker.
    ''' </summary>
    Public NotInheritable Class EctdProjectIntegrityFinding

        ''' <summary>
        ''' A null code, message or path becomes an empty string, so readers need no null checks.
        ''' Leaving out relativePath gives an empty path for a finding that is not tied to one file.
        ''' </summary>
        Public Sub New(severity As EctdFindingSeverity, code As String, message As String, Optional relativePath As String = Nothing)
            Me.Severity = severity
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.RelativePath = If(relativePath, String.Empty)
        End Sub

        Public ReadOnly Property Severity As EctdFindingSeverity
        Public ReadOnly Property Code As String
        Public ReadOnly Property Message As String
        Public ReadOnly Property RelativePath As String

    End Class

    Public NotInheritable Class EctdProjectIntegrityResult

        ''' <summary>
        ''' Friend, so only code in the same assembly can build a result. A null findings argument
        ''' gives an empty list.
        ''' </summary>
        Friend Sub New(projectFolder As String,
                       importId As String,
                       sha256Verified As Boolean,
                       expectedFileCount As Integer,
                       actualFileCount As Integer,
                       verifiedFileCount As Integer,
                       verifiedTotalBytes As Long,
                       findings As IEnumerable(Of EctdProjectIntegrityFinding),
                       Optional sourceStoredRelativePath As String = Nothing)
            Me.ProjectFolder = If(projectFolder, String.Empty)
            Me.ImportId = If(importId, String.Empty)
            Me.SourceStoredRelativePath = If(sourceStoredRelativePath, String.Empty)
            Me.Sha256Verified = sha256Verified
            Me.ExpectedFileCount = expectedFileCount
            Me.ActualFileCount = actualFileCount
            Me.VerifiedFileCount = verifiedFileCount
            Me.VerifiedTotalBytes = verifiedTotalBytes
            ' The sequence is copied into a new list once, so later changes to the caller's
            ' collection don't show up in Findings.
            Me.Findings = New List(Of EctdProjectIntegrityFinding)(If(findings, Array.Empty(Of EctdProjectIntegrityFinding)())).AsReadOnly()
        End Sub

        Public ReadOnly Property ProjectFolder As String
        Public ReadOnly Property ImportId As String
        Public ReadOnly Property SourceStoredRelativePath As String
        Public ReadOnly Property Sha256Verified As Boolean
        Public ReadOnly Property ExpectedFileCount As Integer
        Public ReadOnly Property ActualFileCount As Integer
        Public ReadOnly Property VerifiedFileCount As Integer
        Public ReadOnly Property VerifiedTotalBytes As Long
        Public ReadOnly Property Findings As IReadOnlyList(Of EctdProjectIntegrityFinding)

        Public ReadOnly Property IsValid As Boolean
            Get
                ' Only findings with Error severity make the result invalid; any other severity
                ' still passes, and an empty list counts as valid.
                Return Findings.All(Function(item) item.Severity <> EctdFindingSeverity.Error)
            End Get
        End Property

    End Class

End Namespace
