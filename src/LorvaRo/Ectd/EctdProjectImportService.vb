Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports System.Text.Json

Namespace Ectd

    ''' <summary>
    ''' Creates native eCTD projects: an empty one, or one holding an imported eCTD lifecycle with
    ''' its preserved source and import manifest.
    ''' </summary>
    Public NotInheritable Class EctdProjectImportService

        ''' <summary>
        ''' Only shared members are used, so no instances are created.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Creates an empty native eCTD project: its application row has layout Empty, no files and
        ''' no sequences.
        ''' </summary>
        Public Shared Function Create(request As EctdProjectCreateRequest,
                                      Optional operationContext As DossierOperationContext = Nothing) As EctdProjectSnapshot

            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
            operationContext = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdImport, Nothing))
            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("ectd-create.prepare", 0, 0, String.Empty)

            Dim emptyAnalysis As New EctdAnalysisResult(String.Empty, EctdSourceLayout.Empty,
                                                        Array.Empty(Of EctdSequence)(),
                                                        Array.Empty(Of EctdLeaf)(),
                                                        Array.Empty(Of EctdFinding)())
            Dim projectPath = WriteProject(request, emptyAnalysis, operationContext)

            operationContext.Report("ectd-create.complete", 0, 0, projectPath)
            Return EctdProjectStore.ReadProject(projectPath)

        End Function

        ''' <summary>
        ''' Analyses an eCTD source and imports it into a new project: the source is copied to
        ''' ECTD/SOURCES/&lt;import id&gt;/&lt;source folder name&gt;, every copied file is recorded in
        ''' ECTD/MANIFESTS/&lt;import id&gt;.json and in the project database with the analysis.
        ''' </summary>
        Public Shared Function Import(request As EctdProjectImportRequest,
                                      Optional operationContext As DossierOperationContext = Nothing) As EctdProjectImportResult

            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
            operationContext = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdImport, Nothing))
            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("ectd-import.analyze", 0, 0, String.Empty)

            Dim analysis = EctdAnalyzer.Analyze(request.SourcePath,
                                                New EctdAnalysisOptions With {.VerifyChecksums = request.VerifyChecksums})
            ' A missing folder or a source without sequences is refused before the project folder
            ' is touched. Other findings are stored with the import.
            If analysis.Sequences.Count = 0 Then
                Throw New InvalidDataException(
                    "The eCTD source could not be analysed: " &
                    String.Join(", ", analysis.Findings.
                                          Where(Function(item) item.Severity = EctdFindingSeverity.Error).
                                          Select(Function(item) item.Code)))
            End If

            Dim projectPath = WriteProject(New EctdProjectCreateRequest With {.ProjectPath = request.ProjectPath},
                                           analysis, operationContext)

            Dim snapshot = EctdProjectStore.ReadProject(projectPath)
            operationContext.Report("ectd-import.complete", snapshot.SourceTotalBytes, snapshot.SourceTotalBytes, projectPath)
            Return New EctdProjectImportResult With {
                .ProjectPath = projectPath,
                .ProjectGuid = snapshot.ProjectGuid,
                .ImportId = snapshot.ImportId,
                .SourceFileCount = snapshot.SourceFileCount,
                .SourceTotalBytes = snapshot.SourceTotalBytes,
                .SequenceCount = snapshot.Sequences.Count,
                .LeafCount = snapshot.Leaves.Count,
                .CurrentLeafCount = snapshot.Leaves.Where(Function(item) item.IsCurrent).Count(),
                .FindingCount = snapshot.Findings.Count,
                .Snapshot = snapshot
            }

        End Function

        ''' <summary>
        ''' Writes the project into a missing or empty folder and returns its full path. The analysed
        ''' source is copied and recorded first; an empty project gets an empty stored source, so that
        ''' it passes the integrity check too. On failure everything written is removed again.
        ''' </summary>
        Private Shared Function WriteProject(request As EctdProjectCreateRequest,
                                             analysis As EctdAnalysisResult,
                                             operationContext As DossierOperationContext) As String

            Dim projectPath = Automation.ProjectStatusService.NormalizeProjectPath(request.ProjectPath)
            If Directory.Exists(projectPath) AndAlso Directory.EnumerateFileSystemEntries(projectPath).Any() Then
                Throw New IOException($"The project folder must be missing or empty: {projectPath}")
            End If

            Dim folderCreated = Not Directory.Exists(projectPath)
            Directory.CreateDirectory(projectPath)
            Try

                Dim metadata As New ProjectMetadataRecord With {
                    .ProjectGuid = Guid.NewGuid().ToString(),
                    .DossierStandard = ProjectRegulatoryProfile.EctdDossierStandard,
                    .ProductName = request.ProductName,
                    .Region = request.Region,
                    .RegionalModuleVersion = request.RegionalModuleVersion,
                    .RegulatoryProfileVersion = request.RegulatoryProfileVersion,
                    .CreateDate = Date.Now
                }
                Dim importId = Guid.NewGuid().ToString("N")
                Dim storedRelativePath = "ECTD/SOURCES/" & importId & "/" &
                                         If(analysis.SourcePath = String.Empty, "empty", Path.GetFileName(analysis.SourcePath))
                Dim storedPath = Path.Combine(projectPath, storedRelativePath)
                Dim files As New List(Of EctdSourceFileManifestEntry)()
                Directory.CreateDirectory(storedPath)
                If analysis.SourcePath <> String.Empty Then
                    CopySource(analysis.SourcePath, storedPath, files, operationContext)
                End If

                Dim manifest As New EctdImportManifestDocument With {
                    .ImportId = importId,
                    .ProjectGuid = metadata.ProjectGuid,
                    .ImportedAtUtc = DateTimeOffset.UtcNow,
                    .SourceOriginalPath = analysis.SourcePath,
                    .SourceStoredRelativePath = storedRelativePath,
                    .SourceLayout = analysis.Layout.ToString(),
                    .Files = files
                }
                ' The integrity check finds the manifest by the folder that holds the stored
                ' source, which is named after the import id.
                Dim manifestFolder = Path.Combine(projectPath, "ECTD", "MANIFESTS")
                Directory.CreateDirectory(manifestFolder)
                File.WriteAllText(Path.Combine(manifestFolder, importId & ".json"),
                                  JsonSerializer.Serialize(manifest), New UTF8Encoding(False))

                operationContext.ThrowIfCancellationRequested()
                operationContext.Report("ectd-import.write-database", 0, 0, String.Empty)
                Directory.CreateDirectory(Path.Combine(projectPath, "PRSYS"))
                Using connection As New SQLiteConnection((New SQLiteConnectionStringBuilder With {.DataSource = If(projectPath.StartsWith("\"), "\", "") & Path.Combine(projectPath, "PRSYS", "ProjectDB.db")}).ToString() & ";Version=3;")
                    connection.Open()
                    Using transaction = connection.BeginTransaction()
                        ProjectMetadataStore.Upsert(connection, metadata, transaction)
                        ' The stored copy mirrors the source, so paths relative to the analysed
                        ' source are the paths relative to the stored copy.
                        EctdProjectStore.SaveImport(connection, analysis, importId, manifest.ImportedAtUtc,
                                                    analysis.SourcePath, storedRelativePath, files,
                                                    analysis.SourcePath, transaction)
                        transaction.Commit()
                    End Using
                End Using

                File.WriteAllText(Path.Combine(projectPath, Automation.ProjectStatusService.ProjectEntryFileName), String.Empty, New UTF8Encoding(False))
                Return projectPath

            Catch
                ' The folder was missing or empty, so everything in it was written by this call.
                Try
                    Directory.Delete(projectPath, True)
                    If Not folderCreated Then Directory.CreateDirectory(projectPath)
                Catch
                End Try
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Copies every file of the source, hidden ones included, and records each copy with its
        ''' length, write time and SHA-256.
        ''' </summary>
        Private Shared Sub CopySource(sourcePath As String,
                                      storedPath As String,
                                      files As List(Of EctdSourceFileManifestEntry),
                                      operationContext As DossierOperationContext)

            Dim sourceFiles = Directory.GetFiles(sourcePath, "*", SearchOption.AllDirectories)
            For Each sourceFile In sourceFiles
                operationContext.ThrowIfCancellationRequested()
                Dim relativePath = Path.GetRelativePath(sourcePath, sourceFile).Replace("\"c, "/"c)
                Dim storedFile = Path.Combine(storedPath, relativePath)
                Directory.CreateDirectory(Path.GetDirectoryName(storedFile))
                File.Copy(sourceFile, storedFile)
                files.Add(New EctdSourceFileManifestEntry With {
                    .RelativePath = relativePath,
                    .Length = New FileInfo(storedFile).Length,
                    .LastWriteTimeUtc = File.GetLastWriteTimeUtc(storedFile),
                    .Sha256 = EctdSequencePackageService.ComputeSha256(storedFile, operationContext)
                })
                operationContext.Report("ectd-import.copy-source", files.Count, sourceFiles.Length, relativePath)
            Next

        End Sub

    End Class

End Namespace
