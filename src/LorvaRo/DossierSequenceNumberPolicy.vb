' Sequence-number rules: negative means unassigned, gaps below a bound are listed, the next number
' is one above the maximum, and folder names are the number padded to four digits.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq

Public NotInheritable Class DossierSequenceNumberPolicy
    Private Sub New()
    End Sub
    Public Shared Function IsAssignedSequenceNumber(ByVal sequenceNumber As Integer) As Boolean
        Return sequenceNumber >= 0
    End Function

    Public Shared Function GetMissingSequenceNumbers(ByVal registeredNumbers As IEnumerable(Of Integer),
                                                      Optional ByVal upperExclusive As Integer = -1) As List(Of Integer)
        ' Duplicates and negative numbers are dropped, and a null input counts as empty.
        Dim usedNumbers As New HashSet(Of Integer)(If(registeredNumbers, Enumerable.Empty(Of Integer)()).Where(AddressOf IsAssignedSequenceNumber))
        ' Without an explicit bound, the highest used number is the bound; for example, {0, 2, 5}
        ' gives gaps 1, 3 and 4. An empty set gives -1, which Math.Max turns into an empty result.
        Dim highestNumber As Integer = If(upperExclusive >= 0, upperExclusive, Enumerable.DefaultIfEmpty(usedNumbers, -1).Max())
        Return Enumerable.Range(0, Math.Max(0, highestNumber)).Where(Function(number) Not usedNumbers.Contains(number)).ToList()
    End Function

    Public Shared Function GetNextSequenceNumber(ByVal maxSequenceNumber As Integer) As Integer
        If maxSequenceNumber < 0 Then Return 0
        ' Stays at Integer.MaxValue instead of overflowing.
        If maxSequenceNumber = Integer.MaxValue Then Return Integer.MaxValue
        Return maxSequenceNumber + 1
    End Function

    Public Shared Function FormatProjectFolderName(ByVal sequenceText As String,
                                                   ByVal fallbackSequenceNumber As Integer) As String
        Dim sequenceNumber As Integer
        ' Text that is not an invariant integer, or is negative, falls back, and a negative
        ' fallback becomes 0. For example, " 12 " gives "0012", while "x" with fallback 7 gives
        ' "0007".
        If Not Integer.TryParse((If(sequenceText, String.Empty)).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, sequenceNumber) OrElse Not IsAssignedSequenceNumber(sequenceNumber) Then
            sequenceNumber = Math.Max(0, fallbackSequenceNumber)
        End If
        Return sequenceNumber.ToString("D4", CultureInfo.InvariantCulture)
    End Function
End Class
