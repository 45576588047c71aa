' Checks a package against the dossier saved in a project. Validate first checks the request and
' the project's status and GUID, then loads the project database and opens the package. For each
' sequence number found in the package, in ascending order, it builds the expected rows and lets
' Compare pair them with that sequence's documents. Compare adds text differences and counters to
' one shared result object. Errors become coded failures through Fail, while cancellation is
' rethrown to the caller.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography

Namespace Automation

    ''' <summary>
    ''' Compares an R.022 package with the saved dossier: for every package sequence it builds the
    ''' rows the export would write (the same SQLQueries.qExportXML) and compares DocIds,
    ''' operations, replacement targets, codes, names, dates, attributes and the hashes of the
    ''' project's actual files with the package documents.
    ''' </summary>
    Public NotInheritable Class RegulatoryReverseValidationService

        ''' <summary>
        ''' The class has only shared members, so the private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Success only means the comparison ran to the end; Matches tells whether it found no
        ''' differences. Argument problems return a failed result and do not throw.
        ''' </summary>
        Public Shared Function Validate(request As RegulatoryReverseValidationRequest,
                                        assetDirectory As String,
                                        Optional context As DossierOperationContext = Nothing) As RegulatoryReverseValidationResult
            Dim result As New RegulatoryReverseValidationResult()
            ' A default context is created, so the cancellation checks and the progress report
            ' below always have an object to use.
            If context Is Nothing Then context = New DossierOperationContext(DossierOperationKind.ValidateProject)
            If request Is Nothing Then Return Fail(result, "INVALID_ARGUMENT", "Request is required.")
            If String.IsNullOrWhiteSpace(request.ProjectGuid) Then Return Fail(result, "INVALID_ARGUMENT", "projectGuid is required.")
            If String.IsNullOrWhiteSpace(request.SourcePath) Then Return Fail(result, "INVALID_ARGUMENT", "sourcePath is required.")
            ' A missing value is allowed, and so are -1 and 0 through 9999; for example, 10000 or
            ' -2 is rejected before any file is touched.
            If request.SourceSequenceNumber.HasValue AndAlso (request.SourceSequenceNumber.Value < -1 OrElse request.SourceSequenceNumber.Value > 9999) Then
                Return Fail(result, "INVALID_SEQUENCE", "sourceSequenceNumber must be -1 or between 0 and 9999.")
            End If

            Try
                ' The normalized path is stored on the result first, because HashProjectFile later
                ' resolves the dossier's stored file paths against result.ProjectPath.
                result.ProjectPath = ProjectStatusService.NormalizeProjectPath(request.ProjectPath)
                Dim status = ProjectStatusService.GetStatus(result.ProjectPath)
                ' A failed status check hands back its own error unchanged instead of wrapping it
                ' in a new code.
                If Not status.Success Then
                    result.ErrorInfo = status.ErrorInfo
                    Return result
                End If
                If Not status.ProjectExists Then Return Fail(result, "PROJECT_NOT_FOUND", "Project was not found.")
                If Not status.ProjectValid Then Return Fail(result, "PROJECT_INVALID", "Project structure is invalid.", status.ValidationMessage)

                ' The saved snapshot is read into memory, so the project file is never held open.
                Using workspace As New ProjectDatabaseWorkspace()
                    Dim connection = workspace.Load(Path.Combine(result.ProjectPath, "PRSYS", "ProjectDB.db"))
                    Dim metadata = ProjectMetadataStore.Read(connection, Nothing)
                    If metadata Is Nothing Then Return Fail(result, "PROJECT_METADATA_MISSING", "Project metadata is missing.")
                    ' The GUIDs are compared trimmed and case-insensitively, so " ABC " matches
                    ' "abc".
                    If Not String.Equals(metadata.ProjectGuid.Trim(), request.ProjectGuid.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        Return Fail(result, "PROJECT_GUID_MISMATCH", "projectGuid does not match the project.")
                    End If
                    ' The referent country becomes an empty string when null, and is trimmed and
                    ' upper-cased so it can act as a fallback below.
                    Dim referentCountry = If(metadata.RcCountryCode2, String.Empty).Trim().ToUpperInvariant()

                    ' The package is opened with the request's schema and size limits. A null
                    ' asset directory falls back to the application's base directory.
                    Using package = RegulatoryPackageInspectionService.Open(New RegulatoryPackageRequest With {
                            .SourcePath = request.SourcePath,
                            .CheckSchema = request.CheckSchema,
                            .MaxExpandedBytes = request.MaxExpandedBytes,
                            .MaxArchiveEntries = request.MaxArchiveEntries
                        }, If(assetDirectory, AppContext.BaseDirectory), context)
                        result.Package = package.Result
                        ' Country precedence is the request, then the package, then the project's
                        ' referent country. For example, a blank request and a package reporting
                        ' "KZ" give "KZ".
                        Dim country = If(request.CountryCode, String.Empty).Trim().ToUpperInvariant()
                        If country = String.Empty Then country = package.Result.CountryCode
                        If country = String.Empty Then country = referentCountry

                        ' Cancellation is checked once before each sequence, so a request can stop
                        ' the run between sequences but not within one comparison.
                        For Each sequenceNumber In package.Result.Documents.Select(Function(document) document.SequenceNumber).Distinct().OrderBy(Function(value) value)
                            context.ThrowIfCancellationRequested()
                            ' An explicit source sequence number applies to every package
                            ' sequence; without one, each package sequence is also used as its own
                            ' source sequence.
                            Dim expected = LoadExpectedRows(connection, metadata, referentCountry, country,
                                                            If(request.SourceSequenceNumber, sequenceNumber), sequenceNumber)
                            Dim documents = package.Result.Documents.Where(Function(document) document.SequenceNumber = sequenceNumber).ToList()
                            Compare(result, expected, documents, package.Result.XmlVersion, sequenceNumber)
                        Next
                    End Using
                End Using

                ' Differences from all sequences are collected together, so a single difference
                ' makes Matches false while Success stays true.
                result.Matches = result.Differences.Count = 0
                result.Success = True
                context.Report("reverse-validate.complete", result.MatchedDocumentCount, result.ExpectedDocumentCount, "")
                Return result
            Catch ex As OperationCanceledException
                Throw
            Catch ex As ArgumentException
                Return Fail(result, "INVALID_ARGUMENT", ex.Message)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is Xml.Schema.XmlSchemaException
                Return Fail(result, "PACKAGE_READ_FAILED", "The package could not be read.", ex.Message)
            Catch ex As Exception
                Return Fail(result, "REVERSE_VALIDATION_FAILED", "The package could not be compared with the dossier.", ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' The export's own rows with its argument order; SHA-256 only stands in for the checksum
        ''' column, which is not compared (the actual file hashes are).
        ''' </summary>
        Private Shared Function LoadExpectedRows(connection As SQLiteConnection, metadata As ProjectMetadataRecord, referentCountry As String,
                                                 country As String, sourceSequenceNumber As Integer, packageSequenceNumber As Integer) As DataTable
            ' The query text is filled positionally with String.Format under the invariant
            ' culture, so the integer sequence numbers are written the same way on every machine.
            ' A blank referent country is replaced by "RU".
            Dim sql = String.Format(CultureInfo.InvariantCulture, SQLQueries.qExportXML,
                "R.022",
                String.Empty,
                String.Empty,
                metadata.RegistrationKindCode,
                1,
                sourceSequenceNumber,
                If(String.IsNullOrWhiteSpace(referentCountry), "RU", referentCountry),
                packageSequenceNumber,
                "SHA-256",
                country)
            ' The columns depend on the export query; Cell tolerates absent columns, so a missing
            ' column reads as an empty value rather than raising an error.
            Dim table As New DataTable()
            Using adapter As New SQLiteDataAdapter(sql, connection)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>
        ''' Each dossier row is paired with the first unused package document that has the same
        ''' DocId (ignoring case) and the same operation. A paired document is removed from the
        ''' pool, so duplicate rows and documents pair one to one. Sequence 7 is labelled "0007".
        ''' </summary>
        Private Shared Sub Compare(result As RegulatoryReverseValidationResult, expected As DataTable, documents As List(Of RegulatoryPackageDocument),
                                   xmlVersion As String, sequenceNumber As Integer)
            Dim unmatched As New List(Of RegulatoryPackageDocument)(documents)
            Dim label = sequenceNumber.ToString("D4", CultureInfo.InvariantCulture)
            For Each row As DataRow In expected.Rows
                result.ExpectedDocumentCount += 1
                Dim docId = Cell(row, "DocId")
                ' Only the dossier's operation is lower-cased; the package document's operation is
                ' compared as it is stored.
                Dim operation = Cell(row, "OperationAttribute").ToLowerInvariant()
                Dim document = unmatched.FirstOrDefault(Function(candidate) String.Equals(candidate.DocumentId, docId, StringComparison.OrdinalIgnoreCase) AndAlso candidate.Operation = operation)
                Dim name = Cell(row, "DocName")
                ' A row with no partner still counts toward ExpectedDocumentCount but never toward
                ' MatchedDocumentCount.
                If document Is Nothing Then
                    result.Differences.Add(label & " " & docId & " (" & name & "): the package has no " & operation & " document.")
                    Continue For
                End If
                unmatched.Remove(document)

                Dim differences As New List(Of String)()
                CompareValue(differences, "code", Cell(row, "DrugRegistrationDocCode"), document.DocumentCode)
                CompareValue(differences, "date", NormalizeDate(Cell(row, "DocCreationDate")), NormalizeDate(document.DocumentDate))
                ' Delete entries are compared only by code and date; name, replacement target,
                ' attributes and file hash are skipped for them.
                If operation <> "delete" Then
                    CompareValue(differences, "name", name, document.Name)
                    CompareValue(differences, "replacement target", Cell(row, "ModDocId"), document.ReplacedDocumentId)
                    Dim expectedValues = ExpectedAttributes(row, xmlVersion)
                    ' The key union means an attribute present on only one side is reported with
                    ' an empty value for the other side.
                    For Each key In expectedValues.Keys.Union(document.Attributes.Keys, StringComparer.OrdinalIgnoreCase).Distinct(StringComparer.OrdinalIgnoreCase)
                        Dim expectedValue As String = Nothing
                        Dim actualValue As String = Nothing
                        expectedValues.TryGetValue(key, expectedValue)
                        document.Attributes.TryGetValue(key, actualValue)
                        CompareValue(differences, "attribute " & key, expectedValue, actualValue)
                    Next
                    ' The stored path of the dossier file is read from the DrugAttributeEnumText
                    ' column and hashed from disk.
                    Dim projectHash = HashProjectFile(result.ProjectPath, Cell(row, "DrugAttributeEnumText"))
                    If projectHash Is Nothing Then
                        differences.Add("the project file is missing")
                    ElseIf Not String.Equals(projectHash, document.ActualSha256, StringComparison.OrdinalIgnoreCase) Then
                        ' A blank package hash is shown as "none" so the message stays readable.
                        differences.Add("file hash differs (project " & projectHash & ", package " & If(document.ActualSha256 = "", "none", document.ActualSha256) & ")")
                    End If
                End If

                If differences.Count = 0 Then
                    result.MatchedDocumentCount += 1
                Else
                    ' When the dossier name is empty, the package's name labels the difference
                    ' instead.
                    result.Differences.Add(label & " " & docId & " (" & If(name = "", document.Name, name) & "): " & String.Join("; ", differences))
                End If
            Next
            ' Package documents left unpaired are reported as missing from the dossier. They do
            ' not change either counter.
            For Each document In unmatched
                result.Differences.Add(label & " " & document.DocumentId & " (" & document.Name & "): the dossier has no " & document.Operation & " document.")
            Next
        End Sub

        ''' <summary>
        ''' The attributes as the package inspection reads them back from what the export writes:
        ''' API and SOLVENT in 1.0.0, the named elements (manufacturer as AttributeMnf) in 1.1.0.
        ''' </summary>
        Private Shared Function ExpectedAttributes(row As DataRow, xmlVersion As String) As Dictionary(Of String, String)
            ' Keys ignore case, the same as the comparer used for the key union in Compare.
            Dim attributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Any version other than exactly "1.1.0" takes the API and SOLVENT branch.
            If xmlVersion = "1.1.0" Then
                For Each field In {"ActiveSubstanceName", "AuxiliarySubstanceName", "DrugProductName", "IndicationText", "ManufacturerName"}
                    Dim value = Cell(row, field)
                    ' Empty values are left out of the dictionary, so they never cause a
                    ' difference unless the package carries a value under that key.
                    If value <> String.Empty Then attributes(If(field = "ManufacturerName", "AttributeMnf", field)) = value
                Next
            Else
                If Cell(row, "attrAPI") <> String.Empty Then attributes("ActiveSubstanceName") = Cell(row, "attrAPI")
                If Cell(row, "attrSOLVENT") <> String.Empty Then attributes("AuxiliarySubstanceName") = Cell(row, "attrSOLVENT")
            End If
            Return attributes
        End Function

        ''' <summary>
        ''' Null counts as empty and both sides are trimmed, but the comparison is case-sensitive:
        ''' "Abc " and "abc" are reported as different.
        ''' </summary>
        Private Shared Sub CompareValue(differences As List(Of String), field As String, expected As String, actual As String)
            Dim expectedText = If(expected, String.Empty).Trim()
            Dim actualText = If(actual, String.Empty).Trim()
            If Not String.Equals(expectedText, actualText, StringComparison.Ordinal) Then
                differences.Add(field & " differs (dossier '" & expectedText & "', package '" & actualText & "')")
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when the stored path resolves to nothing or to no existing file;
        ''' otherwise it returns lowercase hex. Compare relies on Nothing to report a missing file.
        ''' FileShare.Read lets other readers keep the file open while it is hashed.
        ''' </summary>
        Private Shared Function HashProjectFile(projectPath As String, storedPath As String) As String
            Dim filePath = FileSystemPath.ResolveStoredPath(projectPath, storedPath)
            If filePath = String.Empty OrElse Not File.Exists(filePath) Then Return Nothing
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return Convert.ToHexString(SHA256.HashData(stream)).ToLowerInvariant()
            End Using
        End Function

        ''' <summary>
        ''' A parseable value is reduced to its date part, so a value with a time of midnight equals
        ''' the plain date. Unparseable text is compared as trimmed text.
        ''' </summary>
        Private Shared Function NormalizeDate(value As String) As String
            Dim parsed As Date
            If Date.TryParse(If(value, String.Empty).Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
                Return parsed.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
            Return If(value, String.Empty).Trim()
        End Function

        Private Shared Function Cell(row As DataRow, column As String) As String
            ' Missing columns and database nulls both read as empty, and values are converted with
            ' the invariant culture and trimmed.
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return String.Empty
            Return Convert.ToString(row(column), CultureInfo.InvariantCulture).Trim()
        End Function

        ''' <summary>
        ''' The same result object is returned, so fields set before the failure, such as
        ''' ProjectPath or Package, remain on it.
        ''' </summary>
        Private Shared Function Fail(result As RegulatoryReverseValidationResult, code As String, message As String, Optional details As String = Nothing) As RegulatoryReverseValidationResult
            result.Success = False
            result.Matches = False
            result.ErrorInfo = ProjectStatusService.CreateError(code, message, details)
            Return result
        End Function

    End Class

End Namespace
