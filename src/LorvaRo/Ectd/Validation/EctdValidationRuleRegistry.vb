Imports System.Collections.ObjectModel
Imports System.IO

Namespace Ectd.Validation

''' <summary>
''' Deterministically stores eCTD validation rule sets by stable id and exact version.
''' </summary>
Public NotInheritable Class EctdValidationRuleRegistry

    ''' <summary>
    ''' Keys ignore letter case, so ids or versions that differ only in case count as the same
    ''' registration.
    ''' </summary>
    Private ReadOnly _ruleSets As New Dictionary(Of String, EctdValidationRuleSet)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Registers one already validated rule set.
    ''' </summary>
    Public Sub Register(ruleSet As EctdValidationRuleSet)
        ' Validation runs first, and only a set that gets past it and the duplicate check below is
        ' stored.
        EctdValidationRuleSetLoader.Validate(ruleSet)
        Dim key = BuildKey(ruleSet.RuleSetId, ruleSet.Version)
        ' Checked explicitly so a repeat fails with an InvalidDataException naming the id and
        ' version, and the first registered set stays in place.
        If _ruleSets.ContainsKey(key) Then
            Throw New InvalidDataException($"Validation rule set '{ruleSet.RuleSetId}' version '{ruleSet.Version}' is already registered.")
        End If
        _ruleSets.Add(key, ruleSet)
    End Sub

    ''' <summary>
    ''' Loads a JSON rule set and registers it.
    ''' </summary>
    Public Function LoadAndRegisterJson(json As String) As EctdValidationRuleSet
        Dim ruleSet = EctdValidationRuleSetLoader.LoadJson(json)
        Register(ruleSet)
        Return ruleSet
    End Function

    ''' <summary>
    ''' Returns a registered rule set by id and version.
    ''' </summary>
    Public Function GetRuleSet(ruleSetId As String, version As String) As EctdValidationRuleSet
        Dim ruleSet As EctdValidationRuleSet = Nothing
        Dim key = BuildKey(ruleSetId, version)
        If Not _ruleSets.TryGetValue(key, ruleSet) Then
            Throw New KeyNotFoundException($"Validation rule set '{ruleSetId}' version '{version}' is not registered.")
        End If
        Return ruleSet
    End Function

    ''' <summary>
    ''' Returns all registered rule sets in deterministic id/version order.
    ''' </summary>
    Public Function GetAll() As IReadOnlyList(Of EctdValidationRuleSet)
        ' Sorting is by ordinal string, not by number: version "1.10.0" sorts before "1.9.0". The
        ' returned list is a new copy, so later registrations do not change it.
        Return New ReadOnlyCollection(Of EctdValidationRuleSet)(
            _ruleSets.Values.OrderBy(Function(item) item.RuleSetId, StringComparer.Ordinal).ThenBy(Function(item) item.Version, StringComparer.Ordinal).ToList())
    End Function

    Private Shared Function BuildKey(ruleSetId As String, version As String) As String
        If String.IsNullOrWhiteSpace(ruleSetId) Then Throw New ArgumentException("Rule set ID is required.", NameOf(ruleSetId))
        If String.IsNullOrWhiteSpace(version) Then Throw New ArgumentException("Rule set version is required.", NameOf(version))
        Return ruleSetId.Trim() & "@" & version.Trim()
    End Function

End Class

End Namespace
