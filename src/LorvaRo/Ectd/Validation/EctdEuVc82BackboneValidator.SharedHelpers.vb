' Shared helpers for the EU backbone validator. They recognise certain PDF forms from document
' metadata, check relative hrefs and split them into parts, map file paths to sequence-relative
' forward-slash paths, and read the regional and content backbones through XML inspection. They
' also resolve modified-file references to earlier leaves and fold flags into outcomes. Leaves
' flow from ContentInspections through ContentLeaves and LoadAllContentLeaves into
' BuildLeafIdentityIndex, which TryResolveModifiedLeaf then queries using keys built the same way
' by TryNormalizeModifiedIdentity. Loaders only ever set the shared ByRef incomplete flag to True,
' never back to False, so one variable can gather failures across many calls before an outcome
' helper reads it.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Ectd.Validation
    Partial Friend NotInheritable Class EctdEuVc82BackboneValidator

        ''' <summary>
        ''' Needs both conditions: the producer or creator must contain the generator marker, and
        ''' the author must contain the agency name, all compared case-insensitively. IndexOf is
        ''' called directly on each metadata string, so all three must be non-null.
        ''' </summary>
        Private Shared Function IsPlmPortalEaf(inspection As EctdPdfInspection) As Boolean
            Return (inspection.Producer.IndexOf("PDF generator", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                    inspection.Creator.IndexOf("PDF generator", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso
                   inspection.Author.IndexOf("European Medicines Agency", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Unlike the check above, a single match in any one of the three metadata fields is
        ''' enough.
        ''' </summary>
        Private Shared Function IsInteractiveEaf(inspection As EctdPdfInspection) As Boolean
            Return inspection.Producer.IndexOf("Designer 6.5", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   inspection.Creator.IndexOf("Designer 6.5", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   inspection.Author.IndexOf("Designer 6.5", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Shared Function IsAbsolutePdfTarget(target As String) As Boolean
            If String.IsNullOrWhiteSpace(target) Then Return False
            If target.StartsWith("/", StringComparison.Ordinal) OrElse
               target.StartsWith("\", StringComparison.Ordinal) OrElse
               Regex.IsMatch(target, "^[A-Za-z]:", RegexOptions.CultureInvariant) Then
                Return True
            End If

            Dim uri As Uri = Nothing
            Return Uri.TryCreate(target, UriKind.Absolute, uri)
        End Function


        ''' <summary>
        ''' Splits a relative href into its file name and country folder. The country folder is the
        ''' second-to-last segment, or the third-to-last for the "m1-3-1-spc-label-pl" section.
        ''' Example: "a/de/x.pdf" in another section gives country "de" and file "x.pdf", and
        ''' "a/de/en/x.pdf" in that section also gives "de". On any failure both outputs stay empty.
        ''' </summary>
        Private Shared Function TryGetCountryScopedHrefParts(href As String,
                                                             sectionName As String,
                                                             ByRef fileName As String,
                                                             ByRef countryFolder As String) As Boolean
            fileName = String.Empty
            countryFolder = String.Empty
            ' Rejects anything over 4096 characters, anything with leading or trailing whitespace,
            ' and anything containing a backslash, query or fragment character, before any
            ' parsing.
            If String.IsNullOrEmpty(href) OrElse href.Length > 4096 OrElse
               Not String.Equals(href, href.Trim(), StringComparison.Ordinal) OrElse
               href.Contains("\"c) OrElse href.Contains("?"c) OrElse href.Contains("#"c) Then Return False

            Dim uri As Uri = Nothing
            ' A relative-kind parse fails for absolute URI strings, so scheme-qualified hrefs are
            ' refused here.
            If Not Uri.TryCreate(href, UriKind.Relative, uri) Then Return False

            Dim parts = href.Split("/"c)
            ' Unlike IsValidEctdHref, dot segments are refused outright here, so the segment
            ' counts below always match real folder levels.
            If parts.Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then Return False

            ' With too few segments the index goes negative. For example, "x.pdf" gives 1 - 2 =
            ' -1, so the next line returns False.
            Dim countryIndex = parts.Length - If(sectionName = "m1-3-1-spc-label-pl", 3, 2)
            If countryIndex < 0 OrElse countryIndex >= parts.Length - 1 Then Return False

            fileName = parts(parts.Length - 1)
            countryFolder = parts(countryIndex)
            Return fileName.Length > 0 AndAlso countryFolder.Length > 0
        End Function

        ''' <summary>
        ''' Turns an absolute path under the sequence's stored root into a forward-slash path
        ''' relative to that root. For example, root "/data/s1" and path "/data/s1/m1/a.pdf" give
        ''' "m1/a.pdf". It returns False, with an empty output, when the root is unknown, the path
        ''' lies outside it, or the path is the root itself.
        ''' </summary>
        Private Shared Function TrySequenceRelativePath(session As ValidationSession,
                                                        sequence As EctdStoredSequence,
                                                        pathValue As String,
                                                        ByRef relativePathValue As String) As Boolean
            relativePathValue = String.Empty
            Dim sequenceRoot = session.SequenceRoot(sequence)
            If sequenceRoot.Length = 0 OrElse Not IsWithinSequenceRoot(sequenceRoot, pathValue) Then Return False

            Try
                Dim relativePath = Path.GetRelativePath(sequenceRoot, pathValue)
                ' This second check runs after the containment test. It refuses a result that is
                ' the root itself ("."), is still rooted (as with a different drive), or climbs
                ' out through a parent segment.
                If relativePath = "." OrElse Path.IsPathRooted(relativePath) OrElse relativePath = ".." OrElse
                   relativePath.StartsWith(".." & Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
                    Return False
                End If
                ' GetRelativePath uses the platform separator, so it is normalised here to match
                ' the forward-slash paths used elsewhere.
                relativePathValue = relativePath.Replace("\"c, "/"c)
                Return True
            Catch ex As Exception When IsAccessException(ex)
                Return False
            End Try
        End Function


        ''' <summary>
        ''' With allowEqual set to False, the root directory itself does not count as inside. Blank
        ''' input on either side is refused before IsWithinRoot runs.
        ''' </summary>
        Private Shared Function IsWithinSequenceRoot(sequenceRoot As String,
                                                     pathValue As String) As Boolean
            If String.IsNullOrWhiteSpace(sequenceRoot) OrElse String.IsNullOrWhiteSpace(pathValue) Then Return False

            Try
                Return IsWithinRoot(sequenceRoot, pathValue, allowEqual:=False)
            Catch ex As Exception When IsAccessException(ex)
                Return False
            End Try
        End Function


        ''' <summary>
        ''' True only when the text before the first "/" is m1 to m5, in any letter case. "m3/x.pdf"
        ''' passes, while "m3" (no separator), "/m3/x.pdf" (separator at 0) and "util/x.pdf" do not.
        ''' </summary>
        Private Shared Function IsModulePayloadPath(relativePathValue As String) As Boolean
            If String.IsNullOrWhiteSpace(relativePathValue) Then Return False
            Dim separator = relativePathValue.IndexOf("/"c)
            If separator <= 0 Then Return False
            Dim firstSegment = relativePathValue.Substring(0, separator)
            Return {"m1", "m2", "m3", "m4", "m5"}.Contains(firstSegment, StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Returns the inspection of the regional backbone, or Nothing after recording an
        ''' Information SOURCE_UNREADABLE finding and setting incomplete. Callers must therefore
        ''' handle a Nothing result.
        ''' </summary>
        Private Shared Function RegionalEnvelopeInspection(session As ValidationSession,
                                                           sequence As EctdStoredSequence,
                                                           criterionId As String,
                                                           findings As ICollection(Of EctdEuVc82AssetFinding),
                                                           operationContext As DossierOperationContext,
                                                           ByRef incomplete As Boolean) As XmlInspection
            operationContext.ThrowIfCancellationRequested()
            Dim inspection = InspectXml(session, sequence, RegionalXmlPath, operationContext)
            If inspection IsNot Nothing Then Return inspection
            findings.Add(CreateFinding(criterionId, "SOURCE_UNREADABLE",
                "The preserved EU regional backbone could not be inspected safely for envelope semantics.",
                sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Information))
            incomplete = True
            Return Nothing
        End Function


        ''' <summary>
        ''' Requires exactly one value that matches ordinally. A list holding the expected value
        ''' twice still returns False.
        ''' </summary>
        Private Shared Function HasSingleEnvelopeValue(values As IReadOnlyList(Of String),
                                                       expected As String) As Boolean
            Return values IsNot Nothing AndAlso values.Count = 1 AndAlso String.Equals(values(0), expected, StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Adds one ENVELOPE_METADATA_INCOMPLETE finding and sets incomplete when there are no
        ''' envelopes or when no envelope passes EnvelopeSelected with the given requirement flags.
        ''' One passing envelope is enough to avoid the finding.
        ''' </summary>
        Private Shared Sub InspectEnvelopeShape(inspection As XmlInspection,
                                                sequence As EctdStoredSequence,
                                                criterionId As String,
                                                findings As ICollection(Of EctdEuVc82AssetFinding),
                                                ByRef incomplete As Boolean,
                                                Optional requireCountry As Boolean = False,
                                                Optional requireSingleSubmission As Boolean = False,
                                                Optional requireSubmissionType As Boolean = False,
                                                Optional requireSubmissionUnitType As Boolean = False,
                                                Optional requireProcedureType As Boolean = False)
            If inspection.Envelopes.Count <= 0 OrElse
               Not inspection.Envelopes.Any(Function(envelope) EnvelopeSelected(envelope, requireCountry, requireSingleSubmission,
                                                                               requireSubmissionType,
                                                                               requireSubmissionUnitType,
                                                                               requireProcedureType)) Then
                findings.Add(CreateFinding(criterionId, "ENVELOPE_METADATA_INCOMPLETE",
                    "Required direct envelope metadata is missing or ambiguous, so the criterion applicability cannot be determined safely.",
                    sequence, RelativePath(sequence, RegionalXmlPath), EctdValidationSeverity.Information))
                incomplete = True
            End If
        End Sub

        ''' <summary>
        ''' Gives an empty string for a null list, for zero or several values, and for a single null
        ''' entry, so callers can test length alone.
        ''' </summary>
        Private Shared Function SingleEnvelopeValue(values As IReadOnlyList(Of String)) As String
            If values Is Nothing OrElse values.Count <> 1 Then Return String.Empty
            Return If(values(0), String.Empty)
        End Function


        ''' <summary>
        ''' Blank values never count as country-specific. Otherwise the value must be absent from
        ''' NonCountryScopeValues, using that collection's own comparison.
        ''' </summary>
        Private Shared Function IsCountrySpecificValue(value As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(value) AndAlso Not NonCountryScopeValues.Contains(value)
        End Function

        ''' <summary>
        ''' Flattens the leaves of every content backbone that could be inspected.
        ''' ContentInspections builds its list eagerly, so findings and the incomplete flag are
        ''' already set when this returns, even though SelectMany itself runs lazily.
        ''' </summary>
        Private Shared Function ContentLeaves(session As ValidationSession,
                                               sequence As EctdStoredSequence,
                                               criterionId As String,
                                               purpose As String,
                                               findings As ICollection(Of EctdEuVc82AssetFinding),
                                               operationContext As DossierOperationContext,
                                               ByRef incomplete As Boolean) As IEnumerable(Of RawLeaf)
            Return ContentInspections(session, sequence, criterionId, purpose, findings,
                                      operationContext, incomplete).SelectMany(Function(item) item.Leaves)
        End Function


        ''' <summary>
        ''' Collects content leaves for every sequence in OrderedSequences order and materialises
        ''' them into one list. Cancellation is checked once per sequence, and inside each
        ''' inspection as well.
        ''' </summary>
        Private Shared Function LoadAllContentLeaves(session As ValidationSession,
                                                     criterionId As String,
                                                     purpose As String,
                                                     findings As ICollection(Of EctdEuVc82AssetFinding),
                                                     operationContext As DossierOperationContext,
                                                     ByRef incomplete As Boolean) As List(Of RawLeaf)
            Dim loadedLeaves As New List(Of RawLeaf)()
            For Each sequence In OrderedSequences(session.Snapshot)
                operationContext.ThrowIfCancellationRequested()
                loadedLeaves.AddRange(ContentLeaves(session, sequence, criterionId, purpose, findings,
                                                    operationContext, incomplete))
            Next
            Return loadedLeaves
        End Function

        ''' <summary>
        ''' Filters lazily by an ordinal comparison of sequence-number text, so "1" and "0001" are
        ''' different sequences here.
        ''' </summary>
        Private Shared Function SequenceLeaves(leaves As IEnumerable(Of RawLeaf),
                                               sequence As EctdStoredSequence) As IEnumerable(Of RawLeaf)
            Return leaves.Where(Function(leaf) leaf.SequenceNumber.Equals(
                sequence.SequenceNumber, StringComparison.Ordinal))
        End Function


        ''' <summary>
        ''' Resolves a leaf's modified-file reference to the single indexed leaf it names. That
        ''' target must belong to a numerically earlier sequence. On failure, target is Nothing and
        ''' reason explains why; on success, reason is emptied.
        ''' </summary>
        Private Shared Function TryResolveModifiedLeaf(source As RawLeaf,
                                                       leafIndex As IReadOnlyDictionary(Of String, List(Of RawLeaf)),
                                                       ByRef target As RawLeaf,
                                                       ByRef reason As String) As Boolean
            target = Nothing
            Dim targetKey = String.Empty
            If Not TryNormalizeModifiedIdentity(source, targetKey, reason) Then Return False

            Dim candidates As List(Of RawLeaf) = Nothing
            ' Both zero matches and several matches fail, because a duplicated identity cannot
            ' point to one leaf.
            If Not leafIndex.TryGetValue(targetKey, candidates) OrElse candidates.Count <> 1 Then
                reason = "the referenced leaf identity is missing or duplicated"
                Return False
            End If

            Dim sourceSequence As Integer
            Dim targetSequence As Integer
            ' NumberStyles.None accepts digits only, with no sign or whitespace. For example,
            ' source "0003" with target "0001" passes (3 > 1). A target that is also "0003", or is
            ' not numeric, is refused.
            If Not Integer.TryParse(source.SequenceNumber, NumberStyles.None,
                                    CultureInfo.InvariantCulture, sourceSequence) OrElse
               Not Integer.TryParse(candidates(0).SequenceNumber, NumberStyles.None,
                                    CultureInfo.InvariantCulture, targetSequence) OrElse
               targetSequence >= sourceSequence Then
                reason = "the referenced leaf does not belong to an earlier numeric sequence"
                Return False
            End If

            target = candidates(0)
            reason = String.Empty
            Return True
        End Function


        ''' <summary>
        ''' Groups leaves by their identity key using ordinal, case-sensitive keys. Duplicates stay
        ''' in the same list in input order, so TryResolveModifiedLeaf can detect ambiguity rather
        ''' than silently taking one.
        ''' </summary>
        Private Shared Function BuildLeafIdentityIndex(
            leaves As IEnumerable(Of RawLeaf),
            operationContext As DossierOperationContext) As IReadOnlyDictionary(Of String, List(Of RawLeaf))
            Dim index As New Dictionary(Of String, List(Of RawLeaf))(StringComparer.Ordinal)
            For Each leaf In leaves
                operationContext.ThrowIfCancellationRequested()
                Dim key = RawLeafIdentityKey(leaf.VirtualXmlPath, leaf.LeafId)
                Dim indexed As List(Of RawLeaf) = Nothing
                If Not index.TryGetValue(key, indexed) Then
                    indexed = New List(Of RawLeaf)()
                    index.Add(key, indexed)
                End If
                indexed.Add(leaf)
            Next
            Return index
        End Function

        ''' <summary>
        ''' Builds the index key that a modified-file value points to. It splits the value at the
        ''' last "#" into a relative path and a leaf ID, then unescapes the ID. It resolves the path
        ''' against the folder of the source leaf's virtual XML path. Example: source path
        ''' "s2/m1/b.xml" with value "../../s1/m1/b.xml#L%20A" gives the key "s1/m1/b.xml#L A".
        ''' </summary>
        Private Shared Function TryNormalizeModifiedIdentity(
            source As RawLeaf,
            ByRef targetKey As String,
            ByRef reason As String) As Boolean
            targetKey = String.Empty
            reason = String.Empty
            If source Is Nothing OrElse String.IsNullOrWhiteSpace(source.ModifiedFile) OrElse
               source.ModifiedFile.Length > 8192 Then
                reason = "the modified-file value is empty or outside the validation boundary"
                Return False
            End If

            ' Using the last "#" means any earlier "#" stays in the path part. A missing
            ' separator, a separator at position 0 (no path) or a trailing "#" (no leaf ID) is
            ' refused.
            Dim separator = source.ModifiedFile.LastIndexOf("#"c)
            If separator <= 0 OrElse separator = source.ModifiedFile.Length - 1 Then
                reason = "the modified-file value has no path and leaf fragment"
                Return False
            End If
            ' Backslashes are normalised before the rooted and absolute checks, so "\x.xml" is
            ' caught as rooted.
            Dim modifiedPath = source.ModifiedFile.Substring(0, separator).Replace("\"c, "/"c)
            Dim modifiedLeafId As String
            Dim absoluteUri As Uri = Nothing
            If modifiedPath.StartsWith("/", StringComparison.Ordinal) OrElse
               Uri.TryCreate(modifiedPath, UriKind.Absolute, absoluteUri) Then
                reason = "the modified-file path is not relative"
                Return False
            End If


            Try
                ' Only the fragment is unescaped at this step. The path segments are unescaped one
                ' by one below.
                modifiedLeafId = Uri.UnescapeDataString(source.ModifiedFile.Substring(separator + 1))
            Catch exception As UriFormatException
                reason = "the modified-file leaf fragment is not a valid URI component"
                Return False
            End Try
            ' A "#" that appears only after unescaping, such as from "%23", would make the key
            ' ambiguous with the "#" separator, so it is refused.
            If modifiedLeafId.Length = 0 OrElse modifiedLeafId.Contains("#"c) Then
                reason = "the modified-file leaf fragment is invalid"
                Return False
            End If


            Dim segments As New List(Of String)(source.VirtualXmlPath.Split("/"c))
            If segments.Count = 0 Then
                reason = "the source backbone virtual path is unavailable"
                Return False
            End If
            ' The backbone file name is dropped so that the modified path resolves from the
            ' backbone's own folder.
            segments.RemoveAt(segments.Count - 1)
            For Each segment In modifiedPath.Split("/"c)
                ' Empty and "." segments are skipped, so "a//b.xml" and "./b.xml" are tolerated
                ' here, unlike in hrefs.
                If segment.Length = 0 OrElse segment = "." Then Continue For
                ' A ".." segment pops one level. It may climb above the source folder, but popping
                ' past the virtual root fails.
                If segment = ".." Then
                    If segments.Count = 0 Then
                        reason = "the modified-file path escapes the virtual application root"
                        Return False
                    End If
                    segments.RemoveAt(segments.Count - 1)
                Else
                    Try
                        ' Each segment is checked after unescaping, so encoded slashes,
                        ' backslashes or dot segments cannot add or remove levels without being
                        ' noticed.
                        Dim unescapedSegment = Uri.UnescapeDataString(segment)
                        If unescapedSegment.Length = 0 OrElse unescapedSegment = "." OrElse
                           unescapedSegment = ".." OrElse unescapedSegment.Contains("/"c) OrElse
                           unescapedSegment.Contains("\"c) Then
                            reason = "the modified-file path contains an invalid segment"
                            Return False
                        End If
                        segments.Add(unescapedSegment)
                    Catch exception As UriFormatException
                        reason = "the modified-file path contains an invalid URI segment"
                        Return False
                    End Try
                End If
            Next

            ' For example, a path of ".." from a backbone at the top level leaves no segments.
            If segments.Count = 0 Then
                reason = "the modified-file path does not identify a backbone"
                Return False
            End If
            ' Joined with "/" so the key matches the form BuildLeafIdentityIndex produces for the
            ' target leaf.
            targetKey = RawLeafIdentityKey(String.Join("/", segments), modifiedLeafId)
            Return True
        End Function


        ''' <summary>
        ''' Nulls become empty strings, and only the path part has backslashes normalised. For
        ''' example, ("a\b.xml", "L1") gives "a/b.xml#L1".
        ''' </summary>
        Private Shared Function RawLeafIdentityKey(virtualXmlPath As String,
                                                   leafId As String) As String
            Return If(virtualXmlPath, String.Empty).Replace("\"c, "/"c) & "#" & If(leafId, String.Empty)
        End Function


        ''' <summary>
        ''' Returns the first ordinal match in OrderedSequences order, or Nothing when no sequence
        ''' has that number.
        ''' </summary>
        Private Shared Function FindSequence(snapshot As EctdProjectSnapshot,
                                             sequenceNumber As String) As EctdStoredSequence
            Return OrderedSequences(snapshot).FirstOrDefault(
                Function(sequence) sequence.SequenceNumber.Equals(sequenceNumber, StringComparison.Ordinal))
        End Function


        ''' <summary>
        ''' Adds at most one Information finding per criterion-and-suffix code. A later call with
        ''' the same code is ignored even if its message differs. The finding carries no sequence,
        ''' path or leaf.
        ''' </summary>
        Private Shared Sub AddPartialLifecycleFinding(criterionId As String,
                                                      suffix As String,
                                                      message As String,
                                                      findings As ICollection(Of EctdEuVc82AssetFinding))
            If Not findings.Any(Function(finding) finding.Code = CodeFor(criterionId, suffix)) Then
                findings.Add(New EctdEuVc82AssetFinding(EctdValidationSeverity.Information,
                                                        CodeFor(criterionId, suffix), message,
                                                        String.Empty, String.Empty, Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Precedence runs failed, then incomplete, then not applicable, then pass. For example,
        ''' failed=False, incomplete=True, applicable=False gives Incomplete, because missing data
        ''' means applicability is not settled.
        ''' </summary>
        Private Shared Function PartialCriterionOutcome(failed As Boolean,
                                                        incomplete As Boolean,
                                                        applicable As Boolean) As EctdEuVc82AssetOutcome
            If failed Then Return If(incomplete, EctdEuVc82AssetOutcome.FailIncomplete,
                                      EctdEuVc82AssetOutcome.Fail)
            If incomplete Then Return EctdEuVc82AssetOutcome.Incomplete
            If Not applicable Then Return EctdEuVc82AssetOutcome.NotApplicable
            Return EctdEuVc82AssetOutcome.Pass
        End Function

        ''' <summary>
        ''' Inspects every configured content backbone path for the sequence. Each unreadable one
        ''' gets an Information finding that names the purpose, and sets incomplete. Only successful
        ''' inspections are returned.
        ''' </summary>
        Private Shared Function ContentInspections(session As ValidationSession,
                                                    sequence As EctdStoredSequence,
                                                    criterionId As String,
                                                    purpose As String,
                                                    findings As ICollection(Of EctdEuVc82AssetFinding),
                                                    operationContext As DossierOperationContext,
                                                    ByRef incomplete As Boolean) As IEnumerable(Of XmlInspection)
            Dim inspections As New List(Of XmlInspection)()
            For Each virtualPath In ContentXmlPaths
                operationContext.ThrowIfCancellationRequested()
                Dim inspection = InspectXml(session, sequence, virtualPath, operationContext)
                If inspection Is Nothing Then
                    findings.Add(CreateFinding(criterionId, "SOURCE_UNREADABLE",
                        "The preserved backbone could not be inspected safely for " & purpose & ".",
                        sequence, RelativePath(sequence, virtualPath), EctdValidationSeverity.Information))
                    incomplete = True
                Else
                    inspections.Add(inspection)
                End If
            Next
            Return inspections
        End Function

        ''' <summary>
        ''' Same precedence as PartialCriterionOutcome but without an applicability input, so it
        ''' never yields NotApplicable.
        ''' </summary>
        Private Shared Function CombinedOutcome(failed As Boolean, incomplete As Boolean) As EctdEuVc82AssetOutcome
            If failed AndAlso incomplete Then Return EctdEuVc82AssetOutcome.FailIncomplete
            If failed Then Return EctdEuVc82AssetOutcome.Fail
            If incomplete Then Return EctdEuVc82AssetOutcome.Incomplete
            Return EctdEuVc82AssetOutcome.Pass
        End Function


        ''' <summary>
        ''' Uses ordinal, case-sensitive membership. An empty expected list always gives False.
        ''' </summary>
        Private Shared Function IsOperation(leaf As RawLeaf,
                                            ParamArray expected As String()) As Boolean
            Return expected.Contains(leaf.Operation, StringComparer.Ordinal)
        End Function


        ''' <summary>
        ''' Uses the same entry gate as TryGetCountryScopedHrefParts. Here, though, "." and ".."
        ''' segments are allowed and skipped. Other segments must match the folder expression,
        ''' except the last, which must match the file-name expression.
        ''' </summary>
        Private Shared Function IsValidEctdHref(value As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse value.Length > 4096 OrElse
               Not String.Equals(value, value.Trim(), StringComparison.Ordinal) OrElse
               value.Contains("\"c) OrElse value.Contains("?"c) OrElse value.Contains("#"c) Then Return False

            Dim uri As Uri = Nothing
            If Not Uri.TryCreate(value, UriKind.Relative, uri) Then Return False

            Dim parts = value.Split("/"c)
            If parts.Any(Function(part) part.Length = 0) Then Return False
            For index = 0 To parts.Length - 1
                Dim part = parts(index)
                If part = "." OrElse part = ".." Then Continue For
                Dim expression = If(index = parts.Length - 1, EctdFileNameExpression, EctdFolderNameExpression)
                If Not expression.IsMatch(part) Then Return False
            Next
            Return True
        End Function


        ''' <summary>
        ''' Error severity is the default. The finding is located by sequence number, the leaf's
        ''' expected path made relative to the sequence, and the leaf ID.
        ''' </summary>
        Private Shared Function CreateLeafFinding(criterionId As String,
                                                  suffix As String,
                                                  message As String,
                                                  sequence As EctdStoredSequence,
                                                  leaf As RawLeaf,
                                                  Optional severity As EctdValidationSeverity = EctdValidationSeverity.Error) As EctdEuVc82AssetFinding
            Return New EctdEuVc82AssetFinding(severity, CodeFor(criterionId, suffix), message,
                                              sequence.SequenceNumber, RelativePath(sequence, leaf.ExpectedPath),
                                              leaf.LeafId)
        End Function
    End Class
End Namespace
