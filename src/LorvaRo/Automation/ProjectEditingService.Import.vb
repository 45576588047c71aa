' Imports a checked regulatory package into the dossier database inside an edit batch.
' ImportPackage opens the package through OpenPackage and binds each distinct package sequence
' number to a sequence record. It reuses an N0 sequence that FindSequence finds, or creates a new
' one. Then it passes every document to ImportDocument, which handles it as a deletion, a
' replacement or an addition. Additions and replacements insert file nodes through ImportFile.
' Additions choose their section through ResolveImportSection, FindSectionsByCode and
' CreateStandardSection, and FindDocumentNode locates the existing node a deletion or replacement
' targets, by DocId and effective country.
Imports System.Data.SQLite
Imports System.Globalization

Namespace Automation

    Partial Friend NotInheritable Class ProjectEditingService

        ''' <summary>
        ''' Document code of the catch-all section. It is used both to look that section up and to
        ''' stamp it when CreateStandardSection builds one.
        ''' </summary>
        Private Const StandardSectionDocumentCode As String = "99999"

        ''' <summary>
        ''' Imports an R.022 XML or ZIP read and checked by RegulatoryPackageInspectionService: every
        ''' package sequence becomes (or reuses) an editable N0 sequence, DocIds are kept, new
        ''' documents go to the section their DocId or code maps to (else the unique section with
        ''' that code, else the standard 99999 section), and replacements and deletions become file
        ''' operations. One nested item per document.
        ''' </summary>
        Private Shared Function ImportPackage(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            ' Both checks run before the package is opened. The path is trimmed for the existence
            ' check and the request, so surrounding whitespace is accepted.
            If String.IsNullOrWhiteSpace(change.SourcePath) Then Throw New ProjectChangeException("INVALID_ARGUMENT", "sourcePath is required.")
            If Not IO.File.Exists(change.SourcePath.Trim()) Then Throw New ProjectChangeException("SOURCE_NOT_FOUND", "The package was not found.", change.SourcePath)
            ' Schema checking is always requested here; the expanded-size and entry-count limits
            ' pass through from the change as given.
            Dim packageRequest As New RegulatoryPackageRequest With {
                .SourcePath = change.SourcePath.Trim(),
                .CheckSchema = True,
                .MaxExpandedBytes = change.MaxExpandedBytes,
                .MaxArchiveEntries = change.MaxArchiveEntries
            }
            Dim item = NewItem(change)
            ' The lists are allocated up front so each document can append to them; an empty
            ' warning list is dropped again before returning.
            item.Items = New List(Of ProjectChangeItem)()
            item.Warnings = New List(Of String)()

            Using package = OpenPackage(packageRequest, batch)
                ' An invalid package aborts the whole import before any sequence is written; its
                ' findings, joined with "; ", become the error detail.
                If Not package.Result.Valid Then
                    Throw New ProjectChangeException("PACKAGE_INVALID", "The package did not pass its schema and checksum checks.", String.Join("; ", package.Result.Findings))
                End If
                Dim country = NormalizeCountry(change.CountryCode)
                ' A country given in the change wins; only when it normalizes to empty is the
                ' country the package declares used.
                If country = String.Empty Then country = package.Result.CountryCode
                item.CountryCode = country

                ' Maps each package sequence number to the record its documents are filed under.
                ' It is complete before any document is imported, so the lookup in the document
                ' loop cannot miss.
                Dim sequences As New Dictionary(Of Integer, ProjectSequenceSaveRecord)()
                ' Distinct numbers in ascending order: documents in sequences 3, 1, 3 resolve
                ' sequence 1 and then 3, each exactly once.
                For Each sequenceNumber In package.Result.Documents.Select(Function(document) document.SequenceNumber).Distinct().OrderBy(Function(value) value)
                    Dim sequence = FindSequence(batch, sequenceNumber, country)
                    If sequence Is Nothing Then
                        ' A missing sequence is created as N0 with a fresh id. Without a reason
                        ' its description becomes "Imported from " plus the package file name, and
                        ' a missing application type defaults to new registration.
                        sequence = New ProjectSequenceSaveRecord With {
                            .SequenceNx = Guid.NewGuid(),
                            .SequenceNum = sequenceNumber,
                            .SequenceCountryCode = country,
                            .SequenceProtectTypeNx = 0,
                            .SequenceDescr = If(String.IsNullOrWhiteSpace(change.Reason), "Imported from " & IO.Path.GetFileName(packageRequest.SourcePath), change.Reason.Trim()),
                            .SeqApplTypeNx = RequireApplicationType(change.ApplicationType, DossierApplicationTypeCatalog.NewRegistrationApplicationTypeNx)
                        }
                        ' Persisted at once, before any file node or file operation refers to its
                        ' SequenceNx.
                        ProjectSequencePersistenceService.UpsertAll(batch.Connection, {sequence})
                    ElseIf sequence.SequenceProtectTypeNx <> 0 Then
                        ' An existing sequence is reused only while it is N0; any other protect
                        ' type rejects the whole import.
                        Throw New ProjectChangeException("SEQUENCE_PROTECTED", "The package sequence already exists as a protected sequence.", FormatSequence(sequenceNumber, country))
                    End If
                    sequences.Add(sequenceNumber, sequence)
                Next

                ' Documents go sequence by sequence; within a sequence, deletions sort key 1 and
                ' everything else 0, so adds and replacements run before deletions.
                For Each document In package.Result.Documents.OrderBy(Function(value) value.SequenceNumber).ThenBy(Function(value) If(value.Operation = "delete", 1, 0))
                    ' Cancellation is checked before each document, so a cancel stops between
                    ' documents, not midway through one.
                    batch.Context.ThrowIfCancellationRequested()
                    Dim documentItem = ImportDocument(batch, change, document, sequences(document.SequenceNumber), country)
                    item.Items.Add(documentItem)
                    ' Per-document warnings are also collected on the package item, so the caller
                    ' sees them without walking the nested items.
                    If documentItem.Warnings IsNot Nothing Then item.Warnings.AddRange(documentItem.Warnings)
                Next
                ' A sequence number is reported only when the package touched exactly one
                ' sequence; with none or several it is Nothing.
                item.SequenceNumber = If(sequences.Count = 1, sequences.Keys.First(), CType(Nothing, Integer?))
                item.SequenceStatus = "N0"
                ' The embedded and extracted files live only as long as the package.
                If Not batch.DryRun Then batch.CopyStagedFiles()
            End Using
            ' No warnings are reported as Nothing rather than as an empty list.
            If item.Warnings.Count = 0 Then item.Warnings = Nothing
            Return item
        End Function

        Private Shared Function OpenPackage(request As RegulatoryPackageRequest, batch As EditBatch) As RegulatoryPackageInspectionService.OpenedRegulatoryPackage
            Try
                ' Package assets are looked up in the batch's asset directory, or in the
                ' application base directory when the batch has none.
                Return RegulatoryPackageInspectionService.Open(request, If(batch.AssetDirectory, AppContext.BaseDirectory), batch.Context)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is Xml.XmlException OrElse
                                       TypeOf ex Is Xml.Schema.XmlSchemaException OrElse TypeOf ex Is UnauthorizedAccessException
                ' Only I/O, XML, schema and access errors become PACKAGE_READ_FAILED with the
                ' original message as detail; any other exception propagates unchanged.
                Throw New ProjectChangeException("PACKAGE_READ_FAILED", "The package could not be read.", ex.Message)
            End Try
        End Function

        Private Shared Function ImportDocument(batch As EditBatch, change As ProjectChange, document As RegulatoryPackageDocument,
                                               sequence As ProjectSequenceSaveRecord, country As String) As ProjectChangeItem
            ' Any operation other than "delete" or "replace", an empty one included, is imported
            ' as an addition.
            Select Case document.Operation
                Case "delete"
                    ' A deletion removes nothing here. It records a delete file operation against
                    ' the found node for this sequence and reports it as kind "exclude", with the
                    ' node's path and hash.
                    Dim target = FindDocumentNode(batch, document.DocumentId, country)
                    DossierFileOperationStore.Record(batch.Connection, batch.Transaction, DossierFileOperationStore.DeleteOperationType,
                                                     target.NodeId, Nothing, sequence.SequenceNx.ToString(), country)
                    Return New ProjectChangeItem With {
                        .Kind = "exclude", .NodeId = target.NodeId, .FilePath = target.FilePath, .Sha256 = target.Sha256,
                        .SequenceNumber = sequence.SequenceNum, .CountryCode = country
                    }
                Case "replace"
                    ' A replacement finds the old node by ReplacedDocumentId and puts the new file
                    ' in the old node's parent section. It then records a replace operation that
                    ' links the new node to the old one.
                    Dim target = FindDocumentNode(batch, document.ReplacedDocumentId, country)
                    Dim replacing = ImportFile(batch, change, document, RequireSection(batch, target.ParentId), sequence, country, target.NodeId)
                    DossierFileOperationStore.Record(batch.Connection, batch.Transaction, DossierFileOperationStore.ReplaceOperationType,
                                                     replacing.NodeId, target.NodeId, sequence.SequenceNx.ToString(), country)
                    replacing.Kind = "replace"
                    replacing.TargetNodeId = target.NodeId
                    Return replacing
                Case Else
                    ' Only additions choose a section through the mapping and code rules.
                    Dim added = ImportFile(batch, change, document, ResolveImportSection(batch, change, document), sequence, country, Nothing)
                    added.Kind = "add"
                    Return added
            End Select
        End Function

        Private Shared Function ImportFile(batch As EditBatch, change As ProjectChange, document As RegulatoryPackageDocument, section As TreeNode,
                                           sequence As ProjectSequenceSaveRecord, country As String, replacedNodeId As String) As ProjectChangeItem
            Dim documentDate As Date
            ' The new node is inserted from the file extracted from the package, and the hash the
            ' package computed is its expected hash. Non-PDF files are accepted for imports.
            Dim item = InsertFileNode(batch, change, New FileNodeRequest With {
                .Section = section,
                .SourcePath = document.MaterializedPath,
                .ExpectedSha256 = document.ActualSha256,
                .Name = document.Name,
                .DocumentId = document.DocumentId,
                .DocumentDate = If(Date.TryParse(document.DocumentDate, CultureInfo.InvariantCulture, DateTimeStyles.None, documentDate),
                                   documentDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), String.Empty),
                .CountryCode = country,
                .Sequence = sequence,
                .ReplacedNodeId = replacedNodeId,
                .AllowDuplicateContent = change.AllowDuplicateContent,
                .AllowNonPdf = True
            })
            ' Attributes are applied only after the node exists. A rule or SQLite failure does not
            ' undo the insert; it is turned into a warning that names the DocId.
            If document.Attributes.Count > 0 Then
                Try
                    ApplyAttributes(batch, item.NodeId, document.Attributes)
                Catch ex As Exception When TypeOf ex Is ProjectChangeException OrElse TypeOf ex Is SQLiteException
                    If item.Warnings Is Nothing Then item.Warnings = New List(Of String)()
                    item.Warnings.Add("Attributes of " & document.DocumentId & " were not kept: " & ex.Message)
                End Try
            End If
            Return item
        End Function

        ''' <summary>
        ''' sectionMappings maps a DocId or a document code to a section NodeId; without a mapping the
        ''' one section carrying the document code is used, and without one the standard 99999
        ''' section, created on demand.
        ''' </summary>
        Private Shared Function ResolveImportSection(batch As EditBatch, change As ProjectChange, document As RegulatoryPackageDocument) As TreeNode
            If change.SectionMappings IsNot Nothing Then
                ' The DocId is tried before the document code. Mapping keys are trimmed and
                ' compared without case.
                For Each key In {document.DocumentId, document.DocumentCode}
                    Dim mapped = change.SectionMappings.FirstOrDefault(Function(pair) String.Equals(pair.Key?.Trim(), key, StringComparison.OrdinalIgnoreCase))
                    ' A match is detected by a non-Nothing key, because FirstOrDefault over pairs
                    ' yields a default pair when nothing matches. A Nothing or empty DocId or code
                    ' is skipped, since VB compares Nothing as equal to empty text.
                    If mapped.Key IsNot Nothing AndAlso key <> String.Empty Then Return RequireSection(batch, mapped.Value)
                Next
            End If
            ' With no mapping, exactly one section carrying the code is used, and several raise
            ' SECTION_AMBIGUOUS. With none, the standard section is used.
            Dim candidates = FindSectionsByCode(batch, document.DocumentCode)
            If candidates.Count = 1 Then Return RequireSection(batch, candidates(0))
            If candidates.Count > 1 Then
                Throw New ProjectChangeException("SECTION_AMBIGUOUS", "Several sections carry the document code; map it in sectionMappings.", document.DocumentCode & " (" & document.DocumentId & ")")
            End If
            Dim standard = FindSectionsByCode(batch, StandardSectionDocumentCode)
            ' If several standard sections exist, the one with the lowest ID is taken; when there
            ' is none, one is created.
            If standard.Count > 0 Then Return RequireSection(batch, standard(0))
            Return RequireSection(batch, CreateStandardSection(batch))
        End Function

        Private Shared Function FindSectionsByCode(batch As EditBatch, documentCode As String) As List(Of String)
            Dim sections As New List(Of String)()
            ' A blank code returns an empty list without querying, which sends callers on to the
            ' standard section.
            If String.IsNullOrWhiteSpace(documentCode) Then Return sections
            ' Stored codes are trimmed and NULL is read as empty before comparing. Ordering by ID
            ' makes the first entry the oldest matching row.
            Using command = batch.NewCommand("SELECT NodeId, ImageIndex, FilePath FROM TreeNodeData WHERE TRIM(COALESCE(EaesDocCode,''))=@Code ORDER BY ID;", "@Code", documentCode.Trim())
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        ' Only rows without a file path whose image index resolves to a non-file
                        ' node count as sections; a missing image index is read as 0.
                        If Text(reader("FilePath")) = String.Empty AndAlso DossierFileStateCatalog.ResolveNodeKind(If(Number(reader("ImageIndex")), 0)) = DossierFileNodeKind.NotFile Then
                            sections.Add(Text(reader("NodeId")))
                        End If
                    End While
                End Using
            End Using
            Return sections
        End Function

        ''' <summary>The standard top-level section for documents of code 99999, as the template has it.</summary>
        Private Shared Function CreateStandardSection(batch As EditBatch) As String
            ' The section is placed at level 0 after every existing top-level row. Its Index is
            ' the highest Index among rows without MainNodeID plus one, or 0 when there are none,
            ' so top-level indexes 0 to 4 give 5.
            Dim nodeId = Guid.NewGuid().ToString("D")
            batch.InsertTreeRow(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"ImageIndex", 0},
                {"SelectedImageIndex", DossierFileStateCatalog.GetSelectedImageIndex(0)},
                {"FileName", "Прочие документы"},
                {"Index", Convert.ToInt32(batch.Scalar("SELECT COALESCE(MAX([Index]),-1)+1 FROM TreeNodeData WHERE MainNodeID IS NULL;"), CultureInfo.InvariantCulture)},
                {"Level", 0},
                {"MainCTDNum", String.Empty},
                {"OtdNumber", String.Empty},
                {"EaesDocCode", StandardSectionDocumentCode},
                {"EaesFolderName", "other"},
                {"MainDrugRegistrationDocCode", String.Empty},
                {"NodeId", nodeId}
            })
            Return nodeId
        End Function

        Private Shared Function FindDocumentNode(batch As EditBatch, documentId As String, country As String) As TreeNode
            ' The DocId is matched against DossierFileId, or against MD5LikeHash when
            ' DossierFileId is NULL or empty; a Nothing DocId is searched as empty text.
            Using command = batch.NewCommand("SELECT NodeId, MainCountryCode FROM TreeNodeData WHERE COALESCE(NULLIF(DossierFileId,''),MD5LikeHash)=@DocumentId ORDER BY ID;", "@DocumentId", If(documentId, String.Empty).Trim())
                Dim candidates As New List(Of String)()
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        ' Both sides are compared by effective country, without case, so a node
                        ' stored under the referent's code matches the referent country and the
                        ' reverse.
                        If String.Equals(EffectiveCountry(batch, Text(reader("MainCountryCode"))), EffectiveCountry(batch, country), StringComparison.OrdinalIgnoreCase) Then
                            candidates.Add(Text(reader("NodeId")))
                        End If
                    End While
                End Using
                If candidates.Count = 0 Then Throw New ProjectChangeException("DOCUMENT_NOT_FOUND", "The package names a document the dossier does not hold.", documentId)
                ' The lowest-ID candidate wins, and RequireFile turns it into the returned node.
                Return RequireFile(batch, candidates(0))
            End Using
        End Function

    End Class

End Namespace
