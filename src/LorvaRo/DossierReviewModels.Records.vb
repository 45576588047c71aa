' Plain data records for a dossier review, used to carry reviewed documents, requirements,
' findings with their decisions, supporting evidence, audit entries and token/cost usage. String
' properties start as empty strings, not Nothing, and several start at fixed status values.
' Requirements and findings each hold their own evidence list, and each finding holds its own
' decision object. The JsonIgnore attribute from System.Text.Json keeps the local file paths out
' of serialized output.
Imports System.Text.Json.Serialization

Public Class DossierReviewDocument
    Public Property DocumentId As String = ""
    Public Property NodeId As String = ""
    Public Property RealNodeId As String = ""
    Public Property FileName As String = ""
    Public Property DossierPath As String = ""
    Public Property SectionNumber As String = ""
    Public Property DocumentCode As String = ""
    Public Property SequenceIn As String = ""
    Public Property SequenceOut As String = ""
    Public Property LifecycleOperation As String = ""
    Public Property StatusSystemCode As String = ""
    Public Property StatusBadge As String = ""
    Public Property FileHash As String = ""
    Public Property Extension As String = ""
    Public Property ExistsOnDisk As Boolean
    ''' <summary>
    ''' A document starts out included, so it counts as included unless code sets this to False.
    ''' </summary>
    Public Property Included As Boolean = True
    Public Property Searchable As Boolean
    Public Property TextSourceKind As String = ""
    Public Property TextLineCount As Integer
    Public Property TextCharacterCount As Long
    ''' <summary>
    ''' The score starts at -1, with the default label below, so an unset score stays distinct from
    ''' a real score of 0.
    ''' </summary>
    Public Property RecognitionQualityScore As Integer = -1
    Public Property RecognitionQualityLabel As String = "Не оценено"
    Public Property TechnicalState As String = ""
    Public Property SkipReason As String = ""
    Public Property AnalysisState As String = "not-started"
    Public Property AnalysisMessage As String = ""
    Public Property ImageIndex As Integer
    ''' <summary>
    ''' This path and the next two are skipped by System.Text.Json, so they are never written out;
    ''' after deserializing they keep their "" defaults.
    ''' </summary>
    <JsonIgnore>
    Public Property SourcePath As String = ""
    <JsonIgnore>
    Public Property SearchablePath As String = ""
    <JsonIgnore>
    Public Property DoclingJsonPath As String = ""
End Class

Public Class DossierReviewEvidence
    Public Property EvidenceId As String = ""
    Public Property NodeId As String = ""
    Public Property FileName As String = ""
    Public Property DossierPath As String = ""
    Public Property FileHash As String = ""
    Public Property PageNumber As Integer
    Public Property LineNumber As Integer
    Public Property ColumnNumber As Integer
    Public Property Quote As String = ""
    Public Property LocationLabel As String = ""
    Public Property BoundingBoxJson As String = ""
    Public Property SourceKind As String = ""
    Public Property IsVerified As Boolean
    Public Property VerificationMessage As String = ""
End Class

Public Class DossierReviewRequirement
    Public Property RequirementId As String = ""
    Public Property Text As String = ""
    ''' <summary>
    ''' A requirement's status stays at this value until something sets another one.
    ''' </summary>
    Public Property Status As String = "impossible-to-check"
    Public Property AnswerSummary As String = ""
    Public Property MissingMaterials As String = ""
    ''' <summary>
    ''' Because of As New, each requirement gets its own empty list, so evidence can be added
    ''' without a null check.
    ''' </summary>
    Public Property Evidence As New List(Of DossierReviewEvidence)
End Class

Public Class DossierReviewFindingDecision
    ''' <summary>
    ''' Each decision starts in the "new" state with an empty comment and timestamp.
    ''' </summary>
    Public Property State As String = "new"
    Public Property Comment As String = ""
    Public Property UpdatedUtc As String = ""
End Class

Public Class DossierReviewFinding
    Public Property FindingId As String = ""
    Public Property CheckId As String = ""
    Public Property CheckVersion As String = ""
    Public Property Detector As String = "ai"
    Public Property Severity As String = "information"
    Public Property ObjectName As String = ""
    Public Property Description As String = ""
    Public Property Recommendation As String = ""
    Public Property TechnicalState As String = ""
    Public Property Confidence As String = "medium"
    Public Property FirstSeenUtc As String = ""
    Public Property LastSeenUtc As String = ""
    ''' <summary>
    ''' Each finding gets its own evidence list and decision, so changing one finding never changes
    ''' another.
    ''' </summary>
    Public Property Evidence As New List(Of DossierReviewEvidence)
    Public Property Decision As New DossierReviewFindingDecision
End Class

Public Class DossierReviewAuditEntry
    Public Property TimestampUtc As String = ""
    Public Property Action As String = ""
    Public Property Details As String = ""
End Class

Public Class DossierReviewUsage
    Public Property PromptTokens As Integer
    Public Property CompletionTokens As Integer
    Public Property TotalTokens As Integer
    Public Property ToolCalls As Integer
    Public Property ToolRounds As Integer
    ''' <summary>
    ''' The cost is a Decimal, which keeps summed amounts free of binary floating-point rounding.
    ''' </summary>
    Public Property CostUsd As Decimal
End Class
