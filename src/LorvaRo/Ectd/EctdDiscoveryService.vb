Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Ectd
''' <summary>Discovers top-level eCTD sequences without parsing whole index.xml trees.</summary>
Public NotInheritable Class EctdDiscoveryService
  ''' <summary>
  ''' Anchored so the whole folder name must be exactly four digits. Names such as "00012" or "001a"
  ''' are not sequences.
  ''' </summary>
  Private Shared ReadOnly SequencePattern As New Regex("^[0-9]{4}$", RegexOptions.CultureInvariant)

  Private Sub New()
  End Sub

  Public Shared Function Discover(sourcePath As String) As EctdDiscoveryResult
    Dim findings As New List(Of EctdFinding)()
    If String.IsNullOrWhiteSpace(sourcePath) Then
      findings.Add(New EctdFinding(EctdFindingSeverity.Error, "ECTD_SOURCE_PATH_REQUIRED", "An eCTD source directory is required.", Nothing, Nothing, Nothing))
      ' A null path is stored as an empty string, so the result never carries null.
      Return New EctdDiscoveryResult(If(sourcePath, String.Empty), EctdSourceLayout.Unknown, Array.Empty(Of EctdSequenceLocation)(), findings)
    End If

    Dim fullPath As String
    Try
      ' A relative path resolves against the process working directory, so the same input can
      ' point elsewhere in another process.
      fullPath = Path.GetFullPath(sourcePath)
    Catch exception As Exception When TypeOf exception Is ArgumentException OrElse
                                      TypeOf exception Is NotSupportedException OrElse
                                      TypeOf exception Is PathTooLongException
      findings.Add(New EctdFinding(EctdFindingSeverity.Error, "ECTD_SOURCE_PATH_INVALID", exception.Message, Nothing, sourcePath, Nothing))
      Return New EctdDiscoveryResult(sourcePath, EctdSourceLayout.Unknown, Array.Empty(Of EctdSequenceLocation)(), findings)
    End Try

    If Not Directory.Exists(fullPath) Then
      findings.Add(New EctdFinding(EctdFindingSeverity.Error, "ECTD_SOURCE_NOT_FOUND", "The eCTD source directory does not exist or is not accessible.", Nothing, fullPath, Nothing))
      Return New EctdDiscoveryResult(fullPath, EctdSourceLayout.Unknown, Array.Empty(Of EctdSequenceLocation)(), findings)
    End If

    Dim candidates As New List(Of EctdSequenceLocation)()
    Try
      ' Reject reparse points at the ROOT too before the
      ' traversal begins its own walk into subdirectories.
      RejectReparsePoint(fullPath)
      ' The walk is lazy, so reparse-point and I/O exceptions surface during this loop. Candidates
      ' collected before the failure are kept and still resolved below.
      For Each indexPath In EnumerateIndexFiles(fullPath)
        Dim packagePath = Path.GetDirectoryName(indexPath)
        Dim sequenceNumber = Path.GetFileName(packagePath)
        ' Only the index.xml file's immediate parent folder name is tested. An index.xml deeper
        ' inside a package is skipped.
        If SequencePattern.IsMatch(sequenceNumber) Then
          candidates.Add(New EctdSequenceLocation(sequenceNumber, packagePath, indexPath))
        End If
      Next
    Catch exception As Exception When TypeOf exception Is IOException OrElse
                                      TypeOf exception Is UnauthorizedAccessException
      ' Discovery reports a source that cannot be safely traversed rather
      ' than letting enumeration-race exceptions escape.
      findings.Add(New EctdFinding(EctdFindingSeverity.Error, "ECTD_SOURCE_ENUMERATION_FAILED", exception.Message, Nothing, fullPath, Nothing))
    End Try

    ' Deterministic collision rule while preserving every finding:
    ' retain the first source path (ordinal, case-insensitive) for each
    ' sequence number and report the duplicate.
    Dim resolved As New List(Of EctdSequenceLocation)()
    For Each group In candidates.GroupBy(Function(candidate) candidate.SequenceNumber, StringComparer.Ordinal)
      ' Enumeration order is depth-first and unsorted, so the winner is chosen by path rather than
      ' by discovery order. Three copies still yield a single finding.
      Dim ordered = group.OrderBy(Function(candidate) candidate.IndexXmlPath, StringComparer.OrdinalIgnoreCase).ToList()
      resolved.Add(ordered(0))
      If ordered.Count > 1 Then
        findings.Add(New EctdFinding(EctdFindingSeverity.Error, "ECTD_DUPLICATE_SEQUENCE", $"More than one source package contains sequence {group.Key}.", group.Key, fullPath, Nothing))
      End If
    Next
    ' Zero-padded numbers of equal width sort ordinally in numeric order, for example 0009 before
    ' 0010. Gap detection depends on this order.
    resolved = resolved.OrderBy(Function(candidate) candidate.SequenceNumber, StringComparer.Ordinal).ToList()

    If resolved.Count = 0 Then
      findings.Add(New EctdFinding(EctdFindingSeverity.Error, "ECTD_NO_SEQUENCES", "No top-level four-digit eCTD sequence containing index.xml was found.", Nothing, fullPath, Nothing))
    End If
    AddGapFindings(resolved, findings)

    Dim layout = DetermineLayout(fullPath, resolved)
    Return New EctdDiscoveryResult(fullPath, layout, resolved, findings)
  End Function

  ' Refuse to traverse through (or root at) any reparse
  ' point (symlink, junction, mount point). A crafted source directory must
  ' never be able to redirect traversal outside the root; discovery reports
  ' rather than follows such a point.
  Private Shared Sub RejectReparsePoint(pathValue As String)
    Dim attributes = File.GetAttributes(pathValue)
    If (attributes And FileAttributes.ReparsePoint) <> 0 Then
      Throw New IOException("Reparse points are not supported in an eCTD source: " & pathValue)
    End If
  End Sub

  Private Shared Function DetermineLayout(sourcePath As String, sequences As IReadOnlyCollection(Of EctdSequenceLocation)) As EctdSourceLayout
    If sequences.Count = 0 Then Return EctdSourceLayout.Unknown
    ' A single package whose root IS the source path is treated as
    ' lifecycle-root layout.
    If sequences.Count = 1 AndAlso PathsEqual(sequences.First().SequenceRootPath, sourcePath) Then
      Return EctdSourceLayout.LifecycleRoot
    End If
    ' Lifecycle root when every package is a direct child of the source. Any deeper package makes
    ' the source a sequence container.
    Return If(sequences.All(Function(sequence) PathsEqual(Path.GetDirectoryName(sequence.SequenceRootPath), sourcePath)),
              EctdSourceLayout.LifecycleRoot,
              EctdSourceLayout.SequenceContainer)
  End Function

  ' Report a missing sequence number between consecutive sequences.
  Private Shared Sub AddGapFindings(sequences As IReadOnlyList(Of EctdSequenceLocation), findings As ICollection(Of EctdFinding))
    If sequences.Count < 2 Then Return
    Dim previous = Integer.Parse(sequences(0).SequenceNumber, CultureInfo.InvariantCulture)
    For index = 1 To sequences.Count - 1
      Dim current = Integer.Parse(sequences(index).SequenceNumber, CultureInfo.InvariantCulture)
      If current <> previous + 1 Then
        ' Only the first missing number is named. For 0001, 0002 and 0005, one warning reads
        ' "Sequence 0003 is missing before 0005".
        findings.Add(New EctdFinding(EctdFindingSeverity.Warning, "ECTD_SEQUENCE_GAP", $"Sequence {previous + 1:0000} is missing before {current:0000}.", sequences(index).SequenceNumber, sequences(index).SequenceRootPath, Nothing))
      End If
      previous = current
    Next
  End Sub

  Private Shared Function PathsEqual(first As String, second As String) As Boolean
    ' GetDirectoryName returns null for a drive root, so such a comparison is false rather than an
    ' error.
    If String.IsNullOrEmpty(first) OrElse String.IsNullOrEmpty(second) Then Return False
    ' Trimming makes "C:\a\" equal "C:\a". Case is ignored whatever the file system's own rule.
    Return String.Equals(Path.TrimEndingDirectorySeparator(Path.GetFullPath(first)),
                         Path.TrimEndingDirectorySeparator(Path.GetFullPath(second)),
                         StringComparison.OrdinalIgnoreCase)
  End Function

  ' Lazy traversal: each open directory is enumerated with a streaming
  ' enumerator (no whole-directory materialization), and every file and
  ' subdirectory is checked for reparse points before it is used.
  Private Shared Iterator Function EnumerateIndexFiles(sourcePath As String) As IEnumerable(Of String)
    Dim pending As New Stack(Of String)()
    pending.Push(sourcePath)
    Do While pending.Count > 0
      Dim directoryPath = pending.Pop()
      For Each filePath In Directory.EnumerateFiles(directoryPath, "*", SearchOption.TopDirectoryOnly)
        ' A reparse-point file aborts the whole traversal rather than being skipped.
        RejectReparsePoint(filePath)
        If String.Equals(Path.GetFileName(filePath), "index.xml", StringComparison.OrdinalIgnoreCase) Then
          Yield filePath
        End If
      Next
      For Each childPath In Directory.EnumerateDirectories(directoryPath, "*", SearchOption.TopDirectoryOnly)
        RejectReparsePoint(childPath)
        pending.Push(childPath)
      Next
    Loop
  End Function
End Class
End Namespace
