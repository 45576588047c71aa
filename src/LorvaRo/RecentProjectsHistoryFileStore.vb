' Keeps a recent-projects list as an XML DataSet file and serialises every change through an
' exclusive handle on a sibling .lock file. Each public operation validates the path, takes that
' lock, and loads, changes and saves the whole list while holding it, so concurrent processes do
' not interleave a read with a write. Saving trims, drops blanks, removes case-insensitive
' duplicates keeping the first, caps the count and writes through a temporary file moved over the
' target; an empty result deletes the file instead.
Imports System.Data
Imports System.IO
Imports System.Threading
Imports System.Xml

''' <summary>
''' Owns the on-disk representation and inter-process mutation boundary for
''' recent projects. It intentionally exposes snapshot updates rather than
''' individual neighbouring index mutations.
''' </summary>
Public NotInheritable Class RecentProjectsHistoryFileStore
    Private Const HistoryTableName As String = "OpenProj"
    Private Const ProjectPathColumnName As String = "ProjPath"
    ''' <summary>
    ''' Lock acquisition and file deletion retry every 25 ms until 3000 ms have passed, then let the
    ''' last exception reach the caller.
    ''' </summary>
    Private Const LockTimeoutMilliseconds As Integer = 3000
    Private Const LockRetryMilliseconds As Integer = 25

    Private Sub New()
    End Sub

    Public Shared Function Load(historyPath As String) As List(Of String)
        ValidateHistoryPath(historyPath)
        Using AcquireHistoryLock(historyPath)
            Return LoadUnlocked(historyPath)
        End Using
    End Function

    Public Shared Sub Save(historyPath As String, projectPaths As IEnumerable(Of String), maximumCount As Integer)
        ValidateHistoryPath(historyPath)
        Using AcquireHistoryLock(historyPath)
            SaveUnlocked(historyPath, projectPaths, maximumCount)
        End Using
    End Sub

    ''' <summary>
    ''' Inserting at the front and letting normalisation keep the first occurrence moves an existing
    ''' entry to the top: history [B, A] plus a with maximumCount 2 becomes [a, B, A], then [a, B].
    ''' A blank path or non-positive maximum returns without touching the file, whereas Save with a
    ''' non-positive maximum deletes it.
    ''' </summary>
    Public Shared Sub Add(historyPath As String, projectPath As String, maximumCount As Integer)
        ValidateHistoryPath(historyPath)
        If String.IsNullOrWhiteSpace(projectPath) OrElse maximumCount <= 0 Then Return

        Using AcquireHistoryLock(historyPath)
            Dim projectPaths = LoadUnlocked(historyPath)
            projectPaths.Insert(0, projectPath)
            SaveUnlocked(historyPath, projectPaths, maximumCount)
        End Using
    End Sub

    ''' <summary>
    ''' Rewrites the stored list normalised and capped to maximumCount.
    ''' </summary>
    Public Shared Sub Trim(historyPath As String, maximumCount As Integer)
        ValidateHistoryPath(historyPath)
        Using AcquireHistoryLock(historyPath)
            SaveUnlocked(historyPath, LoadUnlocked(historyPath), maximumCount)
        End Using
    End Sub

    ''' <summary>
    ''' Counts only entries the predicate removed from the loaded list; entries dropped by the
    ''' maximumCount cap are not included.
    ''' </summary>
    Public Shared Function RemoveWhere(historyPath As String, maximumCount As Integer, shouldRemove As Func(Of String, Boolean)) As Integer
        ValidateHistoryPath(historyPath)
        If shouldRemove Is Nothing Then Throw New ArgumentNullException(NameOf(shouldRemove))

        Using AcquireHistoryLock(historyPath)
            Dim before = LoadUnlocked(historyPath)
            Dim after = before.Where(Function(path) Not shouldRemove(path)).ToList()
            SaveUnlocked(historyPath, after, maximumCount)
            Return Math.Max(0, before.Count - after.Count)
        End Using
    End Function

    ''' <summary>
    ''' Deletes only the history file; the .lock file stays.
    ''' </summary>
    Public Shared Sub Clear(historyPath As String)
        ValidateHistoryPath(historyPath)
        Using AcquireHistoryLock(historyPath)
            DeleteFileWithRetry(historyPath)
        End Using
    End Sub

    ''' <summary>
    ''' The parent directory is created first so the lock file can be opened. Disposing the returned
    ''' handle through Using releases the lock; both exception filters stop matching after the
    ''' timeout, so the last error propagates. The lock file itself is never deleted.
    ''' </summary>
    Private Shared Function AcquireHistoryLock(historyPath As String) As FileStream
        Dim directoryPath = Path.GetDirectoryName(historyPath)
        If String.IsNullOrWhiteSpace(directoryPath) Then
            Throw New ArgumentException("History path must have a parent directory.", NameOf(historyPath))
        End If
        Directory.CreateDirectory(directoryPath)

        Dim lockPath = historyPath & ".lock"
        Dim stopwatch = System.Diagnostics.Stopwatch.StartNew()

        Do
            Try
                Return New FileStream(lockPath, FileMode.OpenOrCreate, FileAccess.ReadWrite,
                                      FileShare.None, 1, FileOptions.None)
            Catch exception As IOException When stopwatch.ElapsedMilliseconds < LockTimeoutMilliseconds
                Thread.Sleep(LockRetryMilliseconds)
            Catch exception As UnauthorizedAccessException When stopwatch.ElapsedMilliseconds < LockTimeoutMilliseconds
                Thread.Sleep(LockRetryMilliseconds)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Caller must hold the lock. A missing file yields an empty list and DTDs are refused. Only
    ''' the first table is read, and only if it has the path column; deleted rows, blank values and
    ''' case-insensitive duplicates are skipped, but values are not trimmed here.
    ''' </summary>
    Private Shared Function LoadUnlocked(historyPath As String) As List(Of String)
        Dim projectPaths As New List(Of String)()
        If Not File.Exists(historyPath) Then Return projectPaths

        Dim xml = File.ReadAllText(historyPath)
        Dim data As New DataSet()
        Using reader As New XmlTextReader(New StringReader(xml))
            reader.DtdProcessing = DtdProcessing.Prohibit
            data.ReadXml(reader)
        End Using

        If data.Tables.Count = 0 OrElse Not data.Tables(0).Columns.Contains(ProjectPathColumnName) Then
            Return projectPaths
        End If

        For Each row As DataRow In data.Tables(0).Rows
            If row.RowState = DataRowState.Deleted Then Continue For
            Dim projectPath = Convert.ToString(row(ProjectPathColumnName))
            If Not String.IsNullOrWhiteSpace(projectPath) AndAlso
                    Not projectPaths.Any(Function(existingPath) String.Equals(existingPath, projectPath, StringComparison.OrdinalIgnoreCase)) Then
                projectPaths.Add(projectPath)
            End If
        Next
        Return projectPaths
    End Function

    ''' <summary>
    ''' Caller must hold the lock. Three distinct paths with maximumCount 2 keep the first two;
    ''' maximumCount 0, or a list with no usable paths, deletes the file.
    ''' </summary>
    Private Shared Sub SaveUnlocked(historyPath As String, projectPaths As IEnumerable(Of String), maximumCount As Integer)
        Dim normalized = NormalizeProjectPaths(projectPaths).Take(Math.Max(0, maximumCount)).ToList()
        If maximumCount <= 0 OrElse normalized.Count = 0 Then
            DeleteFileWithRetry(historyPath)
            Return
        End If

        Dim directoryPath = Path.GetDirectoryName(historyPath)
        Directory.CreateDirectory(directoryPath)
        ' The temporary file sits beside the target under a leading dot and a fresh GUID, so
        ' concurrent saves never share a name and the final move stays within one directory.
        Dim temporaryPath = Path.Combine(directoryPath,
            "." & Path.GetFileName(historyPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")

        Try
            Dim table As New DataTable() With {.TableName = HistoryTableName}
            table.Columns.Add(ProjectPathColumnName)
            For Each projectPath In normalized
                Dim row = table.NewRow()
                row(ProjectPathColumnName) = projectPath
                table.Rows.Add(row)
            Next
            ' WriteSchema embeds the table schema, so ReadXml in LoadUnlocked recovers the path
            ' column.
            table.WriteXml(temporaryPath, XmlWriteMode.WriteSchema)
            File.Move(temporaryPath, historyPath, True)
        Finally
            If File.Exists(temporaryPath) Then
                Try
                    File.Delete(temporaryPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    Private Shared Sub DeleteFileWithRetry(pathValue As String)
        If Not File.Exists(pathValue) Then Return
        Dim stopwatch = System.Diagnostics.Stopwatch.StartNew()
        Do
            Try
                File.Delete(pathValue)
                Return
            Catch exception As IOException When stopwatch.ElapsedMilliseconds < LockTimeoutMilliseconds
                Thread.Sleep(LockRetryMilliseconds)
            Catch exception As UnauthorizedAccessException When stopwatch.ElapsedMilliseconds < LockTimeoutMilliseconds
                Thread.Sleep(LockRetryMilliseconds)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Trims each path, skips null or blank entries and keeps the first of any case-insensitive
    ''' duplicates in input order; a null sequence gives an empty list.
    ''' </summary>
    Private Shared Function NormalizeProjectPaths(projectPaths As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)()
        If projectPaths Is Nothing Then Return result

        For Each projectPath In projectPaths
            If String.IsNullOrWhiteSpace(projectPath) Then Continue For
            Dim normalized = projectPath.Trim()
            If Not result.Any(Function(existingPath) String.Equals(existingPath, normalized, StringComparison.OrdinalIgnoreCase)) Then
                result.Add(normalized)
            End If
        Next
        Return result
    End Function

    Private Shared Sub ValidateHistoryPath(historyPath As String)
        If String.IsNullOrWhiteSpace(historyPath) Then
            Throw New ArgumentException("History path is required.", NameOf(historyPath))
        End If
    End Sub
End Class
