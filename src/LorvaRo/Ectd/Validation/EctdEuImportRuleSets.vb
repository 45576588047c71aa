' Builds the EU eCTD import rule set by appending EU Validation Criteria 8.2 rule definitions to a
' copy of the generic import rules. Create lists each criterion with its id, order, title and
' spreadsheet row, and hands each one to one of two private factories. The asset factory makes
' always-Error rules whose evidence source depends on whether the criterion is an EU Module 1
' checksum check. The backbone factory picks Warning or Error from the criterion id. The combined
' set gets this class's id and version and goes through EctdValidationRuleSetLoader.Validate
' before it is returned; no state is kept between calls.
Namespace Ectd.Validation

''' <summary>
''' Defines the EU import rule set while keeping generic and EU-specific evidence separate.
''' </summary>
Public NotInheritable Class EctdEuImportRuleSets

    ''' <summary>
    ''' Uses an id distinct from the generic set, so both sets can be registered side by side.
    ''' </summary>
    Public Const EuRuleSetId As String = "welromex.eu-import-vc82"
    ''' <summary>
    ''' This is written to the rule set's Version next to EuRuleSetId. It is separate from the
    ''' criteria version "8.2" that every rule cites in its evidence, so changing one does not
    ''' change the other.
    ''' </summary>
    Public Const EuRuleSetVersion As String = "0.9.0"

    ''' <summary>
    ''' The private constructor, together with NotInheritable, stops the class from being created or
    ''' subclassed, so its shared constants and Create are the only way to use it.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates generic import checks plus the partial EU Validation Criteria 8.2 checks.
    ''' </summary>
    Public Shared Function Create() As EctdValidationRuleSet
        ' Starts from a freshly created generic set and copies its rule list, so adding EU rules
        ' never changes the generic set's Rules. The generic orders (0-300) stay below the EU
        ' orders (401-511).
        Dim rules As New List(Of EctdValidationRuleDefinition)(EctdGenericImportRuleSets.Create().Rules)
        ' Orders run from 401 to 511 in list order, and each sourceRow is the order minus 399 (401
        ' gives row 2, 511 gives row 112). The row is cited in the evidence section. The ids
        ' "15.BP1.1" and "15.BP1" are separate rules.
        rules.AddRange(New EctdValidationRuleDefinition() {
            CreateAssetRule("1.1", 401, "ICH DTD canonical filename", 2),
            CreateAssetRule("1.2", 402, "ICH DTD canonical placement", 3),
            CreateAssetRule("1.3", 403, "ICH DTD published checksum", 4),
            CreateAssetRule("1.4", 404, "ICH DTD nondecreasing lifecycle version", 5),
            CreateAssetRule("1.5", 405, "ICH DTD out-of-order lifecycle version", 6),
            CreateAssetRule("2.1", 406, "ICH stylesheet canonical filename", 7),
            CreateAssetRule("2.2", 407, "ICH stylesheet canonical placement", 8),
            CreateAssetRule("2.3", 408, "ICH stylesheet published checksum", 9),
            CreateAssetRule("3.1", 409, "EU Module 1 DTD canonical filename", 10),
            CreateAssetRule("3.2", 410, "EU Module 1 DTD canonical placement", 11),
            CreateAssetRule("3.3", 411, "EU Module 1 DTD published checksum and current acceptability", 12),
            CreateAssetRule("3.4", 412, "EU Module 1 DTD nondecreasing lifecycle version", 13),
            CreateAssetRule("3.5", 413, "EU Module 1 DTD out-of-order lifecycle version", 14),
            CreateAssetRule("4.1", 414, "EU Module 1 leaf module canonical filename", 15),
            CreateAssetRule("4.2", 415, "EU Module 1 leaf module canonical placement", 16),
            CreateAssetRule("4.3", 416, "EU Module 1 leaf module published checksum", 17),
            CreateAssetRule("5.1", 417, "EU Module 1 envelope module canonical filename", 18),
            CreateAssetRule("5.2", 418, "EU Module 1 envelope module canonical placement", 19),
            CreateAssetRule("5.3", 419, "EU Module 1 envelope module published checksum", 20),
            CreateAssetRule("6.1", 420, "EU Module 1 stylesheet canonical filename", 21),
            CreateAssetRule("6.2", 421, "EU Module 1 stylesheet canonical placement", 22),
            CreateAssetRule("6.3", 422, "EU Module 1 stylesheet published checksum", 23),
            CreateBackboneRule("7.1", 423, "index.xml canonical placement", 24),
            CreateBackboneRule("7.2", 424, "index.xml canonical filename", 25),
            CreateBackboneRule("7.3", 425, "index.xml well-formed XML", 26),
            CreateBackboneRule("7.4", 426, "index.xml local DTD conformance", 27),
            CreateBackboneRule("7.5", 427, "index.xml canonical DTD reference", 28),
            CreateBackboneRule("7.6", 428, "index.xml canonical stylesheet reference", 29),
            CreateBackboneRule("8.1", 429, "index-md5.txt canonical placement", 30),
            CreateBackboneRule("8.2", 430, "index-md5.txt canonical filename", 31),
            CreateBackboneRule("8.3", 431, "index.xml checksum sidecar", 32),
            CreateBackboneRule("9.1", 432, "EU regional XML canonical placement", 33),
            CreateBackboneRule("9.2", 433, "EU regional XML canonical filename", 34),
            CreateBackboneRule("9.3", 434, "EU regional well-formed XML", 35),
            CreateBackboneRule("9.4", 435, "EU regional local DTD conformance", 36),
            CreateBackboneRule("9.5", 436, "EU regional canonical DTD reference", 37),
            CreateBackboneRule("9.6", 437, "EU regional canonical stylesheet reference", 38),
            CreateBackboneRule("9.7", 438, "EU regional canonical UUID", 39),
            CreateBackboneRule("9.8", 439, "EU regional lifecycle UUID continuity", 40),
            CreateBackboneRule("9.9", 440, "EU regional envelope UUID consistency", 41),
            CreateBackboneRule("10.1", 441, "lowest-level heading leaf presence", 42),
            CreateBackboneRule("11.1", 442, "leaf checksum-type MD5 value", 43),
            CreateBackboneRule("11.2", 443, "leaf regenerated MD5 checksum", 44),
            CreateBackboneRule("11.3", 444, "leaf non-empty title", 45),
            CreateBackboneRule("11.4", 445, "new, replace, and append leaf href", 46),
            CreateBackboneRule("11.5", 446, "delete leaf empty href", 47),
            CreateBackboneRule("11.6", 447, "leaf href target in current or prior sequence", 48),
            CreateBackboneRule("11.7", 448, "modified-file required by lifecycle operation", 49),
            CreateBackboneRule("11.8", 449, "new leaf empty modified-file", 50),
            CreateBackboneRule("11.9", 450, "non-country modified target in prior sequence", 51),
            CreateBackboneRule("11.10", 451, "modified target in the same CTD section", 52),
            CreateBackboneRule("11.11", 452, "leaf ID uniqueness within sequence", 53),
            CreateBackboneRule("11.12", 453, "modified target consumed only once", 54),
            CreateBackboneRule("11.BP1", 454, "country-specific modified target in prior sequence", 55),
            CreateBackboneRule("11.BP2", 455, "extended modified target in the same section", 56),
            CreateBackboneRule("11.BP3", 456, "ICH attribute boundary characters", 57),
            CreateBackboneRule("12.1", 457, "non-empty node-extension title", 58),
            CreateBackboneRule("13.1", 458, "four-digit sequence folder name", 59),
            CreateBackboneRule("13.2", 459, "sequence folder number not reused", 60),
            CreateBackboneRule("13.3", 460, "envelope sequence matches folder", 61),
            CreateBackboneRule("14.1", 461, "centralised envelope country", 62),
            CreateBackboneRule("14.2", 462, "multi-country procedure envelopes", 63),
            CreateBackboneRule("14.3", 463, "national procedure envelope", 64),
            CreateBackboneRule("14.4", 464, "CEP envelope country", 65),
            CreateBackboneRule("14.5", 465, "country-specific content envelopes", 66),
            CreateBackboneRule("14.6", 466, "initial related sequence", 67),
            CreateBackboneRule("14.7", 467, "lifecycle related sequence", 68),
            CreateBackboneRule("14.8", 468, "initial MAA INN", 69),
            CreateBackboneRule("14.9", 469, "EDQM procedure type", 70),
            CreateBackboneRule("14.BP3", 470, "delete content country envelope", 71),
            CreateBackboneRule("14.BP4", 471, "grouping and worksharing submission number", 72),
            CreateBackboneRule("14.BP5", 472, "submission number exclusion", 73),
            CreateBackboneRule("14.BP6", 473, "procedure tracking number", 74),
            CreateBackboneRule("14.BP7", 474, "grouping submission type", 75),
            CreateBackboneRule("14.BP8", 475, "worksharing submission type", 76),
            CreateBackboneRule("15.BP1.1", 476, "EU accepted file formats in Module 1", 77),
            CreateBackboneRule("15.BP2.1", 477, "EU accepted file formats in Modules 2-5", 78),
            CreateBackboneRule("15.3", 478, "sequence-relative path length", 79),
            CreateBackboneRule("15.4", 479, "file name length", 80),
            CreateBackboneRule("15.5", 480, "folder name length", 81),
            CreateBackboneRule("15.6", 481, "file name characters", 82),
            CreateBackboneRule("15.7", 482, "folder name characters", 83),
            CreateBackboneRule("15.8", 483, "unreferenced Module 1-5 files", 84),
            CreateBackboneRule("15.9", 484, "sequence root files", 85),
            CreateBackboneRule("15.10", 485, "empty folders", 86),
            CreateBackboneRule("15.11", 486, "tracking-table placement", 87),
            CreateBackboneRule("15.12", 487, "tracking-table file name", 88),
            CreateBackboneRule("15.BP1", 488, "non-video file size", 89),
            CreateBackboneRule("15.BP2", 489, "recommended folder structure", 90),
            CreateBackboneRule("15.BP3", 490, "recommended file names", 91),
            CreateBackboneRule("15.BP4", 491, "country folder name", 92),
            CreateBackboneRule("15.BP5", 492, "country file-name prefix", 93),
            CreateBackboneRule("15.BP6", 493, "video file size", 94),
            CreateBackboneRule("16.1", 494, "minimum PDF version", 95),
            CreateBackboneRule("16.2", 495, "PDF open security", 96),
            CreateBackboneRule("16.3", 496, "PDF document restrictions", 97),
            CreateBackboneRule("16.4", 497, "form PDF restrictions", 98),
            CreateBackboneRule("16.5", 498, "PDF conformance and readability", 99),
            CreateBackboneRule("16.6", 499, "eAF attachment policy", 100),
            CreateBackboneRule("16.7", 500, "interactive eAF attachments", 101),
            CreateBackboneRule("16.BP1", 501, "recommended PDF version", 102),
            CreateBackboneRule("16.BP2", 502, "same-sequence PDF link targets", 103),
            CreateBackboneRule("16.BP3", 503, "cross-sequence PDF link targets", 104),
            CreateBackboneRule("16.BP4", 504, "PDF link inherit zoom", 105),
            CreateBackboneRule("16.BP5", 505, "PDF fast web view", 106),
            CreateBackboneRule("16.BP6", 506, "PDF initial view", 107),
            CreateBackboneRule("16.BP7", 507, "relative PDF links", 108),
            CreateBackboneRule("16.BP8", 508, "bookmark pane with bookmarks", 109),
            CreateBackboneRule("16.BP9", 509, "bookmark pane without bookmarks", 110),
            CreateBackboneRule("16.BP10", 510, "ISO PDF inter-document links", 111),
            CreateBackboneRule("16.BP11", 511, "centralised product-information metadata", 112)
        })
        ' The description states partial coverage and defers to the criteria catalog for coverage
        ' status.
        Dim ruleSet As New EctdValidationRuleSet With {
            .RuleSetId = EuRuleSetId,
            .Version = EuRuleSetVersion,
            .Title = "LorvaRo EU eCTD import checks",
            .Description = "Generic import checks plus partial executable coverage of EU Validation Criteria 8.2. Coverage status remains authoritative in the exact criteria catalog.",
            .Rules = rules
        }
        ' Validated before returning, as with the generic set, so the combined list is checked as
        ' a whole.
        EctdValidationRuleSetLoader.Validate(ruleSet)
        ' Execution reaches this point only once Validate has returned. Each call builds a new
        ' list and new definition objects, and the generic part comes from its own fresh Create
        ' call. A caller can therefore change the returned set without affecting sets returned by
        ' other calls.
        Return ruleSet
    End Function

    ''' <summary>
    ''' Backbone rules apply only to region "EU" and eCTD version "3.2.2". Criterion "7.1" with row
    ''' 24 gives the section "criterion 7.1 / A24:F24".
    ''' </summary>
    Private Shared Function CreateBackboneRule(criterionId As String, order As Integer, title As String, sourceRow As Integer) As EctdValidationRuleDefinition
        ' Severity follows the criterion id: any ".BP" segment makes a Warning ("11.BP1",
        ' "15.BP1.1"), and every other criterion is an Error ("11.1").
        Return New EctdValidationRuleDefinition With {
            .RuleId = "EU.VC82." & criterionId,
            .Kind = EctdValidationRuleKind.EuVc82Backbone,
            .Severity = If(criterionId.Contains(".BP", StringComparison.Ordinal), EctdValidationSeverity.Warning, EctdValidationSeverity.Error),
            .Order = order,
            .Title = title,
            .Description = "Checks one EU Validation Criteria 8.2 requirement against preserved lifecycle metadata, XML backbones, files, folders, or PDF evidence.",
            .Profiles = New List(Of String) From {"ectd"},
            .Regions = New List(Of String) From {"EU"},
            .EctdVersions = New List(Of String) From {"3.2.2"},
            .Evidence = New EctdValidationEvidenceReference With {
                .Source = "EMA EU Validation Criteria",
                .Url = "https://esubmission.ema.europa.eu/eumodule1/eCTD%203.2.2%20-%20EU%20M1%20Validation%20Criteria%20v8.2.xlsx",
                .Version = "8.2",
                .Section = "criterion " & criterionId & " / A" & sourceRow.ToString(Globalization.CultureInfo.InvariantCulture) & ":F" & sourceRow.ToString(Globalization.CultureInfo.InvariantCulture)
            }
        }
    End Function

    ''' <summary>
    ''' Asset rules have no ".BP" check and are always Errors.
    ''' </summary>
    Private Shared Function CreateAssetRule(criterionId As String, order As Integer, title As String, sourceRow As Integer) As EctdValidationRuleDefinition
        ' Only the EU Module 1 checksum criteria 3.3, 4.3, 5.3 and 6.3 switch the evidence to the
        ' EMA Module 1 page and append the checksum-table note. For example, 3.3 gives "criterion
        ' 3.3 / A12:F12; published EU Module 1 checksum table". The ICH checksum criteria 1.3 and
        ' 2.3 keep the spreadsheet link.
        Dim usesEmaDocument As Boolean = criterionId = "3.3" OrElse criterionId = "4.3" OrElse criterionId = "5.3" OrElse criterionId = "6.3"
        ' Asset rules share the "EU.VC82." RuleId prefix with backbone rules, so the two factories
        ' must never be given the same criterion id. Asset ids run from 1.x to 6.x and backbone
        ' ids start at 7.1. Kind EuVc82RegulatoryAsset keeps them apart from backbone rules.
        ' Profiles, Regions and EctdVersions match the backbone factory, so both kinds apply to
        ' the same submissions. For a non-checksum criterion, 1.1 with row 2 gives the Section
        ' "criterion 1.1 / A2:F2" with no suffix. Formatting with the invariant culture keeps the
        ' row digits the same whatever the current culture is.
        Return New EctdValidationRuleDefinition With {
            .RuleId = "EU.VC82." & criterionId,
            .Kind = EctdValidationRuleKind.EuVc82RegulatoryAsset,
            .Severity = EctdValidationSeverity.Error,
            .Order = order,
            .Title = title,
            .Description = "Checks one regulatory-asset criterion against the preserved EU eCTD sequence.",
            .Profiles = New List(Of String) From {"ectd"},
            .Regions = New List(Of String) From {"EU"},
            .EctdVersions = New List(Of String) From {"3.2.2"},
            .Evidence = New EctdValidationEvidenceReference With {
                .Source = If(usesEmaDocument, "EMA EU Validation Criteria and Module 1 asset table", "EMA EU Validation Criteria"),
                .Url = If(usesEmaDocument, "https://esubmission.ema.europa.eu/eumodule1/index.htm", "https://esubmission.ema.europa.eu/eumodule1/eCTD%203.2.2%20-%20EU%20M1%20Validation%20Criteria%20v8.2.xlsx"),
                .Version = "8.2",
                .Section = "criterion " & criterionId & " / A" & sourceRow.ToString(Globalization.CultureInfo.InvariantCulture) & ":F" & sourceRow.ToString(Globalization.CultureInfo.InvariantCulture) & If(usesEmaDocument, "; published EU Module 1 checksum table", String.Empty)
            }
        }
    End Function

End Class

End Namespace
