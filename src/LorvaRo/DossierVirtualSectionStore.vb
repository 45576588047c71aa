' Keeps links between dossier tree sections in a SQLite table and answers questions about them: a
' link pairs a target section with a source section whose files it receives. Every member is
' shared and takes an open connection, and most of them call EnsureSchema first so the link table
' and its indexes exist before any read or write. Section data comes from TreeNodeData, whose rows
' form a tree through MainNodeID and are walked with recursive queries. Folders in different
' branches are matched by a relative path built from template key, document code or number and
' folder name. AddLinks checks for cycles through DossierVirtualSectionPolicy before it inserts
' anything.
Imports System.Data.SQLite
Imports System.Globalization

Public NotInheritable Class DossierVirtualSectionStore

    ''' <summary>
    ''' The private constructor blocks instances, since every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every statement uses IF NOT EXISTS, so this can run before each operation without changing
    ''' an existing database. Throws ArgumentNullException for a missing connection, and callers
    ''' that call it first inherit that check.
    ''' </summary>
    Public Shared Sub EnsureSchema(connection As SQLiteConnection)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText =
                    "CREATE TABLE IF NOT EXISTS SiblingsNodeId (" & vbCrLf &
                    "    LinkID INTEGER PRIMARY KEY AUTOINCREMENT, -- Уникальный ID связи (используется для генерации ID виртуальных файлов)" & vbCrLf &
                    "    Sibling1NodeId TEXT NOT NULL,             -- СТАРШИЙ (Target/Приемник): В эту папку мы подкладываем файлы" & vbCrLf &
                    "    Sibling2NodeId TEXT NOT NULL,             -- МЛАДШИЙ (Source/Источник): Из этой папки мы берем файлы" & vbCrLf &
                    "    Description TEXT,                         -- Описание (например, Объединение дублей 3.2.S)" & vbCrLf &
                    "    CreatedAt DATETIME DEFAULT CURRENT_TIMESTAMP," & vbCrLf & vbCrLf &
                    "    -- Запрещаем создавать дубликаты одной и той же связи" & vbCrLf &
                    "    CONSTRAINT UQ_SiblingsPair UNIQUE (Sibling1NodeId, Sibling2NodeId)," & vbCrLf & vbCrLf &
                    "    -- Запрещаем связывать папку саму с собой" & vbCrLf &
                    "    CONSTRAINT CHK_NoSelfLoop CHECK (Sibling1NodeId <> Sibling2NodeId)" & vbCrLf &
                    ");" & vbCrLf & vbCrLf &
                    "CREATE INDEX IF NOT EXISTS IX_Siblings_Target ON SiblingsNodeId (Sibling1NodeId);" & vbLf &
                    "CREATE INDEX IF NOT EXISTS IX_Siblings_Source ON SiblingsNodeId (Sibling2NodeId);" & vbLf
            ' One command carries the table statement and both index statements, and
            ' System.Data.SQLite runs them in sequence.
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when the connection is missing, the id is blank or no row matches. Columns
    ''' that are absent from TreeNodeData yield empty strings instead of failing the query.
    ''' </summary>
    Public Shared Function LoadCandidate(connection As SQLiteConnection, nodeId As String) As VirtualSectionCandidate
        If connection Is Nothing OrElse String.IsNullOrWhiteSpace(nodeId) Then Return Nothing

        ' DossierSectionTemplateKey and DefaultID may be absent, so each is probed and replaced by
        ' an empty literal when missing; a direct reference would make SQLite reject the whole
        ' SELECT.
        Dim hasTemplateKey As Boolean = ColumnExists(connection, "TreeNodeData", "DossierSectionTemplateKey")
        Dim hasDefaultId As Boolean = ColumnExists(connection, "TreeNodeData", "DefaultID")
        Dim templateExpr As String = If(hasTemplateKey, "COALESCE(DossierSectionTemplateKey,'')", "''")
        Dim defaultIdExpr As String = If(hasDefaultId, "COALESCE(DefaultID,'')", "''")

        Using command As SQLiteCommand = connection.CreateCommand()
            ' The display name is the first non-blank of override, original section name and file
            ' name. The attribute text is the first non-blank of the substance, product,
            ' indication and attribute columns, plus " · " and the manufacturer when AttributeMnf
            ' is set. For example, a blank substance, product "X" and manufacturer "Y" give "X ·
            ' Y". The outer TRIM turns a manufacturer with no other attribute into "· Y".
            command.CommandText =
                    "SELECT NodeId, COALESCE(MainNodeID,''), COALESCE(OtdNumber,''), COALESCE(EaesDocCode,''), COALESCE(EaesFolderName,''), " &
                    defaultIdExpr & ", " & templateExpr & ", " &
                    "COALESCE(NULLIF(TRIM(SectionNameOverride),''), NULLIF(TRIM(OriginalSectionName),''), NULLIF(TRIM(FileName),''), ''), " &
                    "TRIM(COALESCE(NULLIF(TRIM(ActiveSubstanceName),''), NULLIF(TRIM(DrugProductName),''), NULLIF(TRIM(AuxiliarySubstanceName),''), NULLIF(TRIM(IndicationText),''), NULLIF(TRIM(AttributeNm),''), NULLIF(TRIM(Attributes),''), '') || " &
                    "CASE WHEN COALESCE(TRIM(AttributeMnf),'')<>'' THEN ' · ' || TRIM(AttributeMnf) ELSE '' END) " &
                    "FROM TreeNodeData WHERE NodeId=@NodeId LIMIT 1;"
            ' The id is trimmed, so padded input still matches a stored id.
            command.Parameters.AddWithValue("@NodeId", nodeId.Trim())
            Using reader As SQLiteDataReader = command.ExecuteReader()
                If reader.Read() Then
                    Return New VirtualSectionCandidate() With {
                            .NodeId = ReadString(reader, 0),
                            .ParentNodeId = ReadString(reader, 1),
                            .SectionNumber = ReadString(reader, 2),
                            .EaesDocCode = ReadString(reader, 3),
                            .EaesFolderName = ReadString(reader, 4),
                            .DefaultId = ReadString(reader, 5),
                            .TemplateKey = ReadString(reader, 6),
                            .DisplayName = ReadString(reader, 7),
                            .Attributes = ReadString(reader, 8)
                        }
                End If
            End Using
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' The LEFT JOINs keep links whose target or source row no longer exists in TreeNodeData. For
    ''' such links the display expression yields an empty string, and the loop below replaces it
    ''' with the raw node id. LinkID is the last sort key, so links with equal section fields keep
    ''' insertion order.
    ''' </summary>
    Public Shared Function GetLinks(connection As SQLiteConnection) As List(Of VirtualSectionLinkRecord)
        EnsureSchema(connection)

        Dim result As New List(Of VirtualSectionLinkRecord)()
        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText =
                    "SELECT s.LinkID, s.Sibling1NodeId, s.Sibling2NodeId, COALESCE(s.Description,''), COALESCE(s.CreatedAt,''), " &
                    BuildSectionDisplayExpression("target") & ", " & BuildSectionDisplayExpression("source") & " " &
                    "FROM SiblingsNodeId s " &
                    "LEFT JOIN TreeNodeData target ON target.NodeId=s.Sibling1NodeId " &
                    "LEFT JOIN TreeNodeData source ON source.NodeId=s.Sibling2NodeId " &
                    "ORDER BY target.OtdNumber, target.FileName, source.FileName, s.LinkID;"
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim item As New VirtualSectionLinkRecord() With {
                            .LinkId = Convert.ToInt64(reader.GetValue(0), CultureInfo.InvariantCulture),
                            .TargetNodeId = ReadString(reader, 1),
                            .SourceNodeId = ReadString(reader, 2),
                            .Description = ReadString(reader, 3),
                            .CreatedAt = ReadString(reader, 4),
                            .TargetDisplay = ReadString(reader, 5),
                            .SourceDisplay = ReadString(reader, 6)
                        }

                    ' An empty display falls back to the node id, so the list never shows a blank
                    ' side.
                    If String.IsNullOrWhiteSpace(item.TargetDisplay) Then item.TargetDisplay = item.TargetNodeId
                    If String.IsNullOrWhiteSpace(item.SourceDisplay) Then item.SourceDisplay = item.SourceNodeId
                    result.Add(item)
                End While
            End Using
        End Using

        Return result
    End Function

    Public Shared Function GetLinkCount(connection As SQLiteConnection) As Integer
        EnsureSchema(connection)
        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText = "SELECT COUNT(*) FROM SiblingsNodeId;"
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Returns how many pairs were actually inserted. Sources are trimmed, blanks are dropped and
    ''' case-insensitive duplicates are merged. A pair that already exists is skipped by INSERT OR
    ''' IGNORE against the UNIQUE constraint and is not counted.
    ''' </summary>
    Public Shared Function AddLinks(connection As SQLiteConnection, targetNodeId As String, sourceNodeIds As IEnumerable(Of String),
                                    description As String) As Integer
        EnsureSchema(connection)

        Dim target As String = If(targetNodeId, "").Trim()
        Dim sources As List(Of String) =
                (If(sourceNodeIds, Enumerable.Empty(Of String)())).Select(Function(value) If(value, "").Trim()) _
                                                                  .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                                                                  .Distinct(StringComparer.OrdinalIgnoreCase) _
                                                                  .ToList()
        ' Blank target or no usable sources returns 0 before any link is validated or written.
        If String.IsNullOrWhiteSpace(target) OrElse sources.Count = 0 Then Return 0

        ' All cycle checks run before the transaction opens, so one offending source throws and no
        ' pair from the batch is written. Each accepted pair is appended to the in-memory list, so
        ' later checks in the same batch also see it.
        Dim existing As List(Of VirtualSectionLinkRecord) = GetLinks(connection)
        For Each sourceNodeId As String In sources
            If DossierVirtualSectionPolicy.WouldCreateCycle(existing, sourceNodeId, target) Then
                Throw New InvalidOperationException("The summary link would create a cycle between dossier sections.")
            End If

            existing.Add(New VirtualSectionLinkRecord() With {
                .SourceNodeId = sourceNodeId,
                .TargetNodeId = target
            })
        Next

        Dim insertedCount As Integer = 0

        ' All inserts share one transaction and one description. If an insert throws before
        ' Commit, disposing the transaction rolls back the rows already inserted.
        Using transaction As SQLiteTransaction = connection.BeginTransaction()
            For Each sourceNodeId As String In sources
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText =
                        "INSERT OR IGNORE INTO SiblingsNodeId " &
                        "(Sibling1NodeId, Sibling2NodeId, Description) " &
                        "VALUES (@TargetNodeId, @SourceNodeId, @Description);"
                    command.Parameters.AddWithValue("@TargetNodeId", target)
                    command.Parameters.AddWithValue("@SourceNodeId", sourceNodeId)
                    command.Parameters.AddWithValue("@Description", If(description, "").Trim())
                    ' ExecuteNonQuery gives 1 for an inserted row and 0 for an ignored one. For
                    ' sources A and B with A already linked to the target, the method returns 1.
                    insertedCount += command.ExecuteNonQuery()
                End Using
            Next

            transaction.Commit()
        End Using

        Return insertedCount
    End Function

    ''' <summary>
    ''' LinkID is the primary key, so the result is 0 when the id is unknown and otherwise 1.
    ''' </summary>
    Public Shared Function RemoveLink(connection As SQLiteConnection, linkId As Long) As Integer
        EnsureSchema(connection)
        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText = "DELETE FROM SiblingsNodeId WHERE LinkID=@LinkID;"
            command.Parameters.AddWithValue("@LinkID", linkId)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Deletes every link that feeds this target. Links in which the node is the source are left in
    ''' place.
    ''' </summary>
    Public Shared Function RemoveTargetGroup(connection As SQLiteConnection, targetNodeId As String) As Integer
        EnsureSchema(connection)
        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText = "DELETE FROM SiblingsNodeId WHERE Sibling1NodeId=@TargetNodeId;"
            command.Parameters.AddWithValue("@TargetNodeId", If(targetNodeId, "").Trim())
            Return command.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Read-only estimate of what linking would bring in. It does not call EnsureSchema or touch
    ''' the link table. Sources equal to the target are dropped before counting. SourceCount is set
    ''' before the target check, so a blank target returns a preview holding only that count.
    ''' </summary>
    Public Shared Function GetPreview(connection As SQLiteConnection, targetNodeId As String, sourceNodeIds As IEnumerable(Of String)) As VirtualSectionPreview
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        Dim preview As New VirtualSectionPreview()
        Dim target As String = If(targetNodeId, "").Trim()
        Dim sources As List(Of String) =
                (If(sourceNodeIds, Enumerable.Empty(Of String)())).Select(Function(value) If(value, "").Trim()) _
                                                                  .Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso
                                                                                         Not String.Equals(value, target, StringComparison.OrdinalIgnoreCase)) _
                                                                  .Distinct(StringComparer.OrdinalIgnoreCase) _
                                                                  .ToList()

        preview.SourceCount = sources.Count
        If String.IsNullOrWhiteSpace(target) Then Return preview

        ' Counts every file row in the target's whole subtree, the root included.
        preview.TargetOwnFileCount = CountFilesInBranch(connection, target)

        For Each sourceNodeId As String In sources
            ' Item1 is the number of source files that land in a matching target folder. Item2 is
            ' the number that find no match.
            Dim counts As Tuple(Of Integer, Integer) = CountMappedAndUnmatchedFiles(connection, target, sourceNodeId)
            preview.ImportedFileCount += counts.Item1
            preview.UnmatchedFileCount += counts.Item2
        Next

        Return preview
    End Function

    ''' <summary>
    ''' Builds a grid with one column per distinct candidate, taking the first candidate for each
    ''' case-insensitive NodeId and dropping null or blank ones. Each row is a folder position.
    ''' Folders that have a relative path merge across candidates into one row. Folders without one
    ''' get a row of their own per candidate.
    ''' </summary>
    Public Shared Function GetCoverageMatrix(connection As SQLiteConnection, candidates As IEnumerable(Of VirtualSectionCandidate)) As VirtualSectionCoverageMatrix
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        Dim matrix As New VirtualSectionCoverageMatrix()
        Dim candidateList As List(Of VirtualSectionCandidate) =
                (If(candidates, Enumerable.Empty(Of VirtualSectionCandidate)())) _
                .Where(Function(candidate) candidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.NodeId)) _
                .GroupBy(Function(candidate) candidate.NodeId, StringComparer.OrdinalIgnoreCase) _
                .Select(Function(group) group.First()) _
                .ToList()
        matrix.Columns.AddRange(candidateList)

        Dim rowsByKey As New Dictionary(Of String, VirtualSectionMatrixRow)(StringComparer.OrdinalIgnoreCase)
        For Each candidate As VirtualSectionCandidate In candidateList
            For Each branchRow As BranchCoverageRow In LoadBranchCoverage(connection, candidate.NodeId)
                ' For example, candidates A and B both holding path "X/Y" share the key
                ' "PATH|X/Y", so one row gets a cell for A and for B. An unmappable folder's key
                ' includes the candidate id and the folder id, so it is never merged.
                Dim rowKey As String = If(branchRow.IsMappable, "PATH|" & branchRow.RelativePath, "UNMATCHED|" & candidate.NodeId & "|" & branchRow.UnmatchedNodeId)
                Dim row As VirtualSectionMatrixRow = Nothing
                ' The row's paths come from the first candidate that produced the key. Later
                ' candidates only add their cells.
                If Not rowsByKey.TryGetValue(rowKey, row) Then
                    row = New VirtualSectionMatrixRow() With {
                            .MatrixKey = rowKey,
                            .RelativePath = branchRow.RelativePath,
                            .DisplayPath = branchRow.DisplayPath,
                            .IsMappable = branchRow.IsMappable
                        }
                    rowsByKey.Add(rowKey, row)
                End If

                ' A candidate lacking the folder gets no cell in that row. A repeated key within
                ' one candidate overwrites its earlier cell.
                row.Cells(candidate.NodeId) = New VirtualSectionMatrixCell() With {
                        .SectionExists = True,
                        .FolderCount = branchRow.FolderCount,
                        .FileCount = branchRow.FileCount
                    }
            Next
        Next

        ' False sorts before True, so ordering by Not IsMappable puts mappable rows first. Each
        ' group is then sorted by display path, ignoring case.
        matrix.Rows.AddRange(rowsByKey.Values.OrderBy(Function(row) Not row.IsMappable).ThenBy(Function(row) row.DisplayPath, StringComparer.CurrentCultureIgnoreCase))
        Return matrix
    End Function

    ''' <summary>
    ''' Returns an empty string when the id does not parse, the link is not found or its display is
    ''' empty. Parsing happens before EnsureSchema, so an unparseable id never reaches the database.
    ''' Only the link id is used here, and the display is taken from that link's source section.
    ''' </summary>
    Public Shared Function GetVirtualSourceDisplay(connection As SQLiteConnection, virtualNodeId As String) As String
        Dim linkId As Long = 0
        Dim realNodeId As String = ""
        If Not DossierVirtualSectionPolicy.TryParseVirtualNodeId(virtualNodeId, linkId, realNodeId) Then Return ""

        EnsureSchema(connection)
        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText =
                    "SELECT " & BuildSectionDisplayExpression("source") & " " &
                    "FROM SiblingsNodeId s " &
                    "LEFT JOIN TreeNodeData source ON source.NodeId=s.Sibling2NodeId " &
                    "WHERE s.LinkID=@LinkID LIMIT 1;"
            command.Parameters.AddWithValue("@LinkID", linkId)
            Dim value As Object = command.ExecuteScalar()
            ' A missing LinkID makes ExecuteScalar return Nothing. A link whose source row is gone
            ' gives TRIM(' '), which is an empty string.
            Return If(value Is Nothing OrElse value Is DBNull.Value, "", Convert.ToString(value, CultureInfo.InvariantCulture))
        End Using
    End Function

    ''' <summary>
    ''' Returns sources that are not themselves the target of any link. For links T←S and S←R the
    ''' sources are S and R, but S receives from R, so only R is returned.
    ''' </summary>
    Public Shared Function GetSourceRootIdsToHide(connection As SQLiteConnection) As HashSet(Of String)
        EnsureSchema(connection)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText =
                    "SELECT DISTINCT source.Sibling2NodeId " &
                    "FROM SiblingsNodeId source " &
                    "WHERE NOT EXISTS (SELECT 1 FROM SiblingsNodeId target WHERE target.Sibling1NodeId=source.Sibling2NodeId);"
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim nodeId As String = ReadString(reader, 0)
                    If Not String.IsNullOrWhiteSpace(nodeId) Then result.Add(nodeId)
                End While
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Picks the target of the lowest LinkID for the source. AUTOINCREMENT makes that the earliest
    ''' inserted link. Returns an empty string when the node is not a source.
    ''' </summary>
    Public Shared Function GetPreferredTargetNodeIdForSource(connection As SQLiteConnection, sourceNodeId As String) As String
        EnsureSchema(connection)
        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText =
                    "SELECT Sibling1NodeId FROM SiblingsNodeId " &
                    "WHERE Sibling2NodeId=@SourceNodeId ORDER BY LinkID LIMIT 1;"
            command.Parameters.AddWithValue("@SourceNodeId", If(sourceNodeId, "").Trim())
            Dim value As Object = command.ExecuteScalar()
            Return If(value Is Nothing OrElse value Is DBNull.Value, "", Convert.ToString(value, CultureInfo.InvariantCulture))
        End Using
    End Function

    ''' <summary>
    ''' Walks down from the root through MainNodeID, root included, and counts nodes with a
    ''' non-empty FilePath as files. A root id that matches nothing gives 0.
    ''' </summary>
    Private Shared Function CountFilesInBranch(connection As SQLiteConnection, rootNodeId As String) As Integer
        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText =
                    "WITH RECURSIVE Branch(NodeId) AS (" &
                    " SELECT NodeId FROM TreeNodeData WHERE NodeId=@RootNodeId" &
                    " UNION ALL" &
                    " SELECT child.NodeId FROM TreeNodeData child JOIN Branch parent ON child.MainNodeID=parent.NodeId" &
                    ") SELECT COUNT(*) FROM TreeNodeData file JOIN Branch b ON b.NodeId=file.NodeId " &
                    "WHERE COALESCE(file.FilePath,'')<>'';"
            command.Parameters.AddWithValue("@RootNodeId", rootNodeId)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Walks only folder rows, meaning those with an empty FilePath, so a root that is a file
    ''' yields no rows. Mappable folders are grouped by relative path, so several folders with the
    ''' same path in one branch become one row with FolderCount above 1. Unmappable folders are
    ''' grouped by their own NodeId. FileCount adds up the direct file children of each group's
    ''' folders, and MIN picks one display path per group.
    ''' </summary>
    Private Shared Function LoadBranchCoverage(connection As SQLiteConnection, rootNodeId As String) As List(Of BranchCoverageRow)
        Dim hasTemplateKey As Boolean = ColumnExists(connection, "TreeNodeData", "DossierSectionTemplateKey")
        Dim folderSegmentExpr As String = BuildFolderSegmentExpression("node", hasTemplateKey)
        Dim childSegmentExpr As String = BuildFolderSegmentExpression("child", hasTemplateKey)
        Dim nodeLabelExpr As String = BuildSectionPathLabelExpression("node")
        Dim childLabelExpr As String = BuildSectionPathLabelExpression("child")
        ' A child's path extends its parent's only when both parts are non-empty. For example,
        ' root "A" and child "B" give "A/B". Once a folder has no segment, its whole subtree gets
        ' an empty path and becomes unmappable.
        Dim childRelativePathExpr As String =
                "CASE WHEN parent.RelativePath<>'' AND " & childSegmentExpr & "<>'' " &
                "THEN parent.RelativePath || '/' || " & childSegmentExpr & " ELSE '' END"
        Dim result As New List(Of BranchCoverageRow)()

        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText =
                    "WITH RECURSIVE BranchFolders(NodeId,RelativePath,DisplayPath,IsMappable) AS (" &
                    " SELECT node.NodeId," & folderSegmentExpr & "," & nodeLabelExpr & "," &
                    "CASE WHEN " & folderSegmentExpr & "<>'' THEN 1 ELSE 0 END" &
                    " FROM TreeNodeData node WHERE node.NodeId=@RootNodeId AND COALESCE(node.FilePath,'')=''" &
                    " UNION ALL" &
                    " SELECT child.NodeId," & childRelativePathExpr & ",parent.DisplayPath || ' / ' || " & childLabelExpr & "," &
                    "CASE WHEN " & childRelativePathExpr & "<>'' THEN 1 ELSE 0 END" &
                    " FROM TreeNodeData child JOIN BranchFolders parent ON child.MainNodeID=parent.NodeId WHERE COALESCE(child.FilePath,'')=''" &
                    ") SELECT CASE WHEN folder.IsMappable=1 THEN folder.RelativePath ELSE '' END," &
                    "CASE WHEN folder.IsMappable=1 THEN '' ELSE MIN(folder.NodeId) END," &
                    "MIN(folder.DisplayPath),folder.IsMappable,COUNT(*)," &
                    "SUM((SELECT COUNT(*) FROM TreeNodeData file WHERE file.MainNodeID=folder.NodeId AND COALESCE(file.FilePath,'')<>''))" &
                    " FROM BranchFolders folder GROUP BY folder.IsMappable,CASE WHEN folder.IsMappable=1 THEN folder.RelativePath ELSE folder.NodeId END;"
            command.Parameters.AddWithValue("@RootNodeId", If(rootNodeId, "").Trim())
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    result.Add(New BranchCoverageRow() With {
                            .RelativePath = ReadString(reader, 0),
                            .UnmatchedNodeId = ReadString(reader, 1),
                            .DisplayPath = ReadString(reader, 2),
                            .IsMappable = Convert.ToInt32(reader.GetValue(3), CultureInfo.InvariantCulture) <> 0,
                            .FolderCount = Convert.ToInt32(reader.GetValue(4), CultureInfo.InvariantCulture),
                            .FileCount = If(reader.IsDBNull(5), 0, Convert.ToInt32(reader.GetValue(5), CultureInfo.InvariantCulture))
                        })
                End While
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Builds relative paths for both branches the same way LoadBranchCoverage does, except that
    ''' the roots are not filtered by FilePath. A source folder counts as mapped when its non-empty
    ''' path equals any target folder's path. Paths start at each root's own segment, so roots with
    ''' segments "A" and "B" match nothing even when their children agree. Every file directly under
    ''' a source folder is counted once, as mapped or as unmatched.
    ''' </summary>
    Private Shared Function CountMappedAndUnmatchedFiles(connection As SQLiteConnection, targetNodeId As String, sourceNodeId As String) As Tuple(Of Integer, Integer)
        Dim hasTemplateKey As Boolean = ColumnExists(connection, "TreeNodeData", "DossierSectionTemplateKey")
        Dim folderSegmentExpr As String = BuildFolderSegmentExpression("node", hasTemplateKey)
        Dim childSegmentExpr As String = BuildFolderSegmentExpression("child", hasTemplateKey)
        Dim childRelativePathExpr As String =
                "CASE WHEN parent.RelativePath<>'' AND " & childSegmentExpr & "<>'' " &
                "THEN parent.RelativePath || '/' || " & childSegmentExpr & " ELSE '' END"

        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText =
                    "WITH RECURSIVE SourceFolders(NodeId,RelativePath) AS (" &
                    " SELECT node.NodeId," & folderSegmentExpr & " FROM TreeNodeData node WHERE node.NodeId=@SourceNodeId" &
                    " UNION ALL" &
                    " SELECT child.NodeId," & childRelativePathExpr &
                    " FROM TreeNodeData child JOIN SourceFolders parent ON child.MainNodeID=parent.NodeId WHERE COALESCE(child.FilePath,'')=''" &
                    "), TargetFolders(NodeId,RelativePath) AS (" &
                    " SELECT node.NodeId," & folderSegmentExpr & " FROM TreeNodeData node WHERE node.NodeId=@TargetNodeId" &
                    " UNION ALL" &
                    " SELECT child.NodeId," & childRelativePathExpr &
                    " FROM TreeNodeData child JOIN TargetFolders parent ON child.MainNodeID=parent.NodeId WHERE COALESCE(child.FilePath,'')=''" &
                    "), MappedSourceFolders(NodeId) AS (" &
                    " SELECT DISTINCT source.NodeId FROM SourceFolders source JOIN TargetFolders target ON source.RelativePath<>'' AND source.RelativePath=target.RelativePath" &
                    "), SourceFiles(NodeId,ParentNodeId) AS (" &
                    " SELECT file.NodeId,file.MainNodeID FROM TreeNodeData file JOIN SourceFolders folder ON file.MainNodeID=folder.NodeId " &
                    " WHERE COALESCE(file.FilePath,'')<>''" &
                    ") SELECT SUM(CASE WHEN mapped.NodeId IS NOT NULL THEN 1 ELSE 0 END), SUM(CASE WHEN mapped.NodeId IS NULL THEN 1 ELSE 0 END) FROM SourceFiles file LEFT JOIN MappedSourceFolders mapped ON mapped.NodeId=file.ParentNodeId;"
            command.Parameters.AddWithValue("@SourceNodeId", sourceNodeId)
            command.Parameters.AddWithValue("@TargetNodeId", targetNodeId)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                ' An aggregate query always returns a row, but SUM over no files is NULL, and the
                ' IsDBNull checks turn that into 0.
                If Not reader.Read() Then Return Tuple.Create(0, 0)
                Dim mapped As Integer = If(reader.IsDBNull(0), 0, Convert.ToInt32(reader.GetValue(0), CultureInfo.InvariantCulture))
                Dim unmatched As Integer = If(reader.IsDBNull(1), 0, Convert.ToInt32(reader.GetValue(1), CultureInfo.InvariantCulture))
                Return Tuple.Create(mapped, unmatched)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The segment is the first non-empty of template key (when that column exists), document code
    ''' and "OtdNumber:EaesFolderName". For number "1" with no folder name this gives "1:". When
    ''' both parts are empty the result is ":", which NULLIF turns into NULL so the expression falls
    ''' through to an empty string. Values are not trimmed, so whitespace counts as a segment.
    ''' </summary>
    Private Shared Function BuildFolderSegmentExpression(aliasName As String, hasTemplateKey As Boolean) As String
        Dim combinedNumberName As String = "NULLIF(COALESCE(" & aliasName & ".OtdNumber,'') || ':' || COALESCE(" & aliasName & ".EaesFolderName,''), ':')"
        Return If(hasTemplateKey,
                  "COALESCE(NULLIF(" & aliasName & ".DossierSectionTemplateKey,''), NULLIF(" & aliasName & ".EaesDocCode,''), " & combinedNumberName & ", '')",
                  "COALESCE(NULLIF(" & aliasName & ".EaesDocCode,''), " & combinedNumberName & ", '')")
    End Function

    ''' <summary>
    ''' The label is the number, a space only when the number is set, and the first non-blank of
    ''' override, original name and folder name, falling back to NodeId. For example, number "2"
    ''' with original name "Foo" gives "2 Foo".
    ''' </summary>
    Private Shared Function BuildSectionPathLabelExpression(aliasName As String) As String
        Return "TRIM(COALESCE(" & aliasName & ".OtdNumber,'') || CASE WHEN COALESCE(" & aliasName & ".OtdNumber,'')<>'' THEN ' ' ELSE '' END || " &
               "COALESCE(NULLIF(TRIM(" & aliasName & ".SectionNameOverride),''), NULLIF(TRIM(" & aliasName & ".OriginalSectionName),''), " &
               "NULLIF(TRIM(" & aliasName & ".EaesFolderName),''), " & aliasName & ".NodeId))"
    End Function

    ''' <summary>
    ''' Number, space and name, with " — " and the first non-blank attribute appended when there is
    ''' one. The outer TRIM removes the space when the number is empty. Unlike the attribute text in
    ''' LoadCandidate, this uses neither AttributeNm nor the manufacturer.
    ''' </summary>
    Private Shared Function BuildSectionDisplayExpression(aliasName As String) As String
        Return "TRIM(COALESCE(" & aliasName & ".OtdNumber,'') || ' ' || " &
               "COALESCE(NULLIF(TRIM(" & aliasName & ".SectionNameOverride),''), " &
               "NULLIF(TRIM(" & aliasName & ".OriginalSectionName),''), NULLIF(TRIM(" & aliasName & ".FileName),''), '') || " &
               "CASE WHEN COALESCE(NULLIF(TRIM(" & aliasName & ".ActiveSubstanceName),''), " &
               "NULLIF(TRIM(" & aliasName & ".DrugProductName),''), NULLIF(TRIM(" & aliasName & ".AuxiliarySubstanceName),''), NULLIF(TRIM(" & aliasName & ".IndicationText),''), " &
               "NULLIF(TRIM(" & aliasName & ".Attributes),''), '')<>'' THEN " &
               "' — ' || COALESCE(NULLIF(TRIM(" & aliasName & ".ActiveSubstanceName),''), NULLIF(TRIM(" & aliasName & ".DrugProductName),''), NULLIF(TRIM(" & aliasName & ".AuxiliarySubstanceName),''), NULLIF(TRIM(" & aliasName & ".IndicationText),''), NULLIF(TRIM(" & aliasName & ".Attributes),''), '') " &
               "ELSE '' END)"
    End Function

    Private Shared Function ColumnExists(connection As SQLiteConnection, tableName As String, columnName As String) As Boolean
        Using command As SQLiteCommand = connection.CreateCommand()
            command.CommandText = "PRAGMA table_info(" & tableName & ");"
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    If String.Equals(ReadString(reader, 1), columnName, StringComparison.OrdinalIgnoreCase) Then Return True
                End While
            End Using
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Maps database NULL to an empty string, so callers never receive DBNull or Nothing.
    ''' </summary>
    Private Shared Function ReadString(reader As SQLiteDataReader, ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then Return ""
        Return Convert.ToString(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' One grouped folder row from LoadBranchCoverage. RelativePath is filled only for mappable
    ''' rows and UnmatchedNodeId only for the others.
    ''' </summary>
    Private NotInheritable Class BranchCoverageRow
        Public Property RelativePath As String = ""
        Public Property UnmatchedNodeId As String = ""
        Public Property DisplayPath As String = ""
        Public Property IsMappable As Boolean
        Public Property FolderCount As Integer
        Public Property FileCount As Integer
    End Class

End Class
