' Inspects a regulatory dossier package given as a single XML file or a ZIP archive, and produces
' an inspection result. Open extracts the source into a per-call temporary directory under byte
' and entry limits, finds the one dossier XML inside, and streams its document records through
' ReadDocuments and ReadDocumentMetadata. It then checks identities, operations, sequences and
' file checksums, and records each problem as a finding rather than an exception.
' OpenedRegulatoryPackage owns the temporary directory and the running byte total. Inspect
' disposes it, which deletes the extracted files, and returns only the result object.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Schema

Namespace Automation

    Public NotInheritable Class RegulatoryPackageInspectionService

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Wraps Open so that callers get a result object instead of an exception. Cancellation is
        ''' rethrown unchanged. Any other failure, including argument and limit errors thrown by
        ''' Open, becomes a result carrying the PACKAGE_READ_FAILED code and the exception message.
        ''' </summary>
        Public Shared Function Inspect(
            request As RegulatoryPackageRequest,
            assetDirectory As String,
            Optional context As DossierOperationContext = Nothing) As RegulatoryPackageInspectionResult

            Try
                ' Disposing the package at the end of this Using deletes its temporary directory
                ' after Result has been taken.
                Using package = Open(request, assetDirectory, context)
                    Return package.Result
                End Using
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                Return New RegulatoryPackageInspectionResult With {
                    .SourcePath = If(request?.SourcePath, ""),
                    .ErrorInfo = New AutomationError With {.Code = "PACKAGE_READ_FAILED", .Message = ex.Message}
                }
            End Try

        End Function

        ''' <summary>
        ''' Lazy iterator that yields one XElement per RegistrationDossierDocDetails record. Schema
        ''' validation and country capture therefore happen only as the caller enumerates, so Open
        ''' must finish the loop before it checks CountryCode.
        ''' </summary>
        Private Shared Iterator Function ReadDocuments(
            xmlPath As String,
            package As OpenedRegulatoryPackage,
            request As RegulatoryPackageRequest,
            assets As String,
            context As DossierOperationContext) As IEnumerable(Of XElement)

            Dim settings = ReaderSettings()
            ' The XSD is chosen by the XmlVersion that Open sets before this runs: "1.1.0" selects
            ' the file whose name ends in _v1.1.0.xsd. If the file is absent, a finding is
            ' recorded and the XML is read without validation.
            If request.CheckSchema Then
                Dim schemaRoot = Path.GetFullPath(Path.Combine(assets, "xsd"))
                Dim schemaPath = Path.Combine(schemaRoot,
                "EEC_R_DrugRegistrationDocDossierContentDetails_v" & package.Result.XmlVersion & ".xsd")
                If Not File.Exists(schemaPath) Then
                    package.Result.Findings.Add("XSD assets are missing: " & schemaPath)
                Else
                    Dim schemas As New XmlSchemaSet With {
                        .XmlResolver = New SchemaFileResolver(schemaRoot)
                    }
                    schemas.Add(Nothing, schemaPath)
                    schemas.Compile()
                    settings.Schemas = schemas
                    settings.ValidationType = ValidationType.Schema
                    package.Result.SchemaChecked = True
                    package.Result.SchemaValid = True
                    ' With a handler attached, validation errors are collected as findings and do
                    ' not stop reading. SchemaValid starts True and is cleared by the first
                    ' reported error.
                    AddHandler settings.ValidationEventHandler, Sub(sender As Object, args As ValidationEventArgs)
                                                                    package.Result.SchemaValid = False
                                                                    package.Result.Findings.Add("XSD: " & args.Message)
                                                                End Sub
                End If
            End If
            Using reader = XmlReader.Create(xmlPath, settings)
                Do While reader.Read()
                    context.ThrowIfCancellationRequested()
                    ' The first UnifiedCountryCode with non-blank content is kept, trimmed and
                    ' upper-cased. Later occurrences are skipped because CountryCode is no longer
                    ' empty.
                    If reader.NodeType = XmlNodeType.Element AndAlso
                       reader.LocalName = "UnifiedCountryCode" AndAlso package.Result.CountryCode = "" Then
                        Using countryReader = reader.ReadSubtree()
                            countryReader.MoveToContent()
                            package.Result.CountryCode = countryReader.ReadElementContentAsString().Trim().ToUpperInvariant()
                        End Using
                        ' Skips the record check, since the subtree reader has already consumed
                        ' this element.
                        Continue Do
                    End If
                    If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "RegistrationDossierDocDetails" Then
                        ' Each record is read through a subtree reader. When it is disposed, the
                        ' outer reader is left on the record's end tag, and the next Read moves
                        ' past it.
                        Using document = reader.ReadSubtree()
                            Yield ReadDocumentMetadata(document, package, request, context)
                        End Using
                    End If
                Loop
            End Using

        End Function

        ''' <summary>
        ''' Rebuilds one record as an XElement by streaming nodes, instead of loading the record
        ''' with XElement.Load. Base64 payloads in DocCopyBinaryText go straight to disk and are
        ''' never held in memory. The stack holds the currently open elements, and the first element
        ''' read becomes the root.
        ''' </summary>
        Private Shared Function ReadDocumentMetadata(
            reader As XmlReader,
            package As OpenedRegulatoryPackage,
            request As RegulatoryPackageRequest,
            context As DossierOperationContext) As XElement

            Dim root As XElement = Nothing
            Dim stack As New Stack(Of XElement)()
            reader.MoveToContent()

            Do While Not reader.EOF
                context.ThrowIfCancellationRequested()
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        ' Element names keep their namespace URI but not their prefix.
                        Dim element As New XElement(XName.Get(reader.LocalName, reader.NamespaceURI))
                        If reader.MoveToFirstAttribute() Then
                            Do
                                ' Maps attributes to XNames: xmlns:p declarations use the xmlns
                                ' namespace, a bare xmlns becomes the plain name "xmlns", and all
                                ' other attributes keep their local name and namespace.
                                Dim name = If(reader.Prefix = "xmlns",
                                              XNamespace.Xmlns + reader.LocalName,
                                              If(reader.Name = "xmlns",
                                                 XName.Get("xmlns"),
                                                 XName.Get(reader.LocalName, reader.NamespaceURI)))
                                element.SetAttributeValue(name, reader.Value)
                            Loop While reader.MoveToNextAttribute()
                            ' Returns from the attributes to the element, so that LocalName and
                            ' IsEmptyElement below describe the element itself.
                            reader.MoveToElement()
                        End If
                        If root Is Nothing Then
                            root = element
                        Else
                            stack.Peek().Add(element)
                        End If

                        If reader.LocalName = "DocCopyBinaryText" Then
                            ' A PDF media type forces .pdf. Otherwise the extension comes from
                            ' DocName, which Value can find only if DocName appeared earlier in
                            ' the record than the binary element. If it has not, the extension is
                            ' empty.
                            Dim extension = If(CStr(element.Attribute("mediaTypeCode")) = "application/pdf",
                                               ".pdf", Path.GetExtension(Value(root, "DocName")))
                            Dim assetPath = Path.Combine(package.Root, "embedded-" & Guid.NewGuid().ToString("N") & extension)
                            ' The GUID makes each file name unique, and CreateNew fails rather
                            ' than overwrite a file.
                            Using output = New FileStream(assetPath, FileMode.CreateNew, FileAccess.Write)
                                Dim buffer = New Byte(81919) {}
                                Do
                                    context.ThrowIfCancellationRequested()
                                    ' ReadElementContentAsBase64 decodes the element's content in
                                    ' chunks of up to 81920 bytes and returns 0 at the end of the
                                    ' content. At that point the reader already sits past the
                                    ' element's end tag.
                                    Dim count = reader.ReadElementContentAsBase64(buffer, 0, buffer.Length)
                                    If count = 0 Then Exit Do
                                    ' Decoded bytes count toward the same expansion limit as the
                                    ' archive entries.
                                    package.AccountBytes(count, request.MaxExpandedBytes)
                                    output.Write(buffer, 0, count)
                                Loop
                            End Using
                            ' The element's text is replaced by the temp file path, which Open
                            ' later reads as MaterializedPath.
                            element.Value = assetPath
                            ' Skips the Read at the bottom of the loop, because the Base64 read
                            ' has already advanced the reader.
                            Continue Do
                        ElseIf Not reader.IsEmptyElement Then
                            ' Empty elements produce no EndElement node, so only elements with
                            ' content are pushed. This keeps pushes and pops balanced.
                            stack.Push(element)
                        End If

                    Case XmlNodeType.EndElement
                        If stack.Count > 0 Then stack.Pop()

                    Case XmlNodeType.Text, XmlNodeType.CDATA, XmlNodeType.SignificantWhitespace
                        ' Text outside any open element is dropped. Insignificant whitespace never
                        ' arrives, because ReaderSettings ignores it.
                        If stack.Count > 0 Then stack.Peek().Add(New XText(reader.Value))
                End Select
                reader.Read()
            Loop

            Return root

        End Function

        ''' <summary>
        ''' Builds the package and returns it only on success. On any exception the temporary
        ''' directory is deleted before the exception is rethrown, so the caller owns only a fully
        ''' inspected package.
        ''' </summary>
        Friend Shared Function Open(
            request As RegulatoryPackageRequest,
            assetDirectory As String,
            context As DossierOperationContext) As OpenedRegulatoryPackage

            If request Is Nothing Then Throw New ArgumentException("A package request is required.")
            ' With no context supplied, a default ValidateProject context is used, so the
            ' cancellation and progress calls below always have a target.
            If context Is Nothing Then context = New DossierOperationContext(DossierOperationKind.ValidateProject, Nothing, Nothing, Nothing, Nothing, Nothing)
            If request.MaxExpandedBytes < 0 OrElse request.MaxArchiveEntries < 0 Then
                Throw New ArgumentException("Package limits must be nonnegative; zero means unlimited.")
            End If

            Dim package As New OpenedRegulatoryPackage()
            Try
                Dim sourcePath = Global.System.IO.Path.GetFullPath(request.SourcePath)
                package.Result.SourcePath = sourcePath
                Using source = New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' Hashes the whole source and then rewinds it, so the same stream can be
                    ' extracted.
                    package.Result.SourceSha256 = Convert.ToHexString(SHA256.HashData(source)).ToLowerInvariant()
                    source.Position = 0

                    If Global.System.IO.Path.GetExtension(sourcePath).Equals(".zip", StringComparison.OrdinalIgnoreCase) Then
                        ' leaveOpen is True, so the stream is closed by the outer Using rather
                        ' than by the archive.
                        Using archive = New ZipArchive(source, ZipArchiveMode.Read, True)
                            ' The entry count is checked before anything is extracted. A limit of
                            ' zero skips this check.
                            If request.MaxArchiveEntries > 0 AndAlso archive.Entries.Count > request.MaxArchiveEntries Then
                                Throw New InvalidDataException("Package entry limit exceeded.")
                            End If
                            ' Resolved target paths are compared case-insensitively, so "A/x.xml"
                            ' and "a/X.xml" count as duplicates. Directory entries are registered
                            ' here too, before they are skipped.
                            Dim packagePaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            For Each entry In archive.Entries
                                context.ThrowIfCancellationRequested()
                                Dim targetPath = SafePackagePath(package.Root, entry.FullName)
                                If Not packagePaths.Add(targetPath) Then
                                    Throw New InvalidDataException("Duplicate archive entry: " & entry.FullName)
                                End If
                                If entry.Name = "" Then
                                    ' ZipArchive represents folder members as explicit directory entries.
                                    Continue For
                                End If
                                ' The declared length is charged against the limit before writing.
                                ' CopyBounded then requires the actual decompressed size to equal
                                ' that length.
                                package.AccountBytes(entry.Length, request.MaxExpandedBytes)
                                Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
                                Using input = entry.Open(), output = New FileStream(targetPath, FileMode.CreateNew, FileAccess.Write)
                                    CopyBounded(input, output, entry.Length, context)
                                End Using
                            Next
                        End Using
                    ElseIf Global.System.IO.Path.GetExtension(sourcePath).Equals(".xml", StringComparison.OrdinalIgnoreCase) Then
                        ' A bare XML source is copied as dossier.xml, under the same limit and
                        ' length check as an archive entry.
                        package.AccountBytes(source.Length, request.MaxExpandedBytes)
                        Using output = File.Create(Path.Combine(package.Root, "dossier.xml"))
                            CopyBounded(source, output, source.Length, context)
                        End Using
                    Else
                        Throw New InvalidDataException("Source must be XML or ZIP.")
                    End If
                End Using

                Dim xmlPaths As New List(Of KeyValuePair(Of String, String))()
                ' Every extracted .xml file is probed by its root element only. A
                ' DrugRegistrationDocDossierContentDetails root in an unsupported namespace fails
                ' the whole package rather than being skipped.
                For Each candidatePath In Directory.EnumerateFiles(package.Root, "*.xml", SearchOption.AllDirectories)
                    context.ThrowIfCancellationRequested()
                    Using xml = XmlReader.Create(candidatePath, ReaderSettings())
                        xml.MoveToContent()
                        If xml.LocalName <> "DrugRegistrationDocDossierContentDetails" Then Continue For
                        If Not {RegulatoryXmlSchemaCatalog.GetDocumentNamespace(SupportedRegulatoryXmlVersion.V1_0),
                                RegulatoryXmlSchemaCatalog.GetDocumentNamespace(SupportedRegulatoryXmlVersion.V1_1)
                        }.Contains(xml.NamespaceURI) Then
                            Throw New InvalidDataException("Unsupported regulatory XML namespace.")
                        End If
                        xmlPaths.Add(New KeyValuePair(Of String, String)(candidatePath, xml.NamespaceURI))
                    End Using
                Next
                ' Zero matches and two or more matches are both rejected.
                If xmlPaths.Count <> 1 Then Throw New InvalidDataException("A package must contain exactly one R.022 XML document.")
                Dim xml022Path = xmlPaths(0).Key
                Dim namespaceAtPath = xmlPaths(0).Value
                ' The version is derived from the namespace suffix: a namespace ending in "v1.1.0"
                ' gives "1.1.0", and any other accepted namespace gives "1.0.0".
                package.Result.XmlVersion = If(namespaceAtPath.EndsWith("v1.1.0", StringComparison.Ordinal), "1.1.0", "1.0.0")
                ' Identity keys join id, operation and sequence. For example, "D1|new|3" and
                ' "D1|replace|4" can both appear, but a second "D1|new|3" is reported.
                Dim identities As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For Each document In ReadDocuments(xml022Path, package, request, assetDirectory, context)
                    context.ThrowIfCancellationRequested()
                    Dim inspectedDocument = New RegulatoryPackageDocument With {
                        .DocumentId = Value(document, "DocId"),
                        .Name = Value(document, "DocName"),
                        .DocumentCode = Value(document, "DrugRegistrationDocCode"),
                        .Operation = Value(document, "OperationAtribute").ToLowerInvariant(),
                        .DocumentDate = Value(document, "DocCreationDate"),
                        .Checksum = AttributeValue(document, "CHECKSUMM"),
                        .HashAlgorithm = AttributeValue(document, "CHECK_ALG"),
                        .ReplacedDocumentId = AttributeValue(document, "ModDocId")
                    }
                    Dim submissionSequence = Value(document, "SubmissionSequence")
                    ' A sequence outside 0 to 9999, or one that is not an integer, is recorded as
                    ' a finding. A failed parse leaves SequenceNumber at 0, and that 0 then
                    ' becomes part of the identity key.
                    If Not Integer.TryParse(submissionSequence, inspectedDocument.SequenceNumber) OrElse
                       inspectedDocument.SequenceNumber < 0 OrElse inspectedDocument.SequenceNumber > 9999 Then
                        package.Result.Findings.Add("Invalid submission sequence: " & inspectedDocument.DocumentId)
                    End If
                    If inspectedDocument.DocumentId = "" OrElse
                       Not identities.Add(inspectedDocument.DocumentId & "|" & inspectedDocument.Operation & "|" & inspectedDocument.SequenceNumber) Then
                        package.Result.Findings.Add("Missing or duplicate document identity: " & inspectedDocument.DocumentId)
                    End If
                    If Not {"new", "replace", "delete"}.Contains(inspectedDocument.Operation) Then
                        package.Result.Findings.Add("Unsupported operation: " & inspectedDocument.Operation)
                    End If
                    If inspectedDocument.Operation = "replace" AndAlso inspectedDocument.ReplacedDocumentId = "" Then
                        package.Result.Findings.Add("Replacement target is missing: " & inspectedDocument.DocumentId)
                    End If
                    ' These element values are copied with whitespace preserved. ManufacturerName
                    ' is stored under the key AttributeMnf.
                    For Each field In {"ActiveSubstanceName", "AuxiliarySubstanceName", "DrugProductName",
                                       "IndicationText", "ManufacturerName"}
                        Dim fieldValue = Value(document, field, True)
                        If fieldValue <> "" Then
                            inspectedDocument.Attributes(If(field = "ManufacturerName", "AttributeMnf", field)) = fieldValue
                        End If
                    Next
                    ' Enum texts whose kind is API or SOLVENT are written after the element
                    ' fields, so they overwrite the ActiveSubstanceName and AuxiliarySubstanceName
                    ' keys when present.
                    For Each field In {"API", "SOLVENT"}
                        Dim fieldValue = AttributeValue(document, field, True)
                        If fieldValue <> "" Then
                            inspectedDocument.Attributes(If(field = "API", "ActiveSubstanceName", "AuxiliarySubstanceName")) = fieldValue
                        End If
                    Next
                    ' Documents marked for deletion carry no file, so the file and checksum checks
                    ' are skipped for them.
                    If inspectedDocument.Operation <> "delete" Then
                        ' The file reference is the first DrugAttributeEnumText whose kind code is
                        ' "5" or "05".
                        Dim fileReference = document.Descendants().
                            FirstOrDefault(Function(e)
                                               Return e.Name.LocalName = "DrugAttributeEnumText" AndAlso
                                                      {"5", "05"}.Contains(CStr(e.Attribute("DrugAttributeKindEnumCode")))
                                           End Function)
                        inspectedDocument.FileReference = If(fileReference Is Nothing, "", fileReference.Value)
                        Dim embeddedContent = document.Descendants().
                            FirstOrDefault(Function(e) e.Name.LocalName = "DocCopyBinaryText")
                        Try
                            ' Embedded content takes precedence over a file reference. A
                            ' referenced path is resolved relative to the dossier XML's folder and
                            ' must stay inside the package.
                            If embeddedContent IsNot Nothing Then
                                inspectedDocument.MaterializedPath = embeddedContent.Value
                            ElseIf inspectedDocument.FileReference <> "" Then
                                inspectedDocument.MaterializedPath = SafePackagePath(Path.GetDirectoryName(xml022Path),
                                                                                    inspectedDocument.FileReference)
                            End If
                            ' If neither source exists, MaterializedPath stays unset, File.Exists
                            ' returns False, and the resulting FileNotFoundException becomes a
                            ' finding.
                            If Not File.Exists(inspectedDocument.MaterializedPath) Then
                                Throw New FileNotFoundException("Referenced file is missing: " & inspectedDocument.FileReference)
                            End If
                            Using source = File.OpenRead(inspectedDocument.MaterializedPath)
                                inspectedDocument.ActualSha256 = Convert.ToHexString(SHA256.HashData(source)).ToLowerInvariant()
                                source.Position = 0
                                Dim actualHash As String
                                ' Hyphens are removed and the name is upper-cased, so "sha-256"
                                ' matches SHA256. The declared CHECKSUMM is compared
                                ' case-insensitively against the uppercase hex digest.
                                Select Case inspectedDocument.HashAlgorithm.Replace("-", "").ToUpperInvariant()
                                    Case "MD5"
                                        actualHash = Convert.ToHexString(MD5.HashData(source))
                                    Case "SHA1"
                                        actualHash = Convert.ToHexString(SHA1.HashData(source))
                                    Case "SHA256"
                                        actualHash = inspectedDocument.ActualSha256
                                    Case Else
                                        Throw New InvalidDataException("Unsupported checksum algorithm: " & inspectedDocument.HashAlgorithm)
                                End Select
                                If Not actualHash.Equals(inspectedDocument.Checksum, StringComparison.OrdinalIgnoreCase) Then
                                    Throw New InvalidDataException("Checksum mismatch: " & inspectedDocument.DocumentId)
                                End If
                            End Using
                        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                                   TypeOf ex Is InvalidDataException OrElse
                                                   TypeOf ex Is FormatException
                            package.Result.Findings.Add(ex.Message)
                        End Try
                    End If
                    package.Result.Documents.Add(inspectedDocument)
                    ' Reports how many documents have been processed so far. Zero is passed as the
                    ' total because the count is unknown while streaming.
                    context.Report("inspect-package.document", package.Result.Documents.Count, 0, inspectedDocument.DocumentId)
                Next

                ' CountryCode is complete only here, after ReadDocuments has been fully
                ' enumerated.
                If Not {"RU", "BY", "KZ", "AM", "KG"}.Contains(package.Result.CountryCode) Then
                    package.Result.Findings.Add("Missing or unsupported package country.")
                End If
                If package.Result.Documents.Count = 0 Then
                    package.Result.Findings.Add("The package contains no dossier documents.")
                End If
                ' Success means the inspection ran to completion. Valid additionally requires that
                ' no findings were recorded.
                package.Result.Success = True
                package.Result.Valid = package.Result.Findings.Count = 0
                Return package
            Catch
                package.Dispose()
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Owns one temporary extraction directory and the inspection result for a single Open
        ''' call. Dispose removes the directory and everything in it.
        ''' </summary>
        Friend NotInheritable Class OpenedRegulatoryPackage
            Implements IDisposable

            ''' <summary>
            ''' A new GUID per instance keeps concurrent inspections in separate directories.
            ''' </summary>
            Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "arsdc-package-" & Guid.NewGuid().ToString("N"))
            Public ReadOnly Result As New RegulatoryPackageInspectionResult
            Private _expandedBytes As Long

            ''' <summary>
            ''' Keeps a running total of expanded bytes across archive entries and decoded Base64
            ''' payloads. The overflow test runs before the addition, so the total cannot wrap. A
            ''' negative count is rejected the same way. A limit of zero only disables the size cap.
            ''' </summary>
            Public Sub AccountBytes(count As Long, limit As Long)
                If count < 0 OrElse count > Long.MaxValue - _expandedBytes Then
                    Throw New InvalidDataException("Package size overflow.")
                End If
                _expandedBytes += count
                If limit > 0 AndAlso _expandedBytes > limit Then
                    Throw New InvalidDataException("Package expansion limit exceeded.")
                End If
            End Sub

            Public Sub New()
                Directory.CreateDirectory(Root)
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                If Directory.Exists(Root) Then Directory.Delete(Root, True)
            End Sub

        End Class

        ''' <summary>
        ''' Resolves schema imports only to files inside the XSD folder.
        ''' </summary>
        Private NotInheritable Class SchemaFileResolver
            Inherits XmlUrlResolver

            Private ReadOnly _root As String

            Public Sub New(root As String)
                ' The trailing separator stops a sibling folder from passing the prefix test. With
                ' a root of ...\xsd\, the path ...\xsd-extra\a.xsd does not match.
                _root = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            End Sub

            Public Overrides Function GetEntity(absoluteUri As Uri, role As String, ofObjectToReturn As Type) As Object
                If Not absoluteUri.IsFile OrElse
                   Not Path.GetFullPath(absoluteUri.LocalPath).StartsWith(_root, StringComparison.OrdinalIgnoreCase) Then
                    Throw New XmlException("Schema imports must remain inside the installed XSD directory.")
                End If
                Return File.OpenRead(absoluteUri.LocalPath)
            End Function

        End Class

        ''' <summary>
        ''' Returns a new settings object on each call, because ReadDocuments adds schemas and a
        ''' handler to its copy. DTDs cause an error, external resolution is off, and a
        ''' MaxCharactersInDocument of 0 imposes no size cap.
        ''' </summary>
        Private Shared Function ReaderSettings() As XmlReaderSettings
            Return New XmlReaderSettings With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing,
                .MaxCharactersInDocument = 0,
                .IgnoreWhitespace = True
            }
        End Function

        ''' <summary>
        ''' Returns the text of the first descendant with the given local name, in document order
        ''' and regardless of namespace, or an empty string when there is none. The element itself
        ''' is not searched.
        ''' </summary>
        Private Shared Function Value(element As XElement, localName As String, Optional preserveWhitespace As Boolean = False) As String
            Dim found = element.Descendants().
                FirstOrDefault(Function(item) item.Name.LocalName = localName)?.Value
            Dim text = If(found, "")
            Return If(preserveWhitespace, text, text.Trim())
        End Function

        ''' <summary>
        ''' Looks up a DrugAttributeEnumText by its AttributeKindName, ignoring case, and returns
        ''' its text or an empty string.
        ''' </summary>
        Private Shared Function AttributeValue(element As XElement, name As String, Optional preserveWhitespace As Boolean = False) As String
            Dim value = element.Descendants().
                FirstOrDefault(Function(item) item.Name.LocalName = "DrugAttributeEnumText" AndAlso
                                              String.Equals(CStr(item.Attribute("AttributeKindName")), name,
                                                            StringComparison.OrdinalIgnoreCase))?.Value
            Dim text = If(value, "")
            Return If(preserveWhitespace, text, text.Trim())
        End Function

        ''' <summary>
        ''' Resolves an archive entry name or a document reference to a full path under root.
        ''' Percent-escapes are decoded first, so "docs%2F..%2Fx.pdf" becomes "docs/../x.pdf" and is
        ''' rejected for its ".." segment. Rooted paths and any colon are also rejected. The final
        ''' prefix test on the normalized path acts as a second check.
        ''' </summary>
        Private Shared Function SafePackagePath(root As String, relative As String) As String
            relative = Uri.UnescapeDataString(relative).Replace("/", Path.DirectorySeparatorChar)
            If Path.IsPathRooted(relative) OrElse relative.Contains(":"c) OrElse
               relative.Split(Path.DirectorySeparatorChar).Any(Function(part) part = "..") Then
                Throw New InvalidDataException("Unsafe archive or document path: " & relative)
            End If
            Dim rootPath = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim full = Path.GetFullPath(Path.Combine(rootPath, relative))
            If Not full.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Path escapes the package.")
            End If
            Return full
        End Function

        ''' <summary>
        ''' Copies input to output and requires exactly the expected byte count. If the declared
        ''' size is 1000 and the stream yields 1200, the first read takes copied to 1200 and the
        ''' method throws before writing. If the stream yields 900, it throws after the loop ends.
        ''' Cancellation is checked before each read.
        ''' </summary>
        Private Shared Sub CopyBounded(input As Stream, output As Stream, expected As Long, context As DossierOperationContext)
            Dim buffer(81919) As Byte
            Dim copied As Long
            Do
                context.ThrowIfCancellationRequested()
                Dim count = input.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                copied += count
                If copied > expected Then Throw New InvalidDataException("Expanded entry is larger than declared.")
                output.Write(buffer, 0, count)
            Loop
            If copied <> expected Then Throw New InvalidDataException("The source ended before its declared length.")
        End Sub

    End Class

End Namespace
