' Works out where a project's service files live and moves files out of older layouts into the
' current one. The current layout keeps service files under PRSYS and the backup descriptions file
' under BACKUPVERSIONS. Files in the project root or under ServiceXML are still found. The read
' resolvers check the current location first, then the older one. After a successful save,
' MigrateLegacyProjectFilesAfterSuccessfulSave copies or moves older files into the target
' folder's current layout through TransferLegacyFile. TransferLegacyFile never overwrites a
' differing file; it renames the incoming copy with an old_ prefix instead.
Imports System.IO

Public NotInheritable Class ProjectServiceFileStorage

    Public Const ProjectSystemFolderName As String = "PRSYS"
    Public Const BackupVersionsFolderName As String = "BACKUPVERSIONS"
    Public Const LegacyServiceXmlFolderName As String = "ServiceXML"
    Public Const WorkspaceDesktopFileName As String = "WorkspaceDesktop.json"
    Public Const BackupDescriptionsFileName As String = "BackUpDescriptions.xml"

    Private Sub New()
    End Sub

    Public Shared Function GetProjectSystemFilePath(context As ProjectContext, fileName As String) As String
        Return GetProjectSystemFilePath(GetProjectFolder(context), fileName)
    End Function

    Public Shared Function GetProjectSystemFilePath(projectFolder As String, fileName As String) As String
        Return Path.Combine(projectFolder, ProjectSystemFolderName, fileName)
    End Function

    Public Shared Function GetBackupVersionsFilePath(context As ProjectContext, fileName As String) As String
        Return GetBackupVersionsFilePath(GetProjectFolder(context), fileName)
    End Function

    Public Shared Function GetBackupVersionsFilePath(projectFolder As String, fileName As String) As String
        Return Path.Combine(projectFolder, BackupVersionsFolderName, fileName)
    End Function

    Public Shared Function ResolveProjectSystemFileForRead(context As ProjectContext, fileName As String) As String
        Return ResolveProjectSystemFileForRead(GetProjectFolder(context), fileName)
    End Function

    ''' <summary>
    ''' Order is PRSYS, then ServiceXML. When neither file exists, the PRSYS path is returned
    ''' anyway, so the result is never empty and points at a file that may not exist yet.
    ''' </summary>
    Public Shared Function ResolveProjectSystemFileForRead(projectFolder As String, fileName As String) As String
        Dim canonicalPath = GetProjectSystemFilePath(projectFolder, fileName)
        If File.Exists(canonicalPath) Then
            Return canonicalPath
        End If

        Dim legacyPath = Path.Combine(projectFolder, LegacyServiceXmlFolderName, fileName)
        If File.Exists(legacyPath) Then
            Return legacyPath
        End If

        Return canonicalPath
    End Function

    Public Shared Function ResolveWorkspaceDesktopFileForRead(projectFolder As String) As String
        Dim canonicalPath = GetProjectSystemFilePath(projectFolder, WorkspaceDesktopFileName)
        If File.Exists(canonicalPath) Then
            Return canonicalPath
        End If

        ' Older projects kept the workspace desktop file directly in the project root rather than
        ' under a subfolder.
        Dim legacyPath = Path.Combine(projectFolder, WorkspaceDesktopFileName)
        If File.Exists(legacyPath) Then
            Return legacyPath
        End If

        Return canonicalPath
    End Function

    Public Shared Function ResolveWorkspaceDesktopFileForRead(context As ProjectContext) As String
        Return ResolveWorkspaceDesktopFileForRead(GetProjectFolder(context))
    End Function

    Public Shared Function ResolveBackupDescriptionsFileForRead(projectFolder As String) As String
        Dim canonicalPath = GetBackupVersionsFilePath(projectFolder, BackupDescriptionsFileName)
        If File.Exists(canonicalPath) Then
            Return canonicalPath
        End If

        ' The older location is ServiceXML, not a root file, while the current location is
        ' BACKUPVERSIONS rather than PRSYS.
        Dim legacyPath = Path.Combine(projectFolder, LegacyServiceXmlFolderName, BackupDescriptionsFileName)
        If File.Exists(legacyPath) Then
            Return legacyPath
        End If

        Return canonicalPath
    End Function

    Public Shared Function ResolveBackupDescriptionsFileForRead(context As ProjectContext) As String
        Return ResolveBackupDescriptionsFileForRead(GetProjectFolder(context))
    End Function

    Public Shared Sub RemoveLegacyWorkspaceDesktopFileAfterSuccessfulSave(projectFolder As String)
        If String.IsNullOrWhiteSpace(projectFolder) Then
            Return
        End If

        Dim canonicalPath = GetProjectSystemFilePath(projectFolder, WorkspaceDesktopFileName)
        Dim legacyPath = Path.Combine(projectFolder, WorkspaceDesktopFileName)
        ' The root copy is deleted only when the PRSYS copy also exists, so the last readable copy
        ' is never removed.
        If File.Exists(canonicalPath) AndAlso File.Exists(legacyPath) Then
            File.Delete(legacyPath)
        End If
    End Sub

    Public Shared Sub MigrateLegacyProjectFilesAfterSuccessfulSave(sourceProjectFolder As String, targetProjectFolder As String)
        If String.IsNullOrWhiteSpace(sourceProjectFolder) OrElse String.IsNullOrWhiteSpace(targetProjectFolder) Then
            Return
        End If

        ' Both folders are made absolute and stripped of trailing separators before they are
        ' compared, so "C:\P\" and "C:\P" count as the same folder.
        Dim sourceRoot = NormalizeProjectFolder(sourceProjectFolder)
        Dim targetRoot = NormalizeProjectFolder(targetProjectFolder)
        If Not Directory.Exists(sourceRoot) Then
            Return
        End If

        ' When source and target are the same folder, files are moved. When they differ, for
        ' example on a save to a new folder, files are copied and the source project is left
        ' untouched.
        Dim deleteSourceFiles = String.Equals(sourceRoot, targetRoot, StringComparison.OrdinalIgnoreCase)

        Dim legacyDesktopPath = Path.Combine(sourceRoot, WorkspaceDesktopFileName)
        If File.Exists(legacyDesktopPath) Then
            TransferLegacyFile(
                legacyDesktopPath,
                GetProjectSystemFilePath(targetRoot, WorkspaceDesktopFileName),
                deleteSourceFiles)
        End If

        Dim sourceServiceXmlFolder = Path.Combine(sourceRoot, LegacyServiceXmlFolderName)
        If Directory.Exists(sourceServiceXmlFolder) Then
            ' The walk is recursive. Subfolder structure is kept under PRSYS, so
            ' ServiceXML\a\x.xml becomes PRSYS\a\x.xml.
            For Each sourceFilePath In Directory.GetFiles(sourceServiceXmlFolder, "*", SearchOption.AllDirectories)
                Dim relativePath = Path.GetRelativePath(sourceServiceXmlFolder, sourceFilePath)
                Dim destinationPath As String
                ' A backup descriptions file found at any depth is sent to
                ' BACKUPVERSIONS\BackUpDescriptions.xml, flattening its subfolder.
                If String.Equals(Path.GetFileName(sourceFilePath), BackupDescriptionsFileName, StringComparison.OrdinalIgnoreCase) Then
                    destinationPath = GetBackupVersionsFilePath(targetRoot, BackupDescriptionsFileName)
                Else
                    destinationPath = Path.Combine(targetRoot, ProjectSystemFolderName, relativePath)
                End If

                TransferLegacyFile(sourceFilePath, destinationPath, deleteSourceFiles)
            Next

            ' Cleanup runs only after a move. Anything left behind, such as files that could not
            ' be moved, keeps its folders from being deleted.
            If deleteSourceFiles Then
                TryDeleteDirectoryIfEmpty(sourceServiceXmlFolder)
            End If
        End If
    End Sub

    Private Shared Function TransferLegacyFile(sourcePath As String, canonicalDestinationPath As String, moveSourceFile As Boolean) As String
        ' The destination folder is created first, so moves and copies into a fresh PRSYS or
        ' BACKUPVERSIONS folder succeed.
        Directory.CreateDirectory(Path.GetDirectoryName(canonicalDestinationPath))
        Dim destinationPath = canonicalDestinationPath
        If File.Exists(destinationPath) Then
            ' An identical file already at the destination counts as already migrated. The source
            ' is only deleted when moving, and nothing is written.
            If FilesHaveSameContent(sourcePath, destinationPath) Then
                If moveSourceFile Then
                    File.Delete(sourcePath)
                End If
                Return destinationPath
            End If

            ' A destination with different content is kept as is. The incoming file goes to an
            ' old_ name beside it, so File.Move and File.Copy with overwrite False never hit an
            ' existing file.
            destinationPath = GetAvailableLegacyPath(canonicalDestinationPath)
        End If

        If moveSourceFile Then
            File.Move(sourcePath, destinationPath)
        Else
            File.Copy(sourcePath, destinationPath, overwrite:=False)
        End If

        Return destinationPath
    End Function

    Private Shared Function GetAvailableLegacyPath(canonicalPath As String) As String
        Dim folder = Path.GetDirectoryName(canonicalPath)
        Dim fileName = Path.GetFileName(canonicalPath)
        ' Candidate names are tried in turn. For x.xml they are old_x.xml, then
        ' old_x_<timestamp>.xml, then old_x_<timestamp>_1.xml, _2 and so on, until a name is free.
        Dim legacyPath = Path.Combine(folder, "old_" & fileName)
        If Not File.Exists(legacyPath) Then
            Return legacyPath
        End If

        Dim baseName = Path.GetFileNameWithoutExtension(fileName)
        Dim extension = Path.GetExtension(fileName)
        ' The invariant culture and millisecond precision keep the timestamp digits-only and make
        ' a second collision unlikely. The counter loop below still covers one.
        Dim timestamp = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", Globalization.CultureInfo.InvariantCulture)
        legacyPath = Path.Combine(folder, $"old_{baseName}_{timestamp}{extension}")

        Dim duplicateIndex = 1
        While File.Exists(legacyPath)
            legacyPath = Path.Combine(folder, $"old_{baseName}_{timestamp}_{duplicateIndex.ToString(Globalization.CultureInfo.InvariantCulture)}{extension}")
            duplicateIndex += 1
        End While

        Return legacyPath
    End Function

    Private Shared Function FilesHaveSameContent(firstPath As String, secondPath As String) As Boolean
        Dim firstInfo As New FileInfo(firstPath)
        Dim secondInfo As New FileInfo(secondPath)
        ' Different lengths settle the question without opening either file.
        If firstInfo.Length <> secondInfo.Length Then
            Return False
        End If

        ' An upper bound of 81919 gives 81920-byte buffers, the same size as the stream buffers.
        Dim firstBuffer(81919) As Byte
        Dim secondBuffer(81919) As Byte
        Using firstStream As New FileStream(firstPath, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, FileOptions.SequentialScan)
            Using secondStream As New FileStream(secondPath, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, FileOptions.SequentialScan)
                Do
                    Dim firstRead = firstStream.Read(firstBuffer, 0, firstBuffer.Length)
                    Dim secondRead = secondStream.Read(secondBuffer, 0, secondBuffer.Length)
                    ' Both streams are read in step. A differing chunk size is treated as a
                    ' mismatch. Both returning 0 at once means every earlier chunk matched byte
                    ' for byte.
                    If firstRead <> secondRead Then
                        Return False
                    End If
                    If firstRead = 0 Then
                        Return True
                    End If

                    For byteIndex = 0 To firstRead - 1
                        If firstBuffer(byteIndex) <> secondBuffer(byteIndex) Then
                            Return False
                        End If
                    Next
                Loop
            End Using
        End Using
    End Function

    Private Shared Sub TryDeleteDirectoryIfEmpty(directoryPath As String)
        Try
            ' Children are handled first, so a folder that holds only empty subfolders becomes
            ' empty itself and can be removed in the same pass.
            For Each childDirectory In Directory.GetDirectories(directoryPath)
                TryDeleteDirectoryIfEmpty(childDirectory)
            Next

            ' A non-recursive delete is used, and only after this emptiness check, so folders that
            ' still hold files are kept.
            If Not Directory.EnumerateFileSystemEntries(directoryPath).Any() Then
                Directory.Delete(directoryPath, False)
            End If
        Catch ex As IOException
            DossierDiagnosticLog.Step("ProjectServiceFileStorage", "legacy_service_directory_cleanup.warning", directoryPath, ex.ToString())
        Catch ex As UnauthorizedAccessException
            DossierDiagnosticLog.Step("ProjectServiceFileStorage", "legacy_service_directory_cleanup.warning", directoryPath, ex.ToString())
        End Try
    End Sub

    Private Shared Function NormalizeProjectFolder(projectFolder As String) As String
        Return Path.GetFullPath(projectFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' A null context throws. An empty ProjectFolder is passed through unchecked, so the path
    ''' methods then build paths relative to the current directory.
    ''' </summary>
    Private Shared Function GetProjectFolder(context As ProjectContext) As String
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        Return context.ProjectFolder
    End Function

End Class
