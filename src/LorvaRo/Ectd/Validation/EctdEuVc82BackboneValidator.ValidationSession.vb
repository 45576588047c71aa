' Holds the state of one backbone validation run: the physical inventories of preserved sequences,
' keyed by relative root, plus one merged map of file identities (length and last-write ticks)
' recorded at discovery. Every file lookup goes through IsFileStable, which compares the file on
' disk with its recorded identity, so a file that is missing, changed or not inventoried is
' rejected. The resolver methods turn expected paths, leaf hrefs and PDF link targets into
' absolute paths only when they hit exactly one inventoried file in the same or an earlier
' sequence. Any doubt along the way (duplicate identities, access errors, unstable files, or a
' re-inventory in ReconcileInventory that differs) sets the CoverageIncomplete flag. Once set,
' that flag stays set.
Imports System.Globalization
Imports System.IO

Namespace Ectd.Validation
Partial Friend NotInheritable Class EctdEuVc82BackboneValidator
    Private NotInheritable Class ValidationSession
        ''' <summary>
        ''' Inventories grouped case-insensitively by RelativeRoot. When two inventories share a
        ''' root, only the first is kept here, although the files of both still go into
        ''' _fileIdentities.
        ''' </summary>
        Private ReadOnly _inventoryByRoot As Dictionary(Of String, PhysicalSequenceInventory)
        ''' <summary>
        ''' Absolute file path to the identity recorded at discovery, compared case-insensitively.
        ''' The first inventory to report a path wins.
        ''' </summary>
        Private ReadOnly _fileIdentities As New Dictionary(Of String, FileIdentity)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _operationContext As DossierOperationContext
        Private ReadOnly _regionalDtdFamilyResolver As Func(Of String, String)
        ''' <summary>
        ''' Starts from the caller's value and is only ever set to True afterwards, so it records
        ''' whether any check in the session could not be completed.
        ''' </summary>
        Private _coverageIncomplete As Boolean

        Public Sub New(
            snapshot As EctdProjectSnapshot,
            storedRoot As String,
            coverageIncomplete As Boolean,
            inventories As IEnumerable(Of PhysicalSequenceInventory),
            regionalDtdFamilyResolver As Func(Of String, String),
            operationContext As DossierOperationContext)
            Me.Snapshot = snapshot
            Me.StoredRoot = If(storedRoot, String.Empty)
            ' A missing context is replaced by a fresh validation context, so PDF inspection and
            ' cancellation checks always have one to use.
            _operationContext = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdValidation, Nothing))
            _coverageIncomplete = coverageIncomplete
            ' A missing resolver falls back to the recognized regional DTD family lookup.
            _regionalDtdFamilyResolver = If(regionalDtdFamilyResolver,
                New Func(Of String, String)(AddressOf EctdEuVc82RegulatoryAssetValidator.RecognizedRegionalDtdFamilyVersion))
            ' A null sequence of inventories is treated as empty. ToList makes sure the source is
            ' enumerated only once for both the grouping and the identity merge.
            Dim inventoryList = If(inventories, Array.Empty(Of PhysicalSequenceInventory)()).ToList()
            _inventoryByRoot = inventoryList.GroupBy(
                Function(item) item.RelativeRoot,
                StringComparer.OrdinalIgnoreCase).ToDictionary(
                    Function(group) group.Key,
                    Function(group) group.First(),
                    StringComparer.OrdinalIgnoreCase)
            For Each inventory In inventoryList
                For Each file In inventory.FileIdentities
                    ' The same absolute path reported by two inventories makes its identity
                    ' ambiguous. The first one is kept, and coverage is marked incomplete rather
                    ' than failing.
                    If _fileIdentities.ContainsKey(file.Key) Then
                        _coverageIncomplete = True
                    Else
                        _fileIdentities.Add(file.Key, file.Value)
                    End If
                Next
            Next
        End Sub

        Public ReadOnly Property Snapshot As EctdProjectSnapshot
        Public ReadOnly Property StoredRoot As String
        Public ReadOnly Property CoverageIncomplete As Boolean
            Get
                Return _coverageIncomplete
            End Get
        End Property
        ''' <summary>
        ''' Caches keyed by path, case-insensitively. Of the three, only PdfInspections is filled by
        ''' this class (through InspectPdf).
        ''' </summary>
        Public ReadOnly Property XmlInspections As New Dictionary(Of String, XmlInspection)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Md5Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property PdfInspections As New Dictionary(Of String, EctdPdfInspection)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' A null result from the resolver is turned into an empty string, so callers only need to
        ''' test the length.
        ''' </summary>
        Public Function ResolveRegionalDtdFamilyVersion(md5 As String) As String
            Return If(_regionalDtdFamilyResolver.Invoke(md5), String.Empty)
        End Function

        ''' <summary>
        ''' Maps a slash-separated path inside a sequence to its absolute inventoried path. For
        ''' example, "m1/eu/a.pdf" under the root C:\s\0001 becomes C:\s\0001\m1\eu\a.pdf. The
        ''' result is empty unless exactly one inventory file matches it ordinally and is still
        ''' stable.
        ''' </summary>
        Public Function ResolveExactFile(sequence As EctdStoredSequence, expectedPath As String) As String
            Dim inventory As PhysicalSequenceInventory = Nothing
            If Not _inventoryByRoot.TryGetValue(NormalizeRelativePath(sequence.SourceRootRelativePath), inventory) Then
                Return String.Empty
            End If
            Try
                Dim target = Path.GetFullPath(Path.Combine(
                    inventory.FullPath,
                    expectedPath.Replace("/"c, Path.DirectorySeparatorChar)))
                Dim matches = inventory.Files.Where(
                    Function(item) String.Equals(item, target, StringComparison.Ordinal)).ToList()
                If matches.Count <> 1 OrElse Not IsFileStable(matches(0)) Then
                    Return String.Empty
                End If
                Return matches(0)
            Catch ex As Exception When IsAccessException(ex)
                _coverageIncomplete = True
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Confirms that a path is in the inventory and still has its recorded length and write
        ''' time. Every False result also sets the coverage flag.
        ''' </summary>
        Public Function IsFileStable(pathValue As String) As Boolean
            Dim identity As FileIdentity = Nothing
            ' A path the discovery step never recorded counts as unverifiable, not merely as
            ' absent.
            If String.IsNullOrWhiteSpace(pathValue) OrElse Not _fileIdentities.TryGetValue(pathValue, identity) Then
                _coverageIncomplete = True
                Return False
            End If
            Try
                Dim info As New IO.FileInfo(pathValue)
                info.Refresh()
                ' AndAlso runs the cheap metadata comparisons before the IsSafePath check against
                ' StoredRoot. A reparse-point attribute fails the check at once.
                Dim safe = info.Exists AndAlso
                    (info.Attributes And IO.FileAttributes.ReparsePoint) = 0 AndAlso
                    info.Length = identity.Length AndAlso
                    info.LastWriteTimeUtc.Ticks = identity.LastWriteUtcTicks AndAlso
                    IsSafePath(StoredRoot, info.FullName, False)
                If safe Then
                    ' This runs only after the other checks pass. If it throws
                    ' EctdSequencePackageException, the catch below turns the result into False.
                    EctdSequencePackageService.EnsureNoReparsePoints(StoredRoot, info.FullName)
                Else
                    _coverageIncomplete = True
                End If
                Return safe
            Catch ex As Exception When IsAccessException(ex) OrElse TypeOf ex Is EctdSequencePackageException
                _coverageIncomplete = True
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stability is checked both before and after EctdPdfInspector runs, so a PDF that changes
        ''' during inspection is reported as a failure. Every result, failures included, is cached,
        ''' so later calls return it without checking again.
        ''' </summary>
        Public Function InspectPdf(pathValue As String) As EctdPdfInspection
            Dim inspection As EctdPdfInspection = Nothing
            If PdfInspections.TryGetValue(pathValue, inspection) Then
                Return inspection
            End If
            If Not IsFileStable(pathValue) Then
                inspection = New EctdPdfInspection With {
                    .OpenFailureMessage = "The PDF changed after physical discovery."}
            Else
                inspection = EctdPdfInspector.Inspect(pathValue, _operationContext)
                If Not IsFileStable(pathValue) Then
                    inspection = New EctdPdfInspection With {
                        .OpenFailureMessage = "The PDF changed while it was being inspected."}
                End If
            End If
            PdfInspections(pathValue) = inspection
            Return inspection
        End Function

        ''' <summary>
        ''' Resolves a relative link target found inside a PDF against the PDF's folder. It succeeds
        ''' only for one inventoried, stable file in the same or an earlier sequence, and it always
        ''' sets a reason on failure.
        ''' </summary>
        Public Function TryResolveLinkedFile(
            sequence As EctdStoredSequence,
            sourcePdfPath As String,
            target As String,
            ByRef targetPath As String,
            ByRef targetSequence As String,
            ByRef reason As String) As Boolean
            targetPath = String.Empty
            targetSequence = String.Empty
            reason = String.Empty
            If sequence Is Nothing OrElse
                String.IsNullOrWhiteSpace(sourcePdfPath) OrElse
                String.IsNullOrWhiteSpace(target) Then
                reason = "the source PDF or target file specification is empty"
                Return False
            End If
            ' Absolute targets and targets with "?" or "#" are refused before any path work is
            ' done.
            If IsAbsolutePdfTarget(target) OrElse target.Contains("?"c) OrElse target.Contains("#"c) Then
                reason = "the target is absolute or contains a query or fragment"
                Return False
            End If
            Try
                Dim resolvedTarget = Path.GetFullPath(Path.Combine(
                    Path.GetDirectoryName(sourcePdfPath),
                    target.Replace("/"c, Path.DirectorySeparatorChar).Replace("\"c, Path.DirectorySeparatorChar)))
                If Not IsSafePath(StoredRoot, resolvedTarget, False) Then
                    reason = "the target resolves outside the preserved source root"
                    Return False
                End If
                Dim rootMatches = _inventoryByRoot.Values.Where(
                    Function(item) IsWithinRoot(item.FullPath, resolvedTarget, False)).ToList()
                ' targetSequence is filled as soon as exactly one sequence root contains the
                ' target, even if a later check fails, so the caller can still name the sequence
                ' that was meant.
                If rootMatches.Count = 1 Then
                    targetSequence = rootMatches(0).SequenceNumber
                End If
                Dim exact = rootMatches.Where(
                    Function(item) item.Files.Any(
                        Function(filePath) String.Equals(filePath, resolvedTarget, StringComparison.Ordinal))).ToList()
                If exact.Count <> 1 Then
                    reason = "the exact linked file was not found uniquely in the preserved inventory"
                    ' Coverage is flagged only when the file exists on disk but is not uniquely
                    ' inventoried. A target that does not exist is simply a broken link.
                    If IO.File.Exists(resolvedTarget) Then
                        _coverageIncomplete = True
                    End If
                    Return False
                End If
                targetSequence = exact(0).SequenceNumber
                Dim sourceOrder As Integer
                Dim targetOrder As Integer
                ' NumberStyles.None accepts digits only. With source "0003", target "0002" passes
                ' (2 ≤ 3), while "0004", "-1" or "1a" fail, so only the same or earlier numeric
                ' sequences can be linked.
                If Not Integer.TryParse(
                    sequence.SequenceNumber,
                    NumberStyles.None,
                    CultureInfo.InvariantCulture,
                    sourceOrder) OrElse
                    Not Integer.TryParse(
                        targetSequence,
                        NumberStyles.None,
                        CultureInfo.InvariantCulture,
                        targetOrder) OrElse
                        targetOrder > sourceOrder Then
                    reason = "the linked file belongs to a later or unrecognized sequence"
                    Return False
                End If
                If Not IsFileStable(resolvedTarget) Then
                    reason = "the linked file changed after physical discovery"
                    Return False
                End If
                targetPath = resolvedTarget
                Return True
            Catch ex As Exception When IsAccessException(ex) OrElse TypeOf ex Is UriFormatException
                _coverageIncomplete = True
                reason = "the linked file could not be resolved safely"
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Resolves a backbone leaf's xlink:href against the backbone file that declared it, under
        ''' the same uniqueness, sequence-order and stability rules as linked PDFs.
        ''' </summary>
        Public Function TryResolveLeafFile(
            sequence As EctdStoredSequence,
            leaf As RawLeaf,
            ByRef documentPath As String,
            ByRef reason As String) As Boolean
            documentPath = String.Empty
            reason = String.Empty
            If sequence Is Nothing OrElse leaf Is Nothing OrElse
                Not leaf.HasCanonicalXlinkHref OrElse leaf.Href.Length = 0 Then
                reason = "the leaf does not contain one non-empty canonical xlink:href"
                Return False
            End If
            ' The backbone that holds the href must itself still match its inventory, or the base
            ' for resolving the href cannot be trusted.
            If leaf.SourcePath.Length = 0 OrElse Not IsFileStable(leaf.SourcePath) Then
                reason = "the source backbone is unavailable or changed"
                Return False
            End If
            Try
                ' URI resolution handles "../". For example, base C:\s\0002\index.xml with href
                ' "../0001/m1/a.pdf" resolves to C:\s\0001\m1\a.pdf.
                Dim sourceUri = New Uri(leaf.SourcePath)
                Dim relativeHref As Uri = Nothing
                Dim resolvedHrefUri As Uri = Nothing
                ' Backslashes, non-relative hrefs, non-file results and URIs carrying user info
                ' are all refused as unresolvable.
                If leaf.Href.Contains("\"c) OrElse
                    Not Uri.TryCreate(leaf.Href, UriKind.Relative, relativeHref) OrElse
                    Not Uri.TryCreate(sourceUri, relativeHref, resolvedHrefUri) OrElse
                    resolvedHrefUri Is Nothing OrElse
                    Not resolvedHrefUri.IsFile OrElse
                    resolvedHrefUri.UserInfo.Length > 0 Then
                    reason = "the href cannot be resolved as a local file URI"
                    Return False
                End If
                Dim resolvedHref = Path.GetFullPath(resolvedHrefUri.LocalPath)
                If Not IsSafePath(StoredRoot, resolvedHref, False) Then
                    reason = "the href resolves outside the preserved source root or through an unsafe path"
                    Return False
                End If

                ' Unlike TryResolveLinkedFile, this search runs across every inventory without
                ' first narrowing to the roots that contain the path.
                Dim inventoryMatches = _inventoryByRoot.Values.Where(
                    Function(item) item.Files.Any(
                        Function(filePath) String.Equals(filePath, resolvedHref, StringComparison.Ordinal))).ToList()
                ' A missing or ambiguous target fails here without setting the coverage flag.
                If inventoryMatches.Count <> 1 Then
                    reason = "the exact href target was not found uniquely in the preserved sequence inventory"
                    Return False
                End If
                Dim sourceOrder As Integer
                Dim targetOrder As Integer
                If Not Integer.TryParse(
                    sequence.SequenceNumber,
                    NumberStyles.None,
                    CultureInfo.InvariantCulture,
                    sourceOrder) OrElse
                    Not Integer.TryParse(
                        inventoryMatches(0).SequenceNumber,
                        NumberStyles.None,
                        CultureInfo.InvariantCulture,
                        targetOrder) OrElse
                    targetOrder > sourceOrder Then
                    reason = "the href target belongs to a later or unrecognized sequence"
                    Return False
                End If
                If Not IsFileStable(resolvedHref) Then
                    reason = "the href target changed after inventory creation"
                    Return False
                End If
                documentPath = resolvedHref
                Return True
            Catch ex As Exception When IsAccessException(ex) OrElse TypeOf ex Is UriFormatException
                _coverageIncomplete = True
                reason = "the href target could not be inspected safely"
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stops at the first unstable file, because IsFileStable has already set the coverage flag
        ''' and further checks cannot clear it. Cancellation is checked before each file.
        ''' </summary>
        Public Sub VerifyAllInventoryStable(operationContext As DossierOperationContext)
            For Each filePath In _fileIdentities.Keys
                operationContext.ThrowIfCancellationRequested()
                If Not IsFileStable(filePath) Then
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Re-checks every recorded file, then rebuilds the inventory from disk and requires it to
        ''' match the original root by root. Any difference only sets the coverage flag, and nothing
        ''' is thrown.
        ''' </summary>
        Public Sub ReconcileInventory(operationContext As DossierOperationContext)
            VerifyAllInventoryStable(operationContext)
            If _coverageIncomplete Then
                Exit Sub
            End If
            Dim retry = BuildPhysicalInventory(StoredRoot, Snapshot, operationContext)
            ' A different number of sequences, or an incomplete rebuild, means the tree changed
            ' since discovery.
            If retry.Incomplete OrElse retry.Sequences.Count <> _inventoryByRoot.Count Then
                _coverageIncomplete = True
                Exit Sub
            End If
            Dim retryByRoot As Dictionary(Of String, PhysicalSequenceInventory)
            Try
                ' ToDictionary throws ArgumentException when two rebuilt sequences share a root
                ' (compared case-insensitively). That is treated as a changed tree.
                retryByRoot = retry.Sequences.ToDictionary(
                    Function(item) item.RelativeRoot,
                    StringComparer.OrdinalIgnoreCase)
            Catch ex As ArgumentException
                _coverageIncomplete = True
                Exit Sub
            End Try
            For Each inventory In _inventoryByRoot
                operationContext.ThrowIfCancellationRequested()
                Dim equivalent As PhysicalSequenceInventory = Nothing
                ' Sequence numbers and path sets are compared ordinally, so even a change in
                ' letter case counts as a difference.
                If Not retryByRoot.TryGetValue(inventory.Key, equivalent) OrElse
                    Not String.Equals(inventory.Value.SequenceNumber, equivalent.SequenceNumber, StringComparison.Ordinal) OrElse
                    Not SamePathSet(inventory.Value.Directories, equivalent.Directories) OrElse
                    Not SamePathSet(inventory.Value.FileIdentities.Keys, equivalent.FileIdentities.Keys) OrElse
                    inventory.Value.FileIdentities.Count <> equivalent.FileIdentities.Count Then
                    _coverageIncomplete = True
                    Exit Sub
                End If
                For Each file In inventory.Value.FileIdentities
                    Dim matchingIdentity As FileIdentity = Nothing
                    ' Each file must keep the same length and write ticks as the ones recorded the
                    ' first time.
                    If Not equivalent.FileIdentities.TryGetValue(file.Key, matchingIdentity) OrElse
                        matchingIdentity.Length <> file.Value.Length OrElse
                        matchingIdentity.LastWriteUtcTicks <> file.Value.LastWriteUtcTicks Then
                        _coverageIncomplete = True
                        Exit Sub
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' An unknown or null sequence yields an empty list rather than Nothing.
        ''' </summary>
        Public Function SequenceFiles(sequence As EctdStoredSequence) As IReadOnlyList(Of String)
            Dim inventory = SequenceInventory(sequence)
            If inventory IsNot Nothing Then
                Return inventory.Files
            End If
            Return Array.Empty(Of String)()
        End Function

        Public Function SequenceDirectories(sequence As EctdStoredSequence) As IReadOnlyList(Of String)
            Dim inventory = SequenceInventory(sequence)
            If inventory IsNot Nothing Then
                Return inventory.Directories
            End If
            Return Array.Empty(Of String)()
        End Function

        ''' <summary>
        ''' Returns an empty string when the sequence has no inventory.
        ''' </summary>
        Public Function SequenceRoot(sequence As EctdStoredSequence) As String
            Return If(SequenceInventory(sequence)?.FullPath, String.Empty)
        End Function

        ''' <summary>
        ''' The length returned is the one recorded at discovery, not one read from disk. It is
        ''' returned only after IsFileStable confirms the file still matches it.
        ''' </summary>
        Public Function TryGetFileLength(pathValue As String, ByRef length As Long) As Boolean
            length = 0
            Dim identity As FileIdentity = Nothing
            If Not _fileIdentities.TryGetValue(pathValue, identity) OrElse
                Not IsFileStable(pathValue) Then
                Return False
            End If
            length = identity.Length
            Return True
        End Function

        ''' <summary>
        ''' Matches file names case-insensitively within one sequence's inventory. Unstable files
        ''' are left out, and leaving one out sets the coverage flag through IsFileStable.
        ''' </summary>
        Public Function FindNamedFiles(sequence As EctdStoredSequence, expectedName As String) As IReadOnlyList(Of String)
            Dim inventory As PhysicalSequenceInventory = Nothing
            If Not _inventoryByRoot.TryGetValue(NormalizeRelativePath(sequence.SourceRootRelativePath), inventory) Then
                Return Array.Empty(Of String)()
            End If

            Dim matches As New List(Of String)()
            For Each filePath In inventory.Files
                _operationContext.ThrowIfCancellationRequested()
                If String.Equals(
                    IO.Path.GetFileName(filePath),
                    expectedName,
                    StringComparison.OrdinalIgnoreCase) AndAlso
                    IsFileStable(filePath) Then
                    matches.Add(filePath)
                End If
            Next
            Return matches
        End Function

        ''' <summary>
        ''' Null sequences and unknown roots both give Nothing. The root is normalized before the
        ''' lookup, just as in ResolveExactFile.
        ''' </summary>
        Private Function SequenceInventory(sequence As EctdStoredSequence) As PhysicalSequenceInventory
            If sequence Is Nothing Then
                Return Nothing
            End If
            Dim inventory As PhysicalSequenceInventory = Nothing
            Return If(_inventoryByRoot.TryGetValue(NormalizeRelativePath(sequence.SourceRootRelativePath), inventory),
                inventory,
                Nothing)
        End Function

        ''' <summary>
        ''' Null inputs are treated as empty, and duplicates are ignored. Paths are compared
        ''' ordinally, so "A.pdf" and "a.pdf" are different members.
        ''' </summary>
        Private Shared Function SamePathSet(
            expected As IEnumerable(Of String),
            actual As IEnumerable(Of String)) As Boolean
            Dim left As New HashSet(Of String)(
                If(expected, Array.Empty(Of String)()),
                StringComparer.Ordinal)
            Return left.SetEquals(If(actual, Array.Empty(Of String)()))
        End Function
    End Class

End Class

End Namespace
