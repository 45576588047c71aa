' Parses and validates the EU Module 1 policy from raw bytes and turns it into an
' EctdEuModule1Policy. The bytes pass through the checks in order: size and byte-order-mark tests,
' then a JsonDocument pass that requires an object root and refuses repeated property names at any
' depth, then strict deserialization into the private document classes, then field checks on
' identity values, controlled-value lists and sections. Each failed check raises
' RegulatoryContentPackException with code EU_MODULE1_POLICY_INVALID through InvalidPolicy, and
' parser failures are wrapped under the same code. No state is kept between calls.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Xml

Namespace RegulatoryPacks
    ''' <summary>
    ''' Loads the EU Module 1 authoring policy (content/authoring/eu-m1-3.1.1.json) of a verified
    ''' pack.
    ''' </summary>
    Friend NotInheritable Class EctdEuModule1PolicyLoader
        Public Const PolicyContentPath As String = "content/authoring/eu-m1-3.1.1.json"
        ''' <summary>
        ''' Equals 256 × 1024; the size test refuses only lengths above it, so a policy of exactly
        ''' 262144 bytes is accepted.
        ''' </summary>
        Public Const MaximumPolicyBytes As Long = 262144

        ''' <summary>
        ''' Compared ordinally, so "Direct" or "PI-DOC" is refused, as is a missing wrapper, which
        ''' is checked as an empty string.
        ''' </summary>
        Private Shared ReadOnly AllowedWrappers As New HashSet(Of String)(StringComparer.Ordinal) From {"direct", "specific", "pi-doc"}
        ''' <summary>
        ''' Property names must match the JsonPropertyName attributes exactly, and an unknown
        ''' property fails deserialization instead of being dropped; trailing commas, comments and
        ''' depth follow the same settings as the JsonDocument pass, so both passes accept the same
        ''' syntax.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = False, .UnmappedMemberHandling = JsonUnmappedMemberHandling.Disallow,
            .AllowTrailingCommas = False, .ReadCommentHandling = JsonCommentHandling.Disallow, .MaxDepth = 16
        }

        Public Function LoadFromBytes(content As Byte()) As EctdEuModule1Policy
            ' Empty input is refused, and the limit is 256 KiB.
            If content Is Nothing OrElse content.Length = 0 OrElse content.Length > MaximumPolicyBytes Then
                Throw InvalidPolicy("The EU Module 1 policy size is invalid.")
            End If
            ' Only the three leading bytes of a UTF-8 byte-order mark are tested; shorter input
            ' skips the test and is left to the parser.
            If content.Length >= 3 AndAlso content(0) = &HEF AndAlso content(1) = &HBB AndAlso content(2) = &HBF Then
                Throw InvalidPolicy("The EU Module 1 policy must be UTF-8 without a byte-order mark.")
            End If

            Dim document As PolicyDocument
            Try
                ' The parsed document serves only the structural checks and is disposed before the
                ' same bytes are deserialized a second time into PolicyDocument.
                Using parsed = JsonDocument.Parse(content, New JsonDocumentOptions With {.AllowTrailingCommas = False, .CommentHandling = JsonCommentHandling.Disallow, .MaxDepth = 16})
                    ' A top-level array or scalar gets its own message here rather than a
                    ' deserializer error.
                    If parsed.RootElement.ValueKind <> JsonValueKind.Object Then
                        Throw InvalidPolicy("The EU Module 1 policy root must be an object.")
                    End If
                    ' The deserializer keeps only one of two equal property names, so repeats are
                    ' refused here first.
                    ValidateUniqueProperties(parsed.RootElement, "$")
                End Using
                document = JsonSerializer.Deserialize(Of PolicyDocument)(content, JsonOptions)
            Catch ex As RegulatoryContentPackException
                ' Errors raised by the checks inside the Try keep their specific messages instead
                ' of becoming the generic invalid-JSON error.
                Throw
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is NotSupportedException
                Throw New RegulatoryContentPackException("EU_MODULE1_POLICY_INVALID", "The EU Module 1 policy JSON is invalid.", ex)
            End Try

            ' Only schema version 1 is supported; an absent schemaVersion stays 0 and is refused.
            If document Is Nothing OrElse document.SchemaVersion <> 1 Then
                Throw InvalidPolicy("The EU Module 1 policy schema version is not supported.")
            End If
            ' A JSON null for any of these strings arrives as Nothing and is refused like a blank
            ' value, because the helpers treat Nothing as empty.
            If String.IsNullOrWhiteSpace(document.ProfileId) OrElse String.IsNullOrWhiteSpace(document.DtdVersion) OrElse
               Not IsAbsoluteUri(document.EuNamespace) OrElse Not IsAbsoluteUri(document.XlinkNamespace) OrElse
               Not IsRelativeReference(document.RegionalDtdPath) OrElse Not IsRelativeReference(document.RegionalStylesheetPath) Then
                Throw InvalidPolicy("The EU Module 1 policy identity is invalid.")
            End If

            ' An absent controlledValues object stays Nothing, because that property has no
            ' default.
            Dim controlled = document.ControlledValues
            If controlled Is Nothing Then Throw InvalidPolicy("The EU Module 1 policy controlled values are missing.")
            ' The lists are checked in argument order, and the first failing list puts its field
            ' name in the message.
            Dim values = New EctdEuModule1ControlledValues(
                RequireValues(controlled.EnvelopeCountries, "envelopeCountries"),
                RequireValues(controlled.PlacementCountries, "placementCountries"),
                RequireValues(controlled.Languages, "languages"),
                RequireValues(controlled.SubmissionTypes, "submissionTypes"),
                RequireValues(controlled.SubmissionModes, "submissionModes"),
                RequireValues(controlled.SubmissionUnitTypes, "submissionUnitTypes"),
                RequireValues(controlled.AgencyCodes, "agencyCodes"),
                RequireValues(controlled.ProcedureTypes, "procedureTypes"),
                RequireValues(controlled.PiDocumentTypes, "piDocumentTypes"))

            ' RequireSections is evaluated as an argument here, so sections are checked only after
            ' every controlled-value list has passed.
            Return New EctdEuModule1Policy(document.ProfileId, document.DtdVersion, document.EuNamespace, document.XlinkNamespace,
                                           document.RegionalDtdPath, document.RegionalStylesheetPath, values, RequireSections(document.Sections))
        End Function

        ''' <summary>
        ''' Section ids and ancestor names become XML element names, so each must be an NCName.
        ''' Ids and ranks are unique, and the cover section the writer requires must be present.
        ''' </summary>
        Private Shared Function RequireSections(sections As List(Of SectionDocument)) As List(Of EctdEuModule1SectionPolicy)
            ' An empty sections array is refused just like a missing one.
            If sections Is Nothing OrElse sections.Count = 0 Then Throw InvalidPolicy("The EU Module 1 policy declares no sections.")
            Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
            Dim ranks As New HashSet(Of Integer)()
            Dim result As New List(Of EctdEuModule1SectionPolicy)()
            For Each section In sections
                ' A null array element, an id that is not an NCName, or an id seen before fails
                ' here; ids compare ordinally, so "M1-0-cover" and "m1-0-cover" count as
                ' different.
                If section Is Nothing OrElse Not IsNcName(section.SectionId) OrElse Not ids.Add(section.SectionId) Then
                    Throw InvalidPolicy("An EU Module 1 section id is invalid or repeated.")
                End If
                ' Ranks must be non-negative and distinct; because an absent rank defaults to 0,
                ' two sections that both omit it are refused as a repeated rank.
                If section.Rank < 0 OrElse Not ranks.Add(section.Rank) Then
                    Throw InvalidPolicy("An EU Module 1 section rank is invalid or repeated: " & section.SectionId)
                End If
                If Not AllowedWrappers.Contains(If(section.Wrapper, String.Empty)) Then
                    Throw InvalidPolicy("An EU Module 1 section wrapper is invalid: " & section.SectionId)
                End If
                ' The parent path must be present but may be empty, since Any is false on an empty
                ' list; each element present must be an NCName.
                If section.ParentPath Is Nothing OrElse section.ParentPath.Any(Function(item) Not IsNcName(item)) Then
                    Throw InvalidPolicy("An EU Module 1 section parent path is invalid: " & section.SectionId)
                End If
                ' The parent path list is passed on as deserialized.
                result.Add(New EctdEuModule1SectionPolicy(section.SectionId, section.ParentPath, section.Rank, section.Wrapper))
            Next
            ' The cover check runs after the loop, so the cover section may appear anywhere in the
            ' array.
            If Not ids.Contains("m1-0-cover") Then Throw InvalidPolicy("The EU Module 1 policy does not declare the cover section.")
            Return result
        End Function

        ''' <summary>
        ''' A present but empty list passes; only a missing one is refused.
        ''' </summary>
        Private Shared Function RequireValues(values As List(Of String), fieldName As String) As List(Of String)
            If values Is Nothing Then Throw InvalidPolicy("The EU Module 1 controlled value list is missing: " & fieldName)
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
            For Each value In values
                ' Values with leading or trailing spaces, such as " DE", are refused, and repeats
                ' compare ordinally, so "de" and "DE" may both appear.
                If String.IsNullOrWhiteSpace(value) OrElse value.Trim() <> value OrElse Not seen.Add(value) Then
                    Throw InvalidPolicy("An EU Module 1 controlled value is empty or repeated: " & fieldName)
                End If
            Next
            Return values
        End Function

        Private Shared Function IsNcName(value As String) As Boolean
            ' VerifyNCName reports a null or empty argument with an exception other than
            ' XmlException, so those cases are answered before the call.
            If String.IsNullOrEmpty(value) Then Return False
            Try
                ' Names such as "m1-0-cover" pass, while "1cover" fails because an NCName cannot
                ' start with a digit, and "a:b" fails because colons are not allowed.
                XmlConvert.VerifyNCName(value)
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        Private Shared Function IsAbsoluteUri(value As String) As Boolean
            Dim parsed As Uri = Nothing
            ' Nothing becomes an empty string, which never parses as an absolute URI.
            Return Uri.TryCreate(If(value, String.Empty), UriKind.Absolute, parsed)
        End Function

        Private Shared Function IsRelativeReference(value As String) As Boolean
            Dim text = If(value, String.Empty)
            Return text.Length > 0 AndAlso Not text.StartsWith("/", StringComparison.Ordinal) AndAlso
                   Not text.Contains("\"c) AndAlso Not text.Contains(":"c)
        End Function

        ''' <summary>
        ''' Walks the whole tree recursively; object properties extend the path with ".name" and
        ''' array items with "[index]", so a repeat inside the third section is reported under
        ''' $.sections[2].
        ''' </summary>
        Private Shared Sub ValidateUniqueProperties(element As JsonElement, pathValue As String)
            If element.ValueKind = JsonValueKind.Object Then
                ' Names compare ordinally here, so "rank" and "Rank" both pass this check; the
                ' case-sensitive deserializer then refuses "Rank" as an unmapped member.
                Dim names As New HashSet(Of String)(StringComparer.Ordinal)
                For Each item In element.EnumerateObject()
                    If Not names.Add(item.Name) Then
                        Throw InvalidPolicy("Duplicate JSON property at " & pathValue & ": " & item.Name)
                    End If
                    ValidateUniqueProperties(item.Value, pathValue & "." & item.Name)
                Next
            ElseIf element.ValueKind = JsonValueKind.Array Then
                ' Starts at 0, so the first array element is reported as [0].
                Dim index As Integer
                For Each item In element.EnumerateArray()
                    ValidateUniqueProperties(item, pathValue & "[" & index.ToString(Globalization.CultureInfo.InvariantCulture) & "]")
                    index += 1
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns rather than throws, so callers write Throw InvalidPolicy(...) and the compiler
        ''' sees the branch end.
        ''' </summary>
        Private Shared Function InvalidPolicy(message As String) As RegulatoryContentPackException
            Return New RegulatoryContentPackException("EU_MODULE1_POLICY_INVALID", message)
        End Function

        ''' <summary>
        ''' Strings default to empty and lists stay Nothing when absent, which the checks above
        ''' refuse.
        ''' </summary>
        Private NotInheritable Class PolicyDocument
            ''' <summary>
            ''' An absent schemaVersion stays 0 and is refused by the version check.
            ''' </summary>
            <JsonPropertyName("schemaVersion")> Public Property SchemaVersion As Integer
            <JsonPropertyName("profileId")> Public Property ProfileId As String = String.Empty
            <JsonPropertyName("dtdVersion")> Public Property DtdVersion As String = String.Empty
            <JsonPropertyName("euNamespace")> Public Property EuNamespace As String = String.Empty
            <JsonPropertyName("xlinkNamespace")> Public Property XlinkNamespace As String = String.Empty
            <JsonPropertyName("regionalDtdPath")> Public Property RegionalDtdPath As String = String.Empty
            <JsonPropertyName("regionalStylesheetPath")> Public Property RegionalStylesheetPath As String = String.Empty
            ''' <summary>
            ''' The nested object and the lists have no defaults, so absent values stay Nothing and
            ''' fail the Require checks.
            ''' </summary>
            <JsonPropertyName("controlledValues")> Public Property ControlledValues As ControlledValuesDocument
            <JsonPropertyName("sections")> Public Property Sections As List(Of SectionDocument)
        End Class

        Private NotInheritable Class ControlledValuesDocument
            <JsonPropertyName("envelopeCountries")> Public Property EnvelopeCountries As List(Of String)
            <JsonPropertyName("placementCountries")> Public Property PlacementCountries As List(Of String)
            <JsonPropertyName("languages")> Public Property Languages As List(Of String)
            <JsonPropertyName("submissionTypes")> Public Property SubmissionTypes As List(Of String)
            <JsonPropertyName("submissionModes")> Public Property SubmissionModes As List(Of String)
            <JsonPropertyName("submissionUnitTypes")> Public Property SubmissionUnitTypes As List(Of String)
            <JsonPropertyName("agencyCodes")> Public Property AgencyCodes As List(Of String)
            <JsonPropertyName("procedureTypes")> Public Property ProcedureTypes As List(Of String)
            <JsonPropertyName("piDocumentTypes")> Public Property PiDocumentTypes As List(Of String)
        End Class

        Private NotInheritable Class SectionDocument
            <JsonPropertyName("sectionId")> Public Property SectionId As String = String.Empty
            <JsonPropertyName("parentPath")> Public Property ParentPath As List(Of String)
            <JsonPropertyName("rank")> Public Property Rank As Integer
            ''' <summary>
            ''' The empty default is not among the allowed wrappers, so a section without a wrapper
            ''' is refused.
            ''' </summary>
            <JsonPropertyName("wrapper")> Public Property Wrapper As String = String.Empty
        End Class
    End Class
End Namespace
