' Keeps the DossierSectionData table as a per-node mirror of section rows in TreeNodeData, where a
' section is a node whose ImageIndex is 0 or 2. EnsureSchemaAndBackfill creates the table,
' replaces the three sync triggers and copies over existing sections, in that order. Upsert calls
' it first, so it also works on a database that has no table yet. Upsert writes the record to both
' tables; its TreeNodeData update fires the update trigger, so the mirrored row ends up holding
' what the trigger derives from the node columns just written. Blank optional text is stored as
' NULL, while BaseName is kept as an empty string.
Imports System.Data.SQLite
Imports System.Globalization

''' <summary>Owns the canonical document-name source of truth for section nodes.</summary>
Public NotInheritable Class DossierSectionDataStore
    Private Sub New()
    End Sub

    Public Const TableName As String = "DossierSectionData"
    Public Const InsertTriggerName As String = "trg_TreeNodeData_SectionData_Insert"
    Public Const UpdateTriggerName As String = "trg_TreeNodeData_SectionData_Update"
    Public Const DeleteTriggerName As String = "trg_TreeNodeData_SectionData_Delete"

    ''' <summary>
    ''' Image indexes that mark a TreeNodeData row as a section node, closed or open; the backfill
    ''' and the insert and update triggers test ImageIndex against these two values.
    ''' </summary>
    Private Const SectionClosedImageIndex As Integer = 0
    Private Const SectionOpenImageIndex As Integer = 2

    ''' <summary>
    ''' Each row is keyed by its node's NodeId, and the foreign key cascades node deletions and id
    ''' changes. The index covers section number, document code and folder name together.
    ''' </summary>
    Public Const CreateTableSql As String =
"
CREATE TABLE IF NOT EXISTS DossierSectionData (
    NodeId TEXT NOT NULL PRIMARY KEY,
    BaseName TEXT NOT NULL DEFAULT '',
    NameOverride TEXT,
    SectionNumber TEXT,
    EaesDocCode TEXT,
    EaesFolderName TEXT,
    RegionalCountryCode TEXT,
    FOREIGN KEY (NodeId) REFERENCES TreeNodeData(NodeId) ON DELETE CASCADE ON UPDATE CASCADE
);
CREATE INDEX IF NOT EXISTS ix_DossierSectionData_SectionIdentity
ON DossierSectionData (SectionNumber, EaesDocCode, EaesFolderName);
"

    ''' <summary>
    ''' Copies each existing section node with a non-blank id, trimming every value and turning
    ''' blank optional text into NULL. INSERT OR IGNORE leaves rows that already exist untouched, so
    ''' a repeated run only adds sections that still lack a row.
    ''' </summary>
    Private Shared ReadOnly BackfillSql As String =
"
INSERT OR IGNORE INTO DossierSectionData (
    NodeId, BaseName, NameOverride, SectionNumber, EaesDocCode, EaesFolderName, RegionalCountryCode
)
SELECT TRIM(t.NodeId),
       " & BuildBaseNameExpression("t") & ",
       NULLIF(TRIM(COALESCE(t.SectionNameOverride,'')),''),
       NULLIF(TRIM(COALESCE(t.OtdNumber,'')),''),
       NULLIF(TRIM(COALESCE(t.EaesDocCode,'')),''),
       NULLIF(TRIM(COALESCE(t.EaesFolderName,'')),''),
       " & BuildRegionalCountryExpression("t") & "
FROM TreeNodeData t
WHERE t.ImageIndex IN (" & SectionClosedImageIndex.ToString(CultureInfo.InvariantCulture) & "," & SectionOpenImageIndex.ToString(CultureInfo.InvariantCulture) & ")
  AND COALESCE(TRIM(t.NodeId),'')<>'';
"

    ''' <summary>
    ''' Dropping before creating means each call installs the trigger text built here. Insert and
    ''' update use the same derivation as the backfill. Their first DELETE removes the row of a node
    ''' that is no longer a section; COALESCE(ImageIndex,-1) makes a NULL index count as
    ''' non-section, because NULL NOT IN (...) never matches. The update trigger also drops the row
    ''' under the old id when NodeId changed, using IS NOT so NULL ids still compare. The delete
    ''' trigger removes a deleted node's row.
    ''' </summary>
    Private Shared ReadOnly CreateTriggersSql As String =
"
DROP TRIGGER IF EXISTS trg_TreeNodeData_SectionData_Insert;
DROP TRIGGER IF EXISTS trg_TreeNodeData_SectionData_Update;
DROP TRIGGER IF EXISTS trg_TreeNodeData_SectionData_Delete;

CREATE TRIGGER trg_TreeNodeData_SectionData_Insert
AFTER INSERT ON TreeNodeData
BEGIN
    DELETE FROM DossierSectionData
    WHERE NodeId=NEW.NodeId
      AND COALESCE(NEW.ImageIndex,-1) NOT IN (" & SectionClosedImageIndex.ToString(CultureInfo.InvariantCulture) & "," & SectionOpenImageIndex.ToString(CultureInfo.InvariantCulture) & ");

    INSERT INTO DossierSectionData (
        NodeId, BaseName, NameOverride, SectionNumber, EaesDocCode, EaesFolderName, RegionalCountryCode
    )
    SELECT TRIM(NEW.NodeId),
           " & BuildBaseNameExpression("NEW") & ",
           NULLIF(TRIM(COALESCE(NEW.SectionNameOverride,'')),''),
           NULLIF(TRIM(COALESCE(NEW.OtdNumber,'')),''),
           NULLIF(TRIM(COALESCE(NEW.EaesDocCode,'')),''),
           NULLIF(TRIM(COALESCE(NEW.EaesFolderName,'')),''),
           " & BuildRegionalCountryExpression("NEW") & "
    WHERE NEW.ImageIndex IN (" & SectionClosedImageIndex.ToString(CultureInfo.InvariantCulture) & "," & SectionOpenImageIndex.ToString(CultureInfo.InvariantCulture) & ")
      AND COALESCE(TRIM(NEW.NodeId),'')<>''
    ON CONFLICT(NodeId) DO UPDATE SET
        BaseName=excluded.BaseName,
        NameOverride=excluded.NameOverride,
        SectionNumber=excluded.SectionNumber,
        EaesDocCode=excluded.EaesDocCode,
        EaesFolderName=excluded.EaesFolderName,
        RegionalCountryCode=excluded.RegionalCountryCode;
END;

CREATE TRIGGER trg_TreeNodeData_SectionData_Update
AFTER UPDATE OF NodeId, ImageIndex, FileName, SectionNameOverride, OriginalSectionName,
                OtdNumber, EaesDocCode, EaesFolderName, MainNodeID, Attributes
ON TreeNodeData
BEGIN
    DELETE FROM DossierSectionData WHERE NodeId=OLD.NodeId AND OLD.NodeId IS NOT NEW.NodeId;
    DELETE FROM DossierSectionData
    WHERE NodeId=NEW.NodeId
      AND COALESCE(NEW.ImageIndex,-1) NOT IN (" & SectionClosedImageIndex.ToString(CultureInfo.InvariantCulture) & "," & SectionOpenImageIndex.ToString(CultureInfo.InvariantCulture) & ");

    INSERT INTO DossierSectionData (
        NodeId, BaseName, NameOverride, SectionNumber, EaesDocCode, EaesFolderName, RegionalCountryCode
    )
    SELECT TRIM(NEW.NodeId),
           " & BuildBaseNameExpression("NEW") & ",
           NULLIF(TRIM(COALESCE(NEW.SectionNameOverride,'')),''),
           NULLIF(TRIM(COALESCE(NEW.OtdNumber,'')),''),
           NULLIF(TRIM(COALESCE(NEW.EaesDocCode,'')),''),
           NULLIF(TRIM(COALESCE(NEW.EaesFolderName,'')),''),
           " & BuildRegionalCountryExpression("NEW") & "
    WHERE NEW.ImageIndex IN (" & SectionClosedImageIndex.ToString(CultureInfo.InvariantCulture) & "," & SectionOpenImageIndex.ToString(CultureInfo.InvariantCulture) & ")
      AND COALESCE(TRIM(NEW.NodeId),'')<>''
    ON CONFLICT(NodeId) DO UPDATE SET
        BaseName=excluded.BaseName,
        NameOverride=excluded.NameOverride,
        SectionNumber=excluded.SectionNumber,
        EaesDocCode=excluded.EaesDocCode,
        EaesFolderName=excluded.EaesFolderName,
        RegionalCountryCode=excluded.RegionalCountryCode;
END;

CREATE TRIGGER trg_TreeNodeData_SectionData_Delete
AFTER DELETE ON TreeNodeData
BEGIN
    DELETE FROM DossierSectionData WHERE NodeId=OLD.NodeId;
END;
"

    ''' <summary>
    ''' Returns True only when the table was absent before this call, because existence is tested
    ''' before CREATE TABLE IF NOT EXISTS runs. The table is created before the triggers and
    ''' backfill that write to it. All three commands use the caller's transaction, if one is given,
    ''' so they commit or roll back with it.
    ''' </summary>
    Public Shared Function EnsureSchemaAndBackfill(
        connection As SQLiteConnection,
        Optional transaction As SQLiteTransaction = Nothing) As Boolean

        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        Dim createdTable = Not TableExists(connection, TableName, transaction)

        Using command As New SQLiteCommand(CreateTableSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using

        Using command As New SQLiteCommand(CreateTriggersSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using

        Using command As New SQLiteCommand(BackfillSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using

        Return createdTable
    End Function

    Public Shared Sub Upsert(
        connection As SQLiteConnection,
        record As DossierSectionDataRecord,
        Optional transaction As SQLiteTransaction = Nothing)

        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))
        If String.IsNullOrWhiteSpace(record.NodeId) Then Throw New ArgumentException("NodeId is required.", NameOf(record))

        ' Schema setup runs on each call, so the triggers exist when the TreeNodeData update below
        ' fires them. EnsureSectionNode then throws unless the trimmed id names a node with
        ' ImageIndex 0 or 2.
        EnsureSchemaAndBackfill(connection, transaction)
        EnsureSectionNode(connection, record.NodeId, transaction)

        ' Example: for a top-level node with folder 'm1', code 'RC' sets Attributes to '', and the
        ' update trigger turns that empty Attributes back into 'RC'; code 'DE' sets Attributes to
        ' 'DE'. For any other folder, or a node with a MainNodeID, Attributes is left alone and
        ' the trigger stores RegionalCountryCode as NULL. BaseName goes into both FileName and
        ' OriginalSectionName, so the trigger derives the same BaseName.
        Using command As New SQLiteCommand(
"
INSERT INTO DossierSectionData (
    NodeId, BaseName, NameOverride, SectionNumber, EaesDocCode, EaesFolderName, RegionalCountryCode
) VALUES (
    @NodeId, @BaseName, @NameOverride, @SectionNumber, @EaesDocCode, @EaesFolderName, @RegionalCountryCode
)
ON CONFLICT(NodeId) DO UPDATE SET
    BaseName=excluded.BaseName,
    NameOverride=excluded.NameOverride,
    SectionNumber=excluded.SectionNumber,
    EaesDocCode=excluded.EaesDocCode,
    EaesFolderName=excluded.EaesFolderName,
    RegionalCountryCode=excluded.RegionalCountryCode;

UPDATE TreeNodeData
SET FileName=@BaseName,
    SectionNameOverride=@NameOverride,
    OriginalSectionName=@BaseName,
    OtdNumber=@SectionNumber,
    EaesDocCode=@EaesDocCode,
    EaesFolderName=@EaesFolderName,
    Attributes=CASE
        WHEN LOWER(TRIM(COALESCE(@EaesFolderName,'')))='m1' AND MainNodeID IS NULL
        THEN CASE WHEN UPPER(TRIM(COALESCE(@RegionalCountryCode,'')))='RC' THEN '' ELSE TRIM(COALESCE(@RegionalCountryCode,'')) END
        ELSE Attributes
    END
WHERE NodeId=@NodeId;
", connection, transaction)
            AddParameters(command, record)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Values are trimmed to match the TRIM calls in the trigger SQL. BaseName becomes an empty
    ''' string because its column is NOT NULL; the optional fields become DBNull when blank,
    ''' mirroring NULLIF in the triggers. The country code is upper-cased before the blank check.
    ''' </summary>
    Private Shared Sub AddParameters(
        command As SQLiteCommand,
        record As DossierSectionDataRecord)

        command.Parameters.AddWithValue("@NodeId", record.NodeId.Trim())
        command.Parameters.AddWithValue("@BaseName", Normalize(record.BaseName))
        command.Parameters.AddWithValue("@NameOverride", DbOptionalValue(record.NameOverride))
        command.Parameters.AddWithValue("@SectionNumber", DbOptionalValue(record.SectionNumber))
        command.Parameters.AddWithValue("@EaesDocCode", DbOptionalValue(record.EaesDocCode))
        command.Parameters.AddWithValue("@EaesFolderName", DbOptionalValue(record.EaesFolderName))
        command.Parameters.AddWithValue("@RegionalCountryCode", DbOptionalValue(NormalizeCountryCode(record.RegionalCountryCode)))
    End Sub

    ''' <summary>
    ''' Builds SQL for the base name of the aliased row: trimmed OriginalSectionName, else trimmed
    ''' FileName, else ''. Example: OriginalSectionName '  ' with FileName ' Intro ' gives 'Intro'.
    ''' </summary>
    Private Shared Function BuildBaseNameExpression(aliasName As String) As String
        Return "COALESCE(NULLIF(TRIM(COALESCE(" & aliasName & ".OriginalSectionName,'')),''), NULLIF(TRIM(COALESCE(" & aliasName & ".FileName,'')),''), '')"
    End Function

    ''' <summary>
    ''' Builds SQL that yields a country code only for a node whose trimmed folder is 'm1' in any
    ''' case and that has no MainNodeID, and NULL otherwise. Trimmed Attributes is upper-cased, and
    ''' blank Attributes yields 'RC'. Example: ' de ' gives 'DE', and '' gives 'RC'.
    ''' </summary>
    Private Shared Function BuildRegionalCountryExpression(aliasName As String) As String
        Return "CASE WHEN LOWER(TRIM(COALESCE(" & aliasName & ".EaesFolderName,'')))='m1' AND " & aliasName & ".MainNodeID IS NULL THEN UPPER(COALESCE(NULLIF(TRIM(COALESCE(" & aliasName & ".Attributes,'')),''),'RC')) ELSE NULL END"
    End Function

    Private Shared Function TableExists(
        connection As SQLiteConnection,
        tableName As String,
        transaction As SQLiteTransaction) As Boolean

        ' EXISTS yields 0 or 1, so the scalar converts directly to a flag.
        Using command As New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name=@Name);",
            connection,
            transaction)

            command.Parameters.AddWithValue("@Name", tableName)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    Private Shared Sub EnsureSectionNode(
        connection As SQLiteConnection,
        nodeId As String,
        transaction As SQLiteTransaction)

        Using command As New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM TreeNodeData WHERE NodeId=@NodeId AND ImageIndex IN (0,2));",
            connection,
            transaction)

            command.Parameters.AddWithValue("@NodeId", nodeId.Trim())
            If Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) = 0 Then
                Throw New ArgumentException("DossierSectionData can only be assigned to an existing section node.", NameOf(nodeId))
            End If
        End Using
    End Sub

    Private Shared Function Normalize(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    Private Shared Function NormalizeCountryCode(value As String) As String
        Return Normalize(value).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' The cast to Object lets If() return either DBNull or the string; an all-whitespace value
    ''' becomes NULL.
    ''' </summary>
    Private Shared Function DbOptionalValue(value As String) As Object
        Dim normalized = Normalize(value)
        Return If(normalized.Length = 0, CType(DBNull.Value, Object), normalized)
    End Function
End Class
