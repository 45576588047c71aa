' Build checks the request, reads the authoring snapshot and assembles one frozen or published
' sequence in a fresh temp workspace: the DTD and assets go into util/, the regional backbone is
' written by the EU writer when there are Module 1 leaves, ICH documents go into m1 to m5 folders,
' and index.xml and its MD5 follow. A JSON manifest of the sequence files then sits beside the
' sequence folder, and both are zipped with a fixed entry time into the canonical ZIP. That ZIP is
' stored under ECTD/PUBLISHED in the project and is never replaced with different bytes. Only
' after that, and after the optional registrar has read the stored copy, is the folder or ZIP
' written to the destination, and the Finally block then tries to delete the workspace. The public
' helpers below keep paths inside a root, refuse reparse points and hash files in streaming
' blocks.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Xml
Imports System.Xml.Linq

Namespace Ectd
    ''' <summary>
    ''' Builds one authored sequence as an eCTD 3.2.2 structural package and holds the path,
    ''' reparse-point and checksum rules every eCTD packager and validator shares. Every failure is
    ''' an EctdSequencePackageException with a code.
    ''' </summary>
    Friend NotInheritable Class EctdSequencePackageService
        ''' <summary>
        ''' Relative to the workspace, not to the sequence folder, so PackageFiles never lists the
        ''' manifest. The zip and the folder output add it as their last file, and the result
        ''' reports this same path.
        ''' </summary>
        Friend Const ManifestRelativePath As String = "package-manifest.json"
        Private Const IchNamespace As String = "http://www.ich.org/ectd"
        Private Const XlinkNamespace As String = "http://www.w3c.org/1999/xlink"
        ''' <summary>
        ''' DeleteWorkspace removes only a folder whose name starts with this prefix, so the prefix
        ''' used to create a workspace and the one used to delete it must stay the same.
        ''' </summary>
        Private Const WorkspacePrefix As String = "arsdc-ectd-package-"
        ''' <summary>
        ''' Every ZIP entry carries this time, so two builds of the same sequence give the same
        ''' bytes and therefore the same canonical receipt.
        ''' </summary>
        Private Shared ReadOnly FixedEntryTime As New DateTimeOffset(1980, 1, 1, 0, 0, 0, TimeSpan.Zero)
        ''' <summary>
        ''' The second argument makes the encoder throw on invalid characters instead of replacing
        ''' them. Leaving out the BOM keeps index.xml and index-md5.txt identical from build to
        ''' build.
        ''' </summary>
        Private Shared ReadOnly Utf8WithoutBom As New UTF8Encoding(False, True)
        ''' <summary>
        ''' The manifest bytes go into the canonical ZIP, so changing these options changes the
        ''' ZIP's SHA-256. A later build would then hit CANONICAL_PACKAGE_CONFLICT against an
        ''' artifact already stored for the same sequence.
        ''' </summary>
        Private Shared ReadOnly ManifestJsonOptions As New JsonSerializerOptions With {
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            .WriteIndented = True
        }

        Private Sub New()
        End Sub

        ' ─────────────────────────────────────────────────────────────
        '  Build
        ' ─────────────────────────────────────────────────────────────
        Public Shared Function Build(request As EctdSequencePackageRequest, context As DossierOperationContext) As EctdSequencePackageResult
            ' Even a missing request is reported through PackageError, so every failure of Build
            ' carries a code.
            If request Is Nothing Then Throw PackageError("REQUEST_REQUIRED", "A sequence package request is required.")
            ' A missing context is replaced by a new publish-kind context, so the Report and
            ' cancellation calls below need no null checks.
            If context Is Nothing Then context = DossierOperationContext.Create(DossierOperationKind.EctdSequencePublish, Nothing)
            context.ThrowIfCancellationRequested()

            ' Both folders come back trimmed, absolute and without a trailing separator, and each
            ' must already exist. The destination only has to be a valid path at this point.
            Dim projectFolder = ExistingDirectory(request.ProjectFolder, "PROJECT_FOLDER_MISSING")
            Dim assetRoot = ExistingDirectory(request.AssetRootPath, "ASSET_ROOT_MISSING")
            Dim destination = FullPath(request.DestinationPath, "DESTINATION_INVALID")
            ' The destination is refused before any work starts. WriteOutput also copies with
            ' overwrite False, so a destination that appears while the build runs still fails
            ' instead of being replaced.
            If File.Exists(destination) OrElse Directory.Exists(destination) Then
                Throw PackageError("DESTINATION_EXISTS", "The package destination already exists.", destination)
            End If
            ' The ID is trimmed and lowercased and must be 32 hex digits without hyphens. For
            ' example, " 0A1B...(32 digits) " becomes "0a1b...". The lowercased form is then
            ' compared ordinally with the snapshot's sequence and leaf IDs.
            Dim sequenceId = (If(request.SequenceId, String.Empty)).Trim().ToLowerInvariant()
            Dim parsedId As Guid
            If Not Guid.TryParseExact(sequenceId, "N", parsedId) Then Throw PackageError("SEQUENCE_ID_INVALID", "A valid sequence ID is required.")

            context.Report("ectd-package.read", 0L, 0L, String.Empty)
            Dim snapshot = EctdLifecycleAuthoringService.ReadSnapshot(projectFolder, context)
            Dim sequence = snapshot.Sequences.FirstOrDefault(Function(item) String.Equals(item.SequenceId, sequenceId, StringComparison.Ordinal))
            If sequence Is Nothing Then Throw PackageError("SEQUENCE_NOT_FOUND", "The authoring sequence was not found.")
            ' A draft can still change, so only a protected sequence becomes a canonical artifact.
            If sequence.Status = EctdAuthoringSequenceStatus.Draft Then
                Throw PackageError("SEQUENCE_NOT_FROZEN", "Only a frozen or published sequence can be packaged.")
            End If
            ' The leaves are selected with the normalized ID. A sequence with no leaves of its own
            ' is refused before any workspace is created.
            Dim leaves = snapshot.Leaves.Where(Function(item) item.SequenceId = sequenceId).ToList()
            If leaves.Count = 0 Then Throw PackageError("SEQUENCE_EMPTY", "The sequence has no leaves to package.")

            ' The temp parent is trimmed and made absolute here so that DeleteWorkspace compares
            ' the workspace with the same form. The new GUID gives each build its own folder.
            Dim tempParent = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath()))
            Dim workspace = Path.Combine(tempParent, WorkspacePrefix & Guid.NewGuid().ToString("N"))
            ' The sequence folder is named after the sequence number. For example, number "0003"
            ' yields zip entries such as "0003/index.xml" and "0003/util/dtd/...".
            Dim sequenceRoot = Path.Combine(workspace, sequence.SequenceNumber)
            ' The folder is created before the Try, so the Finally block covers every later
            ' failure, the copies of partly written files included.
            Directory.CreateDirectory(sequenceRoot)
            Try
                context.Report("ectd-package.assets", 0L, 0L, String.Empty)
                ' The returned DTD path, relative to the sequence root, becomes the system
                ' identifier of index.xml's DOCTYPE.
                Dim ichDtdPath = CopyAssets(request, assetRoot, sequenceRoot, context)

                ' Leaves with the regional Module 1 role are written by the EU writer, and
                ' index.xml gets one backbone leaf that points to its output. Every other leaf is
                ' placed as an ICH document.
                Dim regionalLeaves = leaves.Where(Function(item) item.BackboneRole = EctdAuthoringBackboneRoles.RegionalModule1).ToList()
                Dim regional As EctdEuModule1WriteResult = Nothing
                If regionalLeaves.Count > 0 Then
                    ' The policy and the draft are required only when regional leaves exist.
                    ' Without such leaves, regional stays Nothing and WriteIndex adds no regional
                    ' leaf.
                    If request.EuModule1Policy Is Nothing Then
                        Throw PackageError("EU_MODULE1_POLICY_REQUIRED", "Regional Module 1 leaves require the exact EU Module 1 policy of the bound pack.")
                    End If
                    Dim draft = EctdEuModule1AuthoringService.ReadDraft(projectFolder, sequenceId, context)
                    If draft Is Nothing Then Throw PackageError("EU_MODULE1_METADATA_REQUIRED", "EU Module 1 metadata is required for regional leaves.")
                    regional = EctdEuModule1V31Writer.Write(New EctdEuModule1WriteRequest With {
                        .ProjectFolder = projectFolder,
                        .SequenceRoot = sequenceRoot,
                        .SequenceId = sequenceId,
                        .SequenceNumber = sequence.SequenceNumber,
                        .Metadata = draft.Metadata,
                        .Leaves = regionalLeaves,
                        .Policy = request.EuModule1Policy
                    }, context)
                End If

                context.Report("ectd-package.documents", 0L, 0L, String.Empty)
                ' Sorting ordinally by section path and then by leaf ID fixes the order of
                ' placement and of the leaves in index.xml. A snapshot listing the same leaves in
                ' another order therefore gives the same index bytes.
                Dim ichLeaves = leaves.Where(Function(item) item.BackboneRole <> EctdAuthoringBackboneRoles.RegionalModule1).
                                       OrderBy(Function(item) item.SectionPath, StringComparer.Ordinal).
                                       ThenBy(Function(item) item.LeafId, StringComparer.Ordinal).ToList()
                ' Placing the documents yields the hrefs and MD5s that WriteIndex needs, so it
                ' must run before the index is written.
                Dim placed = PlaceIchDocuments(projectFolder, sequenceId, sequenceRoot, ichLeaves, context)
                Dim indexPath = Path.Combine(sequenceRoot, "index.xml")
                WriteIndex(indexPath, ichDtdPath, sequence.SequenceNumber, placed, regional)
                ' The file holds only the lowercase hex MD5 of the finished index.xml. It can be
                ' written only after WriteIndex has closed the index file.
                File.WriteAllText(Path.Combine(sequenceRoot, "index-md5.txt"), ComputeMd5(indexPath, context), Utf8WithoutBom)

                context.Report("ectd-package.manifest", 0L, 0L, String.Empty)
                ' The manifest is built after every file in the sequence folder exists, so it
                ' covers index.xml, index-md5.txt, the assets and the regional files.
                Dim manifest = CreateManifest(request, sequence, workspace, context)
                Dim manifestBytes = JsonSerializer.SerializeToUtf8Bytes(manifest, ManifestJsonOptions)
                File.WriteAllBytes(Path.Combine(workspace, ManifestRelativePath), manifestBytes)

                context.Report("ectd-package.canonical", 0L, 0L, String.Empty)
                Dim canonicalZip = Path.Combine(workspace, sequence.SequenceNumber & ".zip")
                ' The ZIP is written at the workspace root, outside the sequence folder, so
                ' PackageFiles does not pick it up as an entry of itself.
                WriteCanonicalZip(workspace, sequence.SequenceNumber, canonicalZip, context)
                ' When an identical artifact is already stored, the same receipt comes back and
                ' nothing is rewritten, so rebuilding a sequence is repeatable.
                Dim receipt = StoreCanonicalArtifact(projectFolder, sequenceId, sequence.SequenceNumber, canonicalZip, context)
                ' The result is built before any output is written, so the registrar receives the
                ' same object that Build returns.
                Dim result As New EctdSequencePackageResult(destination, request.OutputMode, sequenceId, sequence.SequenceNumber,
                                                            ManifestRelativePath, receipt, manifest.Files)
                If request.CanonicalArtifactRegistrar IsNot Nothing Then
                    ' The registrar reads the copy stored in the project, not the workspace ZIP.
                    ' Its stream is opened read-only and is closed when the registrar returns.
                    Dim canonicalPath = Path.Combine(projectFolder, receipt.ProjectRelativePath.Replace("/"c, Path.DirectorySeparatorChar))
                    Using canonicalInput As New FileStream(canonicalPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                        request.CanonicalArtifactRegistrar.Invoke(result, canonicalInput)
                    End Using
                End If

                ' This is the last cancellation check. WriteOutput has no checks, so a
                ' cancellation after this point no longer stops the output.
                context.ThrowIfCancellationRequested()
                context.Report("ectd-package.output", 0L, 0L, String.Empty)
                WriteOutput(request.OutputMode, workspace, sequence.SequenceNumber, canonicalZip, destination)
                Return result
            Finally
                ' Runs on both success and failure. DeleteWorkspace swallows its own errors, so a
                ' failed cleanup never hides the exception that ended the build.
                DeleteWorkspace(tempParent, workspace)
            End Try
        End Function

        ''' <summary>
        ''' Copies the ICH DTD and the whitelisted assets into util/. Stylesheets go to util/style,
        ''' everything else to util/dtd. Each copy must match its expected receipt when one is
        ''' given. Returns the DTD path relative to the sequence root.
        ''' </summary>
        Private Shared Function CopyAssets(request As EctdSequencePackageRequest, assetRoot As String, sequenceRoot As String, context As DossierOperationContext) As String
            ' The main DTD is normalized first and heads the list, so a whitelist entry naming the
            ' same path is skipped.
            Dim mainDtd = NormalizeSafeRelativePath(request.IchDtdRelativePath, "ICH_DTD_PATH_INVALID")
            Dim assets As New List(Of String) From {mainDtd}
            ' A Nothing whitelist counts as empty, and only the DTD is copied.
            For Each item In If(request.WhitelistedAssetRelativePaths, New List(Of String)())
                Dim normalized = NormalizeSafeRelativePath(item, "ASSET_PATH_INVALID")
                ' The duplicate test ignores case, so "eu/a.dtd" and "EU/A.DTD" yield one copy,
                ' and the spelling met first is kept.
                If Not assets.Contains(normalized, StringComparer.OrdinalIgnoreCase) Then assets.Add(normalized)
            Next

            Dim mainDtdPackagePath = String.Empty
            For Each relative In assets
                context.ThrowIfCancellationRequested()
                ' The path is resolved against the asset root and must lie strictly inside it and
                ' exist as a file before the reparse check walks its chain.
                Dim source = Path.GetFullPath(Path.Combine(assetRoot, relative.Replace("/"c, Path.DirectorySeparatorChar)))
                If Not IsStrictlyInside(assetRoot, source) OrElse Not File.Exists(source) Then
                    Throw PackageError("ASSET_MISSING", "A packaging asset is missing or outside the asset root.", relative)
                End If
                EnsureNoReparsePoints(assetRoot, source)
                Dim expected As EctdExpectedPackageAssetReceipt = Nothing
                ' Once receipts are supplied, every asset, the DTD included, must have one under
                ' its normalized relative path. The size is compared before hashing so a length
                ' mismatch costs no read, and the hex digest is compared ignoring case.
                If request.ExpectedAssetReceipts IsNot Nothing Then
                    If Not request.ExpectedAssetReceipts.TryGetValue(relative, expected) Then
                        Throw PackageError("ASSET_RECEIPT_MISSING", "A packaging asset has no expected receipt.", relative)
                    End If
                    If New FileInfo(source).Length <> expected.Size OrElse
                       Not String.Equals(ComputeSha256(source, context), expected.Sha256, StringComparison.OrdinalIgnoreCase) Then
                        Throw PackageError("ASSET_SHA256_MISMATCH", "A packaging asset does not match its verified receipt.", relative)
                    End If
                End If
                ' Only the ".xsl" extension chooses util/style/, and subfolders are kept. For
                ' example, "eu/a.xsl" becomes "util/style/eu/a.xsl", while "eu/a.mod" becomes
                ' "util/dtd/eu/a.mod".
                Dim folder = If(String.Equals(Path.GetExtension(relative), ".xsl", StringComparison.OrdinalIgnoreCase), "util/style/", "util/dtd/")
                Dim packagePath = folder & relative
                Dim target = Path.GetFullPath(Path.Combine(sequenceRoot, packagePath.Replace("/"c, Path.DirectorySeparatorChar)))
                ' Checked again after the prefix is joined, so the target must still resolve
                ' inside the sequence folder.
                If Not IsStrictlyInside(sequenceRoot, target) Then Throw PackageError("ASSET_PATH_INVALID", "A packaging asset escaped the sequence.", relative)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                ' The copy throws rather than overwrite a file that another asset already placed
                ' at the same target.
                File.Copy(source, target, overwrite:=False)
                ' The package path of the DTD is recorded, for example "util/dtd/x.dtd", and
                ' CopyAssets returns it.
                If String.Equals(relative, mainDtd, StringComparison.OrdinalIgnoreCase) Then mainDtdPackagePath = packagePath
            Next
            Return mainDtdPackagePath
        End Function

        ''' <summary>
        ''' Pairs a leaf with its href and MD5 in the package. A delete leaf carries empty strings
        ''' for both, and WriteIndex then leaves out its href.
        ''' </summary>
        Private NotInheritable Class PlacedLeaf
            Public Sub New(leaf As EctdAuthoringLeaf, href As String, md5 As String)
                Me.Leaf = leaf
                Me.Href = href
                Me.Md5 = md5
            End Sub

            Public ReadOnly Property Leaf As EctdAuthoringLeaf
            Public ReadOnly Property Href As String
            Public ReadOnly Property Md5 As String
        End Class

        ''' <summary>
        ''' Places each ICH document under its module folder (m1 to m5, from the first section
        ''' element) and its own section folder, keeping the attached file name without the
        ''' attachment token.
        ''' </summary>
        Private Shared Function PlaceIchDocuments(projectFolder As String, sequenceId As String, sequenceRoot As String,
                                                  leaves As List(Of EctdAuthoringLeaf), context As DossierOperationContext) As List(Of PlacedLeaf)
            Dim placed As New List(Of PlacedLeaf)()
            ' Hrefs are compared ignoring case, so two documents whose paths differ only in case
            ' are refused. Leaf IDs are compared exactly.
            Dim hrefs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
            For Each leaf In leaves
                context.ThrowIfCancellationRequested()
                ' The leaf ID is checked as an XML name and for uniqueness before anything else,
                ' for delete leaves too.
                VerifyXmlId(leaf.LeafId, "LEAF_XML_ID_INVALID")
                If Not ids.Add(leaf.LeafId) Then Throw PackageError("LEAF_XML_ID_DUPLICATE", "Leaf XML IDs must be unique within the sequence.", leaf.LeafId)
                ' Delete leaves also need a valid section path, because WriteIndex places them
                ' under their section element.
                Dim sections = SectionElements(leaf)
                If leaf.Operation = EctdLeafOperation.DeleteDocument Then
                    placed.Add(New PlacedLeaf(leaf, String.Empty, String.Empty))
                    Continue For
                End If
                ' The folder uses only the module element and the last section element. For
                ' example, section "m2/m2-3/m2-3-s" and file "a.pdf" give "m2/m2-3-s/a.pdf".
                Dim moduleFolder = sections(0).Substring(0, 2)
                Dim fileName = AttachedFileName(leaf.Document)
                Dim href = moduleFolder & "/" & sections(sections.Count - 1) & "/" & fileName
                If Not hrefs.Add(href) Then Throw PackageError("DOCUMENT_PATH_DUPLICATE", "Two leaves deliver the same document path.", href)
                Dim target = Path.GetFullPath(Path.Combine(sequenceRoot, href.Replace("/"c, Path.DirectorySeparatorChar)))
                If Not IsStrictlyInside(sequenceRoot, target) Then Throw PackageError("DOCUMENT_DESTINATION_INVALID", "A document escaped the sequence.", href)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                ' The source must lie in the sequence's draft workspace. The copy is created new
                ' and proven against the receipt, and the MD5 is taken from the placed copy.
                CopyVerifiedDocument(ResolveProjectReceipt(projectFolder, sequenceId, leaf.Document, leaf.LeafId), target, leaf.Document, leaf.LeafId, context)
                placed.Add(New PlacedLeaf(leaf, href, ComputeMd5(target, context)))
            Next
            Return placed
        End Function

        Private Shared Function SectionElements(leaf As EctdAuthoringLeaf) As List(Of String)
            ' Backslashes are accepted, empty segments are dropped and each element is trimmed.
            ' For example, "m3\m3-2/m3-2-s" gives ["m3","m3-2","m3-2-s"].
            Dim parts = (If(leaf.SectionPath, String.Empty)).Replace("\"c, "/"c).Split("/"c, StringSplitOptions.RemoveEmptyEntries).Select(Function(item) item.Trim()).ToList()
            ' The first element must name an ICH module (m1 to m5), which also gives its folder.
            If parts.Count = 0 OrElse parts(0).Length < 2 OrElse Not parts(0).StartsWith("m", StringComparison.Ordinal) OrElse
               parts(0)(1) < "1"c OrElse parts(0)(1) > "5"c OrElse (parts(0).Length > 2 AndAlso parts(0)(2) <> "-"c) Then
                Throw PackageError("LEAF_SECTION_INVALID", "A leaf section path must start with an ICH module element.", leaf.LeafId)
            End If
            For Each part In parts
                ' Each element becomes an XML element name in index.xml, so each must be a valid
                ' NCName.
                VerifyXmlId(part, "LEAF_SECTION_INVALID")
            Next
            Return parts
        End Function

        ''' <summary>
        ''' Attached files are stored as "&lt;32 hex&gt;-name"; the token is dropped again here.
        ''' </summary>
        Private Shared Function AttachedFileName(document As EctdAuthoringDocumentReference) As String
            ' Called only for leaves that are not deletes, which is why a missing document is
            ' refused here.
            If document Is Nothing Then Throw PackageError("DOCUMENT_RECEIPT_REQUIRED", "A non-delete leaf requires a document receipt.")
            ' Both separator styles are turned into the platform separator before GetFileName, so
            ' the file name is found on any OS.
            Dim name = Path.GetFileName((If(document.ProjectRelativePath, String.Empty)).Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar))
            Dim token As Guid
            ' The token is dropped only when the first 32 characters parse as a GUID, a hyphen
            ' follows and at least one character comes after it. For example, "<32 hex>-Summary
            ' Report.pdf" gives "summary-report.pdf". Only spaces are replaced.
            If name.Length > 33 AndAlso name(32) = "-"c AndAlso Guid.TryParseExact(name.Substring(0, 32), "N", token) Then name = name.Substring(33)
            name = name.ToLowerInvariant().Replace(" "c, "-"c)
            If name.Length = 0 Then Throw PackageError("DOCUMENT_RECEIPT_PATH_INVALID", "A document receipt has no file name.")
            Return name
        End Function

        Private Shared Sub WriteIndex(indexPath As String, ichDtdPath As String, sequenceNumber As String,
                                      placed As List(Of PlacedLeaf), regional As EctdEuModule1WriteResult)
            ' The root element declares both namespaces. The dictionary maps each slash-joined
            ' section path to its element, so leaves of the same section share one element.
            Dim ectd As XNamespace = IchNamespace
            Dim xlink As XNamespace = XlinkNamespace
            Dim root As New XElement(ectd + "ectd",
                New XAttribute(XNamespace.Xmlns + "ectd", IchNamespace),
                New XAttribute(XNamespace.Xmlns + "xlink", XlinkNamespace),
                New XAttribute("dtd-version", "3.2"))
            Dim elements As New Dictionary(Of String, XElement)(StringComparer.Ordinal)

            ' The regional backbone leaf is added before any ICH leaf. SectionElement builds
            ' elements in the order they are first used, so its module element comes first in the
            ' index.
            If regional IsNot Nothing Then
                Dim section = SectionElement(root, elements, {EctdEuModule1V31Writer.IchSectionPath})
                section.Add(New XElement("leaf",
                    New XAttribute("ID", regional.BackboneLeafId),
                    New XAttribute("operation", "new"),
                    New XAttribute("checksum", regional.Md5),
                    New XAttribute("checksum-type", "md5"),
                    New XAttribute(xlink + "type", "simple"),
                    New XAttribute(xlink + "href", regional.RelativePath),
                    New XElement("title", EctdEuModule1V31Writer.IchBackboneTitle)))
            End If
            For Each item In placed
                Dim section = SectionElement(root, elements, SectionElements(item.Leaf))
                Dim leafElement As New XElement("leaf",
                    New XAttribute("ID", item.Leaf.LeafId),
                    New XAttribute("operation", OperationText(item.Leaf.Operation)))
                ' The modified-file attribute is empty, and is then left out, unless the leaf has
                ' a complete target.
                Dim modifiedFile = BuildModifiedFile(item.Leaf.SourceXmlVirtualPath, item.Leaf.Target)
                If modifiedFile.Length > 0 Then leafElement.Add(New XAttribute("modified-file", modifiedFile))
                ' Attributes are always added in the same order, so an unchanged snapshot gives
                ' identical index bytes.
                leafElement.Add(New XAttribute("checksum", item.Md5))
                leafElement.Add(New XAttribute("checksum-type", "md5"))
                leafElement.Add(New XAttribute(xlink + "type", "simple"))
                ' Delete leaves have an empty href, so they get no xlink:href.
                If item.Href.Length > 0 Then leafElement.Add(New XAttribute(xlink + "href", item.Href))
                leafElement.Add(New XElement("title", item.Leaf.Title))
                section.Add(leafElement)
            Next

            ' The declaration comes first, then the DOCTYPE with the DTD's package path as its
            ' system identifier, then the stylesheet instruction, and finally the root.
            Dim document As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            document.Add(New XDocumentType("ectd:ectd", Nothing, ichDtdPath, Nothing))
            document.Add(New XProcessingInstruction("xml-stylesheet", "href=""" & Validation.EctdEuVc82BackboneValidator.IchStylesheetHref & """ type=""text/xsl"""))
            document.Add(root)
            ' No BOM, LF and two-space indentation keep the bytes, and the index MD5, identical on
            ' every platform and every build.
            Dim settings As New XmlWriterSettings With {.Encoding = Utf8WithoutBom, .Indent = True, .IndentChars = "  ",
                                                        .NewLineChars = ControlChars.Lf, .NewLineHandling = NewLineHandling.Replace}
            ' CreateNew makes a second write of index.xml into the same sequence folder fail
            ' instead of replacing it.
            Using output As New FileStream(indexPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using writer = XmlWriter.Create(output, settings)
                    document.Save(writer)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Walks the path, creating each missing element under the element before it. The key grows
        ''' cumulatively, so "m2/m2-3" and "m3/m2-3" stay two separate elements.
        ''' </summary>
        Private Shared Function SectionElement(root As XElement, elements As Dictionary(Of String, XElement), path As IEnumerable(Of String)) As XElement
            Dim parent = root
            Dim key = String.Empty
            For Each name In path
                key = If(key.Length = 0, name, key & "/" & name)
                Dim element As XElement = Nothing
                If Not elements.TryGetValue(key, element) Then
                    element = New XElement(name)
                    parent.Add(element)
                    elements.Add(key, element)
                End If
                parent = element
            Next
            Return parent
        End Function

        ''' <summary>
        ''' Lists every file under the workspace (the sequence folder) with its SHA-256 and size, in
        ''' ordinal path order, together with the bound pack identity.
        ''' </summary>
        Private Shared Function CreateManifest(request As EctdSequencePackageRequest, sequence As EctdAuthoringSequence,
                                               workspace As String, context As DossierOperationContext) As EctdSequencePackageManifest
            ' Without a pack reference, all four identity fields are stored as empty strings.
            Dim reference = request.RegulatoryPackReference
            Dim manifest As New EctdSequencePackageManifest With {
                .SequenceId = sequence.SequenceId,
                .SequenceNumber = sequence.SequenceNumber,
                .RegulatoryProfileId = If(reference?.ProfileId, String.Empty),
                .RegulatoryPackId = If(reference?.PackId, String.Empty),
                .RegulatoryPackVersion = If(reference?.PackVersion, String.Empty),
                .RegulatoryPackManifestSha256 = If(reference?.ManifestSha256, String.Empty)
            }
            ' PackageFiles gives a stable ordinal order, so the manifest bytes repeat for the same
            ' files.
            For Each filePath In PackageFiles(workspace, sequence.SequenceNumber)
                context.ThrowIfCancellationRequested()
                manifest.Files.Add(New EctdSequencePackageManifestEntry With {
                    .RelativePath = Path.GetRelativePath(workspace, filePath).Replace(Path.DirectorySeparatorChar, "/"c),
                    .Sha256 = ComputeSha256(filePath, context),
                    .Size = New FileInfo(filePath).Length
                })
            Next
            Return manifest
        End Function

        ''' <summary>
        ''' Only the sequence folder is listed, which leaves out the manifest and the ZIP. Sorting
        ''' by the slash form of the relative path gives the same order on every platform.
        ''' </summary>
        Private Shared Function PackageFiles(workspace As String, sequenceNumber As String) As List(Of String)
            Return Directory.EnumerateFiles(Path.Combine(workspace, sequenceNumber), "*", SearchOption.AllDirectories).
                   OrderBy(Function(item) Path.GetRelativePath(workspace, item).Replace(Path.DirectorySeparatorChar, "/"c), StringComparer.Ordinal).ToList()
        End Function

        ''' <summary>
        ''' Entry names use forward slashes and the fixed time, and files are added in PackageFiles
        ''' order. Together these make the archive bytes repeatable, which StoreCanonicalArtifact
        ''' relies on when it compares against a stored copy.
        ''' </summary>
        Private Shared Sub WriteCanonicalZip(workspace As String, sequenceNumber As String, zipPath As String, context As DossierOperationContext)
            Using output As New FileStream(zipPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using archive As New ZipArchive(output, ZipArchiveMode.Create)
                    Dim files = PackageFiles(workspace, sequenceNumber)
                    ' The manifest is appended after sorting, so it is always the archive's last
                    ' entry.
                    files.Add(Path.Combine(workspace, ManifestRelativePath))
                    For Each filePath In files
                        context.ThrowIfCancellationRequested()
                        Dim entry = archive.CreateEntry(Path.GetRelativePath(workspace, filePath).Replace(Path.DirectorySeparatorChar, "/"c), CompressionLevel.Optimal)
                        entry.LastWriteTime = FixedEntryTime
                        Using input As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Using entryStream = entry.Open()
                                input.CopyTo(entryStream)
                            End Using
                        End Using
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Stores the canonical ZIP at ECTD/PUBLISHED/&lt;sequenceId&gt;/&lt;number&gt;.zip. An
        ''' existing artifact is immutable: it is kept when it has the same bytes and refused
        ''' otherwise.
        ''' </summary>
        Private Shared Function StoreCanonicalArtifact(projectFolder As String, sequenceId As String, sequenceNumber As String,
                                                       builtZip As String, context As DossierOperationContext) As EctdArtifactReceipt
            ' The receipt describes the freshly built ZIP before the store is inspected, and its
            ' path uses forward slashes.
            Dim receipt As New EctdArtifactReceipt With {
                .ProjectRelativePath = "ECTD/PUBLISHED/" & sequenceId & "/" & sequenceNumber & ".zip",
                .Sha256 = ComputeSha256(builtZip, context),
                .Size = New FileInfo(builtZip).Length
            }
            Dim folder = Path.Combine(projectFolder, "ECTD", "PUBLISHED", sequenceId)
            Dim canonical = Path.Combine(folder, sequenceNumber & ".zip")
            Directory.CreateDirectory(folder)
            ' The folder is created first so the whole chain from the project folder exists for
            ' the reparse walk.
            EnsureNoReparsePoints(projectFolder, folder)
            ' Both hashes come from ComputeHash as lowercase hex, so an ordinal comparison is
            ' enough. An equal artifact is kept and its receipt is returned.
            If File.Exists(canonical) Then
                EnsureNoReparsePoints(projectFolder, canonical)
                If New FileInfo(canonical).Length <> receipt.Size OrElse
                   Not String.Equals(ComputeSha256(canonical, context), receipt.Sha256, StringComparison.Ordinal) Then
                    Throw PackageError("CANONICAL_PACKAGE_CONFLICT", "A different canonical package is already stored for this sequence.", receipt.ProjectRelativePath)
                End If
                Return receipt
            End If
            ' Copying to a temporary name and then moving means the canonical name appears only
            ' once the file is complete. The move does not overwrite, so a file stored in the
            ' meantime makes it fail, and the Finally block removes the temporary copy.
            Dim temporary = Path.Combine(folder, ".package-" & Guid.NewGuid().ToString("N") & ".tmp")
            Try
                File.Copy(builtZip, temporary, overwrite:=False)
                File.Move(temporary, canonical)
            Finally
                If File.Exists(temporary) Then File.Delete(temporary)
            End Try
            Return receipt
        End Function

        Private Shared Sub WriteOutput(mode As EctdSequencePackageOutputMode, workspace As String, sequenceNumber As String,
                                       canonicalZip As String, destination As String)
            ' The parent folder is not created here. It is checked only now, after the canonical
            ' artifact has been stored.
            Dim parent = Path.GetDirectoryName(destination)
            If String.IsNullOrEmpty(parent) OrElse Not Directory.Exists(parent) Then
                Throw PackageError("DESTINATION_PARENT_MISSING", "The package destination folder does not exist.", destination)
            End If
            Select Case mode
                Case EctdSequencePackageOutputMode.Zip
                    ' Zip mode delivers a byte-identical copy of the canonical ZIP.
                    File.Copy(canonicalZip, destination, overwrite:=False)
                Case EctdSequencePackageOutputMode.Folder
                    ' Folder mode rebuilds the workspace layout: the sequence folder under the
                    ' destination, with the manifest at the destination root.
                    Directory.CreateDirectory(destination)
                    Dim files = PackageFiles(workspace, sequenceNumber)
                    files.Add(Path.Combine(workspace, ManifestRelativePath))
                    For Each filePath In files
                        Dim target = Path.Combine(destination, Path.GetRelativePath(workspace, filePath))
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        File.Copy(filePath, target, overwrite:=False)
                    Next
                Case Else
                    Throw PackageError("OUTPUT_MODE_INVALID", "The package output mode is invalid.")
            End Select
        End Sub

        ''' <summary>
        ''' The workspace is deleted only if it exists, lies inside the temp parent and carries the
        ''' prefix. If a reparse point on that chain makes the check throw, the catch leaves the
        ''' folder in place.
        ''' </summary>
        Private Shared Sub DeleteWorkspace(parentPath As String, workspace As String)
            Try
                If Not Directory.Exists(workspace) OrElse Not IsStrictlyInside(parentPath, workspace) OrElse
                   Not Path.GetFileName(workspace).StartsWith(WorkspacePrefix, StringComparison.Ordinal) Then Return
                EnsureNoReparsePoints(parentPath, workspace)
                Directory.Delete(workspace, True)
            Catch
            End Try
        End Sub

        ' ─────────────────────────────────────────────────────────────
        '  Shared path, reparse-point and checksum rules
        ' ─────────────────────────────────────────────────────────────

        ''' <summary>
        ''' True when pathValue lies beneath rootPath. The root itself, "..", a sibling such as
        ''' root2, and a path on another volume are all outside.
        ''' </summary>
        Public Shared Function IsStrictlyInside(rootPath As String, pathValue As String) As Boolean
            ' With root C:\p, "C:\p\a" gives "a" and is inside. "C:\p" gives "." and "C:\p2\a"
            ' gives "..\p2\a", so both are outside, and "D:\x" stays rooted, so it is outside too.
            ' A name such as "..x" counts as inside.
            Dim relative = Path.GetRelativePath(Path.TrimEndingDirectorySeparator(Path.GetFullPath(rootPath)), Path.GetFullPath(pathValue))
            Return relative <> "." AndAlso relative <> ".." AndAlso
                   Not relative.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) AndAlso
                   Not Path.IsPathRooted(relative)
        End Function

        ''' <summary>
        ''' Refuses a path outside rootPath, and any reparse point (junction or symbolic link) on the
        ''' existing part of the chain from rootPath down to pathValue, both included. Walking stops
        ''' at the first component that does not exist yet.
        ''' </summary>
        Public Shared Sub EnsureNoReparsePoints(rootPath As String, pathValue As String)
            ' The root itself is checked first. A target equal to the root ends the walk after
            ' that check.
            If String.IsNullOrWhiteSpace(rootPath) OrElse String.IsNullOrWhiteSpace(pathValue) Then
                Throw PackageError("PATH_REQUIRED", "A path and its boundary are required.")
            End If
            Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(rootPath))
            Dim target = Path.GetFullPath(pathValue)
            Dim relative = Path.GetRelativePath(root, target)
            If relative = ".." OrElse relative.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) OrElse Path.IsPathRooted(relative) Then
                Throw PackageError("PATH_OUTSIDE_BOUNDARY", "A path escapes its package boundary.", pathValue)
            End If
            Dim current = root
            If Not CheckComponent(current, relative) Then Return
            If relative = "." Then Return
            For Each part In relative.Split(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
                current = Path.Combine(current, part)
                If Not CheckComponent(current, relative) Then Return
            Next
        End Sub

        ''' <summary>
        ''' Returns False when the component does not exist; throws when it is a reparse point.
        ''' Attributes are read from the entry itself, so a link is seen even when its target is
        ''' gone.
        ''' </summary>
        Private Shared Function CheckComponent(pathValue As String, relative As String) As Boolean
            Dim info As New FileInfo(pathValue)
            ' An existing entry or a dangling link counts as present, and only a missing one ends
            ' the walk.
            If Not info.Exists AndAlso Not Directory.Exists(pathValue) AndAlso info.LinkTarget Is Nothing Then Return False
            If (info.Attributes And FileAttributes.ReparsePoint) <> 0 OrElse info.LinkTarget IsNot Nothing Then
                Throw PackageError("REPARSE_POINT_BLOCKED", "Reparse points are not allowed in an eCTD package path.", relative)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Normalizes backslashes to slashes and refuses an empty, rooted or drive-qualified path
        ''' and any empty, "." or ".." segment, with the caller's error code.
        ''' </summary>
        Public Shared Function NormalizeSafeRelativePath(value As String, errorCode As String) As String
            ' For example, "util\dtd\x.dtd" gives "util/dtd/x.dtd". "/x", "c:x", "a//b", "a/./b",
            ' "a/../b", a trailing slash and control characters are all refused.
            Dim normalized = NormalizeVirtualPath(value)
            If normalized.Length = 0 OrElse normalized.StartsWith("/", StringComparison.Ordinal) OrElse normalized.Contains(":"c) OrElse
               normalized.Any(Function(character) Char.IsControl(character)) OrElse
               normalized.Split("/"c).Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then
                Throw PackageError(errorCode, "The path is not a safe relative package path.", value)
            End If
            Return normalized
        End Function

        ''' <summary>
        ''' Slash form of an XML virtual path ("0003\m1\eu\eu-regional.xml" gives
        ''' "0003/m1/eu/eu-regional.xml"). Nothing becomes an empty string; no segment is checked.
        ''' </summary>
        Public Shared Function NormalizeVirtualPath(value As String) As String
            ' Only the whole value is trimmed. Spaces inside segments are kept.
            Return (If(value, String.Empty)).Replace("\"c, "/"c).Trim()
        End Function

        ''' <summary>
        ''' MD5 is read the same way as SHA-256 and is also returned as lowercase hex. The index
        ''' checksums and index-md5.txt are built from it.
        ''' </summary>
        Public Shared Function ComputeMd5(pathValue As String, context As DossierOperationContext) As String
            Return ComputeHash(pathValue, HashAlgorithmName.MD5, context)
        End Function

        ''' <summary>
        ''' Lowercase hex SHA-256 of the file, read in 1 MiB blocks with a cancellation check per
        ''' block. A Nothing context means no cancellation.
        ''' </summary>
        Public Shared Function ComputeSha256(pathValue As String, context As DossierOperationContext) As String
            Return ComputeHash(pathValue, HashAlgorithmName.SHA256, context)
        End Function

        Private Shared Function ComputeHash(pathValue As String, algorithm As HashAlgorithmName, context As DossierOperationContext) As String
            ' The 1 MiB read buffer matches the stream's buffer size, and cancellation is checked
            ' before each read.
            Using stream As New FileStream(pathValue, FileMode.Open, FileAccess.Read, FileShare.Read, 1_048_576, FileOptions.SequentialScan)
                Using hash = IncrementalHash.CreateHash(algorithm)
                    Dim buffer(1_048_575) As Byte
                    Do
                        context?.ThrowIfCancellationRequested()
                        Dim count = stream.Read(buffer, 0, buffer.Length)
                        If count = 0 Then Exit Do
                        hash.AppendData(buffer, 0, count)
                    Loop
                    ' Lowercase output lets ordinal comparisons work between two values from here.
                    ' Externally supplied receipts are compared ignoring case.
                    Return Convert.ToHexString(hash.GetHashAndReset()).ToLowerInvariant()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Resolves a leaf's document receipt to its file inside the sequence's draft workspace.
        ''' </summary>
        Public Shared Function ResolveProjectReceipt(projectFolder As String, sequenceId As String, document As EctdAuthoringDocumentReference, leafId As String) As String
            ' The receipt path is normalized as a safe relative path before it is joined to the
            ' project root.
            If document Is Nothing OrElse String.IsNullOrWhiteSpace(document.ProjectRelativePath) Then
                Throw PackageError("DOCUMENT_RECEIPT_REQUIRED", "A document receipt is required.", leafId)
            End If
            Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(projectFolder))
            Dim relative = NormalizeSafeRelativePath(document.ProjectRelativePath, "DOCUMENT_RECEIPT_PATH_INVALID")
            Dim fullPath = Path.GetFullPath(Path.Combine(root, relative.Replace("/"c, Path.DirectorySeparatorChar)))
            Dim boundary As String
            Try
                ' The draft boundary comes from the workspace storage. An authoring error there is
                ' turned into a coded package error that keeps the original as its inner
                ' exception.
                boundary = EctdWorkspaceStorage.DraftBoundary(root, sequenceId, relative, Nothing)
            Catch ex As EctdAuthoringException
                Throw New EctdSequencePackageException("DOCUMENT_RECEIPT_PATH_INVALID", ex.Message, leafId, ex)
            End Try
            If Not IsStrictlyInside(boundary, fullPath) Then
                Throw PackageError("DOCUMENT_RECEIPT_OUTSIDE_WORKSPACE", "A document receipt is outside the sequence draft workspace.", leafId)
            End If
            If Not File.Exists(fullPath) Then Throw PackageError("DOCUMENT_RECEIPT_MISSING", "A document receipt file was not found.", leafId)
            ' Reparse points are checked along the whole chain from the project root, not only
            ' from the draft boundary.
            EnsureNoReparsePoints(root, fullPath)
            Return fullPath
        End Function

        ''' <summary>
        ''' Copies a receipt to a new file and proves the copy has the receipt's size and SHA-256.
        ''' A mismatching copy is deleted again.
        ''' </summary>
        Public Shared Sub CopyVerifiedDocument(sourcePath As String, destinationPath As String, document As EctdAuthoringDocumentReference, leafId As String, context As DossierOperationContext)
            ' Comparing sizes before copying fails fast on a changed file. The hash is computed
            ' from the same bytes that are written, so it proves the copy itself.
            If document Is Nothing Then Throw PackageError("DOCUMENT_RECEIPT_REQUIRED", "A document receipt is required.", leafId)
            If New FileInfo(sourcePath).Length <> document.Size Then
                Throw PackageError("DOCUMENT_RECEIPT_SIZE_MISMATCH", "A document no longer matches its receipt size.", leafId)
            End If
            Dim digest As String
            Dim written As Long
            Dim verified = False
            Try
                Using input As New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, FileOptions.SequentialScan)
                    Using output As New FileStream(destinationPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                        Using hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
                            Dim buffer(81919) As Byte
                            Do
                                context?.ThrowIfCancellationRequested()
                                Dim count = input.Read(buffer, 0, buffer.Length)
                                If count = 0 Then Exit Do
                                output.Write(buffer, 0, count)
                                hash.AppendData(buffer, 0, count)
                                written += count
                            Loop
                            ' The data is flushed to disk before the digest is compared, so a
                            ' verified copy is one that has been fully written.
                            output.Flush(flushToDisk:=True)
                            digest = Convert.ToHexString(hash.GetHashAndReset()).ToLowerInvariant()
                        End Using
                    End Using
                End Using
                If written <> document.Size OrElse Not String.Equals(digest, document.Sha256, StringComparison.OrdinalIgnoreCase) Then
                    Throw PackageError("DOCUMENT_RECEIPT_SHA256_MISMATCH", "A document no longer matches its receipt SHA-256.", leafId)
                End If
                verified = True
            Finally
                ' Only an unverified copy is removed. An IOException during that delete is
                ' swallowed so the original error propagates.
                If Not verified AndAlso File.Exists(destinationPath) Then
                    Try
                        File.Delete(destinationPath)
                    Catch ex As IOException
                    End Try
                End If
            End Try
        End Sub

        ''' <summary>
        ''' The modified-file value of a lifecycle leaf: the target backbone relative to the folder
        ''' of the leaf's own backbone, then "#" and the target leaf ID. A leaf without a target gets
        ''' an empty value. For example "0003/m1/eu/eu-regional.xml" targeting
        ''' "0002/m1/eu/eu-regional.xml#a1" gives "../../../0002/m1/eu/eu-regional.xml#a1".
        ''' </summary>
        Public Shared Function BuildModifiedFile(sourceXmlVirtualPath As String, target As EctdAuthoringLeafTargetIdentity) As String
            If target Is Nothing OrElse String.IsNullOrWhiteSpace(target.SourceXmlVirtualPath) OrElse String.IsNullOrWhiteSpace(target.LeafId) Then
                Return String.Empty
            End If
            Dim source = NormalizeSafeRelativePath(sourceXmlVirtualPath, "LEAF_SOURCE_PATH_INVALID")
            Dim targetPath = NormalizeSafeRelativePath(target.SourceXmlVirtualPath, "LEAF_TARGET_INVALID")
            ' The depth counts folders, not segments. For example, "0004/index.xml" has depth 1,
            ' so a target "0001/index.xml" with ID "x" gives "../0001/index.xml#x".
            Dim depth = source.Split("/"c).Length - 1
            Return String.Concat(Enumerable.Repeat("../", depth)) & targetPath & "#" & target.LeafId.Trim()
        End Function

        ''' <summary>
        ''' Maps each operation to its lowercase index.xml value. An undefined enum value becomes
        ''' LEAF_OPERATION_INVALID.
        ''' </summary>
        Public Shared Function OperationText(operation As EctdLeafOperation) As String
            Select Case operation
                Case EctdLeafOperation.NewDocument
                    Return "new"
                Case EctdLeafOperation.ReplaceDocument
                    Return "replace"
                Case EctdLeafOperation.DeleteDocument
                    Return "delete"
                Case EctdLeafOperation.AppendDocument
                    Return "append"
                Case Else
                    Throw PackageError("LEAF_OPERATION_INVALID", "The leaf operation is invalid.")
            End Select
        End Function

        ''' <summary>
        ''' An NCName has no colon and must not start with a digit. For example, "m2-3" passes and
        ''' "1a" fails. Only XML and argument errors are turned into coded errors.
        ''' </summary>
        Private Shared Sub VerifyXmlId(value As String, errorCode As String)
            Try
                XmlConvert.VerifyNCName(If(value, String.Empty))
            Catch invalidName As Exception When TypeOf invalidName Is XmlException OrElse TypeOf invalidName Is ArgumentException
                Throw New EctdSequencePackageException(errorCode, "An XML name is invalid.", value, invalidName)
            End Try
        End Sub

        Private Shared Function ExistingDirectory(value As String, errorCode As String) As String
            Dim directoryPath = FullPath(value, errorCode)
            If Not Directory.Exists(directoryPath) Then Throw PackageError(errorCode, "A required directory is missing.", directoryPath)
            Return directoryPath
        End Function

        ''' <summary>
        ''' The value is trimmed, made absolute and stripped of any trailing separator, so each
        ''' caller compares paths in the same form. Path-format errors become the caller's code.
        ''' </summary>
        Private Shared Function FullPath(value As String, errorCode As String) As String
            If String.IsNullOrWhiteSpace(value) Then Throw PackageError(errorCode, "A required path is missing.")
            Try
                Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(value.Trim()))
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
                Throw New EctdSequencePackageException(errorCode, "A required path is invalid.", value, ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns the exception instead of throwing it, so each call site writes Throw and the
        ''' flow stays visible there.
        ''' </summary>
        Private Shared Function PackageError(code As String, message As String, Optional relativePath As String = Nothing) As EctdSequencePackageException
            Return New EctdSequencePackageException(code, message, relativePath, Nothing)
        End Function
    End Class
End Namespace
