' Validates an EU Module 1 write request, copies each delivered regional document into the
' sequence's m1/eu folder, then builds, saves and DTD-validates eu-regional.xml. Write drives a
' fixed order: directory and identity checks, ValidateAndBind pairing every leaf with exactly one
' placement and its section policy, copying and MD5-hashing of non-delete documents, BuildDocument
' assembling the envelope and section tree, SaveDocument, and ValidateRegionalXml reading the file
' back against the local DTD. The MD5 map keyed by leaf record ID is filled by the copy loop and
' read by BuildLeaf, so copying must finish before the document is built. Every rejection surfaces
' as an EctdSequencePackageException carrying a stable error code.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Schema
Imports LorvaRo.RegulatoryPacks

Namespace Ectd
    ''' <summary>Exact eCTD 3.2.2 EU Module 1 V3.1 regional writer.</summary>
    Friend NotInheritable Class EctdEuModule1V31Writer
        ''' <summary>
        ''' ValidateAndBind prefixes this with the four-digit sequence number, and ValidateLifecycle
        ''' expects targets of exactly its length plus five characters: "0003/m1/eu/eu-regional.xml"
        ''' is 4 + 1 + 21 = 26 characters.
        ''' </summary>
        Friend Const RegionalXmlRelativePath As String = "m1/eu/eu-regional.xml"
        ''' <summary>
        ''' Written as the DOCTYPE system ID; resolved from m1/eu it climbs two levels to the
        ''' sequence root, which is where ValidateRegionalXml expects util/dtd/eu-regional.dtd.
        ''' </summary>
        Friend Const RegionalDtdRelativePath As String = "../../util/dtd/eu-regional.dtd"
        Friend Const RegionalStylesheetRelativePath As String = "../../util/style/eu-regional.xsl"
        Friend Const IchSectionPath As String = "m1-administrative-information-and-prescribing-information"
        Friend Const IchBackboneTitle As String = "Administrative Information And Prescribing Information"
        Private Const EuNamespace As String = "http://europa.eu.int"
        Private Const XlinkNamespace As String = "http://www.w3c.org/1999/xlink"
        ''' <summary>
        ''' No byte-order mark, and the second argument makes the encoder throw on invalid
        ''' characters instead of substituting them.
        ''' </summary>
        Private Shared ReadOnly Utf8WithoutBom As New UTF8Encoding(False, True)
        ''' <summary>
        ''' Exactly four ASCII digits; used for the request's sequence number and for the sequence
        ''' prefix of lifecycle targets.
        ''' </summary>
        Private Shared ReadOnly SequenceExpression As New Regex("^[0-9]{4}$", RegexOptions.CultureInvariant)
        ''' <summary>
        ''' Hyphenated UUID text with a version digit of 1 to 5 and a variant digit of 8, 9, a or b,
        ''' in either letter case; ValidateEnvelopes also requires Guid.TryParseExact in "D" format.
        ''' </summary>
        Private Shared ReadOnly ApplicationIdentifierExpression As New Regex("^[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[1-5][0-9A-Fa-f]{3}-[89ABab][0-9A-Fa-f]{3}-[0-9A-Fa-f]{12}$", RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Only shared members exist, so the type is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' One validated triple produced by ValidateAndBind; later grouping, tree building and
        ''' BuildLeaf all read from these objects instead of re-looking things up.
        ''' </summary>
        Private NotInheritable Class PlacementBinding
            Public Sub New(placement As EctdEuModule1LeafPlacement, leaf As EctdAuthoringLeaf, policy As EctdEuModule1SectionPolicy)
                Me.Placement = placement
                Me.Leaf = leaf
                Me.Policy = policy
            End Sub

            Public ReadOnly Property Placement As EctdEuModule1LeafPlacement
            Public ReadOnly Property Leaf As EctdAuthoringLeaf
            Public ReadOnly Property Policy As EctdEuModule1SectionPolicy
        End Class

        ''' <summary>
        ''' One level of the node-extension hierarchy under a wrapper; the root has no Value,
        ''' Children are keyed by extension Key (ordinal), and Leaves hold bindings whose extension
        ''' path ends at this node.
        ''' </summary>
        Private NotInheritable Class ExtensionTreeNode
            Public Sub New(value As EctdEuModule1NodeExtension)
                Me.Value = value
            End Sub

            Public ReadOnly Property Value As EctdEuModule1NodeExtension
            Public ReadOnly Property Children As New Dictionary(Of String, ExtensionTreeNode)(StringComparer.Ordinal)
            Public ReadOnly Property Leaves As New List(Of PlacementBinding)
        End Class

        ''' <summary>
        ''' Installed only during DTD validation so the DTD and anything it references can be read
        ''' only from existing local files under the util root.
        ''' </summary>
        Private NotInheritable Class LocalOnlyXmlResolver
            Inherits XmlResolver
            Private ReadOnly _root As String

            Public Sub New(rootPath As String)
                ' Normalized once without a trailing separator so every containment check compares
                ' against the same root text.
                _root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(rootPath))
            End Sub

            ''' <summary>
            ''' Supplied credentials are discarded; nothing is stored for later requests.
            ''' </summary>
            Public Overrides WriteOnly Property Credentials As Net.ICredentials
                Set(value As Net.ICredentials)
                End Set
            End Property

            Public Overrides Function GetEntity(absoluteUri As Uri, role As String, ofObjectToReturn As Type) As Object
                ' Non-file URIs, such as http, are refused before any access is attempted.
                If absoluteUri Is Nothing OrElse Not absoluteUri.IsFile Then
                    Throw PackageError("EU_MODULE1_DTD_RESOLUTION_BLOCKED", "Only local EU Module 1 DTD resources may be resolved.")
                End If

                ' GetFullPath collapses ".." segments, so a reference like util/dtd/../../x is
                ' judged by where it really points.
                Dim normalizedPath As String = Path.GetFullPath(absoluteUri.LocalPath)
                If Not EctdSequencePackageService.IsStrictlyInside(_root, normalizedPath) OrElse Not File.Exists(normalizedPath) Then
                    Throw PackageError("EU_MODULE1_DTD_RESOLUTION_BLOCKED", "An EU Module 1 DTD resource escaped the local util boundary.", normalizedPath)
                End If

                ' Containment is textual, so this also rejects links inside the root that would
                ' redirect the read elsewhere.
                EctdSequencePackageService.EnsureNoReparsePoints(_root, normalizedPath)
                Return New FileStream(normalizedPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            End Function
        End Class

        ''' <summary>Writes one verified regional file and its constant regulatory backbone.</summary>
        Friend Shared Function Write(request As EctdEuModule1WriteRequest, Optional operationContext As DossierOperationContext = Nothing) As EctdEuModule1WriteResult
            ' A null request is rejected before any directory is touched.
            If request Is Nothing Then
                Throw PackageError("EU_MODULE1_REQUEST_REQUIRED", "An EU Module 1 write request is required.")
            End If

            ' Without a caller context a publish-kind context is created; all cancellation checks
            ' and progress reports go through it.
            Dim context As DossierOperationContext = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdSequencePublish, Nothing))
            context.ThrowIfCancellationRequested()

            ' Both directories must already exist; the returned full paths have no trailing
            ' separator.
            Dim projectFolder As String = ExistingDirectory(request.ProjectFolder, "EU_MODULE1_PROJECT_MISSING")
            Dim sequenceRoot As String = ExistingDirectory(request.SequenceRoot, "EU_MODULE1_SEQUENCE_ROOT_MISSING")
            ' Checked from the drive root so no reparse point anywhere along either path is
            ' accepted.
            EctdSequencePackageService.EnsureNoReparsePoints(Path.GetPathRoot(projectFolder), projectFolder)
            EctdSequencePackageService.EnsureNoReparsePoints(Path.GetPathRoot(sequenceRoot), sequenceRoot)

            ' The sequence ID is normalized to lowercase 32-digit "N" form, and leaves are later
            ' compared against this exact text.
            Dim sequenceId As String = RequiredGuid(request.SequenceId)
            Dim sequenceNumber As String = RequiredSequenceNumber(request.SequenceNumber)
            Dim bindings As List(Of PlacementBinding) = ValidateAndBind(request, sequenceId, sequenceNumber)

            ' The m1/eu folder is created before copying; the reparse check runs afterward so an
            ' existing linked folder is still caught.
            Dim euRoot As String = Path.Combine(sequenceRoot, "m1", "eu")
            Directory.CreateDirectory(euRoot)
            EctdSequencePackageService.EnsureNoReparsePoints(sequenceRoot, euRoot)

            Dim deliveredDocumentPaths As New List(Of String)()
            ' Filled with the MD5 of each copied file and consumed by BuildLeaf; ValidateAndBind
            ' has already made record IDs unique, so Add cannot collide.
            Dim documentMd5ByLeaf As New Dictionary(Of String, String)(StringComparer.Ordinal)
            ' Delete leaves carry no document and are skipped; ordinal ordering by document path
            ' makes the copy order repeatable.
            For Each binding As PlacementBinding In bindings.Where(Function(item) item.Leaf.Operation <> EctdLeafOperation.DeleteDocument).OrderBy(Function(item) item.Placement.DocumentPath, StringComparer.Ordinal)
                context.ThrowIfCancellationRequested()
                ' Locates the project's stored receipt for this sequence, document and leaf, which
                ' CopyVerifiedDocument then checks while copying.
                Dim receiptPath As String = EctdSequencePackageService.ResolveProjectReceipt(projectFolder, sequenceId, binding.Leaf.Document, binding.Leaf.LeafId)
                ' Placement paths use forward slashes; they are converted to the local separator
                ' and fully resolved so the containment check below sees the real destination.
                Dim destination As String = Path.GetFullPath(Path.Combine(euRoot, binding.Placement.DocumentPath.Replace("/"c, Path.DirectorySeparatorChar)))
                If Not EctdSequencePackageService.IsStrictlyInside(euRoot, destination) Then
                    Throw PackageError("EU_MODULE1_DOCUMENT_DESTINATION_INVALID", "A regional document escaped the m1/eu package boundary.", binding.Placement.DocumentPath)
                End If

                ' Subfolders named in the placement path are created on demand.
                Directory.CreateDirectory(Path.GetDirectoryName(destination))
                EctdSequencePackageService.CopyVerifiedDocument(receiptPath, destination, binding.Leaf.Document, binding.Leaf.LeafId, context)
                ' The hash is taken from the destination copy, so the checksum written to the XML
                ' describes the delivered bytes.
                documentMd5ByLeaf.Add(binding.Leaf.LeafRecordId, EctdSequencePackageService.ComputeMd5(destination, context))
                deliveredDocumentPaths.Add(binding.Placement.DocumentPath)
            Next

            ' Reports the writing step with zero counts before the XML work begins.
            context.Report("ectd-eu-module1.write", 0L, 0L, "")

            ' Building needs the finished MD5 map; saving uses CreateNew, so an existing
            ' eu-regional.xml in this folder makes the write fail instead of overwriting it.
            Dim regionalDocument As XDocument = BuildDocument(request.Metadata, bindings, request.Policy, sequenceNumber, documentMd5ByLeaf)
            Dim regionalXmlPath As String = Path.Combine(euRoot, "eu-regional.xml")
            SaveDocument(regionalDocument, regionalXmlPath)
            ' Validation reads the saved file back from disk, so the hash below is computed only
            ' for XML that passed the DTD.
            ValidateRegionalXml(sequenceRoot, regionalXmlPath, context)
            Dim regionalXmlMd5 As String = EctdSequencePackageService.ComputeMd5(regionalXmlPath, context)

            ' The backbone leaf ID is derived from the sequence ID, so the same sequence always
            ' yields the same ID; delivered paths are returned sorted ordinally.
            Return New EctdEuModule1WriteResult(
                RegionalXmlRelativePath,
                regionalXmlMd5,
                CreateBackboneLeafId(sequenceId),
                deliveredDocumentPaths.OrderBy(Function(item) item, StringComparer.Ordinal))
        End Function

        Private Shared Function ValidateAndBind(request As EctdEuModule1WriteRequest,
                                                sequenceId As String,
                                                sequenceNumber As String) As List(Of PlacementBinding)
            ' Policy and metadata are both needed before any identity comparison can run.
            If request.Policy Is Nothing OrElse request.Metadata Is Nothing Then
                Throw PackageError("EU_MODULE1_POLICY_OR_METADATA_REQUIRED", "EU Module 1 metadata and its exact policy are required.")
            End If
            ' Only profile "ectd-eu-3.2.2-m1-3.1.1" with DTD "3.1" and metadata schema version 1
            ' are accepted, and the metadata's DTD version must equal the policy's.
            If request.Policy.ProfileId <> "ectd-eu-3.2.2-m1-3.1.1" OrElse
               request.Policy.DtdVersion <> "3.1" OrElse
               request.Metadata.SchemaVersion <> 1 OrElse
               request.Metadata.DtdVersion <> request.Policy.DtdVersion Then
                Throw PackageError("EU_MODULE1_IDENTITY_MISMATCH", "EU Module 1 metadata and policy identities do not match DTD 3.1.")
            End If

            ' Envelopes are checked first, so an envelope fault is reported before any leaf fault.
            ValidateEnvelopes(request.Metadata.Envelopes, request.Policy.ControlledValues)

            ' A null leaf or placement collection becomes empty; zero leaves, or counts that
            ' differ, are rejected immediately.
            Dim leaves As List(Of EctdAuthoringLeaf) = (If(request.Leaves, Array.Empty(Of EctdAuthoringLeaf)())).ToList()
            Dim placements As List(Of EctdEuModule1LeafPlacement) = If(request.Metadata.Placements, New List(Of EctdEuModule1LeafPlacement)())
            If leaves.Count = 0 OrElse placements.Count <> leaves.Count Then
                Throw PackageError("EU_MODULE1_PLACEMENT_COVERAGE_INVALID", "Every regional leaf must have exactly one EU Module 1 placement, including a cover leaf.")
            End If

            ' ToDictionary throws if the policy lists the same section ID twice.
            Dim sectionsById As Dictionary(Of String, EctdEuModule1SectionPolicy) =
                request.Policy.Sections.ToDictionary(Function(item) item.SectionId, StringComparer.Ordinal)
            Dim leavesById As New Dictionary(Of String, EctdAuthoringLeaf)(StringComparer.Ordinal)
            Dim xmlIds As New HashSet(Of String)(StringComparer.Ordinal)
            ' For sequence "0003" this is "0003/m1/eu/eu-regional.xml"; every leaf must name
            ' exactly this source backbone.
            Dim expectedRegionalPath As String = sequenceNumber & "/" & RegionalXmlRelativePath

            ' Rejects null leaves, leaves of another sequence, the wrong backbone role or source
            ' path, and repeated record IDs via TryAdd; leaf sequence IDs must already be in
            ' lowercase "N" form to equal sequenceId.
            For Each leaf As EctdAuthoringLeaf In leaves
                If leaf Is Nothing OrElse leaf.SequenceId <> sequenceId OrElse
                   leaf.BackboneRole <> "regional-module-1" OrElse
                   EctdSequencePackageService.NormalizeVirtualPath(leaf.SourceXmlVirtualPath) <> expectedRegionalPath OrElse
                   Not leavesById.TryAdd(leaf.LeafRecordId, leaf) Then
                    Throw PackageError("EU_MODULE1_LEAF_IDENTITY_INVALID", "A regional leaf identity or source backbone is invalid.")
                End If
                ' The record ID must already be canonical lowercase "N" text, since the normalized
                ' value must equal the stored one; an unparsable ID throws from RequiredGuid.
                If RequiredGuid(leaf.LeafRecordId) <> leaf.LeafRecordId OrElse
                   leaf.Revision < 1L OrElse
                   String.IsNullOrWhiteSpace(leaf.Title) Then
                    Throw PackageError("EU_MODULE1_LEAF_IDENTITY_INVALID", "A regional leaf record, revision or title is invalid.")
                End If
                ' Leaf IDs become XML ID attributes, so each must be an NCName and unique among
                ' all leaves.
                VerifyXmlId(leaf.LeafId, "EU_MODULE1_LEAF_XML_ID_INVALID")
                If Not xmlIds.Add(leaf.LeafId) Then
                    Throw PackageError("EU_MODULE1_LEAF_XML_ID_DUPLICATE", "EU Module 1 leaf XML IDs must be unique.", leaf.LeafId)
                End If
                ValidateLifecycle(leaf, sequenceNumber)
            Next

            Dim bindings As New List(Of PlacementBinding)()
            ' Case-insensitive, so "a.pdf" and "A.pdf" count as the same delivered path and the
            ' second is rejected.
            Dim deliveredPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim placedLeafIds As New HashSet(Of String)(StringComparer.Ordinal)
            ' Seeded with the leaf IDs so a node-extension ID cannot reuse any leaf ID.
            Dim placedXmlIds As New HashSet(Of String)(xmlIds, StringComparer.Ordinal)
            ' Remembers extension tree paths already checked, so a node shared by several
            ' placements has its ID validated and registered once.
            Dim ensuredExtensionNodes As New HashSet(Of String)(StringComparer.Ordinal)
            For Each placement As EctdEuModule1LeafPlacement In placements
                ' With counts already equal, rejecting null and repeated record IDs makes
                ' placements and leaves one-to-one.
                If placement Is Nothing OrElse Not placedLeafIds.Add(placement.LeafRecordId) Then
                    Throw PackageError("EU_MODULE1_PLACEMENT_DUPLICATE", "A regional leaf placement is missing or duplicated.")
                End If

                Dim leaf As EctdAuthoringLeaf = Nothing
                ' A placement made against an older or newer leaf revision is rejected rather than
                ' silently applied.
                If Not leavesById.TryGetValue(placement.LeafRecordId, leaf) OrElse placement.ExpectedLeafRevision <> leaf.Revision Then
                    Throw PackageError("EU_MODULE1_LEAF_REVISION_MISMATCH", "A regional leaf placement does not match the current leaf revision.", placement.LeafRecordId)
                End If

                Dim section As EctdEuModule1SectionPolicy = Nothing
                ' The placement's SectionCode is looked up by the policy's SectionId.
                If Not sectionsById.TryGetValue(placement.SectionCode, section) Then
                    Throw PackageError("EU_MODULE1_SECTION_NOT_ALLOWED", "The regional section is not declared by the exact policy.", placement.SectionCode)
                End If

                ValidatePlacement(placement, leaf, section, request.Policy.ControlledValues)
                ' Delete leaves have no path, so only delivered documents take part in the
                ' uniqueness check.
                If leaf.Operation <> EctdLeafOperation.DeleteDocument AndAlso
                   Not deliveredPaths.Add(placement.DocumentPath) Then
                    Throw PackageError("EU_MODULE1_DOCUMENT_PATH_DUPLICATE", "Regional document paths must be unique.", placement.DocumentPath)
                End If

                ' Mirrors BuildDocument's grouping: for section "s" with a specific wrapper for
                ' country "C" and extension keys k1, k2, the paths checked are "s|C/k1" and then
                ' "s|C/k1/k2".
                Dim extensionTreePath As String = section.SectionId & "|" & WrapperGroupingKey(section.Wrapper, placement)
                For Each extensionNode As EctdEuModule1NodeExtension In placement.NodeExtensions
                    extensionTreePath &= "/" & extensionNode.Key
                    ' Only the first placement reaching a path has the node's XmlId verified;
                    ' conflicting metadata from later placements is rejected by
                    ' BuildExtensionTree.
                    If extensionNode.XmlId.Length > 0 AndAlso ensuredExtensionNodes.Add(extensionTreePath) Then
                        VerifyXmlId(extensionNode.XmlId, "EU_MODULE1_NODE_XML_ID_INVALID")
                        If Not placedXmlIds.Add(extensionNode.XmlId) Then
                            Throw PackageError("EU_MODULE1_XML_ID_DUPLICATE", "EU Module 1 XML IDs must be unique.", extensionNode.XmlId)
                        End If
                    End If
                    ' The extension language is optional; when given it must be in the policy's
                    ' language list.
                    If extensionNode.XmlLanguage.Length > 0 AndAlso
                       Not Contains(request.Policy.ControlledValues.Languages, extensionNode.XmlLanguage) Then
                        Throw PackageError("EU_MODULE1_LANGUAGE_NOT_ALLOWED", "A node-extension language is not allowed by the exact policy.")
                    End If
                Next
                bindings.Add(New PlacementBinding(placement, leaf, section))
            Next

            ' Every leaf must have been placed, and at least one binding must sit in the
            ' "m1-0-cover" section.
            If placedLeafIds.Count <> leavesById.Count OrElse Not bindings.Any(Function(item) item.Policy.SectionId = "m1-0-cover") Then
                Throw PackageError("EU_MODULE1_COVER_REQUIRED", "EU Module 1 requires at least one placed cover leaf.")
            End If
            ' The "m1-6-1-non-gmo" and "m1-6-2-gmo" sections are mutually exclusive within one
            ' sequence.
            If bindings.Any(Function(item) item.Policy.SectionId = "m1-6-1-non-gmo") AndAlso
               bindings.Any(Function(item) item.Policy.SectionId = "m1-6-2-gmo") Then
                Throw PackageError("EU_MODULE1_ENVIRONMENT_BRANCH_CONFLICT", "Only one EU environmental-risk branch may be present.")
            End If
            Return bindings
        End Function

        ''' <summary>
        ''' Leaves sharing a key share one wrapper element: "specific" groups by country, "pi-doc"
        ''' by country, language and type joined as "C|L|T", and any other wrapper returns empty so
        ''' all leaves sit directly in the section.
        ''' </summary>
        Private Shared Function WrapperGroupingKey(wrapper As String, placement As EctdEuModule1LeafPlacement) As String
            If wrapper = "specific" Then Return placement.CountryCode
            If wrapper = "pi-doc" Then
                Return placement.CountryCode & "|" & placement.LanguageCode & "|" & placement.DocumentTypeCode
            End If
            Return String.Empty
        End Function

        Private Shared Sub ValidateEnvelopes(envelopes As IEnumerable(Of EctdEuModule1Envelope),
                                             controlled As EctdEuModule1ControlledValues)
            ' A null envelope collection becomes empty and fails the at-least-one rule.
            Dim values As List(Of EctdEuModule1Envelope) = If(envelopes, Array.Empty(Of EctdEuModule1Envelope)()).ToList()
            If values.Count = 0 Then
                Throw PackageError("EU_MODULE1_ENVELOPE_REQUIRED", "At least one EU Module 1 envelope is required.")
            End If
            For Each envelope As EctdEuModule1Envelope In values
                If envelope Is Nothing Then
                    Throw PackageError("EU_MODULE1_ENVELOPE_INCOMPLETE", "An EU Module 1 envelope is incomplete.")
                End If
                Dim parsedApplication As Guid
                ' A null identifier is tested as empty and fails the pattern; the pattern and the
                ' exact "D" parse together require hyphenated UUID text.
                If Not ApplicationIdentifierExpression.IsMatch(If(envelope.ApplicationIdentifier, String.Empty)) OrElse
                   Not Guid.TryParseExact(envelope.ApplicationIdentifier, "D", parsedApplication) Then
                    Throw PackageError("EU_MODULE1_IDENTIFIER_INVALID", "The EU Module 1 application identifier must be a canonical UUID.")
                End If
                ' Submission mode is optional and checked only when non-empty; every other code
                ' must appear in its controlled list, and a missing list rejects all values.
                If Not Contains(controlled.EnvelopeCountries, envelope.CountryCode) OrElse
                   Not Contains(controlled.SubmissionTypes, envelope.SubmissionType) OrElse
                   (envelope.SubmissionMode.Length > 0 AndAlso Not Contains(controlled.SubmissionModes, envelope.SubmissionMode)) OrElse
                   Not Contains(controlled.SubmissionUnitTypes, envelope.SubmissionUnitType) OrElse
                   Not Contains(controlled.AgencyCodes, envelope.AgencyCode) OrElse
                   Not Contains(controlled.ProcedureTypes, envelope.ProcedureType) Then
                    Throw PackageError("EU_MODULE1_ENVELOPE_VALUE_NOT_ALLOWED", "An envelope value is not allowed by the exact policy.")
                End If
                ' Applicant and description must have visible text, and tracking numbers, invented
                ' names and related sequences must each have at least one entry.
                If String.IsNullOrWhiteSpace(envelope.ApplicationIdentifier) OrElse
                   String.IsNullOrWhiteSpace(envelope.Applicant) OrElse
                   String.IsNullOrWhiteSpace(envelope.SubmissionDescription) OrElse
                   envelope.ProcedureTrackingNumbers Is Nothing OrElse envelope.ProcedureTrackingNumbers.Count = 0 OrElse
                   envelope.InventedNames Is Nothing OrElse envelope.InventedNames.Count = 0 OrElse
                   envelope.RelatedSequences Is Nothing OrElse envelope.RelatedSequences.Count = 0 Then
                    Throw PackageError("EU_MODULE1_ENVELOPE_INCOMPLETE", "An EU Module 1 envelope is incomplete.")
                End If
            Next
            ' Compared ordinally, so the same UUID written in different letter case counts as two
            ' identifiers and is rejected.
            If values.Select(Function(item) item.ApplicationIdentifier).Distinct(StringComparer.Ordinal).Count() <> 1 Then
                Throw PackageError("EU_MODULE1_IDENTIFIER_MISMATCH", "The application UUID must be identical in every EU Module 1 envelope.")
            End If
        End Sub

        ''' <summary>
        ''' Checks one placement against its section's wrapper kind and its leaf's operation;
        ''' ValidateAndBind calls it for every placement before binding.
        ''' </summary>
        Friend Shared Sub ValidatePlacement(placement As EctdEuModule1LeafPlacement,
                                             leaf As EctdAuthoringLeaf,
                                             policy As EctdEuModule1SectionPolicy,
                                             controlled As EctdEuModule1ControlledValues)
            ' The leaf language is optional; when given it must be a controlled language.
            If placement.LeafXmlLanguage.Length > 0 AndAlso Not Contains(controlled.Languages, placement.LeafXmlLanguage) Then
                Throw PackageError("EU_MODULE1_LANGUAGE_NOT_ALLOWED", "A leaf language is not allowed by the exact policy.")
            End If
            Select Case policy.Wrapper
                Case "specific"
                    ' A specific wrapper needs an allowed placement country and must leave
                    ' language and document type empty.
                    If Not Contains(controlled.PlacementCountries, placement.CountryCode) OrElse
                       placement.LanguageCode.Length > 0 OrElse placement.DocumentTypeCode.Length > 0 Then
                        Throw PackageError("EU_MODULE1_SPECIFIC_PLACEMENT_INVALID", "A specific placement requires only an allowed country.")
                    End If
                Case "pi-doc"
                    ' A pi-doc wrapper needs all three codes, each from its own controlled list.
                    If Not Contains(controlled.PlacementCountries, placement.CountryCode) OrElse
                       Not Contains(controlled.Languages, placement.LanguageCode) OrElse
                       Not Contains(controlled.PiDocumentTypes, placement.DocumentTypeCode) Then
                        Throw PackageError("EU_MODULE1_PI_PLACEMENT_INVALID", "A pi-doc placement requires allowed country, language and document type values.")
                    End If
                Case "direct"
                    ' A direct placement carries no wrapper codes because no wrapper element is
                    ' written for it.
                    If placement.CountryCode.Length > 0 OrElse placement.LanguageCode.Length > 0 OrElse placement.DocumentTypeCode.Length > 0 Then
                        Throw PackageError("EU_MODULE1_DIRECT_PLACEMENT_INVALID", "A direct placement cannot carry wrapper attributes.")
                    End If
                Case Else
                    Throw PackageError("EU_MODULE1_WRAPPER_INVALID", "The EU Module 1 wrapper kind is invalid.")
            End Select

            ' A delete leaf must have neither path nor document and returns early, skipping the
            ' path check below.
            If leaf.Operation = EctdLeafOperation.DeleteDocument Then
                If placement.DocumentPath.Length > 0 OrElse leaf.Document IsNot Nothing Then
                    Throw PackageError("EU_MODULE1_DELETE_DOCUMENT_NOT_ALLOWED", "A deleted regional leaf cannot carry a document path or receipt.")
                End If
                Return
            End If

            ' Any other operation needs both a path and a document receipt.
            If placement.DocumentPath.Length = 0 OrElse leaf.Document Is Nothing Then
                Throw PackageError("EU_MODULE1_DOCUMENT_REQUIRED", "A non-delete regional leaf requires a document path and immutable receipt.")
            End If
            ' Called for its checks only; the result is discarded, so the placement path as given
            ' is what becomes the xlink href.
            EctdSequencePackageService.NormalizeSafeRelativePath(placement.DocumentPath, "EU_MODULE1_DOCUMENT_PATH_INVALID")
        End Sub

        Private Shared Sub ValidateLifecycle(leaf As EctdAuthoringLeaf, sequenceNumber As String)
            ' A new leaf starts a lifecycle and so must not name a target.
            If leaf.Operation = EctdLeafOperation.NewDocument Then
                If leaf.Target IsNot Nothing Then
                    Throw PackageError("EU_MODULE1_NEW_TARGET_NOT_ALLOWED", "A new regional leaf cannot identify a lifecycle target.")
                End If
                Return
            End If
            If leaf.Target Is Nothing Then
                Throw PackageError("EU_MODULE1_TARGET_REQUIRED", "A non-new regional leaf requires a lifecycle target.")
            End If
            ' For current sequence "0005", "0003/m1/eu/eu-regional.xml" passes; "0005/..." and
            ' "0006/..." fail because the four-digit prefix must sort before the current number,
            ' which for equal-length digit strings is numeric order.
            Dim targetPath As String = EctdSequencePackageService.NormalizeVirtualPath(leaf.Target.SourceXmlVirtualPath)
            If targetPath.Length <> RegionalXmlRelativePath.Length + 5 OrElse
               Not targetPath.EndsWith("/" & RegionalXmlRelativePath, StringComparison.Ordinal) OrElse
               Not SequenceExpression.IsMatch(targetPath.Substring(0, 4)) OrElse
               String.CompareOrdinal(targetPath.Substring(0, 4), sequenceNumber) >= 0 Then
                Throw PackageError("EU_MODULE1_TARGET_INVALID", "A regional lifecycle target must reference an earlier canonical eu-regional.xml.")
            End If
            ' The target leaf ID must be an NCName like every other XML ID written here.
            VerifyXmlId(leaf.Target.LeafId, "EU_MODULE1_TARGET_ID_INVALID")
        End Sub

        ''' <summary>
        ''' Assembles the eu-backbone root, the envelope block and the m1-eu section tree, then
        ''' wraps them in a document with DOCTYPE and stylesheet instruction.
        ''' </summary>
        Private Shared Function BuildDocument(metadata As EctdEuModule1Metadata,
                                              bindings As IReadOnlyList(Of PlacementBinding),
                                              policy As EctdEuModule1Policy,
                                              sequenceNumber As String,
                                              documentMd5 As IReadOnlyDictionary(Of String, String)) As XDocument
            Dim eu As XNamespace = EuNamespace
            Dim xlink As XNamespace = XlinkNamespace
            ' The explicit xmlns attributes fix the prefixes, so the root serializes as
            ' eu:eu-backbone to match the DOCTYPE name; children are created without a namespace.
            Dim root As New XElement(eu + "eu-backbone",
                New XAttribute(XNamespace.Xmlns + "eu", EuNamespace),
                New XAttribute(XNamespace.Xmlns + "xlink", XlinkNamespace),
                New XAttribute("dtd-version", "3.1"))
            root.Add(BuildEnvelope(metadata.Envelopes, sequenceNumber))

            Dim [module] As New XElement("m1-eu")
            root.Add([module])
            ' Ancestor elements are cached by slash-joined parent path, with the empty key meaning
            ' m1-eu, so sibling sections reuse one shared parent element.
            Dim ancestors As New Dictionary(Of String, XElement)(StringComparer.Ordinal) From {{String.Empty, [module]}}
            ' Sections are grouped by ID and ordered by policy rank; an ancestor is appended when
            ' the first section that needs it is written.
            For Each sectionGroup In bindings.GroupBy(Function(item) item.Policy.SectionId).OrderBy(Function(groupValue) groupValue.First().Policy.Rank)
                Dim sectionPolicy As EctdEuModule1SectionPolicy = sectionGroup.First().Policy
                Dim parent As XElement = [module]
                Dim parentPath As String = String.Empty
                ' For ParentPath ["a", "b"] the cache keys are "a" and then "a/b".
                For Each ancestorId As String In sectionPolicy.ParentPath
                    parentPath = If(parentPath.Length = 0, ancestorId, parentPath & "/" & ancestorId)
                    Dim ancestor As XElement = Nothing
                    If Not ancestors.TryGetValue(parentPath, ancestor) Then
                        ancestor = New XElement(ancestorId)
                        parent.Add(ancestor)
                        ancestors.Add(parentPath, ancestor)
                    End If
                    parent = ancestor
                Next

                ' Grouping by section ID guarantees one element per section regardless of how many
                ' leaves it holds.
                Dim sectionElement As New XElement(sectionPolicy.SectionId)
                parent.Add(sectionElement)
                WriteSectionContent(sectionElement, sectionGroup.ToList(), sectionPolicy.Wrapper, xlink, documentMd5)
            Next

            ' Nodes are added in output order: declaration, DOCTYPE with the relative DTD path,
            ' stylesheet instruction, then the root.
            Dim document As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            document.Add(New XDocumentType("eu:eu-backbone", Nothing, RegionalDtdRelativePath, Nothing))
            document.Add(New XProcessingInstruction("xml-stylesheet", "href=""../../util/style/eu-regional.xsl"" type=""text/xsl"""))
            document.Add(root)
            Return document
        End Function

        Private Shared Function BuildEnvelope(envelopes As IEnumerable(Of EctdEuModule1Envelope), sequenceNumber As String) As XElement
            ' One envelope element is written per input envelope, all under a single eu-envelope.
            Dim result As New XElement("eu-envelope")
            For Each envelope As EctdEuModule1Envelope In envelopes
                Dim submission As New XElement("submission", New XAttribute("type", envelope.SubmissionType))
                ' Mode and submission number are written only when non-empty; procedure-tracking
                ' always gets one number child per tracking number.
                If envelope.SubmissionMode.Length > 0 Then
                    submission.Add(New XAttribute("mode", envelope.SubmissionMode))
                End If
                If envelope.SubmissionNumber.Length > 0 Then
                    submission.Add(New XElement("number", envelope.SubmissionNumber))
                End If
                submission.Add(New XElement("procedure-tracking", envelope.ProcedureTrackingNumbers.Select(Function(item) New XElement("number", item))))

                ' Children are added in exactly the order written here and below, which is the
                ' order they appear in the file.
                Dim envelopeElement As New XElement("envelope",
                    New XAttribute("country", envelope.CountryCode),
                    New XElement("identifier", envelope.ApplicationIdentifier),
                    submission,
                    New XElement("submission-unit", New XAttribute("type", envelope.SubmissionUnitType)),
                    New XElement("applicant", envelope.Applicant),
                    New XElement("agency", New XAttribute("code", envelope.AgencyCode)),
                    New XElement("procedure", New XAttribute("type", envelope.ProcedureType)))
                envelopeElement.Add(envelope.InventedNames.Select(Function(item) New XElement("invented-name", item)))
                ' INN names may be empty, in which case no inn elements are written.
                envelopeElement.Add(envelope.InnNames.Select(Function(item) New XElement("inn", item)))
                ' Every envelope carries the current sequence number, not a per-envelope value.
                envelopeElement.Add(New XElement("sequence", sequenceNumber))
                envelopeElement.Add(envelope.RelatedSequences.Select(Function(item) New XElement("related-sequence", item)))
                envelopeElement.Add(New XElement("submission-description", envelope.SubmissionDescription))
                result.Add(envelopeElement)
            Next
            Return result
        End Function

        Private Shared Sub WriteSectionContent(section As XElement,
                                               bindings As IReadOnlyList(Of PlacementBinding),
                                               wrapper As String,
                                               xlink As XNamespace,
                                               documentMd5 As IReadOnlyDictionary(Of String, String))
            ' Wrapper groups are written in ordinal key order so output is repeatable; for direct
            ' sections the single empty-key group writes straight into the section.
            For Each wrapperGroup In bindings.GroupBy(Function(item) WrapperGroupingKey(wrapper, item.Placement), StringComparer.Ordinal).OrderBy(Function(item) item.Key, StringComparer.Ordinal)
                Dim parent As XElement = section
                If wrapper = "specific" Then
                    ' All bindings in a group share the country because the key is the country.
                    parent = New XElement("specific", New XAttribute("country", wrapperGroup.First().Placement.CountryCode))
                    section.Add(parent)
                ElseIf wrapper = "pi-doc" Then
                    Dim placement As EctdEuModule1LeafPlacement = wrapperGroup.First().Placement
                    ' The language goes into xml:lang through the reserved XML namespace rather
                    ' than a plain attribute.
                    parent = New XElement("pi-doc",
                        New XAttribute("country", placement.CountryCode),
                        New XAttribute(XNamespace.Xml + "lang", placement.LanguageCode),
                        New XAttribute("type", placement.DocumentTypeCode))
                    section.Add(parent)
                End If

                ' Each wrapper group gets its own extension tree, so identical keys under
                ' different wrappers stay separate.
                Dim tree As ExtensionTreeNode = BuildExtensionTree(wrapperGroup.ToList())
                WriteTree(parent, tree, xlink, documentMd5)
            Next
        End Sub

        Private Shared Function BuildExtensionTree(bindings As IEnumerable(Of PlacementBinding)) As ExtensionTreeNode
            Dim root As New ExtensionTreeNode(Nothing)
            ' Sorting by the joined key path, then leaf ID, makes node creation repeatable: a leaf
            ' with path "k1" is processed before one with "k1/k2".
            For Each binding As PlacementBinding In bindings.OrderBy(Function(item) String.Join("/", item.Placement.NodeExtensions.Select(Function(node) node.Key)), StringComparer.Ordinal).ThenBy(Function(item) item.Leaf.LeafId, StringComparer.Ordinal)
                Dim current As ExtensionTreeNode = root
                For Each node As EctdEuModule1NodeExtension In binding.Placement.NodeExtensions
                    Dim child As ExtensionTreeNode = Nothing
                    ' The first binding to reach a key fixes that node's title, ID and language; a
                    ' later binding with different values throws.
                    If Not current.Children.TryGetValue(node.Key, child) Then
                        child = New ExtensionTreeNode(node)
                        current.Children.Add(node.Key, child)
                    ElseIf child.Value.Title <> node.Title OrElse
                           child.Value.XmlId <> node.XmlId OrElse
                           child.Value.XmlLanguage <> node.XmlLanguage Then
                        Throw PackageError("EU_MODULE1_NODE_EXTENSION_CONFLICT", "A node-extension key has conflicting metadata.", node.Key)
                    End If
                    current = child
                Next
                current.Leaves.Add(binding)
            Next
            Return root
        End Function

        Private Shared Sub WriteTree(parent As XElement,
                                     tree As ExtensionTreeNode,
                                     xlink As XNamespace,
                                     documentMd5 As IReadOnlyDictionary(Of String, String))
            ' A node's own leaves are written before its child node-extensions, each sorted
            ' ordinally, and recursion depth equals the extension path length.
            For Each binding As PlacementBinding In tree.Leaves.OrderBy(Function(item) item.Leaf.LeafId, StringComparer.Ordinal)
                parent.Add(BuildLeaf(binding, xlink, documentMd5))
            Next

            For Each extension As ExtensionTreeNode In tree.Children.Values.OrderBy(Function(item) item.Value.Key, StringComparer.Ordinal)
                Dim element As New XElement("node-extension")
                ' ID and xml:lang are optional; the title element is always written.
                If extension.Value.XmlId.Length > 0 Then element.Add(New XAttribute("ID", extension.Value.XmlId))
                If extension.Value.XmlLanguage.Length > 0 Then element.Add(New XAttribute(XNamespace.Xml + "lang", extension.Value.XmlLanguage))
                element.Add(New XElement("title", extension.Value.Title))
                ' Children are filled before the element is attached, so the parent receives a
                ' complete subtree.
                WriteTree(element, extension, xlink, documentMd5)
                parent.Add(element)
            Next
        End Sub

        Private Shared Function BuildLeaf(binding As PlacementBinding,
                                          xlink As XNamespace,
                                          documentMd5 As IReadOnlyDictionary(Of String, String)) As XElement
            Dim leaf As EctdAuthoringLeaf = binding.Leaf
            Dim placement As EctdEuModule1LeafPlacement = binding.Placement
            ' Delete leaves keep the empty hash and are written with an empty checksum attribute;
            ' a delivered leaf without a hash throws.
            Dim md5 As String = String.Empty
            If leaf.Operation <> EctdLeafOperation.DeleteDocument AndAlso
               Not documentMd5.TryGetValue(leaf.LeafRecordId, md5) Then
                Throw PackageError("EU_MODULE1_DOCUMENT_CHECKSUM_MISSING", "A copied regional document checksum is missing.")
            End If

            ' Attributes are added in the order they serialize; optional ones are skipped when
            ' null or empty.
            Dim result As New XElement("leaf", New XAttribute("ID", leaf.LeafId))
            AddOptionalAttribute(result, "application-version", placement.ApplicationVersion)
            AddOptionalAttribute(result, "version", placement.DocumentVersion)
            AddOptionalAttribute(result, "font-library", placement.FontLibrary)
            result.Add(New XAttribute("operation", EctdSequencePackageService.OperationText(leaf.Operation)))
            ' BuildModifiedFile derives the value from the leaf's source path and lifecycle
            ' target; an empty result omits the attribute.
            Dim modifiedFile As String = EctdSequencePackageService.BuildModifiedFile(binding.Leaf.SourceXmlVirtualPath, binding.Leaf.Target)
            AddOptionalAttribute(result, "modified-file", modifiedFile)
            result.Add(New XAttribute("checksum", md5))
            result.Add(New XAttribute("checksum-type", "md5"))
            AddOptionalAttribute(result, "keywords", placement.Keywords)
            result.Add(New XAttribute(xlink + "type", "simple"))
            ' Only delivered leaves point at a file; delete leaves get xlink:type but no href.
            If leaf.Operation <> EctdLeafOperation.DeleteDocument Then
                result.Add(New XAttribute(xlink + "href", placement.DocumentPath))
            End If
            If placement.LeafXmlLanguage.Length > 0 Then
                result.Add(New XAttribute(XNamespace.Xml + "lang", placement.LeafXmlLanguage))
            End If
            result.Add(New XElement("title", leaf.Title))
            Return result
        End Function

        Private Shared Sub AddOptionalAttribute(element As XElement, name As XName, value As String)
            ' Null and empty both mean absent, so no empty attribute is ever written through this
            ' helper.
            If Not String.IsNullOrEmpty(value) Then
                element.Add(New XAttribute(name, value))
            End If
        End Sub

        Private Shared Sub SaveDocument(document As XDocument, pathValue As String)
            ' Output is UTF-8 without BOM, two-space indented, LF line endings, with the XML
            ' declaration kept.
            Dim settings As New XmlWriterSettings() With {
                .Encoding = Utf8WithoutBom,
                .Indent = True,
                .IndentChars = "  ",
                .NewLineChars = ControlChars.Lf,
                .NewLineHandling = NewLineHandling.Replace,
                .OmitXmlDeclaration = False}
            ' CreateNew throws if the file already exists, so a second write into the same folder
            ' fails.
            Using output As New FileStream(pathValue, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using writer As XmlWriter = XmlWriter.Create(output, settings)
                    document.Save(writer)
                End Using
            End Using
        End Sub

        Private Shared Sub ValidateRegionalXml(sequenceRoot As String,
                                               regionalXmlPath As String,
                                               context As DossierOperationContext)
            ' The DTD must already have been placed in util/dtd under the sequence root; this
            ' method only reads it.
            Dim utilRoot As String = Path.Combine(sequenceRoot, "util")
            Dim dtdPath As String = Path.Combine(utilRoot, "dtd", "eu-regional.dtd")
            If Not File.Exists(dtdPath) Then
                Throw PackageError("EU_MODULE1_DTD_REQUIRED", "The verified EU Module 1 DTD was not materialized.")
            End If
            EctdSequencePackageService.EnsureNoReparsePoints(sequenceRoot, dtdPath)

            Dim validationErrors As New List(Of String)()
            ' DTD validation is enabled with the restricted resolver; entity expansion is capped
            ' at 1,048,576 characters (1024 × 1024) and the document at 16,777,216 (16 × 1024 ×
            ' 1024).
            Dim settings As New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Parse,
                .ValidationType = ValidationType.DTD,
                .XmlResolver = New LocalOnlyXmlResolver(utilRoot),
                .MaxCharactersFromEntities = 1048576L,
                .MaxCharactersInDocument = 16777216L}
            ' Problems are collected instead of thrown, so the whole file is read and up to ten
            ' messages are reported together.
            AddHandler settings.ValidationEventHandler, Sub(sender, args) validationErrors.Add(args.Severity.ToString() & ": " & args.Message)

            Try
                Using input As New FileStream(regionalXmlPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' The file URI is the base, so the DOCTYPE's relative system ID resolves from
                    ' m1/eu to util/dtd under the sequence root, inside the resolver's boundary.
                    Using reader As XmlReader = XmlReader.Create(input, settings, New Uri(regionalXmlPath).AbsoluteUri)
                        ' Validation happens as nodes are read, so the loop must consume the
                        ' entire file; cancellation is checked per node.
                        While reader.Read()
                            context.ThrowIfCancellationRequested()
                        End While
                    End Using
                End Using
            Catch validationFailure As Exception When TypeOf validationFailure Is XmlException OrElse TypeOf validationFailure Is IOException
                Dim packageException As EctdSequencePackageException = FindPackageException(validationFailure)
                If packageException IsNot Nothing Then Throw packageException
                Throw New EctdSequencePackageException("EU_MODULE1_DTD_VALIDATION_FAILED", "The generated eu-regional.xml could not be validated against the exact local DTD.", Nothing, validationFailure)
            End Try

            ' Reaching here with messages means the file parsed but broke DTD rules.
            If validationErrors.Count > 0 Then
                Throw PackageError("EU_MODULE1_DTD_VALIDATION_FAILED", "The generated eu-regional.xml failed the exact local DTD: " & String.Join(" | ", validationErrors.Take(10)))
            End If
        End Sub

        ''' <summary>
        ''' Walks the inner-exception chain, starting with the failure itself, and returns the first
        ''' package exception found.
        ''' </summary>
        Private Shared Function FindPackageException(failure As Exception) As EctdSequencePackageException
            Dim current As Exception = failure
            While current IsNot Nothing
                Dim packageException = TryCast(current, EctdSequencePackageException)
                If packageException IsNot Nothing Then Return packageException
                current = current.InnerException
            End While
            Return Nothing
        End Function

        Private Shared Function CreateBackboneLeafId(sequenceId As String) As String
            ' SHA-256 over a fixed prefix plus the sequence ID; the first 32 hex characters are
            ' kept lowercase and prefixed with "a", giving a 33-character ID that starts with a
            ' letter and is a valid NCName.
            Dim digest As Byte() = System.Security.Cryptography.SHA256.HashData(Encoding.UTF8.GetBytes("eu-module1-backbone|" & sequenceId))
            Return "a" & Convert.ToHexString(digest).ToLowerInvariant().Substring(0, 32)
        End Function

        Private Shared Function RequiredGuid(value As String) As String
            Dim parsedValue As Guid
            ' After trimming, only 32 hex digits without hyphens parse; the result is returned
            ' lowercase, so " ABC…" yields "abc…".
            If Not Guid.TryParseExact((If(value, String.Empty)).Trim(), "N", parsedValue) Then
                Throw PackageError("EU_MODULE1_SEQUENCE_ID_INVALID", "A valid sequence ID is required.")
            End If
            Return parsedValue.ToString("N")
        End Function

        Private Shared Function RequiredSequenceNumber(value As String) As String
            ' " 0007 " becomes "0007"; "7" or "00007" is rejected.
            Dim number As String = If(value, String.Empty).Trim()
            If Not SequenceExpression.IsMatch(number) Then
                Throw PackageError("EU_MODULE1_SEQUENCE_NUMBER_INVALID", "The sequence number must contain exactly four digits.")
            End If
            Return number
        End Function

        Private Shared Sub VerifyXmlId(value As String, errorCode As String)
            Try
                ' A null value is tested as empty, which is not an NCName; names with a colon or a
                ' leading digit also fail.
                XmlConvert.VerifyNCName(If(value, String.Empty))
            Catch invalidName As Exception When TypeOf invalidName Is XmlException OrElse TypeOf invalidName Is ArgumentException
                Throw New EctdSequencePackageException(errorCode, "An EU Module 1 XML ID is invalid.", value, invalidName)
            End Try
        End Sub

        Private Shared Function Contains(values As IEnumerable(Of String), value As String) As Boolean
            ' Case-sensitive, and a missing list contains nothing, so every value checked against
            ' it is rejected.
            Return values IsNot Nothing AndAlso values.Contains(value, StringComparer.Ordinal)
        End Function

        Private Shared Function ExistingDirectory(value As String, errorCode As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Throw PackageError(errorCode, "A required directory is missing.")
            End If
            ' The returned path is absolute and has no trailing separator, matching how the
            ' resolver root is normalized.
            Dim fullPath As String = Path.TrimEndingDirectorySeparator(Path.GetFullPath(value))
            If Not Directory.Exists(fullPath) Then
                Throw PackageError(errorCode, "A required directory is missing.", fullPath)
            End If
            Return fullPath
        End Function

        Private Shared Function PackageError(code As String, message As String, Optional relativePath As String = Nothing) As EctdSequencePackageException
            ' Created without an inner exception; the optional path is passed through as detail.
            Return New EctdSequencePackageException(code, message, relativePath, Nothing)
        End Function
    End Class
End Namespace
