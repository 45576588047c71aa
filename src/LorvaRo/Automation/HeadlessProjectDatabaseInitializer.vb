Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

Namespace Automation
    ''' <summary>
    ''' Builds a new project database without the desktop: Default.db is copied (it carries
    ''' TreeNodeDefault, which vTreeNodeData joins), the tree table is created and filled from the
    ''' template rows, the stores add their tables, triggers and views, and the views the queries in
    ''' SQLQueries name are created from their *Init texts. The file is then loaded into the given
    ''' workspace, so the caller writes into the returned in-memory connection and saves it with
    ''' workspace.Save(databasePath, databasePath).
    ''' </summary>
    Friend NotInheritable Class HeadlessProjectDatabaseInitializer
        ''' <summary>
        ''' Views in dependency order: each one reads only tables and the views before it.
        ''' </summary>
        Private Shared ReadOnly ViewDefinitions As (Name As String, Sql As String)() = {
            ("v_TopParentCountryAttributes", SQLQueries.vTopParentCountryAttributes),
            ("v_FirstParentEaesDocCode", SQLQueries.v_FirstParentEaesDocCodeInit),
            ("v_ReplacementLastNodeIds", SQLQueries.v_ReplacementLastNodeIdsInit),
            ("v_ReplacementFirstNotRejectedNodeIds", SQLQueries.v_ReplacementFirstNotRejectedNodeIdsInit),
            ("v_ReplacementAllFirstNotRejectedNodeIds", SQLQueries.v_ReplacementAllFirstNotRejectedNodeIdsInit),
            ("v_TopParentAttributes", SQLQueries.v_TopParentAttributesInit),
            ("vw_UpdateSequenceGuids", SQLQueries.vw_UpdateSequenceGuidsInit),
            ("vTreeNodeData", SQLQueries.vTreeNodeDataInit),
            ("v_AllFilesSequenceRecords", SQLQueries.v_AllFilesSequenceRecordsInit),
            ("vTreeNodeData_Merged", SQLQueries.vTreeNodeData_Merged)
        }

        ''' <summary>
        ''' Created after the template rows are in, so the log starts empty.
        ''' </summary>
        Private Shared ReadOnly TriggerDefinitions As String() = {
            SQLQueries.trg_TreeNodeData_Attr_Insert_init,
            SQLQueries.trg_TreeNodeData_Attr_Update_init,
            SQLQueries.TreeNodeData_Log_Init,
            SQLQueries.trg_TreeNodeData_Insert_Log_Init,
            SQLQueries.trg_TreeNodeData_Delete_Log_Init,
            SQLQueries.trg_TreeNodeData_Update_Log_Init,
            SQLQueries.Sequences_Log_Init,
            SQLQueries.trg_Sequences_Insert_Log_Init,
            SQLQueries.trg_Sequences_Delete_Log_Init,
            SQLQueries.trg_Sequences_Update_Log_Init
        }

        ''' <summary>
        ''' Tree columns the template table does not carry: sequence links and the replacement link.
        ''' </summary>
        Private Shared ReadOnly LinkColumns As String() = {"SequenceInGuid", "SequenceExGuid", "ReplacedNodeID"}

        Private Sub New()
        End Sub

        Public Shared Function Initialize(databasePath As String,
                                          initialData As DataTable,
                                          defaultDatabasePath As String,
                                          applicationVersion As String,
                                          workspace As ProjectDatabaseWorkspace) As SQLiteConnection
            If String.IsNullOrWhiteSpace(databasePath) Then Throw New ArgumentException("Database path is required.", NameOf(databasePath))
            If initialData Is Nothing Then Throw New ArgumentNullException(NameOf(initialData))
            If workspace Is Nothing Then Throw New ArgumentNullException(NameOf(workspace))
            If String.IsNullOrWhiteSpace(defaultDatabasePath) OrElse Not File.Exists(defaultDatabasePath) Then
                Throw New FileNotFoundException("Default.db was not found.", defaultDatabasePath)
            End If

            Dim fullPath = Path.GetFullPath(databasePath)
            Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
            ' No overwrite: an existing database is never replaced by a blank one.
            File.Copy(defaultDatabasePath, fullPath, False)

            Using connection As New SQLiteConnection((New SQLiteConnectionStringBuilder With {.DataSource = If(fullPath.StartsWith("\\"), "\\", "") & fullPath}).ToString() & ";Version=3;")
                connection.Open()
                Using transaction = connection.BeginTransaction()
                    Dim columns = CreateTreeTable(connection, transaction, initialData)
                    InsertTreeRows(connection, transaction, initialData, columns)
                    Execute(connection, transaction, SQLQueries.tSequencesInit)
                    Execute(connection, transaction, SQLQueries.tSiblingsNodeId)
                    DossierFileOperationStore.EnsureSchema(connection, transaction)
                    DossierSectionDataStore.EnsureSchemaAndBackfill(connection, transaction)
                    DossierNodeAttributesStore.EnsureSchemaAndBackfill(connection, transaction)
                    ProjectMetadataStore.EnsureSchema(connection, transaction)
                    For Each view In ViewDefinitions
                        Execute(connection, transaction, "CREATE VIEW IF NOT EXISTS [" & view.Name & "] AS " & view.Sql.Trim().TrimEnd(";"c) & ";")
                    Next
                    For Each trigger In TriggerDefinitions
                        Execute(connection, transaction, trigger)
                    Next
                    transaction.Commit()
                End Using
                ' An empty version is left out rather than failing the creation.
                If Not String.IsNullOrWhiteSpace(applicationVersion) Then
                    ProjectApplicationVersionStore.Save(connection, applicationVersion)
                End If
            End Using

            Return workspace.Load(fullPath)
        End Function

        ''' <summary>
        ''' The tree keeps the DataTable's column order with FieldMapper's names ("Text" becomes
        ''' FileName, "18" NodeId, ...). ID is the SQLite row key; NodeId is unique, as the status
        ''' check and the section and attribute foreign keys require.
        ''' </summary>
        Private Shared Function CreateTreeTable(connection As SQLiteConnection,
                                                transaction As SQLiteTransaction,
                                                initialData As DataTable) As List(Of (Source As DataColumn, Name As String))
            Dim columns As New List(Of (Source As DataColumn, Name As String))()
            Dim definitions As New List(Of String) From {"[ID] INTEGER PRIMARY KEY AUTOINCREMENT"}
            For Each column As DataColumn In initialData.Columns
                Dim name = FieldMapper.GetFieldName(column.ColumnName)
                If String.Equals(name, "ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                columns.Add((column, name))
                definitions.Add("[" & name & "] " & SqlType(column.DataType))
            Next
            For Each name In LinkColumns
                If Not columns.Any(Function(item) String.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                    definitions.Add("[" & name & "] TEXT")
                End If
            Next

            Execute(connection, transaction,
                    "CREATE TABLE " & ProjectDatabaseWorkspace.WorkingTreeTableName & " (" & String.Join(", ", definitions) & ");" &
                    "CREATE UNIQUE INDEX ix_TreeNodeData_NodeId ON " & ProjectDatabaseWorkspace.WorkingTreeTableName & " (NodeId);" &
                    "CREATE INDEX ix_TreeNodeData_MainNodeID ON " & ProjectDatabaseWorkspace.WorkingTreeTableName & " (MainNodeID);")
            Return columns
        End Function

        Private Shared Sub InsertTreeRows(connection As SQLiteConnection,
                                          transaction As SQLiteTransaction,
                                          initialData As DataTable,
                                          columns As List(Of (Source As DataColumn, Name As String)))
            Dim parameterNames = Enumerable.Range(0, columns.Count).Select(Function(index) "@p" & index.ToString(CultureInfo.InvariantCulture)).ToList()
            Dim sql = "INSERT INTO " & ProjectDatabaseWorkspace.WorkingTreeTableName & " (" &
                      String.Join(", ", columns.Select(Function(item) "[" & item.Name & "]")) & ") VALUES (" &
                      String.Join(", ", parameterNames) & ");"
            Using command As New SQLiteCommand(sql, connection, transaction)
                For Each row As DataRow In initialData.Rows
                    If row.RowState = DataRowState.Deleted Then Continue For
                    command.Parameters.Clear()
                    For index = 0 To columns.Count - 1
                        command.Parameters.AddWithValue(parameterNames(index), If(row(columns(index).Source), DBNull.Value))
                    Next
                    command.ExecuteNonQuery()
                Next
            End Using
        End Sub

        Private Shared Function SqlType(dataType As Type) As String
            If dataType Is GetType(Integer) OrElse dataType Is GetType(Long) OrElse dataType Is GetType(Short) OrElse dataType Is GetType(Boolean) Then
                Return "INTEGER"
            End If
            If dataType Is GetType(Double) OrElse dataType Is GetType(Decimal) OrElse dataType Is GetType(Single) Then Return "REAL"
            Return "TEXT"
        End Function

        Private Shared Sub Execute(connection As SQLiteConnection, transaction As SQLiteTransaction, sql As String)
            Using command As New SQLiteCommand(sql, connection, transaction)
                command.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
