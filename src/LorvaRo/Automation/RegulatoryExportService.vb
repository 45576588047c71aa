' Validates a regulatory export request, checks the project and its locks, reads the project
' database to choose the source sequence, country and application type, then has
' RegulatoryExportPackageWriter write a ZIP, which is described by size and SHA-256. There are two
' routes in. The public Export overloads take an exclusive headless session and refuse while a
' write lock is held. ExportUnderDesktopLease passes in its own workspace, which skips both.
' Inside ExportCore's main Try, each failure except cancellation becomes a result with an error
' code. The session taken there is released in Finally.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Namespace Automation

    Public NotInheritable Class RegulatoryExportService

        ''' <summary>
        ''' Inclusive bounds for the export sequence number. They match the D4 padding in default
        ''' output names, so 9999 is the largest number that keeps four digits.
        ''' </summary>
        Private Const MinimumSequenceNumber As Integer = 0
        Private Const MaximumSequenceNumber As Integer = 9999

        ''' <summary>
        ''' The class has only shared members and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds an operation context from the request's ID. If the context constructor rejects it
        ''' with an ArgumentException, an INVALID_ARGUMENT result is returned rather than thrown.
        ''' That result still carries the request's sequence number, or 0 for a null request. A null
        ''' request passes an empty ID on.
        ''' </summary>
        Public Shared Function Export(request As RegulatoryExportRequest) As RegulatoryExportResult
            Dim requestId As String = If(request?.RequestId, String.Empty)
            Dim operation As DossierOperationContext

            Try
                operation = New DossierOperationContext(DossierOperationKind.RegulatoryExport, requestId, Nothing, Nothing, Nothing, Nothing)
            Catch ex As ArgumentException
                Return New RegulatoryExportResult With {
                    .SequenceNumber = If(request?.SequenceNumber, 0),
                    .ErrorInfo = CreateError("INVALID_ARGUMENT", ex.Message)
                }
            End Try

            Return Export(operation, request)
        End Function

        ''' <summary>
        ''' Passes no borrowed workspace, so ExportCore acquires its own exclusive session and
        ''' applies the write-lock refusal.
        ''' </summary>
        Public Shared Function Export(operationContext As DossierOperationContext, request As RegulatoryExportRequest) As RegulatoryExportResult
            Return ExportCore(operationContext, request, Nothing)
        End Function

        ''' <summary>
        ''' Passes a new ProjectDatabaseWorkspace as borrowed, so ExportCore skips the write-lock
        ''' refusal and session acquisition. The Using disposes the workspace once ExportCore
        ''' returns or throws, including on cancellation.
        ''' </summary>
        Friend Shared Function ExportUnderDesktopLease(operationContext As DossierOperationContext, request As RegulatoryExportRequest) As RegulatoryExportResult
            Using workspace As New ProjectDatabaseWorkspace()
                Return ExportCore(operationContext, request, workspace)
            End Using
        End Function

        ''' <summary>
        ''' Runs in this order: normalize request fields, check the file system and project status,
        ''' take the lock, read the database, call the package writer. Each step can return early
        ''' through Fail, keeping whatever fields were already filled in.
        ''' </summary>
        Private Shared Function ExportCore(operationContext As DossierOperationContext, request As RegulatoryExportRequest, borrowedWorkspace As ProjectDatabaseWorkspace) As RegulatoryExportResult

            If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))

            ' Cancellation is thrown, never turned into a result, which matches the rethrow
            ' further down.
            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("export.start", 0L, 0L, "")

            ' OperationId is set before any validation, so every result returned below, failures
            ' included, can be tied to this operation.
            Dim result As New RegulatoryExportResult() With {
                .OperationId = operationContext.OperationId
            }
            Dim operationSession As HeadlessProjectOperationSession = Nothing

            ' Returns before SequenceNumber is copied, so that field keeps its default in this
            ' result.
            If request Is Nothing Then
                result.ErrorInfo = CreateError("INVALID_ARGUMENT", "Export request is required.")
                Return result
            End If

            ' Copied before the range check so that an out-of-range number is still echoed in the
            ' failed result.
            result.SequenceNumber = request.SequenceNumber

            Try
                result.ProjectPath = ProjectStatusService.NormalizeProjectPath(request.ProjectPath)
                result.OutputDirectory = NormalizeOutputDirectory(request.OutputDirectory)
                ' A non-empty country must be two Latin letters. Example: " ro " becomes "RO",
                ' while "R1" throws and is caught below as INVALID_ARGUMENT. An empty country
                ' stays empty and is filled from the referent country later.
                result.CountryCode = NormalizeOptionalCountryCode(request.CountryCode)
                If result.CountryCode <> String.Empty Then
                    result.CountryCode = NormalizeCountryCode(result.CountryCode)
                End If
                result.XmlVersion = NormalizeXmlVersion(request.XmlVersion)
                result.HashAlgorithm = NormalizeHashAlgorithm(request.HashAlgorithm)
                ' This string only describes the mode in the result; the writer receives the
                ' PublishDirectly flag itself.
                result.PublicationMode = If(request.PublishDirectly, "direct", "atomic-rename")
                ' When no temp directory is given, this creates the default one, even if a later
                ' check fails.
                result.TemporaryDirectory = NormalizeTemporaryDirectory(request.TemporaryDirectory)

                ' Runs after normalization, so a request with both a bad country and a bad
                ' sequence reports the country error.
                If request.SequenceNumber < MinimumSequenceNumber OrElse request.SequenceNumber > MaximumSequenceNumber Then
                    Return Fail(result, "INVALID_SEQUENCE", "Sequence number must be between 0 and 9999.")
                End If

                If Not Directory.Exists(result.OutputDirectory) Then
                    Return Fail(result, "OUTPUT_DIRECTORY_NOT_FOUND", "Output directory does not exist.")
                End If

                ' An output directory equal to the project folder also counts as inside it.
                result.OutputInsideProject = IsSamePathOrChild(result.OutputDirectory, result.ProjectPath)
                If result.OutputInsideProject AndAlso Not request.AllowOutputInsideProject Then
                    Return Fail(result, "OUTPUT_INSIDE_PROJECT", "Output directory must be outside the project folder.")
                End If

                ' If the status call fails, its ErrorInfo is returned unchanged instead of being
                ' mapped to a code here.
                Dim status As ProjectStatusResult = ProjectStatusService.GetStatus(result.ProjectPath)
                If Not status.Success Then
                    result.ErrorInfo = status.ErrorInfo
                    Return result
                End If

                If Not status.ProjectExists Then
                    Return Fail(result, "PROJECT_NOT_FOUND", "Project was not found.")
                End If

                If Not status.ProjectValid Then
                    Return Fail(result, "PROJECT_INVALID", "Project structure is invalid.", status.ValidationMessage)
                End If

                ' With a borrowed workspace, this refusal is skipped, as is session acquisition
                ' below.
                If borrowedWorkspace Is Nothing AndAlso status.WriteLockHeld.GetValueOrDefault(False) Then
                    Return Fail(result, "PROJECT_OPEN_FOR_WRITE", "Export is not allowed while the project is open for writing.")
                End If

                ' This inner Try keeps lock exceptions away from the generic handlers below.
                ' Contention reports the same code as the status check above. Access-denied and
                ' other failures keep the exception message as details.
                Try
                    If borrowedWorkspace Is Nothing Then
                        operationSession = HeadlessProjectOperationSessionManager.AcquireExclusive(operationContext, result.ProjectPath)
                        result.SessionId = operationSession.SessionId
                    End If
                Catch ex As Exception
                    Select Case ProjectWriteLockErrorPolicy.ClassifyProjectWriteLockFailure(ex)
                        Case ProjectWriteLockFailureKind.Contention
                            Return Fail(result, "PROJECT_OPEN_FOR_WRITE", "Export is not allowed while the project is open for writing.")
                        Case ProjectWriteLockFailureKind.AccessDenied
                            Return Fail(result, "LOCK_ACCESS_DENIED", "The project operation lock cannot be acquired with the current account.", ex.Message)
                        Case Else
                            Return Fail(result, "LOCK_ACQUISITION_FAILED", "The project operation lock could not be acquired.", ex.Message)
                    End Select
                End Try

                ' The database sits at the fixed relative location PRSYS\ProjectDB.db under the
                ' normalized project path.
                Dim projectDbPath As String = Path.Combine(result.ProjectPath, "PRSYS", "ProjectDB.db")
                ' Exactly one workspace exists here: the borrowed one, or the session's workspace
                ' acquired just above.
                Dim connection As SQLiteConnection = If(borrowedWorkspace, operationSession?.Workspace).GetConnection(projectDbPath)
                ' Missing metadata is reported, not defaulted, because the referent country,
                ' registration kind and product name below all come from it.
                Dim metadata As ProjectMetadataRecord = ProjectMetadataStore.Read(connection, Nothing)
                If metadata Is Nothing Then
                    Return Fail(result, "PROJECT_METADATA_MISSING", "Project metadata is missing.")
                End If

                ' The referent country is required even when the request names a country. Stored
                ' rows using the RC placeholder are matched through it.
                Dim referentCountry As String = NormalizeOptionalCountryCode(metadata.RcCountryCode2)
                If String.IsNullOrWhiteSpace(referentCountry) Then
                    Return Fail(result, "REFERENT_COUNTRY_REQUIRED", "The dossier referent country must be set before regulatory export.")
                End If
                referentCountry = NormalizeCountryCode(referentCountry)
                ' Only an empty requested country is replaced. An explicit country is kept even
                ' when it differs from the referent.
                If result.CountryCode = String.Empty Then result.CountryCode = referentCountry
                If String.IsNullOrWhiteSpace(metadata.RegistrationKindCode) Then
                    Return Fail(result, "REGISTRATION_KIND_REQUIRED", "The dossier registration kind must be set before regulatory export.")
                End If

                ' Candidates are only the sequences whose effective country equals the export
                ' country, so the source sequence is chosen per country.
                Dim candidates As List(Of SequenceCandidate) = LoadSequenceCandidates(connection, referentCountry, result.CountryCode)
                ' The source sequence can be -1 rather than the requested number. The requested
                ' number is still used in the file name and as the export sequence number.
                Dim sourceSequence As Integer = ResolveSourceSequenceNumber(candidates, request.SequenceNumber)
                result.SourceSequenceNumber = sourceSequence
                result.SourceCountryCode = ResolveSourceCountryCode(candidates, sourceSequence, result.CountryCode)

                ' Parsed before any lookup, so a bad value fails as INVALID_ARGUMENT whatever is
                ' stored. A valid value overrides the stored type.
                Dim requestedApplicationType As Integer? = ParseApplicationType(request.ApplicationType)
                Dim applicationTypeCode As Integer = ResolveApplicationType(
                    connection,
                    sourceSequence,
                    result.CountryCode,
                    referentCountry,
                    requestedApplicationType)
                result.ApplicationTypeCode = applicationTypeCode
                result.ApplicationType = GetApplicationTypeName(applicationTypeCode)
                ' Built from the requested sequence number, not the resolved source one.
                Dim outputName As String = ResolveOutputFileName(request.OutputName, request.SequenceNumber, result.CountryCode, applicationTypeCode, metadata.ProductName)
                result.OutputName = outputName
                Dim outputPath As String = Path.Combine(result.OutputDirectory, outputName)

                ' This early check gives a clear error before any work. The writer is also told
                ' not to overwrite, and the IOException handler checks this path again.
                If File.Exists(outputPath) Then
                    Return Fail(result, "OUTPUT_ALREADY_EXISTS", "Output file already exists.")
                End If

                ' Empty when no ID is supplied; otherwise the canonical GUID text.
                Dim eDocId As String = NormalizeEDocId(request.EDocId)
                ' NormalizeXmlVersion allows only two versions, so anything other than 1.1.0 here
                ' is 1.0.0.
                Dim schemaIndex As Integer = If(result.XmlVersion = "1.1.0", RegulatoryXmlSchemaCatalog.Version110Index, RegulatoryXmlSchemaCatalog.Version100Index)
                Dim tempRoot As String = result.TemporaryDirectory

                ' Last cancellation check before the writer, which also receives the context.
                operationContext.ThrowIfCancellationRequested()
                ' The writer gets both sequence numbers, the referent and export countries, and
                ' strict flags: no overwrite, data rows and checksums required, and a throw on
                ' missing files. The Catch clauses below map the exceptions it raises.
                Dim artifactPath As String = RegulatoryExportPackageWriter.Export(
                    New RegulatoryExportPackageRequest() With {
                        .OutputPath = outputPath,
                        .EDocId = eDocId,
                        .RegistrationKindCode = metadata.RegistrationKindCode,
                        .SourceSequenceNumber = sourceSequence,
                        .ExportSequenceNumber = request.SequenceNumber,
                        .CountryCode = result.CountryCode,
                        .ProjectFolder = result.ProjectPath,
                        .ReferentCountryCode = referentCountry,
                        .HashAlgorithm = result.HashAlgorithm,
                        .SchemaIndex = schemaIndex,
                        .TempRoot = tempRoot,
                        .PublishDirectly = request.PublishDirectly,
                        .OverwriteExisting = False,
                        .RequireDataRows = True,
                        .RequireChecksums = True,
                        .ThrowOnMissingFiles = True
                    },
                    connection,
                    operationContext)

                ' The artifact hash is always SHA-256, independent of the HashAlgorithm chosen for
                ' the package.
                result.Artifacts = New List(Of ExportArtifact) From {BuildArtifact(artifactPath)}
                result.CompletedAtUtc = DateTime.UtcNow
                result.Success = True
                ' Reported as step 1 of 1, with the ZIP's file name, only after Success is set.
                operationContext.Report("export.complete", 1L, 1L, result.Artifacts(0).FileName)
                Return result

            Catch ex As OperationCanceledException
                ' Cancellation reaches the caller as an exception, not a failed result; Finally
                ' still releases the session.
                Throw
            Catch ex As RegulatoryExportValidationException
                Return Fail(result, ex.Code, ex.Message)
            Catch ex As ArgumentException
                Return Fail(result, "INVALID_ARGUMENT", ex.Message)
            Catch ex As FileNotFoundException
                Return Fail(result, "SOURCE_FILE_MISSING", "A project file required for export was not found.", ex.Message)
            Catch ex As IOException
                If Not String.IsNullOrWhiteSpace(result.OutputDirectory) AndAlso
                    Not String.IsNullOrWhiteSpace(result.OutputName) AndAlso
                    File.Exists(Path.Combine(result.OutputDirectory, result.OutputName)) Then
                    Return Fail(result, "OUTPUT_ALREADY_EXISTS", "Output file already exists.", ex.Message)
                End If
                Return Fail(result, "EXPORT_IO_FAILED", "Regulatory ZIP could not be written.", ex.Message)
            Catch ex As InvalidOperationException
                ' The code depends on the message text. A message containing the tested fragment
                ' gives CHECKSUM_REQUIRED, and any other gives EXPORT_DATA_INVALID, so rewording
                ' the thrower's message changes the code.
                Dim code As String = If(ex.Message.IndexOf("контрольной суммы", StringComparison.OrdinalIgnoreCase) >= 0, "CHECKSUM_REQUIRED", "EXPORT_DATA_INVALID")
                Return Fail(result, code, "Regulatory export data is incomplete.", ex.Message)
            Catch ex As Exception
                Return Fail(result, "EXPORT_FAILED", "Regulatory ZIP export failed.", ex.Message)
            Finally
                ' This is Nothing on the borrowed path and when acquisition failed, so only a
                ' session taken in this call is released.
                operationSession?.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Reads distinct sequence and country pairs from the view. The query turns empty codes
        ''' into the RC placeholder, and RC is then mapped to the referent country. Example: with
        ''' referent RO and requested RO, rows (3,'') and (3,'RO') both match, with source codes RC
        ''' and RO, while (4,'MD') is skipped. An empty list makes ResolveSourceSequenceNumber
        ''' throw.
        ''' </summary>
        Private Shared Function LoadSequenceCandidates(connection As SQLiteConnection, referentCountry As String, requestedCountry As String) As List(Of SequenceCandidate)
            Dim result As New List(Of SequenceCandidate)()
            Using command As New SQLiteCommand("SELECT DISTINCT SequenceNum, COALESCE(NULLIF(CountryCode2,''),'RC') AS CountryCode2 FROM v_AllFilesSequenceRecords;", connection)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim sourceCountryCode As String = NormalizeOptionalCountryCode(Convert.ToString(reader("CountryCode2"), CultureInfo.InvariantCulture))
                        Dim effectiveCountryCode As String = If(
                            String.Equals(sourceCountryCode, "RC", StringComparison.OrdinalIgnoreCase),
                            referentCountry,
                            sourceCountryCode)
                        If String.Equals(effectiveCountryCode, requestedCountry, StringComparison.OrdinalIgnoreCase) Then
                            result.Add(New SequenceCandidate() With {
                                .SequenceNumber = Convert.ToInt32(reader("SequenceNum"), CultureInfo.InvariantCulture),
                                .SourceCountryCode = sourceCountryCode,
                                .EffectiveCountryCode = effectiveCountryCode
                            })
                        End If
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' An exact match wins; otherwise a -1 row is used. Example: with candidates 0 and -1, a
        ''' request for 5 gives -1 and a request for 0 gives 0. With only 2 stored, a request for 5
        ''' throws SEQUENCE_NOT_FOUND.
        ''' </summary>
        Private Shared Function ResolveSourceSequenceNumber(candidates As List(Of SequenceCandidate), requestedSequenceNumber As Integer) As Integer
            If candidates.Any(Function(candidate) candidate.SequenceNumber = requestedSequenceNumber) Then
                Return requestedSequenceNumber
            End If

            If candidates.Any(Function(candidate) candidate.SequenceNumber = -1) Then
                Return -1
            End If

            Throw New RegulatoryExportValidationException(
                "SEQUENCE_NOT_FOUND",
                "The requested sequence was not found, and the project has no pending sequence for the requested country.")
        End Function

        ''' <summary>
        ''' Lists the stored source codes for the chosen sequence, with the requested country first
        ''' and the rest in alphabetical order, joined by commas. Example: requested RO, with
        ''' sequence 3 stored under RC and RO, gives "RO,RC".
        ''' </summary>
        Private Shared Function ResolveSourceCountryCode(candidates As List(Of SequenceCandidate), sourceSequenceNumber As Integer, requestedCountry As String) As String
            Dim countries As List(Of String) = candidates _
                .Where(Function(candidate) candidate.SequenceNumber = sourceSequenceNumber) _
                .Select(Function(candidate) candidate.SourceCountryCode) _
                .Where(Function(country) Not String.IsNullOrWhiteSpace(country)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .OrderBy(Function(country) If(String.Equals(country, requestedCountry, StringComparison.OrdinalIgnoreCase), 0, 1)) _
                .ThenBy(Function(country) country, StringComparer.OrdinalIgnoreCase) _
                .ToList()

            ' Empty when no non-blank code remains, rather than an empty join.
            If countries.Count = 0 Then Return String.Empty
            Return String.Join(",", countries)
        End Function

        ''' <summary>
        ''' An explicit type is returned at once. Otherwise the Sequences rows for the source
        ''' sequence are read, with the same RC mapping. NULL types come back as -1 and are ignored.
        ''' Example: with referent RO, rows RC/2 and RO/2 give {2}, so the result is 2. Distinct
        ''' values 2 and 4 make it ambiguous, and no value at all makes it required.
        ''' </summary>
        Private Shared Function ResolveApplicationType(
            connection As SQLiteConnection,
            sourceSequenceNumber As Integer,
            requestedCountry As String,
            referentCountry As String,
            requestedApplicationType As Integer?) As Integer

            If requestedApplicationType.HasValue Then Return requestedApplicationType.Value

            Dim values As New HashSet(Of Integer)()
            Using command As New SQLiteCommand("SELECT SequenceNum, COALESCE(NULLIF(SequenceCountryCode,''),'RC') AS CountryCode2, COALESCE(SeqApplTypeNx,-1) AS SeqApplTypeNx FROM Sequences WHERE SequenceNum=@SequenceNum;", connection)
                command.Parameters.AddWithValue("@SequenceNum", sourceSequenceNumber)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim sourceCountryCode As String = NormalizeOptionalCountryCode(Convert.ToString(reader("CountryCode2"), CultureInfo.InvariantCulture))
                        Dim effectiveCountryCode As String = If(String.Equals(sourceCountryCode, "RC", StringComparison.OrdinalIgnoreCase), referentCountry, sourceCountryCode)
                        If String.Equals(effectiveCountryCode, requestedCountry, StringComparison.OrdinalIgnoreCase) Then
                            Dim value As Integer = Convert.ToInt32(reader("SeqApplTypeNx"), CultureInfo.InvariantCulture)
                            If value >= 0 Then values.Add(value)
                        End If
                    End While
                End Using
            End Using

            ' The HashSet collapses duplicates, so several rows agreeing on one type count as one
            ' value.
            If values.Count = 1 Then Return values.Single()
            If values.Count > 1 Then Throw New RegulatoryExportValidationException("APPLICATION_TYPE_AMBIGUOUS", "Application type is ambiguous. Specify --application-type.")
            Throw New RegulatoryExportValidationException("APPLICATION_TYPE_REQUIRED", "Application type is not stored for the selected sequence. Specify --application-type.")
        End Function

        ''' <summary>
        ''' Accepts a number or an alias, after trimming, case-insensitively. Blank returns Nothing,
        ''' meaning the stored type is used. Example: "Variation" maps to the catalog constant,
        ''' while "7" and "-1" throw.
        ''' </summary>
        Private Shared Function ParseApplicationType(value As String) As Integer?
            If String.IsNullOrWhiteSpace(value) Then
                Return Nothing
            End If

            Dim normalized As String = value.Trim().ToLowerInvariant()
            Dim numericValue As Integer
            ' A number in 0 to 6 is returned as is, without checking it against the catalog
            ' constants.
            If Integer.TryParse(normalized, NumberStyles.Integer, CultureInfo.InvariantCulture, numericValue) Then
                If numericValue >= 0 AndAlso numericValue <= 6 Then
                    Return numericValue
                End If
                Throw New ArgumentException("Application type code must be between 0 and 6.")
            End If

            ' Aliases are compared after ToLowerInvariant, so upper-case input matches too.
            Select Case normalized
                Case "new-registration", "new", "nreg"
                    Return DossierApplicationTypeCatalog.NewRegistrationApplicationTypeNx
                Case "transformation", "tran"
                    Return DossierApplicationTypeCatalog.TransformationApplicationTypeNx
                Case "variation", "vari"
                    Return DossierApplicationTypeCatalog.VariationApplicationTypeNx
                Case "confirmation", "conf"
                    Return DossierApplicationTypeCatalog.RegistrationConfirmationApplicationTypeNx
                Case "answer", "answ"
                    Return DossierApplicationTypeCatalog.AnswerOnRequestApplicationTypeNx
                Case "joined-variation", "joined", "join"
                    Return DossierApplicationTypeCatalog.JoinedVariationApplicationTypeNx
                Case "extension", "aexr"
                    Return DossierApplicationTypeCatalog.RegistrationExtensionApplicationTypeNx
                Case Else
                    Throw New ArgumentException("Unknown application type: " & value)
            End Select
        End Function

        ''' <summary>
        ''' Maps a code back to its long alias; a code that matches no catalog constant, from the
        ''' request or the database, yields "unknown".
        ''' </summary>
        Private Shared Function GetApplicationTypeName(applicationTypeCode As Integer) As String
            Select Case applicationTypeCode
                Case DossierApplicationTypeCatalog.NewRegistrationApplicationTypeNx : Return "new-registration"
                Case DossierApplicationTypeCatalog.TransformationApplicationTypeNx : Return "transformation"
                Case DossierApplicationTypeCatalog.VariationApplicationTypeNx : Return "variation"
                Case DossierApplicationTypeCatalog.RegistrationConfirmationApplicationTypeNx : Return "confirmation"
                Case DossierApplicationTypeCatalog.AnswerOnRequestApplicationTypeNx : Return "answer"
                Case DossierApplicationTypeCatalog.JoinedVariationApplicationTypeNx : Return "joined-variation"
                Case DossierApplicationTypeCatalog.RegistrationExtensionApplicationTypeNx : Return "extension"
                Case Else : Return "unknown"
            End Select
        End Function

        ''' <summary>
        ''' The default name is export_, the local timestamp, the country, the four-digit sequence,
        ''' up to 7 characters of product name, then the catalog prefix and .zip. Example: RO,
        ''' sequence 12 and product "Aspirin Forte" give export_&lt;timestamp&gt;_RO_0012_Aspirin_
        ''' followed by the prefix and .zip.
        ''' </summary>
        Private Shared Function ResolveOutputFileName(requestedName As String, sequenceNumber As Integer, countryCode As String, applicationTypeCode As Integer, productName As String) As String
            If String.IsNullOrWhiteSpace(requestedName) Then
                ' If the product name is blank, both the segment and its underscore are left out.
                Dim safeProductName As String = SanitizeDefaultNamePart(productName, 7)
                If Not String.IsNullOrWhiteSpace(safeProductName) Then safeProductName &= "_"
                Return "export_" &
                    DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) &
                    "_" & countryCode &
                    "_" & sequenceNumber.ToString("D4", CultureInfo.InvariantCulture) &
                    "_" & safeProductName &
                    DossierApplicationTypeCatalog.GetExportPrefix(applicationTypeCode) &
                    ".zip"
            End If

            ' A requested name must be a bare file name. Example: "report" becomes "report.zip",
            ' while "report.txt", "a\b.zip" and "CON.zip" all throw.
            Dim candidate As String = requestedName.Trim()
            If candidate.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse
                candidate.Contains(Path.DirectorySeparatorChar) OrElse
                candidate.Contains(Path.AltDirectorySeparatorChar) Then
                Throw New ArgumentException("Output name must be a file name without a path.")
            End If
            ' Windows strips trailing spaces and dots from names, so such names are refused rather
            ' than silently changed.
            If candidate = "." OrElse candidate = ".." OrElse Not candidate.Equals(candidate.TrimEnd(" "c, "."c), StringComparison.Ordinal) Then
                Throw New ArgumentException("Output name is not valid on Windows.")
            End If

            ' A name with no extension gets .zip appended, so the reserved-name check below sees
            ' the final stem.
            Dim extension As String = Path.GetExtension(candidate)
            If String.IsNullOrWhiteSpace(extension) Then
                candidate &= ".zip"
            ElseIf Not extension.Equals(".zip", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Output name must have the .zip extension.")
            End If

            ' Checked on the stem, so "nul.zip" and "NUL" are both rejected.
            If IsReservedWindowsFileName(Path.GetFileNameWithoutExtension(candidate)) Then
                Throw New ArgumentException("Output name is reserved by Windows.")
            End If

            Return candidate
        End Function

        ''' <summary>
        ''' The path is trimmed, made absolute and stripped of a trailing separator, so that
        ''' IsSamePathOrChild and Path.Combine get consistent input. A relative value resolves
        ''' against the current directory. The caller checks that it exists.
        ''' </summary>
        Private Shared Function NormalizeOutputDirectory(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("Output directory is required.")
            Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(value.Trim()))
        End Function

        ''' <summary>
        ''' The default folder under the user temp path is created on demand. An explicit folder
        ''' must already exist and is never created.
        ''' </summary>
        Private Shared Function NormalizeTemporaryDirectory(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Dim tempDirectory As String = Path.Combine(Path.GetTempPath(), "LorvaRo CLI", "export")
                Directory.CreateDirectory(tempDirectory)
                Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(tempDirectory))
            End If

            Dim resolved As String = Path.TrimEndingDirectorySeparator(Path.GetFullPath(value.Trim()))
            ' A validation exception is used so the result carries TEMPORARY_DIRECTORY_NOT_FOUND
            ' rather than INVALID_ARGUMENT.
            If Not Directory.Exists(resolved) Then Throw New RegulatoryExportValidationException("TEMPORARY_DIRECTORY_NOT_FOUND", "Temporary directory does not exist.")
            Return resolved
        End Function

        ''' <summary>
        ''' Strict form: exactly two A-Z letters after trimming and upper-casing. Empty input fails
        ''' too, so callers test for empty first.
        ''' </summary>
        Private Shared Function NormalizeCountryCode(value As String) As String
            Dim result As String = NormalizeOptionalCountryCode(value)
            If Not Regex.IsMatch(result, "^[A-Z]{2}$", RegexOptions.CultureInvariant) Then
                Throw New ArgumentException("Country code must contain two Latin letters.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Never returns Nothing. Stored codes go through it as well, so " rc" matches the RC
        ''' placeholder.
        ''' </summary>
        Private Shared Function NormalizeOptionalCountryCode(value As String) As String
            Return If(value, String.Empty).Trim().ToUpperInvariant()
        End Function

        ''' <summary>
        ''' Empty means 1.0.0. Only the exact strings are accepted, so "1.1" is rejected.
        ''' </summary>
        Private Shared Function NormalizeXmlVersion(value As String) As String
            Dim candidate As String = If(value, String.Empty).Trim()
            If candidate = String.Empty Then candidate = "1.0.0"
            If candidate <> "1.0.0" AndAlso candidate <> "1.1.0" Then
                Throw New ArgumentException("XML version must be 1.0.0 or 1.1.0.")
            End If

            Return candidate
        End Function

        ''' <summary>
        ''' Accepts each name with or without a hyphen, in any case. Empty defaults to MD5. The
        ''' hyphenated form is always returned.
        ''' </summary>
        Private Shared Function NormalizeHashAlgorithm(value As String) As String
            Select Case If(value, String.Empty).Trim().ToUpperInvariant()
                Case String.Empty, "MD5" : Return "MD5"
                Case "SHA1", "SHA-1" : Return "SHA-1"
                Case "SHA256", "SHA-256" : Return "SHA-256"
                Case Else : Throw New ArgumentException("Hash algorithm must be MD5, SHA-1, or SHA-256.")
            End Select
        End Function

        ''' <summary>
        ''' Guid.ToString() gives the lowercase hyphenated form, so input with braces or in upper
        ''' case is normalized.
        ''' </summary>
        Private Shared Function NormalizeEDocId(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty
            Dim result As Guid
            If Not Guid.TryParse(value.Trim(), result) Then
                Throw New ArgumentException("EDocId must be a GUID.")
            End If
            Return result.ToString()
        End Function

        ''' <summary>
        ''' Appending a separator before StartsWith keeps C:\Proj2 from counting as inside C:\Proj.
        ''' The comparison is always case-insensitive.
        ''' </summary>
        Private Shared Function IsSamePathOrChild(candidatePath As String, parentPath As String) As Boolean
            Dim candidate As String = Path.TrimEndingDirectorySeparator(Path.GetFullPath(candidatePath))
            Dim parent As String = Path.TrimEndingDirectorySeparator(Path.GetFullPath(parentPath))

            Return String.Equals(candidate, parent, StringComparison.OrdinalIgnoreCase) OrElse
                candidate.StartsWith(parent & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Invalid file-name characters become underscores and trailing spaces and dots are removed
        ''' before truncation. Example: with a limit of 7, "Aspirin Forte" gives "Aspirin".
        ''' </summary>
        Private Shared Function SanitizeDefaultNamePart(value As String, maximumLength As Integer) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty
            Dim invalid As New HashSet(Of Char)(Path.GetInvalidFileNameChars())
            Dim result As String = New String(value.Trim().Select(Function(character) If(invalid.Contains(character), "_"c, character)).ToArray()).TrimEnd(" "c, "."c)
            If result.Length > maximumLength Then result = result.Substring(0, maximumLength)
            Return result
        End Function

        ''' <summary>
        ''' A blank stem counts as reserved, so ".zip", whose stem is empty, is rejected. Only exact
        ''' device names match; "CON1" and "console" pass.
        ''' </summary>
        Private Shared Function IsReservedWindowsFileName(stem As String) As Boolean
            If String.IsNullOrWhiteSpace(stem) Then Return True
            Return Regex.IsMatch(stem.Trim(), "^(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        End Function

        ''' <summary>
        ''' Opens the finished file read-only with shared reads and hashes the whole stream. The
        ''' hash is returned as lowercase hex; the full path and size come from FileInfo.
        ''' </summary>
        Private Shared Function BuildArtifact(path As String) As ExportArtifact
            Dim info As New FileInfo(path)
            Dim hash As Byte()
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                hash = SHA256.HashData(stream)
            End Using

            Return New ExportArtifact() With {
                .Path = info.FullName,
                .FileName = info.Name,
                .SizeBytes = info.Length,
                .Sha256 = Convert.ToHexString(hash).ToLowerInvariant()
            }
        End Function

        ''' <summary>
        ''' Sets Success to False and replaces ErrorInfo on the same instance, keeping fields
        ''' already filled. Callers can simply Return Fail(...).
        ''' </summary>
        Private Shared Function Fail(result As RegulatoryExportResult, code As String, message As String, Optional details As String = Nothing) As RegulatoryExportResult
            result.Success = False
            result.ErrorInfo = CreateError(code, message, details)
            Return result
        End Function

        ''' <summary>
        ''' Blank details are stored as Nothing, so an absent detail always looks the same.
        ''' </summary>
        Private Shared Function CreateError(code As String, message As String, Optional details As String = Nothing) As AutomationError
            Return New AutomationError() With {.Code = code, .Message = message, .Details = If(String.IsNullOrWhiteSpace(details), Nothing, details)}
        End Function

        ''' <summary>
        ''' One view row that matched the export country.
        ''' </summary>
        Private NotInheritable Class SequenceCandidate

            Public Property SequenceNumber As Integer
            ''' <summary>
            ''' The code as stored, with RC for the referent placeholder; EffectiveCountryCode holds
            ''' it after mapping.
            ''' </summary>
            Public Property SourceCountryCode As String = String.Empty
            Public Property EffectiveCountryCode As String = String.Empty
        End Class

        ''' <summary>
        ''' Carries an error code that ExportCore copies directly into the failed result.
        ''' </summary>
        Private NotInheritable Class RegulatoryExportValidationException
            Inherits Exception
            Public Sub New(code As String, message As String)
                MyBase.New(message)
                Me.Code = code
            End Sub

            Public ReadOnly Property Code As String
        End Class

    End Class

End Namespace
