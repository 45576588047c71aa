' Turns a full status string into one display line. The string is split into chains on "...", and
' a trailing "(n)" sequence number is stripped from each chain. The chain is then cut at the
' earliest connector phrase found after its first character, but only if the text after it is
' empty or parses as a date. A suffix is then added from the sequence and the date, normalised to
' dd.MM.yyyy. Format runs this loop, and FormatSequence merges the raw number with the inclusion
' sequence (first chain) or the exclusion sequence (second chain).
Imports System.Globalization
Imports System.Text.RegularExpressions

Public NotInheritable Class DossierTreeStatusDisplayPolicy
    ''' <summary>
    ''' Matches a trailing parenthesised digit run, so "Status (12)" yields number "12".
    ''' </summary>
    Private Shared ReadOnly SequenceSuffixPattern As New Regex("\s*\((?<number>\d+)\)\s*$", RegexOptions.Compiled Or RegexOptions.CultureInvariant)
    Private Shared ReadOnly SequenceDisplayPattern As New Regex("^\s*(?<number>\d+)\s*-\s*(?<stage>N0|I{1,3}|IV|V)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    Private Sub New()
    End Sub

    Public Shared Function Format(fullStatus As String,
                                  connectors As IEnumerable(Of String),
                                  Optional inclusionSequence As String = "",
                                  Optional exclusionSequence As String = "") As String
        If String.IsNullOrWhiteSpace(fullStatus) Then
            Return String.Empty
        End If

        ' A null connector list is treated as empty, blanks are dropped, and case-insensitive
        ' duplicates are removed.
        Dim statuses = If(connectors, Enumerable.Empty(Of String)()) _
            .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
            .Distinct(StringComparer.CurrentCultureIgnoreCase) _
            .ToArray()
        Dim componentChains = New List(Of String)()
        ' Chain position matters: index 0 takes the inclusion sequence and index 1 the exclusion
        ' sequence.
        Dim statusChains = fullStatus.Split(New String() {"..."}, StringSplitOptions.None)

        For chainIndex As Integer = 0 To statusChains.Length - 1
            Dim chain = statusChains(chainIndex).Trim()
            If chain.Length = 0 Then
                Continue For
            End If

            Dim rawNumber As String = ""
            Dim sequenceSuffixMatch = SequenceSuffixPattern.Match(chain)
            If sequenceSuffixMatch.Success Then
                rawNumber = sequenceSuffixMatch.Groups("number").Value
                ' The number is removed before the connector search, so it never counts as text
                ' after a connector.
                chain = chain.Substring(0, sequenceSuffixMatch.Index).Trim()
            End If

            Dim bestIndex As Integer = -1
            Dim bestLength As Integer = 0
            For Each status In statuses
                Dim index = chain.IndexOf(status, StringComparison.CurrentCultureIgnoreCase)
                Dim length = status.Length
                Dim trimmedStatus = status.TrimEnd()
                ' If the connector is not found as given, it is retried without trailing
                ' whitespace, and only at the very end of the chain.
                If index < 0 AndAlso chain.EndsWith(trimmedStatus, StringComparison.CurrentCultureIgnoreCase) Then
                    index = chain.Length - trimmedStatus.Length
                    length = trimmedStatus.Length
                End If

                ' A match at index 0 is ignored, so a chain that starts with a connector is not
                ' cut to nothing. The earliest match wins, and on a tie the connector listed first
                ' is kept.
                If index > 0 AndAlso (bestIndex < 0 OrElse index < bestIndex) Then
                    bestIndex = index
                    bestLength = length
                End If
            Next

            Dim dateValue = ""
            If bestIndex > 0 Then
                Dim rawDate = chain.Substring(bestIndex + bestLength).Trim()
                ' A connector with nothing after it is dropped. If the text after it is not a
                ' date, the chain stays whole, connector included.
                If rawDate.Length = 0 Then
                    chain = chain.Substring(0, bestIndex).Trim()
                Else
                    Dim parsedDate As Date
                    If Date.TryParse(rawDate, CultureInfo.GetCultureInfo("ru-RU"), DateTimeStyles.None, parsedDate) OrElse
                       Date.TryParse(rawDate, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                        dateValue = parsedDate.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
                        chain = chain.Substring(0, bestIndex).Trim()
                    End If
                End If
            End If

            Dim sequenceDisplay As String
            Select Case chainIndex
                Case 0
                    sequenceDisplay = inclusionSequence
                Case 1
                    sequenceDisplay = exclusionSequence
                Case Else
                    sequenceDisplay = ""
            End Select
            Dim sequence = FormatSequence(rawNumber, sequenceDisplay)
            ' Empty parts are skipped, so the result is "0012-date", "0012", the date alone, or
            ' nothing, with no stray hyphen.
            Dim suffix = String.Join("-", New String() {sequence, dateValue}.Where(Function(value) value.Length > 0))
            If suffix.Length > 0 Then
                chain &= " (" & suffix & ")"
            End If

            If Not String.IsNullOrWhiteSpace(chain) Then
                ' Only the first character is uppercased, and the rest keeps its case.
                componentChains.Add(Char.ToUpperInvariant(chain(0)) & chain.Substring(1))
            End If
        Next

        Return String.Join(" - ", componentChains)
    End Function

    Private Shared Function FormatSequence(rawNumber As String, sequenceDisplay As String) As String
        Dim parsedSequence As Integer
        ' NumberStyles.None allows only digits, so an empty rawNumber, or digits too large for
        ' Integer, leave hasSequence False.
        Dim hasSequence = Integer.TryParse(rawNumber, NumberStyles.None, CultureInfo.InvariantCulture, parsedSequence)
        Dim sequenceDisplayMatch = SequenceDisplayPattern.Match(If(sequenceDisplay, ""))
        Dim sequenceDisplayValue As Integer
        If sequenceDisplayMatch.Success AndAlso
           Integer.TryParse(sequenceDisplayMatch.Groups("number").Value, NumberStyles.None, CultureInfo.InvariantCulture, sequenceDisplayValue) Then
            ' The display value is used when there is no raw number or the numbers agree, so raw
            ' "12" with "12 - ii" gives "0012(II)". A mismatch falls through.
            If Not hasSequence OrElse sequenceDisplayValue = parsedSequence Then
                Return sequenceDisplayValue.ToString("D4", CultureInfo.InvariantCulture) & "(" & sequenceDisplayMatch.Groups("stage").Value.ToUpperInvariant() & ")"
            End If
        End If

        ' "7" becomes "0007". If parsing failed, the raw digits are returned unchanged.
        Return If(hasSequence,
            parsedSequence.ToString("D4", CultureInfo.InvariantCulture),
            rawNumber)
    End Function

End Class
