' Tests the desktop save path: the save use case with its compensation journal, the auxiliary-file
' pipeline, Word page settings, project opening and the post-save completion steps. Two private
' pipelines stand in for the database step. FailingDatabasePipeline throws at Initialize to force
' a rollback. WorkspaceDatabasePipeline loads and saves the target database through a
' ProjectDatabaseWorkspace and logs each Save. SaveThroughUseCase wires the use case with no-op
' history and log callbacks and returns it after a completed save, so the completion test can
' carry on from that state.
Imports System.Data.SQLite
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class SavePipelineTests

    <Fact>
    Public Sub FailedSaveStepIsUndoneByTheJournal()
        Dim root = NewTempFolder()
        Try
            Dim projectFolder = Path.Combine(root, "project")
            Dim temporaryFolder = Path.Combine(root, "temp")
            Dim sourceXml = Path.Combine(root, "incoming", "seq.xml")
            ' The target and temporary databases sit at the same relative path under their
            ' folders, and their different texts show afterwards which copy ended up where.
            Dim targetDatabase = Path.Combine(projectFolder, "PRSYS", "ProjectDB.db")
            Dim temporaryDatabase = Path.Combine(temporaryFolder, "PRSYS", "ProjectDB.db")
            WriteFile(sourceXml, "<submission/>")
            WriteFile(targetDatabase, "database before save")
            WriteFile(temporaryDatabase, "database being saved")

            ' Each callback records its call, so the order of registration and rollback can be
            ' asserted.
            Dim xmlRegistrationCalls As New List(Of String)
            Dim protectedCallbacks As New ProjectProtectedSequenceSaveCallbacks() With {
                .RegisterXml = Sub(xmlPath, number) xmlRegistrationCalls.Add("registered"),
                .RollbackXmlRegistration = Sub(xmlPath, number) xmlRegistrationCalls.Add("rolled back " & number),
                .RefreshTreeSnapshot = Sub(snapshot) Return
            }
            Dim saveCallbacks As New ProjectSaveCallbacks() With {
                .WriteHistory = Sub(e) Return,
                .ArchiveLogs = Sub(db, archive, scope) Return,
                .CompleteSession = Function(expected, target, metadata, scope) expected
            }
            Dim session As New ProjectSession(New ProjectContext(projectFolder, targetDatabase, False, "p1", "KZ", True), New ProjectMetadataRecord(), ProjectSessionMetadataSource.Database, "")
            ' The failing pipeline makes the database step throw. The last two arguments are a
            ' path function that returns its input and a check that always returns True.
            Dim useCase = ProjectLifecycleFacade.CreateSaveUseCase(session, projectFolder, targetDatabase, New FailingDatabasePipeline(targetDatabase), saveCallbacks, Function(p) p, Function(source, target) True)
            Dim tree As New DataTable()
            ' The protected-sequence part asks for sequence 3 from the incoming XML. Its folder
            ' and registration exist by the time the database step fails, so both must be undone.
            Dim request As New ProjectSaveUseCaseRequest(tree, Nothing,
                New ProjectSaveDatabasePreparationRequest(targetDatabase, projectFolder, temporaryFolder, False),
                New ProjectMetadataRecord(), Array.Empty(Of ProjectSequenceSaveRecord)(), Nothing, "1.0", False,
                New ProjectAuxiliaryFileSaveRequest(projectFolder, temporaryFolder, "Dossier"), New ProjectAuxiliaryFileSaveCallbacks(),
                New ProjectSaveHistoryFacts(False, False, False, projectFolder, "", False),
                New ProjectProtectedSequenceSaveRequest(projectFolder, sourceXml, 3), protectedCallbacks)
            Dim stages As New List(Of ProjectSaveUseCaseStage)
            Dim compensation As ProjectSaveCompensationResult = Nothing
            Dim callbacks As New ProjectSaveUseCaseCallbacks() With {
                .StageChanged = Sub(stage) stages.Add(stage),
                .CompensationCompleted = Sub(result) compensation = result
            }

            ' Assert.Throws needs the exact exception type, so the IOException from Initialize
            ' must come out unwrapped. The other pipeline methods throw InvalidOperationException
            ' and would fail this assertion if they were reached.
            Dim failure = Assert.Throws(Of IOException)(Function() useCase.Execute(request, callbacks))

            Assert.Equal("disk full", failure.Message)
            ' The last reported stage shows that the save stopped at database initialization.
            Assert.Equal(ProjectSaveUseCaseStage.InitializingDatabase, stages.Last())
            ' The sequence folder with its copied XML is gone and the registration was rolled back.
            Assert.False(Directory.Exists(Path.Combine(projectFolder, "0003")))
            Assert.Equal({"registered", "rolled back 3"}, xmlRegistrationCalls)
            ' The moved database is back in both places.
            Assert.Equal("database before save", File.ReadAllText(targetDatabase))
            Assert.Equal("database being saved", File.ReadAllText(temporaryDatabase))
            ' The counts tally with the assertions above: the two restored files are the two
            ' database copies, the one reverted action is the XML registration, and the one
            ' removed directory is folder 0003.
            Assert.True(compensation.Succeeded)
            Assert.Equal(2, compensation.RestoredFiles)
            Assert.Equal(1, compensation.RevertedActions)
            Assert.Equal(1, compensation.RemovedDirectories)
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub AuxiliaryFileStepsAreUndoneByTheJournal()
        Dim root = NewTempFolder()
        Try
            Dim projectFolder = Path.Combine(root, "project")
            Dim temporaryFolder = Path.Combine(root, "temp")
            WriteFile(Path.Combine(projectFolder, "PdfTextLayer.xml"), "old layer")
            WriteFile(Path.Combine(temporaryFolder, "PdfTextLayer.xml"), "new layer")
            WriteFile(Path.Combine(projectFolder, "DoclingText", "a.txt"), "old a")
            WriteFile(Path.Combine(temporaryFolder, "DoclingText", "a.txt"), "new a")
            WriteFile(Path.Combine(temporaryFolder, "DoclingText", "sub", "b.txt"), "new b")
            WriteFile(Path.Combine(projectFolder, "Dossier.xml"), "data")
            WriteFile(Path.Combine(projectFolder, "project.xml"), "legacy")
            ' The request pairs the project folder with the temporary folder that holds the
            ' generated files. "Dossier" is the data file's base name, giving Dossier.xml and
            ' old_Dossier.xml.
            Dim request As New ProjectAuxiliaryFileSaveRequest(projectFolder, temporaryFolder, "Dossier")
            Dim callbacks As New ProjectAuxiliaryFileSaveCallbacks() With {.CopyDirectoryContents = AddressOf CopyDirectory}
            Dim pipeline As New ProjectAuxiliaryFileSavePipeline(Function(p) p)

            Using journal As New ProjectSaveCompensationJournal()
                ' The steps run in save order and all record into the same journal, so one
                ' Compensate call undoes them together.
                pipeline.CopyGeneratedArtifacts(request, callbacks, Nothing, journal)
                pipeline.ArchiveLegacyProjectData(request, True, Nothing, journal)
                pipeline.DeleteLegacyProjectXml(request, Nothing, journal)
                Assert.Equal("new b", File.ReadAllText(Path.Combine(projectFolder, "DoclingText", "sub", "b.txt")))
                Assert.True(File.Exists(Path.Combine(projectFolder, "old_Dossier.xml")))

                Dim result = journal.Compensate()

                Assert.True(result.Succeeded)
                Assert.Equal("old layer", File.ReadAllText(Path.Combine(projectFolder, "PdfTextLayer.xml")))
                Assert.Equal("old a", File.ReadAllText(Path.Combine(projectFolder, "DoclingText", "a.txt")))
                Assert.False(Directory.Exists(Path.Combine(projectFolder, "DoclingText", "sub")))
                Assert.Equal("data", File.ReadAllText(Path.Combine(projectFolder, "Dossier.xml")))
                Assert.False(File.Exists(Path.Combine(projectFolder, "old_Dossier.xml")))
                Assert.Equal("legacy", File.ReadAllText(Path.Combine(projectFolder, "project.xml")))
                ' The assertions above account for the counts: four paths have their old content
                ' back, two added files are gone (b.txt and old_Dossier.xml), and the added sub
                ' folder is removed.
                Assert.Equal({4, 2, 1}, {result.RestoredFiles, result.DeletedFiles, result.RemovedDirectories})
            End Using
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub PageSettingsReachTheDocumentSection()
        Dim root = NewTempFolder()
        Try
            Dim template = Path.Combine(root, "contents.dotx")
            ' The template is A4 portrait in twips and has its own margins. These are the values a
            ' non-overriding export must keep.
            Using document = WordprocessingDocument.Create(template, WordprocessingDocumentType.Template)
                document.AddMainDocumentPart().Document = New Document(New Body(New Paragraph(), New SectionProperties(
                    New PageSize() With {.Width = 11906UI, .Height = 16838UI},
                    New PageMargin() With {.Top = 1134, .Bottom = 1134, .Left = 1701UI, .Right = 850UI, .Header = 708UI, .Footer = 708UI, .Gutter = 0UI})))
            End Using
            ' These settings give the page landscape proportions and set all four margins. They
            ' leave the header and footer distances unset.
            Dim landscape As New WordTableExporter.PageSettings() With {
                .PageWidth = 16840, .PageHeight = 11900, .MarginTop = 500, .MarginBottom = 600, .MarginLeft = 700, .MarginRight = 800}

            Dim overridden = Export(root, template, landscape)
            ' With OverrideMargins False, the margins come from the template. The page size still
            ' comes from the default settings, 11900 by 16840, not from the template's 11906 by
            ' 16838.
            Dim kept = Export(root, template, New WordTableExporter.PageSettings() With {.OverrideMargins = False})

            Assert.Equal({16840UI, 11900UI}, {overridden.PageSize.Width.Value, overridden.PageSize.Height.Value})
            Assert.Equal(PageOrientationValues.Landscape, overridden.PageSize.Orient.Value)
            Assert.Equal({500, 600}, {overridden.Margin.Top.Value, overridden.Margin.Bottom.Value})
            ' The header distance keeps the template's 708 because the settings give no header
            ' value.
            Assert.Equal({700UI, 800UI, 708UI}, {overridden.Margin.Left.Value, overridden.Margin.Right.Value, overridden.Margin.Header.Value})
            Assert.Equal({11900UI, 16840UI}, {kept.PageSize.Width.Value, kept.PageSize.Height.Value})
            ' A portrait result carries no orientation attribute at all.
            Assert.Null(kept.PageSize.Orient)
            Assert.Equal({1701UI, 850UI}, {kept.Margin.Left.Value, kept.Margin.Right.Value})
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub OpenTakesTheDatabaseTreeAndFallsBackToLegacyXml()
        Dim root = NewTempFolder()
        Try
            Dim databaseProject = Path.Combine(root, "db")
            Dim databasePath = Path.Combine(databaseProject, "PRSYS", "ProjectDB.db")
            ' CreateDatabase writes only metadata, plus a two-row table when withTree is set.
            CreateDatabase(databasePath, "db-guid", withTree:=True)
            Dim legacyProject = Path.Combine(root, "legacy")
            Dim legacyDatabasePath = Path.Combine(legacyProject, "PRSYS", "ProjectDB.db")
            CreateDatabase(legacyDatabasePath, "legacy-guid", withTree:=False)
            ' The legacy project has a data XML file next to its database, which the open falls
            ' back to.
            WriteFile(Path.Combine(legacyProject, "Dossier.xml"), "<tree/>")

            ' One workspace serves both opens, and readTree reads through the workspace's
            ' connection for whichever database it is given.
            Using workspace As New ProjectDatabaseWorkspace()
                Dim readTree = Function(db As String)
                                   Dim table As New DataTable()
                                   Using adapter As New SQLiteDataAdapter("SELECT * FROM TreeNodeData", workspace.GetConnection(db))
                                       adapter.Fill(table)
                                   End Using
                                   Return table
                               End Function
                Dim fromDatabase = ProjectLifecycleFacade.PrepareOpen(New ProjectContext(databaseProject, databasePath, False, "", "", False), Path.Combine(databaseProject, "Dossier.xml"), Path.Combine(databaseProject, "tree.xml"), "", Nothing, readTree, Nothing, workspace)
                ' The database has metadata but no tree table, so the tree comes from the data XML.
                Dim fromLegacy = ProjectLifecycleFacade.PrepareOpen(New ProjectContext(legacyProject, legacyDatabasePath, False, "", "", False), Path.Combine(legacyProject, "Dossier.xml"), Path.Combine(legacyProject, "tree.xml"), "", Nothing, readTree, Nothing, workspace)

                Assert.Equal(ProjectTreeLoadSourceKind.Database, fromDatabase.SourceKind)
                ' The two rows are the ones CreateDatabase inserted. The project id comes from the
                ' metadata GUID, not from the empty id in the context.
                Assert.Equal(2, fromDatabase.TreeData.Rows.Count)
                Assert.Equal("db-guid", fromDatabase.Session.Context.ProjectId)
                Assert.Equal(ProjectTreeLoadSourceKind.LegacyDataXml, fromLegacy.SourceKind)
                ' The legacy open returns no table, because the tree is to come from Dossier.xml,
                ' and flags that the database must be initialized.
                Assert.Null(fromLegacy.TreeData)
                Assert.True(fromLegacy.RequiresDatabaseInitialization)
                Assert.Equal("legacy-guid", fromLegacy.Session.Context.ProjectId)
            End Using
        Finally
            ' Pooled SQLite connections can keep the database files open, so the pools are cleared
            ' before the folder is deleted.
            SQLiteConnection.ClearAllPools()
            Directory.Delete(root, True)
        End Try
    End Sub

    Private Shared Sub CreateDatabase(databasePath As String, projectGuid As String, withTree As Boolean)
        Directory.CreateDirectory(Path.GetDirectoryName(databasePath))
        ' Opening this connection creates the database file if it is missing. The folder is
        ' created first because SQLite does not create directories.
        Using connection As New SQLiteConnection("Data Source=" & databasePath & ";Version=3;")
            connection.Open()
            ProjectMetadataStore.Upsert(connection, New ProjectMetadataRecord() With {.ProjectGuid = projectGuid})
            If withTree Then
                ' The table name is used exactly as it stands here.
                Using command As New SQLiteCommand("CREATE TABLE stroredTreeNodeData (ID INTEGER); INSERT INTO stroredTreeNodeData VALUES (1), (2);", connection)
                    command.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    Private Shared Function Export(root As String, template As String, settings As WordTableExporter.PageSettings) As (PageSize As PageSize, Margin As PageMargin)
        ' A fresh file name on each call lets both exports share the same root.
        Dim output = Path.Combine(root, Guid.NewGuid().ToString("N") & ".docx")
        ' An empty table and empty lists are passed, so the test depends only on the section
        ' properties that the exporter leaves in the body.
        WordTableExporter.ExportDataTableToWord(New DataTable(), output, template, New List(Of String)(), New List(Of String)(), settings)
        Using document = WordprocessingDocument.Open(output, False)
            ' Single requires the exporter to leave exactly one body-level SectionProperties.
            Dim section = document.MainDocumentPart.Document.Body.Elements(Of SectionProperties)().Single()
            ' The elements are cloned so they stay readable after the document is closed.
            Return (CType(section.GetFirstChild(Of PageSize)().CloneNode(True), PageSize), CType(section.GetFirstChild(Of PageMargin)().CloneNode(True), PageMargin))
        End Using
    End Function

    Private Shared Sub WriteFile(filePath As String, content As String)
        ' Creates missing parent folders, so tests can write nested paths in one call.
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, content)
    End Sub

    Private Shared Sub CopyDirectory(source As String, target As String)
        ' Copies every file below source to the same relative place under target, overwriting
        ' existing files. Empty source folders are not recreated.
        For Each sourceFile In Directory.EnumerateFiles(source, "*", SearchOption.AllDirectories)
            Dim targetFile = Path.Combine(target, Path.GetRelativePath(source, sourceFile))
            Directory.CreateDirectory(Path.GetDirectoryName(targetFile))
            File.Copy(sourceFile, targetFile, True)
        Next
    End Sub

    ''' <summary>
    ''' Bound to the target database path, and fails at the first database step.
    ''' </summary>
    Private NotInheritable Class FailingDatabasePipeline
        Implements IProjectDatabaseSavePipeline

        Public Sub New(databasePath As String)
            Me.DatabasePath = databasePath
        End Sub

        Public ReadOnly Property DatabasePath As String Implements IProjectDatabaseSavePipeline.DatabasePath
        Public ReadOnly Property ArchiveDatabasePath As String = "" Implements IProjectDatabaseSavePipeline.ArchiveDatabasePath

        Public Function Initialize(currentTree As DataTable, Optional defaultDatabasePath As String = Nothing, Optional applicationVersion As String = Nothing, Optional diagnosticScope As DossierDiagnosticScope = Nothing) As SQLiteConnection Implements IProjectDatabaseSavePipeline.Initialize
            ' The test asserts the message "disk full", which proves that this throw is the one
            ' that stopped the save.
            Throw New IOException("disk full")
        End Function

        Public Function SynchronizeTree(currentTree As DataTable, Optional diagnosticScope As DossierDiagnosticScope = Nothing, Optional allowDestructiveTreeReduction As Boolean = False) As ProjectDatabaseTreeSyncResult Implements IProjectDatabaseSavePipeline.SynchronizeTree
            Throw New InvalidOperationException()
        End Function

        Public Function Save(Optional diagnosticScope As DossierDiagnosticScope = Nothing) As Boolean Implements IProjectDatabaseSavePipeline.Save
            Throw New InvalidOperationException()
        End Function

        Public Function OwnsConnection(connection As SQLiteConnection) As Boolean Implements IProjectDatabaseSavePipeline.OwnsConnection
            ' Reports no connection as its own, since Initialize never hands one out.
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Saves into targetFolder through the desktop's save use case, its database in a workspace,
    ''' and returns the use case after a completed save. calls records each persist and the session.
    ''' </summary>
    Private Shared Function SaveThroughUseCase(workspace As ProjectDatabaseWorkspace, targetFolder As String, tree As DataTable,
                                               fileSaveRequest As ProjectFileSaveRequest, calls As List(Of String),
                                               callbacks As ProjectSaveUseCaseCallbacks) As ProjectSaveUseCase
        ' The database sits under PRSYS in the target folder. The Save As test copies PRSYS first
        ' so that this path exists in the copy.
        Dim targetDatabase = Path.Combine(targetFolder, "PRSYS", "ProjectDB.db")
        Dim saveCallbacks As New ProjectSaveCallbacks() With {
            .WriteHistory = Sub(e) Return,
            .ArchiveLogs = Sub(db, archive, scope) Return,
            .CompleteSession = Function(expected, target, metadata, scope)
                                   ' "session" is logged when the use case completes the session.
                                   ' Returning expected keeps the session exactly as the use case
                                   ' passed it in.
                                   calls.Add("session")
                                   Return expected
                               End Function
        }
        Dim session As New ProjectSession(New ProjectContext(targetFolder, targetDatabase, False, "p1", "KZ", True), New ProjectMetadataRecord(), ProjectSessionMetadataSource.Database, "")
        Dim useCase = ProjectLifecycleFacade.CreateSaveUseCase(session, targetFolder, targetDatabase, New WorkspaceDatabasePipeline(workspace, targetDatabase, calls),
                                                               saveCallbacks, Function(p) p, Function(source, target) True)
        ' Unlike the failure test, the temporary folder here is empty and there is no
        ' protected-sequence request.
        Dim request As New ProjectSaveUseCaseRequest(tree, fileSaveRequest,
            New ProjectSaveDatabasePreparationRequest(targetDatabase, targetFolder, "", False),
            New ProjectMetadataRecord(), Array.Empty(Of ProjectSequenceSaveRecord)(), Nothing, "1.0", False,
            New ProjectAuxiliaryFileSaveRequest(targetFolder, "", "Dossier"), New ProjectAuxiliaryFileSaveCallbacks(),
            New ProjectSaveHistoryFacts(False, False, False, targetFolder, "", False))
        ' IsCompleted must be True, otherwise the helper fails the calling test before it returns
        ' the use case.
        Assert.True(useCase.Execute(request, callbacks).IsCompleted)
        Return useCase
    End Function

    <Fact>
    Public Sub DesktopSaveCopiesANewFileIntoTheNextSequenceAndSaveAsCopiesItFromItsStoredPath()
        Dim projectFolder = TestProjects.CreateProject()
        Dim copyFolder = Path.Combine(Path.GetDirectoryName(projectFolder), "copy")
        Try
            Dim incoming = Path.Combine(Path.GetDirectoryName(projectFolder), "incoming", "Report.PDF")
            WriteFile(incoming, "%PDF-1.4 report")
            Dim tree As New DataTable()
            ' The column names are used as they stand. The row values fill "ImageIndex", "3", "4",
            ' "5" and "8" in that order.
            For Each column In {"ImageIndex", "3", "4", "5", "8"}
                tree.Columns.Add(column)
            Next
            ' Column "3" holds the incoming file path and column "4" holds the name the stored
            ' copy gets. That name is ab12 plus the source extension in lower case, so Report.PDF
            ' becomes ab12.pdf.
            Dim row = tree.Rows.Add("6", incoming, "ab12", "2026.01.02 03:04:05", "")
            Dim source As New ProjectContext(projectFolder, "", False, "p1", "KZ", True)
            Using workspace As New ProjectDatabaseWorkspace()
                ' A save of the project: the new file goes into the next sequence, 0001.
                Dim files = New ProjectFileSaveRequest(tree, source, projectFolder, 0, False, "", Nothing)
                SaveThroughUseCase(workspace, projectFolder, tree, files, New List(Of String), Nothing)
                ' The save rewrites column "3" to the stored path relative to the project folder,
                ' written with backslashes.
                Assert.Equal("\0001\FILES\ab12.pdf", CStr(row("3")))
                Assert.Equal("%PDF-1.4 report", File.ReadAllText(Path.Combine(projectFolder, "0001", "FILES", "ab12.pdf")))

                ' Save As: the file is found again through the stored path and copied, not marked missing.
                CopyDirectory(Path.Combine(projectFolder, "PRSYS"), Path.Combine(copyFolder, "PRSYS"))
                row("8") = "1"
                Dim copy = New ProjectFileSaveRequest(tree, source, copyFolder, 1, False, "", Nothing)
                ' The relative path stays the same, so the file in the copy lands at
                ' 0001/FILES/ab12.pdf, just as in the source project.
                SaveThroughUseCase(workspace, copyFolder, tree, copy, New List(Of String), Nothing)
                Assert.Equal("\0001\FILES\ab12.pdf", CStr(row("3")))
                Assert.Equal("%PDF-1.4 report", File.ReadAllText(Path.Combine(copyFolder, "0001", "FILES", "ab12.pdf")))
            End Using
        Finally
            TestProjects.DeleteFolder(Path.GetDirectoryName(projectFolder))
        End Try
    End Sub

    <Fact>
    Public Sub SaveCompletionRefreshesSavesTheMarkerAndPersistsDespiteAFailedHtmlExport()
        Dim projectFolder = TestProjects.CreateProject()
        Try
            Using workspace As New ProjectDatabaseWorkspace()
                Dim calls As New List(Of String)
                Dim stages As New List(Of ProjectSaveUseCaseStage)
                Dim callbacks As New ProjectSaveUseCaseCallbacks() With {.StageChanged = Sub(stage) stages.Add(stage)}
                ' The export failure is a known instance, so the result can be checked to carry
                ' this exact exception.
                Dim exportFailure As New IOException("html locked")
                Dim completionCallbacks As New ProjectSaveCompletionCallbacks() With {
                    .RunFullReload = Sub(context, plan) calls.Add("reload"),
                    .RunFastRefresh = Sub(context, plan) calls.Add("refresh"),
                    .ExportHtml = Sub() Throw exportFailure,
                    .SaveProjectMarker = Sub(context) calls.Add("marker " & context.ProjectFolder)
                }

                ' A Nothing file request and an empty tree limit the save to the database and
                ' session steps.
                Dim useCase = SaveThroughUseCase(workspace, projectFolder, New DataTable(), Nothing, calls, callbacks)
                Dim result = ProjectLifecycleFacade.CreateSaveCompletionCoordinator(useCase).Execute(
                    New ProjectSaveCompletionRequest(New ProjectPostSavePlanRequest(False, projectFolder, projectFolder, False, False, False, False, False, False), True),
                    completionCallbacks, callbacks)

                ' The first persist and the session entry come from the save itself. After them
                ' the completion runs the fast refresh instead of the full reload, tries the HTML
                ' export, saves the marker and persists the database a final time.
                Assert.Equal({"persist", "session", "refresh", "marker " & projectFolder, "persist"}, calls)
                Assert.Equal({ProjectSaveUseCaseStage.CompletingSession, ProjectSaveUseCaseStage.RefreshingInterface, ProjectSaveUseCaseStage.ExportingHtml,
                              ProjectSaveUseCaseStage.SavingProjectMarker, ProjectSaveUseCaseStage.FinalizingDatabase}, stages.TakeLast(5))
                Assert.False(result.PostSavePlan.RunFullReload)
                ' The failed HTML export is captured in the result instead of being thrown, and
                ' the final database persist still runs after it.
                Assert.False(result.HtmlExported)
                Assert.Same(exportFailure, result.HtmlExportFailure)
                Assert.True(result.FinalDatabasePersisted)
            End Using
        Finally
            TestProjects.DeleteFolder(Path.GetDirectoryName(projectFolder))
        End Try
    End Sub

    ''' <summary>
    ''' Works on the target database in a workspace, and records each Save before writing the file.
    ''' </summary>
    Private NotInheritable Class WorkspaceDatabasePipeline
        Implements IProjectDatabaseSavePipeline

        ''' <summary>
        ''' The workspace belongs to the calling test and is reused across saves. The pipeline never
        ''' disposes it.
        ''' </summary>
        Private ReadOnly workspace As ProjectDatabaseWorkspace
        Private ReadOnly calls As List(Of String)

        Public Sub New(workspace As ProjectDatabaseWorkspace, databasePath As String, calls As List(Of String))
            Me.workspace = workspace
            Me.DatabasePath = databasePath
            Me.calls = calls
        End Sub

        Public ReadOnly Property DatabasePath As String Implements IProjectDatabaseSavePipeline.DatabasePath
        Public ReadOnly Property ArchiveDatabasePath As String = "" Implements IProjectDatabaseSavePipeline.ArchiveDatabasePath

        Public Function Initialize(currentTree As DataTable, Optional defaultDatabasePath As String = Nothing, Optional applicationVersion As String = Nothing, Optional diagnosticScope As DossierDiagnosticScope = Nothing) As SQLiteConnection Implements IProjectDatabaseSavePipeline.Initialize
            Return workspace.Load(DatabasePath)
        End Function

        Public Function SynchronizeTree(currentTree As DataTable, Optional diagnosticScope As DossierDiagnosticScope = Nothing, Optional allowDestructiveTreeReduction As Boolean = False) As ProjectDatabaseTreeSyncResult Implements IProjectDatabaseSavePipeline.SynchronizeTree
            ' Returning Nothing gives no tree synchronization result, and these tests only need
            ' the save to complete.
            Return Nothing
        End Function

        Public Function Save(Optional diagnosticScope As DossierDiagnosticScope = Nothing) As Boolean Implements IProjectDatabaseSavePipeline.Save
            ' The log entry is written before the workspace save, so a save that throws still
            ' shows up as attempted.
            calls.Add("persist")
            ' Source and target are the same path, so the workspace copy is written back over the
            ' file it was loaded from.
            workspace.Save(DatabasePath, DatabasePath)
            Return True
        End Function

        Public Function OwnsConnection(connection As SQLiteConnection) As Boolean Implements IProjectDatabaseSavePipeline.OwnsConnection
            ' Delegates to the workspace, which decides whether the connection belongs to this
            ' database path.
            Return workspace.OwnsConnection(connection, DatabasePath)
        End Function
    End Class

End Class
