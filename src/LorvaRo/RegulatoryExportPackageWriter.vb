' Builds one regulatory ZIP package from an already open SQLite connection and publishes it at the
' requested output path. Export fills a query template from the request, has SqliteToXmlConverter
' write an XML file from that query, then runs the same query again into a DataTable. That table
' is validated and turned into a map of file keys to replacement paths for XmlToZipArchiver. The
' archive is built in a per-call temporary folder and copied out, either straight to the target or
' through a sibling .tmp file that is then moved into place. Cancellation is checked between
' stages and during the copy, and the finally block tries to remove the intermediates.
Imports System.Data.SQLite
Imports System.Globalization

''' <summary>
''' Описывает один regulatory-пакет, полученный из SQLite-проекта.
''' </summary>
Friend NotInheritable Class RegulatoryExportPackageRequest

    ''' <summary>
    ''' Resolved with Path.GetFullPath, so a relative value is taken against the current directory;
    ''' its file name also names the intermediate XML (extension changed to xml) and the temporary
    ''' ZIP.
    ''' </summary>
    Public Property OutputPath As String = String.Empty
    Public Property EDocCode As String = "R.022"
    ''' <summary>
    ''' An empty or null EDocId or EDocDateTime is generated at export time: a new GUID, or the
    ''' local clock with one fractional-second digit.
    ''' </summary>
    Public Property EDocId As String = String.Empty
    Public Property EDocDateTime As String = String.Empty
    Public Property RegistrationKindCode As String = String.Empty
    Public Property RegistrationFileIndicator As Integer = 1
    Public Property SourceSequenceNumber As Integer
    Public Property ExportSequenceNumber As Integer
    Public Property CountryCode As String = "RU"
    Public Property ProjectFolder As String = String.Empty
    ''' <summary>
    ''' A blank value is replaced by "RU" when the query is built.
    ''' </summary>
    Public Property ReferentCountryCode As String = String.Empty
    Public Property HashAlgorithm As String = "MD5"
    Public Property SchemaIndex As Integer
    ''' <summary>
    ''' Blank means the system temp path; each export creates its own GUID-named subfolder here and
    ''' deletes it afterwards.
    ''' </summary>
    Public Property TempRoot As String = String.Empty
    ''' <summary>
    ''' True copies straight onto the output path; false copies to a sibling .tmp file and then
    ''' moves it over the output.
    ''' </summary>
    Public Property PublishDirectly As Boolean
    Public Property WithoutFiles As Boolean
    ''' <summary>
    ''' When false, Export throws IOException if the output already exists after the archive is
    ''' built; the value is also passed as the overwrite flag of File.Move.
    ''' </summary>
    Public Property OverwriteExisting As Boolean = True
    ''' <summary>
    ''' RequireDataRows and RequireChecksums are checked by ValidateRows after the XML has already
    ''' been written to the temporary folder.
    ''' </summary>
    Public Property RequireDataRows As Boolean
    Public Property RequireChecksums As Boolean
    Public Property ThrowOnMissingFiles As Boolean

End Class

''' <summary>
''' Формирует готовый regulatory ZIP на основе одного SQLite-соединения проекта.
''' </summary>
Friend NotInheritable Class RegulatoryExportPackageWriter

    ''' <summary>
    ''' Only shared members are used, so instances are not allowed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the absolute output path on success; on any failure the exception is logged and
    ''' rethrown after cleanup.
    ''' </summary>
    Public Shared Function Export(request As RegulatoryExportPackageRequest, connection As SQLiteConnection, operationContext As DossierOperationContext) As String

        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If
        If connection Is Nothing Then
            Throw New ArgumentNullException(NameOf(connection))
        End If
        ' Export neither opens nor closes the connection; the caller owns it for both the XML
        ' conversion and the second query.
        If connection.State <> ConnectionState.Open Then
            Throw New InvalidOperationException("SQLite-соединение операции экспорта не открыто.")
        End If
        If operationContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(operationContext))
        End If

        Dim normalizedOutputPath = System.IO.Path.GetFullPath(request.OutputPath)
        Dim zipPath = String.Empty
        Dim transferPath = String.Empty
        Dim temporaryDirectory = String.Empty
        ' publishedDirectly and succeeded together tell the finally block whether a partially
        ' written target was created by this call and must be removed.
        Dim publishedDirectly = False
        Dim succeeded = False
        ' The scope is closed with Complete on success or Fail in the catch block.
        Dim scope = DossierDiagnosticLog.BeginOperation(
            "RegulatoryExportPackageWriter.Export",
            request.ProjectFolder,
            "Output=" & normalizedOutputPath & "; SourceSequence=" & request.SourceSequenceNumber.ToString(CultureInfo.InvariantCulture) &
            "; ExportSequence=" & request.ExportSequenceNumber.ToString(CultureInfo.InvariantCulture) &
            "; Country=" & request.CountryCode)

        Try
            operationContext.ThrowIfCancellationRequested()
            ' The "N" GUID format gives 32 hex digits with no hyphens, so concurrent exports get
            ' separate folders.
            temporaryDirectory = System.IO.Path.Combine(If(String.IsNullOrWhiteSpace(request.TempRoot), System.IO.Path.GetTempPath(), request.TempRoot), Guid.NewGuid().ToString("N"))
            System.IO.Directory.CreateDirectory(temporaryDirectory)

            Dim xmlPath = System.IO.Path.Combine(temporaryDirectory, System.IO.Path.ChangeExtension(System.IO.Path.GetFileName(normalizedOutputPath), "xml"))
            zipPath = System.IO.Path.Combine(temporaryDirectory, System.IO.Path.GetFileName(normalizedOutputPath))
            ' For output "pkg.zip" the XML is "pkg.xml" and the ZIP "pkg.zip"; an output named
            ' "pkg.xml" would make both the same file, so the ZIP falls back to a fixed name.
            If String.Equals(zipPath, xmlPath, StringComparison.OrdinalIgnoreCase) Then
                zipPath = System.IO.Path.Combine(temporaryDirectory, "export_archive.zip")
            End If

            Dim edocId = If(request.EDocId, String.Empty)
            If edocId = String.Empty Then edocId = Guid.NewGuid().ToString()
            Dim edocDateTime = If(request.EDocDateTime, String.Empty)
            If edocDateTime = String.Empty Then edocDateTime = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.f", CultureInfo.InvariantCulture)

            ' The arguments fill placeholders {0} through {9} of the template in exactly this
            ' order, so reordering them changes the query.
            Dim querySQL = String.Format(CultureInfo.InvariantCulture, SQLQueries.qExportXML,
                request.EDocCode,
                edocId,
                edocDateTime,
                request.RegistrationKindCode,
                request.RegistrationFileIndicator,
                request.SourceSequenceNumber,
                If(String.IsNullOrWhiteSpace(request.ReferentCountryCode), "RU", request.ReferentCountryCode),
                request.ExportSequenceNumber,
                request.HashAlgorithm,
                request.CountryCode)

            operationContext.Report("export.xml", 0L, 0L, System.IO.Path.GetFileName(xmlPath))
            Dim xmlConverter As New SqliteToXmlConverter(request.SchemaIndex)
            xmlConverter.ConvertSqliteToXml(xmlPath, connection, querySQL)

            operationContext.ThrowIfCancellationRequested()
            ' The same SQL runs a second time into memory so rows can be checked and file mappings
            ' read; if validation fails, only temporary files exist yet.
            Dim rows = Query(connection, querySQL)
            ValidateRows(rows, request)

            ' Rows with a null key are skipped; for a repeated key the last row wins, and a null
            ' NewPath becomes an empty string. Example: key "a" with NewPath "x", then key "a"
            ' with null, maps "a" to "".
            Dim fileReplacements = rows.AsEnumerable().
                Where(Function(row) row.Field(Of String)("DrugAttributeEnumText") IsNot Nothing).
                GroupBy(Function(row) row.Field(Of String)("DrugAttributeEnumText")).
                ToDictionary(Function(group) group.Key, Function(group) If(group.Last().Field(Of String)("NewPath"), String.Empty))
            Dim zipArchiver As New XmlToZipArchiver()
            zipArchiver.CreateArchiveWithModifiedXml(
                xmlPath,
                zipPath,
                request.ProjectFolder,
                fileReplacements,
                request.WithoutFiles,
                Sub(info)
                    ' Checking cancellation inside the progress callback lets a cancel stop
                    ' archiving mid-way instead of after it finishes.
                    operationContext.ThrowIfCancellationRequested()
                    If info IsNot Nothing Then
                        operationContext.Report("export.archive", info.CurrentCount, info.TotalCount, info.Stage & If(String.IsNullOrWhiteSpace(info.Detail), String.Empty, ": " & info.Detail))
                    End If
                End Sub,
                request.ThrowOnMissingFiles)

            operationContext.ThrowIfCancellationRequested()
            ' The existence check happens only after the archive is built, just before anything is
            ' written to the target.
            If Not request.OverwriteExisting AndAlso System.IO.File.Exists(FileSystemPath.ToFileSystemPath(normalizedOutputPath)) Then
                Throw New System.IO.IOException("Файл экспорта уже существует: " & normalizedOutputPath)
            End If

            If request.PublishDirectly Then
                ' The callback runs only once the target file has been created by this copy, so a
                ' failed direct publish deletes only a file this call made.
                CopyWithProgress(zipPath, normalizedOutputPath, operationContext, Sub() publishedDirectly = True)
            Else
                ' The .tmp file sits in the target's directory, so the final File.Move stays on
                ' the same volume.
                transferPath = GetTransferPath(normalizedOutputPath)
                CopyWithProgress(zipPath, transferPath, operationContext)
                System.IO.File.Move(
                    FileSystemPath.ToFileSystemPath(transferPath),
                    FileSystemPath.ToFileSystemPath(normalizedOutputPath),
                    request.OverwriteExisting)
                ' After the move the .tmp name no longer exists, so it is cleared to keep the
                ' finally block from acting on it.
                transferPath = String.Empty
            End If

            succeeded = True
            scope.Complete("Success")
            Return normalizedOutputPath

        Catch ex As Exception
            ' A bare Throw rethrows the original exception with its stack trace after logging.
            scope.Fail(ex, "exception", "")
            Throw
        Finally

            DeleteFileSafely(transferPath)
            If request.PublishDirectly AndAlso Not succeeded AndAlso publishedDirectly Then
                DeleteFileSafely(normalizedOutputPath)
            End If
            ' When zipPath is still empty (failure before it was set), the comparison falls back
            ' to the output path and no delete is attempted.
            If Not String.Equals(System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(zipPath), normalizedOutputPath, zipPath)), normalizedOutputPath, StringComparison.OrdinalIgnoreCase) Then
                DeleteFileSafely(zipPath)
            End If
            ' Recursive delete also removes the intermediate XML file.
            DeleteDirectorySafely(temporaryDirectory)
        End Try

    End Function

    Private Shared Function Query(connection As SQLiteConnection, sql As String) As DataTable

        Dim table As New DataTable()
        Using adapter As New SQLiteDataAdapter(sql, connection)
            ' Fill uses the caller's open connection; a query returning no rows leaves an empty
            ' table rather than failing.
            adapter.Fill(table)
        End Using
        Return table

    End Function

    ''' <summary>
    ''' Throws InvalidOperationException when the request demands rows and none came back, or
    ''' demands checksums and some file rows lack one.
    ''' </summary>
    Private Shared Sub ValidateRows(rows As DataTable, request As RegulatoryExportPackageRequest)

        If request.RequireDataRows AndAlso rows.Rows.Count = 0 Then
            Throw New InvalidOperationException("Для выбранной последовательности нет данных регуляторного экспорта.")
        End If

        If request.RequireChecksums Then
            Dim missingChecksumCount = rows.AsEnumerable().
                Count(Function(row)
                          ' Convert.ToString turns DBNull into an empty string, so null columns
                          ' count as blank.
                          Dim operationAttribute = Convert.ToString(row("OperationAttribute"), CultureInfo.InvariantCulture)
                          Dim drugFile = Convert.ToString(row("DrugAttributeEnumText"), CultureInfo.InvariantCulture)
                          Dim checksum = Convert.ToString(row("CheckSum"), CultureInfo.InvariantCulture)
                          ' Example: a "delete" row with a file and no checksum is not counted; an
                          ' "add" row with a file and a blank checksum is.
                          Return Not String.Equals(operationAttribute, "delete", StringComparison.OrdinalIgnoreCase) AndAlso
                              Not String.IsNullOrWhiteSpace(drugFile) AndAlso
                              String.IsNullOrWhiteSpace(checksum)
                      End Function)
            If missingChecksumCount > 0 Then
                Throw New InvalidOperationException("В выбранной последовательности есть файлы без рассчитанной контрольной суммы: " & missingChecksumCount.ToString(CultureInfo.InvariantCulture) & ".")
            End If
        End If

    End Sub

    Private Shared Function GetTransferPath(destinationPath As String) As String

        Dim directoryPath = System.IO.Path.GetDirectoryName(destinationPath)
        If String.IsNullOrWhiteSpace(directoryPath) Then
            directoryPath = System.IO.Directory.GetCurrentDirectory()
        End If
        ' Example: "C:\out\pkg.zip" becomes "C:\out\pkg.zip.<32 hex digits>.tmp"; a path with no
        ' directory part uses the current directory.
        Return System.IO.Path.Combine(directoryPath, System.IO.Path.GetFileName(destinationPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")

    End Function

    Private Shared Sub CopyWithProgress(sourcePath As String, destinationPath As String, operationContext As DossierOperationContext, Optional destinationCreated As Action = Nothing)

        Dim totalBytes = New System.IO.FileInfo(sourcePath).Length
        Dim currentBytes As Long = 0
        ' A 1 MiB buffer, so progress is reported roughly once per mebibyte.
        Dim buffer(1024 * 1024 - 1) As Byte
        Using sourceStream As New System.IO.FileStream(
            FileSystemPath.ToFileSystemPath(sourcePath),
            System.IO.FileMode.Open,
            System.IO.FileAccess.Read,
            System.IO.FileShare.Read)
            Using destinationStream As New System.IO.FileStream(
                FileSystemPath.ToFileSystemPath(destinationPath),
                System.IO.FileMode.CreateNew,
                System.IO.FileAccess.Write,
                System.IO.FileShare.None)
                If destinationCreated IsNot Nothing Then destinationCreated()
                Do
                    operationContext.ThrowIfCancellationRequested()
                    Dim bytesRead = sourceStream.Read(buffer, 0, buffer.Length)
                    If bytesRead = 0 Then Exit Do
                    destinationStream.Write(buffer, 0, bytesRead)
                    currentBytes += bytesRead
                    operationContext.Report("export.transfer", currentBytes, totalBytes, System.IO.Path.GetFileName(destinationPath))
                Loop
                ' Flush(True) also asks the OS to write its buffers to disk before the stream
                ' closes.
                destinationStream.Flush(True)
            End Using
        End Using

    End Sub

    Private Shared Sub DeleteFileSafely(pathValue As String)

        ' All exceptions are swallowed so that cleanup in Export's finally block never replaces
        ' the exception being propagated.
        Try
            If Not String.IsNullOrWhiteSpace(pathValue) AndAlso System.IO.File.Exists(FileSystemPath.ToFileSystemPath(pathValue)) Then
                System.IO.File.Delete(FileSystemPath.ToFileSystemPath(pathValue))
            End If
        Catch
        End Try

    End Sub

    Private Shared Sub DeleteDirectorySafely(pathValue As String)

        Try
            If Not String.IsNullOrWhiteSpace(pathValue) AndAlso System.IO.Directory.Exists(FileSystemPath.ToFileSystemPath(pathValue)) Then
                System.IO.Directory.Delete(FileSystemPath.ToFileSystemPath(pathValue), True)
            End If
        Catch
        End Try

    End Sub

End Class
