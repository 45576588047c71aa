' Runs an apply-changes request against a project folder and returns a ProjectChangesResult
' holding either the item list or an error code. Execute checks the request, the project status
' and the stored GUID, takes the exclusive session, then looks up the request ID's receipt before
' any work. A real run backs up the database, applies each change through ApplyChange in one
' transaction, copies staged files, stores the receipt, commits, saves the workspace and commits
' the files; a dry run rolls back instead. On any failure CleanUp discards staged files and
' deletes the backup.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

Namespace Automation

    ''' <summary>
    ''' Applies one apply-changes batch to a saved project: the project is taken exclusively, every
    ''' change runs in one transaction of the operation's in-memory database, and the result is
    ''' saved through ProjectDatabaseWorkspace, or nothing is. The receipt of a request ID is stored
    ''' in the same save, so a repeated request replays its result even after a restart. The kinds
    ''' live in the partial files beside this one.
    ''' </summary>
    Partial Friend NotInheritable Class ProjectEditingService

        Private Sub New()
        End Sub

        Public Shared Function Execute(request As ProjectChangesRequest,
                                       operationContext As DossierOperationContext,
                                       assetDirectory As String) As ProjectChangesResult
            ' Filled before any check so every failure result still echoes the trimmed request ID,
            ' GUID and dry-run flag; a Nothing request gives empty strings and DryRun False.
            Dim result As New ProjectChangesResult With {
                .RequestId = If(request?.RequestId, String.Empty).Trim(),
                .ProjectGuid = If(request?.ProjectGuid, String.Empty).Trim(),
                .DryRun = request IsNot Nothing AndAlso request.DryRun
            }
            ' A missing context is replaced by a general one, so the cancellation and progress
            ' calls below never see Nothing.
            If operationContext Is Nothing Then operationContext = New DossierOperationContext(DossierOperationKind.General)
            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("apply-changes.start", 0L, 0L, "")

            If request Is Nothing Then Return Fail(result, "INVALID_ARGUMENT", "Request is required.")
            If String.IsNullOrWhiteSpace(request.ProjectGuid) Then Return Fail(result, "INVALID_ARGUMENT", "projectGuid is required.")
            ' The length limit applies to the trimmed ID, so "  abc  " is accepted as the
            ' three-character "abc".
            If result.RequestId = String.Empty OrElse result.RequestId.Length > 200 Then
                Return Fail(result, "INVALID_ARGUMENT", "A requestId of 1 to 200 characters is required.")
            End If
            ' One Nothing entry rejects the whole request before the project is touched, since
            ' ApplyChange reads change.Kind without a null check.
            If request.Changes Is Nothing OrElse request.Changes.Count = 0 OrElse request.Changes.Any(Function(change) change Is Nothing) Then
                Return Fail(result, "INVALID_ARGUMENT", "changes must hold at least one change.")
            End If

            Dim operationSession As HeadlessProjectOperationSession = Nothing
            Dim backupPath As String = String.Empty
            Dim batch As EditBatch = Nothing
            Try
                ' Inside the outer Try so an ArgumentException from path normalisation becomes
                ' INVALID_ARGUMENT, and so every early return below still passes through the
                ' Finally that disposes the session.
                result.ProjectPath = ProjectStatusService.NormalizeProjectPath(request.ProjectPath)
                Dim status = ProjectStatusService.GetStatus(result.ProjectPath)
                If Not status.Success Then
                    result.ErrorInfo = status.ErrorInfo
                    Return result
                End If
                If Not status.ProjectExists Then Return Fail(result, "PROJECT_NOT_FOUND", "Project was not found.")
                If Not status.ProjectValid Then Return Fail(result, "PROJECT_INVALID", "Project structure is invalid.", status.ValidationMessage)
                If status.WriteLockHeld.GetValueOrDefault(False) Then
                    Return Fail(result, "PROJECT_OPEN_FOR_WRITE", "Changes are not allowed while the project is open for writing.")
                End If

                Try
                    ' Any acquire failure is turned into an error result by the session manager
                    ' instead of being thrown on.
                    operationSession = HeadlessProjectOperationSessionManager.AcquireExclusive(operationContext, result.ProjectPath)
                Catch ex As Exception
                    result.ErrorInfo = HeadlessProjectOperationSessionManager.DescribeAcquireFailure(ex, "Changes are not allowed while the project is open for writing.")
                    Return result
                End Try

                Dim databasePath = Path.Combine(result.ProjectPath, "PRSYS", "ProjectDB.db")
                Dim connection = operationSession.Workspace.GetConnection(databasePath)
                Dim metadata = ProjectMetadataStore.Read(connection, Nothing)
                If metadata Is Nothing Then Return Fail(result, "PROJECT_METADATA_MISSING", "Project metadata is missing.")
                ' GUIDs are compared trimmed and case-insensitively.
                If Not String.Equals(metadata.ProjectGuid.Trim(), result.ProjectGuid, StringComparison.OrdinalIgnoreCase) Then
                    Return Fail(result, "PROJECT_GUID_MISMATCH", "projectGuid does not match the project.")
                End If

                ' The fingerprint covers every argument, so the same ID with another body, or with
                ' dryRun switched, is a conflict rather than a replay.
                Dim fingerprint = ProjectChangeReceiptStore.ComputeFingerprint(request, result.ProjectPath)
                ' The receipt is looked up before the dry-run branch, and receipts are stored only
                ' by real runs, so only real runs are ever replayed; a replay makes no backup and
                ' applies nothing.
                Dim receipt = ProjectChangeReceiptStore.Find(connection, result.RequestId)
                If receipt IsNot Nothing Then
                    If Not String.Equals(receipt.Fingerprint, fingerprint, StringComparison.Ordinal) Then
                        Return Fail(result, "REQUEST_ID_CONFLICT", "This request ID was used for different parameters.")
                    End If
                    ' The stored result already has Success and Persisted set to True, since both
                    ' are set before Store below; only IdempotentReplay is added.
                    Dim replay = receipt.Result
                    replay.IdempotentReplay = True
                    Return replay
                End If

                If Not result.DryRun Then
                    ' Made from the database file on disk before the transaction opens, and
                    ' reported in the result; CleanUp deletes it again if the batch fails.
                    backupPath = CreateBackup(result.ProjectPath, databasePath)
                    result.BackupPath = backupPath
                End If

                batch = New EditBatch(connection, result.ProjectPath, metadata, assetDirectory, operationContext, result.DryRun)
                Using transaction = connection.BeginTransaction()
                    batch.Transaction = transaction
                    Try
                        ' Runs inside the same transaction, so a dry run or a failed batch also
                        ' rolls back any schema it created.
                        DossierFileOperationStore.EnsureSchema(connection, transaction)
                        For index = 0 To request.Changes.Count - 1
                            operationContext.ThrowIfCancellationRequested()
                            ' Changes run strictly in request order, each seeing the effects of
                            ' the earlier ones in the open transaction.
                            Try
                                result.Items.Add(ApplyChange(batch, request.Changes(index)))
                            Catch ex As ProjectChangeException When ex.ChangeIndex < 0
                                Throw New ProjectChangeException(ex.Code, ex.Message, ex.Details, index)
                            End Try
                            operationContext.Report("apply-changes.change", index + 1, request.Changes.Count, request.Changes(index).Kind)
                        Next
                        ' Runs after all changes and before commit or rollback, so a dry run also
                        ' computes the images and then discards them.
                        RefreshFileImages(batch)

                        If result.DryRun Then
                            transaction.Rollback()
                        Else
                            ' Staged files are copied before the commit; if copying throws, the
                            ' Catch rolls back and no receipt is kept.
                            batch.CopyStagedFiles()
                            result.Persisted = True
                            result.Success = True
                            result.CompletedAtUtc = Date.UtcNow
                            ' The receipt is written with Success, Persisted and the completion
                            ' time already set, in the same transaction as the changes, so it is
                            ' committed together with them.
                            ProjectChangeReceiptStore.Store(connection, transaction, result.RequestId, fingerprint, result)
                            transaction.Commit()
                        End If
                    Catch
                        ' Any failure, cancellation included, rolls back before the exception
                        ' leaves; the outer handlers then clean up.
                        RollBackQuietly(transaction)
                        Throw
                    End Try
                End Using

                If Not result.DryRun Then
                    ' The workspace is saved and staged files committed only after the transaction
                    ' commits; an exception here reaches the generic handler, which runs CleanUp
                    ' and reports APPLY_CHANGES_FAILED.
                    operationSession.Workspace.Save(databasePath, databasePath)
                    batch.CommitFiles()
                Else
                    ' A dry run reports success with its full item list although nothing was
                    ' persisted.
                    result.Success = True
                    result.CompletedAtUtc = Date.UtcNow
                End If
                operationContext.Report("apply-changes.complete", result.Items.Count, result.Items.Count, "")
                Return result

            Catch ex As OperationCanceledException
                ' Cancellation is cleaned up and rethrown rather than turned into an error result.
                CleanUp(batch, backupPath, result)
                Throw
            Catch ex As ProjectChangeException
                CleanUp(batch, backupPath, result)
                ' The change index becomes a prefix of the details: for index 2 with details "x"
                ' they read "changes[2]: x", and without details just "changes[2]".
                Return Fail(result, ex.Code, ex.Message, If(ex.ChangeIndex >= 0, "changes[" & ex.ChangeIndex.ToString(CultureInfo.InvariantCulture) & "]" & If(String.IsNullOrWhiteSpace(ex.Details), "", ": " & ex.Details), ex.Details))
            Catch ex As ArgumentException
                CleanUp(batch, backupPath, result)
                Return Fail(result, "INVALID_ARGUMENT", ex.Message)
            Catch ex As Exception
                CleanUp(batch, backupPath, result)
                Return Fail(result, "APPLY_CHANGES_FAILED", "The changes could not be applied.", ex.Message)
            Finally
                ' Runs on every path once the session is held, including early returns and
                ' replays.
                operationSession?.Dispose()
            End Try
        End Function

        Private Shared Function ApplyChange(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            ' Kind is trimmed and lowercased, so " Move " dispatches as "move"; a Nothing kind
            ' becomes empty and ends in INVALID_CHANGE_KIND.
            Dim kind = If(change.Kind, String.Empty).Trim().ToLowerInvariant()
            Select Case kind
                Case "add" : Return AddFile(batch, change)
                Case "replace" : Return ReplaceFile(batch, change)
                Case "exclude" : Return ExcludeFile(batch, change)
                Case "cancel-exclusion" : Return CancelExclusion(batch, change)
                Case "cancel-replacement" : Return CancelReplacement(batch, change)
                Case "remove-draft" : Return RemoveDraft(batch, change)
                Case "move" : Return MoveNode(batch, change)
                Case "rename" : Return RenameNode(batch, change)
                Case "attributes" : Return SetAttributes(batch, change)
                Case "properties" : Return SetProperties(batch, change)
                Case "create-sequence" : Return CreateSequence(batch, change)
                Case "set-sequence-status" : Return SetSequenceStatus(batch, change)
                Case "import-package" : Return ImportPackage(batch, change)
                Case Else
                    Throw New ProjectChangeException("INVALID_CHANGE_KIND", "Unknown change kind: " & change.Kind)
            End Select
        End Function

        ''' <summary>
        ''' Stores the lifecycle images vTreeNodeData derives for the file rows, as a desktop save
        ''' does, so readers of the stored tree see the batch's effect.
        ''' </summary>
        Private Shared Sub RefreshFileImages(batch As EditBatch)
            ' Only file rows whose stored images differ from the view's are updated; IS NOT treats
            ' NULL as a comparable value, so NULL against a number counts as a difference while
            ' two NULLs do not. Runs in the batch transaction.
            batch.Execute("
UPDATE TreeNodeData SET ImageIndex=v.ImageIndex, SelectedImageIndex=v.SelectedImageIndex
FROM vTreeNodeData v
WHERE v.ID=TreeNodeData.ID AND COALESCE(TreeNodeData.FilePath,'')<>''
  AND (TreeNodeData.ImageIndex IS NOT v.ImageIndex OR TreeNodeData.SelectedImageIndex IS NOT v.SelectedImageIndex);")
        End Sub

        ''' <summary>
        ''' The on-disk database as it was before the batch, beside it in PRSYS\Backups.
        ''' </summary>
        Private Shared Function CreateBackup(projectPath As String, databasePath As String) As String
            Dim folder = Path.Combine(projectPath, "PRSYS", "Backups")
            Directory.CreateDirectory(folder)
            ' The name is the UTC time to the millisecond plus the first eight hex digits of a new
            ' GUID, so two backups in the same millisecond still differ; Copy with overwrite False
            ' throws rather than replacing an existing file.
            Dim target = Path.Combine(folder, "ProjectDB-" & Date.UtcNow.ToString("yyyyMMdd-HHmmss-fff", CultureInfo.InvariantCulture) & "-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".db")
            File.Copy(databasePath, target, False)
            Return target
        End Function

        Private Shared Sub CleanUp(batch As EditBatch, backupPath As String, result As ProjectChangesResult)
            ' Resets the flags so a failed batch never reports success or persistence, even when
            ' it failed after they were set.
            result.Success = False
            result.Persisted = False
            result.CompletedAtUtc = Nothing
            batch?.DiscardFiles()
            If Not String.IsNullOrEmpty(backupPath) Then
                Try
                    ' A backup that cannot be deleted stays on disk, but its path is still cleared
                    ' from the result.
                    File.Delete(backupPath)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
                result.BackupPath = String.Empty
            End If
        End Sub

        Private Shared Sub RollBackQuietly(transaction As SQLiteTransaction)
            Try
                ' Only the two listed exception types are swallowed; any other rollback error
                ' replaces the exception that was being rethrown.
                transaction.Rollback()
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is SQLiteException
                ' A nested store transaction may already have rolled the whole batch back.
            End Try
        End Sub

        ''' <summary>
        ''' CompletedAtUtc and BackupPath are left as they are; the exception paths call CleanUp
        ''' first to clear them.
        ''' </summary>
        Private Shared Function Fail(result As ProjectChangesResult, code As String, message As String, Optional details As String = Nothing) As ProjectChangesResult
            result.Success = False
            result.Persisted = False
            result.ErrorInfo = ProjectStatusService.CreateError(code, message, details)
            Return result
        End Function

        ''' <summary>
        ''' Carries the error code of a refused change; Execute adds the change's index.
        ''' </summary>
        Private NotInheritable Class ProjectChangeException
            Inherits Exception
            ''' <summary>
            ''' ChangeIndex defaults to -1, meaning not yet tied to a change; Execute's filter
            ''' rewraps only exceptions that still carry it.
            ''' </summary>
            Public Sub New(code As String, message As String, Optional details As String = Nothing, Optional changeIndex As Integer = -1)
                MyBase.New(message)
                Me.Code = code
                Me.Details = details
                Me.ChangeIndex = changeIndex
            End Sub
            Public ReadOnly Property Code As String
            Public ReadOnly Property Details As String
            Public ReadOnly Property ChangeIndex As Integer
        End Class

    End Class

End Namespace
