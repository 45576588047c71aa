' Keeps a project's descriptive and regulatory metadata as a single row (Id 1) in an SQLite table,
' and reads and archives an XML properties file that carries the same fields. EnsureSchema creates
' the table and adds the columns that older databases lack. Upsert calls EnsureSchema, then
' refuses any change to the five regulatory-profile values already stored, then writes every
' column in one INSERT ... ON CONFLICT statement. Read builds its SELECT from the columns actually
' present and substitutes literal defaults for absent ones, so it also works on old databases that
' ReadFromDatabaseFile opens read-only. The two small classes at the end are immutable carriers
' for post-save inputs and the resulting reload decision.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

''' <summary>
''' All members are Shared and the constructor is private, so the class is used only through its
''' static methods. Each database method takes the caller's connection and optional transaction and
''' passes them to every command it builds.
''' </summary>
Public NotInheritable Class ProjectMetadataStore

    ''' <summary>
    ''' Used only as the parameter in TableExists. Every SQL string here spells ProjectMetadata
    ''' literally, so changing this constant alone would make TableExists look for a different table
    ''' than the one the other statements create and query.
    ''' </summary>
    Public Const TableName As String = "ProjectMetadata"
    ''' <summary>
    ''' Upsert writes this value into every row, whatever the row held before. Read does not return
    ''' it.
    ''' </summary>
    Public Const MetadataSchemaVersion As Integer = 3
    ''' <summary>
    ''' Name of the XML file that ArchiveLegacyProjectProperties looks for directly inside a project
    ''' folder.
    ''' </summary>
    Public Const LegacyPropertiesFileName As String = "projectproperties.xml"
    ''' <summary>
    ''' First-choice name for the archived copy. When this name is taken, a timestamped variant is
    ''' used instead.
    ''' </summary>
    Public Const ArchivedLegacyPropertiesFileName As String = "old_projectproperties.xml"
    ''' <summary>
    ''' Default subfolder of the target project folder that receives archived XML files. It is
    ''' created on demand.
    ''' </summary>
    Public Const ProjectSystemFolderName As String = "PRSYS"

    ''' <summary>
    ''' The CHECK on Id limits the table to one row, and Upsert always writes Id 1. IF NOT EXISTS
    ''' leaves an existing table untouched, so columns missing from older databases are added
    ''' afterwards by EnsureTextColumn, not by this statement. The 'eaeu-r022' default also appears
    ''' in EnsureSchema and BuildSelectSql, and the three should agree.
    ''' </summary>
    Public Const CreateTableSql As String = "
CREATE TABLE IF NOT EXISTS ProjectMetadata (
    Id INTEGER NOT NULL PRIMARY KEY CHECK (Id = 1),
    ProjectGuid TEXT NOT NULL DEFAULT '',
    DossierStandard TEXT NOT NULL DEFAULT 'eaeu-r022',
    StandardVersion TEXT NOT NULL DEFAULT '',
    Region TEXT NOT NULL DEFAULT '',
    RegionalModuleVersion TEXT NOT NULL DEFAULT '',
    RegulatoryProfileVersion TEXT NOT NULL DEFAULT '',
    CreateDate TEXT NOT NULL DEFAULT '',
    RegistrationKindCode TEXT NOT NULL DEFAULT '',
    SaveType TEXT NOT NULL DEFAULT '',
    TemplateVersion TEXT NOT NULL DEFAULT '',
    MedicineTypeNx INTEGER NOT NULL DEFAULT 0,
    ProductName TEXT NOT NULL DEFAULT '',
    InternationalNonproprietaryName TEXT NOT NULL DEFAULT '',
    Dosage TEXT NOT NULL DEFAULT '',
    DosageForm TEXT NOT NULL DEFAULT '',
    MarketingAuthorizationHolder TEXT NOT NULL DEFAULT '',
    LastRequestGuid TEXT NOT NULL DEFAULT '',
    RcCountryCode2 TEXT NOT NULL DEFAULT '',
    MetadataSchemaVersion INTEGER NOT NULL DEFAULT 1,
    UpdatedAtUtc TEXT NOT NULL DEFAULT ''
);"

    ''' <summary>
    ''' Inserts row 1, or, if that row exists, overwrites every column with the proposed values. A
    ''' call therefore replaces the whole row rather than merging, and a field left empty in the
    ''' record becomes empty in the table.
    ''' </summary>
    Private Const UpsertSql As String = "
INSERT INTO ProjectMetadata (
    Id, ProjectGuid, DossierStandard, StandardVersion, Region,
    RegionalModuleVersion, RegulatoryProfileVersion,
    CreateDate, RegistrationKindCode, SaveType, TemplateVersion,
    MedicineTypeNx, ProductName, InternationalNonproprietaryName, Dosage, DosageForm,
    MarketingAuthorizationHolder, LastRequestGuid, RcCountryCode2,
    MetadataSchemaVersion, UpdatedAtUtc
) VALUES (
    1, @ProjectGuid, @DossierStandard, @StandardVersion, @Region,
    @RegionalModuleVersion, @RegulatoryProfileVersion,
    @CreateDate, @RegistrationKindCode, @SaveType, @TemplateVersion,
    @MedicineTypeNx, @ProductName, @InternationalNonproprietaryName, @Dosage, @DosageForm,
    @MarketingAuthorizationHolder, @LastRequestGuid, @RcCountryCode2,
    @MetadataSchemaVersion, @UpdatedAtUtc
)
ON CONFLICT(Id) DO UPDATE SET
    ProjectGuid = excluded.ProjectGuid,
    DossierStandard = excluded.DossierStandard,
    StandardVersion = excluded.StandardVersion,
    Region = excluded.Region,
    RegionalModuleVersion = excluded.RegionalModuleVersion,
    RegulatoryProfileVersion = excluded.RegulatoryProfileVersion,
    CreateDate = excluded.CreateDate,
    RegistrationKindCode = excluded.RegistrationKindCode,
    SaveType = excluded.SaveType,
    TemplateVersion = excluded.TemplateVersion,
    MedicineTypeNx = excluded.MedicineTypeNx,
    ProductName = excluded.ProductName,
    InternationalNonproprietaryName = excluded.InternationalNonproprietaryName,
    Dosage = excluded.Dosage,
    DosageForm = excluded.DosageForm,
    MarketingAuthorizationHolder = excluded.MarketingAuthorizationHolder,
    LastRequestGuid = excluded.LastRequestGuid,
    RcCountryCode2 = excluded.RcCountryCode2,
    MetadataSchemaVersion = excluded.MetadataSchemaVersion,
    UpdatedAtUtc = excluded.UpdatedAtUtc;"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True when the table was created or at least one column was added, and False when the
    ''' schema was already complete. The existence check runs before CREATE because the table always
    ''' exists afterwards. Only the nine listed columns are back-filled; every other column must
    ''' already exist. A second run finds every column and returns False.
    ''' </summary>
    Public Shared Function EnsureSchema(connection As SQLiteConnection,
                                        Optional transaction As SQLiteTransaction = Nothing) As Boolean
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        Dim schemaChanged As Boolean = Not TableExists(connection, transaction)
        Using command As New SQLiteCommand(CreateTableSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using

        ' The EnsureTextColumn call must stay on the left of OrElse. With schemaChanged first,
        ' short-circuiting would skip adding the column once any earlier step returned True.
        schemaChanged = EnsureTextColumn(connection, transaction, "InternationalNonproprietaryName") OrElse schemaChanged
        schemaChanged = EnsureTextColumn(connection, transaction, "Dosage") OrElse schemaChanged
        schemaChanged = EnsureTextColumn(connection, transaction, "DosageForm") OrElse schemaChanged
        schemaChanged = EnsureTextColumn(connection, transaction, "MarketingAuthorizationHolder") OrElse schemaChanged
        ' DossierStandard gets the same non-empty default as in CreateTableSql, so rows in an
        ' upgraded table read as 'eaeu-r022' rather than empty.
        schemaChanged = EnsureTextColumn(connection, transaction, "DossierStandard", "eaeu-r022") OrElse schemaChanged
        schemaChanged = EnsureTextColumn(connection, transaction, "StandardVersion") OrElse schemaChanged
        schemaChanged = EnsureTextColumn(connection, transaction, "Region") OrElse schemaChanged
        schemaChanged = EnsureTextColumn(connection, transaction, "RegionalModuleVersion") OrElse schemaChanged
        schemaChanged = EnsureTextColumn(connection, transaction, "RegulatoryProfileVersion") OrElse schemaChanged

        Return schemaChanged
    End Function

    ''' <summary>
    ''' Checks the table first because selecting from a missing table raises an error. An absent
    ''' table therefore gives False, not an exception.
    ''' </summary>
    Public Shared Function HasMetadata(connection As SQLiteConnection,
                                       Optional transaction As SQLiteTransaction = Nothing) As Boolean
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        If Not TableExists(connection, transaction) Then Return False

        Using command As New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM ProjectMetadata WHERE Id = 1);",
            connection,
            transaction)
            ' EXISTS yields 1 or 0, which is converted to Int32 and compared with zero.
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when the table or the row is absent. The SELECT is built on each call from
    ''' the columns that exist, so older tables are read without being altered, which matters on a
    ''' read-only connection. Regulatory fields pass through the same ProjectRegulatoryProfile
    ''' normalizers that Upsert uses, so they compare cleanly in
    ''' EnsureRegulatoryIdentityIsUnchanged.
    ''' </summary>
    Public Shared Function Read(connection As SQLiteConnection,
                                Optional transaction As SQLiteTransaction = Nothing) As ProjectMetadataRecord
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        If Not HasMetadata(connection, transaction) Then Return Nothing

        Using command As New SQLiteCommand(BuildSelectSql(connection, transaction), connection, transaction)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing

                ' An empty or unparsable CreateDate becomes Date.MinValue. This mirrors
                ' FormatDate, which stores MinValue as '', so '' reads back as MinValue.
                ' RoundtripKind keeps the Kind carried by the 'O' format, so a stored value ending
                ' in Z comes back as a UTC date.
                Dim createDate As Date
                If Not Date.TryParse(
                    Convert.ToString(reader("CreateDate"), CultureInfo.InvariantCulture),
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.RoundtripKind,
                    createDate) Then
                    createDate = Date.MinValue
                End If

                ' ProjectGuid and the descriptive fields are returned exactly as stored, without
                ' trimming. Values written by Upsert are already trimmed, except ProductName.
                Return New ProjectMetadataRecord With {
                    .ProjectGuid = Convert.ToString(reader("ProjectGuid"), CultureInfo.InvariantCulture),
                    .DossierStandard = ProjectRegulatoryProfile.NormalizeDossierStandard(Convert.ToString(reader("DossierStandard"), CultureInfo.InvariantCulture)),
                    .StandardVersion = ProjectRegulatoryProfile.NormalizeVersion(Convert.ToString(reader("StandardVersion"), CultureInfo.InvariantCulture)),
                    .Region = ProjectRegulatoryProfile.NormalizeIdentifier(Convert.ToString(reader("Region"), CultureInfo.InvariantCulture)),
                    .RegionalModuleVersion = ProjectRegulatoryProfile.NormalizeVersion(Convert.ToString(reader("RegionalModuleVersion"), CultureInfo.InvariantCulture)),
                    .RegulatoryProfileVersion = ProjectRegulatoryProfile.NormalizeVersion(Convert.ToString(reader("RegulatoryProfileVersion"), CultureInfo.InvariantCulture)),
                    .CreateDate = createDate,
                    .RegistrationKindCode = Convert.ToString(reader("RegistrationKindCode"), CultureInfo.InvariantCulture),
                    .SaveType = Convert.ToString(reader("SaveType"), CultureInfo.InvariantCulture),
                    .TemplateVersion = Convert.ToString(reader("TemplateVersion"), CultureInfo.InvariantCulture),
                    .MedicineTypeNx = Convert.ToInt32(reader("MedicineTypeNx"), CultureInfo.InvariantCulture),
                    .ProductName = Convert.ToString(reader("ProductName"), CultureInfo.InvariantCulture),
                    .InternationalNonproprietaryName = Convert.ToString(reader("InternationalNonproprietaryName"), CultureInfo.InvariantCulture),
                    .Dosage = Convert.ToString(reader("Dosage"), CultureInfo.InvariantCulture),
                    .DosageForm = Convert.ToString(reader("DosageForm"), CultureInfo.InvariantCulture),
                    .MarketingAuthorizationHolder = Convert.ToString(reader("MarketingAuthorizationHolder"), CultureInfo.InvariantCulture),
                    .LastRequestGuid = Convert.ToString(reader("LastRequestGuid"), CultureInfo.InvariantCulture),
                    .RcCountryCode2 = Convert.ToString(reader("RcCountryCode2"), CultureInfo.InvariantCulture)
                }
            End Using
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' The order matters. EnsureSchema runs first so that every column named in UpsertSql exists.
    ''' The identity check runs next; it reads the current row and throws before anything is written
    ''' if a regulatory value would change.
    ''' </summary>
    Public Shared Sub Upsert(connection As SQLiteConnection,
                             metadata As ProjectMetadataRecord,
                             Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If metadata Is Nothing Then Throw New ArgumentNullException(NameOf(metadata))

        EnsureSchema(connection, transaction)
        EnsureRegulatoryIdentityIsUnchanged(connection, metadata, transaction)

        Using command As New SQLiteCommand(UpsertSql, connection, transaction)
            ' Each text value maps null to empty and is trimmed, because every column is NOT NULL.
            ' The regulatory values are normalized by ProjectRegulatoryProfile so that they match
            ' what Read returns.
            command.Parameters.AddWithValue("@ProjectGuid", Normalize(metadata.ProjectGuid))
            command.Parameters.AddWithValue("@DossierStandard", ProjectRegulatoryProfile.NormalizeDossierStandard(metadata.DossierStandard))
            command.Parameters.AddWithValue("@StandardVersion", ProjectRegulatoryProfile.NormalizeVersion(metadata.StandardVersion))
            command.Parameters.AddWithValue("@Region", ProjectRegulatoryProfile.NormalizeIdentifier(metadata.Region))
            command.Parameters.AddWithValue("@RegionalModuleVersion", ProjectRegulatoryProfile.NormalizeVersion(metadata.RegionalModuleVersion))
            command.Parameters.AddWithValue("@RegulatoryProfileVersion", ProjectRegulatoryProfile.NormalizeVersion(metadata.RegulatoryProfileVersion))
            ' Date.MinValue is stored as an empty string; any other date is stored in the
            ' round-trip 'O' format.
            command.Parameters.AddWithValue("@CreateDate", FormatDate(metadata.CreateDate))
            command.Parameters.AddWithValue("@RegistrationKindCode", Normalize(metadata.RegistrationKindCode))
            command.Parameters.AddWithValue("@SaveType", Normalize(metadata.SaveType))
            command.Parameters.AddWithValue("@TemplateVersion", Normalize(metadata.TemplateVersion))
            command.Parameters.AddWithValue("@MedicineTypeNx", metadata.MedicineTypeNx)
            ' ProductName is the only text field passed without Trim, so its leading and trailing
            ' spaces are kept.
            command.Parameters.AddWithValue("@ProductName", If(metadata.ProductName, String.Empty))
            command.Parameters.AddWithValue("@InternationalNonproprietaryName", Normalize(metadata.InternationalNonproprietaryName))
            command.Parameters.AddWithValue("@Dosage", Normalize(metadata.Dosage))
            command.Parameters.AddWithValue("@DosageForm", Normalize(metadata.DosageForm))
            command.Parameters.AddWithValue("@MarketingAuthorizationHolder", Normalize(metadata.MarketingAuthorizationHolder))
            command.Parameters.AddWithValue("@LastRequestGuid", Normalize(metadata.LastRequestGuid))
            ' The country code is trimmed and then upper-cased with the invariant culture, so ' ab
            ' ' is stored as 'AB'.
            command.Parameters.AddWithValue("@RcCountryCode2", Normalize(metadata.RcCountryCode2).ToUpperInvariant())
            ' Always the current constant, so any write stamps the row with this code's schema
            ' version.
            command.Parameters.AddWithValue("@MetadataSchemaVersion", MetadataSchemaVersion)
            ' The timestamp is taken at write time, in UTC, in the round-trip format.
            command.Parameters.AddWithValue("@UpdatedAtUtc", Date.UtcNow.ToString("O", CultureInfo.InvariantCulture))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Only unwraps DatabasePath. A null context throws, whereas a bad path yields Nothing.
    ''' </summary>
    Public Shared Function ReadFromDatabaseFile(context As ProjectContext) As ProjectMetadataRecord
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        Return ReadFromDatabaseFile(context.DatabasePath)
    End Function

    ''' <summary>
    ''' Opens the file read-only on its own connection, so EnsureSchema never runs and older schemas
    ''' are read through BuildSelectSql's fallbacks. Any failure gives Nothing, including a file
    ''' that is not a database or that lacks a directly selected column. Callers therefore cannot
    ''' tell a missing row from an unreadable file.
    ''' </summary>
    Public Shared Function ReadFromDatabaseFile(dbPath As String) As ProjectMetadataRecord
        If String.IsNullOrWhiteSpace(dbPath) OrElse Not File.Exists(dbPath) Then Return Nothing

        Try
            Dim openPath As String = dbPath
            ' A path that begins with two backslashes gets two more in front, so \\host\share\p.db
            ' is passed on as \\\\host\share\p.db.
            If openPath.StartsWith("\\") Then openPath = "\\" & openPath
            ' The builder sets only DataSource. The version and read-only options are appended to
            ' its output as raw text.
            Dim connectionString As String = (New SQLiteConnectionStringBuilder With {.DataSource = openPath}).ToString() & ";Version=3;Read Only=True;"

            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                Return Read(connection)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only when the whole row could be read. It shares ReadFromDatabaseFile's catch-all, so
    ''' an unreadable file gives False.
    ''' </summary>
    Public Shared Function DatabaseFileHasMetadata(dbPath As String) As Boolean
        Return ReadFromDatabaseFile(dbPath) IsNot Nothing
    End Function

    ''' <summary>
    ''' Expects an already decoded XML stream with a Properties root. Element names are matched
    ''' case-sensitively, and each missing element yields an empty string. The regulatory-profile
    ''' fields are not set here, so they keep the record's own initial values. A missing or
    ''' malformed CreateDate throws FormatException instead of defaulting.
    ''' </summary>
    Public Shared Function ReadLegacyXml(decodedXmlStream As Stream) As ProjectMetadataRecord
        If decodedXmlStream Is Nothing Then Throw New ArgumentNullException(NameOf(decodedXmlStream))

        Dim document As XDocument = XDocument.Load(decodedXmlStream)
        Dim root As XElement = document.Element("Properties")
        If root Is Nothing Then
            Throw New InvalidDataException("The legacy project properties file has no Properties root element.")
        End If

        ' Slashes are turned into dots before the exact parse, so values written as yyyy/MM/dd
        ' HH:mm:ss and as yyyy.MM.dd HH:mm:ss both match the one pattern. An absent element
        ' becomes '', which ParseExact rejects. The parsed date has Kind Unspecified.
        Dim rawCreateDate As String = If(root.Element("CreateDate")?.Value, String.Empty).Replace("/", ".", StringComparison.Ordinal)
        Dim createDate As DateTime = DateTime.ParseExact(
            rawCreateDate,
            "yyyy.MM.dd HH:mm:ss",
            CultureInfo.InvariantCulture)

        ' The TryParse result is ignored, so a missing or non-numeric value leaves medicineTypeNx
        ' at 0.
        Dim medicineTypeNx As Integer
        Integer.TryParse(
            root.Element("MedicineTypeNx")?.Value,
            NumberStyles.Integer,
            CultureInfo.InvariantCulture,
            medicineTypeNx)

        ' Element names must match exactly as written, including GUID for ProjectGuid,
        ' LastRequestguid and RCCountryCode2. Values are taken untrimmed, and Upsert does the
        ' trimming.
        Return New ProjectMetadataRecord With {
            .ProjectGuid = If(root.Element("GUID")?.Value, String.Empty),
            .CreateDate = createDate,
            .RegistrationKindCode = If(root.Element("RegistrationKindCode")?.Value, String.Empty),
            .SaveType = If(root.Element("SaveType")?.Value, String.Empty),
            .TemplateVersion = If(root.Element("TemplateVersion")?.Value, String.Empty),
            .MedicineTypeNx = medicineTypeNx,
            .ProductName = If(root.Element("ProductName")?.Value, String.Empty),
            .InternationalNonproprietaryName = If(root.Element("InternationalNonproprietaryName")?.Value, String.Empty),
            .Dosage = If(root.Element("Dosage")?.Value, String.Empty),
            .DosageForm = If(root.Element("DosageForm")?.Value, String.Empty),
            .MarketingAuthorizationHolder = If(root.Element("MarketingAuthorizationHolder")?.Value, String.Empty),
            .LastRequestGuid = If(root.Element("LastRequestguid")?.Value, String.Empty),
            .RcCountryCode2 = If(root.Element("RCCountryCode2")?.Value, String.Empty)
        }
    End Function

    ''' <summary>
    ''' Covers the case where the XML file sits in the project folder itself. Source and target
    ''' directories are then equal, so the file is moved, not copied.
    ''' </summary>
    Public Shared Function ArchiveLegacyProjectProperties(projectFolder As String,
                                                          Optional serviceFolderName As String = ProjectSystemFolderName) As String
        If String.IsNullOrWhiteSpace(projectFolder) Then Throw New ArgumentException("Project folder is required.", NameOf(projectFolder))

        Return ArchiveLegacyProjectPropertiesFile(
            Path.Combine(projectFolder, LegacyPropertiesFileName),
            projectFolder,
            serviceFolderName)
    End Function

    ''' <summary>
    ''' Returns the path of the archived file, or an empty string when there is no source file. The
    ''' target folder is validated before the source is checked, so a blank target throws even when
    ''' there is nothing to archive.
    ''' </summary>
    Public Shared Function ArchiveLegacyProjectPropertiesFile(sourcePath As String,
                                                             targetProjectFolder As String,
                                                             Optional serviceFolderName As String = ProjectSystemFolderName) As String
        If String.IsNullOrWhiteSpace(targetProjectFolder) Then Throw New ArgumentException("Target project folder is required.", NameOf(targetProjectFolder))
        If String.IsNullOrWhiteSpace(sourcePath) OrElse Not File.Exists(sourcePath) Then Return String.Empty

        Dim serviceFolder As String = Path.Combine(targetProjectFolder, serviceFolderName)
        Directory.CreateDirectory(serviceFolder)
        Dim archivedPath As String = Path.Combine(serviceFolder, ArchivedLegacyPropertiesFileName)

        ' When the plain archive name is taken, a millisecond timestamp is added, and then _1, _2
        ' and so on until a free name is found. For example, old_projectproperties_<stamp>.xml is
        ' tried first, then old_projectproperties_<stamp>_1.xml. Move and Copy below do not
        ' overwrite, so a name taken after this check makes them throw.
        If File.Exists(archivedPath) Then
            Dim stamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture)
            archivedPath = Path.Combine(serviceFolder, "old_projectproperties_" & stamp & ".xml")
            Dim index As Integer = 1
            While File.Exists(archivedPath)
                archivedPath = Path.Combine(serviceFolder, "old_projectproperties_" & stamp & "_" & index.ToString(CultureInfo.InvariantCulture) & ".xml")
                index += 1
            End While
        End If

        ' Both directories are made absolute and stripped of trailing separators before the
        ' case-insensitive comparison, so C:\p\ and C:\P match. In the same folder, the XML is
        ' moved away and no copy stays beside the project. In a different folder, the file is
        ' copied and the source is left intact.
        Dim sourceDir As String = Path.GetFullPath(Path.GetDirectoryName(sourcePath)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim targetDir As String = Path.GetFullPath(targetProjectFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If String.Equals(sourceDir, targetDir, StringComparison.OrdinalIgnoreCase) Then
            File.Move(sourcePath, archivedPath)
        Else
            File.Copy(sourcePath, archivedPath, False)
        End If
        Return archivedPath
    End Function

    ''' <summary>
    ''' Looks the table up in sqlite_master, passing the name as a parameter rather than
    ''' concatenating it.
    ''' </summary>
    Private Shared Function TableExists(connection As SQLiteConnection,
                                        transaction As SQLiteTransaction) As Boolean
        Using command As New SQLiteCommand(
            "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name=@Name);",
            connection,
            transaction)
            command.Parameters.AddWithValue("@Name", TableName)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    Private Shared Function BuildSelectSql(connection As SQLiteConnection,
                                           transaction As SQLiteTransaction) As String
        Return "
SELECT ProjectGuid, CreateDate, RegistrationKindCode, SaveType, TemplateVersion,
       MedicineTypeNx, ProductName, " & SelectTextColumn(connection, transaction, "DossierStandard", "eaeu-r022") & ", " &
       SelectTextColumn(connection, transaction, "StandardVersion") & ", " &
       SelectTextColumn(connection, transaction, "Region") & ", " &
       SelectTextColumn(connection, transaction, "RegionalModuleVersion") & ", " &
       SelectTextColumn(connection, transaction, "RegulatoryProfileVersion") & ", " &
       SelectTextColumn(connection, transaction, "InternationalNonproprietaryName") & ", " &
       SelectTextColumn(connection, transaction, "Dosage") & ", " &
       SelectTextColumn(connection, transaction, "DosageForm") & ", " &
       SelectTextColumn(connection, transaction, "MarketingAuthorizationHolder") & ", LastRequestGuid, RcCountryCode2
FROM ProjectMetadata
WHERE Id = 1;"
    End Function

    ''' <summary>
    ''' Returns either the bare column name or a quoted literal aliased to that name. For example, a
    ''' missing DossierStandard becomes 'eaeu-r022' AS DossierStandard. Single quotes in the default
    ''' are doubled to keep the literal valid. The column name is inserted as given, and every
    ''' caller passes a fixed name.
    ''' </summary>
    Private Shared Function SelectTextColumn(connection As SQLiteConnection,
                                             transaction As SQLiteTransaction,
                                             columnName As String,
                                             Optional defaultValue As String = "") As String
        If ColumnExists(connection, transaction, columnName) Then
            Return columnName
        End If

        Return "'" & (If(defaultValue, String.Empty)).Replace("'", "''") & "' AS " & columnName
    End Function

    ''' <summary>
    ''' Returns True only when it actually added the column. SQLite accepts ADD COLUMN with NOT NULL
    ''' only when a non-null default is given, so a default is always supplied (empty unless
    ''' specified), and existing rows take that default.
    ''' </summary>
    Private Shared Function EnsureTextColumn(connection As SQLiteConnection,
                                             transaction As SQLiteTransaction,
                                             columnName As String,
                                             Optional defaultValue As String = "") As Boolean
        If ColumnExists(connection, transaction, columnName) Then Return False

        Dim escapedDefault As String = (If(defaultValue, String.Empty)).Replace("'", "''")
        Using command As New SQLiteCommand(
            "ALTER TABLE ProjectMetadata ADD COLUMN " & columnName & " TEXT NOT NULL DEFAULT '" & escapedDefault & "';",
            connection,
            transaction)
            command.ExecuteNonQuery()
        End Using
        Return True
    End Function

    Private Shared Function ColumnExists(connection As SQLiteConnection,
                                         transaction As SQLiteTransaction,
                                         columnName As String) As Boolean
        Using command As New SQLiteCommand("PRAGMA table_info(ProjectMetadata);", connection, transaction)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    If String.Equals(Convert.ToString(reader("name"), CultureInfo.InvariantCulture), columnName, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                End While
            End Using
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Skips the check when no row exists yet, so the first Upsert may set any profile. After that,
    ''' the five incoming regulatory values, normalized the same way Read normalizes the stored
    ''' ones, must match ordinally. Any mismatch throws before UpsertSql runs, and the stored row is
    ''' left unchanged.
    ''' </summary>
    Private Shared Sub EnsureRegulatoryIdentityIsUnchanged(connection As SQLiteConnection,
                                                           metadata As ProjectMetadataRecord,
                                                           transaction As SQLiteTransaction)
        If Not HasMetadata(connection, transaction) Then Return

        Dim current As ProjectMetadataRecord = Read(connection, transaction)
        If current Is Nothing Then Return

        Dim dossierStandard As String = ProjectRegulatoryProfile.NormalizeDossierStandard(metadata.DossierStandard)
        Dim standardVersion As String = ProjectRegulatoryProfile.NormalizeVersion(metadata.StandardVersion)
        Dim region As String = ProjectRegulatoryProfile.NormalizeIdentifier(metadata.Region)
        Dim regionalModuleVersion As String = ProjectRegulatoryProfile.NormalizeVersion(metadata.RegionalModuleVersion)
        Dim regulatoryProfileVersion As String = ProjectRegulatoryProfile.NormalizeVersion(metadata.RegulatoryProfileVersion)

        If Not String.Equals(current.DossierStandard, dossierStandard, StringComparison.Ordinal) OrElse
           Not String.Equals(current.StandardVersion, standardVersion, StringComparison.Ordinal) OrElse
           Not String.Equals(current.Region, region, StringComparison.Ordinal) OrElse
           Not String.Equals(current.RegionalModuleVersion, regionalModuleVersion, StringComparison.Ordinal) OrElse
           Not String.Equals(current.RegulatoryProfileVersion, regulatoryProfileVersion, StringComparison.Ordinal) Then
            Throw New InvalidOperationException("The project regulatory profile is immutable after project creation.")
        End If
    End Sub

    ''' <summary>
    ''' Null becomes empty, then leading and trailing whitespace is removed, so '  x ' is stored as
    ''' 'x'.
    ''' </summary>
    Private Shared Function Normalize(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' MinValue means no date and is stored as an empty string. Read turns '' back into MinValue.
    ''' </summary>
    Private Shared Function FormatDate(value As DateTime) As String
        If value = DateTime.MinValue Then Return String.Empty
        Return value.ToString("O", CultureInfo.InvariantCulture)
    End Function

End Class

''' <summary>
''' Immutable set of flags and folders describing a finished save. The constructor maps null folder
''' strings to empty, so those properties are never Nothing.
''' </summary>
Public NotInheritable Class ProjectPostSavePlanRequest
    Public Sub New(forceFullReload As Boolean,
                   targetProjectFolder As String,
                   originalProjectFolder As String,
                   restoringBackupVersion As Boolean,
                   partialSaveOrCut As Boolean,
                   legacyProject As Boolean,
                   temporaryProjectDatabaseMoved As Boolean,
                   protectedSequenceSaved As Boolean,
                   adminMode As Boolean)
        Me.ForceFullReload = forceFullReload
        Me.TargetProjectFolder = If(targetProjectFolder, String.Empty)
        Me.OriginalProjectFolder = If(originalProjectFolder, String.Empty)
        Me.RestoringBackupVersion = restoringBackupVersion
        Me.PartialSaveOrCut = partialSaveOrCut
        Me.LegacyProject = legacyProject
        Me.TemporaryProjectDatabaseMoved = temporaryProjectDatabaseMoved
        Me.ProtectedSequenceSaved = protectedSequenceSaved
        Me.AdminMode = adminMode
    End Sub

    Public ReadOnly Property ForceFullReload As Boolean
    Public ReadOnly Property TargetProjectFolder As String
    Public ReadOnly Property OriginalProjectFolder As String
    Public ReadOnly Property RestoringBackupVersion As Boolean
    Public ReadOnly Property PartialSaveOrCut As Boolean
    Public ReadOnly Property LegacyProject As Boolean
    Public ReadOnly Property TemporaryProjectDatabaseMoved As Boolean
    Public ReadOnly Property ProtectedSequenceSaved As Boolean
    Public ReadOnly Property AdminMode As Boolean
End Class

''' <summary>
''' Result of post-save planning: whether to run a full reload, and a reason string that is never
''' Nothing because null is replaced by empty.
''' </summary>
Public NotInheritable Class ProjectPostSavePlan
    Public Sub New(runFullReload As Boolean, reason As String)
        Me.RunFullReload = runFullReload
        Me.Reason = If(reason, String.Empty)
    End Sub

    Public ReadOnly Property RunFullReload As Boolean
    Public ReadOnly Property Reason As String
End Class
