' Resolves sequence-relative paths against a stored root and keeps them inside it. It also turns
' file-system and path errors into an empty string or False rather than a thrown exception, orders
' stored sequences, builds finding codes, and defines the immutable records that carry parsed
' backbone XML facts, physical inventory and PDF facts. ResolveStoredPath and IsSafePath both
' depend on IsWithinRoot for containment, and both swallow only the exception types
' IsAccessException accepts, so any other exception still propagates. The record constructors
' materialize every incoming sequence with ToList and mostly replace null strings with empty
' strings, so consumers can test Length or Count without null checks.
Imports System.Collections.Concurrent
Imports System.Collections.Immutable
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Ectd.Validation
    Partial Friend NotInheritable Class EctdEuVc82BackboneValidator
        ''' <summary>
        ''' Returns the absolute path for a relative path under root, or an empty string as the
        ''' failure signal. A blank root, a blank relative path and an already rooted path are all
        ''' refused. For example, root "C:\store" with "m1/eu/cover.pdf" gives
        ''' "C:\store\m1\eu\cover.pdf", while "m1/../x" is rejected by the segment test before any
        ''' file-system call.
        ''' </summary>
        Private Shared Function ResolveStoredPath(
            root As String,
            relativePath As String,
            allowRoot As Boolean) As String
            If String.IsNullOrWhiteSpace(root) OrElse
               String.IsNullOrWhiteSpace(relativePath) OrElse
               Path.IsPathRooted(relativePath) Then
                Return String.Empty
            End If

            ' Both separator styles are folded to "/" so that the single Split below sees every
            ' segment, whichever separator the stored value used.
            Dim normalized = relativePath.Replace("\"c, "/"c)
            ' Only the exact text "." selects the root. "./" splits into "." and an empty part and
            ' is rejected below.
            If allowRoot AndAlso normalized = "." Then Return root
            Dim parts = normalized.Split("/"c)
            ' An empty part rejects leading, trailing or doubled slashes such as "a//b" or "a/". A
            ' "." or ".." part rejects self and parent hops, so traversal is refused lexically
            ' before GetFullPath could collapse it.
            If parts.Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then Return String.Empty
            Try
                ' GetFullPath gives a second, resolved containment check. allowEqual is False, so
                ' a path that resolves to the root itself is refused here; only the exact "."
                ' branch above can return root.
                Dim candidate = Path.GetFullPath(Path.Combine(root, normalized.Replace("/"c,
                        Path.DirectorySeparatorChar)))
                ' Any exception accepted by IsAccessException falls through to the empty-string
                ' return, and any other exception escapes to the caller.
                If IsWithinRoot(root, candidate, False) Then Return candidate
            Catch ex As Exception When IsAccessException(ex)
            End Try
            Return String.Empty
        End Function

        ''' <summary>
        ''' Combines lexical containment with the reparse-point check. Containment runs first, so
        ''' the reparse check is reached only for paths already inside storedRoot.
        ''' </summary>
        Private Shared Function IsSafePath(
            storedRoot As String,
            pathValue As String,
            Optional allowEqual As Boolean = False) As Boolean
            Try
                If Not IsWithinRoot(storedRoot, pathValue, allowEqual) Then Return False
                ' Reaching Return True needs this call to finish without an exception. One that
                ' IsAccessException accepts, including EctdSequencePackageException, becomes
                ' False.
                EctdSequencePackageService.EnsureNoReparsePoints(storedRoot, pathValue)
                Return True
            Catch ex As Exception When IsAccessException(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Decides containment from the relative path between the two fully resolved paths, not
        ''' from a string prefix. So "C:\store2\x" is not treated as inside "C:\store".
        ''' </summary>
        Private Shared Function IsWithinRoot(root As String,
                                             candidate As String,
                                             allowEqual As Boolean) As Boolean
            ' The root's trailing separator is trimmed, so "C:\store\" and "C:\store" give the
            ' same relative results.
            Dim relative = Path.GetRelativePath(Path.TrimEndingDirectorySeparator(Path.GetFullPath(root)),
                                                Path.GetFullPath(candidate))
            ' "." means the candidate is the root itself. That counts as inside only when the
            ' caller allows it.
            If relative = "." Then Return allowEqual
            ' For root "C:\store": "C:\store\m1" gives "m1" and passes, and "C:\other" gives
            ' "..\other" and fails. A different drive returns a rooted path, which also fails. A
            ' child literally named "..data" passes, because only ".." followed by a separator
            ' means leaving the root.
            Return relative <> ".." AndAlso
                   Not relative.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) AndAlso
                   Not Path.IsPathRooted(relative)
        End Function

        ''' <summary>
        ''' Serves as the exception filter for path resolution. Invalid characters, unsupported
        ''' formats, over-long paths, denied access, general I/O errors and package errors count as
        ''' "not usable". Anything else, such as a NullReferenceException, is left to propagate.
        ''' </summary>
        Private Shared Function IsAccessException(ex As Exception) As Boolean
            Return TypeOf ex Is IOException OrElse
                   TypeOf ex Is UnauthorizedAccessException OrElse
                   TypeOf ex Is Security.SecurityException OrElse
                   TypeOf ex Is ArgumentException OrElse
                   TypeOf ex Is NotSupportedException OrElse
                   TypeOf ex Is PathTooLongException OrElse
                   TypeOf ex Is EctdSequencePackageException
        End Function

        ''' <summary>
        ''' A null Sequences list is treated as empty and null entries are dropped. The ordering is
        ''' ordinal text, not numeric: "10" sorts before "9", so numeric order holds only for
        ''' fixed-width values like "0009" before "0010". ThenBy keeps the order deterministic when
        ''' two sequences share a number.
        ''' </summary>
        Private Shared Function OrderedSequences(snapshot As EctdProjectSnapshot) As IEnumerable(Of EctdStoredSequence)
            Return If(snapshot.Sequences, New List(Of EctdStoredSequence)()) _
                .Where(Function(item) item IsNot Nothing) _
                .OrderBy(Function(item) item.SequenceNumber, StringComparer.Ordinal) _
                .ThenBy(Function(item) item.SourceRootRelativePath, StringComparer.Ordinal)
        End Function

        ''' <summary>
        ''' Prefixes expectedPath with the sequence's source root, using forward slashes and no
        ''' trailing slash. For example, root "seq\0003\" becomes "seq/0003", giving
        ''' "seq/0003/m1/eu/x.xml". A null or empty root, ".", or "./" after trimming returns
        ''' expectedPath unchanged.
        ''' </summary>
        Private Shared Function RelativePath(sequence As EctdStoredSequence,
                                             expectedPath As String) As String
            Dim root = If(sequence.SourceRootRelativePath, String.Empty) _
                .Replace("\"c, "/"c).TrimEnd("/"c)
            Return If(root.Length = 0 OrElse root = ".", expectedPath, root & "/" & expectedPath)
        End Function

        ''' <summary>
        ''' Severity defaults to Error. A Nothing sequence yields an empty sequence number rather
        ''' than an exception.
        ''' </summary>
        Private Shared Function CreateFinding(criterionId As String,
                                              suffix As String,
                                              message As String,
                                              sequence As EctdStoredSequence,
                                              relativePath As String,
                                              Optional severity As EctdValidationSeverity =
                                                  EctdValidationSeverity.Error) _
                                                  As EctdEuVc82AssetFinding
            Return New EctdEuVc82AssetFinding(severity, CodeFor(criterionId, suffix), message,
                                              If(sequence?.SequenceNumber, String.Empty),
                                              relativePath, Nothing)
        End Function

        ''' <summary>
        ''' Dots in the criterion id become underscores. For example, "14.2" with suffix "MISSING"
        ''' gives "EU_VC82_14_2_MISSING". A Nothing criterionId throws a NullReferenceException.
        ''' </summary>
        Private Shared Function CodeFor(criterionId As String, suffix As String) As String
            Return "EU_VC82_" & criterionId.Replace(".", "_") & "_" & suffix
        End Function

        ''' <summary>
        ''' Holds the result of inspecting one backbone XML document. Each enumerable argument is
        ''' materialized once with ToList, so later reads never re-run a deferred query, and a
        ''' Nothing enumerable throws. Only DtdSystemId is null-coalesced; ExpectedPath is stored
        ''' exactly as given.
        ''' </summary>
        Private NotInheritable Class XmlInspection
            Public Sub New(
                expectedPath As String,
                prologAvailable As Boolean,
                dtdSystemId As String,
                stylesheetHrefs As IEnumerable(Of String),
                envelopeIdentifiers As IEnumerable(Of IReadOnlyList(Of String)),
                envelopeSequenceValues As IEnumerable(Of IReadOnlyList(Of String)),
                envelopes As IEnumerable(Of RawEnvelope),
                leaves As IEnumerable(Of RawLeaf),
                emptyLowestHeadingPaths As IEnumerable(Of String),
                emptyNodeExtensionTitlePaths As IEnumerable(Of String),
                ichAttributeBoundaryViolations As IEnumerable(Of RawAttributeViolation))
                Me.ExpectedPath = expectedPath
                Me.PrologAvailable = prologAvailable
                Me.DtdSystemId = If(dtdSystemId, String.Empty)
                Me.StylesheetHrefs = stylesheetHrefs.ToList()
                Me.EnvelopeIdentifiers = envelopeIdentifiers.ToList()
                Me.EnvelopeSequenceValues = envelopeSequenceValues.ToList()
                Me.Envelopes = envelopes.ToList()
                Me.Leaves = leaves.ToList()
                Me.EmptyLowestHeadingPaths = emptyLowestHeadingPaths.ToList()
                Me.EmptyNodeExtensionTitlePaths = emptyNodeExtensionTitlePaths.ToList()
                Me.IchAttributeBoundaryViolations = ichAttributeBoundaryViolations.ToList()
            End Sub

            Public ReadOnly Property ExpectedPath As String
            Public ReadOnly Property PrologAvailable As Boolean
            Public ReadOnly Property DtdSystemId As String
            Public ReadOnly Property StylesheetHrefs As IReadOnlyList(Of String)
            Public ReadOnly Property EnvelopeIdentifiers As IReadOnlyList(Of IReadOnlyList(Of String))
            Public ReadOnly Property EnvelopeSequenceValues As IReadOnlyList(Of IReadOnlyList(Of String))
            Public ReadOnly Property Envelopes As IReadOnlyList(Of RawEnvelope)
            Public ReadOnly Property Leaves As IReadOnlyList(Of RawLeaf)
            Public ReadOnly Property EmptyLowestHeadingPaths As IReadOnlyList(Of String)
            Public ReadOnly Property EmptyNodeExtensionTitlePaths As IReadOnlyList(Of String)
            Public ReadOnly Property IchAttributeBoundaryViolations As IReadOnlyList(Of RawAttributeViolation)
        End Class

        ''' <summary>
        ''' Holds raw envelope values. Every multi-valued field is kept as a list, so a check can
        ''' tell zero, one or several occurrences apart. Country is the only field coalesced from
        ''' Nothing to an empty string.
        ''' </summary>
        Private NotInheritable Class RawEnvelope
            Public Sub New(country As String,
                           submissionTypes As IEnumerable(Of String),
                           submissionModes As IEnumerable(Of String),
                           submissionNumbers As IEnumerable(Of String),
                           procedureTrackingNumbers As IEnumerable(Of String),
                           submissionUnitTypes As IEnumerable(Of String),
                           procedureTypes As IEnumerable(Of String),
                           innValues As IEnumerable(Of String),
                           relatedSequences As IEnumerable(Of String))
                Me.Country = If(country, String.Empty)
                Me.SubmissionTypes = submissionTypes.ToList()
                Me.SubmissionModes = submissionModes.ToList()
                Me.SubmissionNumbers = submissionNumbers.ToList()
                Me.ProcedureTrackingNumbers = procedureTrackingNumbers.ToList()
                Me.SubmissionUnitTypes = submissionUnitTypes.ToList()
                Me.ProcedureTypes = procedureTypes.ToList()
                Me.InnValues = innValues.ToList()
                Me.RelatedSequences = relatedSequences.ToList()
            End Sub

            Public ReadOnly Property Country As String
            Public ReadOnly Property SubmissionTypes As IReadOnlyList(Of String)
            Public ReadOnly Property SubmissionModes As IReadOnlyList(Of String)
            Public ReadOnly Property SubmissionNumbers As IReadOnlyList(Of String)
            Public ReadOnly Property ProcedureTrackingNumbers As IReadOnlyList(Of String)
            Public ReadOnly Property SubmissionUnitTypes As IReadOnlyList(Of String)
            Public ReadOnly Property ProcedureTypes As IReadOnlyList(Of String)
            Public ReadOnly Property InnValues As IReadOnlyList(Of String)
            Public ReadOnly Property RelatedSequences As IReadOnlyList(Of String)
        End Class

        ''' <summary>
        ''' Holds one backbone leaf. Every string argument is coalesced to an empty string, so
        ''' checks can compare or test Length directly. HrefAttributeCount and DirectTitleCount stay
        ''' raw integers, so a check can tell a missing attribute or title (0) from a duplicated one
        ''' (2 or more).
        ''' </summary>
        Private NotInheritable Class RawLeaf
            Public Sub New(sequenceNumber As String,
                           virtualXmlPath As String,
                           expectedPath As String,
                           sourcePath As String,
                           elementPath As String,
                           leafId As String,
                           operation As String,
                           modifiedFile As String,
                           hrefAttributeCount As Integer,
                           hasCanonicalXlinkHref As Boolean,
                           href As String,
                           checksum As String,
                           checksumType As String,
                           directTitleCount As Integer,
                           title As String,
                           countryScopeCode As String,
                           countryScopedSectionName As String,
                           isWithinNodeExtension As Boolean,
                           isWithinModule32A As Boolean,
                           isWithinM1AdditionalData As Boolean,
                           sectionKey As String,
                           baseCtdSectionKey As String)
                Me.SequenceNumber = If(sequenceNumber, String.Empty)
                Me.VirtualXmlPath = If(virtualXmlPath, String.Empty)
                Me.ExpectedPath = If(expectedPath, String.Empty)
                Me.SourcePath = If(sourcePath, String.Empty)
                Me.ElementPath = If(elementPath, String.Empty)
                Me.LeafId = If(leafId, String.Empty)
                Me.Operation = If(operation, String.Empty)
                Me.ModifiedFile = If(modifiedFile, String.Empty)
                Me.HrefAttributeCount = hrefAttributeCount
                Me.HasCanonicalXlinkHref = hasCanonicalXlinkHref
                Me.Href = If(href, String.Empty)
                Me.Checksum = If(checksum, String.Empty)
                Me.ChecksumType = If(checksumType, String.Empty)
                Me.DirectTitleCount = directTitleCount
                Me.Title = If(title, String.Empty)
                Me.CountryScopeCode = If(countryScopeCode, String.Empty)
                Me.CountryScopedSectionName = If(countryScopedSectionName, String.Empty)
                Me.IsWithinNodeExtension = isWithinNodeExtension
                Me.IsWithinModule32A = isWithinModule32A
                Me.IsWithinM1AdditionalData = isWithinM1AdditionalData
                Me.SectionKey = If(sectionKey, String.Empty)
                Me.BaseCtdSectionKey = If(baseCtdSectionKey, String.Empty)
            End Sub

            Public ReadOnly Property SequenceNumber As String
            Public ReadOnly Property VirtualXmlPath As String
            Public ReadOnly Property ExpectedPath As String
            Public ReadOnly Property SourcePath As String
            Public ReadOnly Property ElementPath As String
            Public ReadOnly Property LeafId As String
            Public ReadOnly Property Operation As String
            Public ReadOnly Property ModifiedFile As String
            Public ReadOnly Property HrefAttributeCount As Integer
            Public ReadOnly Property HasCanonicalXlinkHref As Boolean
            Public ReadOnly Property Href As String
            Public ReadOnly Property Checksum As String
            Public ReadOnly Property ChecksumType As String
            Public ReadOnly Property DirectTitleCount As Integer
            Public ReadOnly Property Title As String
            Public ReadOnly Property CountryScopeCode As String
            Public ReadOnly Property CountryScopedSectionName As String

            ''' <summary>
            ''' Recomputed on each read. An empty code is never country-specific, and neither is a
            ''' code found in the shared NonCountryScopeValues collection, whose comparer decides
            ''' how case is matched.
            ''' </summary>
            Public ReadOnly Property IsCountrySpecific As Boolean
                Get
                    Return CountryScopeCode.Length > 0 AndAlso
                           Not NonCountryScopeValues.Contains(CountryScopeCode)
                End Get
            End Property

            Public ReadOnly Property IsWithinNodeExtension As Boolean
            Public ReadOnly Property IsWithinModule32A As Boolean
            Public ReadOnly Property IsWithinM1AdditionalData As Boolean
            Public ReadOnly Property SectionKey As String
            Public ReadOnly Property BaseCtdSectionKey As String
        End Class

        ''' <summary>
        ''' Records an attribute on an element, identified by its path and the attribute's name.
        ''' Both values are coalesced to empty strings.
        ''' </summary>
        Private NotInheritable Class RawAttributeViolation
            Public Sub New(elementPath As String, attributeName As String)
                Me.ElementPath = If(elementPath, String.Empty)
                Me.AttributeName = If(attributeName, String.Empty)
            End Sub

            Public ReadOnly Property ElementPath As String
            Public ReadOnly Property AttributeName As String
        End Class

        ''' <summary>
        ''' The Sequences list is created once per instance, and only its reference is read-only, so
        ''' callers fill it with Add. Incomplete is a settable flag alongside it.
        ''' </summary>
        Private NotInheritable Class PhysicalInventoryResult
            Public ReadOnly Property Sequences As New List(Of PhysicalSequenceInventory)()
            Public Property Incomplete As Boolean
        End Class

        ''' <summary>
        ''' The constructor values are stored without null coalescing. Files and Directories start
        ''' empty and are filled by the caller. FileIdentities ignores case in its keys, so "A.pdf"
        ''' and "a.pdf" share one entry: Add throws on the second, while the indexer overwrites it.
        ''' </summary>
        Private NotInheritable Class PhysicalSequenceInventory
            Public Sub New(sequenceNumber As String,
                           fullPath As String,
                           relativeRoot As String)
                Me.SequenceNumber = sequenceNumber
                Me.FullPath = fullPath
                Me.RelativeRoot = relativeRoot
            End Sub

            Public ReadOnly Property SequenceNumber As String
            Public ReadOnly Property FullPath As String
            Public ReadOnly Property RelativeRoot As String
            Public ReadOnly Property Files As New List(Of String)()
            Public ReadOnly Property Directories As New List(Of String)()

            Public ReadOnly Property FileIdentities As New Dictionary(Of String, FileIdentity)(
                StringComparer.OrdinalIgnoreCase)
        End Class

        ''' <summary>
        ''' Pairs a file's byte length with its last-write time in UTC ticks. There is no Equals
        ''' override, so two identities must be compared property by property.
        ''' </summary>
        Private NotInheritable Class FileIdentity
            Public Sub New(length As Long, lastWriteUtcTicks As Long)
                Me.Length = length
                Me.LastWriteUtcTicks = lastWriteUtcTicks
            End Sub

            Public ReadOnly Property Length As Long
            Public ReadOnly Property LastWriteUtcTicks As Long
        End Class

        ''' <summary>
        ''' Inspection is never Nothing, because a missing inspection is replaced by a fresh
        ''' EctdPdfInspection; Sequence may still be Nothing. Inside this class, an unqualified Path
        ''' refers to the property, not System.IO.Path.
        ''' </summary>
        Private NotInheritable Class PdfDocumentFact
            Public Sub New(sequence As EctdStoredSequence,
                           pathValue As String,
                           relativePathValue As String,
                           inspection As EctdPdfInspection)
                Me.Sequence = sequence
                Me.Path = If(pathValue, String.Empty)
                Me.RelativePath = If(relativePathValue, String.Empty)
                Me.Inspection = If(inspection, New EctdPdfInspection())
            End Sub

            Public ReadOnly Property Sequence As EctdStoredSequence
            Public ReadOnly Property Path As String
            Public ReadOnly Property RelativePath As String
            Public ReadOnly Property Inspection As EctdPdfInspection
        End Class

        ''' <summary>
        ''' Links a directory path to the inventory of the sequence it belongs to, so an entry in a
        ''' flat directory list can be traced back to that sequence.
        ''' </summary>
        Private NotInheritable Class InventoryDirectory
            Public Sub New(pathValue As String,
                           sequence As PhysicalSequenceInventory)
                Me.PathValue = pathValue
                Me.Sequence = sequence
            End Sub

            Public ReadOnly Property PathValue As String
            Public ReadOnly Property Sequence As PhysicalSequenceInventory
        End Class

    End Class
End Namespace
