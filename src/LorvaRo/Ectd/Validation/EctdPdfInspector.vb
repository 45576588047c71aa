' Inspects a PDF file for dossier validation, records what it finds in an EctdPdfInspection, and
' checks encryption permission flags against a required bit set. Inspect first reads the raw file
' header for a version and a linearization marker. It then opens the document with PdfPig in
' strict parsing mode and fills the same result object through the catalog, permission,
' attachment, bookmark and page readers, in that order. Readers that reach a count cap set
' InspectionBoundaryReached, and Inspect stops before the next reader. Every dictionary lookup
' goes through a resolver that follows indirect references with cycle and depth limits.
Imports System.Globalization
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Actions
Imports UglyToad.PdfPig.Annotations
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Outline
Imports UglyToad.PdfPig.Outline.Destinations
Imports UglyToad.PdfPig.Tokens

Namespace Ectd.Validation
Friend NotInheritable Class EctdPdfInspector
    ''' <summary>
    ''' Caps on file size and on counts gathered during inspection. Exceeding one marks the result
    ''' as a boundary hit rather than a format failure, so callers can tell "too large to inspect"
    ''' from "broken".
    ''' </summary>
    Private Const MaximumPdfBytes As Long = 134217728
    Private Const MaximumPages As Integer = 10000
    Private Const MaximumPageOperations As Long = 2000000
    Private Const MaximumAttachments As Integer = 1024
    Private Const MaximumBookmarkNodes As Integer = 10000
    Private Const MaximumAnnotations As Integer = 100000
    Private Const MaximumLinks As Integer = 100000

    ''' <summary>
    ''' Has only shared members, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Never throws for unreadable or malformed files; such outcomes are encoded in the returned
    ''' result. Only cancellation escapes to the caller.
    ''' </summary>
    Public Shared Function Inspect(pathValue As String, Optional operationContext As DossierOperationContext = Nothing) As EctdPdfInspection
        operationContext?.ThrowIfCancellationRequested()
        ' Both header probes run outside the Try, and each swallows its own I/O errors. A missing
        ' file therefore still reaches the size check with IsLinearized False and EffectiveVersion
        ' Nothing.
        Dim result As New EctdPdfInspection With {
            .IsLinearized = ContainsLinearizedHeader(pathValue),
            .EffectiveVersion = ReadHeaderVersion(pathValue)
        }

        Try
            Dim file As New IO.FileInfo(pathValue)
            ' Missing, empty or oversized files are reported as a boundary, not as a format
            ' failure, and Opened keeps its default.
            If Not file.Exists OrElse file.Length <= 0 OrElse file.Length > MaximumPdfBytes Then
                result.InspectionBoundaryReached = True
                result.OpenFailureMessage = "PDF inspection size boundary reached."
                Return result
            End If

            ' Lenient parsing is off, so damaged structure raises an exception instead of being
            ' repaired. The Catch below then classifies that exception.
            Using document = PdfDocument.Open(
                pathValue,
                New ParsingOptions With {
                    .UseLenientParsing = False,
                    .SkipMissingFonts = False
                })
                operationContext?.ThrowIfCancellationRequested()
                result.IsEncrypted = document.IsEncrypted
                result.PageCount = document.NumberOfPages
                ' A page tree with no pages is a definite format failure. The method returns here
                ' with Opened left at its default.
                If result.PageCount <= 0 Then
                    result.DefiniteFormatFailure = True
                    result.OpenFailureMessage = "PDF page tree contains no pages."
                    Return result
                End If
                If result.PageCount > MaximumPages Then
                    result.Opened = False
                    result.InspectionBoundaryReached = True
                    result.OpenFailureMessage = "PDF inspection page boundary reached."
                    Return result
                End If

                ' ReadCatalog must run before ReadBookmarks, because ReadBookmarks ORs into the
                ' HasBookmarks value that ReadCatalog set from the Outlines dictionary.
                ReadDocumentInformation(document.Information, result)
                operationContext?.ThrowIfCancellationRequested()
                ReadCatalog(document, result)
                operationContext?.ThrowIfCancellationRequested()
                ReadPermissions(document, result)
                ReadAttachments(document, result, operationContext)
                ' A cap hit in attachments or bookmarks ends inspection early. The later readers
                ' never run, and Opened stays False from SetInspectionBoundary.
                If result.InspectionBoundaryReached Then
                    Return result
                End If
                ReadBookmarks(document, result, operationContext)
                If result.InspectionBoundaryReached Then
                    Return result
                End If
                ReadPages(document, result, operationContext)
                ' Opened becomes True only when every reader finished without reaching a cap.
                If Not result.InspectionBoundaryReached Then
                    result.Opened = True
                End If
            End Using
        Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
            result.Opened = False
            ' Both classifiers walk the inner-exception chain, so one exception can mark both a
            ' credential requirement and a format failure.
            result.OpenCredentialRequired = IsOpenCredentialException(ex)
            result.DefiniteFormatFailure = IsDefiniteFormatException(ex)
            result.OpenFailureMessage = SafeFailureMessage(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Missing metadata entries become empty strings, so callers never see Nothing for these six
    ''' fields. A Nothing information object leaves them at their defaults.
    ''' </summary>
    Private Shared Sub ReadDocumentInformation(information As DocumentInformation, result As EctdPdfInspection)
        If information Is Nothing Then
            Return
        End If
        result.Title = If(information.Title, String.Empty)
        result.Author = If(information.Author, String.Empty)
        result.Subject = If(information.Subject, String.Empty)
        result.Keywords = If(information.Keywords, String.Empty)
        result.Creator = If(information.Creator, String.Empty)
        result.Producer = If(information.Producer, String.Empty)
    End Sub

    Private Shared Sub ReadCatalog(document As PdfDocument, result As EctdPdfInspection)
        ' Each key below is read through TryGetResolvedToken, so an indirect reference, a cycle or
        ' a dangling object behaves like an absent key.
        Dim catalog = document.Structure.Catalog.CatalogDictionary
        Dim value As IToken = Nothing

        ' A catalog Version name overrides the header version only when it parses as a positive
        ' number. For example, header "%PDF-1.4" with catalog /Version /1.7 yields 1.7, while a
        ' catalog value of 0 keeps 1.4.
        If TryGetResolvedToken(document, catalog, "Version", value) Then
            Dim nameToken = TryCast(value, NameToken)
            Dim version As Double
            If nameToken IsNot Nothing AndAlso
                Double.TryParse(nameToken.Data, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, version) AndAlso
                version > 0 Then
                result.EffectiveVersion = version
            End If
        End If

        If TryGetResolvedToken(document, catalog, "PageMode", value) Then
            Dim nameToken = TryCast(value, NameToken)
            If nameToken IsNot Nothing Then
                result.PageMode = nameToken.Data
            End If
        End If

        If TryGetResolvedToken(document, catalog, "Outlines", value) Then
            Dim outlines = TryCast(value, DictionaryToken)
            Dim first As IToken = Nothing
            ' The outline counts as bookmarks only when its First entry resolves to a dictionary.
            ' An empty Outlines dictionary leaves HasBookmarks False.
            If outlines IsNot Nothing AndAlso TryGetResolvedToken(document, outlines, "First", first) AndAlso TypeOf first Is DictionaryToken Then
                result.HasBookmarks = True
            End If
        End If

        result.HasDigitalSignatureEvidence = HasDigitalSignatureEvidence(document, catalog)
        ' An explicit null PageLayout counts as absent.
        result.HasExplicitPageLayout = TryGetResolvedToken(document, catalog, "PageLayout", value) AndAlso Not TypeOf value Is NullToken
        ' HasExplicitOpeningDestination is assigned only when OpenAction is present and resolves.
        ' Otherwise it keeps whatever value the result already held.
        If TryGetResolvedToken(document, catalog, "OpenAction", value) Then
            result.HasExplicitOpeningDestination = Not TypeOf value Is NullToken
        End If
    End Sub

    ''' <summary>
    ''' Returns True on the first evidence found. A Perms dictionary with a DocMDP or UR3 dictionary
    ''' wins before the form fields are examined.
    ''' </summary>
    Private Shared Function HasDigitalSignatureEvidence(document As PdfDocument, catalog As DictionaryToken) As Boolean
        Dim value As IToken = Nothing
        If TryGetResolvedToken(document, catalog, "Perms", value) Then
            Dim permissions = TryCast(value, DictionaryToken)
            Dim signatureReference As IToken = Nothing
            ' AndAlso binds tighter than OrElse, so this reads as "DocMDP is a dictionary, or UR3
            ' is a dictionary". signatureReference is simply overwritten by the second lookup.
            If permissions IsNot Nothing AndAlso
                (TryGetResolvedToken(document, permissions, "DocMDP", signatureReference) AndAlso TypeOf signatureReference Is DictionaryToken OrElse
                 TryGetResolvedToken(document, permissions, "UR3", signatureReference) AndAlso TypeOf signatureReference Is DictionaryToken) Then
                Return True
            End If
        End If

        Dim form As DictionaryToken = Nothing
        If TryGetResolvedToken(document, catalog, "AcroForm", value) Then
            form = TryCast(value, DictionaryToken)
        End If
        If form Is Nothing OrElse Not TryGetResolvedToken(document, form, "Fields", value) Then
            Return False
        End If
        Dim fields = TryCast(value, ArrayToken)
        If fields Is Nothing Then
            Return False
        End If

        ' The counter is passed ByRef and shared across every recursion level, so the cap applies
        ' to the whole field tree, not to each Kids array.
        Dim inspected = 0
        Return ContainsSignedField(document, fields, False, 0, inspected)
    End Function

    ''' <summary>
    ''' Depth-first search for a signature field whose V entry is a dictionary. A field without an
    ''' FT entry inherits its parent's signature type, while a field with any non-Sig FT clears it
    ''' for itself and its descendants.
    ''' </summary>
    Private Shared Function ContainsSignedField(document As PdfDocument, fields As ArrayToken,
                                                inheritedSignatureType As Boolean,
                                                depth As Integer,
                                                ByRef inspected As Integer) As Boolean
        ' Depths 0 through 31 are searched, giving 32 levels. Deeper Kids arrays are treated as
        ' containing no signature.
        If depth > 31 Then
            Return False
        End If
        Dim value As IToken = Nothing
        For Each fieldToken In fields.Data
            inspected += 1
            ' Once more than MaximumAttachments fields have been visited in total, the search
            ' returns False. The False unwinds every level, because each caller only returns early
            ' on True.
            If inspected > MaximumAttachments Then
                Return False
            End If

            Dim field = TryCast(ResolveToken(document, fieldToken), DictionaryToken)
            If field Is Nothing Then
                Continue For
            End If

            Dim signatureType = inheritedSignatureType
            If TryGetResolvedToken(document, field, "FT", value) Then
                Dim fieldType = TryCast(value, NameToken)
                signatureType = fieldType IsNot Nothing AndAlso String.Equals(fieldType.Data, "Sig", StringComparison.Ordinal)
            End If
            ' V must resolve to a dictionary. A Sig field with no value, or with a non-dictionary
            ' value, does not count as signed.
            If signatureType AndAlso TryGetResolvedToken(document, field, "V", value) AndAlso TypeOf value Is DictionaryToken Then
                Return True
            End If

            If TryGetResolvedToken(document, field, "Kids", value) Then
                Dim kids = TryCast(value, ArrayToken)
                ' signatureType is passed down so that kids without their own FT entry are judged
                ' by the nearest ancestor that has one.
                If kids IsNot Nothing AndAlso ContainsSignedField(document, kids, signatureType, depth + 1, inspected) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' PermissionFlags is left untouched for unencrypted files, and also when the encryption
    ''' dictionary or its P entry cannot be resolved as expected.
    ''' </summary>
    Private Shared Sub ReadPermissions(document As PdfDocument, result As EctdPdfInspection)
        If Not document.IsEncrypted Then
            Return
        End If
        Dim trailerEncryption = document.Structure.CrossReferenceTable.Trailer.EncryptionToken
        Dim encryption = ResolveToken(document, trailerEncryption)
        Dim dictionary = TryCast(encryption, DictionaryToken)
        If dictionary Is Nothing Then
            Return
        End If
        Dim value As IToken = Nothing
        If TryGetResolvedToken(document, dictionary, "P", value) Then
            Dim numeric = TryCast(value, NumericToken)
            If numeric IsNot Nothing Then
                ' The value is stored raw, including any sign bit; EctdPdfPermissionPolicy
                ' interprets the individual bits.
                result.PermissionFlags = numeric.Long
            End If
        End If
    End Sub

    Private Shared Sub ReadAttachments(document As PdfDocument, result As EctdPdfInspection, operationContext As DossierOperationContext)
        operationContext?.ThrowIfCancellationRequested()
        Dim attachments As IReadOnlyList(Of EmbeddedFile) = Nothing
        ' A document for which TryGetEmbeddedFiles fails is treated as having no attachments, with
        ' no boundary and no incomplete flag.
        If document.Advanced.TryGetEmbeddedFiles(attachments) AndAlso attachments IsNot Nothing Then
            ' An over-limit inventory stops before any name is recorded, so AttachmentNames stays
            ' empty rather than partially filled.
            If attachments.Count > MaximumAttachments Then
                SetInspectionBoundary(result, "PDF attachment inventory boundary reached.")
                Return
            End If
            result.HasAttachments = attachments.Count > 0
            For Each attachment In attachments
                operationContext?.ThrowIfCancellationRequested()
                ' The file specification is preferred. The Name is used when the specification is
                ' blank, and an empty string when both are missing, so the list keeps one entry
                ' per attachment.
                result.AttachmentNames.Add(If(Not String.IsNullOrWhiteSpace(attachment.FileSpecification), attachment.FileSpecification, If(attachment.Name, String.Empty)))
            Next
        End If
    End Sub

    Private Shared Sub ReadBookmarks(document As PdfDocument, result As EctdPdfInspection, operationContext As DossierOperationContext)
        operationContext?.ThrowIfCancellationRequested()
        Dim bookmarks As Bookmarks = Nothing
        Dim nodeCount = 0
        ' Every node GetNodes yields is counted toward the cap, not only the roots.
        If document.TryGetBookmarks(bookmarks) AndAlso bookmarks IsNot Nothing Then
            result.HasBookmarks = result.HasBookmarks OrElse bookmarks.Roots.Count > 0
            For Each node In bookmarks.GetNodes()
                operationContext?.ThrowIfCancellationRequested()
                nodeCount += 1
                If nodeCount > MaximumBookmarkNodes Then
                    SetInspectionBoundary(result, "PDF bookmark inventory boundary reached.")
                    Return
                End If
                ' External, embedded and internal bookmark nodes each become a link. A Return from
                ' TryAddLink means the link cap was hit and the boundary is already set.
                Dim externalBookmark = TryCast(node, ExternalBookmarkNode)
                If externalBookmark IsNot Nothing Then
                    If Not TryAddLink(result, CreateLink(EctdPdfLinkKind.ExternalDocument, externalBookmark.FileName, externalBookmark.Destination)) Then
                        Return
                    End If
                    Continue For
                End If
                Dim embeddedBookmark = TryCast(node, EmbeddedBookmarkNode)
                If embeddedBookmark IsNot Nothing Then
                    If Not TryAddLink(result, CreateLink(EctdPdfLinkKind.EmbeddedDocument, embeddedBookmark.FileSpecification, embeddedBookmark.Destination)) Then
                        Return
                    End If
                    Continue For
                End If
                Dim documentBookmark = TryCast(node, DocumentBookmarkNode)
                If documentBookmark IsNot Nothing Then
                    If Not TryAddLink(result, CreateLink(EctdPdfLinkKind.InternalDocument, String.Empty, documentBookmark.Destination)) Then
                        Return
                    End If
                    Continue For
                End If
                ' URI bookmarks are deliberately skipped without any flag. Any other unrecognised
                ' node type marks link evidence as incomplete but keeps iterating.
                If Not TypeOf node Is UriBookmarkNode Then
                    result.LinkEvidenceIncomplete = True
                End If
            Next
        End If
    End Sub

    Private Shared Sub ReadPages(document As PdfDocument, result As EctdPdfInspection, operationContext As DossierOperationContext)
        ' Both totals accumulate across all pages. For example, 5,000 pages of 401 operations each
        ' give 2,005,000 and exceed the operation cap on the last page.
        Dim totalOperations = 0L
        Dim totalAnnotations = 0L
        For Each page In document.GetPages()
            operationContext?.ThrowIfCancellationRequested()
            totalOperations += page.Operations.Count
            If totalOperations > MaximumPageOperations Then
                ' The boundary is set inline here with the same three fields that
                ' SetInspectionBoundary assigns.
                result.Opened = False
                result.InspectionBoundaryReached = True
                result.OpenFailureMessage = "PDF inspection operation boundary reached."
                Return
            End If

            Dim annotations As IEnumerable(Of Annotation) = page.GetAnnotations()
            If annotations Is Nothing Then
                Continue For
            End If
            For Each pageAnnotation In annotations
                operationContext?.ThrowIfCancellationRequested()
                totalAnnotations += 1
                If totalAnnotations > MaximumAnnotations Then
                    SetInspectionBoundary(result, "PDF annotation inventory boundary reached.")
                    Return
                End If
                ' Non-link annotations still count toward MaximumAnnotations, because the counter
                ' is incremented before this filter.
                If pageAnnotation.Type <> AnnotationType.Link Then
                    Continue For
                End If
                Dim linkAction = pageAnnotation.Action
                ' A link with a Dest entry but no action is not turned into a link record. It only
                ' marks evidence as incomplete. A link with neither is ignored.
                If linkAction Is Nothing Then
                    Dim destinationValue As IToken = Nothing
                    If pageAnnotation.AnnotationDictionary.Data.TryGetValue("Dest", destinationValue) Then
                        result.LinkEvidenceIncomplete = True
                    End If
                    Continue For
                End If
                Select Case linkAction.Type
                    ' Web links are not recorded in the link inventory.
                    Case ActionType.URI
                        Continue For
                    Case ActionType.GoTo
                        ' The action is cast to AbstractGoToAction, so any GoTo-typed action from
                        ' the library must derive from it.
                        If Not TryAddLink(result, CreateLink(EctdPdfLinkKind.InternalDocument, String.Empty, DirectCast(linkAction, AbstractGoToAction).Destination)) Then
                            Return
                        End If
                    Case ActionType.GoToR
                        Dim remoteAction = DirectCast(linkAction, GoToRAction)
                        If Not TryAddLink(result, CreateLink(EctdPdfLinkKind.ExternalDocument, remoteAction.Filename, remoteAction.Destination)) Then
                            Return
                        End If
                    Case ActionType.GoToE
                        Dim embeddedAction = DirectCast(linkAction, GoToEAction)
                        If Not TryAddLink(result, CreateLink(EctdPdfLinkKind.EmbeddedDocument, embeddedAction.FileSpecification, embeddedAction.Destination)) Then
                            Return
                        End If
                    Case ActionType.JavaScript
                        If Not TryAddLink(result, New EctdPdfLinkInspection With {.Kind = EctdPdfLinkKind.JavaScript}) Then
                            Return
                        End If
                    ' Action types without a dedicated branch are still recorded, as Unknown links
                    ' with no target or page, and they also set LinkEvidenceIncomplete.
                    Case Else
                        result.LinkEvidenceIncomplete = True
                        If Not TryAddLink(result, New EctdPdfLinkInspection With {.Kind = EctdPdfLinkKind.Unknown}) Then
                            Return
                        End If
                End Select
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns False once 100,000 links exist. The link that triggered the check is dropped, and
    ''' callers must stop iterating, since the boundary is already set.
    ''' </summary>
    Private Shared Function TryAddLink(result As EctdPdfInspection, link As EctdPdfLinkInspection) As Boolean
        If result.Links.Count >= MaximumLinks Then
            result.LinkEvidenceIncomplete = True
            SetInspectionBoundary(result, "PDF link inventory boundary reached.")
            Return False
        End If

        result.Links.Add(link)
        Return True
    End Function

    Private Shared Sub SetInspectionBoundary(result As EctdPdfInspection, message As String)
        result.Opened = False
        result.InspectionBoundaryReached = True
        result.OpenFailureMessage = message
    End Sub

    ''' <summary>
    ''' A null target becomes an empty string. Without a destination, PageNumber and DestinationType
    ''' keep their defaults.
    ''' </summary>
    Private Shared Function CreateLink(kind As EctdPdfLinkKind, target As String, destination As ExplicitDestination) As EctdPdfLinkInspection
        Dim link As New EctdPdfLinkInspection With {
            .Kind = kind,
            .Target = If(target, String.Empty)
        }
        If destination IsNot Nothing Then
            link.PageNumber = destination.PageNumber
            link.DestinationType = destination.Type
        End If
        Return link
    End Function

    ''' <summary>
    ''' Returns False when the dictionary is Nothing, the key is absent, or resolution fails. On
    ''' every False path, value is left as Nothing.
    ''' </summary>
    Private Shared Function TryGetResolvedToken(document As PdfDocument, dictionary As DictionaryToken, key As String, ByRef value As IToken) As Boolean
        value = Nothing
        If dictionary Is Nothing OrElse Not dictionary.Data.TryGetValue(key, value) Then
            Return False
        End If
        value = ResolveToken(document, value)
        Return value IsNot Nothing
    End Function

    ''' <summary>
    ''' Follows chains of indirect references until a direct token appears. A reference seen twice,
    ''' a missing object or more than 32 hops all yield Nothing, so callers treat such tokens as
    ''' absent.
    ''' </summary>
    Private Shared Function ResolveToken(document As PdfDocument, token As IToken) As IToken
        Dim current = token
        Dim references As New HashSet(Of String)(StringComparer.Ordinal)
        For depth = 0 To 31
            Dim reference = TryCast(current, IndirectReferenceToken)
            If reference Is Nothing Then
                Return current
            End If
            ' References are compared by their string form, which must be stable for the same
            ' object number and generation for cycle detection to work.
            Dim referenceKey = reference.Data.ToString()
            If Not references.Add(referenceKey) Then
                Return Nothing
            End If
            current = document.Structure.GetObject(reference.Data)?.Data
            If current Is Nothing Then
                Return Nothing
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans at most the first 8192 bytes of the raw file, so a Linearized marker placed later is
    ''' not detected.
    ''' </summary>
    Private Shared Function ContainsLinearizedHeader(pathValue As String) As Boolean
        Try
            Using stream As New IO.FileStream(pathValue, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim length = CInt(Math.Min(8192L, stream.Length))
                ' VB array bounds are inclusive, so this allocates exactly length bytes. For a
                ' zero-length file it allocates one unused byte before returning False.
                Dim buffer = New Byte(Math.Max(0, length - 1)) {}
                If length = 0 Then
                    Return False
                End If
                ' A short read raises EndOfStreamException. That exception is an IOException, so
                ' the filter below turns it into False.
                ReadExactly(stream, buffer, length)
                Return ContainsAsciiNameToken(buffer, length, "Linearized")
            End Using
        Catch ex As Exception When IsIoException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the first eight bytes as "%PDF-" plus three version characters. For example,
    ''' "%PDF-1.7" yields 1.7. A file shorter than eight bytes, a different prefix or unparsable
    ''' digits yields Nothing.
    ''' </summary>
    Private Shared Function ReadHeaderVersion(pathValue As String) As Double?
        Try
            Using stream As New IO.FileStream(pathValue, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                If stream.Length < 8 Then
                    Return Nothing
                End If
                Dim buffer(7) As Byte
                ReadExactly(stream, buffer, buffer.Length)
                If Not Text.Encoding.ASCII.GetString(buffer, 0, 5).Equals("%PDF-", StringComparison.Ordinal) Then
                    Return Nothing
                End If
                Dim version As Double
                If Double.TryParse(Text.Encoding.ASCII.GetString(buffer, 5, 3), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, version) Then
                    Return version
                End If
            End Using
        Catch ex As Exception When IsIoException(ex)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Stream.Read may return fewer bytes than requested, so it is called repeatedly until count
    ''' bytes arrive. A zero-byte read means the stream ended early and raises an exception.
    ''' </summary>
    Private Shared Sub ReadExactly(input As IO.Stream, buffer() As Byte, count As Integer)
        Dim read = 0
        While read < count
            Dim current = input.Read(buffer, read, count - read)
            If current = 0 Then
                Throw New IO.EndOfStreamException()
            End If
            read += current
        End While
    End Sub

    ''' <summary>
    ''' Matches "/" plus the name only as a whole PDF name. The following byte must be an
    ''' IsPdfDelimiter value, or the match must end exactly at count, so a longer name with the same
    ''' prefix is rejected.
    ''' </summary>
    Private Shared Function ContainsAsciiNameToken(buffer() As Byte, count As Integer, name As String) As Boolean
        Dim expected = Text.Encoding.ASCII.GetBytes("/" & name)
        ' The loop covers each start position where the full pattern fits within count. When count
        ' is shorter than the pattern, the range is empty and the result is False.
        For start = 0 To count - expected.Length
            Dim matched = True
            For offset = 0 To expected.Length - 1
                If buffer(start + offset) <> expected(offset) Then
                    matched = False
                    Exit For
                End If
            Next
            If matched Then
                Dim nextIndex = start + expected.Length
                If nextIndex >= count OrElse IsPdfDelimiter(buffer(nextIndex)) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only the listed byte values end a name for ContainsAsciiNameToken. Every other byte
    ''' continues the name.
    ''' </summary>
    Private Shared Function IsPdfDelimiter(value As Byte) As Boolean
        Select Case value
            Case 0, 9, 10, 12, 13, 32, 40, 41, 60, 62, 91, 93, 123, 125, 47, 37
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The exception is matched by type name rather than by type. The walk checks at most eight
    ''' levels of the InnerException chain.
    ''' </summary>
    Private Shared Function IsOpenCredentialException(ex As Exception) As Boolean
        Dim current = ex
        For i = 0 To 7
            If current Is Nothing Then
                Return False
            End If
            If String.Equals(current.GetType().Name, "PdfDocumentEncryptedException", StringComparison.Ordinal) Then
                Return True
            End If
            current = current.InnerException
        Next
        Return False
    End Function

    ''' <summary>
    ''' The same eight-level walk as the credential check. The named format exception,
    ''' truncated-stream errors and invalid-data errors all count as a definite format failure.
    ''' </summary>
    Private Shared Function IsDefiniteFormatException(ex As Exception) As Boolean
        Dim current = ex
        For i = 0 To 7
            If current Is Nothing Then
                Return False
            End If
            If String.Equals(current.GetType().Name, "PdfDocumentFormatException", StringComparison.Ordinal) OrElse
               TypeOf current Is IO.EndOfStreamException OrElse
               TypeOf current Is IO.InvalidDataException Then
                Return True
            End If
            current = current.InnerException
        Next
        Return False
    End Function

    ''' <summary>
    ''' Covers file-open failures for the header probes. ArgumentException and NotSupportedException
    ''' arise from malformed path strings.
    ''' </summary>
    Private Shared Function IsIoException(ex As Exception) As Boolean
        Return TypeOf ex Is IO.IOException OrElse
               TypeOf ex Is UnauthorizedAccessException OrElse
               TypeOf ex Is ArgumentException OrElse
               TypeOf ex Is NotSupportedException
    End Function

    ''' <summary>
    ''' Only the exception type name is returned, so exception message text never reaches the
    ''' result.
    ''' </summary>
    Private Shared Function SafeFailureMessage(ex As Exception) As String
        If ex Is Nothing Then
            Return "PDF inspection failed."
        End If
        Dim typeName = ex.GetType().Name
        If String.IsNullOrWhiteSpace(typeName) Then
            typeName = "PDF inspection failure"
        End If
        Return typeName
    End Function
End Class

''' <summary>
''' Evaluates encryption P flags against a fixed list of required 1-based bit numbers. Form
''' documents use a shorter list than general documents.
''' </summary>
Friend NotInheritable Class EctdPdfPermissionPolicy
    Private Shared ReadOnly GeneralRequiredBits() As Integer = {3, 4, 5, 6, 9, 10, 11, 12}
    Private Shared ReadOnly FormRequiredBits() As Integer = {3, 5, 9, 10, 12}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True only when every listed bit is set. For example, flags -4 sets every bit from 3 upward
    ''' and passes both lists, while flags 0 fails both.
    ''' </summary>
    Public Shared Function RestrictionsAllowed(flags As Long, formPolicy As Boolean) As Boolean
        Return (If(formPolicy, FormRequiredBits, GeneralRequiredBits)).All(Function(bitNumber) PermissionAllowed(flags, bitNumber))
    End Function

    ''' <summary>
    ''' A general-policy document with signature evidence is never a violation. In every other case,
    ''' a violation is exactly "not RestrictionsAllowed".
    ''' </summary>
    Public Shared Function RestrictionViolation(flags As Long, formPolicy As Boolean, hasDigitalSignatureEvidence As Boolean) As Boolean
        Return Not (Not formPolicy AndAlso hasDigitalSignatureEvidence) AndAlso Not RestrictionsAllowed(flags, formPolicy)
    End Function

    Private Shared Function PermissionAllowed(flags As Long, bitNumber As Integer) As Boolean
        ' Bit numbers are 1-based, so bit 3 becomes mask 4 and bit 12 becomes mask 2048.
        Dim mask As Long = 1L << (bitNumber - 1)
        Return (flags And mask) <> 0
    End Function
End Class
End Namespace
