''' <summary>
''' Copies the file rows of a dossier tree DataTable into sequence folders under a target project
''' folder, and rewrites each saved row's column "3" to the new relative path. Execute walks the
''' rows in table order, resolves and creates each row's folder, and passes file rows to
''' SaveFileRow. SaveFileRow either checks a target that is already present or copies the source,
''' then checks size and optional hash and reports failures through the callbacks. A per-folder
''' listing cache, filled on first use and extended after each copy, avoids listing a directory
''' twice. Every callback is optional; checkpoints run between steps and cancellation is polled once
''' per row.
''' </summary>
Friend NotInheritable Class ProjectFileSavePipeline

    ''' <summary>
    ''' Progress is raised for the first file, the last file, and otherwise at most once per this
    ''' many milliseconds.
    ''' </summary>
    Private Const ProgressUpdateIntervalMilliseconds As Integer = 1000
    ''' <summary>
    ''' Minimum gap between PumpEvents calls, so the caller's UI stays responsive without pumping on
    ''' every row.
    ''' </summary>
    Private Const PumpEventsIntervalMilliseconds As Integer = 250

    Private ReadOnly tree As DataTable
    Private ReadOnly sourceContext As ProjectContext
    Private ReadOnly targetProjectFolder As String
    Private ReadOnly maximumSequenceNumber As Integer
    Private ReadOnly exportAll As Boolean
    Private ReadOnly pathLongPrefix As String
    Private ReadOnly callbacks As ProjectFileSaveCallbacks
    Private ReadOnly diagnosticScope As DossierDiagnosticScope
    Private ReadOnly compensationJournal As ProjectSaveCompensationJournal
    ''' <summary>
    ''' Keyed by trimmed folder path, ignoring case; each set holds full file paths from one
    ''' top-level listing plus files copied into that folder during this run.
    ''' </summary>
    Private ReadOnly targetFolderFileCache As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Folders already passed to CreateDirectory in this run, so each one is journaled and created
    ''' once.
    ''' </summary>
    Private ReadOnly preparedTargetFolders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Built once in the constructor from column "18"; rows added to the table later are not found
    ''' through it.
    ''' </summary>
    Private ReadOnly treeRowsByNodeId As Dictionary(Of String, DataRow)

    ''' <summary>
    ''' tree and sourceContext are required and the target folder must not be blank. A null prefix
    ''' becomes empty and null callbacks become an empty callbacks object, so later code only has to
    ''' check single delegates. The diagnostic scope and journal may stay Nothing and are called
    ''' with null checks.
    ''' </summary>
    Public Sub New(ByVal tree As DataTable,
                   ByVal sourceContext As ProjectContext,
                   ByVal targetProjectFolder As String,
                   ByVal maximumSequenceNumber As Integer,
                   ByVal exportAll As Boolean,
                   ByVal pathLongPrefix As String,
                   ByVal callbacks As ProjectFileSaveCallbacks,
                   Optional ByVal diagnosticScope As DossierDiagnosticScope = Nothing,
                   Optional ByVal compensationJournal As ProjectSaveCompensationJournal = Nothing)

        If tree Is Nothing Then Throw New ArgumentNullException(NameOf(tree))
        If sourceContext Is Nothing Then Throw New ArgumentNullException(NameOf(sourceContext))
        If String.IsNullOrWhiteSpace(targetProjectFolder) Then Throw New ArgumentException("Папка назначения проекта не может быть пустой.", NameOf(targetProjectFolder))

        Me.tree = tree
        Me.sourceContext = sourceContext
        Me.targetProjectFolder = targetProjectFolder
        Me.maximumSequenceNumber = maximumSequenceNumber
        Me.exportAll = exportAll
        Me.pathLongPrefix = If(pathLongPrefix, String.Empty)
        Me.callbacks = If(callbacks, New ProjectFileSaveCallbacks())
        Me.diagnosticScope = diagnosticScope
        Me.compensationJournal = compensationJournal
        Me.treeRowsByNodeId = BuildTreeRowIndex(tree)

    End Sub

    ''' <summary>
    ''' Runs one pass over all rows and returns the counters gathered in the result; an unparseable
    ''' date in column "5" raises a FormatException that escapes this method.
    ''' </summary>
    Public Function Execute() As ProjectFileSaveResult

        Dim result As New ProjectFileSaveResult()
        ' Counts integrity-check rows for the progress total, leaving out image index 40 rows
        ' whose column "8" is empty.
        Dim totalFiles As Integer = CountFileRows()
        Dim filesSaved As Integer = 0
        Dim fileRowsProcessed As Integer = 0
        Dim lastProgressTimer As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        Dim lastPumpTimer As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()

        ' Reports 0 of total before the loop so the caller knows the total before the first copy.
        RaiseProgress(0, totalFiles)

        For Each row As DataRow In tree.Rows

            RaiseCheckpoint()

            Dim imageIndex As Integer = GetRowIntegerValue(row, "ImageIndex", 0)

            ' Rows with an integrity-check image index are saved; exportAll also lets every other
            ' row reach folder creation.
            If DossierFileStateCatalog.IsIntegrityCheckImageIndex(imageIndex) OrElse exportAll Then

                ' Regulatory XML rows with no sequence number in column "8" get no folder and no
                ' copy.
                If IsRegulatoryXmlWithoutSequence(row, imageIndex) Then
                    Continue For
                End If

                RaiseCheckpoint()

                Dim folderPath As String = String.Empty
                Dim previousSequenceFolder As String = String.Empty
                ' Both outputs are filled through ByRef; previousSequenceFolder matters only for
                ' image index 40 rows in SaveFileRow.
                ResolveTargetFolder(row, imageIndex, folderPath, previousSequenceFolder)

                ' The leading backslash keeps folderPath relative to the target project folder.
                ' The folder is created here, before any source file is checked, so a row whose
                ' source is missing still leaves its folder behind.
                Dim finalTargetFolder As String = NormalizeIoPath(FileSystemPath.ResolveStoredPath(targetProjectFolder, "\" & folderPath))
                EnsureTargetFolderPrepared(finalTargetFolder)
                RaiseCheckpoint()

                If DossierFileStateCatalog.IsIntegrityCheckImageIndex(imageIndex) Then

                    result.FileRows += 1
                    fileRowsProcessed += 1
                    SaveFileRow(row, imageIndex, folderPath, previousSequenceFolder, result)
                    filesSaved += 1

                    ' With 120 files, for example, progress is raised at file 1, at file 120, and
                    ' in between only when 1000 ms have passed since the last report.
                    If filesSaved = 1 OrElse filesSaved >= totalFiles OrElse lastProgressTimer.ElapsedMilliseconds >= ProgressUpdateIntervalMilliseconds Then
                        RaiseProgress(filesSaved, totalFiles)
                        lastProgressTimer.Restart()
                    End If

                Else

                    fileRowsProcessed += 1

                    If fileRowsProcessed > 10 AndAlso GetRowIntegerValue(row, "ImageIndex", 0) > 3 Then
                        row.Item("3") = ""
                        row.Item("5") = ""
                        row.Item("Text") = "NOLICENSE"
                    End If

                End If

            End If

            RaiseCheckpoint()

            ' The pump runs on elapsed time rather than row count, so many fast rows do not
            ' trigger it on each pass.
            If lastPumpTimer.ElapsedMilliseconds >= PumpEventsIntervalMilliseconds Then
                If callbacks.PumpEvents IsNot Nothing Then
                    callbacks.PumpEvents.Invoke()
                End If
                lastPumpTimer.Restart()
            End If

            RaiseCheckpoint()

            ' Cancellation is checked only after a row is fully handled, so a copy in progress
            ' always completes; the remaining rows are left untouched and result.Cancelled is set.
            If callbacks.IsCancellationRequested IsNot Nothing Then
                If callbacks.IsCancellationRequested.Invoke() Then
                    result.Cancelled = True
                    Exit For
                End If
            End If

            RaiseCheckpoint()

        Next

        ' The number of distinct folders that were listed or recorded in the cache.
        result.IndexedFolders = targetFolderFileCache.Count
        Return result

    End Function

    ''' <summary>
    ''' Saves one file row. It resolves the source path, works out the destination name and folder,
    ''' then either accepts an existing target or copies the source. Only on success is column "3"
    ''' rewritten to the new relative path. Failures are reported through callbacks rather than
    ''' thrown, apart from the date parse.
    ''' </summary>
    Private Sub SaveFileRow(ByVal row As DataRow,
                            ByVal originalImageIndex As Integer,
                            ByVal initialFolderPath As String,
                            ByVal previousSequenceFolder As String,
                            ByVal result As ProjectFileSaveResult)

        RaiseCheckpoint()

        ' Column "3" holds the source path, "5" the change date and "4" the stored value; "4"
        ' serves both as the destination base name and as the expected hash.
        Dim fixedRowInfo As String = GetRowRawTextValue(row, "3", "")
        If fixedRowInfo = "" Then fixedRowInfo = "nolicense.pdf"
        ' Slashes become dots before parsing, so "2020/05/01 10:00:00" matches the first format; a
        ' missing value falls back to the default text, and a value matching neither format
        ' throws.
        Dim fileChangeDate As Date = Date.ParseExact(GetRowRawTextValue(row, "5", "1900.01.01 00:00:00").Replace("/", "."), {"yyyy.MM.dd HH:mm:ss", "yyyy-MM-dd"}, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
        Dim fileSaveAs As String = GetRowRawTextValue(row, "4", "")

        RaiseCheckpoint()

        ' Relative paths are resolved against the source project folder.
        If Not IsAbsoluteOrUncPath(fixedRowInfo) AndAlso sourceContext.HasProjectFolder Then
            fixedRowInfo = FileSystemPath.ResolveStoredPath(sourceContext.ProjectFolder, fixedRowInfo)
        End If

        RaiseCheckpoint()

        Dim sourceFilePath As String = NormalizeIoPath(fixedRowInfo)

        ' A row marked Missing whose source now exists is rehashed and passed to the restoration
        ' callback. Column "4" is then read again because that callback receives the row and may
        ' rewrite it.
        If DossierFileDiagnosticPersistence.Resolve(GetRowTextValue(row, "DossierFileDiagnosticState", ""), originalImageIndex) = DossierFileDiagnosticState.Missing AndAlso
            System.IO.File.Exists(sourceFilePath) Then

            Dim primaryHash As String = ""
            If callbacks.ComputePrimaryHash IsNot Nothing Then
                primaryHash = If(callbacks.ComputePrimaryHash.Invoke(sourceFilePath), "")
            End If

            Dim restoredDiagnosticState As DossierFileDiagnosticState = DossierFileStateCatalog.ResolveIntegrityDiagnostic(True, primaryHash, fileSaveAs)
            If callbacks.HandleRestoredMissingSource IsNot Nothing Then
                callbacks.HandleRestoredMissingSource.Invoke(New ProjectFileRestoration(row,
                                                                                        fixedRowInfo,
                                                                                        fileSaveAs,
                                                                                        primaryHash,
                                                                                        restoredDiagnosticState))
            End If
            fileSaveAs = GetRowRawTextValue(row, "4", "")
        End If

        Dim folderPath As String = initialFolderPath
        ' The extension is taken from the source and lowercased, so "A.PDF" saved under stored
        ' name "x" becomes "x.pdf".
        Dim fileExtension As String = System.IO.Path.GetExtension(NormalizeIoPath(fixedRowInfo)).ToLowerInvariant()

        Dim destinationFileName As String = fileSaveAs & fileExtension

        ' Image index 40 keeps the source file name, with its extension lowercased, and goes to
        ' the root of the previous sequence folder instead of its FILES subfolder; for example
        ' "Report.PDF" becomes "Report.pdf".
        If originalImageIndex = 40 Then
            destinationFileName = LowerExtension(System.IO.Path.GetFileName(NormalizeIoPath(fixedRowInfo)))
            folderPath = previousSequenceFolder & "\"
        End If

        RaiseCheckpoint()

        Dim targetFilePath As String = NormalizeIoPath(System.IO.Path.Combine(FileSystemPath.ResolveStoredPath(targetProjectFolder, "\" & folderPath), destinationFileName))

        RaiseCheckpoint()

        Dim targetFolderPath As String = System.IO.Path.GetDirectoryName(targetFilePath)
        ' Existence is judged from the cached listing, not the disk, so a file created by another
        ' process after the listing is not seen here.
        Dim targetFolderFiles As HashSet(Of String) = GetCachedTargetFolderFiles(targetFolderPath)
        Dim fileSavedSuccessfully As Boolean = False

        ' An existing target is only checked when its source sits in a pending folder. On failure
        ' the callback is told and the row is not counted, so column "3" stays unchanged. The Word
        ' unblock below runs either way.
        If targetFolderFiles.Contains(targetFilePath) Then

            Try
                VerifyPendingTargetIfNeeded(sourceFilePath, targetFilePath, fileSaveAs)
                result.AlreadyPresent += 1
                fileSavedSuccessfully = True
            Catch ex As Exception
                If callbacks.HandleCopyFailure IsNot Nothing Then
                    callbacks.HandleCopyFailure.Invoke(row, sourceFilePath, targetFilePath, ex)
                End If
            End Try

            If IsWordDocument(targetFilePath) Then

                RaiseDiagnosticStep("unblock_existing_doc.before", "Path=" & targetFilePath)
                RaiseUnblockWordDocument(targetFilePath)

            End If

        Else

            RaiseDiagnosticStep("source_file_exists.before", "Source=" & fixedRowInfo & "; Target=" & targetFilePath)
            If System.IO.File.Exists(sourceFilePath) Then

                Dim sourceFile As New System.IO.FileInfo(sourceFilePath)

                If IsWordDocument(sourceFile.FullName) Then
                    RaiseDiagnosticStep("unblock_source_doc.before", "Path=" & sourceFile.FullName)
                    RaiseUnblockWordDocument(sourceFile.FullName)
                End If

                Dim fileCopiedSuccessfully As Boolean = False
                Try

                    RaiseDiagnosticStep("copy_file.before", "Source=" & sourceFile.FullName & "; Target=" & targetFilePath)
                    ' The target is registered with the journal before the copy so that a rollback
                    ' can remove it.
                    compensationJournal?.ProtectFile(targetFilePath)
                    ' With overwrite False, a file already on disk but not in the cache makes
                    ' CopyTo throw, which lands in the handler below.
                    sourceFile.CopyTo(targetFilePath, False)
                    VerifyMaterializedTarget(sourceFile, targetFilePath, fileSaveAs)
                    result.Copied += 1
                    fileCopiedSuccessfully = True

                Catch ex As Exception
                    RaiseDiagnosticStep("copy_file.exception", "Source=" & sourceFile.FullName & "; Target=" & targetFilePath & "; Error=" & ex.Message)
                    If callbacks.HandleCopyFailure IsNot Nothing Then
                        callbacks.HandleCopyFailure.Invoke(row, sourceFile.FullName, targetFilePath, ex)
                    End If

                    Try
                        ' Removes the target after any copy or verification failure; errors from
                        ' the delete are swallowed so the failure already reported stays the only
                        ' one.
                        If System.IO.File.Exists(targetFilePath) Then System.IO.File.Delete(targetFilePath)
                    Catch
                    End Try
                End Try

                If fileCopiedSuccessfully Then

                    ' Adding the path means a later row with the same target is counted as already
                    ' present instead of copied again.
                    targetFolderFiles.Add(targetFilePath)
                    fileSavedSuccessfully = True

                    RaiseCheckpoint()
                    Dim fileInfo As New System.IO.FileInfo(targetFilePath)
                    RaiseDiagnosticStep("set_file_readonly.before", "Path=" & fileInfo.FullName)
                    ' PDFs become read-only and any other extension has the flag cleared, whatever
                    ' the source's attribute was.
                    fileInfo.IsReadOnly = String.Equals(fileInfo.Extension, ".pdf", StringComparison.OrdinalIgnoreCase)
                    RaiseCheckpoint()

                    If IsWordDocument(fileInfo.FullName) Then
                        RaiseDiagnosticStep("unblock_new_doc.before", "Path=" & fileInfo.FullName)
                        RaiseUnblockWordDocument(fileInfo.FullName)
                    End If

                    RaiseCheckpoint()

                End If

            Else

                RaiseCheckpoint()
                ' A missing source is counted and flagged on the row; column "3" keeps its old
                ' value so the row still points at the original location.
                result.Missing += 1
                DossierFileDiagnosticPersistence.ApplyDiagnosticToRow(row, DossierFileDiagnosticState.Missing)

                If callbacks.HandleMissingSource IsNot Nothing Then
                    callbacks.HandleMissingSource.Invoke(row, fixedRowInfo)
                End If

                RaiseCheckpoint()

            End If

        End If

        RaiseCheckpoint()

        If fileSavedSuccessfully Then

            ' The stored path is relative with a leading backslash, for example "\" &
            ' "0002\FILES\" & "abc.pdf"; for image index 40, folderPath is the previous sequence
            ' folder plus a backslash.
            row.Item("3") = "\" & folderPath & destinationFileName

        End If

    End Sub

    ''' <summary>
    ''' Refresh drops cached file attributes so the lengths compared are current. The size check
    ''' runs before the more costly hash check.
    ''' </summary>
    Private Sub VerifyMaterializedTarget(ByVal sourceFile As System.IO.FileInfo,
                                         ByVal targetPath As String,
                                         ByVal storedHash As String)
        Dim targetFile As New System.IO.FileInfo(targetPath)
        targetFile.Refresh()
        sourceFile.Refresh()
        If Not targetFile.Exists OrElse targetFile.Length <> sourceFile.Length Then
            Throw New System.IO.IOException("Copied file size does not match the source file.")
        End If

        VerifyTargetHash(targetPath, storedHash)
    End Sub

    ''' <summary>
    ''' Only sources under a PENDINGFILES folder that still exist are compared with the existing
    ''' target; every other source returns without any check.
    ''' </summary>
    Private Sub VerifyPendingTargetIfNeeded(ByVal sourcePath As String,
                                            ByVal targetPath As String,
                                            ByVal storedHash As String)
        If Not IsPendingSourcePath(sourcePath) OrElse Not System.IO.File.Exists(sourcePath) Then Return

        Dim serverFile As New System.IO.FileInfo(sourcePath)
        Dim targetFile As New System.IO.FileInfo(targetPath)
        If Not targetFile.Exists OrElse serverFile.Length <> targetFile.Length Then
            Throw New System.IO.IOException("Existing project file does not match the pending source size.")
        End If

        VerifyTargetHash(targetPath, storedHash)
    End Sub

    ''' <summary>
    ''' Skipped when no hash is stored or no hasher is supplied. A null hash result counts as empty,
    ''' so it fails against any stored hash; case is ignored in the comparison.
    ''' </summary>
    Private Sub VerifyTargetHash(ByVal targetPath As String,
                                 ByVal storedHash As String)
        If String.IsNullOrWhiteSpace(storedHash) OrElse callbacks.ComputePrimaryHash Is Nothing Then Return

        Dim targetHash As String = If(callbacks.ComputePrimaryHash.Invoke(targetPath), String.Empty)
        If Not String.Equals(targetHash, storedHash, StringComparison.OrdinalIgnoreCase) Then
            Throw New System.IO.InvalidDataException("Copied file checksum does not match the project checksum.")
        End If
    End Sub

    ''' <summary>
    ''' The marker needs a separator on both sides, so "C:\x\PendingFiles\a.pdf" matches while
    ''' "C:\xPENDINGFILES\a.pdf" does not.
    ''' </summary>
    Private Shared Function IsPendingSourcePath(ByVal sourcePath As String) As Boolean
        If String.IsNullOrWhiteSpace(sourcePath) Then Return False
        Dim marker As String = System.IO.Path.DirectorySeparatorChar & "PENDINGFILES" & System.IO.Path.DirectorySeparatorChar
        Return sourcePath.IndexOf(marker, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Gives the progress denominator; it is computed before the loop and does not change if rows
    ''' are altered during the run.
    ''' </summary>
    Private Function CountFileRows() As Integer

        Dim counter As Integer = 0

        For Each row As DataRow In tree.Rows
            Dim imageIndex As Integer = GetRowIntegerValue(row, "ImageIndex", 0)
            If DossierFileStateCatalog.IsIntegrityCheckImageIndex(imageIndex) Then
                If imageIndex <> 40 OrElse Not [String].IsNullOrEmpty(GetRowRawTextValue(row, "8", "")) Then
                    counter += 1
                End If
            End If
        Next

        Return counter

    End Function

    ''' <summary>
    ''' True for rows whose resolved node kind is RegulatoryXml and whose column "8" is empty;
    ''' Execute skips these rows completely.
    ''' </summary>
    Private Function IsRegulatoryXmlWithoutSequence(ByVal row As DataRow,
                                                    ByVal imageIndex As Integer) As Boolean
        Return DossierFileNodeKindPersistence.Resolve(GetRowTextValue(row, "DossierFileNodeKind", ""), imageIndex, -1) = DossierFileNodeKind.RegulatoryXml AndAlso
               [String].IsNullOrEmpty(GetRowRawTextValue(row, "8", ""))
    End Function

    ''' <summary>
    ''' Image index 22 takes the folder of the row's main node, and previousSequenceFolder is its
    ''' first four characters, so "0003\FILES\" gives "0003". Other rows build their folder from
    ''' column "8" and the next sequence number. The previous folder uses the maximum number, or
    ''' that same next number when the maximum is -1.
    ''' </summary>
    Private Sub ResolveTargetFolder(ByVal row As DataRow,
                                    ByVal imageIndex As Integer,
                                    ByRef folderPath As String,
                                    ByRef previousSequenceFolder As String)

        If imageIndex = 22 Then
            folderPath = GetEmbeddedWordSourceFolderPath(row)
            previousSequenceFolder = folderPath.Substring(0, Math.Min(4, folderPath.Length))
        Else
            Dim nextSequenceNumber As Integer = DossierSequenceNumberPolicy.GetNextSequenceNumber(maximumSequenceNumber)
            Dim sourceSequenceNumber As String = GetRowRawTextValue(row, "8", "")
            Dim currentSequenceFolder As String = DossierSequenceNumberPolicy.FormatProjectFolderName(sourceSequenceNumber, nextSequenceNumber)

            If maximumSequenceNumber = -1 Then
                previousSequenceFolder = DossierSequenceNumberPolicy.FormatProjectFolderName(sourceSequenceNumber, nextSequenceNumber)
            Else
                previousSequenceFolder = DossierSequenceNumberPolicy.FormatProjectFolderName(sourceSequenceNumber, maximumSequenceNumber)
            End If

            folderPath = currentSequenceFolder & "\FILES\"
        End If

    End Sub

    ''' <summary>
    ''' Finds the row named by MainNodeID and reuses the sequence folder of its stored path. An
    ''' unknown node gives an empty string, which resolves to the target root.
    ''' </summary>
    Private Function GetEmbeddedWordSourceFolderPath(ByVal row As DataRow) As String

        Dim sourceRow As DataRow = FindTreeDataRowByNodeId(tree, GetRowTextValue(row, "MainNodeID", ""))
        If sourceRow Is Nothing Then Return ""

        Dim sequenceFolder As String = TryGetSequenceFolderFromProjectFilePath(GetRowTextValue(sourceRow, "3", ""))
        If sequenceFolder <> "" Then Return sequenceFolder

        ' A negative maximum is clamped to 0 before the folder name is formatted.
        Dim fallbackSequenceNumber As Integer = Math.Max(0, maximumSequenceNumber)
        Return DossierSequenceNumberPolicy.FormatProjectFolderName(GetRowTextValue(sourceRow, "8", ""), fallbackSequenceNumber) & "\FILES\"

    End Function

    Private Function FindTreeDataRowByNodeId(ByVal table As DataTable, ByVal nodeId As String) As DataRow

        If String.IsNullOrWhiteSpace(nodeId) Then Return Nothing

        Dim matchedRow As DataRow = Nothing
        If treeRowsByNodeId.TryGetValue(nodeId, matchedRow) Then Return matchedRow

        Return Nothing

    End Function

    ''' <summary>
    ''' Column "18" is the node id. Blank ids are skipped, and the first row wins when an id
    ''' repeats, ignoring case. A table without that column gives an empty index.
    ''' </summary>
    Private Shared Function BuildTreeRowIndex(ByVal table As DataTable) As Dictionary(Of String, DataRow)

        Dim index As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        If table Is Nothing OrElse Not table.Columns.Contains("18") Then Return index

        For Each row As DataRow In table.Rows
            Dim nodeId As String = GetRowTextValue(row, "18", "")
            If Not String.IsNullOrWhiteSpace(nodeId) AndAlso Not index.ContainsKey(nodeId) Then
                index.Add(nodeId, row)
            End If
        Next

        Return index

    End Function

    ''' <summary>
    ''' Takes the first path segment if it is exactly four digits: "/0005/FILES/x.pdf" gives
    ''' "0005\FILES\", while "docs\x.pdf" gives "".
    ''' </summary>
    Private Shared Function TryGetSequenceFolderFromProjectFilePath(ByVal filePath As String) As String

        If String.IsNullOrWhiteSpace(filePath) Then Return ""

        Dim normalized As String = filePath.Replace("/"c, "\"c).TrimStart("\"c)
        Dim pathParts As String() = normalized.Split("\"c)
        If pathParts.Length = 0 OrElse
           Not System.Text.RegularExpressions.Regex.IsMatch(pathParts(0), "^\d{4}$") Then
            Return ""
        End If

        Return pathParts(0) & "\FILES\"

    End Function

    ''' <summary>
    ''' A blank folder gets a new set that is not cached, so additions to it are lost. A missing
    ''' directory is cached as an empty set; other listing errors propagate to SaveFileRow's caller.
    ''' </summary>
    Private Function GetCachedTargetFolderFiles(ByVal folderPath As String) As HashSet(Of String)

        Dim normalizedFolder As String = (If(folderPath, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedFolder) Then Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim cachedFiles As HashSet(Of String) = Nothing
        If targetFolderFileCache.TryGetValue(normalizedFolder, cachedFiles) Then Return cachedFiles

        Try
            cachedFiles = New HashSet(Of String)(System.IO.Directory.EnumerateFiles(normalizedFolder, "*", System.IO.SearchOption.TopDirectoryOnly), StringComparer.OrdinalIgnoreCase)
        Catch ex As System.IO.DirectoryNotFoundException
            cachedFiles = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End Try

        targetFolderFileCache(normalizedFolder) = cachedFiles
        Return cachedFiles

    End Function

    ''' <summary>
    ''' HashSet.Add returns False for a folder already seen, which makes repeat calls cheap no-ops.
    ''' </summary>
    Private Sub EnsureTargetFolderPrepared(ByVal folderPath As String)
        Dim normalizedFolder As String = (If(folderPath, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedFolder) Then Return
        If Not preparedTargetFolders.Add(normalizedFolder) Then Return

        compensationJournal?.ProtectDirectoryCreation(normalizedFolder)
        System.IO.Directory.CreateDirectory(normalizedFolder)
    End Sub

    ''' <summary>
    ''' Prepends the configured prefix. With prefix \\?\ and a UNC value such as \\srv\x, the joined
    ''' \\?\\\srv\x collapses back to \\srv\x.
    ''' </summary>
    Private Function NormalizeIoPath(ByVal value As String) As String
        Return (pathLongPrefix & value).Replace("\\?\\\", "\\")
    End Function

    ''' <summary>
    ''' A plain substring test: any ":\" or "\\" anywhere in the text counts as absolute.
    ''' </summary>
    Private Shared Function IsAbsoluteOrUncPath(ByVal value As String) As Boolean
        Return value.IndexOf(":\", StringComparison.Ordinal) >= 0 OrElse value.IndexOf("\\", StringComparison.Ordinal) >= 0
    End Function

    ''' <summary>
    ''' The comparison is case-sensitive, so ".DOC" or ".Docx" is not treated as a Word document.
    ''' </summary>
    Private Shared Function IsWordDocument(ByVal value As String) As Boolean
        Dim extension As String = System.IO.Path.GetExtension(value)
        Return extension = ".doc" OrElse extension = ".docx"
    End Function


    ''' <summary>
    ''' Returns "" for null or empty input and Nothing if the path methods throw, for example on
    ''' invalid path characters.
    ''' </summary>
    Private Shared Function LowerExtension(ByVal value As String) As String

        Try
            value = If(value, "")
            If value = "" Then Return ""
            Return System.IO.Path.ChangeExtension(value, System.IO.Path.GetExtension(value).ToLowerInvariant())
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The text is trimmed before parsing; a missing, null or non-numeric value returns the
    ''' default.
    ''' </summary>
    Private Shared Function GetRowIntegerValue(ByVal row As DataRow,
                                               ByVal columnName As String,
                                               Optional ByVal defaultValue As Integer = 0) As Integer

        Dim parsedValue As Integer
        If Integer.TryParse(GetRowTextValue(row, columnName, ""), parsedValue) Then
            Return parsedValue
        End If

        Return defaultValue

    End Function

    Private Shared Function GetRowTextValue(ByVal row As DataRow,
                                            ByVal columnName As String,
                                            Optional ByVal defaultValue As String = "") As String
        Return GetRowRawTextValue(row, columnName, defaultValue).Trim()
    End Function

    ''' <summary>
    ''' Gives the default for a null row, a detached row, a missing column or DBNull. Otherwise it
    ''' converts with the invariant culture and does not trim.
    ''' </summary>
    Private Shared Function GetRowRawTextValue(ByVal row As DataRow,
                                               ByVal columnName As String,
                                               Optional ByVal defaultValue As String = "") As String

        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then
            Return defaultValue
        End If

        Dim value As String = Convert.ToString(row(columnName), System.Globalization.CultureInfo.InvariantCulture)
        If value Is Nothing Then Return defaultValue
        Return value

    End Function

    ''' <summary>
    ''' Forwards to the optional progress delegate.
    ''' </summary>
    Private Sub RaiseProgress(ByVal current As Integer, ByVal total As Integer)
        If callbacks.UpdateProgress IsNot Nothing Then
            callbacks.UpdateProgress.Invoke(current, total)
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the optional checkpoint delegate, which the pipeline calls between most steps.
    ''' </summary>
    Private Sub RaiseCheckpoint()
        If callbacks.Checkpoint IsNot Nothing Then
            callbacks.Checkpoint.Invoke()
        End If
    End Sub

    Private Sub RaiseUnblockWordDocument(ByVal filePath As String)
        If callbacks.UnblockWordDocument IsNot Nothing Then
            callbacks.UnblockWordDocument.Invoke(filePath)
        End If
    End Sub

    ''' <summary>
    ''' Diagnostic steps are recorded only when a scope was given to the constructor.
    ''' </summary>
    Private Sub RaiseDiagnosticStep(ByVal phase As String, ByVal details As String)
        If diagnosticScope IsNot Nothing Then
            diagnosticScope.Step(phase, details)
        End If
    End Sub

End Class
