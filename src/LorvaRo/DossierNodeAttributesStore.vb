''' <summary>
''' Keeps a typed SQLite table of per-node dossier attributes in step with the free-form attribute
''' columns of TreeNodeData, in both directions. EnsureSchemaAndBackfill creates or rebuilds the
''' table. It reinstalls triggers that re-derive a row whenever a TreeNodeData row is inserted,
''' updated or deleted, fills in rows for existing nodes and recreates two views. Upsert and Delete
''' call it before every write. The derivation rules are written once as SQL fragments by the Build
''' functions and are shared by the backfill and the triggers, with the table alias or NEW spliced
''' in. Upsert and Delete write the typed row and then push display values back onto TreeNodeData,
''' which in turn fires the update trigger.
''' </summary>
Public NotInheritable Class DossierNodeAttributesStore
    ''' <summary>
    ''' No instances are created; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' These are the names of the database objects this class owns. The SQL text below spells them
    ''' out literally, so changing a constant alone does not rename the object.
    ''' </summary>
    Public Const TableName As String = "DossierNodeAttributes"
    Public Const ProjectionViewName As String = "vDossierNodeAttributesProjection"
    Public Const EffectiveViewName As String = "vEffectiveDossierNodeAttributes"
    Public Const InsertTriggerName As String = "trg_TreeNodeData_NodeAttributes_Insert"
    Public Const UpdateTriggerName As String = "trg_TreeNodeData_NodeAttributes_Update"
    Public Const DeleteTriggerName As String = "trg_TreeNodeData_NodeAttributes_Delete"

    ''' <summary>
    ''' These are the AttributeKind values stored in the table and must match the CHECK list in
    ''' CreateTableSql. The projection view maps each to an upper-case AttributeType, with custom
    ''' becoming USERATTRIB.
    ''' </summary>
    Public Const ApiKind As String = "api"
    Public Const SolventKind As String = "solvent"
    Public Const ProductKind As String = "product"
    Public Const IndicationKind As String = "indication"
    Public Const CustomKind As String = "custom"

    ''' <summary>
    ''' After TRIM, at most one of the four primary value columns may be non-blank. The named
    ''' constraint ties each kind to its column: api, solvent and product may hold only a
    ''' manufacturer, indication needs its text, and custom needs its text and no manufacturer.
    ''' EnsureSchemaAndBackfill searches for that constraint name to decide whether an existing
    ''' table must be rebuilt. Rows follow their TreeNodeData node through the cascading foreign
    ''' key.
    ''' </summary>
    Public Const CreateTableSql As String =
"
CREATE TABLE IF NOT EXISTS DossierNodeAttributes (
    NodeId TEXT NOT NULL PRIMARY KEY,
    AttributeKind TEXT NOT NULL,
    ActiveSubstanceName TEXT NOT NULL DEFAULT '',
    ManufacturerName TEXT NOT NULL DEFAULT '',
    AuxiliarySubstanceName TEXT NOT NULL DEFAULT '',
    DrugProductName TEXT NOT NULL DEFAULT '',
    IndicationText TEXT NOT NULL DEFAULT '',
    CustomAttributeText TEXT NOT NULL DEFAULT '',
    CHECK (AttributeKind IN ('api','solvent','product','indication','custom')),
    CHECK (
        (CASE WHEN TRIM(ActiveSubstanceName)<>'' THEN 1 ELSE 0 END) +
        (CASE WHEN TRIM(AuxiliarySubstanceName)<>'' THEN 1 ELSE 0 END) +
        (CASE WHEN TRIM(DrugProductName)<>'' THEN 1 ELSE 0 END) +
        (CASE WHEN TRIM(IndicationText)<>'' THEN 1 ELSE 0 END) <= 1
    ),
    CONSTRAINT ck_NodeAttributes_ManufacturerOnly CHECK (
        (AttributeKind='api' AND (TRIM(ActiveSubstanceName)<>'' OR TRIM(ManufacturerName)<>'')
            AND TRIM(AuxiliarySubstanceName)='' AND TRIM(DrugProductName)=''
            AND TRIM(IndicationText)='' AND TRIM(CustomAttributeText)='') OR
        (AttributeKind='solvent' AND (TRIM(AuxiliarySubstanceName)<>'' OR TRIM(ManufacturerName)<>'')
            AND TRIM(ActiveSubstanceName)='' AND TRIM(DrugProductName)=''
            AND TRIM(IndicationText)='' AND TRIM(CustomAttributeText)='') OR
        (AttributeKind='product' AND (TRIM(DrugProductName)<>'' OR TRIM(ManufacturerName)<>'')
            AND TRIM(ActiveSubstanceName)='' AND TRIM(AuxiliarySubstanceName)=''
            AND TRIM(IndicationText)='' AND TRIM(CustomAttributeText)='') OR
        (AttributeKind='indication' AND TRIM(IndicationText)<>''
            AND TRIM(ActiveSubstanceName)='' AND TRIM(AuxiliarySubstanceName)=''
            AND TRIM(DrugProductName)='' AND TRIM(CustomAttributeText)='') OR
        (AttributeKind='custom' AND TRIM(CustomAttributeText)<>''
            AND TRIM(ActiveSubstanceName)='' AND TRIM(AuxiliarySubstanceName)=''
            AND TRIM(DrugProductName)='' AND TRIM(IndicationText)=''
            AND TRIM(ManufacturerName)='')
    ),
    FOREIGN KEY (NodeId) REFERENCES TreeNodeData(NodeId) ON DELETE CASCADE ON UPDATE CASCADE
);
CREATE INDEX IF NOT EXISTS ix_DossierNodeAttributes_Kind
ON DossierNodeAttributes (AttributeKind);
"

    ''' <summary>
    ''' The effective view reads the projection, so it is dropped first and created last. In the
    ''' projection, Attributes joins value and manufacturer: an api row with ActiveSubstanceName
    ''' 'Substance' and ManufacturerName 'Maker' yields 'Substance, Maker', a manufacturer-only row
    ''' yields 'Maker', and a custom row yields its own text. The effective view walks MainNodeID
    ''' upward from every node, with depth 0 being the node itself, and keeps the nearest level that
    ''' has an attribute row. Nodes with none still appear through the LEFT JOIN, with null
    ''' attribute columns.
    ''' </summary>
    Public Const CreateViewsSql As String =
"
DROP VIEW IF EXISTS vEffectiveDossierNodeAttributes;
DROP VIEW IF EXISTS vDossierNodeAttributesProjection;

CREATE VIEW vDossierNodeAttributesProjection AS
SELECT a.NodeId,
       a.AttributeKind,
       CASE a.AttributeKind
           WHEN 'api' THEN 'API'
           WHEN 'solvent' THEN 'SOLVENT'
           WHEN 'product' THEN 'PRODUCT'
           WHEN 'indication' THEN 'INDICATION'
           WHEN 'custom' THEN 'USERATTRIB'
       END AS AttributeType,
       CASE a.AttributeKind
           WHEN 'api' THEN a.ActiveSubstanceName
           WHEN 'solvent' THEN a.AuxiliarySubstanceName
           WHEN 'product' THEN a.DrugProductName
           WHEN 'indication' THEN a.IndicationText
           ELSE a.CustomAttributeText
       END AS AttributeNm,
       a.ManufacturerName AS AttributeMnf,
       CASE
           WHEN a.AttributeKind='custom' THEN a.CustomAttributeText
           WHEN a.ActiveSubstanceName='' AND a.AuxiliarySubstanceName=''
                AND a.DrugProductName='' AND a.IndicationText='' THEN a.ManufacturerName
           WHEN a.ManufacturerName<>'' THEN
               CASE a.AttributeKind
                   WHEN 'api' THEN a.ActiveSubstanceName
                   WHEN 'solvent' THEN a.AuxiliarySubstanceName
                   WHEN 'product' THEN a.DrugProductName
                   WHEN 'indication' THEN a.IndicationText
               END || ', ' || a.ManufacturerName
           ELSE
               CASE a.AttributeKind
                   WHEN 'api' THEN a.ActiveSubstanceName
                   WHEN 'solvent' THEN a.AuxiliarySubstanceName
                   WHEN 'product' THEN a.DrugProductName
                   WHEN 'indication' THEN a.IndicationText
               END
       END AS Attributes,
       a.ActiveSubstanceName,
       a.ManufacturerName,
       a.AuxiliarySubstanceName,
       a.DrugProductName,
       a.IndicationText,
       a.CustomAttributeText
FROM DossierNodeAttributes a;

CREATE VIEW vEffectiveDossierNodeAttributes AS
WITH RECURSIVE Ancestors (OriginalNodeId, CurrentNodeId, MainNodeID, Depth) AS (
    SELECT NodeId, NodeId, MainNodeID, 0
    FROM TreeNodeData
    UNION ALL
    SELECT a.OriginalNodeId, parent.NodeId, parent.MainNodeID, a.Depth + 1
    FROM Ancestors a
    JOIN TreeNodeData parent ON parent.NodeId=a.MainNodeID
),
RankedAttributes AS (
    SELECT a.OriginalNodeId,
           a.CurrentNodeId AS SourceNodeId,
           a.Depth AS SourceDepth,
           p.AttributeKind,
           p.AttributeType,
           p.AttributeNm,
           p.AttributeMnf,
           p.Attributes,
           p.ActiveSubstanceName,
           p.ManufacturerName,
           p.AuxiliarySubstanceName,
           p.DrugProductName,
           p.IndicationText,
           p.CustomAttributeText,
           ROW_NUMBER() OVER (PARTITION BY a.OriginalNodeId ORDER BY a.Depth ASC) AS AttributeRank
    FROM Ancestors a
    JOIN vDossierNodeAttributesProjection p ON p.NodeId=a.CurrentNodeId
)
SELECT t.NodeId,
       r.SourceNodeId,
       r.SourceDepth,
       r.AttributeKind,
       r.AttributeType,
       r.AttributeNm,
       r.AttributeMnf,
       r.Attributes,
       r.ActiveSubstanceName,
       r.ManufacturerName,
       r.AuxiliarySubstanceName,
       r.DrugProductName,
       r.IndicationText,
       r.CustomAttributeText
FROM TreeNodeData t
LEFT JOIN RankedAttributes r ON r.OriginalNodeId=t.NodeId AND r.AttributeRank=1;
"

    ''' <summary>
    ''' Both are built once, when the class is first used. They splice in the same derivation
    ''' fragments, so the backfill and the triggers classify TreeNodeData rows identically.
    ''' </summary>
    Private Shared ReadOnly BackfillSql As String = BuildBackfillSql()
    Private Shared ReadOnly CreateTriggersSql As String = BuildTriggersSql()

    ''' <summary>
    ''' Brings schema, triggers, backfill and views up to date. Returns True when the table was
    ''' newly created or rebuilt, and False when it already carried the current constraint. Every
    ''' step can be repeated, so later calls only re-run the triggers, backfill and views.
    ''' </summary>
    Public Shared Function EnsureSchemaAndBackfill(
        ByVal connection As System.Data.SQLite.SQLiteConnection,
        Optional ByVal transaction As System.Data.SQLite.SQLiteTransaction = Nothing
    ) As Boolean

        If connection Is Nothing Then
            Throw New System.ArgumentNullException(NameOf(connection))
        End If

        ' Without a caller transaction, the method wraps itself in its own and recurses. If any
        ' step throws, the Using block disposes the uncommitted transaction, rolling back all the
        ' schema work together.
        If transaction Is Nothing Then
            Using ownedTransaction As System.Data.SQLite.SQLiteTransaction = connection.BeginTransaction()
                Dim created As Boolean = EnsureSchemaAndBackfill(connection, ownedTransaction)
                ownedTransaction.Commit()
                Return created
            End Using
        End If

        ' This must be read before the CREATE TABLE below, which would otherwise make every call
        ' see an existing table.
        Dim tableExisted As Boolean = TableExists(connection, TableName, transaction)
        Dim migrationNeeded As Boolean = False

        If tableExisted Then
            Using command As New System.Data.SQLite.SQLiteCommand(
                    "SELECT sql FROM sqlite_master WHERE type='table' AND name=@Name;",
                    connection,
                    transaction)

                command.Parameters.AddWithValue("@Name", TableName)
                Dim definition As String = System.Convert.ToString(
                    command.ExecuteScalar(),
                    System.Globalization.CultureInfo.InvariantCulture
                )

                ' An existing table whose stored CREATE text lacks the named constraint is
                ' rebuilt. For example, a definition without ck_NodeAttributes_ManufacturerOnly
                ' gives IndexOf -1, so migrationNeeded is True.
                migrationNeeded =
                    definition.IndexOf(
                        "ck_NodeAttributes_ManufacturerOnly",
                        System.StringComparison.OrdinalIgnoreCase
                    ) < 0
            End Using

            If migrationNeeded Then
                ' SQLite's ALTER TABLE cannot add a CHECK, so rows are copied to a temporary
                ' table, the table is dropped and recreated from CreateTableSql (index included),
                ' and the rows are copied back. The GUID in N format is 32 hex digits, giving a
                ' unique identifier that can be concatenated into the SQL. SELECT * depends on the
                ' old and new column order matching. Any old row that breaks the new CHECKs makes
                ' the INSERT fail and the whole call throw.
                Dim backupName As String = "NodeAttributesMigration_" & System.Guid.NewGuid().ToString("N")

                Using command As New System.Data.SQLite.SQLiteCommand(
                        "CREATE TEMP TABLE " & backupName &
                        " AS SELECT * FROM DossierNodeAttributes; DROP TABLE DossierNodeAttributes; " & vbCrLf &
                        CreateTableSql.Trim() & vbCrLf &
                        "INSERT INTO DossierNodeAttributes SELECT * FROM " & backupName & "; DROP TABLE " & backupName & ";",
                        connection,
                        transaction)

                    command.ExecuteNonQuery()
                End Using
            End If
        End If

        ' On a fresh database this creates the table and index; if the table exists or was just
        ' rebuilt, it does nothing.
        Using command As New System.Data.SQLite.SQLiteCommand(CreateTableSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using

        ' Triggers are dropped and recreated on every call, so changes to the derivation fragments
        ' take effect on the next call.
        Using command As New System.Data.SQLite.SQLiteCommand(CreateTriggersSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using

        ' This runs after the triggers exist. It adds rows only for eligible nodes that still lack
        ' one, and existing rows keep their current values.
        Using command As New System.Data.SQLite.SQLiteCommand(BackfillSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using

        ' Views come last because the projection reads the table.
        EnsureViews(connection, transaction)

        Return Not tableExisted OrElse migrationNeeded
    End Function

    ''' <summary>
    ''' Drops and recreates both views, inside the caller's transaction when one is given.
    ''' </summary>
    Public Shared Sub EnsureViews(
        ByVal connection As System.Data.SQLite.SQLiteConnection,
        Optional ByVal transaction As System.Data.SQLite.SQLiteTransaction = Nothing
    )

        If connection Is Nothing Then
            Throw New System.ArgumentNullException(NameOf(connection))
        End If

        Using command As New System.Data.SQLite.SQLiteCommand(CreateViewsSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Writes one typed attribute row and mirrors it onto the node's TreeNodeData columns. The
    ''' record is validated before any database work, so a rejected record touches nothing. When
    ''' transaction is Nothing, the schema check commits in its own transaction before this write
    ''' runs.
    ''' </summary>
    Public Shared Sub Upsert(
        ByVal connection As System.Data.SQLite.SQLiteConnection,
        ByVal record As DossierNodeAttributesRecord,
        Optional ByVal transaction As System.Data.SQLite.SQLiteTransaction = Nothing
    )

        If connection Is Nothing Then
            Throw New System.ArgumentNullException(NameOf(connection))
        End If

        ValidateRecord(record)
        EnsureSchemaAndBackfill(connection, transaction)

        ' The INSERT must run before the UPDATE, whose subqueries read the new values back through
        ' the projection view. That UPDATE changes columns the update trigger watches, so the
        ' trigger then re-derives the typed row from the TreeNodeData values written here.
        Using command As New System.Data.SQLite.SQLiteCommand(
"
INSERT INTO DossierNodeAttributes (
    NodeId, AttributeKind, ActiveSubstanceName, ManufacturerName,
    AuxiliarySubstanceName, DrugProductName, IndicationText, CustomAttributeText
) VALUES (
    @NodeId, @AttributeKind, @ActiveSubstanceName, @ManufacturerName,
    @AuxiliarySubstanceName, @DrugProductName, @IndicationText, @CustomAttributeText
)
ON CONFLICT(NodeId) DO UPDATE SET
    AttributeKind=excluded.AttributeKind,
    ActiveSubstanceName=excluded.ActiveSubstanceName,
    ManufacturerName=excluded.ManufacturerName,
    AuxiliarySubstanceName=excluded.AuxiliarySubstanceName,
    DrugProductName=excluded.DrugProductName,
    IndicationText=excluded.IndicationText,
    CustomAttributeText=excluded.CustomAttributeText;

UPDATE TreeNodeData
SET AttributeType=(SELECT AttributeType FROM vDossierNodeAttributesProjection WHERE NodeId=@NodeId),
    Attributes=(SELECT Attributes FROM vDossierNodeAttributesProjection WHERE NodeId=@NodeId),
    AttributeNm=(SELECT AttributeNm FROM vDossierNodeAttributesProjection WHERE NodeId=@NodeId),
    AttributeMnf=(SELECT AttributeMnf FROM vDossierNodeAttributesProjection WHERE NodeId=@NodeId),
    ActiveSubstanceName=@ActiveSubstanceName,
    AuxiliarySubstanceName=@AuxiliarySubstanceName,
    DrugProductName=@DrugProductName,
    IndicationText=@IndicationText
WHERE NodeId=@NodeId;
",
            connection,
            transaction)

            AddParameters(command, record)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Removes the node's typed row and blanks its attribute columns on TreeNodeData. A node
    ''' without a typed row just has its columns blanked.
    ''' </summary>
    Public Shared Sub Delete(
        ByVal connection As System.Data.SQLite.SQLiteConnection,
        ByVal nodeId As String,
        Optional ByVal transaction As System.Data.SQLite.SQLiteTransaction = Nothing
    )

        If connection Is Nothing Then
            Throw New System.ArgumentNullException(NameOf(connection))
        End If

        If System.String.IsNullOrWhiteSpace(nodeId) Then
            Throw New System.ArgumentException("NodeId is required.", NameOf(nodeId))
        End If

        EnsureSchemaAndBackfill(connection, transaction)

        ' A root m1 node (EaesFolderName 'm1' with no MainNodeID) keeps its Attributes text. The
        ' update trigger then sees no primary value, type or name on that node, which is exactly
        ' the orphan-manufacturer case excluded from eligibility, so no typed row is re-created
        ' from the kept text.
        Using command As New System.Data.SQLite.SQLiteCommand(
"
DELETE FROM DossierNodeAttributes WHERE NodeId=@NodeId;
UPDATE TreeNodeData
SET AttributeType='', AttributeNm='', AttributeMnf='',
    ActiveSubstanceName='', AuxiliarySubstanceName='', DrugProductName='', IndicationText='',
    Attributes=CASE
        WHEN LOWER(TRIM(COALESCE(EaesFolderName,'')))='m1' AND MainNodeID IS NULL THEN Attributes
        ELSE ''
    END
WHERE NodeId=@NodeId;
",
            connection,
            transaction)

            ' NodeId is trimmed to match the TRIM applied to NodeId when rows are derived.
            command.Parameters.AddWithValue("@NodeId", nodeId.Trim())
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds one INSERT OR IGNORE that derives a typed row from every eligible TreeNodeData row. A
    ''' node whose trimmed NodeId already has a row hits the primary key and is skipped rather than
    ''' overwritten.
    ''' </summary>
    Private Shared Function BuildBackfillSql() As String
        Return "
INSERT OR IGNORE INTO DossierNodeAttributes (
    NodeId, AttributeKind, ActiveSubstanceName, ManufacturerName,
    AuxiliarySubstanceName, DrugProductName, IndicationText, CustomAttributeText
)
SELECT TRIM(t.NodeId),
       " & BuildKindExpression("t") & ",
       " & BuildValueExpression("t", ApiKind, "ActiveSubstanceName") & ",
       COALESCE(t.AttributeMnf,''),
       " & BuildValueExpression("t", SolventKind, "AuxiliarySubstanceName") & ",
       " & BuildValueExpression("t", ProductKind, "DrugProductName") & ",
       " & BuildValueExpression("t", IndicationKind, "IndicationText") & ",
       " & BuildCustomValueExpression("t") & "
FROM TreeNodeData t
WHERE " & BuildEligibleExpression("t") & ";
"
    End Function

    ''' <summary>
    ''' The insert and update triggers share one upsert body over NEW, and the delete trigger needs
    ''' no derivation. The update trigger first drops the row under the old NodeId when the id
    ''' changed (IS NOT also treats a change to or from NULL as a change), then upserts under the
    ''' new id. It fires only on the listed columns, so edits to other TreeNodeData columns leave
    ''' the typed row alone.
    ''' </summary>
    Private Shared Function BuildTriggersSql() As String
        Dim upsertBody As String = BuildTriggerUpsertBody("NEW")

        Return "
DROP TRIGGER IF EXISTS trg_TreeNodeData_NodeAttributes_Insert;
DROP TRIGGER IF EXISTS trg_TreeNodeData_NodeAttributes_Update;
DROP TRIGGER IF EXISTS trg_TreeNodeData_NodeAttributes_Delete;

CREATE TRIGGER trg_TreeNodeData_NodeAttributes_Insert
AFTER INSERT ON TreeNodeData
BEGIN
" & upsertBody & "
END;

CREATE TRIGGER trg_TreeNodeData_NodeAttributes_Update
AFTER UPDATE OF NodeId, MainNodeID, EaesFolderName, Attributes, AttributeType, AttributeNm,
                AttributeMnf, ActiveSubstanceName, AuxiliarySubstanceName, DrugProductName, IndicationText
ON TreeNodeData
BEGIN
    DELETE FROM DossierNodeAttributes WHERE NodeId=OLD.NodeId AND OLD.NodeId IS NOT NEW.NodeId;
" & upsertBody & "
END;

CREATE TRIGGER trg_TreeNodeData_NodeAttributes_Delete
AFTER DELETE ON TreeNodeData
BEGIN
    DELETE FROM DossierNodeAttributes WHERE NodeId=OLD.NodeId;
END;
"
    End Function

    ''' <summary>
    ''' Produces two statements for one node: delete its typed row if the node no longer qualifies,
    ''' then insert or overwrite the row if it does. Unlike the backfill, a conflict here updates
    ''' every column, so an existing row takes the node's latest values. A CHECK violation here
    ''' makes the TreeNodeData write that fired the trigger fail.
    ''' </summary>
    Private Shared Function BuildTriggerUpsertBody(ByVal aliasName As String) As String
        Return "    DELETE FROM DossierNodeAttributes
    WHERE NodeId=" & aliasName & ".NodeId
      AND NOT (" & BuildEligibleExpression(aliasName) & ");

    INSERT INTO DossierNodeAttributes (
        NodeId, AttributeKind, ActiveSubstanceName, ManufacturerName,
        AuxiliarySubstanceName, DrugProductName, IndicationText, CustomAttributeText
    )
    SELECT TRIM(" & aliasName & ".NodeId),
           " & BuildKindExpression(aliasName) & ",
           " & BuildValueExpression(aliasName, ApiKind, "ActiveSubstanceName") & ",
           COALESCE(" & aliasName & ".AttributeMnf,''),
           " & BuildValueExpression(aliasName, SolventKind, "AuxiliarySubstanceName") & ",
           " & BuildValueExpression(aliasName, ProductKind, "DrugProductName") & ",
           " & BuildValueExpression(aliasName, IndicationKind, "IndicationText") & ",
           " & BuildCustomValueExpression(aliasName) & "
    WHERE " & BuildEligibleExpression(aliasName) & "
    ON CONFLICT(NodeId) DO UPDATE SET
        AttributeKind=excluded.AttributeKind,
        ActiveSubstanceName=excluded.ActiveSubstanceName,
        ManufacturerName=excluded.ManufacturerName,
        AuxiliarySubstanceName=excluded.AuxiliarySubstanceName,
        DrugProductName=excluded.DrugProductName,
        IndicationText=excluded.IndicationText,
        CustomAttributeText=excluded.CustomAttributeText;"
    End Function

    ''' <summary>
    ''' A TreeNodeData row yields a typed row when its NodeId is non-blank, at most one primary
    ''' column is filled, and one of four sources holds. These are: exactly one primary value; type
    ''' API, SOLVENT or PRODUCT with a manufacturer; any of the four named types with AttributeNm,
    ''' or with Attributes and no manufacturer; or an unnamed type with AttributeNm or Attributes
    ''' and no manufacturer.
    ''' </summary>
    Private Shared Function BuildEligibleExpression(ByVal aliasName As String) As String

        Dim primaryCount As String = BuildPrimaryValueCountExpression(aliasName)
        Dim attributeNameExpression As String =
            "COALESCE(TRIM(" & aliasName & ".AttributeNm),'')<>''"
        Dim attributesExpression As String =
            "COALESCE(TRIM(" & aliasName & ".Attributes),'')<>''"
        Dim manufacturerExpression As String =
            "COALESCE(TRIM(" & aliasName & ".AttributeMnf),'')<>''"
        Dim namedAttributeTypeExpression As String =
            "UPPER(TRIM(COALESCE(" & aliasName & ".AttributeType,''))) IN ('API','SOLVENT','PRODUCT','INDICATION')"
        Dim namedProductTypeExpression As String =
            "UPPER(TRIM(COALESCE(" & aliasName & ".AttributeType,''))) IN ('API','SOLVENT','PRODUCT')"

        Dim hasStructuredValueExpression As String =
            "(" & primaryCount & ")=1"
        ' For named types, Attributes alone counts only without a manufacturer, because
        ' BuildValueExpression falls back to Attributes only in that case.
        Dim hasNamedSourceExpression As String =
            "(" & attributeNameExpression & " OR (" & attributesExpression & " AND NOT (" & manufacturerExpression & ")))"
        ' The manufacturer must be blank here because a custom row copies AttributeMnf into
        ' ManufacturerName, which the custom branch of the table CHECK requires to be blank.
        Dim hasCustomSourceExpression As String =
            "((" & attributeNameExpression & " OR " & attributesExpression & ") AND NOT (" & manufacturerExpression & "))"
        ' Root m1 nodes carrying only display text are excluded. For example, EaesFolderName ' M1
        ' ' with MainNodeID NULL, no primary value, and AttributeType and AttributeNm both ''
        ' matches here, so even Attributes 'Maker' yields no row.
        Dim hasOrphanManufacturerExpression As String =
            "(LOWER(TRIM(COALESCE(" & aliasName & ".EaesFolderName,'')))='m1' AND " & aliasName & ".MainNodeID IS NULL AND " &
            "(" & primaryCount & ")=0 AND COALESCE(TRIM(" & aliasName & ".AttributeType),'')='' AND " &
            "COALESCE(TRIM(" & aliasName & ".AttributeNm),'')='')"

        ' Worked case: AttributeType '', AttributeNm '', Attributes 'Free text', AttributeMnf ''
        ' and no primary values give a count of 0. That fails the first three alternatives but
        ' passes the unnamed-type custom source, so the row is eligible as custom.
        Return "COALESCE(TRIM(" & aliasName & ".NodeId),'')<>'' AND " &
            "(" & primaryCount & ")<=1 AND " &
            "(" & hasStructuredValueExpression & " OR " &
            "(" & namedProductTypeExpression & " AND " & manufacturerExpression & ") OR " &
            "(" & namedAttributeTypeExpression & " AND " & hasNamedSourceExpression & ") OR " &
            "(NOT (" & namedAttributeTypeExpression & ") AND " & hasCustomSourceExpression & ")) AND " &
            "NOT " & hasOrphanManufacturerExpression
    End Function

    ''' <summary>
    ''' Counts the non-blank primary columns as an SQL integer expression, treating NULL as blank.
    ''' </summary>
    Private Shared Function BuildPrimaryValueCountExpression(ByVal aliasName As String) As String
        Return "(CASE WHEN COALESCE(TRIM(" & aliasName & ".ActiveSubstanceName),'')<>'' THEN 1 ELSE 0 END) + " &
            "(CASE WHEN COALESCE(TRIM(" & aliasName & ".AuxiliarySubstanceName),'')<>'' THEN 1 ELSE 0 END) + " &
            "(CASE WHEN COALESCE(TRIM(" & aliasName & ".DrugProductName),'')<>'' THEN 1 ELSE 0 END) + " &
            "(CASE WHEN COALESCE(TRIM(" & aliasName & ".IndicationText),'')<>'' THEN 1 ELSE 0 END)"
    End Function

    ''' <summary>
    ''' Primary columns win over AttributeType, checked in the order api, solvent, product,
    ''' indication; for example, DrugProductName 'Tab' with AttributeType 'API' gives 'product'.
    ''' Only when all four are blank does a trimmed, case-insensitive AttributeType decide, and any
    ''' other type becomes custom.
    ''' </summary>
    Private Shared Function BuildKindExpression(ByVal aliasName As String) As String
        Return "CASE WHEN COALESCE(TRIM(" & aliasName & ".ActiveSubstanceName),'')<>'' THEN 'api' " &
            "WHEN COALESCE(TRIM(" & aliasName & ".AuxiliarySubstanceName),'')<>'' THEN 'solvent' " &
            "WHEN COALESCE(TRIM(" & aliasName & ".DrugProductName),'')<>'' THEN 'product' " &
            "WHEN COALESCE(TRIM(" & aliasName & ".IndicationText),'')<>'' THEN 'indication' " &
            "WHEN UPPER(TRIM(COALESCE(" & aliasName & ".AttributeType,'')))='API' THEN 'api' " &
            "WHEN UPPER(TRIM(COALESCE(" & aliasName & ".AttributeType,'')))='SOLVENT' THEN 'solvent' " &
            "WHEN UPPER(TRIM(COALESCE(" & aliasName & ".AttributeType,'')))='PRODUCT' THEN 'product' " &
            "WHEN UPPER(TRIM(COALESCE(" & aliasName & ".AttributeType,'')))='INDICATION' THEN 'indication' " &
            "ELSE 'custom' END"
    End Function

    ''' <summary>
    ''' Returns the value for one kind's column and empty text for every other kind, so the CHECKs
    ''' see the other columns blank. The explicit column is preferred, then AttributeNm, then
    ''' Attributes, but Attributes only when there is no manufacturer, since the projection writes
    ''' Attributes as 'value, manufacturer'. For example, kind product with DrugProductName '',
    ''' AttributeNm '' and AttributeMnf 'Maker' gives '', leaving a manufacturer-only product row.
    ''' </summary>
    Private Shared Function BuildValueExpression(
        ByVal aliasName As String,
        ByVal expectedKind As String,
        ByVal explicitColumn As String
    ) As String

        Dim explicitExpression As String =
            "COALESCE(" & aliasName & "." & explicitColumn & ",'')"
        Dim nameExpression As String =
            "COALESCE(" & aliasName & ".AttributeNm,'')"
        Dim manufacturerExpression As String =
            "COALESCE(" & aliasName & ".AttributeMnf,'')"

        ' The second explicit test keeps a whitespace-only explicit value when a manufacturer is
        ' present. The CHECKs trim it, so it still counts as blank there.
        Return "CASE WHEN " & BuildKindExpression(aliasName) & "='" & expectedKind & "' THEN " &
            "CASE WHEN TRIM(" & explicitExpression & ")<>'' OR (" & explicitExpression & "<>'' AND TRIM(" & manufacturerExpression & ")<>'') THEN " & explicitExpression & " " &
            "WHEN TRIM(" & nameExpression & ")<>'' THEN " & nameExpression & " " &
            "WHEN TRIM(" & manufacturerExpression & ")='' THEN COALESCE(" & aliasName & ".Attributes,'') ELSE '' END ELSE '' END"
    End Function

    ''' <summary>
    ''' Custom text prefers a non-blank Attributes and falls back to AttributeNm, both untrimmed.
    ''' For non-custom kinds it is empty, as the CHECKs require.
    ''' </summary>
    Private Shared Function BuildCustomValueExpression(ByVal aliasName As String) As String
        Return "CASE WHEN " & BuildKindExpression(aliasName) & "='custom' THEN " &
            "CASE WHEN TRIM(COALESCE(" & aliasName & ".Attributes,''))<>'' THEN " &
            aliasName & ".Attributes ELSE COALESCE(" & aliasName & ".AttributeNm,'') END ELSE '' END"
    End Function

    ''' <summary>
    ''' Checks a record in .NET against the same rules the table CHECKs enforce, so callers get an
    ''' ArgumentException before any SQL runs.
    ''' </summary>
    Private Shared Sub ValidateRecord(ByVal record As DossierNodeAttributesRecord)
        If record Is Nothing Then
            Throw New System.ArgumentNullException(NameOf(record))
        End If

        If System.String.IsNullOrWhiteSpace(record.NodeId) Then
            Throw New System.ArgumentException("NodeId is required.", NameOf(record))
        End If

        Dim kind As String = NormalizeKind(record.AttributeKind)
        ' Null and whitespace-only strings count as blank.
        Dim primaryValueCount As Integer = {
            record.ActiveSubstanceName,
            record.AuxiliarySubstanceName,
            record.DrugProductName,
            record.IndicationText
        }.Count(Function(value As String) Not System.String.IsNullOrWhiteSpace(value))

        If primaryValueCount > 1 Then
            Throw New System.ArgumentException("Only one primary structured attribute value is allowed.", NameOf(record))
        End If

        If kind <> CustomKind AndAlso Not System.String.IsNullOrWhiteSpace(record.CustomAttributeText) Then
            Throw New System.ArgumentException("CustomAttributeText is only allowed for the custom attribute kind.", NameOf(record))
        End If

        If kind = CustomKind AndAlso
           (primaryValueCount > 0 OrElse Not System.String.IsNullOrWhiteSpace(record.ManufacturerName)) Then

            Throw New System.ArgumentException("A custom attribute cannot contain structured values or a manufacturer.", NameOf(record))
        End If

        ' A manufacturer can stand in for the kind's value only when no primary value is set. For
        ' example, kind api with AuxiliarySubstanceName 'X' and ManufacturerName 'Maker' gives a
        ' count of 1, so manufacturer is empty, ActiveSubstanceName is blank, and RequireValue
        ' throws.
        Dim manufacturer As String = If(primaryValueCount = 0,
            record.ManufacturerName,
            System.String.Empty)

        Select Case kind
            Case ApiKind
                RequireValue(record.ActiveSubstanceName, kind, "ActiveSubstanceName", manufacturer)
            Case SolventKind
                RequireValue(record.AuxiliarySubstanceName, kind, "AuxiliarySubstanceName", manufacturer)
            Case ProductKind
                RequireValue(record.DrugProductName, kind, "DrugProductName", manufacturer)
            Case IndicationKind
                ' Indication and custom get no manufacturer substitute, matching their CHECK
                ' branches.
                RequireValue(record.IndicationText, kind, "IndicationText")
            Case CustomKind
                RequireValue(record.CustomAttributeText, kind, "CustomAttributeText")
            ' This branch is reached for a blank or unknown kind, including a null AttributeKind,
            ' which NormalizeKind turns into ''.
            Case Else
                Throw New System.ArgumentException("Unsupported attribute kind.", NameOf(record))
        End Select
    End Sub

    ''' <summary>
    ''' Throws unless either the value or the substitute manufacturer is non-blank. The manufacturer
    ''' defaults to Nothing, which counts as blank.
    ''' </summary>
    Private Shared Sub RequireValue(
        ByVal value As String,
        ByVal kind As String,
        ByVal fieldName As String,
        Optional ByVal manufacturer As String = Nothing
    )

        If System.String.IsNullOrWhiteSpace(value) AndAlso
           System.String.IsNullOrWhiteSpace(manufacturer) Then

            Throw New System.ArgumentException("Attribute kind '" & kind & "' requires " & fieldName & ".")
        End If
    End Sub

    ''' <summary>
    ''' Depends on ValidateRecord having already rejected a blank NodeId. Only NodeId and kind are
    ''' trimmed; other values keep their spacing, and nulls become '' for the NOT NULL columns.
    ''' </summary>
    Private Shared Sub AddParameters(
        ByVal command As System.Data.SQLite.SQLiteCommand,
        ByVal record As DossierNodeAttributesRecord
    )

        command.Parameters.AddWithValue("@NodeId", record.NodeId.Trim())
        command.Parameters.AddWithValue("@AttributeKind", NormalizeKind(record.AttributeKind))
        command.Parameters.AddWithValue("@ActiveSubstanceName", Normalize(record.ActiveSubstanceName))
        command.Parameters.AddWithValue("@ManufacturerName", Normalize(record.ManufacturerName))
        command.Parameters.AddWithValue("@AuxiliarySubstanceName", Normalize(record.AuxiliarySubstanceName))
        command.Parameters.AddWithValue("@DrugProductName", Normalize(record.DrugProductName))
        command.Parameters.AddWithValue("@IndicationText", Normalize(record.IndicationText))
        command.Parameters.AddWithValue("@CustomAttributeText", Normalize(record.CustomAttributeText))
    End Sub

    ''' <summary>
    ''' EXISTS yields 0 or 1, which is converted to Boolean. Only sqlite_master is searched, so
    ''' temporary tables are not found.
    ''' </summary>
    Private Shared Function TableExists(
        ByVal connection As System.Data.SQLite.SQLiteConnection,
        ByVal name As String,
        ByVal transaction As System.Data.SQLite.SQLiteTransaction
    ) As Boolean

        Using command As New System.Data.SQLite.SQLiteCommand(
                "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name=@Name);",
                connection,
                transaction)

            command.Parameters.AddWithValue("@Name", name)
            Return System.Convert.ToInt32(
                command.ExecuteScalar(),
                System.Globalization.CultureInfo.InvariantCulture
            ) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Trims and lower-cases the kind so ' API ' matches ApiKind; null becomes ''.
    ''' </summary>
    Private Shared Function NormalizeKind(ByVal value As String) As String
        Return Normalize(value).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Maps Nothing to '' and returns any other text unchanged.
    ''' </summary>
    Private Shared Function Normalize(ByVal value As String) As String
        Return If(value, System.String.Empty)
    End Function

End Class
