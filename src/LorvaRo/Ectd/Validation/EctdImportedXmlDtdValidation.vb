' Checks the preserved index or regional XML of each stored sequence against DTD files found only
' under that sequence's own util/dtd folder, and returns Error findings rather than throwing for
' expected failures. Validate walks the sequences in a fixed order, confines every path to the
' stored root and sequence root, and rejects reparse points before calling ValidateOne.
' ValidateOne parses with DTD validation through a fresh SequenceLocalDtdResolver, which serves
' only bounded local files. Failures raised as LocalDtdResolutionException carry a code that
' becomes the finding's code suffix, and known read or parse errors become READ_FAILED.
Imports System.IO

Namespace Ectd.Validation

''' <summary>
''' Immutable result record in which null strings become empty, so callers can format or compare the
''' text without null checks.
''' </summary>
Friend NotInheritable Class EctdImportedXmlDtdFinding
    Public Sub New(severity As EctdValidationSeverity, code As String, message As String, sequenceNumber As String, relativePath As String)
        Me.Severity = severity
        Me.Code = If(code, String.Empty)
        Me.Message = If(message, String.Empty)
        Me.SequenceNumber = If(sequenceNumber, String.Empty)
        Me.RelativePath = If(relativePath, String.Empty)
    End Sub

    Public ReadOnly Property Severity As EctdValidationSeverity
    Public ReadOnly Property Code As String
    Public ReadOnly Property Message As String
    Public ReadOnly Property SequenceNumber As String
    Public ReadOnly Property RelativePath As String
End Class

''' <summary>Validates preserved XML files against their sequence-local DTD resources without network access.</summary>
Friend NotInheritable Class EctdImportedXmlDtdValidator
    ''' <summary>
    ''' MaxCharactersFromEntities is passed to the reader to cap entity expansion, MaxXmlDepth is
    ''' compared with the reader depth at every node, and MaxReportedMessages bounds the stored
    ''' detail while every validation event is still counted.
    ''' </summary>
    Private Const MaxCharactersFromEntities As Long = 1048576L
    Private Const MaxXmlDepth As Integer = 256
    Private Const MaxReportedMessages As Integer = 10

    ''' <summary>
    ''' Only shared members are used, so instances cannot be created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns all findings for all sequences in one list, or a single SOURCE_ROOT_INVALID finding
    ''' when the stored root cannot be resolved. regionalOnly switches both the XML path and the
    ''' expected system identifier, and it sets the code prefix.
    ''' </summary>
    Public Shared Function Validate(snapshot As EctdProjectSnapshot,
                                    regionalOnly As Boolean,
                                    operationContext As DossierOperationContext) As IReadOnlyList(Of EctdImportedXmlDtdFinding)
        If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
        If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))

        Dim findings As New List(Of EctdImportedXmlDtdFinding)
        ' An empty result covers a missing, blank or malformed stored path, since
        ' NormalizeStoredRoot turns those cases into an empty string.
        Dim storedRoot = NormalizeStoredRoot(snapshot)
        If String.IsNullOrEmpty(storedRoot) Then
            findings.Add(New EctdImportedXmlDtdFinding(EctdValidationSeverity.Error,
                                                       Prefix(regionalOnly) & "SOURCE_ROOT_INVALID",
                                                       "The preserved source root is unavailable for offline DTD validation.",
                                                       String.Empty,
                                                       snapshot.SourceStoredRelativePath))
            Return findings
        End If

        ' Ordinal ordering by sequence number and then index path keeps the findings order stable
        ' across runs and machines.
        For Each sequence In snapshot.Sequences.OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal).
            ThenBy(Function(item) item.IndexXmlRelativePath, StringComparer.Ordinal)
            operationContext.ThrowIfCancellationRequested()
            Dim relativePath = If(regionalOnly, sequence.RegionalXmlRelativePath, sequence.IndexXmlRelativePath)
            Dim systemId = If(regionalOnly, sequence.RegionalDtdSystemId, sequence.IchDtdSystemId)
            ' A sequence without regional XML is skipped silently, while a blank index path falls
            ' through and becomes PATH_INVALID because ResolveStoredPath returns empty.
            If regionalOnly AndAlso String.IsNullOrWhiteSpace(relativePath) Then Continue For
            ' allowRoot True lets a sequence root of "." mean the stored root itself, whereas the
            ' XML path must be a real file below it.
            Dim sequenceRoot = ResolveStoredPath(storedRoot, sequence.SourceRootRelativePath, True)
            Dim xmlPath = ResolveStoredPath(storedRoot, relativePath, False)
            If String.IsNullOrEmpty(sequenceRoot) OrElse String.IsNullOrEmpty(xmlPath) OrElse Not IsStrictlyInside(sequenceRoot, xmlPath) Then
                findings.Add(CreateFinding(regionalOnly, "PATH_INVALID",
                                           "The preserved XML or sequence root escapes the immutable sequence boundary.",
                                           sequence, relativePath))
                Continue For
            End If
            If Not File.Exists(xmlPath) Then
                findings.Add(CreateFinding(regionalOnly, "SOURCE_MISSING",
                                           "The preserved XML file required for DTD validation was not found.",
                                           sequence, relativePath))
                Continue For
            End If
            Dim dtdRoot = Path.Combine(sequenceRoot, "util", "dtd")
            If Not Directory.Exists(dtdRoot) OrElse Not IsStrictlyInside(sequenceRoot, dtdRoot) Then
                findings.Add(CreateFinding(regionalOnly, "DTD_ROOT_MISSING",
                                           "The sequence-local util/dtd directory required for offline validation was not found.",
                                           sequence, relativePath))
                Continue For
            End If

            ' Reparse points are rejected along the stored root to sequence, sequence to XML and
            ' sequence to util/dtd chains before any file is opened for parsing.
            Try
                EctdSequencePackageService.EnsureNoReparsePoints(storedRoot, sequenceRoot)
                EctdSequencePackageService.EnsureNoReparsePoints(sequenceRoot, xmlPath)
                EctdSequencePackageService.EnsureNoReparsePoints(sequenceRoot, dtdRoot)
                ValidateOne(dtdRoot, storedRoot, xmlPath, systemId, regionalOnly, sequence, relativePath, findings, operationContext)
            Catch ex As Exception
                ' The inner-exception chain is searched so that a coded resolver or limit failure
                ' keeps its own code and message even when another exception wraps it.
                Dim resolutionException = FindResolutionException(ex)
                If resolutionException IsNot Nothing Then
                    findings.Add(CreateFinding(regionalOnly, resolutionException.Code, resolutionException.Message,
                                               sequence, relativePath))
                ElseIf TypeOf ex Is EctdSequencePackageException Then
                    findings.Add(CreateFinding(regionalOnly, "RESOLUTION_BLOCKED",
                                               "Offline DTD validation rejected a reparse point or a path outside the immutable sequence.",
                                               sequence, relativePath))
                ElseIf TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is IO.IOException OrElse
                       TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse
                       TypeOf ex Is NotSupportedException OrElse TypeOf ex Is IO.PathTooLongException Then
                    findings.Add(CreateFinding(regionalOnly, "READ_FAILED",
                                               "The preserved XML or its local DTD resources could not be read safely.",
                                               sequence, relativePath))
                Else
                    ' Any other exception type propagates and ends the whole run instead of
                    ' becoming a finding.
                    Throw
                End If
            End Try
        Next

        Return findings
    End Function

    ''' <summary>
    ''' Validates one XML file and adds at most one finding (DOCTYPE_MISSING or VALIDATION_FAILED).
    ''' Coded problems are thrown as LocalDtdResolutionException for Validate to convert.
    ''' </summary>
    Private Shared Sub ValidateOne(dtdRoot As String, storedRoot As String, xmlPath As String, systemId As String,
                                   regionalOnly As Boolean, sequence As EctdStoredSequence, relativePath As String,
                                   findings As ICollection(Of EctdImportedXmlDtdFinding),
                                   operationContext As DossierOperationContext)
        If String.IsNullOrWhiteSpace(systemId) Then
            findings.Add(CreateFinding(regionalOnly, "DOCTYPE_MISSING",
                                       "The preserved XML does not declare an external DTD system identifier.",
                                       sequence, relativePath))
            Return
        End If

        ' The system identifier from metadata is checked before parsing, so a bad identifier fails
        ' without the parser ever asking the resolver for it.
        ValidateInitialSystemId(xmlPath, dtdRoot, systemId)
        Dim messages As New List(Of String)
        ' These locals are captured by the validation handler lambda, and the summary below reads
        ' them after the parse ends.
        Dim totalErrorCount = 0
        Dim sawDtdDeclaration = False
        ' A new resolver per document gives each file its own entity and byte budget, and the
        ' resolver also keeps the parser from using any other resolver.
        Dim settings As New Xml.XmlReaderSettings() With {
            .DtdProcessing = Xml.DtdProcessing.Parse,
            .ValidationType = Xml.ValidationType.DTD,
            .ValidationFlags = Xml.Schema.XmlSchemaValidationFlags.ReportValidationWarnings,
            .XmlResolver = New SequenceLocalDtdResolver(dtdRoot, operationContext),
            .MaxCharactersFromEntities = MaxCharactersFromEntities
        }
        ' Every event counts toward the total, including warnings enabled by
        ' ReportValidationWarnings, but only the first ten sanitized messages are kept.
        AddHandler settings.ValidationEventHandler, Sub(sender, args)
                                                        totalErrorCount += 1
                                                        If messages.Count < MaxReportedMessages Then
                                                            messages.Add(SanitizeMessage(args.Message, storedRoot))
                                                        End If
                                                    End Sub
        ' The XML file's absolute URI is the base URI, so a relative system identifier resolves
        ' against the XML's location and the resolver then checks that the result sits under
        ' util/dtd.
        Using stream = New IO.FileStream(xmlPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read),
            reader = Xml.XmlReader.Create(stream, settings, New Uri(xmlPath).AbsoluteUri)
            While reader.Read()
                operationContext.ThrowIfCancellationRequested()
                If reader.NodeType = Xml.XmlNodeType.DocumentType Then
                    sawDtdDeclaration = True
                    ' For a DocumentType node the reader value is the internal subset, so any
                    ' non-blank text means inline declarations, which are rejected.
                    If Not String.IsNullOrWhiteSpace(reader.Value) Then
                        Throw New LocalDtdResolutionException("INTERNAL_SUBSET_BLOCKED", "Internal DTD subsets are not permitted during offline validation.")
                    End If
                    Dim declaredSystemId = If(reader.GetAttribute("SYSTEM"), String.Empty)
                    ' An empty SYSTEM attribute skips this comparison, and a differing one is
                    ' rejected even when it would resolve inside util/dtd.
                    If declaredSystemId.Length > 0 AndAlso Not StringComparer.Ordinal.Equals(declaredSystemId, systemId) Then
                        Throw New LocalDtdResolutionException("DOCTYPE_MISMATCH", "The parsed DTD system identifier differs from the imported sequence metadata.")
                    End If
                End If
                If reader.Depth > MaxXmlDepth Then
                    Throw New LocalDtdResolutionException("RESOURCE_LIMIT_EXCEEDED", "The preserved XML exceeded the offline validation depth limit.")
                End If
            End While
        End Using
        ' Finishing the parse without a DocumentType node means nothing was validated against a
        ' DTD, so success is not reported.
        If Not sawDtdDeclaration Then
            findings.Add(CreateFinding(regionalOnly, "DOCTYPE_MISSING",
                                       "The preserved XML does not expose the external DTD declaration required for offline validation.",
                                       sequence, relativePath))
            Return
        End If
        If totalErrorCount = 0 Then Return

        Dim detail = String.Join(" | ", messages)
        ' For example, 14 events with 10 stored messages append " | 4 additional validation
        ' messages".
        If totalErrorCount > messages.Count Then detail &= String.Format(" | {0} additional validation messages", totalErrorCount - messages.Count)
        findings.Add(CreateFinding(regionalOnly, "VALIDATION_FAILED",
                                   "The preserved XML does not conform to its sequence-local DTD: " & detail,
                                   sequence, relativePath))
    End Sub

    ''' <summary>
    ''' Requires a trimmed, well-formed relative URI with no backslash that does not also parse as
    ''' absolute. It is resolved against the XML file URI and must stay a local non-UNC file with no
    ''' query or fragment, inside dtdRoot and ending in .dtd. For an XML at seq/index.xml,
    ''' "util/dtd/a.dtd" resolves to seq/util/dtd/a.dtd and passes, while "../a.dtd" leaves the
    ''' sequence and is rejected.
    ''' </summary>
    Private Shared Sub ValidateInitialSystemId(xmlPath As String, dtdRoot As String, systemId As String)
        Dim value = systemId.Trim()
        Dim absoluteUri As Uri = Nothing
        Dim relativeUri As Uri = Nothing
        If value.IndexOf("\"c) >= 0 OrElse Not Uri.IsWellFormedUriString(value, UriKind.Relative) OrElse
           Not Uri.TryCreate(value, UriKind.Relative, relativeUri) OrElse Uri.TryCreate(value, UriKind.Absolute, absoluteUri) Then
            Throw New LocalDtdResolutionException("RESOLUTION_BLOCKED", "The XML DTD system identifier must be a relative URI into sequence-local util/dtd.")
        End If
        Dim resolved As Uri = Nothing
        If Not Uri.TryCreate(New Uri(xmlPath), relativeUri, resolved) OrElse resolved Is Nothing OrElse Not resolved.IsFile OrElse
           resolved.IsUnc OrElse resolved.Query.Length > 0 OrElse resolved.Fragment.Length > 0 Then
            Throw New LocalDtdResolutionException("RESOLUTION_BLOCKED", "The XML DTD system identifier must resolve to a local sequence resource.")
        End If
        Dim fullPath = Path.GetFullPath(resolved.LocalPath)
        If Not IsStrictlyInside(dtdRoot, fullPath) OrElse
           Not String.Equals(Path.GetExtension(fullPath), ".dtd", StringComparison.OrdinalIgnoreCase) Then
            Throw New LocalDtdResolutionException("RESOLUTION_BLOCKED", "The XML DTD system identifier escaped sequence-local util/dtd or did not identify a DTD file.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the full stored path without a trailing separator, or empty when the path is blank,
    ''' is not an existing directory or cannot be normalized.
    ''' </summary>
    Private Shared Function NormalizeStoredRoot(snapshot As EctdProjectSnapshot) As String
        Try
            Dim candidate = snapshot.StoredSourcePath
            If String.IsNullOrWhiteSpace(candidate) OrElse Not IO.Directory.Exists(candidate) Then Return String.Empty
            Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(candidate))
        Catch ex As ArgumentException
            Return String.Empty
        Catch ex As NotSupportedException
            Return String.Empty
        Catch ex As IO.PathTooLongException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Accepts only non-rooted paths made of non-empty segments other than "." and "..", with
    ''' backslashes treated as slashes. For example, "0001/index.xml" becomes root\0001\index.xml,
    ''' while "a//b" or "a/../b" return empty. A lone "." maps to root only when allowRoot is set,
    ''' since strict containment excludes root itself. Path exceptions are swallowed and also yield
    ''' empty.
    ''' </summary>
    Private Shared Function ResolveStoredPath(root As String, relativePath As String, allowRoot As Boolean) As String
        If String.IsNullOrWhiteSpace(relativePath) OrElse Path.IsPathRooted(relativePath) Then Return String.Empty
        Dim normalized = relativePath.Replace("\"c, "/"c)
        If allowRoot AndAlso normalized = "." Then Return root
        Dim parts = normalized.Split("/"c)
        If parts.Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then Return String.Empty
        Try
            Dim candidate = Path.GetFullPath(Path.Combine(root, normalized.Replace("/"c, Path.DirectorySeparatorChar)))
            If IsStrictlyInside(root, candidate) Then Return candidate
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        Catch ex As IO.PathTooLongException
        End Try
        Return String.Empty
    End Function

    Private Shared Function IsStrictlyInside(root As String, candidate As String) As Boolean
        Return EctdSequencePackageService.IsStrictlyInside(root, candidate)
    End Function

    ''' <summary>
    ''' Produces codes such as INDEX_XML_DTD_PATH_INVALID or REGIONAL_XML_DTD_PATH_INVALID from a
    ''' shared suffix.
    ''' </summary>
    Private Shared Function Prefix(regionalOnly As Boolean) As String
        Return If(regionalOnly, "REGIONAL_XML_DTD_", "INDEX_XML_DTD_")
    End Function

    ''' <summary>
    ''' Every finding built here has Error severity and carries the sequence number with the
    ''' unresolved relative path as supplied.
    ''' </summary>
    Private Shared Function CreateFinding(regionalOnly As Boolean, suffix As String, message As String,
                                          sequence As EctdStoredSequence, relativePath As String) As EctdImportedXmlDtdFinding
        Return New EctdImportedXmlDtdFinding(EctdValidationSeverity.Error,
                                             Prefix(regionalOnly) & suffix,
                                             message,
                                             sequence.SequenceNumber,
                                             relativePath)
    End Function

    ''' <summary>
    ''' Folds CR and LF into spaces, replaces the stored root path (case-insensitively) with a
    ''' placeholder, and truncates to 1000 characters, so messages stay single-line and bounded.
    ''' </summary>
    Private Shared Function SanitizeMessage(message As String, storedRoot As String) As String
        Dim sanitized = (If(message, String.Empty)).Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Trim()
        If Not String.IsNullOrEmpty(storedRoot) Then sanitized = sanitized.Replace(storedRoot, "<preserved-source>", StringComparison.OrdinalIgnoreCase)
        If sanitized.Length > 1000 Then sanitized = sanitized.Substring(0, 1000)
        Return sanitized
    End Function

    ''' <summary>
    ''' Walks InnerException links and returns the first LocalDtdResolutionException found, or
    ''' Nothing when the chain has none.
    ''' </summary>
    Private Shared Function FindResolutionException(value As Exception) As LocalDtdResolutionException
        Dim ex = value
        While ex IsNot Nothing
            Dim resolutionException = TryCast(ex, LocalDtdResolutionException)
            If resolutionException IsNot Nothing Then Return resolutionException
            ex = ex.InnerException
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' The code set here becomes the finding suffix, for example RESOLUTION_BLOCKED or
    ''' RESOURCE_LIMIT_EXCEEDED.
    ''' </summary>
    Private NotInheritable Class LocalDtdResolutionException
        Inherits IO.IOException

        Public Sub New(code As String, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub

        Public ReadOnly Property Code As String
    End Class

    ''' <summary>
    ''' Serves DTD entities only from files under one util/dtd root and returns them fully buffered.
    ''' Its counters accumulate across all requests made while one document is parsed.
    ''' </summary>
    Private NotInheritable Class SequenceLocalDtdResolver
        Inherits Xml.XmlResolver

        ''' <summary>
        ''' At most 32 entities per document, each up to 2 MiB, 8 MiB in total, and no single path
        ''' served more than twice.
        ''' </summary>
        Private Const MaxEntityCount As Integer = 32
        Private Const MaxEntityBytes As Long = 2097152L
        Private Const MaxTotalEntityBytes As Long = 8388608L
        Private Const MaxRequestsPerEntity As Integer = 2
        Private Shared ReadOnly AllowedExtensions As New HashSet(Of String)({".dtd", ".mod", ".ent"}, StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _dtdRoot As String
        Private ReadOnly _operationContext As DossierOperationContext
        ''' <summary>
        ''' Keyed by normalized full path, case-insensitively, so differently cased URIs for one
        ''' file share a count.
        ''' </summary>
        Private ReadOnly _requestCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private _entityCount As Integer
        Private _totalEntityBytes As Long

        Public Sub New(dtdRoot As String, operationContext As DossierOperationContext)
            _dtdRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(dtdRoot))
            _operationContext = operationContext
        End Sub

        ''' <summary>
        ''' Credentials are ignored because only local files are ever read.
        ''' </summary>
        Public Overrides WriteOnly Property Credentials As Net.ICredentials
            Set(value As Net.ICredentials)
            End Set
        End Property

        ''' <summary>
        ''' Each request must be a local non-UNC file URI with no query or fragment and must ask for
        ''' a Stream or leave the type unspecified. The normalized path must exist inside the root,
        ''' use an allowed extension and have no reparse points, and each check throws
        ''' RESOLUTION_BLOCKED.
        ''' </summary>
        Public Overrides Function GetEntity(absoluteUri As Uri, role As String, ofObjectToReturn As Type) As Object
            If absoluteUri Is Nothing OrElse Not absoluteUri.IsFile OrElse absoluteUri.IsUnc OrElse
               Not String.IsNullOrEmpty(absoluteUri.Query) OrElse Not String.IsNullOrEmpty(absoluteUri.Fragment) Then
                Throw New LocalDtdResolutionException("RESOLUTION_BLOCKED", "Offline DTD validation permits only local sequence resources.")
            End If
            If ofObjectToReturn IsNot Nothing AndAlso ofObjectToReturn IsNot GetType(IO.Stream) Then
                Throw New LocalDtdResolutionException("RESOLUTION_BLOCKED", "The requested DTD resource type is not permitted.")
            End If

            ' GetFullPath collapses any ".." segments, so the containment check applies to the
            ' real target path.
            Dim localPath = Path.GetFullPath(absoluteUri.LocalPath)
            If Not EctdImportedXmlDtdValidator.IsStrictlyInside(_dtdRoot, localPath) OrElse Not IO.File.Exists(localPath) Then
                Throw New LocalDtdResolutionException("RESOLUTION_BLOCKED", "A DTD resource was missing or escaped the immutable sequence boundary.")
            End If
            If Not AllowedExtensions.Contains(Path.GetExtension(localPath)) Then
                Throw New LocalDtdResolutionException("RESOLUTION_BLOCKED", "A DTD resource used a file type that is not permitted for offline validation.")
            End If
            EctdSequencePackageService.EnsureNoReparsePoints(_dtdRoot, localPath)

            _operationContext.ThrowIfCancellationRequested()
            Dim requestCount As Integer
            ' TryGetValue leaves requestCount at zero for a path not seen before.
            _requestCounts.TryGetValue(localPath, requestCount)
            If requestCount >= MaxRequestsPerEntity Then Throw New LocalDtdResolutionException("RESOURCE_LIMIT_EXCEEDED", "A local DTD resource was requested too many times.")

            Using file = New IO.FileStream(localPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim fileLength = file.Length
                ' Written as a subtraction so the sum cannot overflow. For example, with 7 MiB
                ' already served, a 1.5 MiB file fails because 7 exceeds 8 minus 1.5, which is
                ' 6.5. Empty files are also rejected.
                If fileLength <= 0 OrElse _entityCount >= MaxEntityCount OrElse
                   fileLength > MaxEntityBytes OrElse _totalEntityBytes > MaxTotalEntityBytes - fileLength Then
                    Throw New LocalDtdResolutionException("RESOURCE_LIMIT_EXCEEDED", "Local DTD resources exceeded the offline validation safety limits.")
                End If
                ' The cast is within range because fileLength has already been limited to 2 MiB.
                Dim bytes(0 To CInt(fileLength - 1)) As Byte
                Dim offset As Integer
                While offset < bytes.Length
                    _operationContext.ThrowIfCancellationRequested()
                    Dim read = file.Read(bytes, offset, bytes.Length - offset)
                    ' A zero-byte read before the buffer is full means the file ended earlier than
                    ' its reported length.
                    If read = 0 Then Throw New LocalDtdResolutionException("READ_FAILED", "A local DTD resource changed while it was being read.")
                    offset += read
                End While
                ' Counters change only after a complete read, so a failed request does not use up
                ' any budget.
                _requestCounts(localPath) = requestCount + 1
                _entityCount += 1
                _totalEntityBytes += fileLength
                ' The bytes are returned as a read-only MemoryStream, so the file handle closes
                ' when Using exits, before the parser consumes the entity.
                Return New IO.MemoryStream(bytes, False)
            End Using
        End Function
    End Class
End Class

''' <summary>
''' Holds one inspected PDF link with its kind and target, which defaults to empty, plus an optional
''' page number and PdfPig explicit destination type.
''' </summary>
Friend NotInheritable Class EctdPdfLinkInspection
    Public Property Kind As EctdPdfLinkKind
    Public Property Target As String = String.Empty
    Public Property PageNumber As Integer?
    Public Property DestinationType As UglyToad.PdfPig.Outline.Destinations.ExplicitDestinationType?
End Class
End Namespace
