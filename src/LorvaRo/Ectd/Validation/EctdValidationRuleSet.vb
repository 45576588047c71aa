Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text.Json

Namespace Ectd.Validation

#Region " Domain models "

    ''' <summary> External normative evidence reference for a rule </summary>
    Public NotInheritable Class EctdValidationEvidenceReference

        ''' <summary> Organisation or standard family of the evidence </summary>
        Public Property Source As String = String.Empty

        ''' <summary> Stable URL or URN-like external evidence reference </summary>
        Public Property Url As String = String.Empty

        ''' <summary> Version, revision date or edition tied to the evidence source </summary>
        Public Property Version As String = String.Empty

        ''' <summary> Optional specific section in the external evidence document </summary>
        Public Property Section As String = String.Empty

    End Class

    ''' <summary> Rule definition incorporated into a versioned rule set </summary>
    Public NotInheritable Class EctdValidationRuleDefinition

        ''' <summary> Stable identifier of the rule </summary>
        Public Property RuleId As String = String.Empty

        ''' <summary> Short title for display in reports </summary>
        Public Property Title As String = String.Empty

        ''' <summary> Detailed description of the checked requirement </summary>
        Public Property Description As String = String.Empty

        ''' <summary> Family of the rule </summary>
        Public Property Kind As EctdValidationRuleKind

        ''' <summary> Default severity of findings produced by the rule </summary>
        Public Property Severity As EctdValidationSeverity = EctdValidationSeverity.Error

        ''' <summary> Rules can be disabled in a rule set </summary>
        Public Property Enabled As Boolean = True

        ''' <summary> Order of the rule in the rule set </summary>
        Public Property Order As Integer

        ''' <summary> Optional applicability profiles from the rule set </summary>
        Public Property Profiles As New List(Of String)

        ''' <summary> Optional applicability regions from the rule set </summary>
        Public Property Regions As New List(Of String)

        ''' <summary> Optional applicability eCTD specification versions from the rule set </summary>
        Public Property EctdVersions As New List(Of String)

        ''' <summary> External normative evidence for the rule </summary>
        Public Property Evidence As New EctdValidationEvidenceReference()

    End Class

    ''' <summary> Serializable document with a versioned validation rule set </summary>
    Public NotInheritable Class EctdValidationRuleSet

        ''' <summary> Machine-readable identifier of the rule set </summary>
        Public Property RuleSetId As String = String.Empty

        ''' <summary> Version of the rule set </summary>
        Public Property Version As String = String.Empty

        ''' <summary> Optional human-readable title </summary>
        Public Property Title As String = String.Empty

        ''' <summary> Optional rule set description </summary>
        Public Property Description As String = String.Empty

        ''' <summary> Rule definitions </summary>
        Public Property Rules As List(Of EctdValidationRuleDefinition) = New List(Of EctdValidationRuleDefinition)()

    End Class

    ''' <summary> Context for a validation run across prerequisites and rule checks </summary>
    Public NotInheritable Class EctdValidationContext

        Public Sub New(snapshot As EctdProjectSnapshot)
            ' Rejecting null here means Snapshot is never Nothing for prerequisites or rule
            ' checks.
            If snapshot Is Nothing Then
                Throw New ArgumentNullException(NameOf(snapshot))
            End If

            Me.Snapshot = snapshot
        End Sub

        ''' <summary> Project snapshot to validate </summary>
        Public ReadOnly Property Snapshot As EctdProjectSnapshot

        ''' <summary> Optional validation profile </summary>
        Public Property Profile As String = "ectd"

        ''' <summary> Optional region </summary>
        Public Property Region As String = String.Empty

        ''' <summary> Optional eCTD specification version </summary>
        Public Property EctdVersion As String = String.Empty

        ''' <summary> Optional result of a project-integrity verification </summary>
        Public Property IntegrityResult As EctdProjectIntegrityResult

        Public Property VerifyIntegritySha256 As Boolean = True

    End Class

    ''' <summary> Immutable validation finding </summary>
    Public NotInheritable Class EctdValidationFinding

        Friend Sub New(severity As EctdValidationSeverity,
                       ruleId As String,
                       code As String,
                       message As String,
                       evidence As EctdValidationEvidenceReference,
                       Optional sequenceNumber As String = Nothing,
                       Optional relativePath As String = Nothing,
                       Optional leafId As String = Nothing)
            Me.Severity = severity
            ' Null arguments become empty strings so every report field is written as a JSON
            ' string, never as null.
            Me.RuleId = If(ruleId, String.Empty)
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.SequenceNumber = If(sequenceNumber, String.Empty)
            Me.RelativePath = If(relativePath, String.Empty)
            Me.LeafId = If(leafId, String.Empty)
            ' Evidence is copied field by field at construction. A null reference yields four
            ' empty strings, and later edits to the reference object don't affect the finding.
            Me.EvidenceSource = If(evidence?.Source, String.Empty)
            Me.EvidenceUrl = If(evidence?.Url, String.Empty)
            Me.EvidenceVersion = If(evidence?.Version, String.Empty)
            Me.EvidenceSection = If(evidence?.Section, String.Empty)
        End Sub

        Public ReadOnly Property Severity As EctdValidationSeverity
        Public ReadOnly Property RuleId As String
        Public ReadOnly Property Code As String
        Public ReadOnly Property Message As String
        Public ReadOnly Property SequenceNumber As String
        Public ReadOnly Property RelativePath As String
        Public ReadOnly Property LeafId As String
        Public ReadOnly Property EvidenceSource As String
        Public ReadOnly Property EvidenceUrl As String
        Public ReadOnly Property EvidenceVersion As String
        Public ReadOnly Property EvidenceSection As String

    End Class

    ''' <summary> Traceable execution status for a rule in a validation result </summary>
    Public NotInheritable Class EctdValidationRuleExecution

        Friend Sub New(ruleId As String, status As EctdValidationRuleExecutionStatus)
            Me.RuleId = If(ruleId, String.Empty)
            Me.Status = status
        End Sub

        Public ReadOnly Property RuleId As String
        Public ReadOnly Property Status As EctdValidationRuleExecutionStatus

    End Class

    ''' <summary> Immutable result of a validation run </summary>
    Public NotInheritable Class EctdValidationResult

        ''' <summary>
        ''' Friend, so only code in this assembly creates results; string inputs are normalized to
        ''' empty the same way as in findings.
        ''' </summary>
        Friend Sub New(ruleSetId As String,
                       ruleSetVersion As String,
                       profile As String,
                       region As String,
                       ectdVersion As String,
                       prerequisiteFailed As Boolean,
                       executions As IEnumerable(Of EctdValidationRuleExecution),
                       findings As IEnumerable(Of EctdValidationFinding))
            Me.RuleSetId = If(ruleSetId, String.Empty)
            Me.RuleSetVersion = If(ruleSetVersion, String.Empty)
            Me.Profile = If(profile, String.Empty)
            Me.Region = If(region, String.Empty)
            Me.EctdVersion = If(ectdVersion, String.Empty)
            Me.PrerequisiteFailed = prerequisiteFailed
            ' ToList copies the sequences, so later changes to the caller's collections don't
            ' reach this result.
            Me.Executions = New ReadOnlyCollection(Of EctdValidationRuleExecution)(executions.ToList())
            Me.Findings = New ReadOnlyCollection(Of EctdValidationFinding)(findings.ToList())
        End Sub

        Public ReadOnly Property RuleSetId As String
        Public ReadOnly Property RuleSetVersion As String
        Public ReadOnly Property Profile As String
        Public ReadOnly Property Region As String
        Public ReadOnly Property EctdVersion As String
        Public ReadOnly Property PrerequisiteFailed As Boolean

        ''' <summary> Execution status of the selected rules </summary>
        Public ReadOnly Property Executions As IReadOnlyList(Of EctdValidationRuleExecution)
        Public ReadOnly Property Findings As IReadOnlyList(Of EctdValidationFinding)

        ''' <summary> True only if no error was found; warnings/information don't invalidate the run </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                ' Only Error severity counts here. A run with only Warning or Information findings
                ' is still valid, even if some rules were skipped.
                Return Not Findings.Any(Function(item) item.Severity = EctdValidationSeverity.[Error])
            End Get
        End Property

        ''' <summary> Any rule was applied only partially or skipped after a failed prerequisite </summary>
        Public ReadOnly Property HasIncompleteEvaluation As Boolean
            Get
                ' Looks only at execution statuses. PrerequisiteFailed is reported separately and
                ' does not enter this check.
                Return Executions.Any(Function(item) item.Status = EctdValidationRuleExecutionStatus.PartiallyApplied OrElse item.Status = EctdValidationRuleExecutionStatus.SkippedPrerequisite)
            End Get
        End Property

        ''' <summary> Conclusive interpretation of the validation result </summary>
        ''' <remarks>IsValid describes only found errors; complete coverage is decided here.</remarks>
        Public ReadOnly Property IsConclusive As Boolean
            Get
                ' Example: no findings but one rule with SkippedPrerequisite gives IsValid = True
                ' and IsConclusive = False, so both flags have to be read together.
                Return Not HasIncompleteEvaluation
            End Get
        End Property

        ''' <summary> Stable deterministic JSON form for audits, tests and reports </summary>
        Public Function ToDeterministicJson(Optional indented As Boolean = True) As String
            Dim writerOptions As New JsonWriterOptions With {.Indented = indented}

            Using stream As New MemoryStream()
                Using writer As New Utf8JsonWriter(stream, writerOptions)

                    writer.WriteStartObject()
                    ' The property names and their order below are the report format. Renaming or
                    ' reordering them changes every stored audit output and breaks byte-for-byte
                    ' comparison.
                    writer.WriteNumber("schemaVersion", 1)
                    writer.WriteString("ruleSetId", RuleSetId)
                    writer.WriteString("ruleSetVersion", RuleSetVersion)
                    writer.WriteString("profile", Profile)
                    writer.WriteString("region", Region)
                    writer.WriteString("ectdVersion", EctdVersion)
                    writer.WriteBoolean("isValid", IsValid)
                    writer.WriteBoolean("isConclusive", IsConclusive)
                    writer.WriteBoolean("hasIncompleteEvaluation", HasIncompleteEvaluation)
                    writer.WriteBoolean("prerequisiteFailed", PrerequisiteFailed)

                    writer.WriteStartArray("executions")
                    ' Executions and findings are written in the order given to the constructor
                    ' and are not sorted, so determinism depends on callers supplying a stable
                    ' order.
                    For Each execution In Executions
                        writer.WriteStartObject()
                        writer.WriteString("ruleId", execution.RuleId)
                        ' Enum values are written by name, so renaming an enum member changes the
                        ' report text.
                        writer.WriteString("status", execution.Status.ToString())
                        writer.WriteEndObject()
                    Next

                    writer.WriteEndArray()
                    writer.WriteStartArray("findings")

                    For Each finding In Findings
                        writer.WriteStartObject()
                        writer.WriteString("severity", finding.Severity.ToString())
                        writer.WriteString("ruleId", finding.RuleId)
                        writer.WriteString("code", finding.Code)
                        writer.WriteString("message", finding.Message)
                        writer.WriteString("sequenceNumber", finding.SequenceNumber)
                        writer.WriteString("relativePath", finding.RelativePath)
                        writer.WriteString("leafId", finding.LeafId)
                        writer.WriteStartObject("evidence")
                        writer.WriteString("source", finding.EvidenceSource)
                        writer.WriteString("url", finding.EvidenceUrl)
                        writer.WriteString("version", finding.EvidenceVersion)
                        writer.WriteString("section", finding.EvidenceSection)
                        writer.WriteEndObject()
                        writer.WriteEndObject()
                    Next

                    writer.WriteEndArray()
                    writer.WriteEndObject()
                    ' Utf8JsonWriter buffers internally, so without this flush the stream may hold
                    ' only part of the document when it is read.
                    writer.Flush()

                    ' Indented and compact output differ byte for byte, so two reports are
                    ' comparable only when produced with the same setting.
                    Return System.Text.Encoding.UTF8.GetString(stream.ToArray())
                End Using
            End Using
        End Function

    End Class

#End Region

End Namespace
