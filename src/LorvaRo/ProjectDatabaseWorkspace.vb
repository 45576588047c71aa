' Keeps a single in-memory SQLite copy of one project database file and writes it back to disk.
' Load and LoadSnapshot copy a file into a fresh in-memory connection. Save, SaveCurrent and
' CreateSnapshot copy that memory out to a file through staged temporary files that are checked
' with quick_check and then moved over the target. The tree table is named TreeNodeData in memory
' and stroredTreeNodeData in files, and is renamed on each copy in or out. All state sits behind
' one lock. The current path, the last persisted path and hash, and the two counters only change
' together inside it.
Option Strict On
Option Explicit On

Imports System.Data.SQLite
Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.ExceptionServices

''' <summary>
''' Владеет одной рабочей SQLite-базой проекта в памяти и сохраняет ее в файл проекта.
''' </summary>
Public NotInheritable Class ProjectDatabaseWorkspace
    Implements IDisposable

    ''' <summary>
    ''' The working name is used in the in-memory database; the stored name is used in every file
    ''' this class writes.
    ''' </summary>
    Public Const WorkingTreeTableName As String = "TreeNodeData"
    Public Const StoredTreeTableName As String = "stroredTreeNodeData"

    ''' <summary>
    ''' One process-wide instance that callers can share.
    ''' </summary>
    Private Shared ReadOnly _sharedWorkspace As New ProjectDatabaseWorkspace()
    Private ReadOnly _syncRoot As New Object()
    Private _connection As SQLiteConnection
    Private _databasePath As String = String.Empty
    ''' <summary>
    ''' This hash and path pair lets a save skip writing when the same content would go to the same
    ''' file again. Both are cleared whenever the connection is replaced or closed, so the first
    ''' save after a load always writes.
    ''' </summary>
    Private _lastPersistedContentHash As String = String.Empty
    Private _lastPersistedPath As String = String.Empty
    Private _sourceLoadCount As Long
    Private _publishedSaveCount As Long
    Private _disposed As Boolean

    Public Shared ReadOnly Property SharedWorkspace As ProjectDatabaseWorkspace
        Get
            Return _sharedWorkspace
        End Get
    End Property

    Public ReadOnly Property CurrentDatabasePath As String
        Get
            SyncLock _syncRoot
                Return _databasePath
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Количество замен рабочей памяти файлом диска. В штатном сценарии резервные копии и сохранения этот счетчик не меняется.
    ''' </summary>
    Public ReadOnly Property SourceLoadCount As Long
        Get
            SyncLock _syncRoot
                Return _sourceLoadCount
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Количество фактически записанных изменений проекта в SQLite-файл.
    ''' </summary>
    Public ReadOnly Property PublishedSaveCount As Long
        Get
            SyncLock _syncRoot
                Return _publishedSaveCount
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' If the path is already loaded and open, the existing connection is returned without
    ''' rereading the disk. Otherwise the old connection is closed first and the file is copied into
    ''' a new memory database.
    ''' </summary>
    Public Function Load(databasePath As String) As SQLiteConnection
        Dim normalized = NormalizeDatabasePath(databasePath, NameOf(databasePath))
        SyncLock _syncRoot
            ThrowIfDisposed()
            ' Renaming again is harmless here: RenameTreeTable does nothing when no table has the
            ' stored name.
            If IsCurrentDatabase(normalized) Then
                NormalizeTreeTableForWorking(_connection)
                Return _connection
            End If

            ' The previous memory database is discarded before the new file is read. If the load
            ' then fails, the workspace is left with nothing loaded, not with the old project.
            CloseCurrentCore()

            Dim workingConnection = New SQLiteConnection("Data Source=:memory:;Version=3;")
            Try
                workingConnection.Open()
                Using sourceConnection = New SQLiteConnection(BuildFileConnectionString(normalized))
                    sourceConnection.Open()
                    ' The backup arguments copy all pages in a single step (-1), with no progress
                    ' callback and no retry delay.
                    sourceConnection.BackupDatabase(workingConnection, "main", "main", -1, Nothing, 0)
                End Using
                NormalizeTreeTableForWorking(workingConnection)

                _connection = workingConnection
                _databasePath = normalized
                _lastPersistedContentHash = String.Empty
                _lastPersistedPath = String.Empty
                ' Counts replacements of memory by a disk file. Saves never change this counter.
                _sourceLoadCount += 1
                Return _connection
            Catch
                workingConnection.Dispose()
                _connection = Nothing
                _databasePath = String.Empty
                Throw
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Loads a recovery file into memory but records the owner project's path as the current one. A
    ''' later Save(ownerPath, ...) then passes the path check and writes the restored content to the
    ''' real project file.
    ''' </summary>
    Public Function LoadSnapshot(snapshotPath As String, ownerDatabasePath As String) As SQLiteConnection
        Dim normalizedSnapshot = NormalizeDatabasePath(snapshotPath, NameOf(snapshotPath))
        Dim normalizedOwner = NormalizeDatabasePath(ownerDatabasePath, NameOf(ownerDatabasePath))

        SyncLock _syncRoot
            ThrowIfDisposed()
            ' The snapshot is checked before the current connection is closed. A damaged snapshot
            ' therefore throws and leaves the loaded project open.
            VerifyDatabaseFile(normalizedSnapshot)
            CloseCurrentCore()

            Dim snapshotConnection = New SQLiteConnection("Data Source=:memory:;Version=3;")
            Try
                snapshotConnection.Open()
                Using sourceConnection = New SQLiteConnection(BuildFileConnectionString(normalizedSnapshot))
                    sourceConnection.Open()
                    sourceConnection.BackupDatabase(snapshotConnection, "main", "main", -1, Nothing, 0)
                End Using
                NormalizeTreeTableForWorking(snapshotConnection)
                _connection = snapshotConnection
                _databasePath = normalizedOwner
                _lastPersistedContentHash = String.Empty
                _lastPersistedPath = String.Empty
                _sourceLoadCount += 1
                Return _connection
            Catch
                snapshotConnection.Dispose()
                _connection = Nothing
                _databasePath = String.Empty
                Throw
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' When another path is current, this calls Load while the lock is still held. Monitor locks
    ''' are re-entrant, so the nested SyncLock does not block.
    ''' </summary>
    Public Function GetConnection(databasePath As String) As SQLiteConnection
        Dim normalized = NormalizeDatabasePath(databasePath, NameOf(databasePath))
        SyncLock _syncRoot
            ThrowIfDisposed()
            If Not IsCurrentDatabase(normalized) Then Return Load(normalized)
            NormalizeTreeTableForWorking(_connection)
            Return _connection
        End SyncLock
    End Function

    ''' <summary>
    ''' Unlike the loading methods, a blank path returns False here instead of throwing. After
    ''' Dispose the answer is always False.
    ''' </summary>
    Public Function IsLoaded(databasePath As String) As Boolean
        If String.IsNullOrWhiteSpace(databasePath) Then Return False
        Dim normalized = Path.GetFullPath(databasePath)
        SyncLock _syncRoot
            Return Not _disposed AndAlso IsCurrentDatabase(normalized)
        End SyncLock
    End Function

    ''' <summary>
    ''' True only when the caller's connection is the exact instance held here and it belongs to the
    ''' given path. A connection from an earlier load of the same file gives False.
    ''' </summary>
    Public Function OwnsConnection(connection As SQLiteConnection, databasePath As String) As Boolean
        If connection Is Nothing OrElse String.IsNullOrWhiteSpace(databasePath) Then Return False
        Dim normalized = Path.GetFullPath(databasePath)
        SyncLock _syncRoot
            Return Not _disposed AndAlso
                   ReferenceEquals(_connection, connection) AndAlso
                   IsCurrentDatabase(normalized)
        End SyncLock
    End Function

    Public Function ContainsTable(databasePath As String, tableName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then
            Throw New ArgumentException("Имя таблицы не может быть пустым.", NameOf(tableName))
        End If

        ' This may replace the in-memory database with the file at databasePath if another project
        ' is currently loaded.
        Dim connection = GetConnection(databasePath)
        SyncLock _syncRoot
            Return TableExists(connection, tableName)
        End SyncLock
    End Function

    ''' <summary>
    ''' Refuses to write unless memory currently belongs to expectedDatabasePath. Because
    ''' SaveCurrentCore moves the current path to the destination, a save to a new file retargets
    ''' the workspace to that file.
    ''' </summary>
    Public Sub Save(expectedDatabasePath As String, destinationPath As String)
        Dim normalizedExpectedPath = NormalizeDatabasePath(expectedDatabasePath, NameOf(expectedDatabasePath))
        Dim normalizedDestination = NormalizeDatabasePath(destinationPath, NameOf(destinationPath))

        SyncLock _syncRoot
            ThrowIfDisposed()
            If Not IsCurrentDatabase(normalizedExpectedPath) Then
                Throw New InvalidOperationException(
                    "Рабочая SQLite-база не соответствует ожидаемому источнику. " &
                    "Ожидался путь: " & normalizedExpectedPath & ". " &
                    "Текущий путь: " & If(_databasePath, String.Empty) & ".")
            End If
            SaveCurrentCore(normalizedDestination)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Сохраняет текущую рабочую память в файл без перезагрузки ее с диска.
    ''' </summary>
    ''' <param name="destinationPath">Путь файла проекта, в котором должна оказаться рабочая копия.</param>
    Public Sub SaveCurrent(destinationPath As String)
        Dim normalizedDestination = NormalizeDatabasePath(destinationPath, NameOf(destinationPath))
        SyncLock _syncRoot
            ThrowIfDisposed()
            If _connection Is Nothing OrElse _connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("Рабочая SQLite-база не была загружена.")
            End If
            ' Unlike Save, no source path is checked; any open memory database is written to the
            ' destination.
            SaveCurrentCore(normalizedDestination)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes a verified copy of memory to destinationPath. The current path, the persisted hash
    ''' and the save counter are left unchanged.
    ''' </summary>
    Public Sub CreateSnapshot(expectedDatabasePath As String, destinationPath As String)
        Dim normalizedExpectedPath = NormalizeDatabasePath(expectedDatabasePath, NameOf(expectedDatabasePath))
        Dim normalizedDestination = NormalizeDatabasePath(destinationPath, NameOf(destinationPath))
        SyncLock _syncRoot
            ThrowIfDisposed()
            If Not IsCurrentDatabase(normalizedExpectedPath) Then
                Throw New InvalidOperationException("Рабочая SQLite-база не соответствует проекту recovery-снимка.")
            End If
            WriteNormalizedSnapshot(normalizedDestination, verifyPublishedFile:=True)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns False without closing anything when the path is blank or does not match the loaded
    ''' project. This lets a caller close only the project it owns.
    ''' </summary>
    Public Function Close(expectedDatabasePath As String) As Boolean
        If String.IsNullOrWhiteSpace(expectedDatabasePath) Then Return False
        Dim normalizedExpectedPath = Path.GetFullPath(expectedDatabasePath)
        SyncLock _syncRoot
            ThrowIfDisposed()
            If Not IsCurrentDatabase(normalizedExpectedPath) Then Return False
            CloseCurrentCore()
            Return True
        End SyncLock
    End Function

    Public Sub CloseCurrent()
        SyncLock _syncRoot
            ThrowIfDisposed()
            CloseCurrentCore()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Repeated calls return early. After disposal, every method that calls ThrowIfDisposed throws
    ''' ObjectDisposedException.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _syncRoot
            If _disposed Then Return
            CloseCurrentCore()
            _disposed = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' The save runs in steps. Memory is backed up into a local staging file, where the tree table
    ''' is renamed to its stored name, and that file is hashed. The file is then copied next to the
    ''' destination under a hidden .tmp name, checked with quick_check, and moved over the
    ''' destination. The saveStage value names the step that was running so a failure can report it.
    ''' </summary>
    Private Sub SaveCurrentCore(destinationPath As String)
        Dim saveStagingRoot = Path.Combine(ApplicationDataPaths.GetLocalRoot(), "SaveStaging")
        Dim localSnapshotPath = Path.Combine(saveStagingRoot, "arsdc-save-" & Guid.NewGuid().ToString("N") & ".sqlite")
        Dim stagedPath = String.Empty
        Dim sourcePath = _databasePath
        Dim saveStage = "CreateLocalStagingDirectory"
        Dim published = False
        Dim primaryFailure As Exception = Nothing
        Try
            Directory.CreateDirectory(saveStagingRoot)
            saveStage = "CreateLocalSnapshot"
            Using localSnapshot = New SQLiteConnection(BuildFileConnectionString(localSnapshotPath))
                localSnapshot.Open()
                _connection.BackupDatabase(localSnapshot, "main", "main", -1, Nothing, 0)
                ' The rename happens only in the copy. The in-memory database keeps TreeNodeData.
                NormalizeTreeTableForStorage(localSnapshot)
            End Using
            saveStage = "HashLocalSnapshot"
            Dim contentHash = ComputeFileSha256(localSnapshotPath)

            ' When the same file already received identical bytes, nothing is written and the
            ' counter stays the same. The Finally block still deletes the local staging file.
            If String.Equals(_lastPersistedPath, destinationPath, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(_lastPersistedContentHash, contentHash, StringComparison.Ordinal) Then
                _databasePath = destinationPath
                Return
            End If

            saveStage = "CreateDestinationDirectory"
            Dim destinationDirectory = Path.GetDirectoryName(destinationPath)
            If Not String.IsNullOrWhiteSpace(destinationDirectory) Then Directory.CreateDirectory(destinationDirectory)
            ' The temporary name is hidden (it starts with a dot) and unique, for example
            ' ".project.db.<guid>.tmp". It sits in the destination folder so the move below stays
            ' within one volume.
            stagedPath = Path.Combine(destinationDirectory, "." & Path.GetFileName(destinationPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
            saveStage = "CopyToDestinationStaging"
            CopyFileSequentially(localSnapshotPath, stagedPath)
            saveStage = "VerifyDestinationStaging"
            VerifyDatabaseFile(stagedPath)
            saveStage = "PublishDestination"
            ' The destination is replaced only after the staged copy has passed quick_check, so a
            ' failed copy never overwrites the previous project file.
            File.Move(stagedPath, destinationPath, True)
            ' This is set before the state updates so a later failure record shows whether the
            ' destination was already replaced.
            published = True
            _databasePath = destinationPath
            _lastPersistedPath = destinationPath
            _lastPersistedContentHash = contentHash
            _publishedSaveCount += 1
        Catch failure As Exception
            primaryFailure = failure
            AddSaveFailureDetails(failure, sourcePath, destinationPath, localSnapshotPath, stagedPath, saveStage, published)
            Throw
        Finally
            ' Both staging files are deleted on every exit path. A cleanup error never hides the
            ' original failure; it is attached to it as text. Only when the save itself succeeded
            ' is the cleanup error rethrown, with its stack trace kept.
            Dim cleanupFailure As Exception = Nothing
            CleanupSaveStagingFile(stagedPath, cleanupFailure)
            CleanupSaveStagingFile(localSnapshotPath, cleanupFailure)
            If cleanupFailure IsNot Nothing Then
                If primaryFailure IsNot Nothing Then
                    primaryFailure.Data("ProjectDatabaseSaveCleanupFailure") = cleanupFailure.ToString()
                Else
                    AddSaveFailureDetails(cleanupFailure, sourcePath, destinationPath, localSnapshotPath, stagedPath, "CleanupStaging", published)
                    ExceptionDispatchInfo.Capture(cleanupFailure).Throw()
                End If
            End If
        End Try
    End Sub

    Private Shared Sub AddSaveFailureDetails(failure As Exception, sourcePath As String, destinationPath As String, localSnapshotPath As String, stagedPath As String, stage As String, published As Boolean)
        failure.Data("ProjectDatabaseSaveStage") = stage
        failure.Data("ProjectDatabaseSaveSourcePath") = sourcePath
        failure.Data("ProjectDatabaseSaveDestinationPath") = destinationPath
        failure.Data("ProjectDatabaseSaveLocalSnapshotPath") = localSnapshotPath
        failure.Data("ProjectDatabaseSaveStagedPath") = stagedPath
        failure.Data("ProjectDatabaseSavePublished") = published
    End Sub

    Private Shared Sub CleanupSaveStagingFile(filePath As String, ByRef cleanupFailure As Exception)
        Try
            If Not String.IsNullOrWhiteSpace(filePath) AndAlso File.Exists(filePath) Then File.Delete(filePath)
        Catch failure As Exception
            ' Two failed deletions are combined into one AggregateException, so the second failure
            ' does not hide the first.
            cleanupFailure = If(cleanupFailure Is Nothing, failure, New AggregateException(cleanupFailure, failure))
        End Try
    End Sub

    ''' <summary>
    ''' Unlike SaveCurrentCore, this backs up memory straight into a temporary file beside the
    ''' destination, with no local staging copy and no hash check.
    ''' </summary>
    Private Sub WriteNormalizedSnapshot(destinationPath As String, verifyPublishedFile As Boolean)
        Dim destinationDirectory = Path.GetDirectoryName(destinationPath)
        Directory.CreateDirectory(destinationDirectory)
        Dim stagedPath = Path.Combine(destinationDirectory, "." & Path.GetFileName(destinationPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")

        Try
            Using destination = New SQLiteConnection(BuildFileConnectionString(stagedPath))
                destination.Open()
                _connection.BackupDatabase(destination, "main", "main", -1, Nothing, 0)
                NormalizeTreeTableForStorage(destination)
            End Using
            ' When the flag is set, a damaged staged file throws before it can replace the
            ' destination. The Finally block then deletes it.
            If verifyPublishedFile Then VerifyDatabaseFile(stagedPath)
            File.Move(stagedPath, destinationPath, True)
            ' The staged path is cleared so the Finally block does not try to delete the file that
            ' has just been published.
            stagedPath = String.Empty
        Finally
            If Not String.IsNullOrWhiteSpace(stagedPath) AndAlso File.Exists(stagedPath) Then File.Delete(stagedPath)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file read-only and runs quick_check limited to one result row. The result is
    ''' either "ok" or the first problem found, and anything other than "ok" throws
    ''' InvalidDataException with that text.
    ''' </summary>
    Public Shared Sub VerifyDatabaseFile(databasePath As String)
        Using connection = New SQLiteConnection(BuildFileConnectionString(databasePath) & "Read Only=True;")
            connection.Open()
            Using command = New SQLiteCommand("PRAGMA quick_check(1);", connection)
                Dim result = Convert.ToString(command.ExecuteScalar())
                If Not String.Equals(result, "ok", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("SQLite quick_check failed: " & result)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' CreateNew makes the copy fail if the target already exists. Flush(True) asks the OS to write
    ''' the data to disk before the file is verified and moved.
    ''' </summary>
    Private Shared Sub CopyFileSequentially(sourcePath As String, destinationPath As String)
        Using source = New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.Read, 1024 * 1024, FileOptions.SequentialScan)
            Using destination = New FileStream(destinationPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1024 * 1024, FileOptions.SequentialScan)
                source.CopyTo(destination, 1024 * 1024)
                destination.Flush(True)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Convert.ToHexString returns upper-case hex, and the persisted hash is compared against it
    ''' ordinally, so both come from this method.
    ''' </summary>
    Private Shared Function ComputeFileSha256(filePath As String) As String
        Using stream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 1024 * 1024, FileOptions.SequentialScan)
            Using sha = SHA256.Create()
                Return Convert.ToHexString(sha.ComputeHash(stream))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Paths are compared case-insensitively as full paths. A connection that exists but is not
    ''' open never counts as current.
    ''' </summary>
    Private Function IsCurrentDatabase(normalizedPath As String) As Boolean
        Return _connection IsNot Nothing AndAlso
               _connection.State = ConnectionState.Open AndAlso
               String.Equals(_databasePath, normalizedPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The persisted path and hash are reset together with the connection, so a reopened project
    ''' cannot skip its first save.
    ''' </summary>
    Private Sub CloseCurrentCore()
        If _connection IsNot Nothing Then _connection.Dispose()
        _connection = Nothing
        _databasePath = String.Empty
        _lastPersistedContentHash = String.Empty
        _lastPersistedPath = String.Empty
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(ProjectDatabaseWorkspace))
    End Sub

    Private Shared Sub NormalizeTreeTableForStorage(connection As SQLiteConnection)
        RenameTreeTable(connection, WorkingTreeTableName, StoredTreeTableName)
    End Sub

    Private Shared Sub NormalizeTreeTableForWorking(connection As SQLiteConnection)
        RenameTreeTable(connection, StoredTreeTableName, WorkingTreeTableName)
    End Sub

    ''' <summary>
    ''' This does nothing when the source table is absent. It throws when both names exist, because
    ''' a rename would otherwise collide. Example: a file with stroredTreeNodeData becomes
    ''' TreeNodeData in memory.
    ''' </summary>
    Private Shared Sub RenameTreeTable(connection As SQLiteConnection, sourceTableName As String, destinationTableName As String)
        If connection Is Nothing OrElse connection.State <> ConnectionState.Open Then
            Throw New InvalidOperationException("SQLite-соединение проекта не открыто.")
        End If
        If Not TableExists(connection, sourceTableName) Then Return
        If TableExists(connection, destinationTableName) Then
            Throw New InvalidDataException("В базе одновременно обнаружены рабочая и сохраненная таблицы дерева.")
        End If

        Using command = New SQLiteCommand("ALTER TABLE " & QuoteIdentifier(sourceTableName) & " RENAME TO " & QuoteIdentifier(destinationTableName) & ";", connection)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function TableExists(connection As SQLiteConnection, tableName As String) As Boolean
        Using command = New SQLiteCommand("SELECT 1 FROM sqlite_master WHERE type = 'table' AND name = @tableName LIMIT 1;", connection)
            command.Parameters.AddWithValue("@tableName", tableName)
            Return command.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Wraps the name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
    ''' </summary>
    Private Shared Function QuoteIdentifier(identifier As String) As String
        Return "[" & identifier.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Blank paths throw ArgumentException naming the caller's parameter. Other paths become
    ''' absolute, so different spellings of one file compare as equal.
    ''' </summary>
    Private Shared Function NormalizeDatabasePath(databasePath As String, parameterName As String) As String
        If String.IsNullOrWhiteSpace(databasePath) Then
            Throw New ArgumentException("Путь к базе данных не может быть пустым.", parameterName)
        End If
        Return Path.GetFullPath(databasePath)
    End Function

    Private Shared Function BuildFileConnectionString(databasePath As String) As String
        ' A path that starts with two backslashes, such as a network share, gets two more added
        ' before it goes into the connection string builder.
        Dim dataSource = If(databasePath.StartsWith("\\", StringComparison.Ordinal), "\\" & databasePath, databasePath)
        Return (New SQLiteConnectionStringBuilder With {.DataSource = dataSource}).ToString() & ";Version=3;"
    End Function

End Class
