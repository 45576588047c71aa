''' <summary>
''' Carries index-based data for matching XML rows to project candidates. A proposal scores one row
''' and candidate pair, and an assignment records a chosen pair. The result gathers assignments and
''' the ambiguous row and candidate indexes in collections created empty and filled in place.
''' </summary>
Public NotInheritable Class BackValidationMatchProposal

	''' <summary>
	''' Omitted arguments give the Active group and the SectionAndAttributes scope.
	''' </summary>
	Public Sub New(xmlRowIndex As Integer, projectCandidateIndex As Integer, score As Integer, Optional candidateGroup As BackValidationCandidateGroup = BackValidationCandidateGroup.Active, Optional matchScope As BackValidationMatchScope = BackValidationMatchScope.SectionAndAttributes)
		_XmlRowIndex = xmlRowIndex
		_ProjectCandidateIndex = projectCandidateIndex
		_Score = score
		_CandidateGroup = candidateGroup
		_MatchScope = matchScope
	End Sub

	Public ReadOnly Property XmlRowIndex As Integer


	Public ReadOnly Property ProjectCandidateIndex As Integer


	Public ReadOnly Property Score As Integer


	Public ReadOnly Property CandidateGroup As BackValidationCandidateGroup


	Public ReadOnly Property MatchScope As BackValidationMatchScope

End Class

Public NotInheritable Class BackValidationMatchAssignment

	Public Sub New(xmlRowIndex As Integer, projectCandidateIndex As Integer, reusesXmlRow As Boolean)
		_XmlRowIndex = xmlRowIndex
		_ProjectCandidateIndex = projectCandidateIndex
		_ReusesXmlRow = reusesXmlRow
	End Sub

	Public ReadOnly Property XmlRowIndex As Integer


	Public ReadOnly Property ProjectCandidateIndex As Integer


	''' <summary>
	''' True when the XML row is also used by another assignment.
	''' </summary>
	Public ReadOnly Property ReusesXmlRow As Boolean

End Class

Public NotInheritable Class BackValidationMatchResult

	Public ReadOnly Property Assignments As New List(Of BackValidationMatchAssignment)()

	''' <summary>
	''' Sets keep each ambiguous index once, however often it is added.
	''' </summary>
	Public ReadOnly Property AmbiguousXmlRows As New HashSet(Of Integer)()

	Public ReadOnly Property AmbiguousProjectCandidates As New HashSet(Of Integer)()

End Class
