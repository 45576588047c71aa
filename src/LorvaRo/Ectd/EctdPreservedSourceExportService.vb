' Copies a project's preserved eCTD source tree to a new folder or ZIP file outside the project,
' without writing into the source. Export checks the project and paths and can verify SHA-256
' integrity. It then scans the source into a sorted inventory and writes everything to a hidden
' staging item beside the destination. After a rescan confirms nothing changed, the staging item
' is moved onto the destination in one step. An existing destination is accepted only if it is an
' empty folder or a zero-length file; it is deleted just before the move and recreated if the
' export fails.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace Ectd

    ''' <summary>
    ''' Exports the immutable preserved eCTD source as a folder or ZIP archive.
    ''' </summary>
    Public NotInheritable Class EctdPreservedSourceExportService

        ''' <summary>
        ''' Used for every FileStream buffer and for CopyStream's read buffer: 1 MiB per stream and
        ''' per copy call.
        ''' </summary>
        Private Const BufferSize As Integer = 1024 * 1024

        ''' <summary>
        ''' Records what InspectTarget found at the destination before work began, so
        ''' PrepareTargetForAtomicPublish can detect a change and RestoreEmptyTarget knows what to
        ''' put back.
        ''' </summary>
        Private Enum ExistingTargetState
            Missing
            EmptyDirectory
            EmptyFile
        End Enum

        ''' <summary>
        ''' Snapshot of one source file taken during the scan. Length and write time are compared
        ''' later by VerifySourceFileUnchanged and ValidateInventoryUnchanged to detect edits made
        ''' during the export.
        ''' </summary>
        Private NotInheritable Class SourceFileRecord

            Public Property FullPath As String = String.Empty

            ''' <summary>
            ''' Forward-slash path relative to the source root, with no leading slash. It is used as
            ''' the ZIP entry name and to rebuild the path under staging.
            ''' </summary>
            Public Property RelativePath As String = String.Empty

            Public Property Length As Long

            Public Property LastWriteTimeUtc As Date

        End Class

        ''' <summary>
        ''' Snapshot of one subdirectory. Validation compares only its relative path; its write time
        ''' is restored on folder export and stamped on ZIP directory entries.
        ''' </summary>
        Private NotInheritable Class SourceDirectoryRecord

            Public Property FullPath As String = String.Empty

            Public Property RelativePath As String = String.Empty

            Public Property LastWriteTimeUtc As Date

        End Class

        ''' <summary>
        ''' Result of one full scan. The root directory is not in Directories; its write time is
        ''' kept separately.
        ''' </summary>
        Private NotInheritable Class SourceInventory

            Public Property Files As New List(Of SourceFileRecord)()

            Public Property Directories As New List(Of SourceDirectoryRecord)()

            Public Property RootLastWriteTimeUtc As Date

            Public ReadOnly Property TotalBytes As Long
                Get
                    ' Recomputed on each read by summing file lengths, e.g. files of 10 and 20
                    ' bytes give 30. It serves as the progress total.
                    Return Files.Sum(Function(item) item.Length)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' All members are Shared, so instances are never created.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Exports the selected project's original eCTD source without mutating the project workspace.
        ''' </summary>
        Public Shared Function Export(request As EctdPreservedSourceExportRequest) As EctdPreservedSourceExportResult

            ' Builds a context of kind EctdPreservedSourceExport with all other arguments Nothing.
            Return Export(New DossierOperationContext(DossierOperationKind.EctdPreservedSourceExport, Nothing, Nothing, Nothing, Nothing, Nothing), request)

        End Function

        ''' <summary>
        ''' Exports the selected project's original eCTD source under one dossier operation.
        ''' </summary>
        Public Shared Function Export(operationContext As DossierOperationContext, request As EctdPreservedSourceExportRequest) As EctdPreservedSourceExportResult

            If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("ectd-preserved-export.prepare", 0, 0, String.Empty)

            Dim project = EctdProjectStore.ReadProject(request.ProjectFolder)

            ' Fails before any file system work when nothing was imported.
            If project.Sequences.Count = 0 Then
                Throw New InvalidOperationException("The dossier has no imported sequences to export.")
            End If

            operationContext.ThrowIfCancellationRequested()

            ' Both paths are made absolute, stripped of trailing separators and required to exist.
            ' The source must lie strictly below the project so that the component walk in
            ' RejectPathComponents only moves downward.
            Dim projectPath = NormalizeDirectoryPath(project.ProjectFolder, "Project folder")
            Dim sourcePath = NormalizeDirectoryPath(project.StoredSourcePath, "Preserved eCTD source")
            EnsureSourceInsideProject(projectPath, sourcePath)
            RejectReparsePoint(projectPath)
            RejectPathComponents(projectPath, sourcePath)

            ' Optional full hash check of the project before copying; any finding aborts the
            ' export.
            If request.RequireValidIntegrity Then

                operationContext.Report("ectd-preserved-export.verify-integrity", 0, 0, String.Empty)
                Dim integrityResult = EctdProjectIntegrityService.Verify(
                    projectPath,
                    New EctdProjectIntegrityOptions() With {.VerifySha256 = True},
                    operationContext)

                operationContext.ThrowIfCancellationRequested()

                If Not integrityResult.IsValid Then
                    Throw New InvalidDataException(
                        "The preserved eCTD source failed SHA-256 integrity verification and was not exported. " &
                        $"Findings: {integrityResult.Findings.Count}.")
                End If

                ' The project was read before verification ran. If the stored source path reported
                ' by the verifier differs, ignoring separator style and case, the source revision
                ' changed in between.
                If Not String.Equals(
                    project.SourceStoredRelativePath.Replace("\"c, "/"c),
                    integrityResult.SourceStoredRelativePath.Replace("\"c, "/"c),
                    StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException(
                        "The source revision changed during export. Reload the dossier and retry.")
                End If

            End If

            ' The destination must not be the project, the source, or anything inside either, so
            ' the export can never write into what it reads.
            Dim destinationPath = NormalizeDestinationPath(request.DestinationPath, request.Mode)
            EnsureDestinationOutsideProject(projectPath, sourcePath, destinationPath)

            ' Inspected before anything is created. A non-empty target, or a target of the wrong
            ' kind, throws here.
            Dim targetState = InspectTarget(destinationPath, request.Mode)
            Dim parentPath = Path.GetDirectoryName(destinationPath)

            ' A root destination such as "C:\" has no parent and is rejected.
            If String.IsNullOrWhiteSpace(parentPath) Then
                Throw New IOException("The export destination must have a parent directory.")
            End If

            ' Records whether the parent existed, so a failed export removes the parent only if
            ' this call created it and it is still empty.
            Dim parentCreated = Not Directory.Exists(parentPath)
            Directory.CreateDirectory(parentPath)
            RejectReparsePoint(parentPath)

            ' State read by the Catch block to decide which cleanup steps apply.
            Dim inventory As SourceInventory = Nothing
            Dim stagingPath As String = Nothing
            Dim published = False
            Dim targetPrepared = False

            Try

                operationContext.Report("ectd-preserved-export.scan", 0, 0, String.Empty)
                inventory = BuildInventory(sourcePath, operationContext)
                ' Staging sits in the same parent as the destination, so the final Move is a
                ' rename within one directory.
                stagingPath = CreateStagingPath(destinationPath, request.Mode)

                operationContext.ThrowIfCancellationRequested()

                If request.Mode = EctdPreservedSourceExportMode.Folder Then
                    ExportFolder(sourcePath, stagingPath, inventory, operationContext)
                Else
                    ExportZip(stagingPath, inventory, operationContext)
                End If

                ' Full rescan after copying. Any added, removed or altered file or directory fails
                ' the export before publishing.
                ValidateInventoryUnchanged(sourcePath, inventory, operationContext)

                operationContext.ThrowIfCancellationRequested()
                operationContext.Report(
                    "ectd-preserved-export.publish",
                    inventory.TotalBytes,
                    inventory.TotalBytes,
                    Path.GetFileName(destinationPath))

                operationContext.ThrowIfCancellationRequested()
                ' Re-checks the target and deletes an empty one. Directory.Move and File.Move fail
                ' when the destination exists, so this must come right before the move.
                PrepareTargetForAtomicPublish(destinationPath, request.Mode, targetState)
                targetPrepared = targetState <> ExistingTargetState.Missing

                If request.Mode = EctdPreservedSourceExportMode.Folder Then
                    Directory.Move(stagingPath, destinationPath)
                Else
                    File.Move(stagingPath, destinationPath)
                End If

                ' Once set, the Catch block no longer recreates the empty target that the move has
                ' replaced.
                published = True

                Dim result As New EctdPreservedSourceExportResult() With {
                    .ProjectFolder = projectPath,
                    .PreservedSourcePath = sourcePath,
                    .DestinationPath = destinationPath,
                    .Mode = request.Mode,
                    .OperationId = operationContext.OperationId,
                    .FileCount = inventory.Files.Count,
                    .DirectoryCount = inventory.Directories.Count,
                    .TotalBytes = inventory.TotalBytes,
                    .CompletedAtUtc = DateTimeOffset.UtcNow
                }

                operationContext.Report(
                    "ectd-preserved-export.complete",
                    inventory.TotalBytes,
                    inventory.TotalBytes,
                    destinationPath)

                Return result

            Catch
                ' stagingPath is still Nothing if the scan failed. The Exists checks return False
                ' for Nothing, so nothing is deleted.
                CleanupStaging(stagingPath, request.Mode)

                If targetPrepared AndAlso Not published Then
                    RestoreEmptyTarget(destinationPath, request.Mode)
                End If

                If parentCreated Then
                    TryDeleteEmptyDirectory(parentPath)
                End If

                Throw
            End Try

        End Function

        ''' <summary>
        ''' Depth-first walk with an explicit stack. Each directory and file is checked for reparse
        ''' points before it is recorded, and cancellation is checked per item.
        ''' </summary>
        Private Shared Function BuildInventory(sourcePath As String, operationContext As DossierOperationContext) As SourceInventory

            Dim inventory As New SourceInventory() With {
                .RootLastWriteTimeUtc = Directory.GetLastWriteTimeUtc(sourcePath)
            }

            Dim pendingDirectories As New Stack(Of String)()
            pendingDirectories.Push(sourcePath)

            While pendingDirectories.Count > 0

                operationContext.ThrowIfCancellationRequested()

                Dim currentPath = pendingDirectories.Pop()
                ' Subdirectories were already checked before being pushed, so this check is new
                ' only for the root on the first pass.
                RejectReparsePoint(currentPath)

                For Each directoryPath In Directory.EnumerateDirectories(currentPath, "*", SearchOption.TopDirectoryOnly).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase)

                    operationContext.ThrowIfCancellationRequested()
                    RejectReparsePoint(directoryPath)

                    inventory.Directories.Add(
                        New SourceDirectoryRecord() With {
                            .FullPath = directoryPath,
                            .RelativePath = NormalizeRelativePath(Path.GetRelativePath(sourcePath, directoryPath)),
                            .LastWriteTimeUtc = Directory.GetLastWriteTimeUtc(directoryPath)
                        })

                    pendingDirectories.Push(directoryPath)

                Next

                For Each filePath In Directory.EnumerateFiles(currentPath, "*", SearchOption.TopDirectoryOnly).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase)

                    operationContext.ThrowIfCancellationRequested()
                    RejectReparsePoint(filePath)

                    Dim fileInfo As New FileInfo(filePath)

                    inventory.Files.Add(
                        New SourceFileRecord() With {
                            .FullPath = filePath,
                            .RelativePath = NormalizeRelativePath(Path.GetRelativePath(sourcePath, filePath)),
                            .Length = fileInfo.Length,
                            .LastWriteTimeUtc = fileInfo.LastWriteTimeUtc
                        })

                Next

            End While

            ' The final sort by relative path makes two scans of an unchanged tree produce
            ' identical lists, which ValidateInventoryUnchanged compares index by index.
            inventory.Directories = inventory.Directories.OrderBy(Function(item) item.RelativePath, StringComparer.OrdinalIgnoreCase).ToList()
            inventory.Files = inventory.Files.OrderBy(Function(item) item.RelativePath, StringComparer.OrdinalIgnoreCase).ToList()

            Return inventory

        End Function

        ''' <summary>
        ''' Creates all directories first, then copies files, then restores directory times. Writing
        ''' files into a directory changes its write time, so directory times are set only after all
        ''' files are in place.
        ''' </summary>
        Private Shared Sub ExportFolder(
            sourcePath As String,
            stagingPath As String,
            inventory As SourceInventory,
            operationContext As DossierOperationContext)

            Directory.CreateDirectory(stagingPath)

            For Each directoryRecord In inventory.Directories

                operationContext.ThrowIfCancellationRequested()
                Directory.CreateDirectory(ToDestinationPath(stagingPath, directoryRecord.RelativePath))

            Next

            Dim completedBytes As Long = 0

            For Each sourceFile In inventory.Files

                operationContext.ThrowIfCancellationRequested()
                Dim destinationPath = ToDestinationPath(stagingPath, sourceFile.RelativePath)
                Directory.CreateDirectory(Path.GetDirectoryName(destinationPath))
                CopyFile(sourceFile, destinationPath, completedBytes, inventory.TotalBytes, operationContext)
                ' Set after the output stream is closed, because writing to the file updates its
                ' write time.
                File.SetLastWriteTimeUtc(destinationPath, sourceFile.LastWriteTimeUtc)

            Next

            ' Deepest first: entries with more slashes come first, then longer paths, e.g.
            ' "m1/a/b" before "m1/a" before "m1". The staging root is stamped last with the source
            ' root's time.
            For Each directoryRecord In inventory.Directories.OrderByDescending(Function(item) item.RelativePath.Count(Function(character) character = "/"c)).ThenByDescending(Function(item) item.RelativePath.Length)

                Directory.SetLastWriteTimeUtc(ToDestinationPath(stagingPath, directoryRecord.RelativePath), directoryRecord.LastWriteTimeUtc)

            Next

            Directory.SetLastWriteTimeUtc(stagingPath, inventory.RootLastWriteTimeUtc)

        End Sub

        ''' <summary>
        ''' Writes one ZIP file at the staging path. leaveOpen is False, so disposing the archive
        ''' writes the central directory and then closes the stream. Entry names are UTF-8.
        ''' </summary>
        Private Shared Sub ExportZip(
            stagingPath As String,
            inventory As SourceInventory,
            operationContext As DossierOperationContext)

            Dim completedBytes As Long = 0

            ' CreateNew makes the write fail if something already occupies the staging path.
            Using archiveStream As New FileStream(
                stagingPath,
                FileMode.CreateNew,
                FileAccess.ReadWrite,
                FileShare.None,
                BufferSize,
                FileOptions.SequentialScan)

                Using archive As New ZipArchive(
                    archiveStream,
                    ZipArchiveMode.Create,
                    False,
                    Encoding.UTF8)

                    For Each directoryRecord In inventory.Directories

                        operationContext.ThrowIfCancellationRequested()
                        ' Trimming and re-appending guarantees exactly one trailing slash, which
                        ' marks a directory entry in a ZIP archive.
                        Dim entry = archive.CreateEntry(directoryRecord.RelativePath.TrimEnd("/"c) & "/")
                        entry.LastWriteTime = ToZipTimestamp(directoryRecord.LastWriteTimeUtc)

                    Next

                    For Each sourceFile In inventory.Files

                        operationContext.ThrowIfCancellationRequested()
                        Dim entry = archive.CreateEntry(sourceFile.RelativePath, CompressionLevel.Optimal)
                        entry.LastWriteTime = ToZipTimestamp(sourceFile.LastWriteTimeUtc)

                        Using inputStream As New FileStream(
                            sourceFile.FullPath,
                            FileMode.Open,
                            FileAccess.Read,
                            FileShare.Read,
                            BufferSize,
                            FileOptions.SequentialScan)

                            Using output = entry.Open()
                                CopyStream(
                                    inputStream,
                                    output,
                                    sourceFile,
                                    completedBytes,
                                    inventory.TotalBytes,
                                    operationContext,
                                    "ectd-preserved-export.zip")
                            End Using
                        End Using

                        ' Checked after the entry is written, so a file changed while it was being
                        ' read aborts the export.
                        VerifySourceFileUnchanged(sourceFile)

                    Next
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' CreateNew refuses to overwrite. Flush(True) forces the data to disk before the source is
        ''' re-checked. completedBytes is ByRef so progress accumulates across files.
        ''' </summary>
        Private Shared Sub CopyFile(
            source As SourceFileRecord,
            destinationPath As String,
            ByRef completedBytes As Long,
            totalBytes As Long,
            operationContext As DossierOperationContext)

            Using input As New FileStream(
                source.FullPath,
                FileMode.Open,
                FileAccess.Read,
                FileShare.Read,
                BufferSize,
                FileOptions.SequentialScan)

                Using output As New FileStream(
                    destinationPath,
                    FileMode.CreateNew,
                    FileAccess.Write,
                    FileShare.None,
                    BufferSize,
                    FileOptions.SequentialScan)

                    CopyStream(input, output, source, completedBytes, totalBytes, operationContext, "ectd-preserved-export.copy")
                    output.Flush(True)
                End Using
            End Using

            VerifySourceFileUnchanged(source)

        End Sub

        ''' <summary>
        ''' Copies in chunks of up to BufferSize bytes and reports cumulative progress after each
        ''' chunk, e.g. a 2.5 MiB file gives three reports. completedBytes carries over from earlier
        ''' files, so reports show overall progress against totalBytes.
        ''' </summary>
        Private Shared Sub CopyStream(
            input As Stream,
            output As Stream,
            source As SourceFileRecord,
            ByRef completedBytes As Long,
            totalBytes As Long,
            operationContext As DossierOperationContext,
            phase As String)

            Dim buffer(BufferSize - 1) As Byte

            Do
                operationContext.ThrowIfCancellationRequested()
                Dim bytesRead = input.Read(buffer, 0, buffer.Length)
                If bytesRead = 0 Then Exit Do
                output.Write(buffer, 0, bytesRead)
                completedBytes += bytesRead
                operationContext.Report(phase, completedBytes, totalBytes, source.RelativePath)
            Loop

        End Sub

        ''' <summary>
        ''' Rescans the whole source and compares it with the first scan. The comparison relies on
        ''' both lists being sorted the same way by BuildInventory.
        ''' </summary>
        Private Shared Sub ValidateInventoryUnchanged(
            sourcePath As String,
            expected As SourceInventory,
            operationContext As DossierOperationContext)

            Dim current = BuildInventory(sourcePath, operationContext)

            ' Differing counts mean something was added or removed, and would also make the
            ' index-based loops below invalid.
            If current.Files.Count <> expected.Files.Count OrElse
               current.Directories.Count <> expected.Directories.Count Then
                Throw New IOException("The preserved eCTD source changed while it was being exported.")
            End If

            For index = 0 To expected.Files.Count - 1

                Dim before = expected.Files(index)
                Dim after = current.Files(index)

                If Not String.Equals(before.RelativePath, after.RelativePath, StringComparison.OrdinalIgnoreCase) OrElse
                   before.Length <> after.Length OrElse
                   before.LastWriteTimeUtc <> after.LastWriteTimeUtc Then
                    Throw New IOException($"The preserved eCTD source changed while it was being exported: {before.RelativePath}")
                End If

            Next

            ' Directories are compared by name only, because their write times were not checked
            ' during copying.
            For index = 0 To expected.Directories.Count - 1
                If Not String.Equals(expected.Directories(index).RelativePath, current.Directories(index).RelativePath, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IOException("The preserved eCTD directory structure changed while it was being exported.")
                End If
            Next

        End Sub

        ''' <summary>
        ''' Compares existence, length and write time against the snapshot. File contents are not
        ''' hashed here.
        ''' </summary>
        Private Shared Sub VerifySourceFileUnchanged(record As SourceFileRecord)

            Dim current As New FileInfo(record.FullPath)

            If Not current.Exists OrElse
               current.Length <> record.Length OrElse
               current.LastWriteTimeUtc <> record.LastWriteTimeUtc Then
                Throw New IOException($"The preserved eCTD source changed while it was being exported: {record.RelativePath}")
            End If

        End Sub

        Private Shared Sub EnsureSourceInsideProject(projectPath As String, sourcePath As String)

            ' IsWithin is False for equal paths, so the equality test is what rejects a source
            ' that is the project folder itself.
            If PathsEqual(projectPath, sourcePath) OrElse Not IsWithin(projectPath, sourcePath) Then
                Throw New IOException("The preserved eCTD source is not inside the selected project.")
            End If

        End Sub

        Private Shared Sub EnsureDestinationOutsideProject(projectPath As String, sourcePath As String, destinationPath As String)

            If PathsEqual(destinationPath, projectPath) OrElse
               PathsEqual(destinationPath, sourcePath) OrElse
               IsWithin(projectPath, destinationPath) OrElse
               IsWithin(sourcePath, destinationPath) Then
                Throw New IOException("The export destination must be outside the project and its preserved eCTD source.")
            End If

        End Sub

        ''' <summary>
        ''' Folder mode accepts a missing path or an empty directory. ZIP mode accepts a missing
        ''' path or a zero-length file. A target of the other kind, or one with content, throws; an
        ''' existing target that is a reparse point also throws.
        ''' </summary>
        Private Shared Function InspectTarget(
            destinationPath As String,
            mode As EctdPreservedSourceExportMode) As ExistingTargetState

            If mode = EctdPreservedSourceExportMode.Folder Then

                If File.Exists(destinationPath) Then
                    Throw New IOException($"The folder export destination is an existing file: {destinationPath}")
                End If

                If Not Directory.Exists(destinationPath) Then Return ExistingTargetState.Missing

                RejectReparsePoint(destinationPath)

                If Directory.EnumerateFileSystemEntries(destinationPath).Any() Then
                    Throw New IOException($"The export destination folder is not empty: {destinationPath}")
                End If

                Return ExistingTargetState.EmptyDirectory

            Else

                If Directory.Exists(destinationPath) Then
                    Throw New IOException($"The ZIP export destination is an existing directory: {destinationPath}")
                End If

                If Not File.Exists(destinationPath) Then Return ExistingTargetState.Missing

                RejectReparsePoint(destinationPath)

                If New FileInfo(destinationPath).Length > 0 Then
                    Throw New IOException($"The ZIP export destination is not empty: {destinationPath}")
                End If

                Return ExistingTargetState.EmptyFile

            End If

        End Function

        Private Shared Sub PrepareTargetForAtomicPublish(
            destinationPath As String,
            mode As EctdPreservedSourceExportMode,
            expectedState As ExistingTargetState)

            ' Repeats the inspection right before publishing. If the target was created, filled or
            ' removed since the first check, the export stops.
            If InspectTarget(destinationPath, mode) <> expectedState Then
                Throw New IOException("The export destination changed while the export was being prepared.")
            End If

            ' A Missing target needs no preparation.
            If expectedState = ExistingTargetState.EmptyDirectory Then
                Directory.Delete(destinationPath, recursive:=False)
            ElseIf expectedState = ExistingTargetState.EmptyFile Then
                File.Delete(destinationPath)
            End If

        End Sub

        ''' <summary>
        ''' Builds a hidden sibling name such as ".out.zip.ectd-export-&lt;32 hex digits&gt;.tmp"
        ''' for ZIP mode, or the same without ".tmp" for folders. It tries up to 100 fresh GUIDs
        ''' before giving up.
        ''' </summary>
        Private Shared Function CreateStagingPath(
            destinationPath As String,
            mode As EctdPreservedSourceExportMode) As String

            Dim parentPath = Path.GetDirectoryName(destinationPath)
            Dim destinationName = Path.GetFileName(destinationPath)

            For attempt = 0 To 99

                Dim candidate = Path.Combine(
                    parentPath,
                    $".{destinationName}.ectd-export-{Guid.NewGuid():N}" &
                    If(mode = EctdPreservedSourceExportMode.Zip, ".tmp", String.Empty))

                If Not File.Exists(candidate) AndAlso Not Directory.Exists(candidate) Then
                    Return candidate
                End If

            Next

            Throw New IOException("Unable to allocate an export staging path.")

        End Function

        ''' <summary>
        ''' Errors are swallowed so that cleanup never replaces the exception that triggered it.
        ''' </summary>
        Private Shared Sub CleanupStaging(pathValue As String, mode As EctdPreservedSourceExportMode)

            Try
                If mode = EctdPreservedSourceExportMode.Folder Then
                    If Directory.Exists(pathValue) Then Directory.Delete(pathValue, recursive:=True)
                ElseIf File.Exists(pathValue) Then
                    File.Delete(pathValue)
                End If
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Puts back the empty folder or zero-length file deleted in PrepareTargetForAtomicPublish,
        ''' but only if nothing now occupies the path.
        ''' </summary>
        Private Shared Sub RestoreEmptyTarget(pathValue As String, mode As EctdPreservedSourceExportMode)

            Try
                If mode = EctdPreservedSourceExportMode.Folder Then
                    If Not Directory.Exists(pathValue) AndAlso Not File.Exists(pathValue) Then
                        Directory.CreateDirectory(pathValue)
                    End If
                ElseIf Not File.Exists(pathValue) AndAlso Not Directory.Exists(pathValue) Then
                    Using stream = File.Create(pathValue)
                    End Using
                End If
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Removes the directory only if it is empty; any error is ignored.
        ''' </summary>
        Private Shared Sub TryDeleteEmptyDirectory(pathValue As String)

            Try
                If Directory.Exists(pathValue) AndAlso Not Directory.EnumerateFileSystemEntries(pathValue).Any() Then
                    Directory.Delete(pathValue, recursive:=False)
                End If
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Checks the root and then each path step below it, e.g. root "C:\p" and descendant
        ''' "C:\p\src\seq" checks "C:\p", "C:\p\src" and "C:\p\src\seq".
        ''' </summary>
        Private Shared Sub RejectPathComponents(rootPath As String, descendantPath As String)

            RejectReparsePoint(rootPath)

            Dim relativePath = Path.GetRelativePath(rootPath, descendantPath)
            Dim cursor = rootPath

            For Each component In relativePath.Split(
                {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar},
                StringSplitOptions.RemoveEmptyEntries)

                cursor = Path.Combine(cursor, component)
                RejectReparsePoint(cursor)

            Next

        End Sub

        Private Shared Sub RejectReparsePoint(pathValue As String)

            ' File.GetAttributes throws if the path does not exist, so a missing path also stops
            ' the export.
            If (File.GetAttributes(pathValue) And FileAttributes.ReparsePoint) <> 0 Then
                Throw New IOException($"Reparse points are not supported for preserved eCTD export: {pathValue}")
            End If

        End Sub

        ''' <summary>
        ''' Trims whitespace, makes the path absolute and drops any trailing separator so the path
        ''' comparisons match. The directory must exist.
        ''' </summary>
        Private Shared Function NormalizeDirectoryPath(value As String, label As String) As String

            If String.IsNullOrWhiteSpace(value) Then Throw New IOException($"{label} is not available.")

            Dim result = Path.TrimEndingDirectorySeparator(Path.GetFullPath(value.Trim()))
            If Not Directory.Exists(result) Then Throw New DirectoryNotFoundException($"{label} was not found: {result}")
            Return result

        End Function

        Private Shared Function NormalizeDestinationPath(
            value As String,
            mode As EctdPreservedSourceExportMode) As String

            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("Export destination is required.", NameOf(value))
            ' Validating the mode here lets later code treat any non-Folder mode as Zip.
            If mode <> EctdPreservedSourceExportMode.Folder AndAlso mode <> EctdPreservedSourceExportMode.Zip Then
                Throw New ArgumentOutOfRangeException(NameOf(mode))
            End If

            ' Only folder paths lose a trailing separator; ZIP paths are kept as given.
            Dim result = Path.GetFullPath(value.Trim())
            If mode = EctdPreservedSourceExportMode.Folder Then
                result = Path.TrimEndingDirectorySeparator(result)
            End If

            Return result

        End Function

        ''' <summary>
        ''' Turns forward slashes back into the platform separator. GetFullPath resolves "..", so a
        ''' relative path such as "../x" resolves outside the root and is rejected.
        ''' </summary>
        Private Shared Function ToDestinationPath(rootPath As String, relativePath As String) As String

            Dim result = Path.GetFullPath(
                Path.Combine(rootPath, relativePath.Replace("/"c, Path.DirectorySeparatorChar)))

            If Not IsWithin(rootPath, result) Then
                Throw New IOException($"An exported relative path escaped the staging directory: {relativePath}")
            End If

            Return result

        End Function

        ''' <summary>
        ''' Converts a UTC time to local time, clamps it to the ZIP date range, 1980-01-01 through
        ''' 2107-12-31 23:59:58, and returns it with the local offset. For example, a file dated
        ''' 1970 is stored as 1980-01-01 00:00:00.
        ''' </summary>
        Private Shared Function ToZipTimestamp(value As Date) As DateTimeOffset

            Dim localValue = TimeZoneInfo.ConvertTimeFromUtc(
                Date.SpecifyKind(value, DateTimeKind.Utc), TimeZoneInfo.Local)
            Dim minimum As New Date(1980, 1, 1, 0, 0, 0, DateTimeKind.Unspecified)
            Dim maximum As New Date(2107, 12, 31, 23, 59, 58, DateTimeKind.Unspecified)

            localValue = Date.SpecifyKind(localValue, DateTimeKind.Unspecified)

            If localValue < minimum Then localValue = minimum
            If localValue > maximum Then localValue = maximum

            Return New DateTimeOffset(localValue, TimeZoneInfo.Local.GetUtcOffset(localValue))

        End Function

        Private Shared Function NormalizeRelativePath(value As String) As String

            ' Nothing becomes empty, and "m1\eu\a.xml" becomes "m1/eu/a.xml".
            Return If(value, String.Empty).Replace("\"c, "/"c).TrimStart("/"c)

        End Function

        Private Shared Function IsWithin(parentPath As String, candidatePath As String) As Boolean

            Dim parent = Path.TrimEndingDirectorySeparator(Path.GetFullPath(parentPath))
            Dim candidate = Path.GetFullPath(candidatePath)

            ' Appending a separator keeps "C:\proj2" from counting as inside "C:\proj" and makes a
            ' path not count as inside itself. The comparison ignores case.
            Return candidate.StartsWith(parent & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)

        End Function

        Private Shared Function PathsEqual(first As String, second As String) As Boolean

            ' Compares full paths without trailing separators, ignoring case, so "C:\P\" equals
            ' "c:\p".
            Return String.Equals(
                Path.TrimEndingDirectorySeparator(Path.GetFullPath(first)),
                Path.TrimEndingDirectorySeparator(Path.GetFullPath(second)),
                StringComparison.OrdinalIgnoreCase)

        End Function

    End Class

End Namespace
