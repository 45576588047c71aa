Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' Finds where an opened project's tree comes from and builds its session. The project database
''' wins when it exists and holds the tree table; otherwise the legacy data XML, then the legacy
''' tree XML. Only the database tree is read here: a legacy source returns no TreeData and is
''' loaded by the caller, which then initialises the database from it.
''' </summary>
Friend NotInheritable Class ProjectOpenPipeline

    Private ReadOnly context As ProjectContext
    Private ReadOnly legacyDataXmlPath As String
    Private ReadOnly legacyTreeXmlPath As String
    Private ReadOnly legacyPropertiesPath As String
    Private ReadOnly databaseWorkspace As ProjectDatabaseWorkspace
    Private ReadOnly databaseTreeReader As Func(Of String, DataTable)

    Public Sub New(context As ProjectContext,
                   legacyDataXmlPath As String,
                   legacyTreeXmlPath As String,
                   legacyPropertiesPath As String,
                   databaseWorkspace As ProjectDatabaseWorkspace,
                   databaseTreeReader As Func(Of String, DataTable))
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        Me.context = context
        Me.legacyDataXmlPath = If(legacyDataXmlPath, String.Empty).Trim()
        Me.legacyTreeXmlPath = If(legacyTreeXmlPath, String.Empty).Trim()
        Me.legacyPropertiesPath = If(legacyPropertiesPath, String.Empty).Trim()
        Me.databaseWorkspace = databaseWorkspace
        Me.databaseTreeReader = databaseTreeReader
    End Sub

    ''' <summary>
    ''' Throws FileNotFoundException when no source exists and InvalidDataException when neither
    ''' the database nor a legacy properties file yields metadata.
    ''' </summary>
    Public Function Prepare(legacyMetadataReader As Func(Of String, ProjectMetadataRecord),
                            diagnosticScope As DossierDiagnosticScope) As ProjectOpenPreparation
        If HasDatabaseTree() Then
            diagnosticScope?.Step("open_project_database.before", "Db=" & context.DatabasePath)
            ' With a workspace the database is loaded into it, and metadata and tree are read from
            ' that working copy.
            Dim connection = databaseWorkspace?.Load(context.DatabasePath)
            Dim databaseSession = PrepareSession(legacyMetadataReader, connection)
            Dim tree = databaseTreeReader?.Invoke(context.DatabasePath)
            diagnosticScope?.Step("open_project_database.after", "Rows=" & If(tree Is Nothing, "-", tree.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture)))
            Return New ProjectOpenPreparation(databaseSession, tree, context.DatabasePath, ProjectTreeLoadSourceKind.Database)
        End If

        Dim sourceKind As ProjectTreeLoadSourceKind
        Dim sourcePath As String
        If legacyDataXmlPath.Length > 0 AndAlso File.Exists(legacyDataXmlPath) Then
            sourceKind = ProjectTreeLoadSourceKind.LegacyDataXml
            sourcePath = legacyDataXmlPath
        ElseIf legacyTreeXmlPath.Length > 0 AndAlso File.Exists(legacyTreeXmlPath) Then
            sourceKind = ProjectTreeLoadSourceKind.LegacyTreeXml
            sourcePath = legacyTreeXmlPath
        Else
            Throw New FileNotFoundException("Не найдены ни база проекта, ни XML дерева проекта.", If(context.HasDatabasePath, context.DatabasePath, context.ProjectFolder))
        End If

        diagnosticScope?.Step("open_project_legacy_xml.before", "Kind=" & sourceKind.ToString() & "; Path=" & sourcePath)
        Return New ProjectOpenPreparation(PrepareSession(legacyMetadataReader, Nothing), Nothing, sourcePath, sourceKind)
    End Function

    ''' <summary>
    ''' A database file without the tree table (an older project whose tree is still in XML) does
    ''' not count as the source.
    ''' </summary>
    Private Function HasDatabaseTree() As Boolean
        If Not context.HasDatabasePath OrElse Not File.Exists(context.DatabasePath) Then Return False
        If databaseWorkspace Is Nothing Then Return True
        Return databaseWorkspace.ContainsTable(context.DatabasePath, ProjectDatabaseWorkspace.WorkingTreeTableName)
    End Function

    Private Function PrepareSession(legacyMetadataReader As Func(Of String, ProjectMetadataRecord),
                                    connection As SQLiteConnection) As ProjectSession
        Dim session = ProjectSessionService.PrepareOpen(context, legacyPropertiesPath, legacyMetadataReader, connection)
        If session Is Nothing Then
            Throw New InvalidDataException("Метаданные проекта не найдены ни в базе, ни в projectproperties.xml.")
        End If
        Return session
    End Function

End Class
