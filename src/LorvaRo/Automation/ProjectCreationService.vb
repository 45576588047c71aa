' Creates a project in a missing or empty folder from two asset files, or reports an idempotent
' replay when a project with a matching request ID already exists there. CreateProject validates
' the request, then holds an exclusive lock file in the target folder while it builds the database
' and a creation receipt in a hidden staging folder. The staging project is validated before its
' PRSYS folder is moved into the target and the empty entry file is written. Flags kept through
' the Try record what this call created, so RollBackCreatedProject undoes only that on any
' failure. ResolveExistingProject later reads the same receipt to recognise a repeated request.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.Json

Namespace Automation
    Public NotInheritable Class ProjectCreationService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Used both to write and to read the receipt, so the camel-case property names round-trip;
        ''' case-insensitive matching also accepts receipts whose property names differ only in
        ''' case.
        ''' </summary>
        Private Shared ReadOnly ReceiptJsonOptions As New JsonSerializerOptions() With {
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            .PropertyNameCaseInsensitive = True,
            .WriteIndented = True
        }

        ''' <summary>
        ''' Convenience overload that builds its own CreateProject operation context and delegates
        ''' to the overload below.
        ''' </summary>
        Public Shared Function CreateProject(request As CreateProjectRequest,
                                             Optional assetDirectory As String = Nothing) As CreateProjectResult
            Return CreateProject(
                DossierOperationContext.Create(DossierOperationKind.CreateProject, Nothing),
                request,
                assetDirectory)
        End Function

        Public Shared Function CreateProject(operationContext As DossierOperationContext,
                                             request As CreateProjectRequest,
                                             Optional assetDirectory As String = Nothing) As CreateProjectResult
            If operationContext Is Nothing Then
                Throw New ArgumentNullException(NameOf(operationContext))
            End If

            ' Cancellation is checked only at these explicit points; an OperationCanceledException
            ' raised inside the Try triggers rollback and is then rethrown to the caller.
            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("create-project.start", 0L, 0L, "")

            ' Validation failures before the Try return this result with only ErrorInfo set, and
            ' nothing is written to disk.
            Dim result As New CreateProjectResult()
            If request Is Nothing Then
                result.ErrorInfo = ProjectStatusService.CreateError("INVALID_ARGUMENT", "Create-project request is required.", Nothing)
                Return result
            End If

            Try
                result.ProjectPath = ProjectStatusService.NormalizeProjectPath(request.ProjectPath)
            Catch ex As Exception
                result.ErrorInfo = ProjectStatusService.CreateError("INVALID_PATH", "Project path is invalid.", ex.Message)
                Return result
            End Try

            ' Null or blank values fall back to "current", and comparison is case-insensitive: "
            ' V9 " becomes "v9" and is accepted, while "v8" is rejected with UNSUPPORTED_TEMPLATE.
            Dim template = If(request.Template, "current").Trim().ToLowerInvariant()
            If template = String.Empty Then template = "current"
            If template <> "current" AndAlso template <> "v9" Then
                result.ErrorInfo = ProjectStatusService.CreateError(
                    "UNSUPPORTED_TEMPLATE",
                    "Only the current project template is supported by this CLI version.",
                    Nothing)
                Return result
            End If

            result.RequestId = If(request.RequestId, String.Empty).Trim()
            ' A blank or missing ID is replaced by a new GUID and flagged. Such an ID can never
            ' match an existing receipt, so a generated ID against an existing project always ends
            ' in PROJECT_ALREADY_EXISTS. A supplied ID of exactly 200 characters is accepted; 201
            ' is rejected.
            result.RequestIdGenerated = result.RequestId = String.Empty
            If result.RequestIdGenerated Then
                result.RequestId = Guid.NewGuid().ToString()
            ElseIf result.RequestId.Length > 200 Then
                result.ErrorInfo = ProjectStatusService.CreateError(
                    "INVALID_REQUEST_ID",
                    "Request ID must not exceed 200 characters.",
                    Nothing)
                Return result
            End If
            Dim baseMetadata As ProjectMetadataRecord
            Try
                ' Built with empty GUID and version so invalid properties fail before any disk
                ' work; the real GUID, template version and creation date are filled in once the
                ' assets are known.
                baseMetadata = ProjectAutomationMetadataPolicy.BuildMetadata(request, String.Empty, String.Empty)
            Catch ex As ArgumentException
                result.ErrorInfo = ProjectStatusService.CreateError(
                    "INVALID_PROJECT_PROPERTIES",
                    "Project properties are invalid.",
                    ex.Message)
                Return result
            End Try

            ' Checked before the lock is taken, so a valid project at the path is never modified
            ' except for the entry-file repair inside ResolveExistingProject.
            Dim existingStatus = ProjectStatusService.GetStatus(result.ProjectPath)
            If existingStatus.ProjectValid Then
                Return ResolveExistingProject(result, existingStatus)
            End If

            ' These flags tell RollBackCreatedProject which artefacts belong to this call; each is
            ' set only after the matching step has succeeded.
            Dim targetCreatedByThisCall = False
            Dim publishedProjectSystemFolder = False
            Dim stagingPath As String = Nothing
            Dim lockAcquiredByThisCall = False

            Try
                If Not Directory.Exists(result.ProjectPath) Then
                    Directory.CreateDirectory(result.ProjectPath)
                    targetCreatedByThisCall = True
                End If

                Dim lockPath = Path.Combine(result.ProjectPath, ".selmeto-create.lock")
                ' CreateNew throws IOException if the lock file already exists, which makes this
                ' the mutual-exclusion point between concurrent calls on the same folder.
                ' FileShare.None and DeleteOnClose mean the file disappears when this Using block
                ' ends, whether it ends normally or by exception.
                Using createLock = New FileStream(lockPath, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None, 1, FileOptions.DeleteOnClose)
                    lockAcquiredByThisCall = True
                    ' Runs only while the lock is held, so any staging folder left now cannot
                    ' belong to a live call and is removed before the emptiness check.
                    CleanupAbandonedStagingDirectories(result.ProjectPath)
                    ' The lock file itself is excluded, so a folder holding only the lock counts
                    ' as empty; any other entry aborts with its names joined by "; ", for example
                    ' "notes.txt; old".
                    Dim occupiedEntries = Directory.EnumerateFileSystemEntries(result.ProjectPath) _
                        .Where(Function(entryPath) Not String.Equals(
                            Path.GetFileName(entryPath),
                            ".selmeto-create.lock",
                            StringComparison.OrdinalIgnoreCase)) _
                        .ToArray()
                    If occupiedEntries.Length > 0 Then
                        Throw New ProjectCreationException(
                            "DIRECTORY_NOT_EMPTY",
                            "The target folder must be missing or empty.",
                            String.Join("; ", occupiedEntries.Select(Function(entryPath) Path.GetFileName(entryPath))))
                    End If

                    ' Falls back to the first candidate when no folder has both assets, so the
                    ' File.Exists checks below report ASSET_NOT_FOUND with the exact path that was
                    ' tried.
                    Dim resolvedAssetDirectory = ResolveAssetDirectory(assetDirectory)
                    operationContext.ThrowIfCancellationRequested()
                    operationContext.Report("create-project.assets-resolved", 0L, 0L, "")
                    Dim defaultDatabasePath = Path.Combine(resolvedAssetDirectory, "Default.db")
                    Dim templatePath = Path.Combine(resolvedAssetDirectory, "TemplateEAEUDossier_v9.xml")
                    If Not File.Exists(defaultDatabasePath) Then
                        Throw New ProjectCreationException("ASSET_NOT_FOUND", "Default.db was not found beside the application.", defaultDatabasePath)
                    End If
                    If Not File.Exists(templatePath) Then
                        Throw New ProjectCreationException("ASSET_NOT_FOUND", "The current project template was not found beside the application.", templatePath)
                    End If

                    result.TemplateVersion = ReadTemplateVersion(templatePath)
                    result.ProjectGuid = Guid.NewGuid().ToString()
                    baseMetadata.ProjectGuid = result.ProjectGuid
                    baseMetadata.TemplateVersion = result.TemplateVersion
                    baseMetadata.CreateDate = Date.Now

                    ' The staging folder sits inside the target folder, so the Directory.Move
                    ' below moves PRSYS within one directory tree, and the ".selmeto-create-"
                    ' prefix lets CleanupAbandonedStagingDirectories find leftovers.
                    stagingPath = Path.Combine(result.ProjectPath, ".selmeto-create-" & Guid.NewGuid().ToString("N"))
                    Dim stagingProjectSystemPath = Path.Combine(stagingPath, "PRSYS")
                    Directory.CreateDirectory(stagingProjectSystemPath)
                    Dim databasePath = Path.Combine(stagingProjectSystemPath, "ProjectDB.db")
                    Dim initialData = ProjectTemplateDataBuilder.Build(defaultDatabasePath)
                    operationContext.ThrowIfCancellationRequested()
                    ' Reports the loaded template row count as both progress and total.
                    operationContext.Report("create-project.template-loaded", initialData.Rows.Count, initialData.Rows.Count, "")
                    Using workspace = New ProjectDatabaseWorkspace()
                        Dim connection = HeadlessProjectDatabaseInitializer.Initialize(
                            databasePath,
                            initialData,
                            defaultDatabasePath,
                            GetApplicationVersion(),
                            workspace)
                        ' Stores the completed metadata through the connection returned by the
                        ' initializer before the workspace saves the database to its final staging
                        ' file.
                        ProjectMetadataStore.Upsert(connection, baseMetadata, Nothing)
                        workspace.Save(databasePath, databasePath)
                    End Using

                    ' The receipt ties this project's GUID to the request ID;
                    ' ResolveExistingProject compares the stored RequestId to detect a replay of
                    ' the same request.
                    Dim receipt = New ProjectCreationReceipt() With {
                        .RequestId = result.RequestId,
                        .ProjectGuid = result.ProjectGuid,
                        .CreatedAtUtc = DateTime.UtcNow,
                        .AppVersion = GetApplicationVersion(),
                        .TemplateVersion = result.TemplateVersion
                    }
                    File.WriteAllText(Path.Combine(stagingProjectSystemPath, "automation-creation.json"), JsonSerializer.Serialize(receipt, ReceiptJsonOptions), New UTF8Encoding(False))

                    ' The staging copy is validated before anything appears in the target folder,
                    ' so a failed build leaves only the staging folder for rollback to remove.
                    Dim stagingStatus = ProjectStatusService.GetStatus(stagingPath)
                    If Not stagingStatus.ProjectValid Then
                        ' The detail falls back from ValidationMessage to ErrorInfo.Details to
                        ' ErrorInfo.Message, whichever is first non-null.
                        Dim validationDetail = If(stagingStatus.ValidationMessage, If(stagingStatus.ErrorInfo?.Details, stagingStatus.ErrorInfo?.Message))
                        Throw New ProjectCreationException("PROJECT_VALIDATION_FAILED", "The generated project did not pass validation.", validationDetail)
                    End If

                    Directory.Move(
                        stagingProjectSystemPath,
                        Path.Combine(result.ProjectPath, "PRSYS"))
                    ' Set right after the move so that any later failure also removes the
                    ' published PRSYS folder and entry file.
                    publishedProjectSystemFolder = True
                    File.WriteAllText(Path.Combine(result.ProjectPath, "DossierStart.arsdc"), String.Empty, New UTF8Encoding(False))
                    ' After the move the staging folder is an empty shell; clearing stagingPath
                    ' stops rollback from touching it again.
                    If Directory.Exists(stagingPath) Then Directory.Delete(stagingPath, True)
                    stagingPath = Nothing
                End Using

                ' This second validation runs after the lock has been released and checks the
                ' published layout, including the entry file.
                result.Status = ProjectStatusService.GetStatus(result.ProjectPath)
                If Not result.Status.ProjectValid Then
                    Throw New ProjectCreationException("PROJECT_VALIDATION_FAILED", "The published project did not pass validation.")
                End If

                result.Success = True
                result.Created = True
                result.Properties = result.Status.Properties
                operationContext.Report("create-project.complete", 0L, 0L, "")
                Return result
            Catch ex As OperationCanceledException
                RollBackCreatedProject(result.ProjectPath, stagingPath, publishedProjectSystemFolder, targetCreatedByThisCall)
                Throw
            Catch ex As ProjectCreationException
                RollBackCreatedProject(result.ProjectPath, stagingPath, publishedProjectSystemFolder, targetCreatedByThisCall)
                result.ErrorInfo = ProjectStatusService.CreateError(ex.Code, ex.Message, ex.Details)
                Return result
            Catch ex As IOException When Not lockAcquiredByThisCall AndAlso File.Exists(Path.Combine(result.ProjectPath, ".selmeto-create.lock"))
                RollBackCreatedProject(result.ProjectPath, stagingPath, publishedProjectSystemFolder, targetCreatedByThisCall)
                result.ErrorInfo = ProjectStatusService.CreateError(
                    "CREATION_IN_PROGRESS",
                    "Another create-project operation is already using this folder.",
                    ex.Message)
                Return result
            Catch ex As Exception
                RollBackCreatedProject(result.ProjectPath, stagingPath, publishedProjectSystemFolder, targetCreatedByThisCall)
                result.ErrorInfo = ProjectStatusService.CreateError("CREATE_PROJECT_FAILED", "The project could not be created.", ex.Message)
                Return result
            End Try
        End Function

        ''' <summary>
        ''' Carries the error code and optional details that the ProjectCreationException handler in
        ''' CreateProject copies into the result's ErrorInfo.
        ''' </summary>
        Private NotInheritable Class ProjectCreationException
            Inherits Exception
            Public Sub New(code As String, message As String, Optional details As String = Nothing)
                MyBase.New(message)
                Me.Code = code
                Me.Details = details
            End Sub
            Public ReadOnly Property Code As String
            Public ReadOnly Property Details As String
        End Class

        ''' <summary>
        ''' A receipt whose RequestId matches ordinally, so case matters, makes the call an
        ''' idempotent replay that reports the stored GUID and template version with Created =
        ''' False. A missing or unreadable receipt, or a different ID, yields
        ''' PROJECT_ALREADY_EXISTS.
        ''' </summary>
        Private Shared Function ResolveExistingProject(result As CreateProjectResult,
                                                       status As ProjectStatusResult) As CreateProjectResult
            Dim receipt = ReadReceipt(Path.Combine(result.ProjectPath, "PRSYS", "automation-creation.json"))
            If receipt IsNot Nothing AndAlso String.Equals(receipt.RequestId, result.RequestId, StringComparison.Ordinal) Then
                ' A run that stopped after moving PRSYS but before writing the entry file leaves
                ' exactly this state, so the replay writes the file and re-reads the status.
                If Not status.EntryFileExists Then
                    Try
                        File.WriteAllText(Path.Combine(result.ProjectPath, "DossierStart.arsdc"), String.Empty, New UTF8Encoding(False))
                        status = ProjectStatusService.GetStatus(result.ProjectPath)
                    Catch ex As Exception
                        result.Status = status
                        result.ErrorInfo = ProjectStatusService.CreateError(
                            "PROJECT_FINALIZATION_FAILED",
                            "The existing idempotent project could not be finalized.",
                            ex.Message)
                        Return result
                    End Try
                End If

                result.Success = True
                result.ProjectGuid = receipt.ProjectGuid
                result.TemplateVersion = receipt.TemplateVersion
                result.Created = False
                result.IdempotentReplay = True
                result.Status = status
                result.Properties = status.Properties
                Return result
            End If

            result.Status = status
            result.ErrorInfo = ProjectStatusService.CreateError("PROJECT_ALREADY_EXISTS", "A project already exists at the target path.", Nothing)
            Return result
        End Function

        ''' <summary>
        ''' Deletes only top-level folders whose full path starts with
        ''' "&lt;project&gt;\.selmeto-create-".
        ''' </summary>
        Private Shared Sub CleanupAbandonedStagingDirectories(projectPath As String)
            ' Only directories are enumerated, so the lock file is never matched; the prefix check
            ' keeps deletion to direct children of the project folder and compares without regard
            ' to case.
            For Each stagingDirectory In Directory.EnumerateDirectories(projectPath, ".selmeto-create-*", SearchOption.TopDirectoryOnly)
                Dim fullStagingDirectory = Path.GetFullPath(stagingDirectory)
                Dim expectedPrefix = Path.GetFullPath(projectPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar & ".selmeto-create-"
                If fullStagingDirectory.StartsWith(expectedPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Directory.Delete(fullStagingDirectory, True)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing both when the file is missing and when it cannot be read or parsed, so
        ''' callers treat a corrupt receipt like no receipt.
        ''' </summary>
        Private Shared Function ReadReceipt(receiptPath As String) As ProjectCreationReceipt
            If Not File.Exists(receiptPath) Then
                Return Nothing
            End If
            Try
                Return JsonSerializer.Deserialize(Of ProjectCreationReceipt)(File.ReadAllText(receiptPath), ReceiptJsonOptions)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Candidates are tried in order: the explicit asset directory, the application base
        ''' directory, then the executing assembly's folder. The first folder holding both asset
        ''' files wins, and Distinct avoids probing the same folder twice under different casing.
        ''' </summary>
        Private Shared Function ResolveAssetDirectory(assetDirectory As String) As String
            Dim candidates As New List(Of String)
            If Not String.IsNullOrWhiteSpace(assetDirectory) Then
                candidates.Add(Path.GetFullPath(assetDirectory))
            End If
            candidates.Add(AppContext.BaseDirectory)
            Dim executableDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            If Not String.IsNullOrWhiteSpace(executableDirectory) Then
                candidates.Add(executableDirectory)
            End If

            For Each candidate In candidates.Distinct(StringComparer.OrdinalIgnoreCase)
                If File.Exists(Path.Combine(candidate, "Default.db")) AndAlso
                   File.Exists(Path.Combine(candidate, "TemplateEAEUDossier_v9.xml")) Then
                    Return candidate
                End If
            Next

            Return candidates(0)
        End Function

        ''' <summary>
        ''' Scans at most the first ten lines for "VERSION=" and returns the text after it up to any
        ''' "--&gt;", trimmed; a line "&lt;!-- VERSION=1.2 --&gt;" yields "1.2". If no line matches,
        ''' the fixed "0009" is returned.
        ''' </summary>
        Private Shared Function ReadTemplateVersion(templatePath As String) As String
            Using reader As New StreamReader(templatePath, Encoding.UTF8, True)
                For index = 0 To 9
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit For
                    Dim versionStart = line.IndexOf("VERSION=", StringComparison.OrdinalIgnoreCase)
                    If versionStart >= 0 Then
                        Dim versionValue = line.Substring(versionStart + "VERSION=".Length)
                        Dim commentStart = versionValue.IndexOf("-->", StringComparison.Ordinal)
                        If commentStart >= 0 Then versionValue = versionValue.Substring(0, commentStart)
                        Return versionValue.Trim()
                    End If
                Next
            End Using
            Return "0009"
        End Function

        Private Shared Function GetApplicationVersion() As String
            ' Appending "" turns a missing assembly version into an empty string instead of
            ' Nothing.
            Return Assembly.GetExecutingAssembly().GetName().Version?.ToString() & ""
        End Function

        ''' <summary>
        ''' Each step is wrapped in its own Try with errors ignored, so a failed cleanup neither
        ''' stops later steps nor replaces the error the caller reports.
        ''' </summary>
        Private Shared Sub RollBackCreatedProject(projectPath As String,
                                                  stagingPath As String,
                                                  publishedProjectSystemFolder As Boolean,
                                                  targetCreatedByThisCall As Boolean)
            Try
                If Not String.IsNullOrWhiteSpace(stagingPath) AndAlso Directory.Exists(stagingPath) Then
                    Directory.Delete(stagingPath, True)
                End If
            Catch
            End Try

            ' PRSYS and the entry file are removed only when this call published them, so a
            ' project that was already there is never deleted.
            If publishedProjectSystemFolder Then
                Try
                    Dim projectSystemPath = Path.Combine(projectPath, "PRSYS")
                    If Directory.Exists(projectSystemPath) Then
                        Directory.Delete(projectSystemPath, True)
                    End If
                    Dim startFile = Path.Combine(projectPath, "DossierStart.arsdc")
                    If File.Exists(startFile) Then
                        File.Delete(startFile)
                    End If
                Catch
                End Try
            End If

            ' The target folder is removed only if this call created it and it is now empty, so
            ' files added by others stay in place.
            If targetCreatedByThisCall Then
                Try
                    If Directory.Exists(projectPath) AndAlso Not Directory.EnumerateFileSystemEntries(projectPath).Any() Then
                        Directory.Delete(projectPath)
                    End If
                Catch
                End Try
            End If
        End Sub
    End Class
End Namespace
