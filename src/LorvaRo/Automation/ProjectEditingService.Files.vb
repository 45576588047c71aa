' Applies the file-level changes of a batch: adding, replacing, excluding and removing dossier
' files, and withdrawing pending exclusions and replacements. Add and replace fill a
' FileNodeRequest and pass it to InsertFileNode, which hashes and checks the source, writes a
' draft tree row through the batch and stages the disk copy. Exclude and replace also record an
' operation row through DossierFileOperationStore. The cancel and remove paths find uncancelled
' operations with FindOpenOperations and refuse when an operation's sequence has a non-zero
' protect type. Every database step runs on the batch's connection and transaction, and each
' method returns a ProjectChangeItem describing what it touched.
Imports System.Globalization
Imports System.IO
Imports UglyToad.PdfPig

Namespace Automation

    Partial Friend NotInheritable Class ProjectEditingService

        ''' <summary>
        ''' What a new file node is made of; add, replace and import-package fill it.
        ''' </summary>
        Private NotInheritable Class FileNodeRequest
            ''' <summary>
            ''' Parent section of the new row. Its ID, level, CTD number and document code are
            ''' carried into the row.
            ''' </summary>
            Public Property Section As TreeNode
            Public Property SourcePath As String = String.Empty
            Public Property ExpectedSha256 As String = String.Empty
            Public Property Name As String = String.Empty
            Public Property DocumentId As String = String.Empty
            Public Property DocumentDate As String = String.Empty
            Public Property CountryCode As String = String.Empty
            Public Property Sequence As ProjectSequenceSaveRecord
            ''' <summary>
            ''' Nothing for a plain add. For a replace it holds the replaced file's ID, which is
            ''' written to ReplacedNodeID.
            ''' </summary>
            Public Property ReplacedNodeId As String
            Public Property AllowDuplicateContent As Boolean
            Public Property AllowNonPdf As Boolean
        End Class

        Private Shared Function AddFile(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim section = RequireSection(batch, change.ParentNodeId)
            ' Validated before use; empty means no country was given.
            Dim country = NormalizeCountry(change.CountryCode)
            ' The sequence is looked up for the given country or, when none was given, for the
            ' referent country.
            Dim sequence = ResolveEditableSequence(batch, change, If(country = String.Empty, batch.ReferentCountry, country))
            ' Without a requested country the row takes the section's stored country.
            ' InsertFileNode still prefers the sequence's country when a sequence exists.
            Dim item = InsertFileNode(batch, change, New FileNodeRequest With {
                .Section = section,
                .SourcePath = change.SourcePath,
                .ExpectedSha256 = change.ExpectedSha256,
                .Name = change.Name,
                .DocumentId = change.DocumentId,
                .DocumentDate = change.DocumentDate,
                .CountryCode = If(country = String.Empty, section.CountryCode, country),
                .Sequence = sequence,
                .AllowDuplicateContent = change.AllowDuplicateContent,
                .AllowNonPdf = change.AllowNonPdf
            })
            ' Attributes are applied after the insert because they need the new node's ID.
            If change.Attributes IsNot Nothing AndAlso change.Attributes.Count > 0 Then ApplyAttributes(batch, item.NodeId, change.Attributes)
            Return item
        End Function

        ''' <summary>
        ''' Adds the new version beside the replaced file and records a 'replace' operation that
        ''' names both.
        ''' </summary>
        Private Shared Function ReplaceFile(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim target = RequireFile(batch, change.NodeId)
            ' A file that has an uncancelled exclusion, or an uncancelled replacement targeting
            ' it, cannot be replaced again.
            If CountOpenOperations(batch, target.NodeId) > 0 Then
                Throw New ProjectChangeException("FILE_ALREADY_CHANGED", "The file is already replaced or excluded.", target.NodeId)
            End If
            ' Protect type 4 on the in-sequence marks a rejected file. GetValueOrDefault(-1) lets
            ' a missing value pass.
            If target.SequenceInProtection.GetValueOrDefault(-1) = 4 Then
                Throw New ProjectChangeException("FILE_REJECTED", "A rejected file cannot be replaced.", target.NodeId)
            End If
            ' The new version goes under the same parent as the file it replaces.
            Dim section = RequireSection(batch, target.ParentId)
            Dim country = NormalizeCountry(change.CountryCode)
            ' The country falls back to the replaced file's own code, and then to the referent
            ' country for the sequence lookup.
            If country = String.Empty Then country = target.CountryCode
            Dim sequence = ResolveEditableSequence(batch, change, If(country = String.Empty, batch.ReferentCountry, country))
            ' Uses the requested name, else the replaced file's name, before the naming policy
            ' adjusts it.
            Dim requestedName = If(String.IsNullOrWhiteSpace(change.Name), target.FileName, change.Name.Trim())
            Dim item = InsertFileNode(batch, change, New FileNodeRequest With {
                .Section = section,
                .SourcePath = change.SourcePath,
                .ExpectedSha256 = change.ExpectedSha256,
                .Name = DossierReplacementFileNamePolicy.ResolveReadableName(change.SourcePath, requestedName, "replace", False, True),
                .DocumentId = change.DocumentId,
                .DocumentDate = change.DocumentDate,
                .CountryCode = country,
                .Sequence = sequence,
                .ReplacedNodeId = target.NodeId,
                .AllowDuplicateContent = change.AllowDuplicateContent,
                .AllowNonPdf = change.AllowNonPdf
            })
            ' The new row is the operation's node and the replaced file is its target.
            ' CancelReplacement can look the operation up from either side.
            DossierFileOperationStore.Record(batch.Connection, batch.Transaction, DossierFileOperationStore.ReplaceOperationType,
                                             item.NodeId, target.NodeId, sequence?.SequenceNx.ToString(), NullIfEmpty(item.CountryCode))
            If change.Attributes IsNot Nothing AndAlso change.Attributes.Count > 0 Then ApplyAttributes(batch, item.NodeId, change.Attributes)
            ' Set after the insert so that the item reports both files.
            item.TargetNodeId = target.NodeId
            Return item
        End Function

        ''' <summary>
        ''' Records a 'delete' operation: pending in the pending sequence or an N0 sequence, and
        ''' effective once that sequence is protected.
        ''' </summary>
        Private Shared Function ExcludeFile(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim node = RequireFile(batch, change.NodeId)
            ' Same guard as for replacing: a file already excluded or being replaced is refused.
            If CountOpenOperations(batch, node.NodeId) > 0 Then
                Throw New ProjectChangeException("FILE_ALREADY_CHANGED", "The file is already replaced or excluded.", node.NodeId)
            End If
            Dim country = NormalizeCountry(change.CountryCode)
            If country = String.Empty Then country = node.CountryCode
            Dim sequence = ResolveEditableSequence(batch, change, If(country = String.Empty, batch.ReferentCountry, country))
            ' No tree row changes here. The exclusion exists only as this operation, which has no
            ' target.
            DossierFileOperationStore.Record(batch.Connection, batch.Transaction, DossierFileOperationStore.DeleteOperationType,
                                             node.NodeId, Nothing, sequence?.SequenceNx.ToString(), NullIfEmpty(country))
            Dim item = NewItem(change, node.NodeId)
            item.FilePath = node.FilePath
            item.Sha256 = node.Sha256
            item.SequenceNumber = sequence?.SequenceNum
            ' Reported as the effective country, so empty and RC become the referent country.
            item.CountryCode = EffectiveCountry(batch, country)
            Return item
        End Function

        Private Shared Function CancelExclusion(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim node = RequireFile(batch, change.NodeId)
            ' Collects all uncancelled delete operations on the node, whatever their sequence.
            Dim operations = FindOpenOperations(batch, DossierFileOperationStore.DeleteOperationType, "NodeId", node.NodeId)
            If operations.Count = 0 Then Throw New ProjectChangeException("NOT_EXCLUDED", "The file has no exclusion to cancel.", node.NodeId)
            For Each operation In operations
                ' Protection 0 means the sequence is unprotected or missing. Any other value stops
                ' the cancel with SEQUENCE_PROTECTED.
                If operation.Protection <> 0 Then Throw New ProjectChangeException("SEQUENCE_PROTECTED", "The exclusion belongs to a protected sequence.", node.NodeId)
                DossierFileOperationStore.Cancel(batch.Connection, batch.Transaction, operation.OperationId)
            Next
            Dim item = NewItem(change, node.NodeId)
            item.FilePath = node.FilePath
            Return item
        End Function

        ''' <summary>
        ''' Withdraws a pending replacement, named by either file; the replacing file stays as a
        ''' new draft without its replacement link.
        ''' </summary>
        Private Shared Function CancelReplacement(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim node = RequireFile(batch, change.NodeId)
            ' The node is first looked up as the replacing file (NodeId) and, only if nothing is
            ' found, as the replaced file (TargetNodeId). Either file of the pair can therefore
            ' name the replacement.
            Dim operations = FindOpenOperations(batch, DossierFileOperationStore.ReplaceOperationType, "NodeId", node.NodeId)
            If operations.Count = 0 Then operations = FindOpenOperations(batch, DossierFileOperationStore.ReplaceOperationType, "TargetNodeId", node.NodeId)
            If operations.Count = 0 Then Throw New ProjectChangeException("NOT_REPLACED", "The file has no replacement to cancel.", node.NodeId)
            Dim item = NewItem(change)
            For Each operation In operations
                If operation.Protection <> 0 Then Throw New ProjectChangeException("SEQUENCE_PROTECTED", "The replacement belongs to a protected sequence.", node.NodeId)
                DossierFileOperationStore.Cancel(batch.Connection, batch.Transaction, operation.OperationId)
                ' Clears the link on the replacing row, but only while it still points at this
                ' target.
                batch.Execute("UPDATE TreeNodeData SET ReplacedNodeID=NULL WHERE NodeId=@NodeId AND ReplacedNodeID=@Target;", "@NodeId", operation.NodeId, "@Target", operation.TargetNodeId)
                ' When there are several operations, the item keeps the IDs of the last one.
                item.NodeId = operation.NodeId
                item.TargetNodeId = operation.TargetNodeId
            Next
            Return item
        End Function

        ''' <summary>
        ''' Deletes a file that no protected sequence has taken, together with its own pending
        ''' operations. A file that another draft replaces must lose that replacement first.
        ''' </summary>
        Private Shared Function RemoveDraft(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim node = RequireFile(batch, change.NodeId)
            ' A NULL in-sequence protection counts as 0 and passes the first test. IsProtected
            ' then checks the in and out protect types together.
            If node.SequenceInProtection.GetValueOrDefault(0) <> 0 OrElse node.IsProtected Then
                Throw New ProjectChangeException("FILE_PROTECTED", "Only a draft file can be removed.", node.NodeId)
            End If
            ' A draft that an open replacement targets would leave that replacement pointing at
            ' nothing, so the replacement must be cancelled first.
            If FindOpenOperations(batch, DossierFileOperationStore.ReplaceOperationType, "TargetNodeId", node.NodeId).Count > 0 Then
                Throw New ProjectChangeException("FILE_REPLACED", "Cancel the replacement of this file first.", node.NodeId)
            End If
            If Convert.ToInt32(batch.Scalar("SELECT COUNT(*) FROM TreeNodeData WHERE MainNodeID=@NodeId;", "@NodeId", node.NodeId), CultureInfo.InvariantCulture) > 0 Then
                Throw New ProjectChangeException("NODE_HAS_CHILDREN", "The node has child nodes.", node.NodeId)
            End If
            ' Nothing as the type matches every operation type. This clears the node's own
            ' exclusions and replacements before its row is deleted.
            For Each operation In FindOpenOperations(batch, Nothing, "NodeId", node.NodeId)
                DossierFileOperationStore.Cancel(batch.Connection, batch.Transaction, operation.OperationId)
            Next
            ' Only the tree row is deleted. Its operations were cancelled above, so none stays
            ' open for the removed node.
            batch.Execute("DELETE FROM TreeNodeData WHERE NodeId=@NodeId;", "@NodeId", node.NodeId)
            Dim item = NewItem(change, node.NodeId)
            item.FilePath = node.FilePath
            item.Sha256 = node.Sha256
            Return item
        End Function

        ''' <summary>
        ''' Hashes the source, checks it, and inserts a draft file row under the section with the
        ''' file's stored path NNNN\FILES\&lt;legacy MD5&gt;.&lt;ext&gt; as the desktop save writes
        ''' it. The copy itself is staged on the batch.
        ''' </summary>
        Private Shared Function InsertFileNode(batch As EditBatch, change As ProjectChange, request As FileNodeRequest) As ProjectChangeItem
            If String.IsNullOrWhiteSpace(request.SourcePath) Then Throw New ProjectChangeException("INVALID_ARGUMENT", "sourcePath is required.")
            ' The full path makes the hash, the checks, the stored OriginalFilePath and the staged
            ' copy all use the same absolute source.
            Dim sourcePath = Path.GetFullPath(request.SourcePath.Trim())
            If Not File.Exists(sourcePath) Then Throw New ProjectChangeException("SOURCE_NOT_FOUND", "The source file was not found.", request.SourcePath)

            Dim length As Long
            Dim hashes = ComputeHashes(sourcePath, length)
            ' An expected hash is optional. When one is given it must match, ignoring case and
            ' surrounding spaces.
            If Not String.IsNullOrWhiteSpace(request.ExpectedSha256) AndAlso
               Not String.Equals(request.ExpectedSha256.Trim(), hashes.Sha256, StringComparison.OrdinalIgnoreCase) Then
                Throw New ProjectChangeException("SHA256_MISMATCH", "The source file does not have the expected SHA-256.", request.SourcePath)
            End If
            Dim isPdf = HasPdfHeader(sourcePath)
            If Not isPdf AndAlso Not request.AllowNonPdf Then
                Throw New ProjectChangeException("NOT_PDF", "Only PDF documents are accepted unless allowNonPdf is set.", request.SourcePath)
            End If
            ' Only rows with a stored path count as holding content, so sections and rows without
            ' files never match.
            If Not request.AllowDuplicateContent Then
                Dim duplicate = batch.Scalar("SELECT NodeId FROM TreeNodeData WHERE LOWER(COALESCE(Sha256Hash,''))=@Sha256 AND COALESCE(FilePath,'')<>'' LIMIT 1;", "@Sha256", hashes.Sha256)
                If duplicate IsNot Nothing Then
                    Throw New ProjectChangeException("DUPLICATE_CONTENT", "The dossier already holds a file with the same content.", Text(duplicate))
                End If
            End If

            Dim documentId = If(request.DocumentId, String.Empty).Trim()
            ' A missing document ID gets a new GUID in hyphenated D format.
            If documentId = String.Empty Then documentId = Guid.NewGuid().ToString("D")
            ' A sequence's own country overrides the requested one. Without a sequence the
            ' request's code is used, trimmed and upper-cased.
            Dim country = If(request.Sequence IsNot Nothing, request.Sequence.SequenceCountryCode, If(request.CountryCode, String.Empty).Trim().ToUpperInvariant())
            ' Document IDs must be unique per country, and empty stored codes are read as RC.
            ' Example: an existing row with ID D and no country, and a new file with ID D and no
            ' country, both compare as RC, so the insert is refused.
            If Convert.ToInt32(batch.Scalar("SELECT COUNT(*) FROM TreeNodeData WHERE DossierFileId=@DocumentId AND UPPER(COALESCE(NULLIF(MainCountryCode,''),'RC'))=@Country;",
                                            "@DocumentId", documentId, "@Country", If(country = String.Empty, "RC", country)), CultureInfo.InvariantCulture) > 0 Then
                Throw New ProjectChangeException("DOCUMENT_ID_EXISTS", "The document ID is already used in this dossier.", documentId)
            End If

            ' A missing date falls back to today, and the row stores it as yyyy-MM-dd.
            Dim documentDate = If(ParseDate(request.DocumentDate, "documentDate"), Date.Today).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

            Dim extension = Path.GetExtension(sourcePath).ToLowerInvariant()
            ' A PDF without an extension still gets .pdf, so the stored path shows its type.
            If extension = String.Empty AndAlso isPdf Then extension = ".pdf"
            ' With a sequence, the folder comes from its number. Without one, it comes from the
            ' number after the highest SequenceNum, where -1 stands for an empty Sequences table.
            Dim folder = If(request.Sequence IsNot Nothing,
                            DossierSequenceNumberPolicy.FormatProjectFolderName(request.Sequence.SequenceNum.ToString(CultureInfo.InvariantCulture), 0),
                            DossierSequenceNumberPolicy.FormatProjectFolderName(String.Empty,
                                DossierSequenceNumberPolicy.GetNextSequenceNumber(Convert.ToInt32(batch.Scalar("SELECT COALESCE(MAX(SequenceNum),-1) FROM Sequences;"), CultureInfo.InvariantCulture))))
            ' Paths are content-addressed: two sources with the same legacy MD5 and extension in
            ' one folder share a stored path, and StageCopy keeps a single copy. With folder 0003
            ' and hash h, the path is 0003\FILES\h.pdf.
            Dim storedPath = folder & "\FILES\" & hashes.LegacyMd5 & extension
            Dim name = If(request.Name, String.Empty).Trim()
            If name = String.Empty Then name = Path.GetFileNameWithoutExtension(sourcePath)

            Dim warnings As New List(Of String)()
            ' The page count is probed only for PDFs. It is Nothing otherwise, and PagesCount is
            ' then written as NULL.
            Dim pages = If(isPdf, ProbePdf(sourcePath, warnings), Nothing)
            Dim nodeId = Guid.NewGuid().ToString("D")
            ' New rows start in the Draft lifecycle state.
            Dim imageIndex = DossierFileStateCatalog.GetLifecycleImageIndex(DossierFileLifecycleState.Draft)
            ' Keys are matched to the table's columns case-insensitively, and InsertTreeRow skips
            ' columns the project's tree lacks. The new row is placed after the section's existing
            ' children, one level below it. MohSubmitNumber and SequenceInGuid are NULL when there
            ' is no sequence.
            batch.InsertTreeRow(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"ImageIndex", imageIndex},
                {"SelectedImageIndex", DossierFileStateCatalog.GetSelectedImageIndex(imageIndex)},
                {"DossierFileNodeKind", DossierFileNodeKindPersistence.Serialize(DossierFileNodeKind.RegularDossierFile)},
                {"DossierFileDiagnosticState", DossierFileDiagnosticPersistence.Serialize(DossierFileDiagnosticState.None)},
                {"FileName", name},
                {"MainNodeID", request.Section.NodeId},
                {"MainDrugRegistrationDocCode", ResolveSectionDocumentCode(batch, request.Section)},
                {"MainCountryCode", country},
                {"Index", NextChildIndex(batch, request.Section.NodeId)},
                {"Level", request.Section.Level + 1},
                {"MainCTDNum", request.Section.MainCtdNumber},
                {"FilePath", storedPath},
                {"MD5LikeHash", hashes.LegacyMd5},
                {"DossierAddDate", documentDate},
                {"FileOperationType", String.Empty},
                {"MohSubmitNumber", If(request.Sequence Is Nothing, Nothing, request.Sequence.SequenceNum.ToString(CultureInfo.InvariantCulture))},
                {"DossierFileId", documentId},
                {"NodeId", nodeId},
                {"PagesCount", If(pages.HasValue, pages.Value.ToString(CultureInfo.InvariantCulture), Nothing)},
                {"FileSize", DossierFileSizeMetadata.FormatMegabytes(length)},
                {"FileSizeBytes", length},
                {"Sha1Hash", hashes.Sha1},
                {"Sha256Hash", hashes.Sha256},
                {"Md5Hash", hashes.Md5},
                {"OriginalFilePath", sourcePath},
                {"SequenceInGuid", If(request.Sequence Is Nothing, Nothing, request.Sequence.SequenceNx.ToString())},
                {"ReplacedNodeID", request.ReplacedNodeId}
            })
            ' A dry run stages nothing, so CopyStagedFiles has no file to write for it.
            If Not batch.DryRun Then batch.StageCopy(sourcePath, storedPath)

            Dim item = NewItem(change, nodeId)
            item.FilePath = storedPath
            item.Sha256 = hashes.Sha256
            item.SequenceNumber = request.Sequence?.SequenceNum
            item.CountryCode = EffectiveCountry(batch, country)
            ' Warnings stay Nothing on the item unless the PDF probe produced some.
            If warnings.Count > 0 Then item.Warnings = warnings
            Return item
        End Function

        ''' <summary>
        ''' The file's hashes as validate reads them again; a read that fails ends the batch.
        ''' </summary>
        Private Shared Function ComputeHashes(filePath As String, ByRef length As Long) As DossierIntegrityHashes
            ' Any status other than Success throws IOException with the reader's message. The
            ' change then fails rather than storing a row without hashes.
            Dim read = New DossierIntegrityHashProvider().ReadHashes(filePath, Nothing)
            If read.Status <> DossierIntegrityHashReadStatus.Success Then Throw New IOException(read.ErrorMessage)
            ' The length is read from the file system after hashing and returned by reference.
            length = New FileInfo(filePath).Length
            Return read.Hashes
        End Function

        Private Shared Function HasPdfHeader(filePath As String) As Boolean
            ' Upper bound 4 gives five bytes, the length of %PDF-.
            Dim header(4) As Byte
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' A file shorter than five bytes, or a read that returns fewer, counts as not PDF.
                If stream.Read(header, 0, header.Length) <> header.Length Then Return False
            End Using
            Return header(0) = AscW("%"c) AndAlso header(1) = AscW("P"c) AndAlso header(2) = AscW("D"c) AndAlso header(3) = AscW("F"c) AndAlso header(4) = AscW("-"c)
        End Function

        ''' <summary>
        ''' The page count through PdfPig. A protected or unreadable PDF is kept as it is, with a
        ''' warning for the item.
        ''' </summary>
        Private Shared Function ProbePdf(filePath As String, warnings As List(Of String)) As Integer?
            Try
                Using document = PdfDocument.Open(filePath)
                    ' An encrypted PDF is accepted and its page count is still returned, together
                    ' with a warning.
                    If document.IsEncrypted Then warnings.Add("Protected PDF preserved as is: " & Path.GetFileName(filePath))
                    Return document.NumberOfPages
                End Using
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                warnings.Add("Unreadable or protected PDF preserved as is: " & Path.GetFileName(filePath) & " (" & ex.Message & ")")
                Return Nothing
            End Try
        End Function

        Private NotInheritable Class OpenOperation
            Public Property OperationId As String = String.Empty
            Public Property NodeId As String = String.Empty
            Public Property TargetNodeId As String = String.Empty
            ''' <summary>
            ''' Protect type of the operation's sequence, or 0 when it has none.
            ''' </summary>
            Public Property Protection As Integer
        End Class

        ''' <summary>
        ''' Uncancelled operations of a type (Nothing for any) on one node, with the protect type of
        ''' their sequence (0 when pending).
        ''' </summary>
        Private Shared Function FindOpenOperations(batch As EditBatch, operationType As String, nodeColumn As String, nodeId As String) As List(Of OpenOperation)
            Dim operations As New List(Of OpenOperation)()
            ' Only the two known column names can reach the SQL text, and any other value selects
            ' NodeId. "@Type IS NULL" lets a Nothing type match every operation type. Cancelled
            ' rows are always left out.
            Using command = batch.NewCommand(
                "SELECT o.OperationId, o.NodeId, o.TargetNodeId, COALESCE(s.SequenceProtectTypeNx,0) AS Protection FROM DossierFileOperations o " &
                "LEFT JOIN Sequences s ON s.SequenceNx=o.SequenceNx WHERE o." & If(nodeColumn = "TargetNodeId", "TargetNodeId", "NodeId") & "=@NodeId " &
                "AND o.CancelledAt IS NULL AND (@Type IS NULL OR o.OperationType=@Type);", "@NodeId", nodeId, "@Type", operationType)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        operations.Add(New OpenOperation With {
                            .OperationId = Text(reader("OperationId")),
                            .NodeId = Text(reader("NodeId")),
                            .TargetNodeId = Text(reader("TargetNodeId")),
                            .Protection = If(Number(reader("Protection")), 0)
                        })
                    End While
                End Using
            End Using
            Return operations
        End Function

        ''' <summary>Uncancelled exclusions of the file and replacements that target it.</summary>
        Private Shared Function CountOpenOperations(batch As EditBatch, nodeId As String) As Integer
            ' Counts exclusions of the file plus replacements that target it. Replacements in
            ' which the file is the new version are not counted.
            Return FindOpenOperations(batch, DossierFileOperationStore.DeleteOperationType, "NodeId", nodeId).Count +
                   FindOpenOperations(batch, DossierFileOperationStore.ReplaceOperationType, "TargetNodeId", nodeId).Count
        End Function

        Private Shared Function NullIfEmpty(value As String) As String
            ' Blank or Nothing become Nothing, so the operation stores NULL; other values are
            ' trimmed.
            Return If(String.IsNullOrWhiteSpace(value), Nothing, value.Trim())
        End Function

    End Class

End Namespace
