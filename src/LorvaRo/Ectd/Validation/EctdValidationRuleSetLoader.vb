' Turns JSON text, or a JSON file, into an EctdValidationRuleSet and rejects it with
' InvalidDataException unless its identity, rules, enum values, evidence and applicability entries
' pass checks. LoadFile resolves and reads the file, then hands the text to LoadJson, which
' deserializes with the shared options and then runs Validate. Validate is public, so a rule set
' built in memory can be checked the same way. Each check stops at the first problem it finds.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace Ectd.Validation

    ''' <summary> Loads and validates versioned validation rule sets from JSON </summary>
    Public NotInheritable Class EctdValidationRuleSetLoader

        ''' <summary>
        ''' Shared by every load: property names match case-insensitively, while trailing commas and
        ''' comments are rejected and nesting is capped at 64 levels.
        ''' </summary>
        Private Shared ReadOnly SerializerOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True,
            .AllowTrailingCommas = False,
            .ReadCommentHandling = JsonCommentHandling.Disallow,
            .MaxDepth = 64
        }

        ''' <summary>
        ''' The enum converter lets Kind and Severity be written as member names in JSON; by default
        ''' it also accepts integers.
        ''' </summary>
        Shared Sub New()
            SerializerOptions.Converters.Add(New JsonStringEnumConverter())
        End Sub

        ''' <summary>
        ''' Private so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary> Loads a rule set from a JSON string </summary>
        ''' <exception cref="InvalidDataException">JSON is invalid, contains duplicate rule IDs or lacks evidence references</exception>
        Public Shared Function LoadJson(json As String) As EctdValidationRuleSet
            ' Blank input is rejected before parsing; the JSON literal null passes this check,
            ' deserializes to Nothing and is then rejected by Validate.
            If String.IsNullOrWhiteSpace(json) Then
                Throw New InvalidDataException("A validation rule set JSON document is required.")
            End If

            Try
                Dim ruleSet = JsonSerializer.Deserialize(Of EctdValidationRuleSet)(json, SerializerOptions)
                Validate(ruleSet)
                Return ruleSet
            Catch ex As JsonException
                Throw New InvalidDataException("The validation rule set JSON is invalid.", ex)
            End Try
        End Function

        ''' <summary> Loads a rule set from a JSON file </summary>
        Public Shared Function LoadFile(pathValue As String) As EctdValidationRuleSet
            If String.IsNullOrWhiteSpace(pathValue) Then
                Throw New ArgumentException("A validation rule set path is required.", NameOf(pathValue))
            End If

            ' Relative paths resolve against the current directory, and the resolved path is the
            ' one reported if the file is missing.
            Dim fullPath = Path.GetFullPath(pathValue)
            If Not File.Exists(fullPath) Then
                Throw New FileNotFoundException("The validation rule set file was not found.", fullPath)
            End If

            Return LoadJson(File.ReadAllText(fullPath))
        End Function

        Public Shared Sub Validate(ruleSet As EctdValidationRuleSet)
            If ruleSet Is Nothing Then
                Throw New InvalidDataException("A validation rule set is required.")
            End If

            RequireValue(ruleSet.RuleSetId, NameOf(ruleSet.RuleSetId))
            RequireValue(ruleSet.Version, NameOf(ruleSet.Version))

            If ruleSet.Rules Is Nothing Then
                Throw New InvalidDataException("Rules must be an array.")
            End If

            ' IDs are trimmed and compared case-insensitively, so "R1" and " r1 " count as
            ' duplicates.
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each rule In ruleSet.Rules
                If rule Is Nothing Then
                    Throw New InvalidDataException("A validation rule definition cannot be null.")
                End If

                RequireValue(rule.RuleId, NameOf(rule.RuleId))
                RequireValue(rule.Title, $"Title for rule '{rule.RuleId}'")

                If Not ids.Add(rule.RuleId.Trim()) Then
                    Throw New InvalidDataException($"Duplicate validation rule ID '{rule.RuleId}'.")
                End If

                ' Because the converter accepts integers, a number with no matching enum member
                ' can deserialize; IsDefined rejects it.
                If Not [Enum].IsDefined(GetType(EctdValidationRuleKind), rule.Kind) Then
                    Throw New InvalidDataException($"Rule '{rule.RuleId}' has an unsupported Kind value.")
                End If

                If Not [Enum].IsDefined(GetType(EctdValidationSeverity), rule.Severity) Then
                    Throw New InvalidDataException($"Rule '{rule.RuleId}' has an unsupported Severity value.")
                End If

                ValidateEvidence(rule)
                ValidateApplicabilityValues(rule.RuleId, NameOf(rule.Profiles), rule.Profiles)
                ValidateApplicabilityValues(rule.RuleId, NameOf(rule.Regions), rule.Regions)
                ValidateApplicabilityValues(rule.RuleId, NameOf(rule.EctdVersions), rule.EctdVersions)
            Next
        End Sub

        Private Shared Sub ValidateEvidence(rule As EctdValidationRuleDefinition)
            If rule.Evidence Is Nothing Then
                Throw New InvalidDataException($"Rule '{rule.RuleId}' must have an evidence reference.")
            End If

            RequireValue(rule.Evidence.Source, $"Evidence.Source for rule '{rule.RuleId}'")
            RequireValue(rule.Evidence.Url, $"Evidence.Url for rule '{rule.RuleId}'")
            RequireValue(rule.Evidence.Version, $"Evidence.Version for rule '{rule.RuleId}'")

            Dim evidenceUri As Uri = Nothing
            ' The trimmed URL must be absolute with a scheme, so "urn:x:y" passes but
            ' "docs/rule.html" fails.
            If Not Uri.TryCreate(rule.Evidence.Url.Trim(), UriKind.Absolute, evidenceUri) Then
                Throw New InvalidDataException($"Rule '{rule.RuleId}' must use an absolute evidence URL or URN.")
            End If
        End Sub

        Private Shared Sub ValidateApplicabilityValues(ruleId As String, propertyName As String, values As IEnumerable(Of String))
            ' A missing list is accepted, but any null or whitespace entry in a present list
            ' fails.
            If values IsNot Nothing AndAlso values.Any(Function(value) String.IsNullOrWhiteSpace(value)) Then
                Throw New InvalidDataException($"Rule '{ruleId}' contains an empty {propertyName} applicability value.")
            End If
        End Sub

        ''' <summary>
        ''' The label becomes the start of the error message, which is why callers pass text naming
        ''' the rule.
        ''' </summary>
        Private Shared Sub RequireValue(value As String, propertyName As String)
            If String.IsNullOrWhiteSpace(value) Then
                Throw New InvalidDataException(propertyName & " is required.")
            End If
        End Sub

    End Class

End Namespace
