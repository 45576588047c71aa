' Loads the EU validation criteria catalog from raw JSON bytes and turns it into immutable catalog
' and criterion objects, rejecting any input that differs from the pinned constants. LoadFromBytes
' first checks size and byte-order mark. It then parses once with JsonDocument to reject duplicate
' property names, and deserializes a second time into the private DTO classes. ValidateIdentity
' checks the header fields against the constants, and ValidateCriteria checks each row and the
' totals. A SHA-256 fingerprint of the per-row metadata must equal OfficialMetadataSha256 before
' the catalog is built.
Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions

Namespace RegulatoryPacks
''' <summary>
''' Catalogue immuable des criteres officiels EU 8.2.
''' </summary>
Public NotInheritable Class EctdEuValidationCriteriaCatalog

    ''' <summary>
    ''' Friend, so code outside the assembly cannot build a catalog. ToList copies the incoming
    ''' sequence into a new list before wrapping it read-only, so later changes to the caller's
    ''' sequence cannot reach Criteria.
    ''' </summary>
    Friend Sub New(profileId As String, criteriaVersion As String, sourceId As String, sourceWorkbookSha256 As String, sourceWorkbookLength As Long, sourceSheet As String, criteria As IEnumerable(Of EctdEuValidationCriterion))
        Me.ProfileId = profileId
        Me.CriteriaVersion = criteriaVersion
        Me.SourceId = sourceId
        Me.SourceWorkbookSha256 = sourceWorkbookSha256
        Me.SourceWorkbookLength = sourceWorkbookLength
        Me.SourceSheet = sourceSheet
        Me.Criteria = New ReadOnlyCollection(Of EctdEuValidationCriterion)(criteria.ToList())
    End Sub

    ''' <summary>eCTD profile id.</summary>
    Public ReadOnly Property ProfileId As String
    ''' <summary>Catalogue version.</summary>
    Public ReadOnly Property CriteriaVersion As String
    ''' <summary>Stable content id.</summary>
    Public ReadOnly Property SourceId As String
    ''' <summary>Official source workbook SHA-256.</summary>
    Public ReadOnly Property SourceWorkbookSha256 As String
    ''' <summary>Official source workbook byte length.</summary>
    Public ReadOnly Property SourceWorkbookLength As Long
    ''' <summary>Source worksheet.</summary>
    Public ReadOnly Property SourceSheet As String
    ''' <summary>Ordered criteria.</summary>
    Public ReadOnly Property Criteria As IReadOnlyList(Of EctdEuValidationCriterion)

End Class

''' <summary>
''' Un critere EU immuable.
''' </summary>
Public NotInheritable Class EctdEuValidationCriterion

    ''' <summary>
    ''' ValidateCriteria creates each instance only after the row has passed all of its checks, so
    ''' the fields hold validated values.
    ''' </summary>
    Friend Sub New(criterionId As String, category As String, checkType As String, lifecycleRequired As Boolean, sourceCell As String, implementationStatus As String)
        Me.CriterionId = criterionId
        Me.Category = category
        Me.CheckType = checkType
        Me.LifecycleRequired = lifecycleRequired
        Me.SourceCell = sourceCell
        Me.ImplementationStatus = implementationStatus
    End Sub

    ''' <summary>Official criterion id.</summary>
    Public ReadOnly Property CriterionId As String
    ''' <summary>Official category.</summary>
    Public ReadOnly Property Category As String
    ''' <summary>Official PF/BP type.</summary>
    Public ReadOnly Property CheckType As String
    ''' <summary>Official lifecycle marker.</summary>
    Public ReadOnly Property LifecycleRequired As Boolean
    ''' <summary>Official source row location.</summary>
    Public ReadOnly Property SourceCell As String
    ''' <summary>Local implementation status.</summary>
    Public ReadOnly Property ImplementationStatus As String

End Class

''' <summary>
''' Chargeur SQLite-free de la configuration EU 8.2.
''' </summary>
Public NotInheritable Class EctdEuValidationCriteriaCatalogLoader

    ''' <summary>
    ''' The count constants are consistent with each other: 83 pass/fail plus 28 best-practice rows
    ''' gives 111 in total, and the 15 lifecycle rows are a subset of those 111.
    ''' </summary>
    Public Const CatalogContentPath As String = "content/validation/eu-vc-8.2.json"
    ''' <summary>
    ''' 262144 bytes is 256 × 1024. Larger input is rejected before any parsing.
    ''' </summary>
    Public Const MaximumCatalogBytes As Long = 262144
    Public Const OfficialWorkbookSha256 As String = "0f64339496564d89abe9e96376f29805dce2302a56f54ce12858d083315d1fd9"
    Public Const OfficialWorkbookLength As Long = 71307
    Public Const OfficialMetadataSha256 As String = "757f829930e12d1c3e3200df298de7e784eb8f39889b764cf168372c1ff54014"
    Public Const OfficialCriteriaCount As Integer = 111
    Public Const OfficialPassFailCount As Integer = 83
    Public Const OfficialBestPracticeCount As Integer = 28
    Public Const OfficialLifecycleCount As Integer = 15

    Private Const ExpectedSourceSheet As String = "eCTD Validation Criteria"

    ''' <summary>
    ''' The prefix must be 1 through 16 with no leading zero, followed by a dot and either digits or
    ''' BP digits with an optional dotted suffix. For example, "1.1", "16.BP11" and "7.BP2.1" match,
    ''' while "0.1", "17.1" and "01.1" do not.
    ''' </summary>
    Private Shared ReadOnly CriterionIdExpression As New Regex("^(?:[1-9]|1[0-6])\.(?:[0-9]+|BP[0-9]+(?:\.[0-9]+)?)$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' The backreference forces both ends of the range onto the same row, so "A2:F2" matches and
    ''' "A2:F3" does not.
    ''' </summary>
    Private Shared ReadOnly SourceCellExpression As New Regex("^A(?<row>[0-9]+):F\k<row>$", RegexOptions.CultureInvariant)
    Private Shared ReadOnly Sha256Expression As New Regex("^[a-f0-9]{64}$", RegexOptions.CultureInvariant)
    Private Shared ReadOnly AllowedStatuses As New HashSet(Of String)(StringComparer.Ordinal) From {"pending", "partial", "implemented", "not-applicable", "blocked-external"}
    ''' <summary>
    ''' The expected counts add up to 111, which equals OfficialCriteriaCount. Every category must
    ''' appear exactly this many times.
    ''' </summary>
    Private Shared ReadOnly ExpectedCategoryCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal) From {
        {"ICH DTD", 5}, {"ICH stylesheet", 3}, {"EU M1 DTD", 5}, {"EU M1 leaf MOD file", 3},
        {"EU M1 envelope MOD file", 3}, {"EU M1 stylesheet", 3}, {"Index XML", 6}, {"Index MD5 txt", 3},
        {"EU regional XML", 9}, {"Submission Structure", 1}, {"leaf attributes", 14}, {"ICH Attributes", 1},
        {"Node extensions", 1}, {"Sequence number", 3}, {"Envelope Attributes", 15}, {"Files/Folders", 18},
        {"PDF Files", 18}
    }
    ''' <summary>
    ''' Property names are case-sensitive and unknown members throw. The nesting limit matches the
    ''' JsonDocument options used in LoadFromBytes, so both parsing passes accept the same input.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = False, .UnmappedMemberHandling = JsonUnmappedMemberHandling.Disallow,
        .AllowTrailingCommas = False, .ReadCommentHandling = JsonCommentHandling.Disallow, .MaxDepth = 16
    }

    ''' <summary>Load and validate the official immutable catalog fixture.</summary>
    Public Function LoadFromBytes(bytes() As Byte) As EctdEuValidationCriteriaCatalog
        ' Rejects null, empty, and oversized input alike, with one message.
        If bytes Is Nothing OrElse bytes.Length = 0 OrElse bytes.Length > MaximumCatalogBytes Then
            Throw InvalidCatalog("The EU validation criteria catalog size is invalid.")
        End If
        ' These three bytes are the UTF-8 byte-order mark, which is rejected rather than silently
        ' skipped.
        If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
            Throw InvalidCatalog("The EU validation criteria catalog must be UTF-8 without a byte-order mark.")
        End If

        Dim document As CatalogDocument
        Dim criteria As List(Of EctdEuValidationCriterion)
        Try
            ' JsonDocument.Parse accepts duplicate property names, so this first pass exists only
            ' to reject them before the deserializer can let a later duplicate win.
            Using parsed = JsonDocument.Parse(bytes, New JsonDocumentOptions With {.AllowTrailingCommas = False, .CommentHandling = JsonCommentHandling.Disallow, .MaxDepth = 16})
                ' A non-object root, such as the literal null, is stopped here, so Deserialize
                ' below cannot return Nothing from a valid root.
                If parsed.RootElement.ValueKind <> JsonValueKind.Object Then
                    Throw InvalidCatalog("The EU validation criteria catalog root must be an object.")
                End If
                ValidateUniqueProperties(parsed.RootElement, "$")
            End Using
            document = JsonSerializer.Deserialize(Of CatalogDocument)(bytes, JsonOptions)
        Catch ex As RegulatoryContentPackException
            Throw
        Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is NotSupportedException
            Throw New RegulatoryContentPackException("EU_VALIDATION_CATALOG_INVALID", "The EU validation criteria catalog JSON is invalid.", ex)
        End Try

        ' Identity is checked before the rows, and the fingerprint is computed only once the
        ' validated criteria list exists.
        ValidateIdentity(document)
        criteria = ValidateCriteria(document)
        ' Both the declared fingerprint and the recomputed one must equal the constant. This way,
        ' a document whose stored value matches but whose rows were edited still fails.
        If document.MetadataSha256 <> OfficialMetadataSha256 OrElse ComputeMetadataSha256(criteria) <> OfficialMetadataSha256 Then
            Throw InvalidCatalog("The EU validation criteria per-row metadata fingerprint is invalid.")
        End If
        ' Every header value passed here has already been checked by ValidateIdentity to equal its
        ' constant.
        Return New EctdEuValidationCriteriaCatalog(document.ProfileId, document.CriteriaVersion, document.SourceId, document.SourceWorkbookSha256, document.SourceWorkbookLength, document.SourceSheet, criteria)
    End Function

    ''' <summary>
    ''' Builds one line per criterion in list order: id, category, check type, 1 or 0 for lifecycle,
    ''' and source cell, separated by tabs and ending with LF. For example, a row 1.1 in "ICH DTD",
    ''' "P/F", not lifecycle, at A2:F2 becomes "1.1&lt;TAB&gt;ICH
    ''' DTD&lt;TAB&gt;P/F&lt;TAB&gt;0&lt;TAB&gt;A2:F2&lt;LF&gt;". ImplementationStatus is left out,
    ''' so statuses can change without changing the fingerprint. Reordering rows does change it.
    ''' </summary>
    Private Shared Function ComputeMetadataSha256(criteria As IEnumerable(Of EctdEuValidationCriterion)) As String
        Dim builder As New StringBuilder()
        For Each criterion In criteria
            builder.Append(criterion.CriterionId).Append(ControlChars.Tab).
                Append(criterion.Category).Append(ControlChars.Tab).
                Append(criterion.CheckType).Append(ControlChars.Tab).
                Append(If(criterion.LifecycleRequired, "1", "0")).Append(ControlChars.Tab).
                Append(criterion.SourceCell).Append(ControlChars.Lf)
        Next
        ' Encoded as UTF-8 without BOM, then hex-encoded and lowercased so it can be compared
        ' directly with the lowercase constant.
        Return Convert.ToHexString(SHA256.HashData(New UTF8Encoding(False).GetBytes(builder.ToString()))).ToLowerInvariant()
    End Function

    Private Shared Sub ValidateIdentity(document As CatalogDocument)
        ' The Nothing check guards direct calls. A missing schemaVersion deserializes as 0 and
        ' fails here.
        If document Is Nothing OrElse document.SchemaVersion <> 1 Then
            Throw InvalidCatalog("The EU validation criteria catalog schema version is not supported.")
        End If
        ' Each header string must equal its expected literal or constant exactly. A JSON null in
        ' any of these fields also fails the comparison.
        If document.ProfileId <> "ectd-eu-3.2.2-m1-3.1.1" OrElse document.CriteriaVersion <> "8.2" OrElse
           document.SourceId <> "eu-vc-82" OrElse document.SourceSheet <> ExpectedSourceSheet OrElse
           document.SourceWorkbookLength <> OfficialWorkbookLength OrElse document.SourceWorkbookSha256 <> OfficialWorkbookSha256 OrElse
           Not Sha256Expression.IsMatch(If(document.SourceWorkbookSha256, String.Empty)) Then
            Throw InvalidCatalog("The EU validation criteria catalog source identity is invalid.")
        End If
        ' Counts is Nothing when "counts" is absent. Any missing count field defaults to 0 and
        ' then fails its comparison.
        If document.Counts Is Nothing OrElse document.Counts.Total <> OfficialCriteriaCount OrElse
           document.Counts.PassFail <> OfficialPassFailCount OrElse document.Counts.BestPractice <> OfficialBestPracticeCount OrElse
           document.Counts.Lifecycle <> OfficialLifecycleCount Then
            Throw InvalidCatalog("The EU validation criteria catalog declared counts are invalid.")
        End If
    End Sub

    Private Shared Function ValidateCriteria(document As CatalogDocument) As List(Of EctdEuValidationCriterion)
        ' An empty or absent rules array fails here, before the loop can index into it.
        If document.Rules Is Nothing OrElse document.Rules.Count <> OfficialCriteriaCount Then
            Throw InvalidCatalog("The EU validation criteria catalog must contain exactly 111 criteria.")
        End If

        Dim identities As New HashSet(Of String)(StringComparer.Ordinal)
        Dim categoryCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim passFailCount As Integer
        Dim bestPracticeCount As Integer
        Dim lifecycleCount As Integer
        Dim criteria As New List(Of EctdEuValidationCriterion)(document.Rules.Count)

        For index = 0 To document.Rules.Count - 1
            Dim item = document.Rules(index)
            ' The id must match the pattern and be new to the set. The HashSet Add returns False
            ' on a repeat, so duplicates are caught in the same condition.
            If item Is Nothing OrElse Not CriterionIdExpression.IsMatch(If(item.CriterionId, String.Empty)) OrElse Not identities.Add(item.CriterionId) Then
                Throw InvalidCatalog("An EU validation criterionId is invalid or duplicated.")
            End If
            If Not ExpectedCategoryCounts.ContainsKey(If(item.Category, String.Empty)) Then
                Throw InvalidCatalog("An EU validation criterion category is invalid: " & If(item.Category, String.Empty))
            End If
            ' Counts occurrences per category, starting from 0 the first time a category is seen.
            categoryCounts(item.Category) = If(categoryCounts.ContainsKey(item.Category), categoryCounts(item.Category), 0) + 1

            ' Only the exact strings "P/F" and "BP" are accepted. Anything else, including a null
            ' value, throws.
            If item.CheckType = "P/F" Then
                passFailCount += 1
            ElseIf item.CheckType = "BP" Then
                bestPracticeCount += 1
            Else
                Throw InvalidCatalog("An EU validation criterion checkType is invalid: " & If(item.CheckType, String.Empty))
            End If

            If item.LifecycleRequired Then
                lifecycleCount += 1
            End If
            If Not AllowedStatuses.Contains(If(item.ImplementationStatus, String.Empty)) Then
                Throw InvalidCatalog("An EU validation criterion implementationStatus is invalid.")
            End If

            Dim match = SourceCellExpression.Match(If(item.SourceCell, String.Empty))
            Dim sourceRow As Integer
            ' NumberStyles.None allows digits only, and a value too large for Integer fails
            ' TryParse. Row numbers must equal index + 2, so the first rule sits at row 2 and the
            ' 111th at row 112, with no gaps or reordering.
            If Not match.Success OrElse Not Integer.TryParse(match.Groups("row").Value, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, sourceRow) OrElse sourceRow <> index + 2 Then
                Throw InvalidCatalog("EU validation criterion source rows must be consecutive from 2 through 112.")
            End If

            criteria.Add(New EctdEuValidationCriterion(item.CriterionId, item.Category, item.CheckType, item.LifecycleRequired, item.SourceCell, item.ImplementationStatus))
        Next

        ' Checks the running totals against the constants. The category map must have the same
        ' keys and counts as ExpectedCategoryCounts. The list must start with "1.1" and end with
        ' "16.BP11". The index access is safe because the list holds exactly 111 items at this
        ' point.
        If passFailCount <> OfficialPassFailCount OrElse bestPracticeCount <> OfficialBestPracticeCount OrElse
           lifecycleCount <> OfficialLifecycleCount OrElse categoryCounts.Count <> ExpectedCategoryCounts.Count OrElse
           ExpectedCategoryCounts.Any(Function(pair) Not categoryCounts.ContainsKey(pair.Key) OrElse categoryCounts(pair.Key) <> pair.Value) OrElse
           criteria(0).CriterionId <> "1.1" OrElse criteria(criteria.Count - 1).CriterionId <> "16.BP11" Then
            Throw InvalidCatalog("The EU validation criteria catalog totals or ordering are invalid.")
        End If
        Return criteria
    End Function

    ''' <summary>
    ''' Walks the whole tree recursively and reports paths such as "$.rules[3].category". Names are
    ''' compared ordinally, so "Category" and "category" both pass here; the case-sensitive
    ''' deserializer then rejects the unmapped one.
    ''' </summary>
    Private Shared Sub ValidateUniqueProperties(element As JsonElement, pathValue As String)
        If element.ValueKind = JsonValueKind.Object Then
            Dim names As New HashSet(Of String)(StringComparer.Ordinal)
            For Each item In element.EnumerateObject()
                If Not names.Add(item.Name) Then
                    Throw InvalidCatalog("Duplicate JSON property at " & pathValue & ": " & item.Name)
                End If
                ValidateUniqueProperties(item.Value, pathValue & "." & item.Name)
            Next
        ElseIf element.ValueKind = JsonValueKind.Array Then
            ' Counts array positions only to build the path text in error messages.
            Dim index As Integer
            For Each item In element.EnumerateArray()
                ValidateUniqueProperties(item, pathValue & "[" & index.ToString(Globalization.CultureInfo.InvariantCulture) & "]")
                index += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns rather than throws, so call sites read "Throw InvalidCatalog(...)" and every catalog
    ''' error carries the same code.
    ''' </summary>
    Private Shared Function InvalidCatalog(message As String) As RegulatoryContentPackException
        Return New RegulatoryContentPackException("EU_VALIDATION_CATALOG_INVALID", message)
    End Function

    ''' <summary>
    ''' Private deserialization target. String defaults apply only when a property is absent; an
    ''' explicit JSON null still yields Nothing, which is why the validators wrap values in If(...,
    ''' String.Empty).
    ''' </summary>
    Private NotInheritable Class CatalogDocument
        <JsonPropertyName("schemaVersion")> Public Property SchemaVersion As Integer
        <JsonPropertyName("profileId")> Public Property ProfileId As String = String.Empty
        <JsonPropertyName("criteriaVersion")> Public Property CriteriaVersion As String = String.Empty
        <JsonPropertyName("sourceId")> Public Property SourceId As String = String.Empty
        <JsonPropertyName("sourceWorkbookSha256")> Public Property SourceWorkbookSha256 As String = String.Empty
        <JsonPropertyName("sourceWorkbookLength")> Public Property SourceWorkbookLength As Long
        <JsonPropertyName("sourceSheet")> Public Property SourceSheet As String = String.Empty
        <JsonPropertyName("counts")> Public Property Counts As CountDocument
        <JsonPropertyName("metadataSha256")> Public Property MetadataSha256 As String = String.Empty
        <JsonPropertyName("rules")> Public Property Rules As List(Of CriterionDocument)
    End Class

    ''' <summary>
    ''' Any missing field stays at 0, which never equals the expected non-zero counts.
    ''' </summary>
    Private NotInheritable Class CountDocument
        <JsonPropertyName("total")> Public Property Total As Integer
        <JsonPropertyName("passFail")> Public Property PassFail As Integer
        <JsonPropertyName("bestPractice")> Public Property BestPractice As Integer
        <JsonPropertyName("lifecycle")> Public Property Lifecycle As Integer
    End Class

    ''' <summary>
    ''' If lifecycleRequired is absent, it defaults to False and silently counts as a non-lifecycle
    ''' row; only the lifecycle total check can reveal it.
    ''' </summary>
    Private NotInheritable Class CriterionDocument
        <JsonPropertyName("criterionId")> Public Property CriterionId As String = String.Empty
        <JsonPropertyName("category")> Public Property Category As String = String.Empty
        <JsonPropertyName("checkType")> Public Property CheckType As String = String.Empty
        <JsonPropertyName("lifecycleRequired")> Public Property LifecycleRequired As Boolean
        <JsonPropertyName("sourceCell")> Public Property SourceCell As String = String.Empty
        <JsonPropertyName("implementationStatus")> Public Property ImplementationStatus As String = String.Empty
    End Class

End Class
End Namespace
