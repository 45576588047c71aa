Imports System.Collections.ObjectModel

Namespace RegulatoryPacks
    Public NotInheritable Class EctdEuModule1Policy
        ''' <summary>
        ''' Only code in the same assembly can construct a policy, and the constructor stores every
        ''' value as given, without checking strings or the controlled values for Nothing.
        ''' </summary>
        Friend Sub New(profileIdValue As String, dtdVersionValue As String, euNamespaceValue As String, xlinkNamespaceValue As String, regionalDtdPathValue As String, regionalStylesheetPathValue As String, controlledValuesValue As EctdEuModule1ControlledValues, sections As IEnumerable(Of EctdEuModule1SectionPolicy))
            _ProfileId = profileIdValue
            _DtdVersion = dtdVersionValue
            _EuNamespace = euNamespaceValue
            _XlinkNamespace = xlinkNamespaceValue
            _RegionalDtdPath = regionalDtdPathValue
            _RegionalStylesheetPath = regionalStylesheetPathValue
            _ControlledValues = controlledValuesValue
            ' OrderBy is a stable sort, so sections with equal Rank keep their input order, and
            ' ToList takes a snapshot so later changes to the source sequence never reach
            ' Sections.
            Dim orderedSections = sections.OrderBy(Function(item) item.Rank).ToList()
            ' Because the sorted list is referenced only by this wrapper, callers cannot reorder
            ' or change the sections.
            Me._Sections = New ReadOnlyCollection(Of EctdEuModule1SectionPolicy)(orderedSections)
        End Sub

        Public ReadOnly Property ProfileId As String
        Public ReadOnly Property DtdVersion As String
        Public ReadOnly Property EuNamespace As String
        Public ReadOnly Property XlinkNamespace As String
        Public ReadOnly Property RegionalDtdPath As String
        Public ReadOnly Property RegionalStylesheetPath As String
        Public ReadOnly Property ControlledValues As EctdEuModule1ControlledValues
        Public ReadOnly Property Sections As IReadOnlyList(Of EctdEuModule1SectionPolicy)
    End Class
End Namespace
