' Checks an EU eCTD backbone against a fixed list of criterion identifiers. Validate runs one
' supported criterion on a fresh session. ValidateAll runs every criterion in list order against
' one shared session. In both paths the session is created, validation runs, ReconcileInventory is
' called, and only then is CoverageIncomplete read and applied to the results.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Ectd.Validation

    Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

        Private Const MaximumScannedEntries As Integer = 50000
        Private Const MaximumChecksumTextBytes As Long = 4096
        Private Const MaximumXmlCharacters As Long = 50000000
        Private Const IndexXmlPath As String = "index.xml"
        Private Const IndexChecksumPath As String = "index-md5.txt"
        Private Const RegionalXmlPath As String = "m1/eu/eu-regional.xml"
        Private Const IchDtdSystemId As String = "util/dtd/ich-ectd-3-2.dtd"
        Friend Const IchStylesheetHref As String = "util/style/ectd-2-0.xsl"
        ''' <summary>
        ''' Relative to the regional XML in m1/eu/, so "../../" climbs two folders; m1/eu/ plus this
        ''' path resolves to the same file as RegionalDtdPath.
        ''' </summary>
        Private Const RegionalDtdSystemId As String = "../../util/dtd/eu-regional.dtd"
        Private Const RegionalStylesheetHref As String = "../../util/style/eu-regional.xsl"
        Private Const RegionalDtdPath As String = "util/dtd/eu-regional.dtd"
        ''' <summary>
        ''' These byte limits equal 500 MiB and 1 GiB.
        ''' </summary>
        Private Const MaximumRegularFileBytes As Long = 524288000
        Private Const MaximumVideoFileBytes As Long = 1073741824
        Private Const XlinkNamespaceUri As String = "http://www.w3c.org/1999/xlink"
        Private Const XmlNamespaceUri As String = "http://www.w3.org/XML/1998/namespace"

        ''' <summary>
        ''' Lists the two content XML files: the index at the root and the regional file.
        ''' </summary>
        Private Shared ReadOnly ContentXmlPaths As String() = New String() {IndexXmlPath, RegionalXmlPath}

        ''' <summary>
        ''' Matching is ordinal and case-sensitive, so a name that differs only in letter case is
        ''' not treated as country-scoped.
        ''' </summary>
        Private Shared ReadOnly CountryScopedSectionNames As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal) From {
            "m1-0-cover",
            "m1-2-form",
            "m1-3-1-spc-label-pl",
            "m1-3-2-mockup",
            "m1-3-3-specimen",
            "m1-3-4-consultation",
            "m1-3-5-approved",
            "m1-responses",
            "m1-additional-data"
        }

        ''' <summary>
        ''' Matching ignores case, so "EMA" and "ema" count as the same scope value.
        ''' </summary>
        Private Shared ReadOnly NonCountryScopeValues As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "common",
            "ema",
            "edqm"
        }

        Private Shared ReadOnly IchReusableSectionAttributeNames As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal) From {
                "dosageform",
                "excipient",
                "indication",
                "manufacturer",
                "product-name",
                "substance"
            }

        ''' <summary>
        ''' Holds a single extension, matched without regard to case, so ".MP4" also counts as
        ''' video.
        ''' </summary>
        Private Shared ReadOnly VideoExtensions As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            ".mp4"
        }

        ''' <summary>
        ''' This order sets the order in which ValidateAll evaluates criteria. Validate accepts only
        ''' exact ordinal matches, so "11.bp1" or "7.1 " is rejected.
        ''' </summary>
        Private Shared ReadOnly CriterionIds As String() = New String() {
            "7.1", "7.2", "7.3", "7.4", "7.5", "7.6",
            "8.1", "8.2", "8.3",
            "9.1", "9.2", "9.3", "9.4", "9.5", "9.6", "9.7", "9.8", "9.9",
            "10.1",
            "11.1", "11.2", "11.3", "11.4", "11.5", "11.6", "11.7", "11.8", "11.9",
            "11.10", "11.11", "11.12", "11.BP1", "11.BP2", "11.BP3",
            "12.1",
            "13.1", "13.2", "13.3",
            "14.1", "14.2", "14.3", "14.4", "14.5", "14.6", "14.7", "14.8", "14.9",
            "14.BP3", "14.BP4", "14.BP5", "14.BP6", "14.BP7", "14.BP8",
            "15.BP1.1", "15.BP2.1", "15.3", "15.4", "15.5", "15.6", "15.7", "15.8", "15.9", "15.10", "15.11", "15.12",
            "15.BP1", "15.BP2", "15.BP3", "15.BP4", "15.BP5", "15.BP6",
            "16.1", "16.2", "16.3", "16.4", "16.5", "16.6", "16.7",
            "16.BP1", "16.BP2", "16.BP3", "16.BP4", "16.BP5", "16.BP6", "16.BP7", "16.BP8", "16.BP9", "16.BP10", "16.BP11"
        }

        ''' <summary>
        ''' Requires a version digit of 1 to 5 and a variant digit of 8, 9, a or b. Each pattern
        ''' here throws RegexMatchTimeoutException after one second.
        ''' </summary>
        Private Shared ReadOnly CanonicalUuidExpression As New Regex("^[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[1-5][0-9A-Fa-f]{3}-[89ABab][0-9A-Fa-f]{3}-[0-9A-Fa-f]{12}$", RegexOptions.CultureInvariant, TimeSpan.FromSeconds(1))
        ''' <summary>
        ''' Matches exactly four digits: "0001" passes, while "12" and "00001" fail.
        ''' </summary>
        Private Shared ReadOnly PhysicalSequenceExpression As New Regex("^[0-9]{4}$", RegexOptions.CultureInvariant, TimeSpan.FromSeconds(1))
        ''' <summary>
        ''' Allows lowercase letters, digits and hyphens around exactly one dot: "cover.pdf" passes,
        ''' while "Cover.pdf" and "a.b.pdf" fail.
        ''' </summary>
        Private Shared ReadOnly EctdFileNameExpression As New Regex("^[a-z0-9-]+\.[a-z0-9-]+$", RegexOptions.CultureInvariant, TimeSpan.FromSeconds(1))
        Private Shared ReadOnly EctdFolderNameExpression As New Regex("^[a-z0-9-]+$", RegexOptions.CultureInvariant, TimeSpan.FromSeconds(1))

        ''' <summary>
        ''' The private constructor blocks instances, so the class is used only through its shared
        ''' members.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Checks one criterion. An identifier outside CriterionIds throws InvalidDataException.
        ''' </summary>
        Public Shared Function Validate(
            criterionId As String,
            snapshot As EctdProjectSnapshot,
            operationContext As DossierOperationContext) As EctdEuVc82AssetValidationResult

            If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
            If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))

            ' A null criterionId finds no match here, so it throws InvalidDataException rather
            ' than ArgumentNullException.
            If Not CriterionIds.Contains(criterionId, StringComparer.Ordinal) Then
                Throw New InvalidDataException("Unsupported EU Validation Criteria backbone rule: " & criterionId)
            End If

            ' Each call builds its own session and passes no regional DTD family resolver.
            Dim Session = CreateSession(snapshot, operationContext, Nothing)
            Dim Result = ValidatePrepared(criterionId, Session, operationContext)
            ' Reconciles the inventory before CoverageIncomplete is read, the same order
            ' ValidateAll follows.
            Session.ReconcileInventory(operationContext)
            Return ApplyCoverageIncomplete(criterionId, Result, Session.CoverageIncomplete)
        End Function

        ''' <summary>
        ''' Runs every criterion on one session, so all criteria share the same inventory. The
        ''' optional resolver goes to that session.
        ''' </summary>
        Friend Shared Function ValidateAll(
            snapshot As EctdProjectSnapshot,
            operationContext As DossierOperationContext,
            Optional regionalDtdFamilyResolver As Func(Of String, String) = Nothing) _
            As IReadOnlyDictionary(Of String, EctdEuVc82AssetValidationResult)

            If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
            If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))

            Dim Session = CreateSession(snapshot, operationContext, regionalDtdFamilyResolver)
            Dim Results As New Dictionary(Of String, EctdEuVc82AssetValidationResult)(StringComparer.Ordinal)

            For Each CriterionId As String In CriterionIds
                ' Cancellation is checked before each criterion, so a cancelled run throws and
                ' returns no partial dictionary.
                operationContext.ThrowIfCancellationRequested()
                Results.Add(CriterionId, ValidatePrepared(CriterionId, Session, operationContext))
            Next

            ' Called once, after every criterion has run, so the coverage flag reflects the whole
            ' pass.
            Session.ReconcileInventory(operationContext)

            ' Once the shared inventory proves incomplete metadata coverage, no criterion can publish global proof.
            If Session.CoverageIncomplete Then
                For Each CriterionId As String In CriterionIds
                    ' Assigning to an existing key replaces that criterion's result, so all
                    ' entries are rewritten when coverage is incomplete.
                    Results(CriterionId) = ApplyCoverageIncomplete(CriterionId, Results(CriterionId), True)
                Next
            End If

            Return Results
        End Function

    End Class

End Namespace
