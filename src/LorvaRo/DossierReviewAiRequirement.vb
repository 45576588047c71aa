''' <summary>
''' One requirement as the AI answers it, element of DossierReviewAiEnvelope.Requirements. Same
''' fields as DossierReviewRequirement, with the AI-side evidence type; Status is a free string.
''' </summary>
Friend Class DossierReviewAiRequirement
    Public Property RequirementId As String = ""
    Public Property Text As String = ""
    Public Property Status As String = ""
    Public Property AnswerSummary As String = ""
    Public Property MissingMaterials As String = ""
    Public Property Evidence As List(Of DossierReviewAiEvidence) = New List(Of DossierReviewAiEvidence)
End Class
