Imports System.IO

''' <summary>
''' Records what each save step is about to change, before it changes it: an existing file gets a
''' backup copy, a missing file or folder is noted as missing, and callers may add their own
''' rollback actions. Compensate undoes every entry in reverse order. Only the first record of a
''' path counts, so a path protected twice is restored to its state before the save.
''' </summary>
Friend NotInheritable Class ProjectSaveCompensationJournal
    Implements IDisposable

    Private Enum EntryKind
        File
        Directory
        Rollback
    End Enum

    Private NotInheritable Class Entry
        Public Kind As EntryKind
        Public Path As String = String.Empty
        ''' <summary>
        ''' Empty when the file did not exist, so compensation deletes it instead of restoring it.
        ''' </summary>
        Public BackupPath As String = String.Empty
        Public Description As String = String.Empty
        Public Rollback As Action
    End Class

    Private ReadOnly syncRoot As New Object()
    Private ReadOnly entries As New List(Of Entry)
    Private ReadOnly protectedPaths As New HashSet(Of String)(If(OperatingSystem.IsWindows(), StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal))
    Private ReadOnly backupFolder As String = Path.Combine(Path.GetTempPath(), "LorvaRo", "SaveCompensation", Guid.NewGuid().ToString("N"))
    Private backupCount As Integer
    ''' <summary>
    ''' Set when a backup could not be put back, so Dispose leaves the backups on disk.
    ''' </summary>
    Private keepBackups As Boolean

    Public Sub ProtectFile(path As String)
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Путь защищаемого файла не может быть пустым.", NameOf(path))
        SyncLock syncRoot
            Dim key = "F|" & IO.Path.GetFullPath(path)
            If Not protectedPaths.Add(key) Then Return
            Dim entry As New Entry With {.Kind = EntryKind.File, .Path = path}
            Try
                If IO.File.Exists(path) Then
                    IO.Directory.CreateDirectory(backupFolder)
                    backupCount += 1
                    entry.BackupPath = IO.Path.Combine(backupFolder, backupCount.ToString("D6", Globalization.CultureInfo.InvariantCulture) & ".bak")
                    IO.File.Copy(path, entry.BackupPath, False)
                End If
            Catch
                ' Without a backup the step must not change the file, so the error reaches it and
                ' the path stays unprotected.
                protectedPaths.Remove(key)
                Throw
            End Try
            entries.Add(entry)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Records the folder and every missing parent, outermost first, so undo removes the
    ''' innermost first. A folder that already exists is not recorded.
    ''' </summary>
    Public Sub ProtectDirectoryCreation(path As String)
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Путь защищаемой папки не может быть пустым.", NameOf(path))
        SyncLock syncRoot
            Dim missing As New List(Of String)
            Dim current = IO.Path.GetFullPath(path)
            While Not String.IsNullOrEmpty(current) AndAlso Not IO.Directory.Exists(current)
                missing.Insert(0, current)
                current = IO.Path.GetDirectoryName(current)
            End While
            For Each folder In missing
                If protectedPaths.Add("D|" & folder) Then entries.Add(New Entry With {.Kind = EntryKind.Directory, .Path = folder})
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Protects everything a copy of sourcePath into targetPath can create or replace: the target
    ''' folders and each target file that has a counterpart in the source.
    ''' </summary>
    Public Sub ProtectDirectoryMerge(sourcePath As String, targetPath As String)
        If String.IsNullOrWhiteSpace(sourcePath) Then Throw New ArgumentException("Путь исходной папки не может быть пустым.", NameOf(sourcePath))
        If String.IsNullOrWhiteSpace(targetPath) Then Throw New ArgumentException("Путь целевой папки не может быть пустым.", NameOf(targetPath))
        ProtectDirectoryCreation(targetPath)
        If Not Directory.Exists(sourcePath) Then Return
        For Each sourceFolder In Directory.EnumerateDirectories(sourcePath, "*", SearchOption.AllDirectories)
            ProtectDirectoryCreation(Path.Combine(targetPath, Path.GetRelativePath(sourcePath, sourceFolder)))
        Next
        For Each sourceFile In Directory.EnumerateFiles(sourcePath, "*", SearchOption.AllDirectories)
            ProtectFile(Path.Combine(targetPath, Path.GetRelativePath(sourcePath, sourceFile)))
        Next
    End Sub

    Public Sub RegisterRollback(description As String, rollback As Action)
        If rollback Is Nothing Then Throw New ArgumentNullException(NameOf(rollback))
        SyncLock syncRoot
            entries.Add(New Entry With {.Kind = EntryKind.Rollback, .Description = If(description, String.Empty), .Rollback = rollback})
        End SyncLock
    End Sub

    ''' <summary>
    ''' Undoes the recorded entries, newest first. A failing entry is noted in Failures and the
    ''' others still run. The journal is empty afterwards, so a second call undoes nothing.
    ''' </summary>
    Public Function Compensate() As ProjectSaveCompensationResult
        Dim restoredFiles, deletedFiles, removedDirectories, revertedActions As Integer
        Dim failures As New List(Of String)
        SyncLock syncRoot
            Dim pending = entries.ToArray()
            entries.Clear()
            protectedPaths.Clear()
            For index = pending.Length - 1 To 0 Step -1
                Dim entry = pending(index)
                Try
                    Select Case entry.Kind
                        Case EntryKind.File
                            If entry.BackupPath.Length > 0 Then
                                Directory.CreateDirectory(Path.GetDirectoryName(entry.Path))
                                File.Copy(entry.BackupPath, entry.Path, True)
                                File.Delete(entry.BackupPath)
                                restoredFiles += 1
                            ElseIf File.Exists(entry.Path) Then
                                File.Delete(entry.Path)
                                deletedFiles += 1
                            End If
                        Case EntryKind.Directory
                            If Directory.Exists(entry.Path) Then
                                Directory.Delete(entry.Path, True)
                                removedDirectories += 1
                            End If
                        Case Else
                            entry.Rollback.Invoke()
                            revertedActions += 1
                    End Select
                Catch ex As Exception
                    failures.Add(Describe(entry) & ": " & ex.Message)
                    If entry.Kind = EntryKind.File AndAlso entry.BackupPath.Length > 0 AndAlso File.Exists(entry.BackupPath) Then keepBackups = True
                End Try
            Next
        End SyncLock
        Return New ProjectSaveCompensationResult(restoredFiles, deletedFiles, removedDirectories, revertedActions, failures)
    End Function

    ''' <summary>
    ''' Drops the backups. They are kept when one of them could not be restored, because it is then
    ''' the only copy of the file's earlier content.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock syncRoot
            If keepBackups OrElse Not Directory.Exists(backupFolder) Then Return
            Try
                Directory.Delete(backupFolder, True)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End SyncLock
    End Sub

    Private Shared Function Describe(entry As Entry) As String
        Select Case entry.Kind
            Case EntryKind.File
                If entry.BackupPath.Length > 0 Then Return "Restore file " & entry.Path & " (backup " & entry.BackupPath & ")"
                Return "Delete file " & entry.Path
            Case EntryKind.Directory
                Return "Remove directory " & entry.Path
            Case Else
                Return entry.Description
        End Select
    End Function
End Class
