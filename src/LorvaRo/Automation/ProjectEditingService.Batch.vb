' Holds the per-batch machinery of the project editing service and the tree-node lookups its
' changes share. EditBatch carries one connection and the transaction every command must join, and
' it caches the tree table's column list. It stages file copies that reach the disk only after all
' changes have run, and it tracks the files it created so they can be deleted again or kept.
' TreeNode is a snapshot of one tree row joined with the protection of its in and out sequences;
' FindNode loads it and the Require helpers check it. The small helpers turn database values into
' trimmed text, nullable integers and country codes.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

Namespace Automation

    Partial Friend NotInheritable Class ProjectEditingService

        ''' <summary>
        ''' State shared by the changes of one batch: the connection and its transaction, the
        ''' project, and the file copies staged for the project's file layout. Copies run only once
        ''' every change has been applied, and are undone when the batch fails.
        ''' </summary>
        Private NotInheritable Class EditBatch
            ''' <summary>
            ''' Maps target path to source path. Keys are resolved targets compared
            ''' case-insensitively, so two changes that store the same content at the same path copy
            ''' it once.
            ''' </summary>
            Private ReadOnly _stagedCopies As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ''' <summary>
            ''' Only files this batch created on disk. DiscardFiles deletes these and nothing else,
            ''' and CommitFiles forgets them.
            ''' </summary>
            Private ReadOnly _createdFiles As New List(Of String)()
            ''' <summary>
            ''' Filled lazily by TreeColumns and Nothing until first read.
            ''' </summary>
            Private _treeColumns As HashSet(Of String)

            Public Sub New(connection As SQLiteConnection, projectPath As String, metadata As ProjectMetadataRecord,
                           assetDirectory As String, context As DossierOperationContext, dryRun As Boolean)
                Me.Connection = connection
                Me.ProjectPath = projectPath
                Me.Metadata = metadata
                Me.AssetDirectory = assetDirectory
                Me.Context = context
                Me.DryRun = dryRun
                ' Trimmed, upper-cased referent country from the project metadata, empty when the
                ' metadata has none. EffectiveCountry maps stored empty and RC codes to this
                ' value.
                Me.ReferentCountry = If(metadata.RcCountryCode2, String.Empty).Trim().ToUpperInvariant()
            End Sub

            Public ReadOnly Property Connection As SQLiteConnection
            ''' <summary>
            ''' Unlike the other properties this one is settable, so the transaction can be attached
            ''' after construction. Every command built here joins whatever transaction is set at
            ''' that moment.
            ''' </summary>
            Public Property Transaction As SQLiteTransaction
            Public ReadOnly Property ProjectPath As String
            Public ReadOnly Property Metadata As ProjectMetadataRecord
            Public ReadOnly Property AssetDirectory As String
            Public ReadOnly Property Context As DossierOperationContext
            Public ReadOnly Property DryRun As Boolean
            Public ReadOnly Property ReferentCountry As String

            Public ReadOnly Property TreeColumns As HashSet(Of String)
                Get
                    If _treeColumns Is Nothing Then
                        _treeColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        Using command As New SQLiteCommand("PRAGMA table_info(TreeNodeData);", Connection, Transaction)
                            Using reader = command.ExecuteReader()
                                While reader.Read()
                                    _treeColumns.Add(Convert.ToString(reader("name"), CultureInfo.InvariantCulture))
                                End While
                            End Using
                        End Using
                    End If
                    Return _treeColumns
                End Get
            End Property

            Public Function NewCommand(sql As String, ParamArray parameters As Object()) As SQLiteCommand
                Dim command As New SQLiteCommand(sql, Connection, Transaction)
                For index = 0 To parameters.Length - 2 Step 2
                    command.Parameters.AddWithValue(CStr(parameters(index)), If(parameters(index + 1), DBNull.Value))
                Next
                Return command
            End Function

            Public Function Scalar(sql As String, ParamArray parameters As Object()) As Object
                Using command = NewCommand(sql, parameters)
                    Dim value = command.ExecuteScalar()
                    ' SQL NULL and an empty result both come back as Nothing, so callers test one
                    ' case. The If(..., 0) fallbacks in callers rely on this.
                    Return If(TypeOf value Is DBNull, Nothing, value)
                End Using
            End Function

            ''' <summary>
            ''' Returns the affected row count reported by ExecuteNonQuery.
            ''' </summary>
            Public Function Execute(sql As String, ParamArray parameters As Object()) As Integer
                Using command = NewCommand(sql, parameters)
                    Return command.ExecuteNonQuery()
                End Using
            End Function

            ''' <summary>
            ''' Inserts one tree row, writing only the values whose columns the project's tree has.
            ''' </summary>
            Public Sub InsertTreeRow(values As Dictionary(Of String, Object))
                ' Keys the tree table lacks are dropped without error, so one values dictionary
                ' fits projects whose tree table has fewer columns. The match is case-insensitive
                ' through TreeColumns.
                Dim names = values.Keys.Where(Function(name) TreeColumns.Contains(name)).ToList()
                ' Column names are bracketed and values are bound by position. For ImageIndex and
                ' FileName the SQL becomes INSERT INTO TreeNodeData ([ImageIndex], [FileName])
                ' VALUES (@p0, @p1);
                Dim sql = "INSERT INTO TreeNodeData (" & String.Join(", ", names.Select(Function(name) "[" & name & "]")) & ") VALUES (" &
                          String.Join(", ", names.Select(Function(name, index) "@p" & index.ToString(CultureInfo.InvariantCulture))) & ");"
                Using command As New SQLiteCommand(sql, Connection, Transaction)
                    For index = 0 To names.Count - 1
                        ' Nothing values become DBNull, so optional columns are written as NULL.
                        command.Parameters.AddWithValue("@p" & index.ToString(CultureInfo.InvariantCulture), If(values(names(index)), DBNull.Value))
                    Next
                    command.ExecuteNonQuery()
                End Using
            End Sub

            ''' <summary>
            ''' Stages a copy of a source file to a stored project path. Content-addressed targets
            ''' that already exist are left as they are.
            ''' </summary>
            Public Sub StageCopy(sourcePath As String, storedPath As String)
                ' The target is resolved against the project path, so keys are absolute. The first
                ' source staged for a target wins and later ones are skipped.
                Dim target = FileSystemPath.ResolveStoredPath(ProjectPath, storedPath)
                If Not _stagedCopies.ContainsKey(target) Then _stagedCopies.Add(target, sourcePath)
            End Sub

            Public Sub CopyStagedFiles()
                For Each copy In _stagedCopies
                    ' Cancellation is checked before each file, so a cancelled batch stops before
                    ' its next copy. Files already created stay in _createdFiles for DiscardFiles.
                    Context.ThrowIfCancellationRequested()
                    ' An existing target is left untouched and not recorded, so DiscardFiles never
                    ' deletes a file this batch did not create.
                    If File.Exists(copy.Key) Then Continue For
                    Directory.CreateDirectory(Path.GetDirectoryName(copy.Key))
                    ' The copy goes to a unique temporary name beside the target and is then moved
                    ' into place, so the final path never holds a partly written file.
                    Dim staging = copy.Key & ".tmp-" & Guid.NewGuid().ToString("N")
                    Try
                        File.Copy(copy.Value, staging, False)
                        ' Overwrite is False, so if the target appears between the check and the
                        ' move, the move throws instead of replacing it.
                        File.Move(staging, copy.Key, False)
                        _createdFiles.Add(copy.Key)
                    Finally
                        ' This runs on success and failure. After a successful move the temporary
                        ' name is gone, so only a leftover from a failed copy or move is removed.
                        If File.Exists(staging) Then File.Delete(staging)
                    End Try
                Next
            End Sub

            ''' <summary>The batch is saved: the copied files now belong to the project.</summary>
            Public Sub CommitFiles()
                ' Emptying the list turns a later DiscardFiles into a no-op for these files.
                _createdFiles.Clear()
            End Sub

            Public Sub DiscardFiles()
                ' IO and access errors on delete are swallowed, so one locked file does not stop
                ' the others from being removed.
                For Each createdFile In _createdFiles
                    Try
                        File.Delete(createdFile)
                    Catch ex As IOException
                    Catch ex As UnauthorizedAccessException
                    End Try
                Next
                ' Cleared so that a second call does not try the same files again.
                _createdFiles.Clear()
            End Sub
        End Class

        ''' <summary>
        ''' One tree row with the protection of the sequences that include and exclude it.
        ''' </summary>
        Private NotInheritable Class TreeNode
            ''' <summary>
            ''' Text fields default to empty rather than Nothing, matching what Text returns for
            ''' NULL columns.
            ''' </summary>
            Public Property NodeId As String = String.Empty
            Public Property ParentId As String = String.Empty
            Public Property ImageIndex As Integer
            Public Property FileName As String = String.Empty
            Public Property FilePath As String = String.Empty
            Public Property Level As Integer
            Public Property MainCtdNumber As String = String.Empty
            Public Property OtdNumber As String = String.Empty
            Public Property EaesDocCode As String = String.Empty
            Public Property EaesFolderName As String = String.Empty
            Public Property DocumentCode As String = String.Empty
            Public Property CountryCode As String = String.Empty
            Public Property DossierFileId As String = String.Empty
            Public Property LegacyMd5 As String = String.Empty
            Public Property Sha256 As String = String.Empty
            Public Property ReplacedNodeId As String = String.Empty
            Public Property SequenceInGuid As String = String.Empty
            ''' <summary>
            ''' Nothing when the row has no in-sequence or its number does not parse.
            ''' </summary>
            Public Property SequenceInNumber As Integer?
            Public Property SequenceInProtection As Integer?
            Public Property SequenceExProtection As Integer?
            Public Property NodeKind As String = String.Empty

            ''' <summary>
            ''' A row counts as a file when it has a stored path or its image index resolves to a
            ''' file kind; a section has neither.
            ''' </summary>
            Public ReadOnly Property IsFile As Boolean
                Get
                    Return FilePath <> String.Empty OrElse
                        DossierFileStateCatalog.ResolveNodeKind(ImageIndex) <> DossierFileNodeKind.NotFile
                End Get
            End Property

            Public ReadOnly Property DocumentId As String
                Get
                    ' Prefers DossierFileId and falls back to the legacy MD5 for rows without one.
                    Return If(DossierFileId <> String.Empty, DossierFileId, LegacyMd5)
                End Get
            End Property

            ''' <summary>Included or excluded by a protected (1, 2, 3 or 5) sequence.</summary>
            Public ReadOnly Property IsProtected As Boolean
                Get
                    ' A missing protect type is passed on as an empty string.
                    Return HasProtectedDossierFileStatus(
                        If(SequenceInProtection.HasValue, SequenceInProtection.Value.ToString(CultureInfo.InvariantCulture), ""),
                        If(SequenceExProtection.HasValue, SequenceExProtection.Value.ToString(CultureInfo.InvariantCulture), ""))
                End Get
            End Property
        End Class

        ''' <summary>
        ''' The left joins keep rows whose sequences are missing or unset. The sequence columns then
        ''' read as NULL and become Nothing in FindNode.
        ''' </summary>
        Private Const NodeSelectSql As String = "
SELECT t.NodeId, t.MainNodeID, t.ImageIndex, t.FileName, t.FilePath, t.Level, t.MainCTDNum, t.OtdNumber, t.EaesDocCode,
       t.EaesFolderName, t.MainDrugRegistrationDocCode, t.MainCountryCode, t.DossierFileId, t.MD5LikeHash, t.Sha256Hash,
       t.ReplacedNodeID, t.SequenceInGuid, t.DossierFileNodeKind, sIN.SequenceNum AS SequenceInNum,
       sIN.SequenceProtectTypeNx AS SequenceInProtect, sEX.SequenceProtectTypeNx AS SequenceExProtect
FROM TreeNodeData t
LEFT JOIN Sequences sIN ON sIN.SequenceNx=t.SequenceInGuid
LEFT JOIN Sequences sEX ON sEX.SequenceNx=t.SequenceExGuid
WHERE t.NodeId=@NodeId;"

        Private Shared Function FindNode(batch As EditBatch, nodeId As String) As TreeNode
            ' A blank ID, such as a root row's empty ParentId, returns Nothing without a query.
            ' ResolveSectionDocumentCode relies on this to end its walk.
            If String.IsNullOrWhiteSpace(nodeId) Then Return Nothing
            Using command = batch.NewCommand(NodeSelectSql, "@NodeId", nodeId.Trim())
                Using reader = command.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    ' An image index that is NULL or does not parse becomes -1, and such a level
                    ' becomes 0. All text columns come back trimmed, with NULL as empty.
                    Return New TreeNode With {
                        .NodeId = Text(reader("NodeId")),
                        .ParentId = Text(reader("MainNodeID")),
                        .ImageIndex = If(Number(reader("ImageIndex")), -1),
                        .FileName = Text(reader("FileName")),
                        .FilePath = Text(reader("FilePath")),
                        .Level = If(Number(reader("Level")), 0),
                        .MainCtdNumber = Text(reader("MainCTDNum")),
                        .OtdNumber = Text(reader("OtdNumber")),
                        .EaesDocCode = Text(reader("EaesDocCode")),
                        .EaesFolderName = Text(reader("EaesFolderName")),
                        .DocumentCode = Text(reader("MainDrugRegistrationDocCode")),
                        .CountryCode = Text(reader("MainCountryCode")),
                        .DossierFileId = Text(reader("DossierFileId")),
                        .LegacyMd5 = Text(reader("MD5LikeHash")),
                        .Sha256 = Text(reader("Sha256Hash")),
                        .ReplacedNodeId = Text(reader("ReplacedNodeID")),
                        .SequenceInGuid = Text(reader("SequenceInGuid")),
                        .NodeKind = Text(reader("DossierFileNodeKind")),
                        .SequenceInNumber = Number(reader("SequenceInNum")),
                        .SequenceInProtection = Number(reader("SequenceInProtect")),
                        .SequenceExProtection = Number(reader("SequenceExProtect"))
                    }
                End Using
            End Using
        End Function

        Private Shared Function RequireNode(batch As EditBatch, nodeId As String) As TreeNode
            ' A missing argument and an ID with no row each get their own error code.
            If String.IsNullOrWhiteSpace(nodeId) Then Throw New ProjectChangeException("INVALID_ARGUMENT", "nodeId is required.")
            Dim node = FindNode(batch, nodeId)
            If node Is Nothing Then Throw New ProjectChangeException("NODE_NOT_FOUND", "Node was not found.", nodeId)
            Return node
        End Function

        Private Shared Function RequireFile(batch As EditBatch, nodeId As String) As TreeNode
            Dim node = RequireNode(batch, nodeId)
            ' Only rows for which IsFile is true pass.
            If Not node.IsFile Then Throw New ProjectChangeException("NOT_A_FILE", "The node is not a dossier file.", nodeId)
            Return node
        End Function

        Private Shared Function RequireSection(batch As EditBatch, nodeId As String) As TreeNode
            If String.IsNullOrWhiteSpace(nodeId) Then Throw New ProjectChangeException("INVALID_ARGUMENT", "parentNodeId is required.")
            Dim node = FindNode(batch, nodeId)
            If node Is Nothing Then Throw New ProjectChangeException("NODE_NOT_FOUND", "Section was not found.", nodeId)
            ' A section is the inverse of a file: the row exists and IsFile is false.
            If node.IsFile Then Throw New ProjectChangeException("NOT_A_SECTION", "The parent node is not a dossier section.", nodeId)
            Return node
        End Function

        ''' <summary>
        ''' The document code a file under the section carries: the section's own code, else the
        ''' nearest ancestor's (the rule of v_FirstParentEaesDocCode).
        ''' </summary>
        Private Shared Function ResolveSectionDocumentCode(batch As EditBatch, section As TreeNode) As String
            Dim current = section
            Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Walks up from the section through ParentId. The visited set ends the loop on a node
            ' seen before, so a cycle in parent links stops, and a root stops it too because its
            ' blank ParentId makes FindNode return Nothing. Example: section A without a code
            ' under B with code X returns X.
            While current IsNot Nothing AndAlso visited.Add(current.NodeId)
                If current.EaesDocCode <> String.Empty Then Return current.EaesDocCode
                current = FindNode(batch, current.ParentId)
            End While
            ' Reached only when no node on the path carries a code.
            Throw New ProjectChangeException("SECTION_WITHOUT_DOCUMENT_CODE", "The section has no registration document code; choose a lower-level section.", section.NodeId)
        End Function

        Private Shared Function NextChildIndex(batch As EditBatch, parentId As String) As Integer
            ' Next free sibling index: children at 0, 1 and 4 give 5, and no children give -1 + 1
            ' = 0.
            Return Convert.ToInt32(If(batch.Scalar("SELECT COALESCE(MAX([Index]),-1)+1 FROM TreeNodeData WHERE MainNodeID=@Parent;", "@Parent", parentId), 0), CultureInfo.InvariantCulture)
        End Function

        Private Shared Function NormalizeCountry(value As String) As String
            Dim country = If(value, String.Empty).Trim().ToUpperInvariant()
            ' Empty passes through as empty, meaning no country was given. Anything else must be
            ' exactly two letters A to Z after trimming and upper-casing: " ab" becomes AB, while
            ' "A1" or a three-letter code throws.
            If country <> String.Empty AndAlso Not (country.Length = 2 AndAlso country.All(Function(character) character >= "A"c AndAlso character <= "Z"c)) Then
                Throw New ProjectChangeException("INVALID_ARGUMENT", "countryCode must be two Latin letters.", value)
            End If
            Return country
        End Function

        ''' <summary>
        ''' The effective country of a stored code: empty and RC stand for the referent country.
        ''' </summary>
        Private Shared Function EffectiveCountry(batch As EditBatch, storedCountry As String) As String
            Dim country = If(storedCountry, String.Empty).Trim().ToUpperInvariant()
            ' With referent country XY, stored "", "rc" and "XY" all give XY, while "AB" stays AB.
            Return If(country = String.Empty OrElse country = "RC", batch.ReferentCountry, country)
        End Function

        Private Shared Function Text(value As Object) As String
            ' The result is trimmed, so padded database text compares equal to its trimmed form.
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return String.Empty
            Return Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
        End Function

        Private Shared Function Number(value As Object) As Integer?
            Dim parsed As Integer
            ' Parses the trimmed text as a plain integer in invariant culture. "12" gives 12,
            ' while "12.0", empty and NULL give Nothing.
            If Integer.TryParse(Text(value), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then Return parsed
            Return Nothing
        End Function

        Private Shared Function NewItem(change As ProjectChange, Optional nodeId As String = "") As ProjectChangeItem
            ' Kind is reported trimmed and lower-cased, whatever case the request used.
            Return New ProjectChangeItem With {
                .Kind = change.Kind.Trim().ToLowerInvariant(),
                .NodeId = nodeId
            }
        End Function

    End Class

End Namespace
