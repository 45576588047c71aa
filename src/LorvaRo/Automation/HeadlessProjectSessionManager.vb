' Keeps the open project sessions of one manager, each holding a workspace loaded from the
' project's saved database. OpenProject validates the path and the project status, then either
' creates a private workspace (read-only) or takes an exclusive operation session and reuses its
' workspace and id (read-write). It loads the database, reads metadata and the node tree, and
' registers the session under its id. ReadProject and SaveProject find a session under the manager
' lock, then work under that session's own lock, so calls on one session run one at a time while
' different sessions proceed in parallel. CloseProjectSession and Dispose move ids to the closed
' map before releasing sessions outside the manager lock.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

Namespace Automation
''' <summary>
''' The persistent project sessions of one DossierApplication. A read-only session reads the saved
''' database into its own workspace and takes no lock; a read-write session holds the project as an
''' exclusive headless operation (the writer lease), so status reports open-write while it is open.
''' Constructing the manager touches nothing on disk.
''' </summary>
Friend NotInheritable Class HeadlessProjectSessionManager
    Implements IDisposable

    ''' <summary>
    ''' Upper bound for ReadProject's Limit; a request with Limit 20001 fails with INVALID_ARGUMENT
    ''' before any session lookup.
    ''' </summary>
    Public Const MaxReadLimit As Integer = 20000
    ''' <summary>
    ''' These strings fill ProjectSessionInfo.AccessMode, chosen by request.ReadOnly when the
    ''' session is opened.
    ''' </summary>
    Public Const ReadOnlyAccessMode As String = "read-only"
    Public Const ReadWriteAccessMode As String = "read-write"

    ''' <summary>
    ''' Per-session state; SyncRoot serializes reads, saves and release on this one session.
    ''' </summary>
    Private NotInheritable Class OpenSession
        Public Property Info As ProjectSessionInfo
        Public Property DatabasePath As String = String.Empty
        Public Property Workspace As ProjectDatabaseWorkspace
        ''' <summary>Set for read-write sessions only; it owns the workspace and the lease.</summary>
        Public Property Operation As HeadlessProjectOperationSession
        Public ReadOnly Property SyncRoot As New Object()

        ''' <summary>
        ''' Operation is assigned only in the read-write branch of OpenProject, so its absence marks
        ''' a read-only session.
        ''' </summary>
        Public ReadOnly Property IsReadOnly As Boolean
            Get
                Return Operation Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' A read-write session's workspace belongs to its operation, so only the operation is
        ''' disposed; a read-only session disposes its own workspace, which may still be Nothing if
        ''' opening failed early.
        ''' </summary>
        Public Sub Release()
            If Operation IsNot Nothing Then
                Operation.Dispose()
            Else
                Workspace?.Dispose()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One tree row with what ordering and path building need besides the node itself.
    ''' </summary>
    Private NotInheritable Class NodeRow
        ''' <summary>
        ''' SortIndex comes from the Index column and RowId from ID, used as a tie-break;
        ''' DisplayName is the section override for non-file nodes, else FileName.
        ''' </summary>
        Public Property Node As ProjectNodeInfo
        Public Property DisplayName As String = String.Empty
        Public Property SortIndex As Long
        Public Property RowId As Long
    End Class

    ''' <summary>
    ''' Guards both dictionaries; it is always released before any session's SyncRoot is taken, so
    ''' the two locks are never nested.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    ''' <summary>
    ''' Keys are session ids compared without case, so an id sent back in other casing still
    ''' matches.
    ''' </summary>
    Private ReadOnly _sessions As New Dictionary(Of String, OpenSession)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Closed session ids and their project paths, so a second close says AlreadyClosed.</summary>
    Private ReadOnly _closedSessions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Convenience overload that supplies a fresh OpenProject operation context.
    ''' </summary>
    Public Function OpenProject(request As OpenProjectRequest) As OpenProjectResult
        Return OpenProject(DossierOperationContext.Create(DossierOperationKind.OpenProject), request)
    End Function

    ''' <summary>
    ''' Expected failures come back as error codes in the result; only a null context and
    ''' cancellation escape as exceptions.
    ''' </summary>
    Public Function OpenProject(operationContext As DossierOperationContext, request As OpenProjectRequest) As OpenProjectResult
        If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))
        Dim result As New OpenProjectResult With {
            .OperationId = operationContext.OperationId,
            .StartedAtUtc = Date.UtcNow
        }
        ' Cancellation is checked once here, before any disk access.
        operationContext.ThrowIfCancellationRequested()

        Dim projectPath As String
        Try
            projectPath = ProjectStatusService.NormalizeProjectPath(request?.ProjectPath)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
            Return Complete(result, "INVALID_ARGUMENT", "A valid project path is required.", ex.Message)
        End Try

        ' A failed status query passes its own error through unchanged.
        Dim status = ProjectStatusService.GetStatus(projectPath)
        If Not status.Success Then
            result.ErrorInfo = status.ErrorInfo
            Return Complete(result)
        End If
        If Not status.ProjectExists Then Return Complete(result, "PROJECT_NOT_FOUND", "Project was not found.")
        If Not status.ProjectValid Then Return Complete(result, "PROJECT_INVALID", "Project structure is invalid.", status.ValidationMessage)
        ' Refuses early when status already sees a writer, without trying the lock; an unknown
        ' lock state counts as not held, and contention is still caught when the lease is taken
        ' below. Read-only opens skip this since they take no lock.
        If Not request.ReadOnly AndAlso status.WriteLockHeld.GetValueOrDefault(False) Then
            Return Complete(result, "PROJECT_OPEN_FOR_WRITE", "The project is already open for writing.")
        End If

        ' DatabasePath is set before branching so the Finally release works on every path.
        Dim session As New OpenSession With {
            .DatabasePath = Path.Combine(projectPath, ProjectStatusService.ProjectDatabaseRelativePath)
        }
        ' Stays False on every early return and exception, so Finally releases whatever workspace
        ' or lease was taken but never registered here.
        Dim registered = False
        Try
            Dim sessionId As String
            If request.ReadOnly Then
                session.Workspace = New ProjectDatabaseWorkspace()
                sessionId = Guid.NewGuid().ToString("D")
            Else
                Try
                    ' Takes the writer lease and registers the operation process-wide; lock
                    ' failures are mapped to the same three codes DescribeAcquireFailure gives,
                    ' with messages about the project lock.
                    session.Operation = HeadlessProjectOperationSessionManager.AcquireExclusive(operationContext, projectPath)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    Select Case ProjectWriteLockErrorPolicy.ClassifyProjectWriteLockFailure(ex)
                        Case ProjectWriteLockFailureKind.Contention
                            Return Complete(result, "PROJECT_OPEN_FOR_WRITE", "The project is already open for writing.")
                        Case ProjectWriteLockFailureKind.AccessDenied
                            Return Complete(result, "LOCK_ACCESS_DENIED", "The project lock cannot be acquired with the current account.", ex.Message)
                        Case Else
                            Return Complete(result, "LOCK_ACQUISITION_FAILED", "The project lock could not be acquired.", ex.Message)
                    End Select
                End Try
                ' The read-write session uses the operation's workspace and id, so this session id
                ' is the one written into the lock owner record.
                session.Workspace = session.Operation.Workspace
                sessionId = session.Operation.SessionId
            End If

            ' The workspace copies the saved file into memory and closes it again.
            Dim connection = session.Workspace.Load(session.DatabasePath)
            Dim metadata = ProjectMetadataStore.Read(connection, Nothing)
            If metadata Is Nothing Then Return Complete(result, "PROJECT_METADATA_MISSING", "Project metadata is missing.")
            ' The tree is read here only for the node and file counts; ReadProject reads it again
            ' on each call.
            Dim nodes = ReadNodes(connection, projectPath)

            session.Info = New ProjectSessionInfo With {
                .SessionId = sessionId,
                .ProjectPath = projectPath,
                .ProjectGuid = If(metadata.ProjectGuid, String.Empty),
                .AccessMode = If(request.ReadOnly, ReadOnlyAccessMode, ReadWriteAccessMode),
                .OperationId = operationContext.OperationId,
                .OpenedAtUtc = Date.UtcNow,
                .NodeCount = nodes.Count,
                .FileCount = nodes.Where(Function(node) node.IsFile).Count()
            }
            ' Safe without the session lock because the session is not yet visible to other calls.
            RefreshCounters(session)

            SyncLock _syncRoot
                ' Add rather than the indexer, so a duplicate id throws and ends as
                ' PROJECT_OPEN_FAILED with the session released.
                _sessions.Add(sessionId, session)
            End SyncLock
            ' Set only after the session is in the dictionary; from here it is owned by
            ' CloseProjectSession or Dispose.
            registered = True

            result.Session = CopyInfo(session.Info)
            result.Properties = status.Properties
            result.Sequences = status.Sequences
            result.Success = True
            Return Complete(result)
        Catch ex As OperationCanceledException
            ' Cancellation is rethrown rather than turned into an error code; Finally still
            ' releases the unregistered session.
            Throw
        Catch ex As Exception
            Return Complete(result, "PROJECT_OPEN_FAILED", "The project could not be opened.", ex.Message)
        Finally
            If Not registered Then session.Release()
        End Try
    End Function

    Public Function ReadProject(request As ReadProjectRequest) As ReadProjectResult
        Return ReadProject(DossierOperationContext.Create(DossierOperationKind.ReadProject), request)
    End Function

    ''' <summary>
    ''' Returns one page of the tree, in the order ReadNodes gives, read fresh from the session's
    ''' connection.
    ''' </summary>
    Public Function ReadProject(operationContext As DossierOperationContext, request As ReadProjectRequest) As ReadProjectResult
        If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))
        Dim result As New ReadProjectResult With {
            .OperationId = operationContext.OperationId,
            .Offset = If(request?.Offset, 0),
            .Limit = If(request?.Limit, 0)
        }
        operationContext.ThrowIfCancellationRequested()

        If request Is Nothing OrElse String.IsNullOrWhiteSpace(request.SessionId) Then
            Return Fail(result, "INVALID_ARGUMENT", "A session id is required.")
        End If
        ' Offset 0 with Limit 0 fails; Offset 0 with Limit 20000 passes.
        If request.Offset < 0 OrElse request.Limit < 1 OrElse request.Limit > MaxReadLimit Then
            Return Fail(result, "INVALID_ARGUMENT",
                        "Offset must be 0 or more and limit between 1 and " & MaxReadLimit.ToString(CultureInfo.InvariantCulture) & ".")
        End If

        ' Looked up outside the session lock; a close that runs in between leaves a released
        ' session, and an ObjectDisposedException from it is reported as SESSION_NOT_FOUND below.
        Dim session = FindSession(request.SessionId)
        If session Is Nothing Then Return Fail(result, "SESSION_NOT_FOUND", "The project session is not open.")

        Try
            SyncLock session.SyncRoot
                Dim nodes As IEnumerable(Of ProjectNodeInfo) = ReadNodes(
                    session.Workspace.GetConnection(session.DatabasePath), session.Info.ProjectPath)
                If request.FilesOnly Then nodes = nodes.Where(Function(node) node.IsFile)
                ' Null ids are dropped and the rest trimmed; matching ignores case, and an empty
                ' list selects nothing.
                If request.NodeIds IsNot Nothing Then
                    Dim wanted As New HashSet(Of String)(request.NodeIds.Where(Function(id) id IsNot Nothing).Select(Function(id) id.Trim()),
                                                         StringComparer.OrdinalIgnoreCase)
                    nodes = nodes.Where(Function(node) wanted.Contains(node.NodeId))
                End If
                Dim selected = nodes.ToList()

                ' TotalCount counts after filtering but before paging: 50 matching nodes with
                ' Offset 40 and Limit 20 give TotalCount 50 and ReturnedCount 10.
                result.TotalCount = selected.Count
                result.Items = selected.Skip(request.Offset).Take(request.Limit).ToList()
                result.ReturnedCount = result.Items.Count
                RefreshCounters(session)
                result.Session = CopyInfo(session.Info)
            End SyncLock
            result.Success = True
            result.CompletedAtUtc = Date.UtcNow
            Return result
        Catch ex As ObjectDisposedException
            Return Fail(result, "SESSION_NOT_FOUND", "The project session is not open.")
        Catch ex As Exception
            Return Fail(result, "READ_FAILED", "The project could not be read.", ex.Message)
        End Try
    End Function

    Public Function SaveProject(request As SaveProjectRequest) As SaveProjectResult
        Return SaveProject(DossierOperationContext.Create(DossierOperationKind.SaveProject), request)
    End Function

    ''' <summary>
    ''' Writes the session's workspace back to the database file it was loaded from; only read-write
    ''' sessions may save.
    ''' </summary>
    Public Function SaveProject(operationContext As DossierOperationContext, request As SaveProjectRequest) As SaveProjectResult
        If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))
        Dim result As New SaveProjectResult With {.OperationId = operationContext.OperationId}
        operationContext.ThrowIfCancellationRequested()

        If request Is Nothing OrElse String.IsNullOrWhiteSpace(request.SessionId) Then
            Return Fail(result, "INVALID_ARGUMENT", "A session id is required.")
        End If
        Dim session = FindSession(request.SessionId)
        If session Is Nothing Then Return Fail(result, "SESSION_NOT_FOUND", "The project session is not open.")
        ' Copied before the read-only check so that failure still reports which session was
        ' refused.
        result.Session = CopyInfo(session.Info)
        If session.IsReadOnly Then Return Fail(result, "SESSION_READ_ONLY", "A read-only project session cannot be saved.")

        Try
            SyncLock session.SyncRoot
                ' Persisted is the change in the workspace's save count: 3 before and 4 after
                ' gives True, 3 and 3 gives False.
                Dim savesBefore = session.Workspace.PublishedSaveCount
                ' An unchanged database is not written again; Persisted then stays False.
                session.Workspace.Save(session.DatabasePath, session.DatabasePath)
                result.Persisted = session.Workspace.PublishedSaveCount > savesBefore
                RefreshCounters(session)
                result.Session = CopyInfo(session.Info)
            End SyncLock
            result.DatabasePath = session.DatabasePath
            result.SavedAtUtc = Date.UtcNow
            result.Success = True
            Return result
        Catch ex As ObjectDisposedException
            Return Fail(result, "SESSION_NOT_FOUND", "The project session is not open.")
        Catch ex As Exception
            Return Fail(result, "SAVE_FAILED", "The project could not be saved.", ex.Message)
        End Try
    End Function

    Public Function CloseProjectSession(request As CloseProjectSessionRequest) As CloseProjectSessionResult
        Return CloseProjectSession(DossierOperationContext.Create(DossierOperationKind.CloseProjectSession), request)
    End Function

    ''' <summary>
    ''' Closing is repeatable: a second close of the same id succeeds with AlreadyClosed instead of
    ''' failing.
    ''' </summary>
    Public Function CloseProjectSession(operationContext As DossierOperationContext, request As CloseProjectSessionRequest) As CloseProjectSessionResult
        If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))
        Dim result As New CloseProjectSessionResult With {
            .OperationId = operationContext.OperationId,
            .SessionId = If(request?.SessionId, String.Empty).Trim()
        }
        If result.SessionId = String.Empty Then Return Fail(result, "INVALID_ARGUMENT", "A session id is required.")

        Dim session As OpenSession = Nothing
        SyncLock _syncRoot
            ' Moving the id to the closed map inside the lock lets exactly one caller get the
            ' session to release; any later close sees AlreadyClosed.
            If _sessions.TryGetValue(result.SessionId, session) Then
                _sessions.Remove(result.SessionId)
                _closedSessions(result.SessionId) = session.Info.ProjectPath
            ElseIf _closedSessions.TryGetValue(result.SessionId, result.ProjectPath) Then
                result.AlreadyClosed = True
            Else
                Return Fail(result, "SESSION_NOT_FOUND", "The project session is not open.")
            End If
        End SyncLock

        ' Released outside the manager lock but under the session lock, so it waits for a read or
        ' save already running on this session.
        If session IsNot Nothing Then
            result.ProjectPath = session.Info.ProjectPath
            SyncLock session.SyncRoot
                session.Release()
            End SyncLock
        End If
        result.ClosedAtUtc = Date.UtcNow
        result.Success = True
        Return result
    End Function

    ''' <summary>
    ''' Snapshots the sessions under the lock, then orders them oldest first and copies their info
    ''' outside it.
    ''' </summary>
    Public Function GetSessions() As ProjectSessionsResult
        Dim sessions As List(Of OpenSession)
        SyncLock _syncRoot
            sessions = _sessions.Values.ToList()
        End SyncLock
        Return New ProjectSessionsResult With {
            .Success = True,
            .Sessions = sessions.OrderBy(Function(session) session.Info.OpenedAtUtc).Select(Function(session) CopyInfo(session.Info)).ToList(),
            .ObservedAtUtc = Date.UtcNow
        }
    End Function

    ''' <summary>
    ''' Closes every open session; each one releases its workspace and, if read-write, its lease.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Every open id is recorded as closed, so CloseProjectSession after Dispose returns
        ' AlreadyClosed rather than SESSION_NOT_FOUND.
        Dim sessions As List(Of OpenSession)
        SyncLock _syncRoot
            sessions = _sessions.Values.ToList()
            For Each entry In _sessions
                _closedSessions(entry.Key) = entry.Value.Info.ProjectPath
            Next
            _sessions.Clear()
        End SyncLock
        ' Each release waits for any read or save still holding that session's lock.
        For Each session In sessions
            SyncLock session.SyncRoot
                session.Release()
            End SyncLock
        Next
    End Sub

    ''' <summary>
    ''' Callers reject blank ids first, so the Trim here never sees Nothing.
    ''' </summary>
    Private Function FindSession(sessionId As String) As OpenSession
        Dim session As OpenSession = Nothing
        SyncLock _syncRoot
            _sessions.TryGetValue(sessionId.Trim(), session)
        End SyncLock
        Return session
    End Function

    ''' <summary>
    ''' Copies the workspace load and save counters into the shared info; callers hold the session
    ''' lock or have not yet registered the session.
    ''' </summary>
    Private Shared Sub RefreshCounters(session As OpenSession)
        session.Info.SourceLoadCount = session.Workspace.SourceLoadCount
        session.Info.PublishedSaveCount = session.Workspace.PublishedSaveCount
    End Sub

    ''' <summary>Callers get a copy, so later reads and saves never change a returned result.</summary>
    Private Shared Function CopyInfo(info As ProjectSessionInfo) As ProjectSessionInfo
        Return New ProjectSessionInfo With {
            .SessionId = info.SessionId,
            .ProjectPath = info.ProjectPath,
            .ProjectGuid = info.ProjectGuid,
            .AccessMode = info.AccessMode,
            .OperationId = info.OperationId,
            .OpenedAtUtc = info.OpenedAtUtc,
            .NodeCount = info.NodeCount,
            .FileCount = info.FileCount,
            .SourceLoadCount = info.SourceLoadCount,
            .PublishedSaveCount = info.PublishedSaveCount
        }
    End Function

    ''' <summary>
    ''' Reads the working tree table of a loaded workspace in tree order (depth first, siblings by
    ''' Index). DossierPath is the chain of section names from the root down to the node.
    ''' </summary>
    Private Shared Function ReadNodes(connection As SQLiteConnection, projectPath As String) As List(Of ProjectNodeInfo)
        ' SELECT * with a set of the returned column names, so a column absent from the table
        ' reads as empty text or the numeric fallback instead of failing.
        Dim rows As New List(Of NodeRow)()
        Using command As New SQLiteCommand("SELECT * FROM [" & ProjectDatabaseWorkspace.WorkingTreeTableName & "];", connection)
            Using reader = command.ExecuteReader()
                Dim columns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For index = 0 To reader.FieldCount - 1
                    columns.Add(reader.GetName(index))
                Next
                Dim text = Function(column As String) As String
                               ' Missing columns and DBNull both read as an empty string; other
                               ' values are trimmed invariant-culture text.
                               If Not columns.Contains(column) OrElse IsDBNull(reader(column)) Then Return String.Empty
                               Return Convert.ToString(reader(column), CultureInfo.InvariantCulture).Trim()
                           End Function
                ' Parses the trimmed text as an integer: "12" gives 12, while "", "1.5" or a
                ' missing column give the fallback.
                Dim number = Function(column As String, fallback As Long) As Long
                                 Dim value As Long
                                 Return If(Long.TryParse(text(column), NumberStyles.Integer, CultureInfo.InvariantCulture, value), value, fallback)
                             End Function

                While reader.Read()
                    ' Image indices default to -1 and, with the kind column, decide the node kind
                    ' and so IsFile.
                    Dim imageIndex = CInt(number("ImageIndex", -1))
                    Dim selectedImageIndex = CInt(number("SelectedImageIndex", -1))
                    Dim kind = DossierFileNodeKindPersistence.Resolve(text(DossierFileNodeKindPersistence.ColumnName), imageIndex, selectedImageIndex)
                    ' DocumentCode takes MainDrugRegistrationDocCode when it is non-blank,
                    ' otherwise EaesDocCode.
                    Dim node As New ProjectNodeInfo With {
                        .NodeId = text("NodeId"),
                        .ParentNodeId = text("MainNodeID"),
                        .FileName = text("FileName"),
                        .FilePath = text("FilePath"),
                        .DossierFileId = text("DossierFileId"),
                        .MainCtdNumber = text("MainCTDNum"),
                        .OtdNumber = text("OtdNumber"),
                        .DocumentCode = If(text("MainDrugRegistrationDocCode") <> String.Empty, text("MainDrugRegistrationDocCode"), text("EaesDocCode")),
                        .CountryCode = text("MainCountryCode"),
                        .NodeKind = DossierFileNodeKindPersistence.Serialize(kind),
                        .ImageIndex = imageIndex,
                        .SelectedImageIndex = selectedImageIndex,
                        .Status = text("Status"),
                        .OperationType = text("FileOperationType"),
                        .LegacyMd5 = text("MD5LikeHash"),
                        .Md5 = text("Md5Hash"),
                        .Sha1 = text("Sha1Hash"),
                        .Sha256 = text("Sha256Hash"),
                        .IsFile = kind <> DossierFileNodeKind.NotFile
                    }
                    ' ExistsOnDisk is False when the stored path resolves to an empty string,
                    ' without touching the disk.
                    node.PhysicalPath = FileSystemPath.ResolveStoredPath(projectPath, node.FilePath)
                    node.ExistsOnDisk = node.PhysicalPath <> String.Empty AndAlso File.Exists(node.PhysicalPath)
                    ' The section-name override is used only for non-file nodes and only when
                    ' non-blank; files always show FileName.
                    Dim sectionName = text(DossierTreeTableSchema.SectionNameOverrideColumnName)
                    rows.Add(New NodeRow With {
                        .Node = node,
                        .DisplayName = If(node.IsFile OrElse sectionName = String.Empty, node.FileName, sectionName),
                        .SortIndex = number("Index", 0),
                        .RowId = number("ID", 0)
                    })
                End While
            End Using
        End Using

        ' Rows whose parent is blank or missing are roots, so no row is ever left out.
        Dim known As New HashSet(Of String)(rows.Select(Function(row) row.Node.NodeId), StringComparer.OrdinalIgnoreCase)
        ' Rows are sorted by Index, then ID, before grouping, and the lookup keeps that order
        ' inside each group; keys are upper-cased parent ids, and rows with a blank, unknown or
        ' self parent go under the empty key as roots. Siblings with Index 2 and 1 come out as the
        ' Index 1 row first.
        Dim children = rows.
            OrderBy(Function(row) row.SortIndex).ThenBy(Function(row) row.RowId).
            ToLookup(Function(row) If(known.Contains(row.Node.ParentNodeId) AndAlso
                                      Not String.Equals(row.Node.ParentNodeId, row.Node.NodeId, StringComparison.OrdinalIgnoreCase),
                                      row.Node.ParentNodeId.ToUpperInvariant(), String.Empty))
        Dim ordered As New List(Of ProjectNodeInfo)(rows.Count)
        ' Tracks row objects rather than ids, so each row is listed exactly once even with
        ' duplicate NodeIds, and cycles cannot recurse forever.
        Dim visited As New HashSet(Of NodeRow)()
        Dim visit As Action(Of NodeRow, String) = Nothing
        ' A root named "Module 1" with a child section "1.1" gets DossierPath "Module 1/1.1" for
        ' the child.
        visit = Sub(row, parentPath)
            If Not visited.Add(row) Then Return
            row.Node.DossierPath = If(parentPath = String.Empty, row.DisplayName, parentPath & "/" & row.DisplayName)
            ordered.Add(row.Node)
            ' Without this stop, a row with a blank id would look up the empty key and adopt every
            ' root as its child.
            If row.Node.NodeId = String.Empty Then Return
            ' Upper-casing matches the lookup keys, so parent links ignore case as the known-id
            ' set does.
            For Each child In children(row.Node.NodeId.ToUpperInvariant())
                visit(child, row.Node.DossierPath)
            Next
        End Sub
        For Each root In children(String.Empty)
            visit(root, String.Empty)
        Next
        ' Rows caught in a parent cycle are still listed, after the tree.
        For Each row In rows
            ' For rows A and B that are each other's parent, neither is a root; A is visited here
            ' with path "A", then B under it as "A/B".
            visit(row, String.Empty)
        Next
        Return ordered
    End Function

    ''' <summary>
    ''' Sets an error only when a code is given; the path that copies the status error passes none.
    ''' </summary>
    Private Shared Function Complete(result As OpenProjectResult, Optional code As String = Nothing, Optional message As String = Nothing, Optional details As String = Nothing) As OpenProjectResult
        If code IsNot Nothing Then result.ErrorInfo = ProjectStatusService.CreateError(code, message, details)
        result.CompletedAtUtc = Date.UtcNow
        Return result
    End Function

    ''' <summary>
    ''' Read failures also stamp the completion time.
    ''' </summary>
    Private Shared Function Fail(result As ReadProjectResult, code As String, message As String, Optional details As String = Nothing) As ReadProjectResult
        result.ErrorInfo = ProjectStatusService.CreateError(code, message, details)
        result.CompletedAtUtc = Date.UtcNow
        Return result
    End Function

    ''' <summary>
    ''' Save and close failures carry only the error; no completion time is set here.
    ''' </summary>
    Private Shared Function Fail(result As SaveProjectResult, code As String, message As String, Optional details As String = Nothing) As SaveProjectResult
        result.ErrorInfo = ProjectStatusService.CreateError(code, message, details)
        Return result
    End Function

    Private Shared Function Fail(result As CloseProjectSessionResult, code As String, message As String) As CloseProjectSessionResult
        result.ErrorInfo = ProjectStatusService.CreateError(code, message)
        Return result
    End Function
End Class
End Namespace
