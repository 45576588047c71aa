' Builds the fixed set of generic eCTD import checks that LorvaRo applies to imported projects.
' Create lists the rule definitions, each made through CreateRule, and wraps them in a rule set
' under the constant id and version. The assembled set goes through
' EctdValidationRuleSetLoader.Validate before it is returned. Every call builds a new list and a
' new rule set, so callers never share one instance.
Namespace Ectd.Validation

''' <summary>
''' Defines LorvaRo generic evidence-based eCTD import checks.
''' </summary>
Public NotInheritable Class EctdGenericImportRuleSets

    ''' <summary>
    ''' EctdValidationRuleRegistry keys rule sets by this id plus the version, joined with "@" and
    ''' compared case-insensitively. Registering this set twice with the same version is therefore
    ''' rejected.
    ''' </summary>
    Public Const GenericRuleSetId As String = "welromex.generic-import"
    ''' <summary>
    ''' Any other rule set with the same id needs a different version string to be registered next
    ''' to this one.
    ''' </summary>
    Public Const GenericRuleSetVersion As String = "1.1.0"

    ''' <summary>
    ''' The private constructor stops instantiation, so the class is used only through its shared
    ''' Create.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the generic rule set without duplicating project-backed analyzer checks.
    ''' </summary>
    Public Shared Function Create() As EctdValidationRuleSet
        ' Order values come in hundreds bands: integrity at 0, sequence and backbone checks from
        ' 100 to 140, leaf and lifecycle checks from 200 to 240, and paths at 300. Only the
        ' integrity and DTD rules pass their own evidence. Only the EU regional rule passes a
        ' region, "EU". Every other rule falls back to CreateRule's defaults.
        Dim rules As New List(Of EctdValidationRuleDefinition) From {
            CreateRule("GEN.INTEGRITY.001", EctdValidationRuleKind.ProjectIntegrity, EctdValidationSeverity.Error, 0, "Imported project integrity prerequisite", "Verifies the preserved import manifest and optional SHA-256 hashes.", "EctdProjectIntegrityService", "urn:lorvaro:ectd:project-integrity"),
            CreateRule("GEN.SEQUENCE.NUMBER.001", EctdValidationRuleKind.SequenceNumberFormat, EctdValidationSeverity.Error, 100, "Four-digit sequence number", "Checks the sequence-number shape supported by the native eCTD discovery model."),
            CreateRule("GEN.SEQUENCE.DUPLICATE.001", EctdValidationRuleKind.SequenceDuplicate, EctdValidationSeverity.Error, 110, "Unique sequence number", "Checks that the imported snapshot does not contain duplicate sequence numbers."),
            CreateRule("GEN.SEQUENCE.GAP.001", EctdValidationRuleKind.SequenceGap, EctdValidationSeverity.Warning, 120, "Sequence continuity", "Reports numeric gaps between imported sequence numbers."),
            CreateRule("GEN.SEQUENCE.INDEX.001", EctdValidationRuleKind.RequiredIndexXml, EctdValidationSeverity.Error, 130, "Required index.xml", "Checks the imported index.xml path and preserved file existence."),
            CreateRule("GEN.XML.INDEX.DTD.001", EctdValidationRuleKind.ImportedIndexDtd, EctdValidationSeverity.Error, 135, "Imported index.xml DTD conformance", "Validates each preserved ICH backbone against its local DTD without network access.", "ICH", "https://admin.ich.org/page/ich-electronic-common-technical-document-ectd-v322-specification-and-related-files", "3.2.2"),
            CreateRule("EU.XML.REGIONAL.DTD.001", EctdValidationRuleKind.ImportedRegionalDtd, EctdValidationSeverity.Error, 140, "Imported EU regional DTD conformance", "Validates each preserved EU regional backbone against its sequence-local DTD without network access.", "EMA eSubmission", "https://esubmission.ema.europa.eu/eumodule1/eCTD%203.2.2%20-%20EU%20M1%20Implementation%20Guide%20v3.1.1.pdf", "3.1.1", "EU"),
            CreateRule("GEN.LEAF.HREF.001", EctdValidationRuleKind.LeafHref, EctdValidationSeverity.Error, 200, "Leaf document reference", "Checks imported local href resolution and required document existence."),
            CreateRule("GEN.LEAF.CHECKSUM.001", EctdValidationRuleKind.LeafChecksum, EctdValidationSeverity.Error, 210, "Leaf checksum metadata", "Checks imported checksum metadata and recorded verification results."),
            CreateRule("GEN.LEAF.OPERATION.001", EctdValidationRuleKind.LeafOperation, EctdValidationSeverity.Error, 220, "Supported lifecycle operation", "Checks operations supported by the native eCTD lifecycle model."),
            CreateRule("GEN.LEAF.MODIFIED.001", EctdValidationRuleKind.ModifiedTargetConsistency, EctdValidationSeverity.Error, 230, "Modified target consistency", "Checks modified-file requirements and resolved earlier targets."),
            CreateRule("GEN.LIFECYCLE.CURRENT.001", EctdValidationRuleKind.CurrentViewLifecycle, EctdValidationSeverity.Warning, 240, "Current-view consistency", "Checks stored current-view counts and analyzer lifecycle findings."),
            CreateRule("GEN.PATH.RELATIVE.001", EctdValidationRuleKind.BasicRelativePath, EctdValidationSeverity.Error, 300, "Safe relative imported paths", "Checks that imported model paths remain simple relative paths.")
        }
        ' The description states that this set does not claim full EU Validation Criteria 8.2
        ' compliance, so that limit travels with the rule set itself.
        Dim ruleSet As New EctdValidationRuleSet With {
            .RuleSetId = GenericRuleSetId,
            .Version = GenericRuleSetVersion,
            .Title = "LorvaRo generic eCTD import checks",
            .Description = "Evidence-based import and lifecycle consistency checks. This rule set does not implement or claim full EU Validation Criteria 8.2 compliance.",
            .Rules = rules
        }
        ' The finished set is checked here, at creation. EctdValidationRuleRegistry.Register runs
        ' the same check again when the set is registered.
        EctdValidationRuleSetLoader.Validate(ruleSet)
        Return ruleSet
    End Function

    ''' <summary>
    ''' Omitted arguments give the evidence source "EctdAnalyzer/EctdProjectSnapshot", the
    ''' import-model URN, evidence version "1" and region "*". For example, GEN.SEQUENCE.GAP.001
    ''' gets Regions {"*"}, while EU.XML.REGIONAL.DTD.001 gets Regions {"EU"}.
    ''' </summary>
    Private Shared Function CreateRule(ruleId As String, kind As EctdValidationRuleKind, severity As EctdValidationSeverity, order As Integer, title As String, description As String, Optional source As String = "EctdAnalyzer/EctdProjectSnapshot", Optional evidenceUrl As String = "urn:lorvaro:ectd:import-model", Optional evidenceVersion As String = "1", Optional region As String = "*") As EctdValidationRuleDefinition
        ' Each rule gets its own new lists: Profiles {"ectd"}, a single region and EctdVersions
        ' {"*"}. Changing one rule's lists therefore leaves the other rules untouched.
        Return New EctdValidationRuleDefinition With {
            .RuleId = ruleId, .Kind = kind, .Severity = severity, .Order = order, .Title = title, .Description = description,
            .Profiles = New List(Of String) From {"ectd"}, .Regions = New List(Of String) From {region}, .EctdVersions = New List(Of String) From {"*"},
            .Evidence = New EctdValidationEvidenceReference With {.Source = source, .Url = evidenceUrl, .Version = evidenceVersion}
        }
    End Function

End Class

End Namespace
