' Stores one imported eCTD dossier analysis in a project's SQLite database and reads it back as a
' snapshot. EnsureSchema creates the six eCTD tables and two indexes only where they are absent,
' and adds the WorkspaceRelativePath column if it is missing. SaveImport calls EnsureSchema,
' empties every eCTD table, then writes the single application row, sequences, leaves, lifecycle
' links, findings and source-file manifest from an EctdAnalysisResult. ReadProject opens the
' project database read-only, confirms the project is eCTD, and loads the application row plus
' sequences, leaves and findings through the private Read helpers. Paths are stored relative to
' the stored-source root with forward slashes, and a Boolean? is stored as NULL, 0 or 1.
Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Text.Json

Namespace Ectd

    ''' <summary>
    ''' Has only shared members and keeps no state between calls except the JSON options, so every
    ''' operation depends wholly on the connection or folder passed in.
    ''' </summary>
    Public NotInheritable Class EctdProjectStore

        ''' <summary>
        ''' These values match the table names written literally in the SQL below, so a rename has
        ''' to change both places.
        ''' </summary>
        Public Const ApplicationTableName As String = "EctdApplications"
        Public Const SequenceTableName As String = "EctdSequences"
        Public Const LeafTableName As String = "EctdLeaves"
        Public Const LifecycleLinkTableName As String = "EctdLifecycleLinks"
        Public Const FindingTableName As String = "EctdValidationFindings"
        Public Const SourceFileTableName As String = "EctdSourceFiles"

        ''' <summary>
        ''' Compact JSON for the EnvelopeJson and AttributesJson columns, so each stored value is a
        ''' single line.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
            .WriteIndented = False
        }

        ''' <summary>
        ''' Private so the type cannot be instantiated; callers use the shared methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Can be called repeatedly, because every CREATE uses IF NOT EXISTS and the column
        ''' migration checks before altering. Any transaction passed in is given to each command, so
        ''' the DDL runs inside the caller's transaction.
        ''' </summary>
        Public Shared Sub EnsureSchema(connection As SQLiteConnection,
                                       Optional transaction As SQLiteTransaction = Nothing)
            If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

            ' CHECK (Id = 1) allows at most one row, so a database describes one application;
            ' SaveImport always inserts Id 1 and ReadProject reads it back by that Id.
            Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdApplications (
    Id INTEGER NOT NULL PRIMARY KEY CHECK (Id = 1),
    ImportId TEXT NOT NULL,
    ImportedAtUtc TEXT NOT NULL,
    SourceOriginalPath TEXT NOT NULL DEFAULT '',
    SourceStoredRelativePath TEXT NOT NULL,
    SourceLayout TEXT NOT NULL,
    SourceFileCount INTEGER NOT NULL DEFAULT 0,
    SourceTotalBytes INTEGER NOT NULL DEFAULT 0
);")

            ' SequenceNumber is the text key that leaves reference. EnvelopeJson keeps the
            ' serialized envelope Values beside the separate envelope columns, and it defaults to
            ' an empty JSON array.
            Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdSequences (
    SequenceNumber TEXT NOT NULL PRIMARY KEY,
    SourceRootRelativePath TEXT NOT NULL,
    IndexXmlRelativePath TEXT NOT NULL,
    IchDtdVersion TEXT NOT NULL DEFAULT '',
    IchDtdSystemId TEXT NOT NULL DEFAULT '',
    RegionalXmlRelativePath TEXT NOT NULL DEFAULT '',
    RegionalDtdVersion TEXT NOT NULL DEFAULT '',
    RegionalDtdSystemId TEXT NOT NULL DEFAULT '',
    RegionalNamespaceUri TEXT NOT NULL DEFAULT '',
    SubmissionType TEXT NOT NULL DEFAULT '',
    SubmissionMode TEXT NOT NULL DEFAULT '',
    SubmissionUnitType TEXT NOT NULL DEFAULT '',
    AgencyCode TEXT NOT NULL DEFAULT '',
    ProcedureType TEXT NOT NULL DEFAULT '',
    RelatedSequenceNumber TEXT NOT NULL DEFAULT '',
    SubmissionDescription TEXT NOT NULL DEFAULT '',
    EnvelopeJson TEXT NOT NULL DEFAULT '[]'
);")

            ' A leaf is keyed by its XML virtual path plus LeafId, so the same LeafId can occur in
            ' different XML files. DocumentExists and ChecksumMatches accept NULL so that a
            ' Boolean? without a value keeps that state when stored.
            Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdLeaves (
    SourceXmlVirtualPath TEXT NOT NULL,
    LeafId TEXT NOT NULL,
    SequenceNumber TEXT NOT NULL,
    Source TEXT NOT NULL,
    SourceXmlRelativePath TEXT NOT NULL,
    XmlElementPath TEXT NOT NULL DEFAULT '',
    Operation TEXT NOT NULL,
    OperationRaw TEXT NOT NULL DEFAULT '',
    ModifiedFile TEXT NOT NULL DEFAULT '',
    Href TEXT NOT NULL DEFAULT '',
    Title TEXT NOT NULL DEFAULT '',
    Checksum TEXT NOT NULL DEFAULT '',
    ChecksumType TEXT NOT NULL DEFAULT '',
    DocumentRelativePath TEXT NOT NULL DEFAULT '',
    DocumentExists INTEGER NULL,
    ChecksumMatches INTEGER NULL,
    IsCurrent INTEGER NOT NULL DEFAULT 0,
    IsRegionalBackboneReference INTEGER NOT NULL DEFAULT 0,
    AttributesJson TEXT NOT NULL DEFAULT '[]',
    PRIMARY KEY (SourceXmlVirtualPath, LeafId),
    FOREIGN KEY (SequenceNumber) REFERENCES EctdSequences(SequenceNumber)
);")

            ' Because the link shares the leaf's primary key, a leaf has at most one link. Only
            ' the source side is a foreign key, so a target can name a leaf that is not stored;
            ' IsResolved records whether it was found.
            Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdLifecycleLinks (
    SourceXmlVirtualPath TEXT NOT NULL,
    LeafId TEXT NOT NULL,
    TargetXmlVirtualPath TEXT NOT NULL,
    TargetLeafId TEXT NOT NULL,
    IsResolved INTEGER NOT NULL,
    PRIMARY KEY (SourceXmlVirtualPath, LeafId),
    FOREIGN KEY (SourceXmlVirtualPath, LeafId)
        REFERENCES EctdLeaves(SourceXmlVirtualPath, LeafId)
);")

            ' AUTOINCREMENT Ids follow insertion order, which ReadFindings uses to return findings
            ' in the order SaveImport wrote them.
            Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdValidationFindings (
    Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
    Severity TEXT NOT NULL,
    Code TEXT NOT NULL,
    Message TEXT NOT NULL,
    SequenceNumber TEXT NOT NULL DEFAULT '',
    SourceRelativePath TEXT NOT NULL DEFAULT '',
    LeafId TEXT NOT NULL DEFAULT ''
);")

            ' Rows are keyed by import plus relative path, so one path appears once per import.
            Execute(connection, transaction, "
CREATE TABLE IF NOT EXISTS EctdSourceFiles (
    ImportId TEXT NOT NULL,
    RelativePath TEXT NOT NULL,
    Length INTEGER NOT NULL,
    LastWriteTimeUtc TEXT NOT NULL,
    Sha256 TEXT NOT NULL,
    PRIMARY KEY (ImportId, RelativePath)
);")

            ' Both indexes serve the per-sequence COUNT subqueries in ReadSequences, which filter
            ' leaves by SequenceNumber and IsCurrent.
            Execute(connection, transaction,
                    "CREATE INDEX IF NOT EXISTS IX_EctdLeaves_SequenceNumber ON EctdLeaves(SequenceNumber);")
            Execute(connection, transaction,
                    "CREATE INDEX IF NOT EXISTS IX_EctdLeaves_IsCurrent ON EctdLeaves(IsCurrent);")

            ' Migration: WorkspaceRelativePath column
            Dim hasWorkspaceCol = False
            Using cmd As New SQLiteCommand("PRAGMA table_info(EctdLeaves);", connection, transaction)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        If Convert.ToString(reader("name")) = "WorkspaceRelativePath" Then
                            hasWorkspaceCol = True
                        End If
                    End While
                End Using
            End Using
            ' SQLite accepts ADD COLUMN with NOT NULL only when a default is given. Existing rows
            ' get '', and SaveLeaf does not write this column, so new rows get '' too.
            If Not hasWorkspaceCol Then
                Execute(connection, transaction,
                        "ALTER TABLE EctdLeaves ADD COLUMN WorkspaceRelativePath TEXT NOT NULL DEFAULT '';")
            End If
        End Sub

        ''' <summary>
        ''' Replaces all stored eCTD data with one import. Without a transaction, each statement
        ''' autocommits separately, so a failure midway leaves the tables partly rewritten; passing
        ''' one makes the whole rewrite succeed or roll back together.
        ''' </summary>
        Public Shared Sub SaveImport(connection As SQLiteConnection,
                                     analysis As EctdAnalysisResult,
                                     importId As String,
                                     importedAtUtc As DateTimeOffset,
                                     sourceOriginalPath As String,
                                     sourceStoredRelativePath As String,
                                     sourceFiles As IReadOnlyList(Of EctdSourceFileManifestEntry),
                                     projectRootForStoredSource As String,
                                     Optional transaction As SQLiteTransaction = Nothing)
            If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
            If analysis Is Nothing Then Throw New ArgumentNullException(NameOf(analysis))
            If String.IsNullOrWhiteSpace(importId) Then Throw New ArgumentException("Import ID is required.", NameOf(importId))

            ' The schema must exist before the DELETEs and INSERTs that follow.
            EnsureSchema(connection, transaction)
            ' Child tables are cleared before their parents (links, then leaves, then sequences),
            ' so the deletes do not fail when foreign-key enforcement is on.
            Execute(connection, transaction, "DELETE FROM EctdLifecycleLinks;")
            Execute(connection, transaction, "DELETE FROM EctdLeaves;")
            Execute(connection, transaction, "DELETE FROM EctdSequences;")
            Execute(connection, transaction, "DELETE FROM EctdValidationFindings;")
            Execute(connection, transaction, "DELETE FROM EctdApplications;")
            Execute(connection, transaction, "DELETE FROM EctdSourceFiles;")

            ' A Nothing manifest is treated as empty, giving count 0 and total 0 bytes. For
            ' example, entries of 100 and 250 bytes give 2 files and 350 bytes.
            Dim sourceFileCount = If(sourceFiles IsNot Nothing, sourceFiles.Count, 0)
            Dim sourceTotalBytes = If(sourceFiles Is Nothing,
                                      0L,
                                      sourceFiles.Sum(Function(item) item.Length))

            Using command As New SQLiteCommand("
INSERT INTO EctdApplications
    (Id, ImportId, ImportedAtUtc, SourceOriginalPath, SourceStoredRelativePath,
     SourceLayout, SourceFileCount, SourceTotalBytes)
VALUES
    (1, @ImportId, @ImportedAtUtc, @SourceOriginalPath, @SourceStoredRelativePath,
     @SourceLayout, @SourceFileCount, @SourceTotalBytes);", connection, transaction)
                command.Parameters.AddWithValue("@ImportId", importId)
                ' The "O" round-trip format keeps the offset and full precision, and ReadProject
                ' parses it back with RoundtripKind.
                command.Parameters.AddWithValue("@ImportedAtUtc",
                                                importedAtUtc.ToString("O", CultureInfo.InvariantCulture))
                command.Parameters.AddWithValue("@SourceOriginalPath", If(sourceOriginalPath, String.Empty))
                ' Stored with forward slashes and no leading slash, e.g. "\src\seq" becomes
                ' "src/seq".
                command.Parameters.AddWithValue("@SourceStoredRelativePath",
                                                NormalizeRelativePath(sourceStoredRelativePath))
                ' The enum is stored by member name, not by number.
                command.Parameters.AddWithValue("@SourceLayout", analysis.Layout.ToString())
                command.Parameters.AddWithValue("@SourceFileCount", sourceFileCount)
                command.Parameters.AddWithValue("@SourceTotalBytes", sourceTotalBytes)
                command.ExecuteNonQuery()
            End Using

            ' Keys of the leaves in the current view; each stored leaf gets IsCurrent 1 exactly
            ' when its key is in this set.
            Dim currentLeafIds = New HashSet(Of String)(
                analysis.CurrentView.Select(Function(leaf) leaf.Identity.Key),
                StringComparer.Ordinal)
            ' Keys that occur on more than one leaf across all sequences, compared ordinally, so
            ' keys differing only in case count as different.
            Dim duplicateLeafIds = New HashSet(Of String)(
                analysis.Sequences.
                    SelectMany(Function(item) item.Leaves).
                    GroupBy(Function(item) item.Identity.Key, StringComparer.Ordinal).
                    Where(Function(group) group.Count() > 1).
                    Select(Function(group) group.Key),
                StringComparer.Ordinal)
            ' HashSet.Add returns False for a key already written, so only the first leaf for each
            ' key is inserted and later duplicates are skipped rather than violating the primary
            ' key.
            Dim writtenLeafIds As New HashSet(Of String)(StringComparer.Ordinal)

            ' Each sequence row is inserted before its leaves, so the leaves' SequenceNumber
            ' foreign key finds its parent.
            For Each sequence In analysis.Sequences
                SaveSequence(connection, transaction, sequence, projectRootForStoredSource)
                For Each leaf In sequence.Leaves
                    If writtenLeafIds.Add(leaf.Identity.Key) Then
                        SaveLeaf(connection, transaction, leaf,
                                 currentLeafIds.Contains(leaf.Identity.Key),
                                 projectRootForStoredSource)
                    End If
                Next
            Next

            ' Links are written in a second pass, after every leaf row exists, because each link's
            ' source must reference a stored leaf.
            For Each sequence In analysis.Sequences
                For Each leaf In sequence.Leaves
                    If leaf.ModifiedTarget Is Nothing Then Continue For
                    ' A link is left out when either its own key or its target key is duplicated,
                    ' because only the first leaf of a duplicated key was stored and the link
                    ' could not be matched to a single leaf.
                    If duplicateLeafIds.Contains(leaf.Identity.Key) OrElse
                       duplicateLeafIds.Contains(leaf.ModifiedTarget.Key) Then
                        Continue For
                    End If

                    Using command As New SQLiteCommand("
INSERT INTO EctdLifecycleLinks
    (SourceXmlVirtualPath, LeafId, TargetXmlVirtualPath, TargetLeafId, IsResolved)
VALUES
    (@SourceXmlVirtualPath, @LeafId, @TargetXmlVirtualPath, @TargetLeafId, @IsResolved);",
                                                    connection, transaction)
                        command.Parameters.AddWithValue("@SourceXmlVirtualPath", leaf.SourceXmlVirtualPath)
                        command.Parameters.AddWithValue("@LeafId", leaf.LeafId)
                        command.Parameters.AddWithValue("@TargetXmlVirtualPath", leaf.ModifiedTarget.SourceXmlVirtualPath)
                        command.Parameters.AddWithValue("@TargetLeafId", leaf.ModifiedTarget.LeafId)
                        ' 1 when any leaf in any sequence has the target's key, otherwise 0. This
                        ' scans every leaf once per link.
                        command.Parameters.AddWithValue("@IsResolved",
                                                         If(analysis.Sequences.
                                                                 SelectMany(Function(item) item.Leaves).
                                                                 Any(Function(item) item.Identity.Key = leaf.ModifiedTarget.Key),
                                                            1,
                                                            0))
                        command.ExecuteNonQuery()
                    End Using
                Next
            Next

            ' Findings are written in analysis order, and the AUTOINCREMENT Id preserves that
            ' order for reading.
            For Each finding In analysis.Findings
                Using command As New SQLiteCommand("
INSERT INTO EctdValidationFindings
    (Severity, Code, Message, SequenceNumber, SourceRelativePath, LeafId)
VALUES
    (@Severity, @Code, @Message, @SequenceNumber, @SourceRelativePath, @LeafId);",
                                                   connection, transaction)
                    command.Parameters.AddWithValue("@Severity", finding.Severity.ToString())
                    command.Parameters.AddWithValue("@Code", finding.Code)
                    command.Parameters.AddWithValue("@Message", finding.Message)
                    command.Parameters.AddWithValue("@SequenceNumber", If(finding.SequenceNumber, String.Empty))
                    ' A source path outside the stored-source root, blank, or unresolvable is
                    ' stored as an empty string.
                    command.Parameters.AddWithValue("@SourceRelativePath",
                                                    ToRelativePath(projectRootForStoredSource, finding.SourcePath))
                    command.Parameters.AddWithValue("@LeafId", If(finding.LeafId, String.Empty))
                    command.ExecuteNonQuery()
                End Using
            Next

            If sourceFiles IsNot Nothing Then
                For Each manifestEntry In sourceFiles
                    Using command As New SQLiteCommand("
INSERT INTO EctdSourceFiles (ImportId, RelativePath, Length, LastWriteTimeUtc, Sha256)
VALUES (@ImportId, @RelativePath, @Length, @LastWriteTimeUtc, @Sha256);",
                                                       connection, transaction)
                        command.Parameters.AddWithValue("@ImportId", importId)
                        ' Paths that differ only in slash direction normalize to the same key, and
                        ' the second insert then fails on the primary key.
                        command.Parameters.AddWithValue("@RelativePath",
                                                        NormalizeRelativePath(manifestEntry.RelativePath))
                        command.Parameters.AddWithValue("@Length", manifestEntry.Length)
                        command.Parameters.AddWithValue("@LastWriteTimeUtc",
                                                        manifestEntry.LastWriteTimeUtc.ToString("O", CultureInfo.InvariantCulture))
                        command.Parameters.AddWithValue("@Sha256", manifestEntry.Sha256)
                        command.ExecuteNonQuery()
                    End Using
                Next
            End If
        End Sub

        ''' <summary>
        ''' Opens the database read-only and does not call EnsureSchema, so it sees the tables as
        ''' they are on disk. It throws when the folder is blank, the database file is absent, the
        ''' project is not eCTD, or the application row is missing.
        ''' </summary>
        Public Shared Function ReadProject(projectFolder As String) As EctdProjectSnapshot
            If String.IsNullOrWhiteSpace(projectFolder) Then Throw New ArgumentException("Project folder is required.", NameOf(projectFolder))

            ' Normalizing and trimming the trailing separator gives the same ProjectFolder for
            ' "C:\p" and "C:\p\".
            Dim normalizedProject = Path.TrimEndingDirectorySeparator(Path.GetFullPath(projectFolder))
            Dim databasePath = Path.Combine(normalizedProject, "PRSYS", "ProjectDB.db")
            If Not File.Exists(databasePath) Then Throw New FileNotFoundException("ProjectDB.db was not found.", databasePath)

            Dim snapshot As New EctdProjectSnapshot With {.ProjectFolder = normalizedProject}

            ' A path that begins with two backslashes has two more prepended before it goes into
            ' the connection string. Read Only=True means this connection cannot write.
            Using connection As New SQLiteConnection(
                    (New SQLiteConnectionStringBuilder With {.DataSource = If(databasePath.StartsWith("\\"), "\\", "") & databasePath}).ToString() & ";Version=3;Read Only=True;")
                connection.Open()

                ' Metadata is read before any eCTD table, so a non-eCTD project fails with
                ' InvalidDataException instead of a missing-table error.
                Dim metadata = ProjectMetadataStore.Read(connection, Nothing)
                If metadata Is Nothing OrElse
                   Not ProjectRegulatoryProfile.IsEctd(metadata.DossierStandard) Then
                    Throw New InvalidDataException("The selected project is not a native eCTD project.")
                End If
                snapshot.ProjectGuid = metadata.ProjectGuid

                Using command As New SQLiteCommand("SELECT * FROM EctdApplications WHERE Id=1;", connection)
                    Using reader = command.ExecuteReader()
                        If Not reader.Read() Then Throw New InvalidDataException("The eCTD application record is missing.")
                        snapshot.ImportId = Convert.ToString(reader("ImportId"), CultureInfo.InvariantCulture)
                        ' The result of TryParse is ignored; on a parse failure ImportedAtUtc is
                        ' set to the default DateTimeOffset.
                        DateTimeOffset.TryParse(Convert.ToString(reader("ImportedAtUtc"), CultureInfo.InvariantCulture),
                                                CultureInfo.InvariantCulture,
                                                DateTimeStyles.RoundtripKind,
                                                snapshot.ImportedAtUtc)
                        snapshot.SourceOriginalPath = Convert.ToString(reader("SourceOriginalPath"), CultureInfo.InvariantCulture)
                        snapshot.SourceStoredRelativePath = Convert.ToString(reader("SourceStoredRelativePath"), CultureInfo.InvariantCulture)
                        snapshot.SourceLayout = Convert.ToString(reader("SourceLayout"), CultureInfo.InvariantCulture)
                        snapshot.SourceFileCount = Convert.ToInt32(reader("SourceFileCount"), CultureInfo.InvariantCulture)
                        snapshot.SourceTotalBytes = Convert.ToInt64(reader("SourceTotalBytes"), CultureInfo.InvariantCulture)
                    End Using
                End Using

                ' Each reader runs its own query on the same open connection; ReadLeaves joins in
                ' the link columns, so leaves come back carrying their modified targets.
                snapshot.Sequences = ReadSequences(connection)
                snapshot.Leaves = ReadLeaves(connection)
                snapshot.Findings = ReadFindings(connection)
            End Using

            Return snapshot
        End Function

        ''' <summary>
        ''' Inserts one sequence row. Its three paths are stored relative to storedSourceRoot, and a
        ''' path outside that root is stored as empty.
        ''' </summary>
        Private Shared Sub SaveSequence(connection As SQLiteConnection,
                                        transaction As SQLiteTransaction,
                                        sequence As EctdSequence,
                                        storedSourceRoot As String)
            Using command As New SQLiteCommand("
INSERT INTO EctdSequences
    (SequenceNumber, SourceRootRelativePath, IndexXmlRelativePath, IchDtdVersion,
     IchDtdSystemId, RegionalXmlRelativePath, RegionalDtdVersion, RegionalDtdSystemId,
     RegionalNamespaceUri, SubmissionType, SubmissionMode, SubmissionUnitType,
     AgencyCode, ProcedureType, RelatedSequenceNumber, SubmissionDescription, EnvelopeJson)
VALUES
    (@SequenceNumber, @SourceRootRelativePath, @IndexXmlRelativePath, @IchDtdVersion,
     @IchDtdSystemId, @RegionalXmlRelativePath, @RegionalDtdVersion, @RegionalDtdSystemId,
     @RegionalNamespaceUri, @SubmissionType, @SubmissionMode, @SubmissionUnitType,
     @AgencyCode, @ProcedureType, @RelatedSequenceNumber, @SubmissionDescription, @EnvelopeJson);",
                                           connection, transaction)
                command.Parameters.AddWithValue("@SequenceNumber", sequence.SequenceNumber)
                command.Parameters.AddWithValue("@SourceRootRelativePath", ToRelativePath(storedSourceRoot, sequence.SourceRootPath))
                command.Parameters.AddWithValue("@IndexXmlRelativePath", ToRelativePath(storedSourceRoot, sequence.IndexXmlPath))
                ' Optional DTD and namespace fields become '' rather than NULL, matching the NOT
                ' NULL columns.
                command.Parameters.AddWithValue("@IchDtdVersion", If(sequence.IchDtdVersion, String.Empty))
                command.Parameters.AddWithValue("@IchDtdSystemId", If(sequence.IchDtdSystemId, String.Empty))
                command.Parameters.AddWithValue("@RegionalXmlRelativePath", ToRelativePath(storedSourceRoot, sequence.RegionalXmlPath))
                command.Parameters.AddWithValue("@RegionalDtdVersion", If(sequence.RegionalDtdVersion, String.Empty))
                command.Parameters.AddWithValue("@RegionalDtdSystemId", If(sequence.RegionalDtdSystemId, String.Empty))
                command.Parameters.AddWithValue("@RegionalNamespaceUri", If(sequence.RegionalNamespaceUri, String.Empty))
                command.Parameters.AddWithValue("@SubmissionType", sequence.EuEnvelope.SubmissionType)
                command.Parameters.AddWithValue("@SubmissionMode", sequence.EuEnvelope.SubmissionMode)
                command.Parameters.AddWithValue("@SubmissionUnitType", sequence.EuEnvelope.SubmissionUnitType)
                command.Parameters.AddWithValue("@AgencyCode", sequence.EuEnvelope.AgencyCode)
                command.Parameters.AddWithValue("@ProcedureType", sequence.EuEnvelope.ProcedureType)
                command.Parameters.AddWithValue("@RelatedSequenceNumber", sequence.EuEnvelope.RelatedSequenceNumber)
                command.Parameters.AddWithValue("@SubmissionDescription", sequence.EuEnvelope.SubmissionDescription)
                ' The full envelope Values list is serialized as compact JSON.
                command.Parameters.AddWithValue("@EnvelopeJson", JsonSerializer.Serialize(sequence.EuEnvelope.Values, JsonOptions))
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Inserts one leaf. isCurrent comes from SaveImport's current-view set, not from the leaf
        ''' itself.
        ''' </summary>
        Private Shared Sub SaveLeaf(connection As SQLiteConnection,
                                    transaction As SQLiteTransaction,
                                    leaf As EctdLeaf,
                                    isCurrent As Boolean,
                                    storedSourceRoot As String)
            Using command As New SQLiteCommand("
INSERT INTO EctdLeaves
    (SourceXmlVirtualPath, LeafId, SequenceNumber, Source, SourceXmlRelativePath,
     XmlElementPath, Operation, OperationRaw, ModifiedFile, Href, Title, Checksum,
     ChecksumType, DocumentRelativePath, DocumentExists, ChecksumMatches, IsCurrent,
     IsRegionalBackboneReference, AttributesJson)
VALUES
    (@SourceXmlVirtualPath, @LeafId, @SequenceNumber, @Source, @SourceXmlRelativePath,
     @XmlElementPath, @Operation, @OperationRaw, @ModifiedFile, @Href, @Title, @Checksum,
     @ChecksumType, @DocumentRelativePath, @DocumentExists, @ChecksumMatches, @IsCurrent,
     @IsRegionalBackboneReference, @AttributesJson);", connection, transaction)
                command.Parameters.AddWithValue("@SourceXmlVirtualPath", leaf.SourceXmlVirtualPath)
                command.Parameters.AddWithValue("@LeafId", leaf.LeafId)
                command.Parameters.AddWithValue("@SequenceNumber", leaf.SequenceNumber)
                ' Source and Operation are stored by enum name, and ReadLeaves returns those names
                ' as text.
                command.Parameters.AddWithValue("@Source", leaf.Source.ToString())
                command.Parameters.AddWithValue("@SourceXmlRelativePath", ToRelativePath(storedSourceRoot, leaf.SourceXmlPath))
                command.Parameters.AddWithValue("@XmlElementPath", If(leaf.XmlElementPath, String.Empty))
                command.Parameters.AddWithValue("@Operation", leaf.Operation.ToString())
                command.Parameters.AddWithValue("@OperationRaw", If(leaf.OperationRaw, String.Empty))
                command.Parameters.AddWithValue("@ModifiedFile", If(leaf.ModifiedFile, String.Empty))
                command.Parameters.AddWithValue("@Href", If(leaf.Href, String.Empty))
                command.Parameters.AddWithValue("@Title", If(leaf.Title, String.Empty))
                command.Parameters.AddWithValue("@Checksum", If(leaf.Checksum, String.Empty))
                command.Parameters.AddWithValue("@ChecksumType", If(leaf.ChecksumType, String.Empty))
                ' The resolved document path is stored relative to storedSourceRoot, or '' when it
                ' falls outside that root.
                command.Parameters.AddWithValue("@DocumentRelativePath", ToRelativePath(storedSourceRoot, leaf.ResolvedDocumentPath))
                ' An unset Boolean? is stored as NULL, and ReadNullableBoolean turns NULL back
                ' into Nothing.
                command.Parameters.AddWithValue("@DocumentExists", NullableBooleanValue(leaf.DocumentExists))
                command.Parameters.AddWithValue("@ChecksumMatches", NullableBooleanValue(leaf.ChecksumMatches))
                command.Parameters.AddWithValue("@IsCurrent", If(isCurrent, 1, 0))
                command.Parameters.AddWithValue("@IsRegionalBackboneReference",
                                                If(leaf.IsRegionalBackboneReference, 1, 0))
                ' The leaf's attributes are serialized as compact JSON, and ReadLeaves returns
                ' them unparsed as AttributesJson.
                command.Parameters.AddWithValue("@AttributesJson", JsonSerializer.Serialize(leaf.Attributes, JsonOptions))
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Returns one entry per sequence, with the total leaf count and the count of leaves
        ''' flagged IsCurrent, both from correlated subqueries.
        ''' </summary>
        Private Shared Function ReadSequences(connection As SQLiteConnection) As List(Of EctdStoredSequence)
            Dim result As New List(Of EctdStoredSequence)
            ' The ORDER BY sorts sequence numbers as text, so "0002" precedes "0010" but "10"
            ' would precede "9".
            Using command As New SQLiteCommand("
SELECT s.*,
       (SELECT COUNT(*) FROM EctdLeaves l WHERE l.SequenceNumber=s.SequenceNumber) AS LeafCount,
       (SELECT COUNT(*) FROM EctdLeaves l WHERE l.SequenceNumber=s.SequenceNumber AND l.IsCurrent=1) AS CurrentLeafCount
FROM EctdSequences s ORDER BY s.SequenceNumber;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(New EctdStoredSequence With {
                            .SequenceNumber = ReadText(reader, "SequenceNumber"),
                            .SourceRootRelativePath = ReadText(reader, "SourceRootRelativePath"),
                            .IndexXmlRelativePath = ReadText(reader, "IndexXmlRelativePath"),
                            .IchDtdVersion = ReadText(reader, "IchDtdVersion"),
                            .IchDtdSystemId = ReadText(reader, "IchDtdSystemId"),
                            .RegionalXmlRelativePath = ReadText(reader, "RegionalXmlRelativePath"),
                            .RegionalDtdVersion = ReadText(reader, "RegionalDtdVersion"),
                            .RegionalDtdSystemId = ReadText(reader, "RegionalDtdSystemId"),
                            .RegionalNamespaceUri = ReadText(reader, "RegionalNamespaceUri"),
                            .SubmissionType = ReadText(reader, "SubmissionType"),
                            .SubmissionMode = ReadText(reader, "SubmissionMode"),
                            .SubmissionUnitType = ReadText(reader, "SubmissionUnitType"),
                            .AgencyCode = ReadText(reader, "AgencyCode"),
                            .ProcedureType = ReadText(reader, "ProcedureType"),
                            .RelatedSequenceNumber = ReadText(reader, "RelatedSequenceNumber"),
                            .SubmissionDescription = ReadText(reader, "SubmissionDescription"),
                            .LeafCount = Convert.ToInt32(reader("LeafCount"), CultureInfo.InvariantCulture),
                            .CurrentLeafCount = Convert.ToInt32(reader("CurrentLeafCount"), CultureInfo.InvariantCulture)
                        })
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Returns every stored leaf, sorted by sequence, then element path, then title.
        ''' </summary>
        Private Shared Function ReadLeaves(connection As SQLiteConnection) As List(Of EctdStoredLeaf)
            Dim result As New List(Of EctdStoredLeaf)
            ' The LEFT JOIN keeps leaves without a link; their target columns are NULL and
            ' ReadText returns them as empty strings.
            Using command As New SQLiteCommand("
SELECT l.*, k.TargetXmlVirtualPath, k.TargetLeafId
FROM EctdLeaves l
LEFT JOIN EctdLifecycleLinks k
  ON k.SourceXmlVirtualPath=l.SourceXmlVirtualPath AND k.LeafId=l.LeafId
ORDER BY l.SequenceNumber, l.XmlElementPath, l.Title;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(New EctdStoredLeaf With {
                            .SequenceNumber = ReadText(reader, "SequenceNumber"),
                            .Source = ReadText(reader, "Source"),
                            .SourceXmlRelativePath = ReadText(reader, "SourceXmlRelativePath"),
                            .SourceXmlVirtualPath = ReadText(reader, "SourceXmlVirtualPath"),
                            .XmlElementPath = ReadText(reader, "XmlElementPath"),
                            .LeafId = ReadText(reader, "LeafId"),
                            .Operation = ReadText(reader, "Operation"),
                            .OperationRaw = ReadText(reader, "OperationRaw"),
                            .ModifiedFile = ReadText(reader, "ModifiedFile"),
                            .ModifiedTargetXmlVirtualPath = ReadText(reader, "TargetXmlVirtualPath"),
                            .ModifiedTargetLeafId = ReadText(reader, "TargetLeafId"),
                            .Href = ReadText(reader, "Href"),
                            .Title = ReadText(reader, "Title"),
                            .Checksum = ReadText(reader, "Checksum"),
                            .ChecksumType = ReadText(reader, "ChecksumType"),
                            .DocumentRelativePath = ReadText(reader, "DocumentRelativePath"),
                            .WorkspaceRelativePath = ReadText(reader, "WorkspaceRelativePath"),
                            .DocumentExists = ReadNullableBoolean(reader, "DocumentExists"),
                            .ChecksumMatches = ReadNullableBoolean(reader, "ChecksumMatches"),
                            .IsCurrent = Convert.ToInt32(reader("IsCurrent"), CultureInfo.InvariantCulture) <> 0,
                            .IsRegionalBackboneReference = Convert.ToInt32(reader("IsRegionalBackboneReference"), CultureInfo.InvariantCulture) <> 0,
                            .AttributesJson = ReadText(reader, "AttributesJson")
                        })
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Returns findings in insertion order, given by their AUTOINCREMENT Id.
        ''' </summary>
        Private Shared Function ReadFindings(connection As SQLiteConnection) As List(Of EctdStoredFinding)
            Dim result As New List(Of EctdStoredFinding)
            Using command As New SQLiteCommand("SELECT * FROM EctdValidationFindings ORDER BY Id;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(New EctdStoredFinding With {
                            .Severity = ReadText(reader, "Severity"),
                            .Code = ReadText(reader, "Code"),
                            .Message = ReadText(reader, "Message"),
                            .SequenceNumber = ReadText(reader, "SequenceNumber"),
                            .SourceRelativePath = ReadText(reader, "SourceRelativePath"),
                            .LeafId = ReadText(reader, "LeafId")
                        })
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' A column absent from the result gives an empty string instead of an exception, so
        ''' ReadLeaves still works where the WorkspaceRelativePath migration has not run. NULL also
        ''' becomes an empty string.
        ''' </summary>
        Private Shared Function ReadText(reader As SQLiteDataReader, columnName As String) As String
            Dim ordinal As Integer
            Try
                ordinal = reader.GetOrdinal(columnName)
            Catch exception As IndexOutOfRangeException
                Return String.Empty
            End Try
            If reader.IsDBNull(ordinal) Then Return String.Empty
            Return Convert.ToString(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' NULL becomes Nothing, and any other value becomes True when nonzero; e.g. 0 gives False
        ''' and 1 gives True.
        ''' </summary>
        Private Shared Function ReadNullableBoolean(reader As SQLiteDataReader, columnName As String) As Boolean?
            Dim ordinal = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then Return Nothing
            Return Convert.ToInt32(reader.GetValue(ordinal), CultureInfo.InvariantCulture) <> 0
        End Function

        ''' <summary>
        ''' The inverse of ReadNullableBoolean: Nothing gives DBNull.Value, True gives 1 and False
        ''' gives 0.
        ''' </summary>
        Private Shared Function NullableBooleanValue(value As Boolean?) As Object
            If Not value.HasValue Then Return DBNull.Value
            Return If(value.Value, 1, 0)
        End Function

        ''' <summary>
        ''' Returns the path under rootPath with forward slashes, or '' when either input is blank,
        ''' the target lies outside the root, or any path API throws. Example: root "C:\proj" and
        ''' "C:\proj\src\0000\index.xml" give "src/0000/index.xml", while "C:\other\x" gives
        ''' "..\other\x" and so ''.
        ''' </summary>
        Private Shared Function ToRelativePath(rootPath As String, pathValue As String) As String
            If String.IsNullOrWhiteSpace(rootPath) OrElse String.IsNullOrWhiteSpace(pathValue) Then Return String.Empty
            Try
                Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(rootPath))
                Dim target = Path.GetFullPath(pathValue)
                Dim relative = Path.GetRelativePath(root, target)
                ' ".." alone, or ".." followed by a separator, means the target is above the root;
                ' a name such as "..data" does not match and is kept.
                If relative = ".." OrElse relative.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) Then Return String.Empty
                Return NormalizeRelativePath(relative)
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Turns backslashes into slashes and removes leading slashes, so "\a\b" becomes "a/b" and
        ''' Nothing becomes ''.
        ''' </summary>
        Private Shared Function NormalizeRelativePath(value As String) As String
            Return If(value, String.Empty).Replace("\"c, "/"c).TrimStart("/"c)
        End Function

        ''' <summary>
        ''' Runs a statement that returns no rows, on the given connection and inside the given
        ''' transaction, and disposes the command afterwards.
        ''' </summary>
        Private Shared Sub Execute(connection As SQLiteConnection,
                                   transaction As SQLiteTransaction,
                                   sql As String)
            Using command As New SQLiteCommand(sql, connection, transaction)
                command.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
