' Reads the TreeNodeDefault table from a template SQLite file in read-only mode and turns it into
' a blank dossier tree DataTable. Rows are first loaded into TemplateNode objects, because subtree
' removal, identifier checks and section keys all need the full node set. On-demand "other
' documents" subtrees are then dropped. Each remaining node gets a fresh GUID, and parent links
' are remapped through the same map, so the copied tree keeps its shape under new identifiers.
' Every output row starts unchecked, collapsed, active and of standard origin.
Imports System.Data.SQLite
Imports System.Globalization

Namespace Automation
    ''' <summary>
    ''' Преобразует таблицу TreeNodeDefault шаблона в пустые строки дерева досье текущего проекта.
    ''' </summary>
    Friend NotInheritable Class ProjectTemplateDataBuilder
        ''' <summary>
        ''' One template row, with DBNull already replaced by an empty string or zero, so later code
        ''' never has to test for DBNull.
        ''' </summary>
        Private NotInheritable Class TemplateNode
            Public Property ImageIndex As Integer
            Public Property SelectedImageIndex As Integer
            Public Property FileName As String
            Public Property ParentNodeId As String
            Public Property MainDrugRegistrationDocCode As String
            Public Property NodeIndex As Integer
            Public Property Level As Integer
            Public Property MainCtdNumber As String
            Public Property OtdNumber As String
            Public Property EaesDocCode As String
            Public Property EaesFolderName As String
            Public Property TemplateNodeId As String
        End Class

        ''' <summary>
        ''' Only shared members are exposed, so no instance can be created.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Build(defaultDatabasePath As String) As DataTable
            ' A null, blank or nonexistent path fails before any connection is attempted.
            If String.IsNullOrWhiteSpace(defaultDatabasePath) OrElse Not IO.File.Exists(defaultDatabasePath) Then
                Throw New IO.FileNotFoundException("Default.db was not found.", defaultDatabasePath)
            End If

            Dim sourceRows As New List(Of TemplateNode)()
            ' A path starting with "\\" gets another "\\" prepended, so "\\srv\share\Default.db"
            ' is passed as "\\\\srv\share\Default.db". The file is opened with Read Only=True.
            Dim connectionString As String =
                (New SQLiteConnectionStringBuilder With {.DataSource = If(defaultDatabasePath.StartsWith("\\"), "\\", "") & defaultDatabasePath}).ToString() & ";Version=3;Read Only=True;"
            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                ' ORDER BY ID fixes the row order, and the output table keeps that order.
                Using command As New SQLiteCommand(
                    "SELECT ID, ImageIndex, SelectedImageIndex, FileName, MainNodeID, MainDrugRegistrationDocCode, [Index], Level, MainCTDNum, OtdNumber, EaesDocCode, EaesFolderName, NodeId FROM TreeNodeDefault ORDER BY ID;",
                    connection)
                    Using reader As SQLiteDataReader = command.ExecuteReader()
                        While reader.Read()
                            sourceRows.Add(New TemplateNode() With {
                                .ImageIndex = ReadInteger(reader, "ImageIndex"),
                                .SelectedImageIndex = ReadInteger(reader, "SelectedImageIndex"),
                                .FileName = ReadText(reader, "FileName"),
                                .ParentNodeId = ReadText(reader, "MainNodeID"),
                                .MainDrugRegistrationDocCode = ReadText(reader, "MainDrugRegistrationDocCode"),
                                .NodeIndex = ReadInteger(reader, "Index"),
                                .Level = ReadInteger(reader, "Level"),
                                .MainCtdNumber = ReadText(reader, "MainCTDNum"),
                                .OtdNumber = ReadText(reader, "OtdNumber"),
                                .EaesDocCode = ReadText(reader, "EaesDocCode"),
                                .EaesFolderName = ReadText(reader, "EaesFolderName"),
                                .TemplateNodeId = ReadText(reader, "NodeId")
                            })
                        End While
                    End Using
                End Using
            End Using

            ' This check runs before removal, so a template whose nodes are all on-demand yields
            ' an empty table rather than this error.
            If sourceRows.Count = 0 Then
                Throw New InvalidOperationException("TreeNodeDefault contains no project nodes.")
            End If
            ' Removal happens before the GUIDs are assigned, so removed nodes never enter idMap.
            RemoveOnDemandSections(sourceRows)

            ' Keys compare case-insensitively, so "A1" and "a1" count as duplicates below.
            Dim idMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each sourceRow As TemplateNode In sourceRows
                If String.IsNullOrWhiteSpace(sourceRow.TemplateNodeId) OrElse idMap.ContainsKey(sourceRow.TemplateNodeId) Then
                    Throw New InvalidOperationException("TreeNodeDefault contains missing or duplicate node identifiers.")
                End If
                ' Each call to Build makes new GUIDs, so two builds from the same template never
                ' share node ids.
                idMap.Add(sourceRow.TemplateNodeId, Guid.NewGuid().ToString())
            Next

            Dim projectTable As DataTable = DossierTreeTableSchema.CreateBlank()
            For Each sourceRow As TemplateNode In sourceRows
                Dim targetRow As DataRow = projectTable.NewRow()
                targetRow("ImageIndex") = sourceRow.ImageIndex
                targetRow("SelectedImageIndex") = sourceRow.SelectedImageIndex
                ' No file is attached yet, so node kind and diagnostic state are resolved from the
                ' image indices alone, with an empty path.
                targetRow("DossierFileNodeKind") =
                    DossierFileNodeKindPersistence.Serialize(
                        DossierFileNodeKindPersistence.Resolve(String.Empty,
                                                               sourceRow.ImageIndex,
                                                               sourceRow.SelectedImageIndex))
                targetRow("DossierFileDiagnosticState") =
                    DossierFileDiagnosticPersistence.Serialize(
                        DossierFileDiagnosticPersistence.Resolve(String.Empty, sourceRow.ImageIndex))
                targetRow("Text") = sourceRow.FileName
                targetRow("SectionNameOverride") = String.Empty
                ' A blank parent becomes DBNull, which makes the row a root. Any other parent must
                ' be a node that survived removal.
                targetRow("MainNodeID") = MapOptionalId(sourceRow.ParentNodeId, idMap)
                targetRow("CheckBoxEnabled") = False
                targetRow("CheckBoxVisible") = False
                targetRow("Checked") = False
                targetRow("IsExpanded") = False
                targetRow("MainDrugRegistrationDocCode") = sourceRow.MainDrugRegistrationDocCode
                targetRow("MainCountryCode") = String.Empty
                targetRow("Index") = sourceRow.NodeIndex
                targetRow("Level") = sourceRow.Level
                targetRow("MainCTDNum") = sourceRow.MainCtdNumber
                ' The numbered columns receive OTD number, EAES code, EAES folder name, the new
                ' node id and the file name.
                targetRow("0") = sourceRow.OtdNumber
                targetRow("1") = sourceRow.EaesDocCode
                targetRow("2") = sourceRow.EaesFolderName
                ' Children find this row through this id, because their MainNodeID holds the same
                ' mapped GUID.
                targetRow("18") = idMap(sourceRow.TemplateNodeId)
                targetRow("20") = sourceRow.FileName
                targetRow("DossierSectionStructureState") =
                    DossierSectionStructurePersistence.SerializeState(
                    DossierSectionStructureState.Active)
                targetRow("DossierSectionStructureOrigin") =
                    DossierSectionStructurePersistence.SerializeOrigin(
                    DossierSectionStructureOrigin.Standard)
                ' Non-section rows get an empty key. Section rows get a path built from their
                ' section ancestors.
                targetRow("DossierSectionTemplateKey") =
                    BuildTemplateKey(sourceRow, sourceRows)
                projectTable.Rows.Add(targetRow)
            Next

            Return projectTable
        End Function

        ''' <summary>
        ''' First marks every root the policy reports as on-demand. It then repeats passes until
        ''' nothing new is marked, so descendants at any depth are caught whatever their list order.
        ''' For example, with a grandchild listed before its parent: pass 1 marks the child, pass 2
        ''' marks the grandchild, and pass 3 adds nothing and ends the loop.
        ''' </summary>
        Private Shared Sub RemoveOnDemandSections(sourceRows As List(Of TemplateNode))
            Dim removedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each sourceRow As TemplateNode In sourceRows
                If DossierSectionStructurePolicy.IsOnDemandOtherDocumentsRoot(sourceRow.ParentNodeId,
                                                                              sourceRow.EaesDocCode) Then
                    removedIds.Add(sourceRow.TemplateNodeId)
                End If
            Next

            Dim added As Boolean
            Do
                added = False
                For Each sourceRow As TemplateNode In sourceRows
                    ' Skipping already-marked nodes means added turns True only for new ids, which
                    ' guarantees the loop ends.
                    If removedIds.Contains(sourceRow.TemplateNodeId) OrElse
                       Not removedIds.Contains(sourceRow.ParentNodeId) Then
                        Continue For
                    End If

                    removedIds.Add(sourceRow.TemplateNodeId)
                    added = True
                Next
            Loop While added

            ' Removal happens in place, so the caller's list shrinks.
            sourceRows.RemoveAll(Function(source As TemplateNode) removedIds.Contains(source.TemplateNodeId))
        End Sub

        ''' <summary>
        ''' Maps a template parent id to its new GUID. An id that is not in the map, including one
        ''' whose node was removed, raises an error.
        ''' </summary>
        Private Shared Function MapOptionalId(templateNodeId As String,
                                              idMap As Dictionary(Of String, String)) As Object
            If String.IsNullOrWhiteSpace(templateNodeId) Then
                Return DBNull.Value
            End If

            Dim mappedId As String = Nothing
            If Not idMap.TryGetValue(templateNodeId, mappedId) Then
                Throw New InvalidOperationException(
                    "TreeNodeDefault contains a parent reference to an unknown node.")
            End If

            Return mappedId
        End Function

        ''' <summary>
        ''' Walks from the node up to the root and pushes a part for each ancestor shown as a
        ''' section. Popping the stack puts the root first. For example, a root section with OTD "1"
        ''' and folder "Mod1", and under it a section with all three fields empty and name " Quality
        ''' ", gives "1||mod1/name:quality".
        ''' </summary>
        Private Shared Function BuildTemplateKey(source As TemplateNode, allNodes As List(Of TemplateNode)) As String
            If Not DossierFileStateCatalog.IsSectionImageIndex(source.ImageIndex) Then
                Return String.Empty
            End If

            ' The dictionary is rebuilt on each call. ToDictionary throws on duplicate ids, but
            ' Build has already rejected those.
            Dim sourceById As Dictionary(Of String, TemplateNode) =
                allNodes.ToDictionary(Function(item) item.TemplateNodeId,
                                      StringComparer.OrdinalIgnoreCase)
            Dim keyParts As New Stack(Of String)()
            Dim current As TemplateNode = source
            Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Do While current IsNot Nothing
                ' Visiting the same id twice means the parent chain loops back on itself.
                If Not visited.Add(current.TemplateNodeId) Then
                    Throw New InvalidOperationException(
                        "TreeNodeDefault contains a parent cycle.")
                End If
                If DossierFileStateCatalog.IsSectionImageIndex(current.ImageIndex) Then
                    Dim keyPart As String =
                        $"{NormalizeKeyPart(current.OtdNumber)}|{NormalizeKeyPart(current.EaesDocCode)}|{NormalizeKeyPart(current.EaesFolderName)}"
                    ' When all three codes are blank, the part is three empty pieces joined by
                    ' bars. The normalized node name is used instead.
                    If keyPart = "||" Then
                        keyPart = $"name:{NormalizeKeyPart(current.FileName)}"
                    End If
                    keyParts.Push(keyPart)
                End If
                If String.IsNullOrWhiteSpace(current.ParentNodeId) Then
                    Exit Do
                End If
                ' On success, TryGetValue replaces current with the parent, which advances the
                ' walk one level up.
                If Not sourceById.TryGetValue(current.ParentNodeId, current) Then
                    Throw New InvalidOperationException(
                        "TreeNodeDefault contains a parent reference to an unknown node.")
                End If
            Loop

            Return String.Join("/", keyParts)
        End Function

        Private Shared Function NormalizeKeyPart(value As String) As String
            ' Null becomes empty, surrounding spaces are removed, and the case is lowered with the
            ' invariant culture, so "Mod1 " and "mod1" give the same part.
            Return If(value, String.Empty).Trim().ToLowerInvariant()
        End Function

        ''' <summary>
        ''' GetOrdinal looks the column up by name. A non-null value of any type is converted to
        ''' text with the invariant culture.
        ''' </summary>
        Private Shared Function ReadText(reader As SQLiteDataReader, columnName As String) As String
            Dim ordinal As Integer = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then
                Return String.Empty
            End If

            Return Convert.ToString(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' DBNull gives 0. Text that is not a number, or a value outside the Int32 range, makes
        ''' Convert.ToInt32 throw.
        ''' </summary>
        Private Shared Function ReadInteger(reader As SQLiteDataReader, columnName As String) As Integer
            Dim ordinal As Integer = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then
                Return 0
            End If

            Return Convert.ToInt32(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
